''' <summary>
''' Lets the user pick a supplier from a grid filled by ClienteApi.BuscarProveedores, which is
''' narrowed by filter text, company, inactive flag, the "con saldo" check and an optional role. The
''' constructor stores these filters, builds the controls, applies paraPago and the initial text,
''' and then runs the first search. After that, Enter in the filter box, the checkbox and the
''' dynamic-search binding all run Buscar again. Seleccionar copies id, codigo and nombre from the
''' current row into the public properties and closes with OK, and SelectedId exposes that id. In
''' touch mode the controls are enlarged, a single tap selects a row, and an on-screen keyboard
''' types into the filter box.
''' </summary>
Public Class BuscarProveedorForm
    Inherits Form
    Implements IFormBusqueda

    Private ReadOnly empresaId As Integer
    Private ReadOnly incluirInactivos As Boolean
    Private ReadOnly rol As String
    Private ReadOnly txtFiltro As New TextBox
    Private ReadOnly grid As New DataGridView
    Private ReadOnly chkSoloConSaldo As New CheckBox With {.Text = "Solo con saldo"}
    Public Property SelectedProveedorId As Integer
    Public Property SelectedCodigo As String
    Public Property SelectedNombre As String

    Private ReadOnly tactil As Boolean
    Private ReadOnly teclado As TecladoTactil

    Public ReadOnly Property SelectedId As Integer Implements IFormBusqueda.SelectedId
        Get
            Return SelectedProveedorId
        End Get
    End Property

    ''' <summary>
    ''' The rol value drives both the title and the empty-result notice. Blank gives "Buscar
    ''' proveedor". "maquila" in any case becomes "MAQUILA" and gives "Buscar maquilador". Any other
    ''' non-blank value gives the transportista title.
    ''' </summary>
    Public Sub New(Optional filtroInicial As String = "", Optional empresaId As Integer = 0, Optional incluirInactivos As Boolean = False, Optional rol As String = Nothing, Optional tactil As Boolean = False, Optional paraPago As Boolean = False)
        Me.empresaId = empresaId
        Me.incluirInactivos = incluirInactivos
        Me.rol = rol
        Me.tactil = tactil
        ' The keyboard exists only in touch mode; Construir touches it only inside If tactil, so
        ' otherwise it stays Nothing.
        If tactil Then teclado = New TecladoTactil(ModoTeclado.Letras)
        Me.Text = If(String.IsNullOrWhiteSpace(rol), "Buscar proveedor",
                    If(rol.ToUpperInvariant() = "MAQUILA", "Buscar maquilador", "Buscar transportista / fletero"))
        Me.Width = If(tactil, 1040, 760) : Me.Height = If(tactil, 760, 520)
        Me.StartPosition = FormStartPosition.CenterParent

        Construir()
        ' "Pago de proveedor": solo tiene sentido buscar a proveedores que deben algo (con saldo). Esta marcado por defecto tactil o no.
        If paraPago Then chkSoloConSaldo.Checked = True
        txtFiltro.Text = filtroInicial
        ' This explicit call guarantees a first load, even when filtroInicial is empty and setting
        ' Text changes nothing.
        Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Me.Controls.Add(New Label With {.Text = "Buscar (codigo, nombre o RFC)", .Left = 20, .Top = 18, .Width = 340})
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

        ' Busqueda dinamica: lo que escribe la persona va actualizando el resultado sin tener que pulsar Buscar.
        modBusquedaDinamica.Vincular(txtFiltro, grid, AddressOf Buscar)

        chkSoloConSaldo.SetBounds(552, 44, 130, 22)
        ' The preference is applied before the CheckedChanged handler is attached, so no search
        ' fires while the form is being built.
        chkSoloConSaldo.Checked = PreferenciasBusqueda.SoloConSaldoPorDefecto
        Me.Controls.Add(chkSoloConSaldo)
        AddHandler chkSoloConSaldo.CheckedChanged, Sub() Buscar()

        Dim btnSeleccionar As New Button With {.Text = "Seleccionar", .Left = 645, .Top = 76, .Width = 90}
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

        lblSinRol.SetBounds(20, 108, 715, 60)
        Me.Controls.Add(lblSinRol)
        ' The notice shares the grid's bounds and is brought in front, so it covers the empty grid
        ' when visible.
        lblSinRol.BringToFront()

        AddHandler grid.CellDoubleClick, AddressOf Seleccionar
        AddHandler grid.KeyDown, Sub(s, e)
                                     ' Enter inside the grid selects the current row, rather than
                                     ' searching.
                                     If e.KeyCode = Keys.Enter Then Seleccionar(s, e)
                                 End Sub

        Me.AcceptButton = btnSeleccionar

        If tactil Then
            grid.SetBounds(20, 108, 985, 330)
            lblSinRol.Width = 985
            grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            grid.RowTemplate.Height = 38
            grid.DefaultCellStyle.Font = New Font("Segoe UI", 12)
            txtFiltro.Font = New Font("Segoe UI", 11)
            ' In touch mode a single tap on a data row selects it and closes the form, so no
            ' double tap is needed.
            AddHandler grid.CellClick, Sub(s, e)
                                           If e.RowIndex >= 0 Then Seleccionar(s, e)
                                       End Sub
            btnSeleccionar.SetBounds(850, 450, 150, 40)

            teclado.TextoAsociado = txtFiltro
            teclado.SetBounds(20, 450, teclado.Width, teclado.Height)
            ' The keyboard's Enter selects the current row rather than running a search.
            AddHandler teclado.EnterPresionado, Sub() Seleccionar(Me, EventArgs.Empty)
            Me.Controls.Add(teclado)
        End If
    End Sub

    Private Sub Buscar()
        ' The filter text is trimmed. An empresaId of 0 or less is sent as Nothing, so no company
        ' filter is applied.
        Dim dt = ClienteApi.BuscarProveedores(txtFiltro.Text.Trim(), If(empresaId > 0, CType(empresaId, Integer?), Nothing), incluirInactivos, chkSoloConSaldo.Checked, rol)
        grid.DataSource = dt
        ' The id column is hidden but stays in the grid, because Seleccionar reads it by name.
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        ConfigurarColumna("codigo", "Codigo", 100)
        ConfigurarColumna("nombre", "Nombre", 300)
        ConfigurarColumna("rfc", "RFC", 130)
        ConfigurarColumna("telefono", "Telefono", 120)
        ConfigurarColumna("saldo", "Saldo", 120)
        ConfigurarColumna("ultimo_pago", "Ultimo pago", 110)
        ' Highlights the top result after each search, when there is one.
        If grid.Rows.Count > 0 Then grid.Rows(0).Selected = True
        MostrarAvisoSinRol()
    End Sub

    ' Cuando se pide filtrar por rol y no existe NINGUN proveedor con ese rol confirmado, el grid sale vacio. Eso sorprende y se confunde con "no encontrado".
    ' Aqui lo explicamos: indicamos que nadie tiene ese rol todavia y como marcarlo.
    Private Sub MostrarAvisoSinRol()
        ' All three conditions must hold. For example, with rol "MAQUILA", filter "abc" and 0
        ' rows, the notice stays hidden, because the empty result may just come from the typed
        ' text.
        Dim mostrar As Boolean = Not String.IsNullOrWhiteSpace(rol) AndAlso grid.Rows.Count = 0 AndAlso txtFiltro.Text.Trim().Length = 0
        lblSinRol.Visible = mostrar
        If mostrar Then
            Dim etiqueta As String = If(rol.ToUpperInvariant() = "MAQUILA", "Es maquilador", "Es transportista / fletero")
            lblSinRol.Text = "Ningun proveedor esta marcado como " & etiqueta.ToLowerInvariant() & "." & Environment.NewLine &
                             "Abre Compras > Proveedores, busca al proveedor y marca el check """ & etiqueta & """."
        End If
    End Sub

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            ' In Fill mode, ancho becomes a proportional weight rather than pixels. With weights
            ' 100 and 300, nombre gets three times the width of codigo.
            If grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill Then grid.Columns(nombre).FillWeight = ancho Else grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub Seleccionar(sender As Object, e As EventArgs)
        ' IsNewRow guards against the placeholder row; with AllowUserToAddRows off, it mainly
        ' keeps the check explicit.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        SelectedProveedorId = CInt(grid.CurrentRow.Cells("id").Value)
        SelectedCodigo = grid.CurrentRow.Cells("codigo").Value.ToString
        SelectedNombre = grid.CurrentRow.Cells("nombre").Value.ToString
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class
