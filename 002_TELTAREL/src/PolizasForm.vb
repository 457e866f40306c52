''' <summary>
''' Shows accounting policies (polizas) for a date range in one grid, and the debit/credit lines of
''' the selected policy in a second grid. Construir lays out the controls and wires the events.
''' Buscar asks ClienteApi for the headers and binds them. Each selection change on the header grid
''' runs CargarDetalle, which fetches and binds that policy's lines. Both grids rebind on every
''' load, so their column captions and widths are reapplied through ConfigurarColumna after each
''' binding.
''' </summary>
Public Class PolizasForm
    Inherits Form

    Private ReadOnly dtpDesde As New DateTimePicker With {.Format = DateTimePickerFormat.[Short]}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Format = DateTimePickerFormat.[Short]}
    Private ReadOnly gridEncabezados As New DataGridView()
    Private ReadOnly gridDetalle As New DataGridView()

    Public Sub New()
        Me.Text = "Polizas"
        Me.Width = 980
        Me.Height = 680
        Me.Construir()
        ' An initial search runs once the controls exist, so the form opens already filled with
        ' the default range of one month back to today.
        Me.Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Controls.Add(New Label() With {.Text = "Desde", .Left = 20, .Top = 18, .Width = 50})
        dtpDesde.SetBounds(70, 15, 120, 24)
        dtpDesde.Value = Date.Today.AddMonths(-1)
        Controls.Add(dtpDesde)
        Controls.Add(New Label() With {.Text = "Hasta", .Left = 210, .Top = 18, .Width = 50})
        dtpHasta.SetBounds(260, 15, 120, 24)
        dtpHasta.Value = Date.Today
        Controls.Add(dtpHasta)

        Dim btnBuscar As New Button() With {.Text = "Buscar", .Left = 400, .Top = 14, .Width = 100}
        AddHandler btnBuscar.Click, Sub() Me.Buscar()
        Controls.Add(btnBuscar)

        Controls.Add(New Label() With {.Text = "Polizas", .Left = 20, .Top = 50,
                                       .Font = New Font(Me.Font.FontFamily, 9, FontStyle.Bold)})
        gridEncabezados.SetBounds(20, 72, 920, 220)
        gridEncabezados.ReadOnly = True
        gridEncabezados.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridEncabezados.AllowUserToAddRows = False
        gridEncabezados.RowHeadersVisible = False
        gridEncabezados.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        ' Every change of the selected header row, including the one caused by rebinding, calls
        ' the API again for that row's detail.
        AddHandler gridEncabezados.SelectionChanged, AddressOf Me.CargarDetalle
        Controls.Add(gridEncabezados)

        Controls.Add(New Label() With {.Text = "Detalle (cargo / abono)", .Left = 20, .Top = 300, .Width = 150, .Height = 18,
                                       .Font = New Font(Me.Font.FontFamily, 9, FontStyle.Bold)})
        gridDetalle.SetBounds(20, 324, 920, 260)
        gridDetalle.ReadOnly = True
        gridDetalle.AllowUserToAddRows = False
        gridDetalle.RowHeadersVisible = False
        gridDetalle.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(gridDetalle)
    End Sub

    Private Sub Buscar()
        ' Only the date parts are sent, so both ends of the range are whole days regardless of any
        ' time held in the pickers.
        Dim headers = ClienteApi.ObtenerPolizas(dtpDesde.Value.Date, dtpHasta.Value.Date)
        ' The old detail is cleared first; binding the headers can fire SelectionChanged and load
        ' the detail of the selected row, which must stay.
        gridDetalle.DataSource = Nothing
        gridEncabezados.DataSource = headers
        ' Columns are generated by the binding, so their captions and widths can only be set after
        ' DataSource is assigned.
        ConfigurarColumna(gridEncabezados, "id", "ID", 60)
        ConfigurarColumna(gridEncabezados, "fecha", "Fecha", 140)
        ConfigurarColumna(gridEncabezados, "tipo", "Tipo", 90)
        ConfigurarColumna(gridEncabezados, "concepto", "Concepto", 260)
        ConfigurarColumna(gridEncabezados, "origen_modulo", "Modulo", 90)
        ConfigurarColumna(gridEncabezados, "origen_tipo", "Origen", 120)
        ConfigurarColumna(gridEncabezados, "estatus", "Estatus", 100)
    End Sub

    Private Sub CargarDetalle(sender As Object, e As EventArgs)
        ' Skips loading when nothing is selected, for example when the search returned no
        ' policies.
        If gridEncabezados.CurrentRow Is Nothing OrElse gridEncabezados.CurrentRow.IsNewRow Then Exit Sub
        ' The header data must have an "id" column; its value is converted to a 64-bit policy key
        ' for the detail query.
        Dim idPoliza = Convert.ToInt64(gridEncabezados.CurrentRow.Cells("id").Value)
        Dim detalle = ClienteApi.ObtenerDetallePoliza(idPoliza)
        gridDetalle.DataSource = detalle
        ConfigurarColumna(gridDetalle, "codigo", "Cuenta", 90)
        ConfigurarColumna(gridDetalle, "nombre", "Nombre", 260)
        ConfigurarColumna(gridDetalle, "cargo", "Cargo", 110)
        ConfigurarColumna(gridDetalle, "abono", "Abono", 110)
        ConfigurarColumna(gridDetalle, "concepto", "Concepto", 300)
    End Sub

    ''' <summary>
    ''' Columns missing from the bound data are skipped silently, so a renamed API field simply
    ''' keeps its default caption and width.
    ''' </summary>
    Private Sub ConfigurarColumna(g As DataGridView, nombre As String, encabezado As String, ancho As Integer)
        If g.Columns.Contains(nombre) Then
            g.Columns(nombre).HeaderText = encabezado
            g.Columns(nombre).Width = ancho
        End If
    End Sub
End Class
