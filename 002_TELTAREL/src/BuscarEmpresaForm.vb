''' <summary>
''' Shows a modal dialog for picking a company from the `tes_empresas` catalog, with an optional
''' leading "(todas)" row whose id is 0. The constructor builds the controls, then calls Buscar once
''' so the grid is filled before the dialog appears. Buscar rebuilds a filtered DataView and
''' reshapes the grid columns each time it runs. It runs from the constructor, from Enter in the
''' filter box and from the callback given to modBusquedaDinamica.Vincular. Double-click, Enter in
''' the grid or the button calls Seleccionar, which stores the row's id and closes with OK.
''' </summary>
Public Class BuscarEmpresaForm
    Inherits Form
    Implements IFormBusqueda

    ''' <summary>
    ''' Id given to the synthetic "(todas)" row, so a caller receiving 0 from SelectedId knows the
    ''' all-companies choice was made.
    ''' </summary>
    Public Const IdTodas As Integer = 0
    Public Const TextoTodas As String = "(todas)"

    Private ReadOnly txtFiltro As New TextBox()
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly incluirTodas As Boolean
    ''' <summary>
    ''' Written only by Seleccionar; until then it keeps the Integer default 0.
    ''' </summary>
    Public Property SelectedEmpresaId As Integer

    Public ReadOnly Property SelectedId As Integer Implements IFormBusqueda.SelectedId
        Get
            Return SelectedEmpresaId
        End Get
    End Property

    ''' <summary>
    ''' Order matters: Construir must create the grid and handlers before Buscar binds data, and the
    ''' theme and screen fit run last so they see the final controls.
    ''' </summary>
    Public Sub New(Optional filtroInicial As String = "", Optional incluirTodas As Boolean = False)
        Me.incluirTodas = incluirTodas
        Me.Text = "Buscar empresa"
        Me.Width = 760
        Me.Height = 500
        Me.StartPosition = FormStartPosition.CenterParent

        Construir()

        ' Passing back the synthetic row's display text would search for "(todas)"; only the id =
        ' 0 row would match, so that text is treated as no filter.
        txtFiltro.Text = If(filtroInicial = TextoTodas, "", filtroInicial)
        Buscar()
        TemaVisual.AplicarTema(Me)
        UiHelpers.AjustarAPantalla(Me)
    End Sub

    Private Sub Construir()
        Me.Controls.Add(New Label With {.Text = "Buscar (nombre, codigo o RFC)", .Left = 20, .Top = 18, .Width = 340})
        txtFiltro.SetBounds(20, 42, 500, 26)
        Me.Controls.Add(txtFiltro)
        ' Enter in the filter box reruns the search at once; SuppressKeyPress stops the key from
        ' going on to the text box.
        AddHandler txtFiltro.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then
                                              e.SuppressKeyPress = True
                                              Buscar()
                                          End If
                                      End Sub
        modBusquedaDinamica.Vincular(txtFiltro, grid, AddressOf Buscar)

        Dim btnSeleccionar As New Button With {.Text = "Seleccionar", .Left = 630, .Top = 40, .Width = 100}
        Me.Controls.Add(btnSeleccionar)
        AddHandler btnSeleccionar.Click, AddressOf Seleccionar

        grid.SetBounds(20, 80, 710, 355)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Me.Controls.Add(grid)
        ' Double-click and Enter both accept the grid's current row.
        AddHandler grid.CellDoubleClick, AddressOf Seleccionar
        AddHandler grid.KeyDown, Sub(s, e)
                                     If e.KeyCode = Keys.Enter Then Seleccionar(s, e)
                                 End Sub

        Me.AcceptButton = btnSeleccionar
    End Sub

    Private Sub Buscar()
        ' Copy gives a separate table, so inserting the synthetic row below leaves the table
        ' returned by ClienteApi unchanged.
        Dim dt As DataTable = ClienteApi.ObtenerCatalogoGenerico("tes_empresas", True).Copy()

        If incluirTodas Then
            Dim fila = dt.NewRow()
            fila("id") = IdTodas
            If dt.Columns.Contains("codigo") Then fila("codigo") = ""
            If dt.Columns.Contains("nombre") Then fila("nombre") = TextoTodas
            ' Inserted at index 0 so the "(todas)" row heads the list.
            dt.Rows.InsertAt(fila, 0)
        End If

        ' Doubling quotes keeps the text inside the RowFilter string literal; for example O'Hara
        ' becomes O''Hara. [ % * are bracketed so LIKE takes them literally.
        Dim texto = txtFiltro.Text.Trim().Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
        Dim vista As New DataView(dt)
        If texto <> "" Then
            Dim condiciones As New List(Of String) From {
                $"nombre LIKE '%{texto}%'",
                $"codigo LIKE '%{texto}%'"
            }
            If dt.Columns.Contains("rfc") Then condiciones.Add($"rfc LIKE '%{texto}%'")
            ' The id = 0 clause keeps the "(todas)" row in every filtered result, whatever was
            ' typed.
            If incluirTodas Then condiciones.Add($"id = {IdTodas}")
            vista.RowFilter = String.Join(" OR ", condiciones)
        End If

        grid.DataSource = vista
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        ' Every column outside this list is hidden. Columns missing from the catalog, such as rfc,
        ' are skipped by ConfigurarColumna.
        OcultarTodasMenos({"codigo", "nombre", "rfc", "ciudad", "estado"})
        ConfigurarColumna("codigo", "Codigo", 80)
        ConfigurarColumna("nombre", "Nombre", 300)
        ConfigurarColumna("rfc", "RFC", 130)
        ConfigurarColumna("ciudad", "Ciudad", 120)
        ConfigurarColumna("estado", "Estado", 120)

        ' Highlights the first row of each fresh result.
        If grid.Rows.Count > 0 Then grid.Rows(0).Selected = True
    End Sub

    ''' <summary>
    ''' Only hides columns, comparing names case-insensitively; making the wanted columns visible is
    ''' left to ConfigurarColumna.
    ''' </summary>
    Private Sub OcultarTodasMenos(ParamArray visibles() As String)
        Dim permitidas = New HashSet(Of String)(visibles, StringComparer.OrdinalIgnoreCase)
        For Each col As DataGridViewColumn In grid.Columns
            If Not permitidas.Contains(col.Name) Then col.Visible = False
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
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        ' The hidden id column still holds the value; for the "(todas)" row this yields IdTodas.
        SelectedEmpresaId = CInt(grid.CurrentRow.Cells("id").Value)
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class
