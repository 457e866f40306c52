' Tests for the money rules: shortfall thresholds on the cash-up, which cash-up settings a shift
' picks up, collection finding only the cashier's own open shift, the order of counted notes on
' the cash-up ticket, the approval levels of remote requests, credit for a blocked customer, and
' aging reports as of an earlier date. Only the cash-up settings test uses BaseDePrueba, a
' database built once per process from the schema file. The others go through
' Dispositivos.Preparar and return early, passing without running, when TELTAREL_TEST_PG is unset.
' Several tests switch flags in the shared Sesion and restore them in Finally blocks. The
' Collection attribute puts this class and DispositivosTests in one xUnit collection, so their
' tests never run in parallel.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports Npgsql
Imports Xunit
Imports TELTAREL

''' <summary>Reglas del dinero: el corte de caja y la tesoreria.</summary>
<Collection("BaseDeDatos")>
Public Class CajaTesoreriaTests

    <Fact>
    Public Sub Corte_ElFaltanteLlevaPagareDesdeLoPermitido()
        ' LlevaPagare takes the shortfall and then the allowance, and the limit counts as reached:
        ' 49.99 against 50 stays below it, while exactly 50 needs a promissory note.
        Assert.False(CorteTicketConfigPos.LlevaPagare(49.99D, 50D))
        Assert.True(CorteTicketConfigPos.LlevaPagare(50D, 50D))
        ' Sin faltante nunca hay pagare; con lo permitido apagado (0) cualquier faltante lo lleva.
        Assert.False(CorteTicketConfigPos.LlevaPagare(0D, 0D))
        ' A negative shortfall, meaning cash over, never carries a note, even with the allowance
        ' at zero.
        Assert.False(CorteTicketConfigPos.LlevaPagare(-10D, 0D))
        ' The smallest shortfall of one cent carries a note once the allowance is 0.
        Assert.True(CorteTicketConfigPos.LlevaPagare(0.01D, 0D))
    End Sub

    ''' <summary>
    ''' DeSesion goes from the shift to its branch for the allowance and to the branch's company for
    ''' the hidden sections of the ticket.
    ''' </summary>
    <Fact>
    Public Sub Corte_LoPermitidoYLasSeccionesSalenDeLaSucursalYLaEmpresaDelTurno()
        Using cn = BaseDePrueba.Abrir()
            ' The hidden-sections text mixes lower case, a semicolon and a trailing extra word.
            ' The expected result holds only DESGLOSE and MOVIMIENTOS, upper-cased.
            Dim empresa = BaseDePrueba.Escalar(cn, "INSERT INTO tes_empresas (nombre, corte_secciones_ocultas) VALUES ('E', 'desglose; movimientos xyz') RETURNING id")
            Dim conPermitido = BaseDePrueba.Escalar(cn, "INSERT INTO sis_sucursales (nombre, empresa_id, faltante_permitido, faltante_permitido_activo) VALUES ('A', " & empresa & ", 80, true) RETURNING id")
            ' Same allowance of 80, but with the active flag off. The test expects Permitido to
            ' come back as 0, so by the first test any shortfall on that branch carries a note.
            Dim apagado = BaseDePrueba.Escalar(cn, "INSERT INTO sis_sucursales (nombre, empresa_id, faltante_permitido, faltante_permitido_activo) VALUES ('B', " & empresa & ", 80, false) RETURNING id")
            Dim turnoA = BaseDePrueba.Escalar(cn, "INSERT INTO ven_caja_sesiones (sucursal_id) VALUES (" & conPermitido & ") RETURNING id")
            Dim turnoB = BaseDePrueba.Escalar(cn, "INSERT INTO ven_caja_sesiones (sucursal_id) VALUES (" & apagado & ") RETURNING id")

            Dim a = CorteTicketConfigPos.DeSesion(cn, turnoA)
            Assert.Equal(80D, a.Permitido)
            ' Sorted first, because the order of Ocultas is not part of the rule.
            Assert.Equal(New String() {"DESGLOSE", "MOVIMIENTOS"}, a.Ocultas.OrderBy(Function(x) x).ToArray())
            Assert.Equal(0D, CorteTicketConfigPos.DeSesion(cn, turnoB).Permitido)
            ' Un turno que no existe toma lo de fabrica.
            Dim nada = CorteTicketConfigPos.DeSesion(cn, -1)
            ' No shift has id -1, so both the allowance and the hidden sections must fall back to
            ' the factory values.
            Assert.Equal(CorteTicketConfigPos.FaltantePermitidoDeFabrica, nada.Permitido)
            Assert.Equal(New String() {"AUTORIZACIONES"}, nada.Ocultas.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub Cobranza_NoTomaElTurnoAbiertoDeOtroCajero()
        ' Without TELTAREL_TEST_PG, Preparar returns False and the test ends as passed without
        ' checking anything.
        If Not Dispositivos.Preparar() Then Return
        Dim sucursal, otra, turno As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Eight random hex characters give the branch and the user a distinct name, code and
            ' login.
            Dim marca = Guid.NewGuid().ToString("N").Substring(0, 8)
            sucursal = CInt(Dispositivos.Escalar(cn, "INSERT INTO sis_sucursales (nombre, codigo, empresa_id) VALUES ('S" & marca & "', 'S" & marca & "', 1) RETURNING id"))
            otra = CInt(Dispositivos.Escalar(cn, "INSERT INTO sis_usuarios (nombre, usuario, activo) VALUES ('Otra', 'o" & marca & "', true) RETURNING id"))
            ' The shift is opened by the other user, and it is the only open shift on the new
            ' branch.
            turno = CInt(Dispositivos.Escalar(cn, "INSERT INTO ven_caja_sesiones (sucursal_id, usuario_apertura_id, estatus, fondo_inicial, fecha_apertura) VALUES (" & sucursal & ", " & otra & ", 'ABIERTA', 0, now()) RETURNING id"))
        End Using
        ' El turno de la otra cajera no es el del cajero, aunque sea el unico abierto de la sucursal.
        Assert.Null(CajaPos.ObtenerSesionAbiertaParaCobranza(sucursal, Dispositivos.UsuarioId))
        ' The same lookup with the opener's id finds the shift, which shows the branch and status
        ' are right and only the user differs.
        Assert.Equal(CLng(turno), CajaPos.ObtenerSesionAbiertaParaCobranza(sucursal, otra).Id)
    End Sub

    <Fact>
    Public Sub Corte_ElTicketListaLoContadoDelBilleteMayorAlMenor()
        If Not Dispositivos.Preparar() Then Return
        Dim turno As Long
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The opening fund of 270 is stored on the shift and as a matching FONDO_INICIAL
            ' income movement. The counted notes below add up to 20 + 200 + 50 = 270, so the close
            ' declares 270 exactly.
            turno = CLng(Dispositivos.Escalar(cn, "INSERT INTO ven_caja_sesiones (caja_id, sucursal_id, usuario_apertura_id, estatus, fondo_inicial, fecha_apertura) VALUES (" & Dispositivos.CajaId & ", 1, " & Dispositivos.UsuarioId & ", 'ABIERTA', 270, now()) RETURNING id"))
            Dispositivos.Escalar(cn, "INSERT INTO ven_caja_movimientos (caja_sesion_id, tipo_movimiento, naturaleza, importe, concepto, usuario_id, fecha) VALUES (" & turno & ", 'FONDO_INICIAL', 'INGRESO', 270, 'Fondo', " & Dispositivos.UsuarioId & ", now())")
        End Using
        ' The denominations are given out of order (20, 200, 50), so the order on the ticket must
        ' come from a sort, not from the input list.
        Dim contado As New List(Of DenominacionConteoDTO) From {
            New DenominacionConteoDTO With {.Tipo = "BILLETE", .Denominacion = 20D, .Cantidad = 1},
            New DenominacionConteoDTO With {.Tipo = "BILLETE", .Denominacion = 200D, .Cantidad = 1},
            New DenominacionConteoDTO With {.Tipo = "BILLETE", .Denominacion = 50D, .Cantidad = 1}}
        ' EsAdministradorPerfil is process-wide state. The Finally puts it back even when
        ' CerrarCaja throws, so later tests do not run as administrator.
        Sesion.EsAdministradorPerfil = True
        Try
            CajaPos.CerrarCaja(turno, Dispositivos.UsuarioId, 270D, "", contado)
        Finally
            Sesion.EsAdministradorPerfil = False
        End Try
        Dim texto = TicketServerPos.ConstruirTextoCorte(turno)
        ' IndexOf gives -1 for a missing line. Requiring b200 > 0 and b200 < b50 < b20 therefore
        ' fails if any of the three lines is absent or out of order. The full ticket text is the
        ' failure message.
        Dim b200 = texto.IndexOf("1 x billete $200.00"), b50 = texto.IndexOf("1 x billete $50.00"), b20 = texto.IndexOf("1 x billete $20.00")
        Assert.True(b200 > 0 AndAlso b200 < b50 AndAlso b50 < b20, texto)
    End Sub

    <Fact>
    Public Sub SolicitudRemota_ElSupervisorDeCajaNoApruebaLaQuePideGerente()
        If Not Dispositivos.Preparar() Then Return
        Dim supervisor, gerente As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            supervisor = CInt(Dispositivos.Escalar(cn, "INSERT INTO sis_usuarios (nombre, usuario, activo) VALUES ('Supervisor', 'sup_solicitud', true) RETURNING id"))
            ' Only the supervisor is flagged as till supervisor on branch 1. The manager gets no
            ' branch row at all.
            Dispositivos.Escalar(cn, "INSERT INTO sis_usuario_sucursales (usuario_id, sucursal_id, es_supervisor_caja) VALUES (" & supervisor & ", 1, true)")
            gerente = CInt(Dispositivos.Escalar(cn, "INSERT INTO sis_usuarios (nombre, usuario, activo) VALUES ('Gerente', 'ger_solicitud', true) RETURNING id"))
        End Using
        ' El arranque siembra AJUSTE_COSTO con nivel GERENTE y CAMBIO_PRECIO_VENTA con nivel CAJA.
        Dim deGerente = SolicitudesAutorizacionPos.CrearSolicitud(Dispositivos.UsuarioId, 1, "AJUSTE_COSTO", "Corregir el costo")
        Dim deCaja = SolicitudesAutorizacionPos.CrearSolicitud(Dispositivos.UsuarioId, 1, "CAMBIO_PRECIO_VENTA", "Precio de mostrador")
        ' Sesion.Permisos is a shared dictionary. The Finally removes the keys instead of setting
        ' them False, so the dictionary ends exactly as it started.
        Sesion.Permisos("autorizaSupervisor") = True
        Try
            ' With only the supervisor permission, approving the manager-level request must throw.
            Assert.Throws(Of InvalidOperationException)(Function() SolicitudesAutorizacionPos.AprobarSolicitud(deGerente, supervisor))
            ' The till-level request is approved, and the approval returns a four-digit code.
            Assert.Matches("^\d{4}$", SolicitudesAutorizacionPos.AprobarSolicitud(deCaja, supervisor))
            Sesion.Permisos("autorizaGerencial") = True
            ' The same manager-level request is still pending after the failed attempt above. The
            ' manager approves it once the manager permission is granted.
            Assert.Matches("^\d{4}$", SolicitudesAutorizacionPos.AprobarSolicitud(deGerente, gerente))
        Finally
            Sesion.Permisos.Remove("autorizaSupervisor")
            Sesion.Permisos.Remove("autorizaGerencial")
        End Try
    End Sub

    <Fact>
    Public Sub Credito_AlClienteBloqueadoSoloSeLeFiaConClaveOPermiso()
        If Not Dispositivos.Preparar() Then Return
        Dim cliente, articulo As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim marca = Guid.NewGuid().ToString("N").Substring(0, 8)
            ' The customer has a credit limit of 1000 but bloquear_venta set, so the 100 sale
            ' below stays within the limit and is refused only because of the block.
            cliente = CInt(Dispositivos.Escalar(cn, "INSERT INTO cat_clientes (empresa_id, codigo, nombre, limite_credito, bloquear_venta, activo) VALUES (1, 'M" & marca & "', 'Moroso', 1000, true, true) RETURNING id"))
            articulo = CInt(Dispositivos.Escalar(cn, "INSERT INTO cat_articulos (empresa_id, codigo, descripcion, activo) VALUES (1, 'S" & marca & "', 'Servicio', true) RETURNING id"))
        End Using
        ' A deferred function lets the very same credit sale be tried twice: once without the
        ' permission and once with it.
        Dim fiar As Func(Of Object) = Function() DocumentosPos.RegistrarDocumentoVenta("VS0106", 1, 1, cliente, Dispositivos.UsuarioId, Nothing, 1,
            New List(Of LineaVentaDTO) From {New LineaVentaDTO With {.ArticuloId = articulo, .AlmacenId = 1, .Cantidad = 1D, .PrecioUnitario = 100D}}, Nothing, "")
        Assert.Contains("bloqueada la venta a credito", Assert.Throws(Of InvalidOperationException)(fiar).Message)
        Sesion.Permisos("posCreditoSinClave") = True
        Try
            ' With posCreditoSinClave granted, the sale goes through and returns a positive
            ' document id.
            Assert.True(CLng(fiar()) > 0)
        Finally
            Sesion.Permisos.Remove("posCreditoSinClave")
        End Try
    End Sub

    <Fact>
    Public Sub Antiguedad_AUnCorteAnteriorCuentaLoQueSePagoDespues()
        If Not Dispositivos.Preparar() Then Return
        Dim cliente, proveedor As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            cliente = CInt(Dispositivos.Escalar(cn, "INSERT INTO cat_clientes (empresa_id, codigo, nombre, activo) VALUES (1, 'P" & Guid.NewGuid().ToString("N").Substring(0, 8) & "', 'Pago tarde', true) RETURNING id"))
            ' Sale dated 20 days ago, due 10 days ago, total 300, already fully paid (balance 0,
            ' LIQUIDADO). The folio is one above the highest folio in the table.
            Dim venta = Dispositivos.Escalar(cn, "INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, folio, cliente_id, usuario_id, moneda_id, tipo_cambio, fecha, fecha_vencimiento, total, saldo, estatus) " &
                "SELECT id, 1, (SELECT COALESCE(MAX(folio),0)+1 FROM ven_documentos), " & cliente & ", 1, 1, 1, now() - interval '20 days', now() - interval '10 days', 300, 0, 'LIQUIDADO' FROM ven_tipos_documento WHERE codigo='VS0106' RETURNING id")
            ' Liquidated two days ago: five days ago it still owed everything.
            Dispositivos.Escalar(cn, "INSERT INTO cxc_documentos_aplicaciones (documento_cargo_id, fecha, importe_aplicado) VALUES (" & venta & ", now() - interval '2 days', 300)")
            proveedor = CInt(Dispositivos.Escalar(cn, "INSERT INTO cat_proveedores (nombre) VALUES ('Pago tarde') RETURNING id"))
            ' Mirror case for accounts payable: a CE0104 purchase with the same dates and amount,
            ' settled by a payables application two days ago.
            Dim compra = Dispositivos.Escalar(cn, "INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, folio, proveedor_id, usuario_id, moneda_id, tipo_cambio, fecha, fecha_vencimiento, total, saldo, estatus) " &
                "SELECT id, 1, (SELECT COALESCE(MAX(folio),0)+1 FROM ven_documentos), " & proveedor & ", 1, 1, 1, now() - interval '20 days', now() - interval '10 days', 300, 0, 'LIQUIDADO' FROM ven_tipos_documento WHERE codigo='CE0104' RETURNING id")
            Dispositivos.Escalar(cn, "INSERT INTO cxp_documentos_aplicaciones (documento_cargo_id, fecha, importe_aplicado) VALUES (" & compra & ", now() - interval '2 days', 300)")
        End Using
        ' As of five days ago, the due date was five days past, which falls in d1_30. The payment
        ' came afterwards, so the full 300 still counts even though the balance today is 0.
        Dim dt = ReportesVentasPos.ObtenerAntiguedadSaldosCliente(Date.Today.AddDays(-5), cliente)
        ' Single() also checks that the customer yields exactly one aging row.
        Assert.Equal(300D, Convert.ToDecimal(dt.Rows.Cast(Of Data.DataRow)().Single()("d1_30")))
        dt = ReportesComprasPos.ObtenerAntiguedadSaldosProveedor(Date.Today.AddDays(-5), proveedor)
        Assert.Equal(300D, Convert.ToDecimal(dt.Rows.Cast(Of Data.DataRow)().Single()("d1_30")))
    End Sub

End Class

''' <summary>Una base PostgreSQL propia de estas pruebas (TELTAREL_TEST_PG), creada una vez con el
''' esquema del programa, database/pg/esquema_postgres.sql.</summary>
Friend Module BaseDePrueba

    ''' <summary>
    ''' Fixed database name, dropped and rebuilt on the first Abrir of each test process.
    ''' </summary>
    Friend Const Nombre As String = "teltarel_pruebas_caja"
    ''' <summary>
    ''' The lock and the flag make the build happen once per process, even when several test threads
    ''' call Abrir at the same time.
    ''' </summary>
    Private ReadOnly candado As New Object()
    Private lista As Boolean

    Friend Function Servidor() As String
        Dim v = Environment.GetEnvironmentVariable("TELTAREL_TEST_PG")
        ' With the variable unset, this falls back to a local server on the default port with
        ' fixed credentials.
        Return If(String.IsNullOrWhiteSpace(v), "Host=127.0.0.1;Port=5432;Username=postgres;Password=postgres", v)
    End Function

    ''' <summary>
    ''' CallerFilePath fills in this source file's path at compile time. Two levels up from
    ''' tests/TELTAREL.Tests is the repository root, so the schema file is read from the source tree
    ''' on disk.
    ''' </summary>
    Private Function RaizDelRepositorio(<CallerFilePath> Optional archivo As String = "") As String
        Return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(archivo), "..", ".."))
    End Function

    Public Function Abrir() As NpgsqlConnection
        SyncLock candado
            If Not lista Then
                Using cn As New NpgsqlConnection(Servidor())
                    cn.Open()
                    ' This runs on the server's default database, because a database cannot drop
                    ' itself. WITH (FORCE) ends any sessions still connected to the test database.
                    Ejecutar(cn, "DROP DATABASE IF EXISTS " & Nombre & " WITH (FORCE)")
                    Ejecutar(cn, "CREATE DATABASE " & Nombre)
                End Using
                Using cn As New NpgsqlConnection(Cadena())
                    cn.Open()
                    ' The extensions are created before the schema script runs. ReloadTypes makes
                    ' Npgsql pick up the newly created citext type on this connection.
                    Ejecutar(cn, "CREATE EXTENSION IF NOT EXISTS citext; CREATE EXTENSION IF NOT EXISTS unaccent")
                    cn.ReloadTypes()
                    Ejecutar(cn, File.ReadAllText(Path.Combine(RaizDelRepositorio(), "database", "pg", "esquema_postgres.sql")))
                    ' Las que el arranque del servidor (SistemaBootstrap) agrega al esquema.
                    Ejecutar(cn, "CREATE TABLE IF NOT EXISTS tes_repositorio_autorizados (repositorio_id int NOT NULL, usuario_id int NOT NULL, PRIMARY KEY (repositorio_id, usuario_id));" &
                        "CREATE TABLE IF NOT EXISTS tes_repositorio_lectores (repositorio_id int NOT NULL, usuario_id int NOT NULL, PRIMARY KEY (repositorio_id, usuario_id));" &
                        "CREATE TABLE IF NOT EXISTS tes_envios_dinero (id bigint GENERATED BY DEFAULT AS IDENTITY PRIMARY KEY, tipo_movimiento varchar(30) NOT NULL, destino_repositorio_id int NOT NULL," &
                        " origen_repositorio_id int, caja_sesion_id bigint, caja_movimiento_id bigint, importe numeric(18,2) NOT NULL, documento_id bigint, concepto varchar(200), enviado_por int," &
                        " enviado_en timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP, estado varchar(15) NOT NULL DEFAULT 'EN_TRANSITO', contado numeric(18,2), diferencia numeric(18,2), motivo varchar(300)," &
                        " recibido_por int, recibido_en timestamp, movimiento_id bigint, faltante_destino varchar(15), faltante_prestamo_id bigint, faltante_resultado varchar(300))")
                End Using
                ' The flag is set only after every step succeeded. A failed build leaves it False,
                ' so the next Abrir starts over from the drop.
                lista = True
            End If
        End SyncLock
        ' Every call returns a new open connection, which the caller must dispose.
        Dim c As New NpgsqlConnection(Cadena())
        c.Open()
        Return c
    End Function

    Private Function Cadena() As String
        ' Same server and credentials as Servidor, with only the database name replaced.
        Return New NpgsqlConnectionStringBuilder(Servidor()) With {.Database = Nombre}.ConnectionString
    End Function

    Public Sub Ejecutar(cn As NpgsqlConnection, sql As String)
        Using cmd As New NpgsqlCommand(sql, cn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function Escalar(cn As NpgsqlConnection, sql As String) As Long
        Using cmd As New NpgsqlCommand(sql, cn)
            ' A query that returns no row gives Nothing, which Convert.ToInt64 turns into 0.
            Return Convert.ToInt64(cmd.ExecuteScalar())
        End Using
    End Function

End Module
