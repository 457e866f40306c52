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
        Dim pg = Environment.GetEnvironmentVariable("TELTAREL_TEST_PG")
        If String.IsNullOrWhiteSpace(pg) Then Return
        Dim b As New NpgsqlConnectionStringBuilder(pg) With {.Database = "teltarel_hboot_test"}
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

End Class
