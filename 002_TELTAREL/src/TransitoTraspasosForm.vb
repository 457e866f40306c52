' Reporte de mercancia en transito entre almacenes (traspasos entregados en una
' rama que todavia no se confirman en el destino). Es solo informativo.
Partial Public Class TransitoTraspasosForm
    Inherits Form

    ''' <summary>
    ''' The constructor lays out the controls before loading data, and applies the theme last, once
    ''' every control exists and the grid is bound.
    ''' </summary>
    Public Sub New()
        Me.Text = "Mercancia en transito"
        Me.Width = 1080
        Me.Height = 620
        Construir()
        Actualizar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim btnActualizar As New Button() With {.Text = "Actualizar", .Left = 20, .Top = 17, .Width = 120}
        ' Each click queries again and rebinds the grid, so the column setup in Actualizar runs
        ' again on the new columns.
        AddHandler btnActualizar.Click, Sub() Actualizar()
        Me.Controls.Add(btnActualizar)

        lblResumen.SetBounds(160, 21, 700, 24)
        Me.Controls.Add(lblResumen)

        grid.SetBounds(20, 55, 1020, 510)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        ' Autosizing is off so the fixed widths set in ConfigurarColumna are kept.
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Me.Controls.Add(grid)
    End Sub

    Private Sub Actualizar()
        Dim dt As DataTable = ClienteApi.ObtenerMercanciaEnTransito()
        grid.DataSource = dt

        ' Columnas internas (ids) fuera de la vista.
        For Each nombre In New String() {"surtido_id", "articulo_id", "unidad_id",
                                          "almacen_destino_id", "sucursal_destino_id",
                                          "rama_codigo"}
            ' The check lets a result without one of these columns load without error.
            If grid.Columns.Contains(nombre) Then grid.Columns(nombre).Visible = False
        Next

        ConfigurarColumna("rama", "Rama", 110)
        ConfigurarColumna("folio", "Folio surtido", 100)
        ConfigurarColumna("fecha_surtido", "Fecha surtido", 130)
        ConfigurarColumna("dias_en_transito", "Dias en transito", 100)
        ConfigurarColumna("codigo_articulo", "Codigo", 90)
        ConfigurarColumna("descripcion_articulo", "Articulo", 220)
        ConfigurarColumna("pendiente", "Cantidad", 90)
        ConfigurarColumna("unidad", "Unidad", 70)
        ConfigurarColumna("sucursal_origen", "Sucursal origen", 130)
        ConfigurarColumna("almacen_origen", "Almacen origen", 130)
        ConfigurarColumna("sucursal_destino", "Sucursal destino", 130)
        ConfigurarColumna("almacen_destino", "Almacen destino", 130)
        ConfigurarColumna("alcance", "Alcance", 110)

        ' Rows are counted separately from distinct surtido_id values. For example, rows with
        ' surtido_id 7, 7 and 9 give 3 renglones from 2 surtidos. An empty table shows 0 without
        ' running the query.
        Dim renglones As Integer = dt.Rows.Count
        Dim surtidos As Integer = If(renglones = 0, 0,
                                     dt.AsEnumerable().Select(Function(f) Convert.ToInt64(f("surtido_id"))).Distinct().Count())
        lblResumen.Text = renglones & " renglon(es) en transito, de " & surtidos &
                          " surtido(s) pendiente(s) de recepcion completa."
    End Sub

    ''' <summary>
    ''' Columns missing from the result are skipped silently, so the header list may name more
    ''' columns than the data has.
    ''' </summary>
    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub
End Class
