''' <summary>
''' Reporte de mercancia surtida para traspasos que aun no llega al destino.
''' </summary>
Public Class TransitoTraspasosForm
    Inherits Form

    Private ReadOnly grid As New DataGridView()
    Private ReadOnly lblResumen As New Label() With {.Font = New Drawing.Font("Segoe UI", 9, FontStyle.Bold)}

    Public Sub New()
        Text = "Mercancia en transito"
        Width = 1080 : Height = 620
        Construir()
        ' Construir must run first because Actualizar writes to the grid and label that it places
        ' on the form; the theme is applied last so it also reaches the columns and text produced
        ' by the first load.
        Actualizar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim btnActualizar As New Button() With {
            .Text = "Actualizar",
            .Left = 20,
            .Top = 17,
            .Width = 120
        }
        ' The button re-runs the same load as the constructor, so each click fetches fresh data
        ' rather than filtering rows already shown.
        AddHandler btnActualizar.Click, Sub() Actualizar()
        Controls.Add(btnActualizar)
        lblResumen.SetBounds(160, 21, 700, 24)
        Controls.Add(lblResumen)
        grid.SetBounds(20, 55, 1020, 510)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Controls.Add(grid)
    End Sub

    ''' <summary>
    ''' Assigning DataSource makes the grid regenerate its columns from the table, so the hiding and
    ''' header setup below must repeat after every bind.
    ''' </summary>
    Private Sub Actualizar()
        Dim tabla As DataTable = ClienteApi.ObtenerMercanciaEnTransito()
        grid.DataSource = tabla
        ' columnas tecnicas fuera de la vista
        For Each tecnica As String In {"surtido_id", "articulo_id", "unidad_id", "almacen_destino_id",
            "sucursal_destino_id", "rama_codigo"}
            ' The Contains check lets a result set that lacks any of these columns load without
            ' error.
            If grid.Columns.Contains(tecnica) Then grid.Columns(tecnica).Visible = False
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
        Dim renglones As Integer = tabla.Rows.Count
        ' Counts distinct surtido_id values, so rows with ids 7, 7, 8, 9, 9 report 5 rows from 3
        ' surtidos; an empty table short-circuits to 0 without touching the column.
        Dim surtidos As Integer = If(renglones = 0, 0,
            tabla.AsEnumerable().Select(Function(fila) Convert.ToInt64(fila("surtido_id"))).Distinct().Count())
        lblResumen.Text =
            renglones & " renglon(es) en transito, de " & surtidos & " surtido(s) pendiente(s) de recepcion completa."
    End Sub

    ''' <summary>
    ''' Columns not present in the current result are skipped silently.
    ''' </summary>
    Private Sub ConfigurarColumna(ByVal nombre As String, ByVal encabezado As String, ByVal ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

End Class
