''' <summary>
''' Dialog for picking a user: each search sends the trimmed filter text to
''' ClienteApi.BuscarUsuarios and rebinds the grid to the returned table. The id column is hidden,
''' and nombre and usuario are relabeled and sized when present. Seleccionar reads the hidden id of
''' the current row into SelectedUsuarioId and closes with OK, and IFormBusqueda exposes that value
''' as SelectedId.
''' </summary>
Public Class BuscarUsuarioForm
    Inherits Form
    Implements IFormBusqueda

    Private ReadOnly txtFiltro As New TextBox()
    Private ReadOnly grid As New DataGridView()

    ''' <summary>
    ''' Remains 0 unless Seleccionar ran.
    ''' </summary>
    Public Property SelectedUsuarioId As Integer
    Public ReadOnly Property SelectedId As Integer Implements IFormBusqueda.SelectedId
        Get
            Return SelectedUsuarioId
        End Get
    End Property

    Public Sub New(Optional filtroInicial As String = "")
        Text = "Buscar usuario"
        Width = 700
        Height = 480
        StartPosition = FormStartPosition.CenterScreen

        Construir()
        ' The initial filter is set before the first Buscar so the opening list is already
        ' narrowed.
        txtFiltro.Text = filtroInicial
        Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim lbl As New Label() With {.Text = "Buscar (nombre o usuario)", .Left = 20, .Top = 18, .Width = 340}
        Controls.Add(lbl)

        txtFiltro.SetBounds(20, 42, 460, 26)
        Controls.Add(txtFiltro)
        ' Enter in the search box runs a new search rather than selecting, unlike Enter in the
        ' grid.
        AddHandler txtFiltro.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then
                                              e.SuppressKeyPress = True
                                              Buscar()
                                          End If
                                      End Sub

        modBusquedaDinamica.Vincular(txtFiltro, grid, AddressOf Buscar)

        Dim btn As New Button() With {.Text = "Seleccionar", .Left = 585, .Top = 40, .Width = 90}
        Controls.Add(btn)
        AddHandler btn.Click, AddressOf Seleccionar

        grid.SetBounds(20, 80, 655, 335)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        ' Widths come from ConfigurarColumna instead of automatic sizing.
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)
        AddHandler grid.CellDoubleClick, AddressOf Seleccionar
        AddHandler grid.KeyDown, Sub(s, e)
                                     If e.KeyCode = Keys.Enter Then Seleccionar(s, e)
                                 End Sub
        AcceptButton = btn
    End Sub

    Private Sub Buscar()
        Dim dt As DataTable = ClienteApi.BuscarUsuarios(txtFiltro.Text.Trim())
        ' Columns are generated again on each rebind, so hiding and sizing must be repeated after
        ' every search.
        grid.DataSource = dt
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        ConfigurarColumna("nombre", "Nombre", 300)
        ConfigurarColumna("usuario", "Usuario", 200)
        If grid.Rows.Count > 0 Then grid.Rows(0).Selected = True
    End Sub

    ''' <summary>
    ''' Columns absent from the returned table are skipped without error.
    ''' </summary>
    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub Seleccionar(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        ' The id comes from the hidden column and is converted with CInt.
        SelectedUsuarioId = CInt(grid.CurrentRow.Cells("id").Value)
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
