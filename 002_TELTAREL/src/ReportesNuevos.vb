' Two read-only inventory reports at average cost: one is filtered by warehouse and one by branch,
' and both follow the same flow. Each form builds its controls and fills a selector that has an
' "all" row at position 0. It then runs an initial query, so the grid is populated as soon as the
' form opens. Each query passes the chosen id, or Nothing for "all", to ClienteApi and binds the
' returned table to the grid. It then relabels the known columns and totals valor_total into a
' bold label. The print button sends the grid and a subtitle built from the current selection to
' modImpresionGrid.
Imports TELTAREL.Core

''' <summary>Existencia a costo promedio agrupada por almacen (con monto).</summary>
Public Class ReporteExistenciaCostoAlmacenForm
    Inherits Form

    Private ReadOnly cboAlmacen As New ComboBox()
    Private ReadOnly grid As New DataGridView()
    ''' <summary>
    ''' Consultar rewrites this label on every run with the sum of valor_total and the number of
    ''' returned rows.
    ''' </summary>
    Private ReadOnly lblTotal As New Label() With {.Font = New Font("Segoe UI", 10, FontStyle.Bold)}

    Public Sub New()
        Text = "Existencia a costo promedio por almacen"
        Width = 900
        Height = 600
        Construir()
        CargarAlmacenes()
        Consultar(Nothing, EventArgs.Empty)
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Controls.Add(New Label() With {.Text = "Almacen", .Left = 20, .Top = 20, .Width = 60})
        cboAlmacen.SetBounds(90, 17, 260, 24)
        cboAlmacen.DropDownStyle = ComboBoxStyle.DropDownList
        Controls.Add(cboAlmacen)

        Dim btnConsultar As New Button() With {.Text = "Consultar", .Left = 360, .Top = 16, .Width = 110}
        AddHandler btnConsultar.Click, AddressOf Consultar
        Controls.Add(btnConsultar)

        Dim btnImprimir As New Button() With {.Text = "Imprimir...", .Left = 480, .Top = 16, .Width = 110}
        ' SubtituloActual is evaluated on each click, so the subtitle comes from whatever the
        ' combo shows at print time.
        AddHandler btnImprimir.Click, Sub(s, e) modImpresionGrid.ImprimirGrid(grid, "Existencia a costo promedio por almacen", SubtituloActual(), Nothing, Nothing)
        Controls.Add(btnImprimir)

        grid.SetBounds(20, 56, 840, 460)
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Controls.Add(grid)

        lblTotal.SetBounds(20, 524, 500, 26)
        Controls.Add(lblTotal)
    End Sub

    Private Function SubtituloActual() As String
        Dim drv = TryCast(cboAlmacen.SelectedItem, DataRowView)
        If drv Is Nothing OrElse IsDBNull(drv("id")) Then Return "Todos los almacenes"
        Return "Almacen: " & drv("etiqueta").ToString()
    End Function

    Private Sub CargarAlmacenes()
        Dim t As DataTable = ClienteApi.ObtenerCatalogoGenerico("cat_almacenes", True)
        Dim dt As New DataTable()
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("etiqueta", GetType(String))
        ' Each label combines name and code. For example, nombre "Central" and codigo "A1" give
        ' "Central (A1)". Convert.ToInt32 throws if a catalog id is null.
        For Each r As DataRow In t.Rows
            dt.Rows.Add(Convert.ToInt32(r("id")), r("nombre").ToString() & " (" & r("codigo").ToString() & ")")
        Next
        dt = Sesion.FiltrarAlmacenesPermitidos(dt, "id")
        Dim todos As DataRow = dt.NewRow()
        todos("id") = DBNull.Value
        todos("etiqueta") = "(todos)"
        dt.Rows.InsertAt(todos, 0)
        cboAlmacen.DataSource = dt
        cboAlmacen.DisplayMember = "etiqueta"
        cboAlmacen.ValueMember = "id"
    End Sub

    Private Sub Consultar(sender As Object, e As EventArgs)
        Dim idAlm As Integer? = Nothing
        If cboAlmacen.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cboAlmacen.SelectedValue) Then
            idAlm = CInt(cboAlmacen.SelectedValue)
        End If
        Dim t As DataTable = ClienteApi.ObtenerExistenciaCostoPorAlmacen(idAlm)
        grid.DataSource = t
        ' Headers and widths can only be set after binding, because the grid generates its columns
        ' from the returned table.
        ConfigurarColumna("almacen", "Almacen", 160)
        ConfigurarColumna("codigo", "Codigo", 100)
        ConfigurarColumna("descripcion", "Descripcion", 240)
        ConfigurarColumna("existencia", "Existencia", 90)
        ConfigurarColumna("costo_promedio", "Costo prom. neto", 100)
        ConfigurarColumna("valor_total", "Valor total", 100)
        Dim total As Decimal = 0
        For Each r As DataRow In t.Rows
            ' Rows with a null valor_total add nothing to the sum but still count as rows. For
            ' example, values 100.50, null and 20 give 120.50 with 3 rows.
            If Not r.IsNull("valor_total") Then total += Convert.ToDecimal(r("valor_total"))
        Next
        ' N2 formatting uses the current culture's separators and two decimals.
        lblTotal.Text = "Valor total: $" & total.ToString("N2") & "   (" & t.Rows.Count & " renglones)"
    End Sub

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        ' The Contains check lets a column that the API did not return be skipped silently instead
        ' of throwing.
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub
End Class

''' <summary>Existencia a costo promedio agrupada por sucursal (con monto).</summary>
Public Class ReporteExistenciaCostoSucursalForm
    Inherits Form

    Private ReadOnly cboSucursal As New ComboBox()
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly lblTotal As New Label() With {.Font = New Font("Segoe UI", 10, FontStyle.Bold)}

    Public Sub New()
        Text = "Existencia a costo promedio por sucursal"
        Width = 900
        Height = 600
        Construir()
        CargarSucursales()
        Consultar(Nothing, EventArgs.Empty)
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Controls.Add(New Label() With {.Text = "Sucursal", .Left = 20, .Top = 20, .Width = 60})
        cboSucursal.SetBounds(90, 17, 260, 24)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList
        Controls.Add(cboSucursal)

        Dim btnConsultar As New Button() With {.Text = "Consultar", .Left = 360, .Top = 16, .Width = 110}
        AddHandler btnConsultar.Click, AddressOf Consultar
        Controls.Add(btnConsultar)

        Dim btnImprimir As New Button() With {.Text = "Imprimir...", .Left = 480, .Top = 16, .Width = 110}
        AddHandler btnImprimir.Click, Sub(s, e) modImpresionGrid.ImprimirGrid(grid, "Existencia a costo promedio por sucursal", SubtituloActual(), Nothing, Nothing)
        Controls.Add(btnImprimir)

        grid.SetBounds(20, 56, 840, 460)
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Controls.Add(grid)

        lblTotal.SetBounds(20, 524, 500, 26)
        Controls.Add(lblTotal)
    End Sub

    Private Function SubtituloActual() As String
        Dim drv = TryCast(cboSucursal.SelectedItem, DataRowView)
        If drv Is Nothing OrElse IsDBNull(drv("id")) Then Return "Todas las sucursales"
        Return "Sucursal: " & drv("nombre").ToString()
    End Function

    Private Sub CargarSucursales()
        ' The catalog table is bound directly, with no permission filter and no combined label.
        ' Its id column must accept DBNull for the inserted "(todas)" row.
        Dim t As DataTable = ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True)
        Dim todos As DataRow = t.NewRow()
        todos("id") = DBNull.Value
        todos("nombre") = "(todas)"
        t.Rows.InsertAt(todos, 0)
        cboSucursal.DataSource = t
        cboSucursal.DisplayMember = "nombre"
        cboSucursal.ValueMember = "id"
    End Sub

    Private Sub Consultar(sender As Object, e As EventArgs)
        Dim idSuc As Integer? = Nothing
        ' As in the warehouse report, DBNull or Nothing leaves idSuc as Nothing, so all branches
        ' are queried.
        If cboSucursal.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cboSucursal.SelectedValue) Then
            idSuc = CInt(cboSucursal.SelectedValue)
        End If
        Dim t As DataTable = ClienteApi.ObtenerExistenciaCostoPorSucursal(idSuc)
        grid.DataSource = t
        ' The branch report adds a sucursal column, so its widths differ from the warehouse
        ' report's.
        ConfigurarColumna("sucursal", "Sucursal", 140)
        ConfigurarColumna("almacen", "Almacen", 140)
        ConfigurarColumna("codigo", "Codigo", 100)
        ConfigurarColumna("descripcion", "Descripcion", 220)
        ConfigurarColumna("existencia", "Existencia", 90)
        ConfigurarColumna("costo_promedio", "Costo prom. neto", 100)
        ConfigurarColumna("valor_total", "Valor total", 100)
        Dim total As Decimal = 0
        For Each r As DataRow In t.Rows
            ' Null valor_total rows are skipped in the total but still included in the row count.
            If Not r.IsNull("valor_total") Then total += Convert.ToDecimal(r("valor_total"))
        Next
        lblTotal.Text = "Valor total: $" & total.ToString("N2") & "   (" & t.Rows.Count & " renglones)"
    End Sub

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        ' Only columns present in the returned table are relabelled. Any other column keeps its
        ' generated header.
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub
End Class
