Imports System.Reflection
Imports System.Windows.Forms

' ClienteApi is one module per process (server URL, session token): tests that point it at a server
' must not run side by side.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' 002: the till-side screens against the built server, logged in as the factory admin.
Public Class ClienteCajaTests
    Inherits ClienteContraServidor

    Public Sub New(s As ServidorDelPanel)
        MyBase.New(s)
        Assert.NotNull(TELTAREL.Sesion.Actual)
    End Sub

    ' Locks: the screen loads the branch's locks, and ticking one saves it on the server.
    <Fact>
    Public Sub Candados_MarcarBajoCostoLoGuardaEnLaSucursal()
        Dim sucursalId = CInt(servidor.Consultar("SELECT MIN(id) FROM sis_sucursales"))
        TELTAREL.Sesion.SucursalPrincipalID = sucursalId
        Dim antes = TELTAREL.ClienteApi.ObtenerCandados(sucursalId).BloquearVentaBajoCosto
        Using f As New TELTAREL.CandadosForm()
            Dim chk = Campo(Of CheckBox)(f, "chkBajoCosto")
            Assert.Equal(antes, chk.Checked)
            chk.Checked = Not antes
        End Using
        Assert.Equal(Not antes, TELTAREL.ClienteApi.ObtenerCandados(sucursalId).BloquearVentaBajoCosto)
    End Sub

    ' Surprise counts and till cuts: the queries of the screens answer with their tables.
    <Fact>
    Public Sub ArqueosYCortes_LasConsultasDevuelvenSusTablas()
        Dim sucursalId = CInt(servidor.Consultar("SELECT MIN(id) FROM sis_sucursales"))
        Assert.NotNull(TELTAREL.ClienteApi.ObtenerArqueosCaja(sucursalId, 0, 0, Date.Today.AddDays(-7), Date.Today))
        Assert.NotNull(TELTAREL.ClienteApi.ObtenerCortesCaja(sucursalId, Date.Today.AddDays(-7), Date.Today))
        Assert.NotNull(TELTAREL.ClienteApi.ObtenerMovimientosCaja(sucursalId, "", "", Date.Today.AddDays(-7), Date.Today, Nothing))
        Assert.NotEmpty(TELTAREL.ClienteApi.ObtenerSucursalesConAcceso().Rows)
    End Sub

    ' Sales queries: the report and consultation screens load their tables without a message.
    <Fact>
    Public Sub ConsultasDeVentas_AbrenConSusTablas()
        For Each f As Form In {New TELTAREL.ConsultaVentasForm("VS0103"), New TELTAREL.ReportePendientesVentaForm("FACTURAR"), New TELTAREL.HistorialCancelacionesForm()}
            Using f
                Dim grid = f.Controls.OfType(Of DataGridView)().Single()
                Assert.IsType(Of DataTable)(grid.DataSource)
            End Using
        Next
    End Sub
End Class
