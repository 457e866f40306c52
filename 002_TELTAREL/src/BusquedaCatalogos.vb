''' <summary>
''' Ventana para elegir una sucursal por nombre o domicilio.
''' </summary>
Public Class BuscarSucursalForm
    Inherits Form
    Implements IFormBusqueda

    Private ReadOnly txtFiltro As New TextBox
    Private ReadOnly grid As New DataGridView

    ''' <summary>
    ''' Construir runs first so that the grid and the filter box exist before the initial text is
    ''' set and Buscar fills the grid, and the theme is applied last so it reaches every control
    ''' added by then.
    ''' </summary>
    Public Sub New(Optional filtroInicial As String = "")
        Me.Text = "Buscar sucursal"
        Me.Width = 700
        Me.Height = 480
        Me.StartPosition = FormStartPosition.CenterScreen
        Construir()
        txtFiltro.Text = filtroInicial
        Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Me.Controls.Add(New Label With {.Text = "Buscar (nombre o domicilio)", .Left = 20, .Top = 18, .Width = 340})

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
        ' Passes Buscar as the routine that modBusquedaDinamica ties to this filter box and grid,
        ' so the same search serves both the Enter key and that module.
        modBusquedaDinamica.Vincular(txtFiltro, grid, AddressOf Buscar)

        Dim btn As New Button With {.Text = "Seleccionar", .Left = 585, .Top = 40, .Width = 90}
        Me.Controls.Add(btn)
        AddHandler btn.Click, AddressOf Seleccionar

        grid.SetBounds(20, 80, 655, 335)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Me.Controls.Add(grid)
        ' Double-click, Enter on the grid and the Seleccionar button all end in the same
        ' Seleccionar routine, so the chosen id is read in one place.
        AddHandler grid.CellDoubleClick, AddressOf Seleccionar
        AddHandler grid.KeyDown, Sub(s, e)
                                     If e.KeyCode = Keys.Enter Then Seleccionar(s, e)
                                 End Sub

        ' Enter anywhere else on the form clicks Seleccionar; the filter box is exempt because it
        ' marks Enter as an input key.
        Me.AcceptButton = btn
    End Sub

    Private Sub Buscar()
        ' Each search reloads the whole branch catalog from ClienteApi and filters it locally
        ' through a DataView instead of asking the server for matches.
        Dim dt As DataTable = ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True)
        ' Single quotes are doubled because the text goes inside a quoted RowFilter literal,
        ' e.g. O'Hara becomes O''Hara, and [ % * are bracketed so LIKE takes them literally.
        Dim filtro As String = txtFiltro.Text.Trim().Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
        Dim dv As New DataView(dt)
        If filtro <> "" Then
            ' The same escaped text is tried against both columns, e.g. typing centro gives nombre
            ' LIKE '%centro%' OR domicilio LIKE '%centro%'; with an empty filter no RowFilter is
            ' set and every row shows.
            dv.RowFilter = String.Format("nombre LIKE '%{0}%' OR domicilio LIKE '%{1}%'", filtro, filtro)
        End If
        grid.DataSource = dv

        ' The id column is hidden, not removed, because Seleccionar still reads the id cell of the
        ' current row.
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        ConfigurarColumna("nombre", "Nombre", 220)
        ConfigurarColumna("domicilio", "Domicilio", 280)
        ConfigurarColumna("telefono", "Telefono", 120)

        ' Highlights the first match after each search; when nothing matches, no row is selected.
        If grid.Rows.Count > 0 Then grid.Rows(0).Selected = True
    End Sub

    ''' <summary>
    ''' Columns missing from the returned table are skipped instead of raising an error.
    ''' </summary>
    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Public Property SelectedSucursalId As Integer
    ''' <summary>
    ''' Callers that only know IFormBusqueda read the chosen id here; it stays 0 unless Seleccionar
    ''' ran.
    ''' </summary>
    Public ReadOnly Property SelectedId As Integer Implements IFormBusqueda.SelectedId
        Get
            Return SelectedSucursalId
        End Get
    End Property

    Private Sub Seleccionar(sender As Object, e As EventArgs)
        ' With an empty result there is no current row, so the form stays open and DialogResult is
        ' not set.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Exit Sub
        ' CInt requires the table to carry an id column with a numeric value in every row.
        SelectedSucursalId = CInt(grid.CurrentRow.Cells("id").Value)
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class

''' <summary>
''' Ventana para elegir un tipo de documento. Filtrable por codigo o nombre.
''' </summary>
Public Class BuscarTipoDocumentoForm
    Inherits Form
    Implements IFormBusqueda

    Private ReadOnly txtFiltro As New TextBox
    Private ReadOnly grid As New DataGridView

    Public Sub New(Optional filtroInicial As String = "")
        Me.Text = "Buscar tipo de documento"
        Me.Width = 600
        Me.Height = 480
        Me.StartPosition = FormStartPosition.CenterScreen
        Construir()
        ' If(filtroInicial, "") turns an explicit Nothing into an empty string so Trim does not
        ' fail on it.
        txtFiltro.Text = If(filtroInicial, "").Trim()
        Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Me.Controls.Add(New Label With {.Text = "Buscar (codigo o nombre)", .Left = 20, .Top = 18, .Width = 300})

        txtFiltro.SetBounds(20, 42, 360, 26)
        Me.Controls.Add(txtFiltro)
        ' Enter is an input key of the filter box, so the accept button does not take it first.
        AddHandler txtFiltro.PreviewKeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then e.IsInputKey = True
        AddHandler txtFiltro.KeyDown, AddressOf TxtFiltroKeyDown
        modBusquedaDinamica.Vincular(txtFiltro, grid, AddressOf Buscar)

        Dim btn As New Button With {.Text = "Seleccionar", .Left = 485, .Top = 40, .Width = 90}
        Me.Controls.Add(btn)
        AddHandler btn.Click, AddressOf Seleccionar

        grid.SetBounds(20, 80, 555, 340)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Me.Controls.Add(grid)
        AddHandler grid.CellDoubleClick, AddressOf Seleccionar
        AddHandler grid.KeyDown, AddressOf GridKeyDown

        Me.AcceptButton = btn
    End Sub

    Private Sub TxtFiltroKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            Buscar()
        End If
    End Sub

    Private Sub GridKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then Seleccionar(sender, e)
    End Sub

    Private Sub Buscar()
        ' Unlike the branch form, the trimmed text goes to ClienteApi as is and the server returns
        ' the already filtered table, which is bound directly without a DataView.
        Dim dt As DataTable = ClienteApi.BuscarTiposDocumento(txtFiltro.Text.Trim())
        grid.DataSource = dt

        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        ConfigurarColumna("codigo", "Codigo", 110)
        ConfigurarColumna("nombre", "Nombre", 220)
        ConfigurarColumna("genero", "Genero", 70)
        ConfigurarColumna("naturaleza", "Naturaleza", 90)

        ' Highlights the first row after each search so a following Enter or click has a row to
        ' act on.
        If grid.Rows.Count > 0 Then grid.Rows(0).Selected = True
    End Sub

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Public Property SelectedTipoDocumentoId As Integer
    Public ReadOnly Property SelectedId As Integer Implements IFormBusqueda.SelectedId
        Get
            Return SelectedTipoDocumentoId
        End Get
    End Property

    ''' <summary>
    ''' Same rule as the branch form: only a real current row yields an id, and the dialog closes
    ''' with OK only after SelectedTipoDocumentoId is set.
    ''' </summary>
    Private Sub Seleccionar(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Exit Sub
        SelectedTipoDocumentoId = CInt(grid.CurrentRow.Cells("id").Value)
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class
