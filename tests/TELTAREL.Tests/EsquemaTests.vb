Imports Npgsql
Imports Xunit
Imports TELTAREL

''' <summary>
''' The server's own bootstrap on an empty database (TELTAREL_TEST_PG), reading database/ as the
''' server does, then one query of each area through the code that serves it.
''' </summary>
<Collection("BaseDeDatos")>
Public Class EsquemaTests

    <Fact>
    Public Sub AsegurarBase_EnBaseVacia_DejaConsultableCadaArea()
        If Not PrepararBaseVacia("teltarel_hboot_test") Then Return

        ' The server's start, as Program runs it: a fresh install, then a restart on it.
        For arranque = 1 To 2
            SistemaBootstrap.AsegurarBase()
            AdminSistemaPos.AplicarModulosLicenciados()
            ' Throws when a step that is not tolerated recorded an error.
            SistemaBootstrap.ReportarErroresArranque()
        Next

        Dim hoy = Date.Today
        Dim areas As New Dictionary(Of String, Action) From {
            {"sistema", Sub() Assert.NotNull(EmpresaConfigPos.ObtenerConfiguracion())},
            {"ventas/caja", Sub() CajaPos.ObtenerTurnosAbiertos()},
            {"tesoreria", Sub() ArqueosPos.ObtenerRepositoriosArqueables()},
            {"inventario", Sub() InventarioFisicoPos.ObtenerInventariosAbiertos()},
            {"compras", Sub() ComprasPos.ObtenerProveedoresParaComboCompra()},
            {"produccion", Sub() ProduccionPos.ObtenerOrdenes(Nothing, "", hoy.AddDays(-30), hoy)},
            {"logistica", Sub() LogisticaPos.ObtenerVehiculos()},
            {"nomina", Sub() NominaPos.ObtenerEmpleados()},
            {"rh", Sub() RhExpedientePos.ObtenerDocumentosPorVencer(0, 30, True)},
            {"checadores", Sub() ChecadoresPos.ObtenerRelojesParaLectura()},
            {"cfdi", Sub() FacturacionElectronicaPos.ObtenerConsultaCfdi(Nothing, "", hoy.AddDays(-30), hoy)},
            {"sync", Sub() SincronizacionTablero.Obtener()},
            {"agricola", Sub() ConfiguracionAgricolaPos.Obtener()}}
        Dim fallas As New List(Of String)
        For Each a In areas
            Try
                a.Value.Invoke()
            Catch ex As Exception
                fallas.Add(a.Key & ": " & ex.Message)
            End Try
        Next
        Assert.True(fallas.Count = 0, String.Join(vbLf, fallas))
    End Sub

    <Fact>
    Public Sub Reinicio_MueveLaAplicacionDeClienteSinPisarOtraDelMismoId()
        If Not PrepararBaseVacia("teltarel_hboot_aplic") Then Return
        SistemaBootstrap.AsegurarBase()
        AdminSistemaPos.AplicarModulosLicenciados()

        ' A receivable application 900 of other documents, and a payable application that also got
        ' id 900 from its own sequence while its payment is a customer's.
        Dim sql = "INSERT INTO cxc_documentos_aplicaciones (id, documento_pago_id, documento_cargo_id, importe_aplicado) VALUES (900, 1, 2, 50);" &
            "WITH c AS (INSERT INTO cat_clientes (empresa_id, codigo, nombre) VALUES (1, 'C900', 'Cliente') RETURNING id), " &
            "p AS (INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, folio, usuario_id, moneda_id, tipo_cambio, fecha, total, saldo, estatus, cliente_id) " &
            "SELECT t.id, 1, 900, 1, 1, 1, now(), 70, 0, 'LIQUIDADO', c.id FROM ven_tipos_documento t, c WHERE t.codigo='DE0101' RETURNING id) " &
            "INSERT INTO cxp_documentos_aplicaciones (id, documento_pago_id, documento_cargo_id, importe_aplicado) SELECT 900, p.id, 3, 70 FROM p"
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using

        ' The CxC/CxP step of the next start.
        SistemaBootstrap.AplicarCxCCxPPos()

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT string_agg(documento_cargo_id || ':' || importe_aplicado::numeric(18,2), ',' ORDER BY documento_cargo_id) FROM cob_documentos_aplicaciones", cn)
                Assert.Equal("2:50.00,3:70.00", Convert.ToString(cmd.ExecuteScalar()))
            End Using
        End Using
    End Sub

    ''' <summary>A type still under its old code with a document, while its new code is already in the catalog:
    ''' the next start's Ventas step goes through.</summary>
    <Fact>
    Public Sub Reinicio_TipoViejoConDocumentosYaConSuCodigoNuevo()
        If Not PrepararBaseVacia("teltarel_hboot_tipos") Then Return
        SistemaBootstrap.AsegurarBase()
        SistemaBootstrap.AplicarVentasPos()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            BaseDePrueba.Ejecutar(cn, "WITH t AS (INSERT INTO ven_tipos_documento (codigo, nombre) VALUES ('VTA_VENTA', 'Venta') RETURNING id) " &
                "INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, folio, fecha, total, saldo, estatus) SELECT t.id, 1, 1, now(), 0, 0, 'LIQUIDADO' FROM t")
        End Using
        SistemaBootstrap.AplicarVentasPos()
    End Sub

    ''' <summary>A company copy of a permissions catalog that lacks a column of global's, with a row of its own:
    ''' the next start keeps it.</summary>
    <Fact>
    Public Sub Reinicio_NoRetiraCatalogoDePermisosQueNoSePudoComparar()
        If Not PrepararBaseVacia("teltarel_hboot_perm") Then Return
        SistemaBootstrap.AsegurarBase()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            BaseDePrueba.Ejecutar(cn, "CREATE TABLE emp01.sis_perfil_permisos (perfil_id int, formulario_id int, puede_abrir boolean, UNIQUE (perfil_id, formulario_id)); INSERT INTO emp01.sis_perfil_permisos VALUES (1, 99, true)")
        End Using
        SistemaBootstrap.AsegurarBase()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Assert.Equal(1L, BaseDePrueba.Escalar(cn, "SELECT count(*) FROM pg_tables WHERE schemaname='emp01' AND tablename='sis_perfil_permisos'"))
        End Using
    End Sub

    ''' <summary>The shipped factory reports (database/reportes, whose columns carry no format), seeded by
    ''' the server's bootstrap on an empty database, read as not modified here.</summary>
    <Fact>
    Public Sub ReportesDeFabrica_RecienSembradosNoSeVenModificados()
        If Not PrepararBaseVacia("teltarel_hrep_test") Then Return
        SistemaBootstrap.AsegurarBase()

        Dim deFabrica = ReportesPos.ObtenerTodas().Where(Function(r) r.EmpresaId Is Nothing).ToList()
        Assert.NotEmpty(deFabrica)
        Assert.Empty(deFabrica.Where(Function(r) r.ModificadoLocalmente).Select(Function(r) r.Codigo))
    End Sub

    ''' <summary>A second company built by the bootstrap (--preparar-base --esquema hermana): an article with no
    ''' conversion factor here, inactive there under the same code, is equalized and active again there.</summary>
    <Fact>
    Public Sub Hermanas_ArticuloSinFactorSeIgualaAlla()
        If Not PrepararBaseVacia("teltarel_hherm_test") Then Return
        SistemaBootstrap.AsegurarBase()
        Conexion.EsquemaEmpresa = "hermana" : Conexion.ConfigurarComoServidor()
        SistemaBootstrap.AsegurarBase()
        Conexion.EsquemaEmpresa = "emp01" : Conexion.ConfigurarComoServidor()
        Dim id As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("INSERT INTO hermana.cat_articulos (empresa_id, codigo, descripcion, activo) VALUES (1, 'H1', 'Costal de frijol', false)", cn)
                cmd.ExecuteNonQuery()
            End Using
            Using cmd As New NpgsqlCommand("INSERT INTO emp01.cat_articulos (empresa_id, codigo, descripcion, activo, factor_conversion) VALUES (1, 'H1', 'Costal de frijol', true, NULL) RETURNING id", cn)
                id = CInt(cmd.ExecuteScalar())
            End Using
        End Using
        Dim r = AuditoriaProductosHermanasPos.Igualar(New IgualarProductosRequestDTO With {.Esquema = "hermana", .ArticuloIds = New List(Of Integer) From {id}})
        Assert.True(r.Igualados = 1, String.Join(" | ", r.Mensajes))
    End Sub

    ''' <summary>Drops the named database and points Conexion at it as the server does; False without
    ''' TELTAREL_TEST_PG.</summary>
    Private Shared Function PrepararBaseVacia(baseDatos As String) As Boolean
        Dim pg = Environment.GetEnvironmentVariable("TELTAREL_TEST_PG")
        If String.IsNullOrWhiteSpace(pg) Then Return False
        Dim b As New NpgsqlConnectionStringBuilder(pg) With {.Database = baseDatos}
        Using cn As New NpgsqlConnection(pg)
            cn.Open()
            Using cmd As New NpgsqlCommand("DROP DATABASE IF EXISTS " & b.Database & " WITH (FORCE)", cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Conexion.CargarConfiguracionConexion()
        Conexion.Server = b.Host : Conexion.Puerto = b.Port.ToString() : Conexion.Usuario = b.Username
        Conexion.Password = b.Password : Conexion.BaseDatos = b.Database : Conexion.EsquemaEmpresa = "emp01"
        Conexion.ConfigurarComoServidor()
        Return True
    End Function

End Class
