''' <summary>
''' Pantalla de busqueda de sucursales usada para popular campos cuando un
''' usuario las necesita.
''' </summary>
Public Partial Class BuscarSucursalForm
    Inherits Form
    Implements IFormBusqueda

    ''' <summary>
    ''' Seleccionar sets this just before the form closes with OK. Otherwise it keeps its default.
    ''' </summary>
    Public Property SelectedSucursalId As Integer
    Public ReadOnly Property SelectedId As Integer Implements IFormBusqueda.SelectedId
        Get
            Return SelectedSucursalId
        End Get
    End Property

    Public Sub New(Optional filtroInicial As String = "")
        Me.Text = "Buscar sucursal"
        Me.Width = 700
        Me.Height = 480
        Me.StartPosition = FormStartPosition.CenterParent

        Construir()
        txtFiltro.Text = filtroInicial
        ' This first search runs with the initial filter, so the grid opens already narrowed.
        Buscar()

        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim lblBuscar As New Label() With {.Text = "Buscar (nombre o domicilio)", .Left = 20, .Top = 18, .Width = 340}
        Me.Controls.Add(lblBuscar)

        txtFiltro.SetBounds(20, 42, 460, 26)
        Me.Controls.Add(txtFiltro)

        ' Enter is an input key of the filter box, so the accept button does not take it first.
        AddHandler txtFiltro.PreviewKeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then e.IsInputKey = True
        AddHandler txtFiltro.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then
                                              e.SuppressKeyPress = True
                                              Buscar()
                                          End If
                                      End Sub
        modBusquedaDinamica.Vincular(txtFiltro, grid, AddressOf Buscar)

        Dim btnSeleccionar As New Button() With {.Text = "Seleccionar", .Left = 585, .Top = 40, .Width = 90}
        Me.Controls.Add(btnSeleccionar)
        AddHandler btnSeleccionar.Click, AddressOf Seleccionar

        grid.SetBounds(20, 80, 655, 335)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Me.Controls.Add(grid)

        AddHandler grid.CellDoubleClick, AddressOf Seleccionar
        AddHandler grid.KeyDown, Sub(s, e)
                                     If e.KeyCode = Keys.Enter Then Seleccionar(s, e)
                                 End Sub

        ' With the button as AcceptButton, Enter outside the filter box selects the current row.
        Me.AcceptButton = btnSeleccionar
    End Sub

    Private Sub Buscar()
        ' Every search reloads the whole sucursal catalog and filters it locally through a
        ' DataView. The typed text never goes into the query.
        Dim data As DataTable = ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True)
        ' Single quotes are doubled so the RowFilter string literal stays closed. For example,
        ' O'Neil becomes O''Neil. [ % * are bracketed so LIKE takes them literally.
        Dim filter As String = txtFiltro.Text.Trim().Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
        Dim view As New DataView(data)
        ' An empty or blank filter leaves RowFilter unset, so every sucursal is shown.
        If filter <> "" Then
            ' The escaped text may match anywhere in either column. For example, typing centro
            ' gives nombre LIKE '%centro%' OR domicilio LIKE '%centro%'.
            view.RowFilter = String.Format("nombre LIKE '%{0}%' OR domicilio LIKE '%{1}%'", filter, filter)
        End If
        ' The grid is bound to the view rather than the table, so it shows only the filtered rows.
        grid.DataSource = view
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        ConfigurarColumna("nombre", "Nombre", 220)
        ConfigurarColumna("domicilio", "Domicilio", 280)
        ConfigurarColumna("telefono", "Telefono", 120)
        ' The top match is preselected so Enter or the button can take it.
        If grid.Rows.Count > 0 Then grid.Rows(0).Selected = True
    End Sub

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub Seleccionar(ByVal sender As Object, ByVal e As EventArgs)
        ' The guard returns when the grid is empty. It also returns on the placeholder new row,
        ' which has no id to read.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        SelectedSucursalId = CInt(grid.CurrentRow.Cells("id").Value)
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class
