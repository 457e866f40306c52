''' <summary>
''' Finds ledger accounts by code or name through ClienteApi.BuscarCuentasContables and returns the
''' chosen account's id, code and name. The constructor builds the controls and runs a first search
''' with an empty filter. Enter in the filter runs the search again through TxtFiltroKeyDown. The
''' button, a double click or Enter in the grid goes to Seleccionar, which stores the three values,
''' sets DialogResult to OK and closes.
''' </summary>
Public Class BuscarCuentaContableForm
    Inherits Form
    Implements IFormBusqueda

    Private ReadOnly txtFiltro As New TextBox()
    Private ReadOnly grid As New DataGridView()

    Public Property SelectedCuentaContableId As Integer
    Public Property SelectedCodigo As String
    ''' <summary>
    ''' Like SelectedCodigo, stays Nothing until a row is chosen.
    ''' </summary>
    Public Property SelectedNombre As String

    Public ReadOnly Property SelectedId As Integer Implements IFormBusqueda.SelectedId
        Get
            Return SelectedCuentaContableId
        End Get
    End Property

    Public Sub New()
        Me.Text = "Buscar cuenta contable"
        Me.Width = 620
        Me.Height = 480
        Me.StartPosition = FormStartPosition.CenterParent
        Construir()
        Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Me.Controls.Add(New Label() With {.Text = "Buscar (codigo o nombre)", .Left = 20, .Top = 18, .Width = 300})

        txtFiltro.SetBounds(20, 42, 380, 26)
        Me.Controls.Add(txtFiltro)
        ' Enter is an input key of the filter box, so the accept button does not take it first.
        AddHandler txtFiltro.PreviewKeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then e.IsInputKey = True
        AddHandler txtFiltro.KeyDown, AddressOf TxtFiltroKeyDown

        modBusquedaDinamica.Vincular(txtFiltro, grid, AddressOf Buscar)

        Dim btnSeleccionar As New Button() With {.Text = "Seleccionar", .Left = 505, .Top = 40, .Width = 90}
        Me.Controls.Add(btnSeleccionar)
        AddHandler btnSeleccionar.Click, AddressOf Seleccionar

        grid.SetBounds(20, 80, 575, 340)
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

    Private Sub TxtFiltroKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            ' Stops the Enter from also reaching the box as a typed character.
            e.SuppressKeyPress = True
            Buscar()
        End If
    End Sub

    Private Sub GridKeyDown(sender As Object, e As KeyEventArgs)
        ' Enter in the grid chooses the current row, the same as a double click.
        If e.KeyCode = Keys.Enter Then Seleccionar(sender, e)
    End Sub

    Private Sub Buscar()
        Dim dt = ClienteApi.BuscarCuentasContables(txtFiltro.Text.Trim())
        grid.DataSource = dt

        ' The id stays bound for Seleccionar but is hidden from view.
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        ConfigurarColumna("codigo", "Codigo", 100)
        ConfigurarColumna("nombre", "Nombre", 230)
        ConfigurarColumna("tipo_cuenta", "Tipo", 90)
        ConfigurarColumna("naturaleza", "Naturaleza", 90)

        ' Marks the first result as selected; an empty result marks nothing.
        If grid.Rows.Count > 0 Then grid.Rows(0).Selected = True
    End Sub

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        ' A column missing from the result is skipped instead of raising an error.
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub Seleccionar(sender As Object, e As EventArgs)
        ' Without a current row, as in an empty grid, nothing is chosen and the dialog stays open.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        ' The "id", "codigo" and "nombre" cells must all be in the result, and the id must convert
        ' to Integer.
        SelectedCuentaContableId = CInt(grid.CurrentRow.Cells("id").Value)
        SelectedCodigo = grid.CurrentRow.Cells("codigo").Value.ToString()
        SelectedNombre = grid.CurrentRow.Cells("nombre").Value.ToString()
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
