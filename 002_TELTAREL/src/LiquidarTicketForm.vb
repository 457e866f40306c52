''' <summary>
''' Liquidacion en caja de un ticket pendiente de pago (el codigo TKT del ticket): muestra sus
''' renglones y su total, cobra con PagoForm y lo liquida en el turno abierto del cajero
''' (POST /api/documentos/liquidar-ticket-pendiente, DocumentosPos.LiquidarTicketPendiente).
''' </summary>
Public Class LiquidarTicketForm
    Inherits Form

    ''' <summary>
    ''' The document id is used for every server call and is also shown as the ticket code, so 57
    ''' appears as TKT57.
    ''' </summary>
    Private ReadOnly documentoId As Long
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly lblTicket As New Label With {.AutoSize = False, .Font = New Font("Segoe UI", 12, FontStyle.Bold), .UseMnemonic = False}
    Private ReadOnly btnCobrar As New Button With {.Text = "Cobrar", .Width = 120, .Height = 40}
    ''' <summary>
    ''' This is Nothing when the lookup failed or found nothing. Cobrar is reached only through its
    ''' button, which is disabled in that case.
    ''' </summary>
    Private ticket As TicketPendienteDTO

    Public Sub New(documentoId As Long)
        Me.documentoId = documentoId
        Text = "Liquidar ticket pendiente de pago"
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        ClientSize = New Size(640, 440)
        lblTicket.SetBounds(12, 10, 616, 54)
        grid.SetBounds(12, 70, 616, 300)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        btnCobrar.Location = New Point(380, 386)
        btnCobrar.Anchor = AnchorStyles.Right Or AnchorStyles.Bottom
        Dim btnCerrar As New Button With {.Text = "Cerrar", .Left = 508, .Top = 386, .Width = 120, .Height = 40, .Anchor = AnchorStyles.Right Or AnchorStyles.Bottom, .DialogResult = DialogResult.Cancel}
        AddHandler btnCobrar.Click, AddressOf Cobrar
        Controls.AddRange({lblTicket, grid, btnCobrar, btnCerrar})
        CancelButton = btnCerrar
        TemaVisual.AplicarTema(Me)
        ' Loading waits for Shown, so the window is already visible during the server calls.
        AddHandler Shown, Sub() Cargar()
    End Sub

    Private Sub Cargar()
        Try
            ' Any error is treated the same as no pending ticket.
            ticket = ClienteApi.ObtenerTicketPendiente(documentoId)
        Catch ex As Exception
            ticket = Nothing
        End Try
        If ticket Is Nothing Then
            lblTicket.Text = "No hay un ticket pendiente con el codigo TKT" & documentoId & "."
            btnCobrar.Enabled = False
            Return
        End If
        grid.DataSource = ClienteApi.ObtenerDetalleTicket(documentoId)
        lblTicket.Text = "Ticket " & FolioDocumento.Formatear(ticket.Serie, ticket.Folio) & "   Total " & FormatoPos.Moneda(ticket.Total) &
                         If(ticket.Estatus = "PENDIENTE_PAGO", "", Environment.NewLine & "Ya no esta pendiente de pago (" & ticket.Estatus & ").")
        ' Only PENDIENTE_PAGO can be charged. Any other status is explained in the label instead.
        btnCobrar.Enabled = ticket.Estatus = "PENDIENTE_PAGO"
    End Sub

    Private Sub Cobrar(sender As Object, e As EventArgs)
        ' The user must have an open cash session at the main branch. Its caja and session ids go
        ' to PagoForm and to the liquidation.
        Dim sesionCaja = ClienteApi.ObtenerSesionAbiertaDelUsuario(Sesion.SucursalPrincipalID, Sesion.UsuarioActualID)
        If sesionCaja Is Nothing Then
            MessageBox.Show("Abre tu turno de caja para liquidar el ticket.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Using pago As New PagoForm(ticket.Total, Nothing, 1, sesionCaja.CajaId, sesionCaja.Id, False, "", False,
                                   "TKT" & documentoId, True, "Cobro del ticket " & FolioDocumento.Formatear(ticket.Serie, ticket.Folio), False)
            If pago.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                ' If this fails, the payments captured in PagoForm are dropped and the form stays
                ' open with the button enabled, so the charge can be retried.
                ClienteApi.LiquidarTicketPendiente(documentoId, sesionCaja.Id, pago.Pagos, Sesion.UsuarioActualID)
            Catch ex As Exception
                MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try
            MessageBox.Show("Ticket liquidado." & If(pago.Cambio > 0D, Environment.NewLine & "Cambio: " & FormatoPos.Moneda(pago.Cambio), ""),
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Using
        ' This point is reached only after a successful liquidation, so OK tells the caller the
        ' ticket was settled.
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
