''' <summary>
''' Lists authorization records for a date range and an optional search text in a read-only grid.
''' The constructor declares the selectable columns, builds the controls, sets up the module summary
''' on the motivo column and runs one search with the default range. Buscar runs again from the
''' button or from Enter in the text box. After each bind, Buscar sets its own headers and widths,
''' whose wording differs from the declared ones for tipo, motivo and detalle.
''' </summary>
Public Class AutorizacionesForm
    Inherits Form

    Private ReadOnly grid As New DataGridView()
    Private ReadOnly dtpDesde As New DateTimePicker()
    Private ReadOnly dtpHasta As New DateTimePicker()
    Private ReadOnly txtBuscar As New TextBox()

    Public Sub New()
        Me.Text = "Autorizaciones (candados de seguridad)"
        Me.Width = 1330
        Me.Height = 620

        SelectorColumnasGrid.Declarar(grid,
            SelectorColumnasGrid.ColumnaVisible("fecha", "Fecha/hora", 130),
            SelectorColumnasGrid.ColumnaVisible("tipo", "Modulo / documento", 150),
            SelectorColumnasGrid.ColumnaVisible("motivo", "Accion autorizada", 150),
            SelectorColumnasGrid.ColumnaVisible("solicito", "Solicito", 130),
            SelectorColumnasGrid.ColumnaVisible("autorizo", "Autorizo", 130),
            SelectorColumnasGrid.ColumnaVisible("documento", "Documento", 90),
            SelectorColumnasGrid.ColumnaVisible("caja", "Caja", 80),
            SelectorColumnasGrid.ColumnaVisible("valor_original", "Valor original", 110),
            SelectorColumnasGrid.ColumnaVisible("valor_nuevo", "Valor nuevo", 110),
            SelectorColumnasGrid.ColumnaVisible("detalle", "Observaciones", 260))

        Construir()
        PanelModulo.MostrarResumen(grid, "motivo", "")
        ' The first query runs at construction, over the range set in Construir.
        Buscar(Nothing, EventArgs.Empty)
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Me.Controls.Add(New Label() With {.Text = "Del", .Left = 20, .Top = 20, .Width = 30})
        dtpDesde.SetBounds(55, 17, 150, 26)
        dtpDesde.Format = DateTimePickerFormat.Short
        ' The default range runs from the first day of the current month to today.
        dtpDesde.Value = New DateTime(Date.Today.Year, Date.Today.Month, 1)
        Me.Controls.Add(dtpDesde)
        Me.Controls.Add(New Label() With {.Text = "Al", .Left = 220, .Top = 20, .Width = 25})
        dtpHasta.SetBounds(250, 17, 150, 26)
        dtpHasta.Format = DateTimePickerFormat.Short
        dtpHasta.Value = Date.Today
        Me.Controls.Add(dtpHasta)
        Me.Controls.Add(New Label() With {.Text = "Tipo/usuario/motivo", .Left = 420, .Top = 20, .Width = 130})
        txtBuscar.SetBounds(555, 17, 220, 26)
        Me.Controls.Add(txtBuscar)
        ' Enter in the search box runs the same query as the button.
        AddHandler txtBuscar.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then Buscar(s, EventArgs.Empty)
                                      End Sub

        Dim btnBuscar As New Button() With {.Text = "Buscar", .Left = 790, .Top = 15, .Width = 100}
        Me.Controls.Add(btnBuscar)
        AddHandler btnBuscar.Click, AddressOf Buscar

        grid.SetBounds(20, 55, 1275, 500)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Me.Controls.Add(grid)
    End Sub

    Private Sub Buscar(sender As Object, e As EventArgs)
        ' Only the date parts of both pickers are sent, and the search text is trimmed. The call
        ' is not inside a Try, so an API error propagates out of the handler.
        Dim dt = ClienteApi.ObtenerAutorizaciones(dtpDesde.Value.Date, dtpHasta.Value.Date, txtBuscar.Text.Trim())
        grid.DataSource = dt

        ConfigurarColumna("fecha", "Fecha/hora", 130)
        ConfigurarColumna("tipo", "Tipo de documento", 150)
        ConfigurarColumna("motivo", "Motivo", 150)
        ConfigurarColumna("solicito", "Solicito", 130)
        ConfigurarColumna("autorizo", "Autorizo", 130)
        ConfigurarColumna("documento", "Documento", 90)
        ConfigurarColumna("caja", "Caja", 80)
        ConfigurarColumna("valor_original", "Valor original", 110)
        ConfigurarColumna("valor_nuevo", "Valor nuevo", 110)
        ConfigurarColumna("detalle", "Detalle", 260)
    End Sub

    ''' <summary>
    ''' Columns absent from the returned table are skipped, so a narrower result still binds without
    ''' error.
    ''' </summary>
    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

End Class
