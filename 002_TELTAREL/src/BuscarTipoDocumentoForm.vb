''' <summary>
''' Pantalla de busqueda de tipos de documento para encabezados de captura.
''' </summary>
Public Partial Class BuscarTipoDocumentoForm
    Inherits Form
    Implements IFormBusqueda

    ''' <summary>
    ''' Seleccionar sets this just before the form closes with OK. It is exposed through SelectedId.
    ''' </summary>
    Public Property SelectedTipoDocumentoId As Integer
    Public ReadOnly Property SelectedId As Integer Implements IFormBusqueda.SelectedId
        Get
            Return SelectedTipoDocumentoId
        End Get
    End Property

    Public Sub New(Optional filtroInicial As String = "")
        Me.Text = "Buscar tipo de documento"
        Me.Width = 600
        Me.Height = 480
        Me.StartPosition = FormStartPosition.CenterParent

        Construir()
        ' The If turns a Nothing argument into an empty string, so Trim cannot fail on it.
        txtFiltro.Text = If(filtroInicial, "").Trim()
        Buscar()

        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim lblBuscar As New Label() With {.Text = "Buscar (codigo o nombre)", .Left = 20, .Top = 18, .Width = 300}
        Me.Controls.Add(lblBuscar)

        txtFiltro.SetBounds(20, 42, 360, 26)
        Me.Controls.Add(txtFiltro)

        ' Named handlers are used here instead of lambdas. Their Enter logic matches the other
        ' search forms.
        AddHandler txtFiltro.KeyDown, AddressOf TxtFiltroKeyDown
        modBusquedaDinamica.Vincular(txtFiltro, grid, AddressOf Buscar)

        Dim btnSeleccionar As New Button() With {.Text = "Seleccionar", .Left = 485, .Top = 40, .Width = 90}
        Me.Controls.Add(btnSeleccionar)
        AddHandler btnSeleccionar.Click, AddressOf Seleccionar

        grid.SetBounds(20, 80, 555, 340)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Me.Controls.Add(grid)

        AddHandler grid.CellDoubleClick, AddressOf Seleccionar
        AddHandler grid.KeyDown, AddressOf GridKeyDown

        Me.AcceptButton = btnSeleccionar
    End Sub

    ''' <summary>
    ''' When the filter box receives Enter, the search runs again. SuppressKeyPress keeps the key
    ''' from also being processed as a typed character.
    ''' </summary>
    Private Sub TxtFiltroKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            Buscar()
        End If
    End Sub

    Private Sub GridKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        ' The KeyEventArgs is passed on as plain EventArgs, which Seleccionar does not use.
        If e.KeyCode = Keys.Enter Then Seleccionar(sender, e)
    End Sub

    Private Sub Buscar()
        ' The filter is trimmed before the query, so leading or trailing spaces do not change the
        ' results.
        Dim tabla As DataTable = ClienteApi.BuscarTiposDocumento(txtFiltro.Text.Trim())
        ' Binding regenerates the columns, so the hiding and sizing below repeat on every search.
        grid.DataSource = tabla
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        ConfigurarColumna("codigo", "Codigo", 110)
        ConfigurarColumna("nombre", "Nombre", 220)
        ConfigurarColumna("genero", "Genero", 70)
        ConfigurarColumna("naturaleza", "Naturaleza", 90)
        ' The first row is preselected so the button or Enter on the grid picks the top match.
        If grid.Rows.Count > 0 Then grid.Rows(0).Selected = True
    End Sub

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub Seleccionar(ByVal sender As Object, ByVal e As EventArgs)
        ' There is no row to read on an empty grid or on the placeholder new row.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        SelectedTipoDocumentoId = CInt(grid.CurrentRow.Cells("id").Value)
        ' The id is stored before DialogResult and Close, so the caller can read SelectedId once
        ' ShowDialog returns OK.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class
