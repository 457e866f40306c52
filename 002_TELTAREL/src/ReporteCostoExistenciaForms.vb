' Two forms list inventory valued at average cost, one filtered by warehouse and one by branch,
' and both work the same way. The constructor builds the controls, fills the filter combo with an
' extra first row whose id is DBNull, runs one query at once, and applies the theme last. Each
' query turns the combo's value into an optional id for the ClienteApi call, binds the returned
' table to the grid, records the subtitle for printing, relabels any known columns present, and
' totals the non-null valor_total cells into the footer label.
Imports System.Data
Imports System.Windows.Forms

Public Class ReporteExistenciaCostoAlmacenForm
    Inherits Form

    Private ReadOnly cboAlmacen As New ComboBox()
    ''' <summary>
    ''' Holds the subtitle from the most recent query; the constructor runs a query, so it is filled
    ''' before the form is shown.
    ''' </summary>
    Private subtituloConsulta As String = ""
    Private ReadOnly grid As New DataGridView()
    ''' <summary>
    ''' Footer that shows the summed valor_total and the number of rows returned by the last query.
    ''' </summary>
    Private ReadOnly lblTotal As New Label() With {.Font = New Drawing.Font("Segoe UI", 10, Drawing.FontStyle.Bold)}

    Public Sub New()
        Me.Text = "Existencia a costo promedio por almacen"
        Me.Width = 900
        Me.Height = 600
        Construir()
        ' The combo is loaded before the first query so that the query reads a selection from the
        ' bound list, and the theme comes after both, once every control exists.
        CargarAlmacenes()
        Consultar(Nothing, EventArgs.Empty)
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Me.Controls.Add(New Label() With {.Text = "Almacen", .Left = 20, .Top = 20, .Width = 60})
        cboAlmacen.SetBounds(90, 17, 260, 24)
        cboAlmacen.DropDownStyle = ComboBoxStyle.DropDownList
        Me.Controls.Add(cboAlmacen)

        Dim btnConsultar As New Button() With {.Text = "Consultar", .Left = 360, .Top = 16, .Width = 110}
        AddHandler btnConsultar.Click, AddressOf Consultar
        Me.Controls.Add(btnConsultar)

        Dim btnImprimir As New Button() With {.Text = "Imprimir...", .Left = 480, .Top = 16, .Width = 110}
        ' The subtitle is the one captured by the last query that ran, so it matches the grid
        ' rather than the current combo selection.
        AddHandler btnImprimir.Click, Sub() modImpresionGrid.ImprimirGrid(grid, "Existencia a costo promedio por almacen", subtituloConsulta, Nothing, Nothing)
        Me.Controls.Add(btnImprimir)

        grid.SetBounds(20, 56, 840, 460)
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells
        Me.Controls.Add(grid)

        lblTotal.SetBounds(20, 524, 500, 26)
        Me.Controls.Add(lblTotal)
    End Sub

    ''' <summary>
    ''' Maps the selected combo row to a print subtitle; the inserted row with a DBNull id, or no
    ''' selection at all, gives the all-warehouses wording.
    ''' </summary>
    Private Function SubtituloActual() As String
        Dim seleccion = TryCast(cboAlmacen.SelectedItem, DataRowView)
        If seleccion Is Nothing OrElse IsDBNull(seleccion("id")) Then
            Return "Todos los almacenes"
        End If
        Return "Almacen: " & seleccion("etiqueta").ToString()
    End Function

    ''' <summary>
    ''' Copies the catalog into a two-column table so that the combo can show a combined label while
    ''' its value stays the integer id.
    ''' </summary>
    Private Sub CargarAlmacenes()
        Dim tabla = ClienteApi.ObtenerCatalogoGenerico("cat_almacenes", True)
        Dim dt As New DataTable()
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("etiqueta", GetType(String))
        For Each fila As DataRow In tabla.Rows
            ' Each label joins the name and the code, so a row named Central with code A01 is
            ' shown as "Central (A01)".
            dt.Rows.Add(Convert.ToInt32(fila("id")), fila("nombre").ToString() & " (" & fila("codigo").ToString() & ")")
        Next
        dt = Sesion.FiltrarAlmacenesPermitidos(dt, "id")
        Dim todos = dt.NewRow()
        todos("id") = DBNull.Value
        todos("etiqueta") = "(todos)"
        dt.Rows.InsertAt(todos, 0)
        cboAlmacen.DataSource = dt
        cboAlmacen.DisplayMember = "etiqueta"
        cboAlmacen.ValueMember = "id"
    End Sub

    ''' <summary>
    ''' Also used as the Consultar button's Click handler, which is why it takes sender and e; the
    ''' constructor calls it with Nothing and EventArgs.Empty.
    ''' </summary>
    Private Sub Consultar(sender As Object, e As EventArgs)
        Dim idAlmacen As Integer? = Nothing
        If Not cboAlmacen.SelectedValue Is Nothing AndAlso Not IsDBNull(cboAlmacen.SelectedValue) Then
            idAlmacen = CInt(cboAlmacen.SelectedValue)
        End If
        Dim tabla = ClienteApi.ObtenerExistenciaCostoPorAlmacen(idAlmacen)
        grid.DataSource = tabla
        subtituloConsulta = SubtituloActual()
        ' Column setup must come after binding, because the grid creates its columns from the
        ' bound table.
        ConfigurarColumna("almacen", "Almacen", 160)
        ConfigurarColumna("codigo", "Codigo", 100)
        ConfigurarColumna("descripcion", "Descripcion", 240)
        ConfigurarColumna("existencia", "Existencia", 90)
        ConfigurarColumna("costo_promedio", "Costo prom. neto", 100)
        ConfigurarColumna("valor_total", "Valor total", 100)
        ' Null cells are skipped instead of counted as zero, but the row count still includes
        ' them: values 150.00, null and 49.50 give "Valor total: $199.50 (3 renglones)", formatted
        ' by N2 with the current culture's separators.
        Dim valorTotal As Decimal = 0D
        For Each fila As DataRow In tabla.Rows
            If Not fila.IsNull("valor_total") Then
                valorTotal += Convert.ToDecimal(fila("valor_total"))
            End If
        Next
        lblTotal.Text = "Valor total: $" & valorTotal.ToString("N2") & "   (" & tabla.Rows.Count & " renglones)"
    End Sub

    ''' <summary>
    ''' Columns missing from the returned table are ignored, so a result without one of the expected
    ''' columns still displays without an error.
    ''' </summary>
    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub
End Class

''' <summary>
''' Same flow as the warehouse form, but keyed by branch, with an extra sucursal column and the
''' catalog's nombre used directly as the combo text.
''' </summary>
Public Class ReporteExistenciaCostoSucursalForm
    Inherits Form

    Private ReadOnly cboSucursal As New ComboBox()
    Private subtituloConsulta As String = ""
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly lblTotal As New Label() With {.Font = New Drawing.Font("Segoe UI", 10, Drawing.FontStyle.Bold)}

    Public Sub New()
        Me.Text = "Existencia a costo promedio por sucursal"
        Me.Width = 900
        Me.Height = 600
        Construir()
        CargarSucursales()
        Consultar(Nothing, EventArgs.Empty)
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Me.Controls.Add(New Label() With {.Text = "Sucursal", .Left = 20, .Top = 20, .Width = 60})
        cboSucursal.SetBounds(90, 17, 260, 24)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList
        Me.Controls.Add(cboSucursal)

        Dim btnConsultar As New Button() With {.Text = "Consultar", .Left = 360, .Top = 16, .Width = 110}
        AddHandler btnConsultar.Click, AddressOf Consultar
        Me.Controls.Add(btnConsultar)

        Dim btnImprimir As New Button() With {.Text = "Imprimir...", .Left = 480, .Top = 16, .Width = 110}
        AddHandler btnImprimir.Click, Sub() modImpresionGrid.ImprimirGrid(grid, "Existencia a costo promedio por sucursal", subtituloConsulta, Nothing, Nothing)
        Me.Controls.Add(btnImprimir)

        grid.SetBounds(20, 56, 840, 460)
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells
        Me.Controls.Add(grid)

        lblTotal.SetBounds(20, 524, 500, 26)
        Me.Controls.Add(lblTotal)
    End Sub

    ''' <summary>
    ''' Reads nombre rather than a composed label, because the combo is bound straight to the
    ''' catalog table.
    ''' </summary>
    Private Function SubtituloActual() As String
        Dim seleccion = TryCast(cboSucursal.SelectedItem, DataRowView)
        If seleccion Is Nothing OrElse IsDBNull(seleccion("id")) Then
            Return "Todas las sucursales"
        End If
        Return "Sucursal: " & seleccion("nombre").ToString()
    End Function

    ''' <summary>
    ''' The "(todas)" row is created with NewRow on the catalog table itself, so that table must
    ''' have id and nombre columns and allow a DBNull id.
    ''' </summary>
    Private Sub CargarSucursales()
        Dim tabla = ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True)
        Dim todas = tabla.NewRow()
        todas("id") = DBNull.Value
        todas("nombre") = "(todas)"
        tabla.Rows.InsertAt(todas, 0)
        cboSucursal.DataSource = tabla
        cboSucursal.DisplayMember = "nombre"
        cboSucursal.ValueMember = "id"
    End Sub

    ''' <summary>
    ''' Passes Nothing as idSucursal when there is no selection or the "(todas)" row is selected;
    ''' otherwise the value is converted with CInt.
    ''' </summary>
    Private Sub Consultar(sender As Object, e As EventArgs)
        Dim idSucursal As Integer? = Nothing
        If Not cboSucursal.SelectedValue Is Nothing AndAlso Not IsDBNull(cboSucursal.SelectedValue) Then
            idSucursal = CInt(cboSucursal.SelectedValue)
        End If
        Dim tabla = ClienteApi.ObtenerExistenciaCostoPorSucursal(idSucursal)
        grid.DataSource = tabla
        subtituloConsulta = SubtituloActual()
        ConfigurarColumna("sucursal", "Sucursal", 140)
        ConfigurarColumna("almacen", "Almacen", 140)
        ConfigurarColumna("codigo", "Codigo", 100)
        ConfigurarColumna("descripcion", "Descripcion", 220)
        ConfigurarColumna("existencia", "Existencia", 90)
        ConfigurarColumna("costo_promedio", "Costo prom. neto", 100)
        ConfigurarColumna("valor_total", "Valor total", 100)
        ' Totals the non-null valor_total cells only, while the row count in the label covers
        ' every returned row.
        Dim valorTotal As Decimal = 0D
        For Each fila As DataRow In tabla.Rows
            If Not fila.IsNull("valor_total") Then
                valorTotal += Convert.ToDecimal(fila("valor_total"))
            End If
        Next
        lblTotal.Text = "Valor total: $" & valorTotal.ToString("N2") & "   (" & tabla.Rows.Count & " renglones)"
    End Sub

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub
End Class
