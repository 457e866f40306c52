''' <summary>
''' Shows a modal dialog for choosing an expense family, filtered by name or code. The catalog is
''' fetched by ClienteApi on the first Buscar and kept in `catalogo`, so later searches only swap in
''' a new DataView over the same table. The filter box is tied to Buscar through
''' modBusquedaDinamica.Vincular. Double-click, Enter in the grid or the button runs Seleccionar,
''' which stores the row id and closes with OK.
''' </summary>
Public Class BuscarFamiliaGastoForm
    Inherits Form
    Implements IFormBusqueda

    Private ReadOnly txtFiltro As New TextBox()
    Private ReadOnly grid As New DataGridView()
    ''' <summary>
    ''' Filled lazily by Buscar and reused for the life of the form.
    ''' </summary>
    Private catalogo As DataTable
    Public Property SelectedFamiliaId As Integer

    Public ReadOnly Property SelectedId As Integer Implements IFormBusqueda.SelectedId
        Get
            Return SelectedFamiliaId
        End Get
    End Property

    Public Sub New(Optional filtroInicial As String = "")
        Me.Text = "Buscar familia de gasto"
        Me.Width = 620
        Me.Height = 480
        Me.StartPosition = FormStartPosition.CenterParent
        ' Controls must exist before Buscar binds the grid. The initial text is set between the
        ' two so the first search already applies it.
        Construir()
        txtFiltro.Text = filtroInicial
        Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Me.Controls.Add(New Label With {.Text = "Buscar (nombre o codigo)", .Left = 20, .Top = 18, .Width = 340})
        txtFiltro.SetBounds(20, 42, 440, 26)
        txtFiltro.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Me.Controls.Add(txtFiltro)
        modBusquedaDinamica.Vincular(txtFiltro, grid, AddressOf Buscar)

        Dim btnSeleccionar As New Button With {.Text = "Seleccionar", .Left = 475, .Top = 40, .Width = 110}
        btnSeleccionar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        Me.Controls.Add(btnSeleccionar)
        AddHandler btnSeleccionar.Click, AddressOf Seleccionar

        grid.SetBounds(20, 80, 565, 335)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Me.Controls.Add(grid)
        AddHandler grid.CellDoubleClick, AddressOf Seleccionar
        ' Enter in the grid accepts the current row. SuppressKeyPress keeps the key from going on
        ' to the grid.
        AddHandler grid.KeyDown, Sub(s, e)
                                     If e.KeyCode = Keys.Enter Then
                                         e.SuppressKeyPress = True
                                         Seleccionar(s, e)
                                     End If
                                 End Sub

        Me.AcceptButton = btnSeleccionar
    End Sub

    Private Sub Buscar()
        ' Only the first call fetches. Later filter changes work on the cached table without
        ' another request.
        If catalogo Is Nothing Then catalogo = ClienteApi.ObtenerFamiliasGasto(False)
        ' Trimmed, then quotes are doubled and `[ % *` are bracketed, so the typed text is matched
        ' literally inside the LIKE patterns below.
        Dim filtro = txtFiltro.Text.Trim().Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
        Dim vista As New DataView(catalogo)
        ' An empty filter leaves RowFilter unset, so the whole catalog shows.
        If filtro <> "" Then vista.RowFilter = $"nombre LIKE '%{filtro}%' OR codigo LIKE '%{filtro}%'"
        grid.DataSource = vista

        For Each c In {"id", "clave_base", "activo", "requiere_empleado", "cuenta_en_utilidad"}
            If grid.Columns.Contains(c) Then grid.Columns(c).Visible = False
        Next
        ConfigurarColumna("codigo", "Codigo", 90)
        ConfigurarColumna("nombre", "Familia", 330)
        ConfigurarColumna("conceptos", "Conceptos", 90)

        If grid.Rows.Count > 0 Then grid.Rows(0).Selected = True
    End Sub

    ''' <summary>
    ''' Unlike the company search, this does not force visibility; a missing column is skipped.
    ''' </summary>
    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub Seleccionar(sender As Object, e As EventArgs)
        ' With an empty result there is no current row, and the dialog stays open.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        SelectedFamiliaId = CInt(grid.CurrentRow.Cells("id").Value)
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class
