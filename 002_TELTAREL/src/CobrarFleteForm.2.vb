''' <summary>
''' Records the charging of an embarque's freight as a document. The client and service article are
''' picked through search dialogs, and their ids are kept in fields while the read-only text boxes
''' only display names. Aceptar validates the document type, client, article and a positive amount,
''' then calls ClienteApi.FacturarFleteEmbarque. It then attempts to print a ticket for the new
''' document, reports the result and closes with OK.
''' </summary>
Public Class CobrarFleteForm
    Inherits Form

    Private ReadOnly embarqueId As Integer
    Private ReadOnly cboTipoDocumento As New ComboBox()
    Private ReadOnly txtCliente As New TextBox() With {.ReadOnly = True}
    Private ReadOnly txtArticulo As New TextBox() With {.ReadOnly = True}
    Private ReadOnly txtImporte As New TextBox() With {.TextAlign = HorizontalAlignment.Right}
    Private ReadOnly txtObservaciones As New TextBox()
    ''' <summary>
    ''' Zero means no client has been chosen yet, and Aceptar refuses to continue while it stays
    ''' zero.
    ''' </summary>
    Private clienteId As Integer = 0
    ''' <summary>
    ''' Zero means no article has been chosen yet, checked the same way in Aceptar.
    ''' </summary>
    Private articuloId As Integer = 0

    Public Sub New(embarqueId As Integer)
        Me.embarqueId = embarqueId
        Text = "Cobrar el flete del embarque #" & embarqueId
        Width = 760
        Height = 340
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Construir()
        CargarTipos()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        AgregarCampo(Me, "Tipo de documento", 20, 20, cboTipoDocumento, 320, 24, 150, Nothing)
        cboTipoDocumento.DropDownStyle = ComboBoxStyle.DropDownList
        AgregarCampo(Me, "Cliente", 20, 58, txtCliente, 400, 24, 150, Nothing)
        ' The factory builds the search dialog with the current box text as its filter, and
        ' SeleccionarCliente is passed as the handler that takes the picked id.
        AgregarBotonBusqueda(Me, txtCliente, "Buscar cliente (F9)", Function() New BuscarClienteForm(txtCliente.Text, 0, False),
                              AddressOf SeleccionarCliente, Nothing)
        AgregarCampo(Me, "Articulo de servicio", 20, 96, txtArticulo, 400, 24, 150, Nothing)
        AgregarBotonBusqueda(Me, txtArticulo, "Buscar articulo de servicio (F9)", Function() New BuscarArticuloServicioForm(txtArticulo.Text),
                              AddressOf SeleccionarArticulo, Nothing)
        AgregarCampo(Me, "Importe del flete", 20, 134, txtImporte, 160, 24, 150, Nothing)
        AgregarCampo(Me, "Observaciones", 20, 172, txtObservaciones, 400, 24, 150, Nothing)

        Dim btnOk As New Button() With {.Text = "Generar documento", .Left = 20, .Top = 218, .Width = 180, .Height = 34}
        AddHandler btnOk.Click, AddressOf Aceptar
        Controls.Add(btnOk)
        ' The Cancel DialogResult closes the modal dialog without running Aceptar, and
        ' CancelButton maps Esc to this button.
        Dim btnCancel As New Button() With {.Text = "Cancelar", .Left = 210, .Top = 218, .Width = 120, .Height = 34, .DialogResult = DialogResult.Cancel}
        Controls.Add(btnCancel)
        CancelButton = btnCancel
    End Sub

    Private Sub CargarTipos()
        Dim dt As DataTable = ClienteApi.ObtenerTiposDocumentoParaFlete()
        cboTipoDocumento.DataSource = dt
        ' Because DataSource is bound before ValueMember is set, SelectedValue can be a
        ' DataRowView rather than the id, which is why Aceptar tests for that type.
        cboTipoDocumento.DisplayMember = "descripcion"
        cboTipoDocumento.ValueMember = "id"
    End Sub

    Private Sub SeleccionarCliente(id As Integer)
        clienteId = id
        Dim dt As DataTable = ClienteApi.ObtenerClienteDetalle(id)
        ' The name is taken from the first detail row. If no detail comes back, for example for id
        ' 7, the box shows "Cliente 7" while clienteId is still set.
        txtCliente.Text = If(dt IsNot Nothing AndAlso dt.Rows.Count > 0, dt.Rows(0)("nombre").ToString(), "Cliente " & id)
    End Sub

    Private Sub SeleccionarArticulo(id As Integer)
        articuloId = id
        ' The whole list is reloaded with an empty filter and scanned row by row for the matching
        ' id.
        Dim dt As DataTable = ClienteApi.ObtenerArticulosServicio("")
        For Each row As DataRow In dt.Rows
            If Convert.ToInt32(row("id")) = id Then
                txtArticulo.Text = row("codigo").ToString() & " - " & row("descripcion").ToString()
                Exit Sub
            End If
        Next
        ' Reached only when no row matched, for example "Articulo 12" for id 12, with articuloId
        ' still stored.
        txtArticulo.Text = "Articulo " & id
    End Sub

    Private Sub Aceptar(sender As Object, e As EventArgs)
        If cboTipoDocumento.SelectedValue Is Nothing OrElse TypeOf cboTipoDocumento.SelectedValue Is DataRowView Then
            MessageBox.Show("Selecciona el tipo de documento.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        If clienteId = 0 Then
            MessageBox.Show("Elige el cliente al que se le cobra el flete.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        If articuloId = 0 Then
            MessageBox.Show("Elige el articulo de servicio con el que se cobra el flete.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim importe As Decimal
        ' Text that does not parse is rejected, and so are values like "0" or "-5", because the
        ' amount must be greater than zero.
        If Not Decimal.TryParse(txtImporte.Text, importe) OrElse importe <= 0 Then
            MessageBox.Show("Captura el importe del flete.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim documentoId As Long
        Try
            ' The document type id is sent as text taken from SelectedValue, and the observations
            ' are trimmed first.
            documentoId = ClienteApi.FacturarFleteEmbarque(embarqueId, cboTipoDocumento.SelectedValue.ToString(), clienteId, articuloId,
                                                   importe, txtObservaciones.Text.Trim(), Sesion.UsuarioActualID)
        Catch ex As Exception
            ' On any failure the message is shown and the dialog stays open, so the user can
            ' correct the data and retry.
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try
        ' The text returned by IntentarImprimir is appended to the confirmation message. When it
        ' is non-empty, the icon below switches from information to warning.
        Dim ticket As String = TicketPos.IntentarImprimir(Function() ClienteApi.ConstruirTextoTicket(documentoId, Nothing, False))
        MessageBox.Show("Documento generado (#" & documentoId & ")." & ticket, Text, MessageBoxButtons.OK, If(ticket = "", MessageBoxIcon.Information, MessageBoxIcon.Warning))
        ' OK is returned only after the document has been created.
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
