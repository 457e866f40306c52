''' <summary>
''' Pantalla de busqueda de articulos de tipo refaccion, usada para
''' popular campos de codigo, descripcion y costo.
''' </summary>
Public Partial Class BuscarRefaccionForm
    Inherits Form
    Implements IFormBusqueda

    ''' <summary>
    ''' Seleccionar fills these from the current row just before the form closes with OK.
    ''' </summary>
    Public Property SelectedArticuloId As Integer
    Public Property SelectedCodigo As String
    Public Property SelectedDescripcion As String
    Public Property SelectedCosto As Decimal
    Public ReadOnly Property SelectedId As Integer Implements IFormBusqueda.SelectedId
        Get
            Return SelectedArticuloId
        End Get
    End Property

    ''' <summary>
    ''' almacenId is stored before Buscar, which passes it to every query.
    ''' </summary>
    Public Sub New(almacenId As Integer, Optional filtroInicial As String = "")
        Me.almacenId = almacenId
        Me.Text = "Buscar refaccion"
        Me.Width = 900
        Me.Height = 560
        Me.StartPosition = FormStartPosition.CenterParent

        ' Construir must run first so the filter box and grid exist and are wired before the
        ' initial search fills them.
        Construir()
        txtFiltro.Text = filtroInicial
        Buscar()

        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Me.Controls.Add(New Label() With {.Text = "Buscar refaccion (codigo o descripcion)", .Left = 20, .Top = 18, .Width = 340})
        txtFiltro.SetBounds(20, 42, 620, 26)
        ' The anchors let the filter box widen and keep the button at the right edge when the form
        ' is resized. The grid below stretches both ways.
        txtFiltro.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Me.Controls.Add(txtFiltro)

        ' This form sets no AcceptButton and the grid has no Enter handler. Enter in the filter
        ' box searches, and SuppressKeyPress keeps it from being typed into the box.
        AddHandler txtFiltro.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then
                                              e.SuppressKeyPress = True
                                              Buscar()
                                          End If
                                      End Sub
        modBusquedaDinamica.Vincular(txtFiltro, grid, AddressOf Buscar)

        Dim btnSeleccionar As New Button() With {.Text = "Seleccionar", .Left = 660, .Top = 41, .Width = 110, .Height = 28, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        Me.Controls.Add(btnSeleccionar)
        AddHandler btnSeleccionar.Click, AddressOf Seleccionar

        grid.SetBounds(20, 84, 850, 400)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Me.Controls.Add(grid)

        ' Header double-clicks report RowIndex -1 and are ignored, so only a data row selects.
        AddHandler grid.CellDoubleClick, Sub(s, e)
                                             If e.RowIndex >= 0 Then Seleccionar(Nothing, EventArgs.Empty)
                                         End Sub
    End Sub

    Private Sub Buscar()
        ' The filter is passed exactly as typed, without trimming, together with the warehouse id.
        Dim t As DataTable = ClienteApi.ObtenerArticulosRefaccion(txtFiltro.Text, almacenId)
        ' Binding regenerates the columns, so the headers, widths and formats below are reapplied
        ' after every search.
        grid.DataSource = t
        Configurar("codigo", "Codigo", 130)
        Configurar("descripcion", "Descripcion", 420)
        Configurar("existencia", "Existencia", 100)
        Configurar("costo_promedio", "Costo prom.", 110)
        Configurar("tipo_producto", "Tipo", 120)
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        ' Stock and average cost share the one grid number format from FormatoPos.
        If grid.Columns.Contains("existencia") Then grid.Columns("existencia").DefaultCellStyle.Format = FormatoPos.FormatoGrid()
        If grid.Columns.Contains("costo_promedio") Then grid.Columns("costo_promedio").DefaultCellStyle.Format = FormatoPos.FormatoGrid()
    End Sub

    Private Sub Configurar(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub Seleccionar(ByVal sender As Object, ByVal e As EventArgs)
        ' Only a missing current row is checked. AllowUserToAddRows is off, so there is no
        ' placeholder row to skip.
        If grid.CurrentRow Is Nothing Then Return
        SelectedArticuloId = Convert.ToInt32(grid.CurrentRow.Cells("id").Value)
        SelectedCodigo = grid.CurrentRow.Cells("codigo").Value.ToString()
        SelectedDescripcion = grid.CurrentRow.Cells("descripcion").Value.ToString()
        ' SelectedCosto is read from costo_promedio, the same column shown as "Costo prom.".
        SelectedCosto = Convert.ToDecimal(grid.CurrentRow.Cells("costo_promedio").Value)
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class
