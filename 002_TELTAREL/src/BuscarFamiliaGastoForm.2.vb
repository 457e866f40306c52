' Modal picker for expense families: it loads the catalog once, filters it in place as the user
' types, and returns the chosen row's id. Construir builds the filter box and grid first, then the
' constructor fills the box and calls Buscar. Buscar fetches on first use and rebinds a filtered
' DataView each time. Seleccionar reads the current row's id, stores it in SelectedFamiliaId (also
' exposed as SelectedId) and closes with OK.
Imports System.Data

''' <summary>
''' Dialogo modal de busqueda de familias de gasto (T-09). Reemplaza la
''' asignacion por texto libre: muestra el catalogo completo (activas),
''' filtra en vivo y devuelve el id elegido en <see cref="SelectedFamiliaId" />
''' o a traves de <see cref="IFormBusqueda.SelectedId" /> con <c>EntityPicker</c>.
''' Acepta con doble clic, Enter o el boton Seleccionar.
''' </summary>
Public Class BuscarFamiliaGastoForm
    Inherits Form
    Implements IFormBusqueda

    Private ReadOnly txtFiltro As New TextBox
    Private ReadOnly grid As New DataGridView
    ''' <summary>
    ''' Filled on the first Buscar. Later searches reuse it and only change the filter.
    ''' </summary>
    Private catalogo As DataTable

    Public Property SelectedFamiliaId As Integer
    Public ReadOnly Property SelectedId As Integer Implements IFormBusqueda.SelectedId
        Get
            Return SelectedFamiliaId
        End Get
    End Property

    Public Sub New(Optional filtroInicial As String = "")
        Text = "Buscar familia de gasto"
        Width = 620
        Height = 480
        StartPosition = FormStartPosition.CenterParent

        Construir()
        txtFiltro.Text = filtroInicial
        Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Controls.Add(New Label With {
            .Text = "Buscar (nombre o codigo)", .Left = 20, .Top = 18, .Width = 340
        })
        txtFiltro.SetBounds(20, 42, 440, 26)
        txtFiltro.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(txtFiltro)
        modBusquedaDinamica.Vincular(txtFiltro, grid, AddressOf Buscar)

        Dim btnSeleccionar As New Button With {.Text = "Seleccionar", .Left = 475, .Top = 40, .Width = 110}
        btnSeleccionar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        Controls.Add(btnSeleccionar)
        AddHandler btnSeleccionar.Click, AddressOf Seleccionar

        grid.SetBounds(20, 80, 565, 335)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)
        AddHandler grid.CellDoubleClick, AddressOf Seleccionar
        AddHandler grid.KeyDown,
            Sub(s, e)
                If e.KeyCode = Keys.Enter Then
                    e.SuppressKeyPress = True
                    Seleccionar(s, e)
                End If
            End Sub

        AcceptButton = btnSeleccionar
    End Sub

    Private Sub Buscar()
        ' ObtenerFamiliasGasto runs once per form instance. A new dialog starts with catalogo
        ' Nothing and fetches again.
        If catalogo Is Nothing Then catalogo = ClienteApi.ObtenerFamiliasGasto(False)

        ' Same escaping as the company picker: quotes are doubled, then [, % and * are bracketed.
        ' "[" goes first so the added brackets are not escaped twice.
        Dim term As String = txtFiltro.Text.Trim().
            Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
        Dim vista As New DataView(catalogo)
        ' An empty term leaves RowFilter unset, so the whole catalog shows. Otherwise a row
        ' matches if nombre or codigo contains the term, e.g. "via" matches a codigo "VIA01" or a
        ' nombre containing "via".
        If term <> "" Then vista.RowFilter = $"nombre LIKE '%{term}%' OR codigo LIKE '%{term}%'"
        grid.DataSource = vista

        ' Bookkeeping columns are hidden. "id" is still read from its hidden cell by Seleccionar.
        For Each columna As String In {"id", "clave_base", "activo", "requiere_empleado", "cuenta_en_utilidad"}
            If grid.Columns.Contains(columna) Then grid.Columns(columna).Visible = False
        Next
        ConfigurarColumna("codigo", "Codigo", 90)
        ConfigurarColumna("nombre", "Familia", 330)
        ConfigurarColumna("conceptos", "Conceptos", 90)

        If grid.Rows.Count > 0 Then grid.Rows(0).Selected = True
    End Sub

    ''' <summary>
    ''' Unlike the company picker, this never changes Visible, so columns not hidden above stay
    ''' shown. Columns the catalog lacks are skipped silently.
    ''' </summary>
    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub Seleccionar(sender As Object, e As EventArgs)
        ' With no current row there is nothing to return, and the dialog stays open.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Exit Sub
        SelectedFamiliaId = CInt(grid.CurrentRow.Cells("id").Value)
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
