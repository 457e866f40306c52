''' <summary>
''' Dialogo modal de busqueda de empresas (T-09). Filtra dinamico por
''' nombre, codigo o RFC. Expone <see cref="SelectedEmpresaId" /> y
''' <see cref="IFormBusqueda.SelectedId" /> para integrarse con <c>EntityPicker</c>.
''' Acepta con doble clic, Enter o el boton Seleccionar.
''' </summary>
Public Class BuscarEmpresaForm
    Inherits Form
    Implements IFormBusqueda

    ''' <summary>
    ''' Id given to the synthetic "(todas)" row. Picking that row leaves SelectedEmpresaId at 0,
    ''' which callers can compare against this constant.
    ''' </summary>
    Public Const IdTodas As Integer = 0
    Public Const TextoTodas As String = "(todas)"

    Private ReadOnly txtFiltro As New TextBox
    Private ReadOnly grid As New DataGridView
    ''' <summary>
    ''' Set once in the constructor. Each Buscar reads it to decide whether to prepend the "(todas)"
    ''' row and keep it visible under any filter.
    ''' </summary>
    Private ReadOnly incluirTodas As Boolean

    Public Property SelectedEmpresaId As Integer
    ''' <summary>
    ''' Reads through to SelectedEmpresaId, so the IFormBusqueda contract and the typed property
    ''' never disagree.
    ''' </summary>
    Public ReadOnly Property SelectedId As Integer Implements IFormBusqueda.SelectedId
        Get
            Return SelectedEmpresaId
        End Get
    End Property

    Public Sub New(Optional filtroInicial As String = "", Optional incluirTodas As Boolean = False)
        Me.incluirTodas = incluirTodas
        Text = "Buscar empresa"
        Width = 760
        Height = 500
        StartPosition = FormStartPosition.CenterParent

        Construir()
        ' Construir must run before this and before Buscar, because Buscar binds the grid
        ' configured there. An incoming "(todas)" is blanked because as a search term it would
        ' match no real company, so the full list shows instead.
        txtFiltro.Text = If(filtroInicial = TextoTodas, "", filtroInicial)
        Buscar()

        TemaVisual.AplicarTema(Me)
        UiHelpers.AjustarAPantalla(Me)
    End Sub

    Private Sub Construir()
        Controls.Add(New Label With {
            .Text = "Buscar (nombre, codigo o RFC)", .Left = 20, .Top = 18, .Width = 340
        })
        txtFiltro.SetBounds(20, 42, 500, 26)
        Controls.Add(txtFiltro)
        ' Enter in the filter box runs the search at once. SuppressKeyPress stops the key from
        ' also producing a KeyPress in the box.
        AddHandler txtFiltro.KeyDown,
            Sub(s, e)
                If e.KeyCode = Keys.Enter Then
                    e.SuppressKeyPress = True
                    Buscar()
                End If
            End Sub
        ' Buscar is passed as the callback, so the reload reached through modBusquedaDinamica is
        ' the same one that Enter runs.
        modBusquedaDinamica.Vincular(txtFiltro, grid, AddressOf Buscar)

        Dim btnSeleccionar As New Button With {.Text = "Seleccionar", .Left = 630, .Top = 40, .Width = 100}
        Controls.Add(btnSeleccionar)
        AddHandler btnSeleccionar.Click, AddressOf Seleccionar

        grid.SetBounds(20, 80, 710, 355)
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
                If e.KeyCode = Keys.Enter Then Seleccionar(s, e)
            End Sub

        AcceptButton = btnSeleccionar
    End Sub

    Private Sub Buscar()
        ' The catalog is requested again on every search and copied, so the "(todas)" row below
        ' goes into the copy, not into the table ClienteApi returned.
        Dim tabla As DataTable = ClienteApi.ObtenerCatalogoGenerico("tes_empresas", True).Copy()

        ' With incluirTodas, a row with id 0 is inserted at position 0 so "(todas)" heads the
        ' list. Its codigo and nombre are filled only if the catalog has those columns.
        If incluirTodas Then
            Dim fila As DataRow = tabla.NewRow()
            fila("id") = IdTodas
            If tabla.Columns.Contains("codigo") Then fila("codigo") = ""
            If tabla.Columns.Contains("nombre") Then fila("nombre") = TextoTodas
            tabla.Rows.InsertAt(fila, 0)
        End If

        ' Escapes the term for a RowFilter LIKE literal: quotes are doubled, and [, % and * are
        ' wrapped in brackets so they match literally. "[" is handled first; otherwise the
        ' brackets added for % and * would be escaped again. Example: "50%" becomes "50[%]",
        ' giving nombre LIKE '%50[%]%'.
        Dim term As String = txtFiltro.Text.Trim().
            Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
        Dim vista As New DataView(tabla)
        If term <> "" Then
            Dim filtro As New List(Of String) From {
                $"nombre LIKE '%{term}%'",
                $"codigo LIKE '%{term}%'"
            }
            ' T-08: se puede buscar por RFC si la tabla trae la columna.
            If tabla.Columns.Contains("rfc") Then filtro.Add($"rfc LIKE '%{term}%'")
            ' The id clause is ORed in so the "(todas)" row survives any term. For example, "acme"
            ' still shows it above the matching companies.
            If incluirTodas Then filtro.Add($"id = {IdTodas}")
            vista.RowFilter = String.Join(" OR ", filtro)
        End If

        grid.DataSource = vista
        ' Hidden because it is only read back in Seleccionar, never shown.
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False

        OcultarTodasMenos("codigo", "nombre", "rfc", "ciudad", "estado")
        ConfigurarColumna("codigo", "Codigo", 80)
        ConfigurarColumna("nombre", "Nombre", 300)
        ConfigurarColumna("rfc", "RFC", 130)
        ConfigurarColumna("ciudad", "Ciudad", 120)
        ConfigurarColumna("estado", "Estado", 120)

        ' Highlights the first row after each rebind.
        If grid.Rows.Count > 0 Then grid.Rows(0).Selected = True
    End Sub

    Private Sub OcultarTodasMenos(ParamArray visibles As String())
        Dim setVisibles As New HashSet(Of String)(visibles, StringComparer.OrdinalIgnoreCase)
        For Each columna As DataGridViewColumn In grid.Columns
            If Not setVisibles.Contains(columna.Name) Then
                columna.Visible = False
            End If
        Next
    End Sub

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
            grid.Columns(nombre).Visible = True
        End If
    End Sub

    Private Sub Seleccionar(sender As Object, e As EventArgs)
        ' With no current row (for example, a term matching nothing), the dialog stays open and
        ' nothing is chosen.
        If grid.CurrentRow Is Nothing Then Exit Sub
        If grid.CurrentRow.IsNewRow Then Exit Sub

        ' Reads the hidden id cell of the current row; for the "(todas)" row this is IdTodas.
        ' DialogResult OK tells the caller of ShowDialog to read SelectedEmpresaId.
        SelectedEmpresaId = CInt(grid.CurrentRow.Cells("id").Value)
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
