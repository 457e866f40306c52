' Shows one article's stock per warehouse and, when it has related presentations, a second grid of
' those with a total expressed in weight units. The constructor stores the article's id, code and
' description, builds the layout, loads the data, then applies the theme. Cargar fills the
' warehouse grid from ClienteApi, sums the stock, counts warehouses with positive stock, and then
' calls CargarHermanos. The presentations section is hidden when its API call throws, returns
' Nothing, or returns at most one row. Encabezado renames a column's header only when that column
' exists.
Imports System.Windows.Forms

Public Class ArticuloExistenciaAlmacenForm

    Private ReadOnly articuloId As Integer
    Private ReadOnly articuloCodigo As String
    Private ReadOnly articuloDescripcion As String

    ''' <summary>
    ''' Construir has to run before Cargar because Cargar binds data to the grids and labels that
    ''' Construir places. The theme is applied after both so that every control already exists when
    ''' it runs.
    ''' </summary>
    Public Sub New(articuloId As Integer, codigo As String, descripcion As String)
        Me.articuloId = articuloId
        Me.articuloCodigo = codigo
        Me.articuloDescripcion = descripcion
        Me.Text = "Existencia por almacen"
        Me.Width = 1000
        Me.Height = 700
        Me.MinimumSize = New Drawing.Size(820, 520)
        Me.StartPosition = FormStartPosition.CenterScreen
        Construir()
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Me.Controls.Add(New Label() With {
            .Text = articuloCodigo & " - " & articuloDescripcion,
            .Left = 20, .Top = 18, .Width = 940,
            .Font = New Drawing.Font(Me.Font, Drawing.FontStyle.Bold),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        })

        Dim grpExist As New GroupBox() With {
            .Text = "Donde esta",
            .Left = 15, .Top = 45, .Width = 950, .Height = 300,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        Me.Controls.Add(grpExist)

        ' The grid spans 22 to 262 inside a group that is 300 tall, which leaves room for the
        ' total label at 268.
        grid.SetBounds(12, 22, 926, 240)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.AllowUserToAddRows = False
        grid.ReadOnly = True
        grid.RowHeadersVisible = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grpExist.Controls.Add(grid)

        lblTotal.SetBounds(12, 268, 926, 22)
        lblTotal.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grpExist.Controls.Add(lblTotal)

        ' This group starts at 355, so it sits 10 pixels below the warehouse group, which ends at
        ' 45 + 300 = 345.
        grpHermanos.SetBounds(15, 355, 950, 265)
        grpHermanos.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Me.Controls.Add(grpHermanos)

        gridHermanos.SetBounds(12, 22, 926, 205)
        gridHermanos.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        gridHermanos.AllowUserToAddRows = False
        gridHermanos.ReadOnly = True
        gridHermanos.RowHeadersVisible = False
        gridHermanos.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridHermanos.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grpHermanos.Controls.Add(gridHermanos)

        lblConsolidado.SetBounds(12, 233, 926, 22)
        lblConsolidado.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grpHermanos.Controls.Add(lblConsolidado)

        ' The button's top of 628 places it just under the presentations group, which ends at 355
        ' + 265 = 620.
        Dim btn As New Button() With {
            .Text = "Cerrar", .Left = 855, .Top = 628, .Width = 110,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        }
        Me.Controls.Add(btn)
        AddHandler btn.Click, Sub() Me.Close()
    End Sub

    Private Sub Cargar()
        ' Nothing catches an exception here, unlike in CargarHermanos, so a failure propagates out
        ' of the constructor.
        Dim t As DataTable = ClienteApi.ObtenerExistenciaPorAlmacen(articuloId)
        grid.DataSource = t
        Encabezado(grid, "sucursal", "Sucursal")
        Encabezado(grid, "clave", "Clave")
        Encabezado(grid, "almacen", "Almacen")
        Encabezado(grid, "existencia", "Existencia")
        Encabezado(grid, "apartado", "Apartado")
        Encabezado(grid, "disponible", "Disponible")
        Encabezado(grid, "minimo", "Minimo")
        Encabezado(grid, "punto_reorden", "Reorden")
        Encabezado(grid, "maximo", "Maximo")
        Encabezado(grid, "ubicacion", "Ubicacion")
        ' Only the numeric columns get the shared grid format and right alignment. The Contains
        ' check skips any column the returned table lacks.
        For Each c In {"existencia", "apartado", "disponible", "minimo", "punto_reorden", "maximo"}
            If grid.Columns.Contains(c) Then
                grid.Columns(c).DefaultCellStyle.Format = FormatoPos.FormatoGrid()
                grid.Columns(c).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
        Next

        Dim total As Decimal = 0D
        Dim conExist As Integer = 0
        For Each r As DataRow In t.Rows
            ' Every row needs a non-null existencia, because Convert.ToDecimal throws on DBNull.
            ' CargarHermanos, by contrast, checks for null before converting.
            Dim ex = Convert.ToDecimal(r("existencia"))
            total += ex
            ' Only positive stock counts as a warehouse with stock; negative stock still lowers
            ' the total: 5, 0 and -2 give a total of 3 with 1 warehouse counted.
            If ex > 0D Then conExist += 1
        Next
        ' For example, 3 rows with stock 5, 0 and -2 read "3 almacen(es) visibles, 1 con
        ' existencia" followed by the money-formatted total of 3.
        lblTotal.Text = $"{t.Rows.Count} almacen(es) visibles, {conExist} con existencia. Total: {FormatoPos.Moneda(total)}"

        CargarHermanos()
    End Sub

    Private Sub CargarHermanos()
        Dim t As DataTable
        ' Any exception hides the whole presentations section instead of showing an error, so the
        ' warehouse data stays usable.
        Try
            t = ClienteApi.ObtenerHermanosArticulo(articuloId, Nothing)
        Catch
            grpHermanos.Visible = False
            Return
        End Try
        ' A single row leaves nothing to compare against, so the section is hidden in the same way
        ' as for a failed or empty result.
        If t Is Nothing OrElse t.Rows.Count <= 1 Then
            grpHermanos.Visible = False
            Return
        End If
        gridHermanos.DataSource = t
        ' The id column stays in the data source but is hidden from view.
        If gridHermanos.Columns.Contains("articulo_id") Then gridHermanos.Columns("articulo_id").Visible = False
        Encabezado(gridHermanos, "codigo", "Codigo")
        Encabezado(gridHermanos, "descripcion", "Descripcion")
        Encabezado(gridHermanos, "unidad_base", "Unidad")
        Encabezado(gridHermanos, "presentacion", "Presentacion")
        Encabezado(gridHermanos, "factor", "Factor")
        Encabezado(gridHermanos, "existencia", "Existencia")
        Encabezado(gridHermanos, "equivale_en_peso", "En peso")
        Encabezado(gridHermanos, "es_el_actual", "Es este")
        For Each c In {"factor", "existencia", "equivale_en_peso"}
            If gridHermanos.Columns.Contains(c) Then
                gridHermanos.Columns(c).DefaultCellStyle.Format = FormatoPos.FormatoGrid()
                gridHermanos.Columns(c).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
        Next
        ' El stock real del producto es un numero en unidad de peso
        Dim consolidado As Decimal = 0D
        ' Rows whose weight equivalent is null add nothing, yet they still count as presentations
        ' in the label. For example, 2.5, null and 1.5 give a total of 4.0 across 3 presentations.
        For Each r As DataRow In t.Rows
            If Not IsDBNull(r("equivale_en_peso")) Then
                consolidado += Convert.ToDecimal(r("equivale_en_peso"))
            End If
        Next
        lblConsolidado.Text = $"Consolidado del producto ({t.Rows.Count} presentaciones): {FormatoPos.Cantidad(consolidado)} en unidad de peso"
    End Sub

    ''' <summary>
    ''' When the column is missing, the header change is skipped silently, so a table lacking an
    ''' expected column still displays.
    ''' </summary>
    Private Shared Sub Encabezado(g As DataGridView, columna As String, texto As String)
        If g.Columns.Contains(columna) Then g.Columns(columna).HeaderText = texto
    End Sub
End Class
