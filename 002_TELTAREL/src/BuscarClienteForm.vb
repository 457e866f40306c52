''' <summary>
''' Searches clients by code, name or RFC through ClienteApi.BuscarClientes, optionally limited to
''' one company, with or without inactive clients, and with or without a balance, then returns the
''' chosen client's id and name. The constructor builds the controls, copies the initial filter and
''' runs the first search. Enter in the filter and each change of the balance checkbox run the
''' search again. Choosing a row fills SelectedClienteId and SelectedNombre, sets DialogResult to OK
''' and closes; SelectedId returns the same id through IFormBusqueda.
''' </summary>
Public Class BuscarClienteForm
    Inherits Form
    Implements IFormBusqueda

    ''' <summary>
    ''' Zero or a negative value means no company filter; see Buscar.
    ''' </summary>
    Private ReadOnly empresaId As Integer
    ''' <summary>
    ''' Sent unchanged with every search.
    ''' </summary>
    Private ReadOnly incluirInactivos As Boolean
    Private ReadOnly txtFiltro As New TextBox()
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly chkSoloConSaldo As New CheckBox() With {.Text = "Solo con saldo"}

    Public Property SelectedClienteId As Integer
    ''' <summary>
    ''' Starts empty, so a caller reading it after a pick where no name could be read gets "" rather
    ''' than Nothing.
    ''' </summary>
    Public Property SelectedNombre As String = ""

    Public ReadOnly Property SelectedId As Integer Implements IFormBusqueda.SelectedId
        Get
            Return SelectedClienteId
        End Get
    End Property

    Public Sub New(Optional filtroInicial As String = "", Optional empresaId As Integer = 0, Optional incluirInactivos As Boolean = False)
        Me.empresaId = empresaId
        Me.incluirInactivos = incluirInactivos
        Me.Text = "Buscar cliente"
        Me.Width = 760
        Me.Height = 520
        Me.StartPosition = FormStartPosition.CenterParent
        Construir()
        ' Set after Construir so that the box exists; the text is stored as given, and Buscar
        ' trims it when searching.
        txtFiltro.Text = filtroInicial
        Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Me.Controls.Add(New Label() With {.Text = "Buscar (codigo, nombre o RFC)", .Left = 20, .Top = 18, .Width = 340})

        txtFiltro.SetBounds(20, 42, 520, 26)
        Me.Controls.Add(txtFiltro)
        AddHandler txtFiltro.KeyDown, Sub(s As Object, e As KeyEventArgs)
                                          If e.KeyCode = Keys.Enter Then
                                              e.SuppressKeyPress = True
                                              Buscar()
                                          End If
                                      End Sub

        ' Enter is an input key of the filter box, so the accept button does not take it first.
        AddHandler txtFiltro.PreviewKeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then e.IsInputKey = True

        modBusquedaDinamica.Vincular(txtFiltro, grid, AddressOf Buscar)

        chkSoloConSaldo.SetBounds(552, 44, 130, 22)
        ' The default comes from PreferenciasBusqueda and is applied before the handler below is
        ' attached, so it does not start an extra search while the form is being built.
        chkSoloConSaldo.Checked = PreferenciasBusqueda.SoloConSaldoPorDefecto
        Me.Controls.Add(chkSoloConSaldo)
        AddHandler chkSoloConSaldo.CheckedChanged, Sub() Buscar()

        Dim btnSeleccionar As New Button() With {.Text = "Seleccionar", .Left = 645, .Top = 76, .Width = 90}
        Me.Controls.Add(btnSeleccionar)
        AddHandler btnSeleccionar.Click, AddressOf Seleccionar

        grid.SetBounds(20, 108, 715, 347)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Me.Controls.Add(grid)
        AddHandler grid.CellDoubleClick, AddressOf Seleccionar
        AddHandler grid.KeyDown, Sub(s As Object, e As KeyEventArgs)
                                     If e.KeyCode = Keys.Enter Then Seleccionar(s, e)
                                 End Sub

        Me.AcceptButton = btnSeleccionar
    End Sub

    Private Sub Buscar()
        Dim termino = txtFiltro.Text.Trim()
        ' Example: an empresaId of 0 sends Nothing, and an empresaId of 5 sends 5.
        Dim empresaParam As Integer? = If(empresaId > 0, CType(empresaId, Integer?), Nothing)
        ' The two Nothing arguments and the True are fixed here; only the term, company, inactive
        ' flag and checkbox change between calls.
        Dim dt = ClienteApi.BuscarClientes(termino, empresaParam, incluirInactivos, Nothing, True, Nothing, chkSoloConSaldo.Checked)
        grid.DataSource = dt

        ' The id stays bound so that Seleccionar can read it, but the user does not see it.
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        ConfigurarColumna("codigo", "Codigo", 100)
        ConfigurarColumna("nombre", "Nombre", 300)
        ConfigurarColumna("rfc", "RFC", 130)
        ConfigurarColumna("telefono", "Telefono", 120)
        ConfigurarColumna("saldo", "Saldo", 120)
        ' Each column is styled only if the result has it, so a result without "ultimo_pago" still
        ' displays.
        ConfigurarColumna("ultimo_pago", "Ultimo cobro", 110)

        If grid.Rows.Count > 0 Then grid.Rows(0).Selected = True
    End Sub

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub Seleccionar(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        ' Requires an "id" cell whose value converts to Integer.
        SelectedClienteId = CInt(grid.CurrentRow.Cells("id").Value)
        ' The name is optional: if the column is missing or the cell holds Nothing, SelectedNombre
        ' keeps its previous value.
        If grid.Columns.Contains("nombre") AndAlso grid.CurrentRow.Cells("nombre").Value IsNot Nothing Then
            SelectedNombre = grid.CurrentRow.Cells("nombre").Value.ToString()
        End If
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
