''' <summary>
''' Reporte de trazabilidad de solicitudes de traspaso: por solicitud muestra pedido,
''' surtido, recibido, faltantes y mercancia danada, de tal forma que no se pierda
''' la trazabilidad del pedido, lo surtido y lo recibido.
''' </summary>
Public Class ReporteTrazabilidadTraspasosForm
    Inherits Form

    ''' <summary>
    ''' The two pickers are read again by SubtituloActual when printing, so the printed range is
    ''' whatever they show at that moment, even if Consultar was not pressed after changing them.
    ''' </summary>
    Private ReadOnly dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly lblResumen As New Label() With {.Font = New Drawing.Font("Segoe UI", 9, FontStyle.Bold)}

    Public Sub New()
        Text = "Trazabilidad de solicitudes de traspaso"
        Width = 1300
        Height = 620
        ' Construir must run before the first Consultar, because it sets the default dates the
        ' first query uses; the theme is applied last, once every control exists.
        Construir()
        Consultar(Nothing, EventArgs.Empty)
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Controls.Add(New Label() With {.Text = "Desde", .Left = 20, .Top = 20, .Width = 50})
        dtpDesde.SetBounds(70, 17, 120, 24)
        ' The default range runs from one month back to today; opened on 15 March, the query
        ' covers 15 February to 15 March.
        dtpDesde.Value = Date.Today.AddMonths(-1)
        Controls.Add(dtpDesde)
        Controls.Add(New Label() With {.Text = "Hasta", .Left = 210, .Top = 20, .Width = 50})
        dtpHasta.SetBounds(260, 17, 120, 24)
        dtpHasta.Value = Date.Today
        Controls.Add(dtpHasta)

        Dim btn As New Button() With {.Text = "Consultar", .Left = 400, .Top = 16, .Width = 110}
        AddHandler btn.Click, AddressOf Consultar
        Controls.Add(btn)

        Dim btnImprimir As New Button() With {.Text = "Imprimir...", .Left = 520, .Top = 16, .Width = 110}
        ' Printing passes the grid as currently bound, with no totals rows.
        AddHandler btnImprimir.Click, Sub() ImprimirGrid(grid, "Trazabilidad de solicitudes de traspaso", SubtituloActual(), Nothing, Nothing)
        Controls.Add(btnImprimir)

        lblResumen.SetBounds(20, 52, 900, 24)
        Controls.Add(lblResumen)

        grid.SetBounds(20, 80, 1240, 490)
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells
        Controls.Add(grid)
    End Sub

    Private Function SubtituloActual() As String
        Return $"Del {dtpDesde.Value.ToString(FormatoFecha)} al {dtpHasta.Value.ToString(FormatoFecha)}"
    End Function

    Private Sub Consultar(sender As Object, e As EventArgs)
        Dim dt = ClienteApi.ObtenerReporteTrazabilidad(dtpDesde.Value, dtpHasta.Value)
        grid.DataSource = dt
        ' The id column stays in the table for the data but is hidden from the user.
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False

        ' ConfigurarColumna skips names the API did not return, so a missing column leaves the
        ' rest of the layout intact.
        ConfigurarColumna("rama", "Rama", 110)
        ConfigurarColumna("folio", "Folio", 100)
        ConfigurarColumna("fecha", "Fecha", 120)
        ConfigurarColumna("estatus", "Estatus", 90)
        ConfigurarColumna("almacen_solicitante", "Almacen solicitante", 150)
        ConfigurarColumna("sucursal_solicitante", "Sucursal", 120)
        ConfigurarColumna("usuario_solicitud", "Solicito", 120)
        ConfigurarColumna("pedido", "Pedido", 80)
        ConfigurarColumna("surtido", "Surtido", 80)
        ConfigurarColumna("pendiente_surtir", "Pend. surtir", 90)
        ConfigurarColumna("recibido", "Recibido", 80)
        ConfigurarColumna("faltante", "Faltante", 80)
        ConfigurarColumna("danada", "Dañada", 80)

        ' Faltante real = lo pedido que no se surtió; mercancía dañada aparte; pendiente
        ' de surtir = traspaso abierto que aún no se atiende (el reporte no oculta nada).
        Dim conFaltante = 0, conDanada = 0, conPendiente = 0
        ' Each request is counted at most once per category but can fall into several; with
        ' faltante values 2, 0 and 5 the count is 2. Each row needs numeric, non-null faltante,
        ' danada and pendiente_surtir, because Convert.ToDecimal cannot convert DBNull.
        For Each r As DataRow In dt.Rows
            If Convert.ToDecimal(r("faltante")) > 0 Then conFaltante += 1
            If Convert.ToDecimal(r("danada")) > 0 Then conDanada += 1
            If Convert.ToDecimal(r("pendiente_surtir")) > 0 Then conPendiente += 1
        Next
        lblResumen.Text = $"{dt.Rows.Count} solicitud(es) -- {conPendiente} con pendiente de surtir, {conFaltante} con faltante real, {conDanada} con mercancia dañada."
    End Sub

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

End Class
