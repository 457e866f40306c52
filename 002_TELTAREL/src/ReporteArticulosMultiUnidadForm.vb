''' <summary>
''' Lists articles that have an alternate unit of measure, showing each one's base unit, alternate
''' unit and conversion factor in a fixed-size grid. Construir lays out two buttons, the grid and a
''' count label. Consultar reloads the table from ClienteApi and relabels its columns; it runs in
''' the constructor and again on each button click.
''' </summary>
Public Class ReporteArticulosMultiUnidadForm
    Inherits Form

    Private ReadOnly grid As New DataGridView
    Private ReadOnly lblTotal As New Label With {.Font = New Font("Segoe UI", 10, FontStyle.Bold)}

    Public Sub New()
        Text = "Articulos con mas de una unidad de medida"
        Width = 780
        Height = 560
        Construir()
        ' Called directly rather than on Shown, so the grid is filled before the form is
        ' displayed. Consultar does not use the sender or event arguments.
        Consultar(Nothing, EventArgs.Empty)
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim btnConsultar As New Button With {.Text = "Consultar", .Left = 20, .Top = 16, .Width = 110}
        AddHandler btnConsultar.Click, AddressOf Consultar
        Controls.Add(btnConsultar)

        Dim btnImprimir As New Button With {.Text = "Imprimir...", .Left = 140, .Top = 16, .Width = 110}
        AddHandler btnImprimir.Click, Sub() ImprimirGrid(grid, "Articulos con mas de una unidad de medida", "", Nothing, Nothing)
        Controls.Add(btnImprimir)

        grid.SetBounds(20, 56, 720, 420)
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)

        lblTotal.SetBounds(20, 484, 400, 26)
        Controls.Add(lblTotal)
    End Sub

    Private Sub Consultar(sender As Object, e As EventArgs)
        Dim tabla As DataTable = ClienteApi.ObtenerArticulosMultiUnidad()
        grid.DataSource = tabla
        ConfigurarColumna("codigo", "Codigo", 100)
        ConfigurarColumna("descripcion", "Descripcion", 260)
        ConfigurarColumna("unidad_base", "Unidad base", 100)
        ConfigurarColumna("unidad_alterna", "Unidad alterna", 110)
        ConfigurarColumna("factor_conversion", "Factor", 100)
        ' The count is the number of rows in the table, so 12 rows give "12 articulos con unidad
        ' alterna".
        lblTotal.Text = tabla.Rows.Count & " articulos con unidad alterna"
    End Sub

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub
End Class
