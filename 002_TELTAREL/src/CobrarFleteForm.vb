' Dialogs for charging the freight of one shipment: CobrarFleteForm collects a document type, a
' client, a service article and an amount, sends them to ClienteApi.FacturarFleteEmbarque, then
' tries to print a ticket for the new document. The client and article are picked through search
' dialogs attached to their read-only boxes. The selection callbacks store the picked ids in
' clienteId and articuloId, which Aceptar checks before billing. BuscarArticuloServicioForm is the
' article search; it exposes the chosen id through IFormBusqueda.SelectedId.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.Data

' Cobro del flete de un embarque. No hay un catalogo nuevo: el flete es un
' concepto que se cobra con un articulo de servicio y genera el documento
' desde el embarque.
Public Class CobrarFleteForm
    Inherits Form

    ''' <summary>
    ''' Fixed for the life of the form; it appears in the title and is the shipment that gets
    ''' billed.
    ''' </summary>
    Private ReadOnly embarqueId As Integer
    Private ReadOnly cboTipoDocumento As New ComboBox()
    Private ReadOnly txtCliente As New TextBox() With {.ReadOnly = True}
    Private ReadOnly txtArticulo As New TextBox() With {.ReadOnly = True}
    Private ReadOnly txtImporte As New TextBox() With {.TextAlign = HorizontalAlignment.Right}
    Private ReadOnly txtObservaciones As New TextBox()

    ''' <summary>
    ''' Zero means nothing has been picked yet and makes Aceptar refuse. Only the selection
    ''' callbacks set these, so the text in the read-only boxes never counts as a choice.
    ''' </summary>
    Private clienteId As Integer = 0
    Private articuloId As Integer = 0

    Public Sub New(embarqueId As Integer)
        Me.embarqueId = embarqueId
        Me.Text = "Cobrar el flete del embarque #" & embarqueId.ToString()
        Me.Width = 760 : Me.Height = 340 : Me.StartPosition = FormStartPosition.CenterScreen
        Me.FormBorderStyle = FormBorderStyle.FixedDialog : Me.MaximizeBox = False : Me.MinimizeBox = False
        Construir()
        CargarTipos()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        UiHelpers.AgregarCampo(Me, "Tipo de documento", 20, 20, cboTipoDocumento, 320, 24, 150, Nothing)
        ' DropDownList allows only the listed document types, so SelectedValue always comes from
        ' the bound table.
        cboTipoDocumento.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(Me, "Cliente", 20, 58, txtCliente, 400, 24, 150, Nothing)
        ' The factory builds the search dialog each time, prefilled with the current box text;
        ' SeleccionarCliente receives the chosen id.
        modBusquedaRapida.AgregarBotonBusqueda(Me, txtCliente, "Buscar cliente (F9)",
            Function() New BuscarClienteForm(txtCliente.Text, 0, False), AddressOf SeleccionarCliente, Nothing)
        UiHelpers.AgregarCampo(Me, "Articulo de servicio", 20, 96, txtArticulo, 400, 24, 150, Nothing)
        modBusquedaRapida.AgregarBotonBusqueda(Me, txtArticulo, "Buscar articulo de servicio (F9)",
            Function() New BuscarArticuloServicioForm(txtArticulo.Text), AddressOf SeleccionarArticulo, Nothing)
        UiHelpers.AgregarCampo(Me, "Importe del flete", 20, 134, txtImporte, 160, 24, 150, Nothing)
        UiHelpers.AgregarCampo(Me, "Observaciones", 20, 172, txtObservaciones, 400, 24, 150, Nothing)

        Dim generar As New Button() With {.Text = "Generar documento", .Left = 20, .Top = 218, .Width = 180, .Height = 34}
        AddHandler generar.Click, AddressOf Aceptar
        Me.Controls.Add(generar)
        ' With DialogResult Cancel and CancelButton set, both a click and Esc close the dialog
        ' without any handler.
        Dim cancelar As New Button() With {.Text = "Cancelar", .Left = 210, .Top = 218, .Width = 120, .Height = 34, .DialogResult = DialogResult.Cancel}
        Me.Controls.Add(cancelar)
        Me.CancelButton = cancelar
    End Sub

    Private Sub CargarTipos()
        Dim dt As DataTable = ClienteApi.ObtenerTiposDocumentoParaFlete()
        cboTipoDocumento.DataSource = dt
        cboTipoDocumento.DisplayMember = "descripcion"
        cboTipoDocumento.ValueMember = "id"
    End Sub

    Private Sub SeleccionarCliente(id As Integer)
        clienteId = id
        Dim dt As DataTable = ClienteApi.ObtenerClienteDetalle(id)
        ' If no detail row comes back, the box shows "Cliente <id>", but the id is still kept and
        ' accepted.
        txtCliente.Text = If(dt IsNot Nothing AndAlso dt.Rows.Count > 0, dt.Rows(0)("nombre").ToString(), "Cliente " & id.ToString())
    End Sub

    Private Sub SeleccionarArticulo(id As Integer)
        articuloId = id
        ' Loads every service article with an empty filter and scans for the id. The id is stored
        ' before the lookup, so an unmatched id still counts as selected and shows as "Articulo
        ' <id>".
        Dim dt As DataTable = ClienteApi.ObtenerArticulosServicio("")
        For Each fila As DataRow In dt.Rows
            If Convert.ToInt32(fila("id")) = id Then
                txtArticulo.Text = fila("codigo").ToString() & " - " & fila("descripcion").ToString()
                Return
            End If
        Next
        txtArticulo.Text = "Articulo " & id.ToString()
    End Sub

    Private Sub Aceptar(sender As Object, e As EventArgs)
        ' While the combo has no ValueMember yet or its list is empty, SelectedValue can be
        ' Nothing or the whole DataRowView rather than an id, so both cases count as no type
        ' chosen.
        If cboTipoDocumento.SelectedValue Is Nothing OrElse TypeOf cboTipoDocumento.SelectedValue Is DataRowView Then
            MessageBox.Show("Selecciona el tipo de documento.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If clienteId = 0 Then
            MessageBox.Show("Elige el cliente al que se le cobra el flete.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If articuloId = 0 Then
            MessageBox.Show("Elige el articulo de servicio con el que se cobra el flete.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim importe As Decimal
        ' Parsing follows the current culture, and blank, zero and negative amounts are rejected;
        ' for example "0" fails here while "150.50" passes.
        If Not Decimal.TryParse(txtImporte.Text, importe) OrElse importe <= 0D Then
            MessageBox.Show("Captura el importe del flete.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim documentoId As Long
        Try
            ' The type id goes out as a string. Any exception is shown, and the form stays open
            ' with its inputs so the user can retry.
            documentoId = ClienteApi.FacturarFleteEmbarque(embarqueId, cboTipoDocumento.SelectedValue.ToString(),
                clienteId, articuloId, importe, txtObservaciones.Text.Trim(), Sesion.UsuarioActualID)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' Printing runs only after the document exists, so a print failure does not undo it. The
        ' returned text is appended to the confirmation, and if it is not empty the icon becomes a
        ' warning.
        Dim msgImp As String = TicketPos.IntentarImprimir(Function() ClienteApi.ConstruirTextoTicket(documentoId, Nothing, False))
        MessageBox.Show("Documento generado (#" & documentoId.ToString() & ")." & msgImp, Me.Text,
            MessageBoxButtons.OK, If(msgImp = "", MessageBoxIcon.Information, MessageBoxIcon.Warning))
        ' OK tells the caller that a document was generated.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class

''' <summary>
''' SelectedId wraps SelectedArticuloId and stays 0 if the dialog closes without a pick.
''' </summary>
Public Class BuscarArticuloServicioForm
    Inherits Form
    Implements IFormBusqueda

    Public Property SelectedArticuloId As Integer
    Public ReadOnly Property SelectedId As Integer Implements IFormBusqueda.SelectedId
        Get
            Return SelectedArticuloId
        End Get
    End Property

    Private ReadOnly txtFiltro As New TextBox()
    Private ReadOnly grid As New DataGridView()

    Public Sub New(Optional filtroInicial As String = "")
        Me.Text = "Buscar articulo de servicio"
        Me.Width = 760 : Me.Height = 500 : Me.StartPosition = FormStartPosition.CenterScreen
        Construir()
        ' The initial filter is set after the controls exist and searched at once, so the grid
        ' opens already filtered.
        txtFiltro.Text = filtroInicial
        Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Me.Controls.Add(New Label() With {.Text = "Buscar (codigo o descripcion)", .Left = 20, .Top = 18, .Width = 320})
        txtFiltro.SetBounds(20, 42, 500, 26) : txtFiltro.Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top
        Me.Controls.Add(txtFiltro)
        AddHandler txtFiltro.KeyDown, Sub(s, e)
                                          ' Enter runs the search immediately, and
                                          ' SuppressKeyPress keeps the key from reaching the text
                                          ' box.
                                          If e.KeyCode = Keys.Enter Then e.SuppressKeyPress = True : Buscar()
                                      End Sub
        modBusquedaDinamica.Vincular(txtFiltro, grid, AddressOf Buscar)
        ' Although this button is named btnBuscar, it confirms the current row rather than
        ' searching.
        Dim btnBuscar As New Button() With {.Text = "Seleccionar", .Left = 540, .Top = 41, .Width = 110, .Height = 28, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        AddHandler btnBuscar.Click, AddressOf Seleccionar
        Me.Controls.Add(btnBuscar)
        grid.SetBounds(20, 84, 710, 350) : grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True : grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False : grid.AllowUserToAddRows = False : grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Me.Controls.Add(grid)
        AddHandler grid.CellDoubleClick, Sub(s, e)
                                             ' A negative RowIndex means the header was
                                             ' double-clicked, so that case is ignored.
                                             If e.RowIndex >= 0 Then Seleccionar(Nothing, EventArgs.Empty)
                                         End Sub
    End Sub

    Private Sub Buscar()
        ' Each search rebinds the grid, which regenerates its columns, so hiding and headers are
        ' reapplied every time. Contains guards against a missing column.
        grid.DataSource = ClienteApi.ObtenerArticulosServicio(txtFiltro.Text)
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        If grid.Columns.Contains("codigo") Then grid.Columns("codigo").HeaderText = "Codigo" : grid.Columns("codigo").Width = 150
        If grid.Columns.Contains("descripcion") Then grid.Columns("descripcion").HeaderText = "Descripcion" : grid.Columns("descripcion").Width = 500
    End Sub

    Private Sub Seleccionar(sender As Object, e As EventArgs)
        ' When the result is empty there is no current row, so the dialog stays open.
        If grid.CurrentRow Is Nothing Then
            Exit Sub
        End If
        ' The id column is hidden but still bound, so its value can be read here.
        SelectedArticuloId = Convert.ToInt32(grid.CurrentRow.Cells("id").Value)
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class
