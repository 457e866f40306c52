''' <summary>Busqueda de refacciones (articulos) filtrando por codigo o descripcion.</summary>
Public Class BuscarRefaccionForm
    Inherits Form
    Implements IFormBusqueda

    ''' <summary>
    ''' Sent unchanged with every article query.
    ''' </summary>
    Private ReadOnly almacenId As Integer
    Private ReadOnly txtFiltro As New TextBox
    Private ReadOnly grid As New DataGridView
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
    ''' Builds the controls first, then sets the initial filter and runs a first search so the grid
    ''' opens already filled.
    ''' </summary>
    Public Sub New(almacenId As Integer, Optional filtroInicial As String = "")
        Me.almacenId = almacenId
        Me.Text = "Buscar refaccion"
        Me.Width = 900 : Me.Height = 560
        Me.StartPosition = FormStartPosition.CenterParent

        Construir()
        txtFiltro.Text = filtroInicial
        Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Me.Controls.Add(New Label With {.Text = "Buscar refaccion (codigo o descripcion)", .Left = 20, .Top = 18, .Width = 340})
        txtFiltro.SetBounds(20, 42, 620, 26)
        txtFiltro.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Me.Controls.Add(txtFiltro)
        AddHandler txtFiltro.KeyDown, Sub(s, e)
                                          ' SuppressKeyPress keeps the Enter key from reaching the
                                          ' text box. This form sets no AcceptButton, so Enter
                                          ' here only searches.
                                          If e.KeyCode = Keys.Enter Then e.SuppressKeyPress = True : Buscar()
                                      End Sub
        ' Busqueda dinamica: lo que escribe la persona va actualizando el resultado sin tener que pulsar Buscar.
        modBusquedaDinamica.Vincular(txtFiltro, grid, AddressOf Buscar)

        Dim btnSeleccionar As New Button With {.Text = "Seleccionar", .Left = 660, .Top = 41, .Width = 110, .Height = 28, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        Me.Controls.Add(btnSeleccionar)
        AddHandler btnSeleccionar.Click, AddressOf Seleccionar

        grid.SetBounds(20, 84, 850, 400)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Me.Controls.Add(grid)

        ' Seleccionar ignores its arguments, which is why Nothing is passed as the sender. Header
        ' double-clicks (RowIndex -1) are skipped.
        AddHandler grid.CellDoubleClick, Sub(s, e) If e.RowIndex >= 0 Then Seleccionar(Nothing, EventArgs.Empty)
    End Sub

    Private Sub Buscar()
        ' The filter text is sent as typed, without trimming.
        Dim dt = ClienteApi.ObtenerArticulosRefaccion(txtFiltro.Text, almacenId)
        grid.DataSource = dt
        Configurar("codigo", "Codigo", 130)
        Configurar("descripcion", "Descripcion", 420)
        Configurar("existencia", "Existencia", 100)
        Configurar("costo_promedio", "Costo prom.", 110)
        Configurar("tipo_producto", "Tipo", 120)
        ' The id column stays in the grid, hidden, so Seleccionar can still read it by name.
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        ' Existence and average cost take their numeric format from FormatoPos, and it is set
        ' again after each bind.
        If grid.Columns.Contains("existencia") Then grid.Columns("existencia").DefaultCellStyle.Format = FormatoPos.FormatoGrid()
        If grid.Columns.Contains("costo_promedio") Then grid.Columns("costo_promedio").DefaultCellStyle.Format = FormatoPos.FormatoGrid()
    End Sub

    Private Sub Configurar(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            ' Widths are fixed pixels because the grid uses AutoSizeColumnsMode.None; the anchors
            ' resize the grid but not its columns.
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub Seleccionar(sender As Object, e As EventArgs)
        ' Reads four columns by name, so the API result must include id, codigo, descripcion and
        ' costo_promedio. SelectedCosto carries the average cost back to the caller together with
        ' the id.
        If grid.CurrentRow Is Nothing Then Return
        SelectedArticuloId = Convert.ToInt32(grid.CurrentRow.Cells("id").Value)
        SelectedCodigo = grid.CurrentRow.Cells("codigo").Value.ToString()
        SelectedDescripcion = grid.CurrentRow.Cells("descripcion").Value.ToString()
        SelectedCosto = Convert.ToDecimal(grid.CurrentRow.Cells("costo_promedio").Value)
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class
