''' <summary>
''' Buscador de usuarios: filtra en vivo por nombre o
''' usuario y devuelve el Id seleccionado en SelectedUsuarioId.
''' </summary>
Public Class BuscarUsuarioForm
    Inherits Form
    Implements IFormBusqueda

    Private ReadOnly txtFiltro As New TextBox
    Private ReadOnly grid As New DataGridView
    ''' <summary>
    ''' Stays 0 until Seleccionar stores an id. Callers can also set it through the public setter.
    ''' </summary>
    Private _SelectedUsuarioId As Integer
    Public Property SelectedUsuarioId As Integer
        Get
            Return _SelectedUsuarioId
        End Get
        Set(value As Integer)
            _SelectedUsuarioId = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the same id for IFormBusqueda callers.
    ''' </summary>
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
        ' Setting the text does not load the grid on its own, so Buscar is called right after to
        ' fill it with the first results.
        txtFiltro.Text = filtroInicial
        Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Controls.Add(New Label() With {.Text = "Buscar (nombre o usuario)", .Left = 20, .Top = 18, .Width = 340})
        txtFiltro.SetBounds(20, 42, 460, 26)
        Controls.Add(txtFiltro)
        ' In this form Enter in the filter box runs a new search rather than choosing a row.
        AddHandler txtFiltro.KeyDown, Sub(s, e)
                                         If e.KeyCode = Keys.Enter Then
                                             e.SuppressKeyPress = True
                                             Buscar()
                                         End If
                                     End Sub
        TELTAREL.modBusquedaDinamica.Vincular(txtFiltro, grid, AddressOf Buscar)

        Dim btn As New Button() With {.Text = "Seleccionar", .Left = 585, .Top = 40, .Width = 90}
        Controls.Add(btn)
        AddHandler btn.Click, AddressOf Seleccionar

        grid.SetBounds(20, 80, 655, 335)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)
        AddHandler grid.CellDoubleClick, AddressOf Seleccionar
        AddHandler grid.KeyDown, Sub(s, e)
                                     ' Enter on the grid is not suppressed here, unlike the filter
                                     ' box.
                                     If e.KeyCode = Keys.Enter Then Seleccionar(s, e)
                                 End Sub
        AcceptButton = btn
    End Sub

    Private Sub Buscar()
        ' Each search calls ClienteApi.BuscarUsuarios with the trimmed text and rebinds the grid
        ' to the returned table. Because the columns come from that table, hiding and captions are
        ' applied again after every rebind.
        Dim tabla = ClienteApi.BuscarUsuarios(txtFiltro.Text.Trim)
        grid.DataSource = tabla
        ' The id column is hidden but is still read by Seleccionar.
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        ConfigurarColumna("nombre", "Nombre", 300)
        ConfigurarColumna("usuario", "Usuario", 200)
        If grid.Rows.Count > 0 Then grid.Rows(0).Selected = True
    End Sub

    ''' <summary>
    ''' Does nothing when the column is missing, so a table without nombre or usuario does not
    ''' throw.
    ''' </summary>
    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub Seleccionar(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        ' CInt needs a numeric, non-null id in the current row.
        SelectedUsuarioId = CInt(grid.CurrentRow.Cells("id").Value)
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
