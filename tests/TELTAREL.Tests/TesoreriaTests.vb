' Tests call the program's treasury, cash-register and card-report routines directly against the
' test database, after ConexionDePrueba points the program's Conexion settings there. Preparar
' builds the shared setup: two users with random usernames and two cash repositories that both
' receive with validation, one holding 1000 that only its owner may draw from and one empty. Money
' sent into a repository that receives with validation stays pending until its owner counts it
' through RecepcionDineroPos. Sesion.EsAdministradorPerfil is process-wide state, so tests that
' set it reset it in Finally.
Imports Npgsql
Imports Xunit
Imports TELTAREL

''' <summary>Tesoreria sobre la base de prueba, por los caminos que usa el servidor. Apunta Conexion,
''' asi que va en la coleccion BaseDeDatos (nunca al lado de otra que tambien la apunte).</summary>
<Collection("BaseDeDatos")>
Public Class TesoreriaTests

    ''' <summary>
    ''' Calls ApuntarConexion itself; a six-character random suffix keeps the usernames unique
    ''' across runs on the same database.
    ''' </summary>
    Private Shared Function Preparar(cn As NpgsqlConnection) As (Caja As Integer, Banco As Integer, Ana As Integer, Beto As Integer)
        ConexionDePrueba.ApuntarConexion()
        Dim ana = CInt(BaseDePrueba.Escalar(cn, "INSERT INTO sis_usuarios (nombre, usuario, activo) VALUES ('Ana', 'ana" & Guid.NewGuid().ToString("N").Substring(0, 6) & "', true) RETURNING id"))
        Dim beto = CInt(BaseDePrueba.Escalar(cn, "INSERT INTO sis_usuarios (nombre, usuario, activo) VALUES ('Beto', 'beto" & Guid.NewGuid().ToString("N").Substring(0, 6) & "', true) RETURNING id"))
        ' Starts at 1000 with solo_responsable_saca on, so only its responsible user may withdraw.
        Dim caja = CInt(BaseDePrueba.Escalar(cn, "INSERT INTO tes_repositorios_financieros (empresa_id, tipo, codigo, nombre, saldo_actual, activo, responsable_usuario_id, solo_responsable_saca, recibe_con_validacion) VALUES (1, 'EFECTIVO', 'CJ', 'Caja de Ana', 1000, true, " & ana & ", true, true) RETURNING id"))
        ' Starts empty and has no withdrawal restriction.
        Dim banco = CInt(BaseDePrueba.Escalar(cn, "INSERT INTO tes_repositorios_financieros (empresa_id, tipo, codigo, nombre, saldo_actual, activo, responsable_usuario_id, recibe_con_validacion) VALUES (1, 'EFECTIVO', 'BT', 'Efectivo de Beto', 0, true, " & beto & ", true) RETURNING id"))
        Return (caja, banco, ana, beto)
    End Function

    <Fact>
    Public Sub Traspaso_SaleDelOrigenYEntraAlRecibirseConLoContado()
        Using cn = BaseDePrueba.Abrir()
            Dim p = Preparar(cn)
            TesoreriaPos.RegistrarTraspaso(p.Caja, p.Banco, 300D, "Para Beto", p.Ana)
            ' The origin drops at once: 1000 - 300 = 700.
            Assert.Equal(700D, TesoreriaPos.ObtenerSaldo(p.Caja))
            ' Beto recibe con validacion: va en camino hasta que lo cuenta.
            Assert.Equal(0D, TesoreriaPos.ObtenerSaldo(p.Banco))
            ' Single requires exactly one pending receipt, which holds because this user was just
            ' created.
            Dim envio = RecepcionDineroPos.PorRecibir(p.Beto).Single()
            Assert.Equal(300D, envio.Importe)
            ' Counted 290 of 300, so the difference is 300 - 290 = 10 and only 290 enters the
            ' destination.
            Dim r = RecepcionDineroPos.Recibir(envio.Id, 290D, "faltaron 10", p.Beto)
            Assert.Equal(10D, r.Diferencia)
            Assert.Equal(290D, TesoreriaPos.ObtenerSaldo(p.Banco))
            ' A receipt already taken cannot be taken again.
            Assert.Throws(Of InvalidOperationException)(Sub() RecepcionDineroPos.Recibir(envio.Id, 290D, "", p.Beto))
        End Using
    End Sub

    <Fact>
    Public Sub Retiro_SoloLoSacaElDuenoYCancelarloLoRegresaUnaVez()
        Using cn = BaseDePrueba.Abrir()
            Dim p = Preparar(cn)
            ' The second user is not the responsible user and solo_responsable_saca is on, so the
            ' withdrawal is refused.
            Assert.Throws(Of InvalidOperationException)(Function() TesoreriaPos.RegistrarDepositoRetiro(p.Caja, "RETIRO", 100D, Nothing, "ajeno", p.Beto))
            Dim mov = TesoreriaPos.RegistrarDepositoRetiro(p.Caja, "RETIRO", 100D, Nothing, "propio", p.Ana)
            Assert.Equal(900D, TesoreriaPos.ObtenerSaldo(p.Caja))
            ' Cancelling here needs the administrator flag; Finally clears it so later tests in
            ' the collection do not inherit it.
            Sesion.EsAdministradorPerfil = True
            Try
                TesoreriaPos.CancelarMovimientoManual(mov, p.Ana, "error de captura")
                Assert.Equal(1000D, TesoreriaPos.ObtenerSaldo(p.Caja))
                ' A movement already cancelled cannot be cancelled again.
                Assert.Throws(Of InvalidOperationException)(Function() TesoreriaPos.CancelarMovimientoManual(mov, p.Ana, "otra vez"))
            Finally
                Sesion.EsAdministradorPerfil = False
            End Try
            ' El libro abre con el saldo anterior y lleva el saldo renglon a renglon.
            Dim libro = TesoreriaPos.ObtenerLibroRepositorio(p.Caja, Date.Today, Date.Today)
            Assert.Equal("SALDO_ANTERIOR", CStr(libro.Rows(0)("tipo_movimiento")))
            Assert.Equal(0D, CDec(libro.Rows(0)("saldo")))
            Assert.Equal(0D, CDec(libro.Rows(libro.Rows.Count - 1)("saldo")))
        End Using
    End Sub

    <Fact>
    Public Sub RetiroDeCaja_VaEnCaminoALaCajaPrincipalYAlCancelarloSeAnula()
        Using cn = BaseDePrueba.Abrir()
            ConexionDePrueba.ApuntarConexion()
            Dim p = Preparar(cn)
            Dim suc = BaseDePrueba.Escalar(cn, "INSERT INTO sis_sucursales (nombre, empresa_id) VALUES ('Centro', 1) RETURNING id")
            ' A principal cash repository owned by the second user, linked to the branch through
            ' repositorio_caja_id, so the shift's withdrawals head there.
            Dim principal = BaseDePrueba.Escalar(cn, "INSERT INTO tes_repositorios_financieros (empresa_id, sucursal_id, tipo, codigo, nombre, saldo_actual, activo, responsable_usuario_id, recibe_con_validacion) VALUES (1, " & suc & ", 'CAJA_EFECTIVO_SUCURSAL', 'CP', 'Caja principal Centro', 0, true, " & p.Beto & ", true) RETURNING id")
            BaseDePrueba.Ejecutar(cn, "UPDATE sis_sucursales SET repositorio_caja_id=" & principal & " WHERE id=" & suc)
            Dim caja = BaseDePrueba.Escalar(cn, "INSERT INTO cat_cajas (sucursal_id, codigo, descripcion, activo) VALUES (" & suc & ", 'C1', 'Caja 1', true) RETURNING id")
            ' An open shift with a fund of 500 and its matching fund movement.
            Dim turno = BaseDePrueba.Escalar(cn, "INSERT INTO ven_caja_sesiones (sucursal_id, caja_id, usuario_apertura_id, estatus, fondo_inicial, fecha_apertura) VALUES (" & suc & ", " & caja & ", " & p.Ana & ", 'ABIERTA', 500, now()) RETURNING id")
            BaseDePrueba.Ejecutar(cn, "INSERT INTO ven_caja_movimientos (caja_sesion_id, tipo_movimiento, naturaleza, importe, concepto, usuario_id, fecha) VALUES (" & turno & ", 'FONDO_INICIAL', 'INGRESO', 500, 'Fondo', " & p.Ana & ", now())")
            Sesion.EsAdministradorPerfil = True
            Try
                ' Withdrawing 200 leaves expected cash of 500 - 200 = 300 and queues 200 for the
                ' principal's owner to receive.
                Dim mov = CajaPos.RegistrarMovimientoManual(turno, "RETIRO", "EGRESO", 200D, "a la caja principal", p.Ana)
                Assert.Contains("Va en camino a Caja principal Centro", TesoreriaPos.DondeQuedoElDineroMovimientoCaja(mov))
                Assert.Equal(300D, CajaPos.CalcularEfectivoEsperado(turno))
                Assert.Equal(200D, RecepcionDineroPos.PorRecibir(p.Beto).Single().Importe)
                ' Cancelado antes de recibirse: el efectivo nunca salio de la caja.
                CajaPos.CancelarMovimientoManual(mov, turno, p.Ana, "me equivoque")
                Assert.Empty(RecepcionDineroPos.PorRecibir(p.Beto))
                Assert.Equal(500D, CajaPos.CalcularEfectivoEsperado(turno))
                Assert.Equal(0D, TesoreriaPos.ObtenerSaldo(CInt(principal)))
            Finally
                Sesion.EsAdministradorPerfil = False
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub EfectivoDeLaSucursal_NoCuentaLoCancelado()
        Using cn = BaseDePrueba.Abrir()
            Dim p = Preparar(cn)
            Dim suc = BaseDePrueba.Escalar(cn, "INSERT INTO sis_sucursales (nombre, empresa_id) VALUES ('Norte', 1) RETURNING id")
            ' This shift has no caja_id, unlike the one in the test above.
            Dim turno = BaseDePrueba.Escalar(cn, "INSERT INTO ven_caja_sesiones (sucursal_id, usuario_apertura_id, estatus, fondo_inicial, fecha_apertura) VALUES (" & suc & ", " & p.Ana & ", 'ABIERTA', 500, now()) RETURNING id")
            Dim mov = "INSERT INTO ven_caja_movimientos (caja_sesion_id, tipo_movimiento, naturaleza, importe, estatus, movimiento_cancelado_id, concepto, usuario_id, fecha) VALUES (" & turno & ", "
            BaseDePrueba.Ejecutar(cn, mov & "'FONDO_INICIAL', 'INGRESO', 500, 'VIGENTE', NULL, 'Fondo', " & p.Ana & ", now())")
            ' A cash sale whose cash never came in (corrected cut), and a withdrawal cancelled with its reversal.
            BaseDePrueba.Ejecutar(cn, mov & "'VENTA_EFECTIVO', 'INGRESO', 1000, 'CANCELADO', NULL, 'Venta', " & p.Ana & ", now())")
            Dim retiro = BaseDePrueba.Escalar(cn, mov & "'RETIRO', 'EGRESO', 200, 'CANCELADO', NULL, 'Retiro', " & p.Ana & ", now()) RETURNING id")
            ' The reversal points back at the withdrawal through movimiento_cancelado_id; the
            ' expected 0 means none of the four rows, the fund included, adds to the branch's
            ' cash.
            BaseDePrueba.Ejecutar(cn, mov & "'CANCELA_RETIRO', 'INGRESO', 200, 'VIGENTE', " & retiro & ", 'Cancela retiro', " & p.Ana & ", now())")
            Assert.Equal(0D, PagosProgramadosPos.EfectivoDeLaSucursal(cn, Nothing, CInt(suc)))
        End Using
    End Sub

    <Fact>
    Public Sub MovimientosTarjeta_CadaCobroConsolidadoLlevaSoloSusMovimientos()
        Using cn = BaseDePrueba.Abrir()
            ConexionDePrueba.ApuntarConexion()
            Dim suc = BaseDePrueba.Escalar(cn, "INSERT INTO sis_sucursales (nombre, empresa_id) VALUES ('Sur', 1) RETURNING id")
            Dim tarjeta = BaseDePrueba.Escalar(cn, "INSERT INTO cat_formas_pago (codigo, nombre, es_credito) VALUES ('TDC', 'Tarjeta', false) RETURNING id")
            Dim doc = BaseDePrueba.Escalar(cn, "INSERT INTO ven_documentos (sucursal_id, folio, fecha, total, estatus) VALUES (" & suc & ", 7, now(), 800, 'LIQUIDADO') RETURNING id")
            ' Two card payments on one document: 500 with a fee of 10 plus 1.6 of VAT, and 300
            ' with 6 plus 0.96; the treasury rows carry each sum, 11.6 and 6.96.
            BaseDePrueba.Ejecutar(cn, "INSERT INTO ven_documentos_pagos (documento_id, forma_pago_id, importe, comision_importe, comision_iva) VALUES (" & doc & ", " & tarjeta & ", 500, 10, 1.6), (" & doc & ", " & tarjeta & ", 300, 6, 0.96)")
            BaseDePrueba.Ejecutar(cn, "INSERT INTO tes_movimientos_tesoreria (tipo_movimiento, naturaleza, importe, documento_id) VALUES " &
                "('VENTA_NO_EFECTIVO', 'INGRESO', 500, " & doc & "), ('COMISION_TERMINAL', 'EGRESO', 11.6, " & doc & "), ('VENTA_NO_EFECTIVO', 'INGRESO', 300, " & doc & "), ('COMISION_TERMINAL', 'EGRESO', 6.96, " & doc & ")")
            ' Consolidated mode, today only, limited to the new branch so rows from other tests
            ' stay out.
            Dim dt = BancosTerminalesPos.ReporteMovimientosTarjeta(Date.Today, Date.Today, BancosTerminalesPos.ModoMovimientosTarjeta.Consolidado, CInt(suc))
            ' Each payment row, then its own gross and commission: 500, 500, 11.6, then 300, 300, 6.96.
            Assert.Equal({500D, 500D, 0D, 300D, 300D, 0D}, dt.Rows.Cast(Of Data.DataRow)().Select(Function(r) CDec(r("bruto"))).ToArray())
            ' Row 5 is the second payment's commission, 6 + 0.96 = 6.96.
            Assert.Equal(6.96D, CDec(dt.Rows(5)("comision")))
        End Using
    End Sub

End Class

''' <summary>Los modulos del programa (Conexion) abren sus conexiones contra la base de prueba.</summary>
Friend Module ConexionDePrueba

    ''' <summary>
    ''' Host, port, user and password come from the test server string while the database name comes
    ''' from BaseDePrueba.Nombre; ConfigurarComoServidor runs only after every field is set.
    ''' </summary>
    Public Sub ApuntarConexion()
        Dim b As New NpgsqlConnectionStringBuilder(BaseDePrueba.Servidor())
        Conexion.Server = b.Host : Conexion.Puerto = b.Port.ToString() : Conexion.Usuario = b.Username
        Conexion.Password = b.Password : Conexion.BaseDatos = BaseDePrueba.Nombre
        Conexion.ConfigurarComoServidor()
    End Sub

End Module
