''' <summary>
''' Four modal lookup dialogs each run a filtered query through ClienteApi, show the returned table
''' in a read-only, single-row-select grid, and hand the chosen row back through public Selected
''' properties. Each form follows the same cycle: the constructor builds the controls, runs one
''' search so the grid opens populated, then applies the theme. Enter in the filter box or a toggled
''' checkbox reruns Buscar, while Enter in the grid, a double-click or the Seleccionar button closes
''' the form with DialogResult.OK. The client and ledger-account forms also implement IFormBusqueda,
''' exposing their key through SelectedId so callers can read either one the same way. The
''' shipping-document form is not passed to ModBusquedaDinamica.Vincular and offers its own Buscar
''' button instead.
''' </summary>
Public Class BuscarClienteForm
    Inherits Form
    Implements IFormBusqueda

    ''' <summary>
    ''' Zero means no company restriction; Buscar then sends Nothing instead of an id.
    ''' </summary>
    Private ReadOnly empresaId As Integer
    Private ReadOnly incluirInactivos As Boolean
    Private ReadOnly txtFiltro As New TextBox()
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly chkSoloConSaldo As New CheckBox() With {.Text = "Solo con saldo"}
    Public Property SelectedClienteId As Integer
    ''' <summary>
    ''' Starts empty and keeps that value when the result has no nombre column or the chosen cell is
    ''' null.
    ''' </summary>
    Public Property SelectedNombre As String = ""
    ''' <summary>
    ''' Returns the same value as SelectedClienteId under the IFormBusqueda contract, so a caller
    ''' holding only the interface still gets the client id.
    ''' </summary>
    ReadOnly Property SelectedId As Integer Implements IFormBusqueda.SelectedId
        Get
            Return SelectedClienteId
        End Get
    End Property

    ''' <summary>
    ''' The defaults open a search across all companies with inactive clients left out. Construir
    ''' must run before the filter text is set and Buscar is called, because Buscar reads txtFiltro
    ''' and the checkbox and binds the grid that Construir configures.
    ''' </summary>
    Public Sub New(Optional filtroInicial As String = "", Optional empresaId As Integer = 0, Optional incluirInactivos As Boolean = False)
        Me.empresaId = empresaId
        Me.incluirInactivos = incluirInactivos
        Me.Text = "Buscar cliente"
        Me.Width = 760
        Me.Height = 520
        Me.StartPosition = FormStartPosition.CenterParent
        Construir()
        txtFiltro.Text = filtroInicial
        ' Runs the first query so the dialog opens already showing results for filtroInicial.
        Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim lblFiltro As New Label() With {
            .Text = "Buscar (codigo, nombre o RFC)",
            .Left = 20, .Top = 18, .Width = 340
        }
        Me.Controls.Add(lblFiltro)

        txtFiltro.SetBounds(20, 42, 520, 26)
        Me.Controls.Add(txtFiltro)
        ' Enter in the filter box reruns the search; SuppressKeyPress keeps the key from also
        ' raising KeyPress on the textbox.
        AddHandler txtFiltro.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then
                                              e.SuppressKeyPress = True
                                              Buscar()
                                          End If
                                      End Sub

        ' Marking Enter as an input key routes it to the textbox's KeyDown instead of letting the
        ' form treat it as the AcceptButton key, which would pick the current row rather than
        ' search.
        AddHandler txtFiltro.PreviewKeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then e.IsInputKey = True
        ' Hands the filter box, the grid and Buscar as the callback to rerun the query over to
        ' ModBusquedaDinamica.
        ModBusquedaDinamica.Vincular(txtFiltro, grid, AddressOf Buscar)

        chkSoloConSaldo.SetBounds(552, 44, 130, 22)
        ' The stored default is applied before CheckedChanged is hooked, so setting it does not
        ' start an extra search.
        chkSoloConSaldo.Checked = PreferenciasBusqueda.SoloConSaldoPorDefecto
        Me.Controls.Add(chkSoloConSaldo)
        ' Toggling the balance filter reruns the query immediately with the new checkbox state.
        AddHandler chkSoloConSaldo.CheckedChanged, Sub(s, e) Buscar()

        Dim btnSeleccionar As New Button() With {
            .Text = "Seleccionar",
            .Left = 645, .Top = 76, .Width = 90
        }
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
        ' Double-click and Enter on the grid go through the same Seleccionar path as the button.
        AddHandler grid.CellDoubleClick, AddressOf Seleccionar
        AddHandler grid.KeyDown, Sub(s, e)
                                     If e.KeyCode = Keys.Enter Then
                                         Seleccionar(s, e)
                                     End If
                                 End Sub

        ' Because the textbox claims Enter for itself, the accept button only covers Enter pressed
        ' on other controls, such as the checkbox.
        Me.AcceptButton = btnSeleccionar
    End Sub

    ''' <summary>
    ''' Rebinds the grid to a fresh query on every call and then restyles the columns, because
    ''' binding a new table regenerates them. The company id becomes a nullable argument: empresaId
    ''' 0 passes Nothing, while 7 passes 7. The id column stays bound but hidden, so Seleccionar can
    ''' still read it.
    ''' </summary>
    Private Sub Buscar()
        Dim dt = ClienteApi.BuscarClientes(txtFiltro.Text.Trim,
                                                       If(Me.empresaId > 0, CType(Me.empresaId, Integer?), Nothing),
                                                       Me.incluirInactivos,
                                                       Nothing,
                                                       True,
                                                       Nothing,
                                                       chkSoloConSaldo.Checked)
        grid.DataSource = dt
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        ConfigurarColumna("codigo", "Codigo", 100)
        ConfigurarColumna("nombre", "Nombre", 300)
        ConfigurarColumna("rfc", "RFC", 130)
        ConfigurarColumna("telefono", "Telefono", 120)
        ConfigurarColumna("saldo", "Saldo", 120)
        ConfigurarColumna("ultimo_pago", "Ultimo cobro", 110)
        ' Highlights the first row when the search returned anything; an empty result leaves
        ' nothing selected.
        If grid.Rows.Count > 0 Then grid.Rows(0).Selected = True
    End Sub

    ''' <summary>
    ''' Looks the column up by name and does nothing when it is absent, so a result set with fewer
    ''' columns still displays.
    ''' </summary>
    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    ''' <summary>
    ''' Shared by the button, double-click and Enter. With no current row it returns without
    ''' closing, so DialogResult stays unset and the caller sees no pick.
    ''' </summary>
    Private Sub Seleccionar(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        ' Reads the hidden id column; the cast needs that cell to hold a value convertible to
        ' Integer.
        SelectedClienteId = CType(grid.CurrentRow.Cells("id").Value, Integer)
        If grid.Columns.Contains("nombre") AndAlso grid.CurrentRow.Cells("nombre").Value IsNot Nothing Then
            SelectedNombre = grid.CurrentRow.Cells("nombre").Value.ToString()
        End If
        ' Setting OK before closing lets a ShowDialog caller tell a real pick from a cancel before
        ' reading the Selected properties.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class

''' <summary>
''' Ledger-account lookup whose only criterion is the trimmed filter text. It has no constructor
''' arguments and no checkboxes.
''' </summary>
Public Class BuscarCuentaContableForm
    Inherits Form
    Implements IFormBusqueda

    Private ReadOnly txtFiltro As New TextBox()
    Private ReadOnly grid As New DataGridView()
    Public Property SelectedCuentaContableId As Integer
    Public Property SelectedCodigo As String
    Public Property SelectedNombre As String
    ''' <summary>
    ''' Maps the interface's SelectedId to the chosen account id.
    ''' </summary>
    ReadOnly Property SelectedId As Integer Implements IFormBusqueda.SelectedId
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
        Dim lblFiltro As New Label() With {
            .Text = "Buscar (codigo o nombre)",
            .Left = 20, .Top = 18, .Width = 300
        }
        Me.Controls.Add(lblFiltro)

        txtFiltro.SetBounds(20, 42, 380, 26)
        Me.Controls.Add(txtFiltro)
        ' Named handler with the same Enter behaviour as the client form's inline lambda.
        AddHandler txtFiltro.KeyDown, AddressOf TxtFiltroKeyDown
        AddHandler txtFiltro.PreviewKeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then e.IsInputKey = True
        ModBusquedaDinamica.Vincular(txtFiltro, grid, AddressOf Buscar)

        Dim btnSeleccionar As New Button() With {
            .Text = "Seleccionar",
            .Left = 505, .Top = 40, .Width = 90
        }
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
            e.SuppressKeyPress = True
            Buscar()
        End If
    End Sub

    ''' <summary>
    ''' Enter on the grid selects the current row, matching double-click.
    ''' </summary>
    Private Sub GridKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then Seleccionar(sender, e)
    End Sub

    Private Sub Buscar()
        ' Only the trimmed filter text is sent, so an empty box is passed as an empty string.
        Dim dt = ClienteApi.BuscarCuentasContables(txtFiltro.Text.Trim)
        grid.DataSource = dt
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        ConfigurarColumna("codigo", "Codigo", 100)
        ConfigurarColumna("nombre", "Nombre", 230)
        ConfigurarColumna("tipo_cuenta", "Tipo", 90)
        ConfigurarColumna("naturaleza", "Naturaleza", 90)
        ' Selects the first row when there are results, as in the client search.
        If grid.Rows.Count > 0 Then grid.Rows(0).Selected = True
    End Sub

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    ''' <summary>
    ''' Fills id, code and name from the current row. The codigo and nombre cells are read directly,
    ''' so the query result must contain those columns with non-null values.
    ''' </summary>
    Private Sub Seleccionar(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        SelectedCuentaContableId = CType(grid.CurrentRow.Cells("id").Value, Integer)
        SelectedCodigo = grid.CurrentRow.Cells("codigo").Value.ToString()
        SelectedNombre = grid.CurrentRow.Cells("nombre").Value.ToString()
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class

''' <summary>
''' Picks an earlier document from a business-process chain. Every criterion except the text filter
''' is fixed by the constructor and resent unchanged on each search. A single instance therefore
''' always queries the same process, party and branch scope. It does not implement IFormBusqueda, so
''' callers read SelectedDocumentoId directly.
''' </summary>
Public Class BuscarDocumentoCadenaForm
    Inherits Form

    Private ReadOnly procesoNegocio As String
    Private ReadOnly ordenProcesoMaximo As Integer
    Private ReadOnly terceroId As Integer?
    Private ReadOnly columnaTercero As String
    Private ReadOnly ordenProcesoExacto As Boolean
    Private ReadOnly filtrarAlmacenPropio As Boolean
    Private ReadOnly filtrarAlmacenViaReferencia As Boolean
    Private ReadOnly restringirSucursalId As Integer?
    Private ReadOnly txtFiltro As New TextBox()
    Private ReadOnly grid As New DataGridView()
    ''' <summary>
    ''' Long rather than Integer, matching the Convert.ToInt64 read in Seleccionar.
    ''' </summary>
    Public Property SelectedDocumentoId As Long

    ''' <summary>
    ''' procesoNegocio, ordenProcesoMaximo and columnaTercero are required. terceroId and
    ''' restringirSucursalId stay Nothing unless supplied, and the three Boolean flags default to
    ''' False.
    ''' </summary>
    Public Sub New(procesoNegocio As String, ordenProcesoMaximo As Integer, columnaTercero As String,
                   Optional terceroId As Integer? = Nothing, Optional ordenProcesoExacto As Boolean = False,
                   Optional filtrarAlmacenPropio As Boolean = False,
                   Optional filtrarAlmacenViaReferencia As Boolean = False,
                   Optional restringirSucursalId As Integer? = Nothing)
        Me.procesoNegocio = procesoNegocio
        Me.ordenProcesoMaximo = ordenProcesoMaximo
        Me.columnaTercero = columnaTercero
        Me.terceroId = terceroId
        Me.ordenProcesoExacto = ordenProcesoExacto
        Me.filtrarAlmacenPropio = filtrarAlmacenPropio
        Me.filtrarAlmacenViaReferencia = filtrarAlmacenViaReferencia
        Me.restringirSucursalId = restringirSucursalId
        Me.Text = "Buscar documento anterior de la cadena"
        Me.Width = 820
        Me.Height = 520
        Me.StartPosition = FormStartPosition.CenterParent
        Construir()
        ' Runs the first query before the form is shown, with an empty text filter.
        Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim lblFiltro As New Label() With {
            .Text = "Buscar (folio o tercero)",
            .Left = 20, .Top = 18, .Width = 300
        }
        Me.Controls.Add(lblFiltro)

        txtFiltro.SetBounds(20, 42, 480, 26)
        Me.Controls.Add(txtFiltro)
        AddHandler txtFiltro.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then
                                              e.SuppressKeyPress = True
                                              Buscar()
                                          End If
                                      End Sub

        AddHandler txtFiltro.PreviewKeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then e.IsInputKey = True
        ModBusquedaDinamica.Vincular(txtFiltro, grid, AddressOf Buscar)

        Dim btnSeleccionar As New Button() With {
            .Text = "Seleccionar",
            .Left = 645, .Top = 40, .Width = 130
        }
        Me.Controls.Add(btnSeleccionar)
        AddHandler btnSeleccionar.Click, AddressOf Seleccionar

        grid.SetBounds(20, 80, 755, 375)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Me.Controls.Add(grid)
        AddHandler grid.CellDoubleClick, AddressOf Seleccionar
        AddHandler grid.KeyDown, Sub(s, e)
                                     If e.KeyCode = Keys.Enter Then Seleccionar(s, e)
                                 End Sub

        Me.AcceptButton = btnSeleccionar
    End Sub

    Private Sub Buscar()
        ' The stored criteria go to ClienteApi in the order the constructor received them, with
        ' the trimmed text last. The form itself applies none of these filters locally.
        Dim dt = ClienteApi.BuscarDocumentoCadena(procesoNegocio, ordenProcesoMaximo, columnaTercero,
                                                   terceroId, ordenProcesoExacto,
                                                   filtrarAlmacenPropio, filtrarAlmacenViaReferencia, restringirSucursalId, txtFiltro.Text.Trim)
        grid.DataSource = dt
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        ConfigurarColumna("tipo", "Tipo", 150)
        ConfigurarColumna("folio", "Folio", 80)
        ConfigurarColumna("fecha", "Fecha", 130)
        ConfigurarColumna("tercero", "Cliente/Proveedor", 180)
        ConfigurarColumna("total", "Total", 80)
        ConfigurarColumna("almacen", "Almacen", 130)
        ' Shown under a short header; its values come straight from the query result.
        ConfigurarColumna("disponible", "Disp. jalar", 90)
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
        ' Convert.ToInt64 accepts whichever numeric type the id column holds and widens it to the
        ' Long property.
        SelectedDocumentoId = Convert.ToInt64(grid.CurrentRow.Cells("id").Value)
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class

''' <summary>
''' Sales-document lookup for shipments that filters by text and by the home-delivery checkbox.
''' Results refresh on the constructor's first call, on Enter in the filter box, on the Buscar
''' button and on a checkbox toggle. The chosen document's folio, client and total are returned
''' alongside its id.
''' </summary>
Public Class BuscarDocumentoEmbarqueForm
    Inherits Form

    Private ReadOnly txtFiltro As New TextBox()
    ''' <summary>
    ''' Checked in the field initializer, before Construir attaches its handler, so the first search
    ''' is already restricted without raising CheckedChanged.
    ''' </summary>
    Private ReadOnly chkSoloEnvioDomicilio As New CheckBox() With {.Text = "Solo con envio a domicilio marcado", .Checked = True}
    Private ReadOnly grid As New DataGridView()
    Public Property SelectedDocumentoId As Long
    Public Property SelectedFolio As String
    Public Property SelectedCliente As String
    Public Property SelectedTotal As Decimal

    Public Sub New()
        Me.Text = "Buscar documento de venta"
        Me.Width = 780
        Me.Height = 520
        Me.StartPosition = FormStartPosition.CenterParent
        Construir()
        Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim lblFiltro As New Label() With {
            .Text = "Buscar (folio o cliente)",
            .Left = 20, .Top = 18, .Width = 300
        }
        Me.Controls.Add(lblFiltro)

        txtFiltro.SetBounds(20, 42, 480, 26)
        Me.Controls.Add(txtFiltro)
        AddHandler txtFiltro.KeyDown, AddressOf TxtFiltroKeyDown
        ' Routes Enter to the textbox's KeyDown so it searches instead of triggering the accept
        ' button.
        AddHandler txtFiltro.PreviewKeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then e.IsInputKey = True

        Dim btnBuscar As New Button() With {
            .Text = "Buscar",
            .Left = 510, .Top = 40, .Width = 90
        }
        Me.Controls.Add(btnBuscar)
        ' Explicit search button; the other forms' filter boxes are also wired through
        ' ModBusquedaDinamica instead.
        AddHandler btnBuscar.Click, Sub(s, e) Buscar()

        Dim btnSeleccionar As New Button() With {
            .Text = "Seleccionar",
            .Left = 605, .Top = 40, .Width = 130
        }
        Me.Controls.Add(btnSeleccionar)
        AddHandler btnSeleccionar.Click, AddressOf Seleccionar

        chkSoloEnvioDomicilio.SetBounds(20, 72, 350, 24)
        Me.Controls.Add(chkSoloEnvioDomicilio)
        ' Unchecking widens the search to documents without home delivery marked and reruns it at
        ' once.
        AddHandler chkSoloEnvioDomicilio.CheckedChanged, Sub(s, e) Buscar()

        grid.SetBounds(20, 100, 715, 355)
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
            e.SuppressKeyPress = True
            Buscar()
        End If
    End Sub

    Private Sub GridKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then Seleccionar(sender, e)
    End Sub

    Private Sub Buscar()
        ' Sends the trimmed text and the checkbox state as the only two criteria.
        Dim dt = ClienteApi.ObtenerDocumentosDisponiblesParaEmbarque(txtFiltro.Text.Trim, chkSoloEnvioDomicilio.Checked)
        grid.DataSource = dt
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        ConfigurarColumna("folio", "Folio", 90)
        ConfigurarColumna("tipo", "Tipo", 150)
        ConfigurarColumna("cliente", "Cliente", 220)
        ConfigurarColumna("fecha", "Fecha", 130)
        ConfigurarColumna("total", "Total", 100)
        ' Right-aligns amounts when a total column is present; this is reapplied after every
        ' rebind because the columns are regenerated.
        If grid.Columns.Contains("total") Then
            grid.Columns("total").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        End If
        If grid.Rows.Count > 0 Then grid.Rows(0).Selected = True
    End Sub

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    ''' <summary>
    ''' Copies id, folio, client and total from the current row so the caller has them without
    ''' another query. Each of those cells is read directly, so the result must supply all four
    ''' columns with non-null values, and total must convert to Decimal.
    ''' </summary>
    Private Sub Seleccionar(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        SelectedDocumentoId = Convert.ToInt64(grid.CurrentRow.Cells("id").Value)
        SelectedFolio = grid.CurrentRow.Cells("folio").Value.ToString()
        SelectedCliente = grid.CurrentRow.Cells("cliente").Value.ToString()
        SelectedTotal = Convert.ToDecimal(grid.CurrentRow.Cells("total").Value)
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class
