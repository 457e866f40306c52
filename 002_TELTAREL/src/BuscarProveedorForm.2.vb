''' <summary>
''' Pantalla de busqueda de proveedores usada para popular campos de formularios.
''' </summary>
Public Partial Class BuscarProveedorForm
    Inherits Form
    Implements IFormBusqueda

    Public Property SelectedProveedorId As Integer
    Public Property SelectedCodigo As String
    Public Property SelectedNombre As String
    Public ReadOnly Property SelectedId As Integer Implements IFormBusqueda.SelectedId
        Get
            Return SelectedProveedorId
        End Get
    End Property

    ''' <summary>
    ''' The settings are stored before Construir and Buscar run, because Buscar reads empresaId,
    ''' incluirInactivos and rol for the first query.
    ''' </summary>
    Public Sub New(Optional filtroInicial As String = "",
                   Optional empresaId As Integer = 0,
                   Optional incluirInactivos As Boolean = False,
                   Optional rol As String = Nothing,
                   Optional tactil As Boolean = False,
                   Optional paraPago As Boolean = False)
        Me.empresaId = empresaId
        Me.incluirInactivos = incluirInactivos
        Me.rol = rol
        Me.tactil = tactil
        ' The keyboard is created ahead of Construir, because in touch mode Construir places it
        ' and wires it to the filter box.
        If tactil Then teclado = New TecladoTactil(ModoTeclado.Letras)
        ' A blank or missing rol gives the plain title, "maquila" in any letter case gives the
        ' maquilador title, and any other rol gives the transportista title.
        Me.Text = If(String.IsNullOrWhiteSpace(rol), "Buscar proveedor",
               If(rol.ToUpperInvariant() = "MAQUILA", "Buscar maquilador", "Buscar transportista / fletero"))
        Me.Width = If(tactil, 1040, 760)
        Me.Height = If(tactil, 760, 520)
        Me.StartPosition = FormStartPosition.CenterParent

        Construir()
        ' If the saved preference left the check off, setting it here fires the CheckedChanged
        ' handler added in Construir, so Buscar also runs once before the initial filter is set.
        If paraPago Then chkSoloConSaldo.Checked = True
        txtFiltro.Text = filtroInicial
        ' This first load fills the grid for the initial filter before the form is shown.
        Buscar()

        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim lblBuscar As New Label() With {.Text = "Buscar (codigo, nombre o RFC)", .Left = 20, .Top = 18, .Width = 340}
        Me.Controls.Add(lblBuscar)

        txtFiltro.SetBounds(20, 42, 520, 26)
        Me.Controls.Add(txtFiltro)

        ' Enter is an input key of the filter box, so the accept button does not take it first.
        AddHandler txtFiltro.PreviewKeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then e.IsInputKey = True
        AddHandler txtFiltro.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then
                                              e.SuppressKeyPress = True
                                              Buscar()
                                          End If
                                      End Sub
        modBusquedaDinamica.Vincular(txtFiltro, grid, AddressOf Buscar)

        chkSoloConSaldo.SetBounds(552, 44, 130, 22)
        ' The preference is applied before the handler below is attached, so setting it here does
        ' not trigger a search.
        chkSoloConSaldo.Checked = PreferenciasBusqueda.SoloConSaldoPorDefecto
        Me.Controls.Add(chkSoloConSaldo)
        AddHandler chkSoloConSaldo.CheckedChanged, Sub(a, b) Buscar()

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

        ' Aviso que aparece sobre el grid vacio cuando se pide un rol
        ' (transportista / maquilador) y ningun proveedor lo tiene marcado.
        lblSinRol.SetBounds(20, 108, 715, 60)
        Me.Controls.Add(lblSinRol)
        ' lblSinRol is added after the grid, so it starts behind it in z-order. BringToFront lets
        ' the notice show over the empty grid.
        lblSinRol.BringToFront()

        AddHandler grid.CellDoubleClick, AddressOf Seleccionar
        AddHandler grid.KeyDown, Sub(s, e)
                                     If e.KeyCode = Keys.Enter Then Seleccionar(s, e)
                                 End Sub

        ' With the button as AcceptButton, Enter in a control that does not take it as an input
        ' key selects the current row.
        Me.AcceptButton = btnSeleccionar

        ' Touch mode widens the grid to fit the larger form and switches the columns to Fill, so
        ' ConfigurarColumna treats its widths as weights. It also enlarges rows and fonts.
        If tactil Then
            grid.SetBounds(20, 108, 985, 330)
            lblSinRol.Width = 985
            grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            grid.RowTemplate.Height = 38
            grid.DefaultCellStyle.Font = New Drawing.Font("Segoe UI", 12.0F)
            txtFiltro.Font = New Drawing.Font("Segoe UI", 11.0F)
            ' In touch mode one tap on a data row selects it and closes the form. Header taps
            ' report RowIndex -1 and are ignored.
            AddHandler grid.CellClick, Sub(s, e)
                                           If e.RowIndex >= 0 Then Seleccionar(s, e)
                                       End Sub
            btnSeleccionar.SetBounds(850, 450, 150, 40)
            teclado.TextoAsociado = txtFiltro
            teclado.SetBounds(20, 450, teclado.Width, teclado.Height)
            ' The on-screen Enter key selects the current row rather than searching.
            AddHandler teclado.EnterPresionado, Sub() Seleccionar(Me, EventArgs.Empty)
            Me.Controls.Add(teclado)
        End If
    End Sub

    Private Sub Buscar()
        Dim filtro As String = txtFiltro.Text.Trim()
        ' Zero or a negative empresaId sends no company filter. The CType is needed because If
        ' with an Integer and a bare Nothing would be typed Integer and send 0. For example,
        ' empresaId 0 yields Nothing and empresaId 5 yields 5.
        Dim empresaParam As Integer? = If(empresaId > 0, empresaId, CType(Nothing, Integer?))
        Dim tabla As DataTable = ClienteApi.BuscarProveedores(filtro, empresaParam, incluirInactivos, chkSoloConSaldo.Checked, rol)
        ' Columns are generated when the table is bound, so the hiding and sizing below must
        ' follow this line and be repeated on every search.
        grid.DataSource = tabla
        ' The id column is only hidden; it stays in the row because Seleccionar reads it.
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        ConfigurarColumna("codigo", "Codigo", 100)
        ConfigurarColumna("nombre", "Nombre", 300)
        ConfigurarColumna("rfc", "RFC", 130)
        ConfigurarColumna("telefono", "Telefono", 120)
        ConfigurarColumna("saldo", "Saldo", 120)
        ConfigurarColumna("ultimo_pago", "Ultimo pago", 110)
        ' The top match is highlighted so Enter or the button can take it without a click.
        If grid.Rows.Count > 0 Then grid.Rows(0).Selected = True
        ' This runs last because it depends on the row count of the grid just bound.
        MostrarAvisoSinRol()
    End Sub

    ''' <summary>Si el formulario pide proveedores con un rol y no hay
    ''' ninguno marcado, muestra la marca a seguir para que el usuario
    ''' no tenga que adivinar donde configurarlo.</summary>
    Private Sub MostrarAvisoSinRol()
        ' All three conditions must hold: a rol is requested, there are no rows, and the filter is
        ' empty. A typed search with no matches therefore never shows the role notice.
        Dim esperaRolVacio As Boolean =
            Not String.IsNullOrWhiteSpace(rol) AndAlso
            grid.Rows.Count = 0 AndAlso
            txtFiltro.Text.Trim().Length = 0
        lblSinRol.Visible = esperaRolVacio
        If esperaRolVacio Then
            ' This follows the same rule as the title. etiq is lower-cased inside the sentence and
            ' kept as-is inside the quotes, where it names the check.
            Dim etiq As String = If(rol.ToUpperInvariant() = "MAQUILA", "Es maquilador", "Es transportista / fletero")
            lblSinRol.Text = "Ningun proveedor esta marcado como " & etiq.ToLowerInvariant() & "." &
                Environment.NewLine &
                "Abre Compras > Proveedores, busca al proveedor y marca el check """ & etiq & """."
        End If
    End Sub

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            ' In Fill mode the number is a relative weight, not pixels. For example, codigo 100
            ' and nombre 300 make nombre three times as wide as codigo.
            If grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill Then
                grid.Columns(nombre).FillWeight = ancho
            Else
                grid.Columns(nombre).Width = ancho
            End If
        End If
    End Sub

    Private Sub Seleccionar(ByVal sender As Object, ByVal e As EventArgs)
        ' An empty grid has no current row, so there is nothing to select. The IsNewRow test skips
        ' the placeholder row.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        SelectedProveedorId = CInt(grid.CurrentRow.Cells("id").Value)
        SelectedCodigo = grid.CurrentRow.Cells("codigo").Value.ToString()
        SelectedNombre = grid.CurrentRow.Cells("nombre").Value.ToString()
        ' The Selected properties are filled before DialogResult, so a caller that reads them
        ' after ShowDialog returns OK sees the chosen row.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class
