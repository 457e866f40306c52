''' <summary>
''' Shows a modal search dialog for service articles and reports the chosen article's id back to the
''' caller. Buscar reloads the grid from ClienteApi.ObtenerArticulosServicio using the filter text,
''' both when the dialog opens and when the user presses Enter in the filter. Seleccionar is reached
''' from the button or from a row double-click. It stores the current row's id in
''' SelectedArticuloId, which SelectedId exposes through IFormBusqueda, then closes the dialog with
''' DialogResult.OK.
''' </summary>
Public Class BuscarArticuloServicioForm
    Inherits Form
    Implements IFormBusqueda

    Public Property SelectedArticuloId As Integer
    ''' <summary>
    ''' Callers that only know IFormBusqueda read the same value, which stays 0 until a row is
    ''' selected.
    ''' </summary>
    Public ReadOnly Property SelectedId As Integer Implements IFormBusqueda.SelectedId
        Get
            Return SelectedArticuloId
        End Get
    End Property

    Private ReadOnly txtFiltro As New TextBox()
    Private ReadOnly grid As New DataGridView()

    Public Sub New(Optional filtroInicial As String = "")
        Text = "Buscar articulo de servicio"
        Width = 760
        Height = 500
        StartPosition = FormStartPosition.CenterParent
        Construir()
        ' The filter is filled after Construir and before the first Buscar, so the initial list
        ' already uses the caller's text.
        txtFiltro.Text = filtroInicial
        Buscar()
        ' The theme is applied last so it reaches every control that Construir added.
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Controls.Add(New Label() With {.Text = "Buscar (codigo o descripcion)", .Left = 20, .Top = 18, .Width = 320})
        txtFiltro.SetBounds(20, 42, 500, 26)
        txtFiltro.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(txtFiltro)
        AddHandler txtFiltro.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then
                                              ' Suppressing the key press keeps the Enter from
                                              ' being processed further by the text box, so it
                                              ' only triggers the search.
                                              e.SuppressKeyPress = True
                                              Buscar()
                                          End If
                                      End Sub
        Vincular(txtFiltro, grid, AddressOf Buscar)

        Dim btnSel As New Button() With {.Text = "Seleccionar", .Left = 540, .Top = 41, .Width = 110, .Height = 28, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        AddHandler btnSel.Click, AddressOf Seleccionar
        Controls.Add(btnSel)

        grid.SetBounds(20, 84, 710, 350)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)
        AddHandler grid.CellDoubleClick, Sub(s, e)
                                             ' A RowIndex of -1 is the column header row, so
                                             ' double-clicking a header does not select anything.
                                             If e.RowIndex >= 0 Then Seleccionar(Nothing, EventArgs.Empty)
                                         End Sub
    End Sub

    Private Sub Buscar()
        ' Assigning a new DataSource regenerates the columns, so the captions and widths below
        ' must be set again after every search. The Contains checks skip any column the result
        ' does not have.
        grid.DataSource = ClienteApi.ObtenerArticulosServicio(txtFiltro.Text)

        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        If grid.Columns.Contains("codigo") Then
            grid.Columns("codigo").HeaderText = "Codigo"
            grid.Columns("codigo").Width = 150
        End If
        If grid.Columns.Contains("descripcion") Then
            grid.Columns("descripcion").HeaderText = "Descripcion"
            grid.Columns("descripcion").Width = 500
        End If
    End Sub

    Private Sub Seleccionar(sender As Object, e As EventArgs)
        ' With an empty result there is no current row, and the dialog simply stays open.
        If grid.CurrentRow Is Nothing Then Exit Sub
        ' The hidden "id" column is still readable here.
        SelectedArticuloId = Convert.ToInt32(grid.CurrentRow.Cells("id").Value)
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
