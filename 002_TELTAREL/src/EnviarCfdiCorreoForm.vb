' A dialog that sends one stamped invoice (CFDI) by email, plus shared helpers that run after
' stamping or reprinting. The constructor lays out the controls and then calls Cargar, which reads
' the mail data for documentoId from ClienteApi into datos and fills the fields. Enviar sends the
' edited fields back through ClienteApi and closes the dialog only on success. OfrecerTrasTimbrar
' builds a small modal notice that offers printing in a chosen format and, with permission, opens
' this form. AbrirPdf writes the stored PDF to a temp file and hands it to the shell.
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms

Public Class EnviarCfdiCorreoForm
    Inherits Form

    Private ReadOnly documentoId As Long
    ''' <summary>
    ''' In VB each name in a multi-name As New declaration gets its own TextBox instance.
    ''' </summary>
    Private ReadOnly txtPara, txtCc, txtAsunto As New TextBox
    Private ReadOnly txtMensaje As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Vertical, .AcceptsReturn = True}
    Private ReadOnly chkGuardarEnFicha As New CheckBox With {.Text = "Guardar este correo en la ficha del cliente", .AutoSize = True, .Checked = True}
    Private ReadOnly lblDoc As New Label With {.AutoSize = False, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
    Private ReadOnly lblAdjuntos As New Label With {.AutoSize = False, .ForeColor = Color.DimGray}
    Private ReadOnly lblAviso As New Label With {.AutoSize = False, .ForeColor = Color.Firebrick}
    Private ReadOnly lblEnvios As New Label With {.AutoSize = False, .ForeColor = Color.DimGray}
    Private ReadOnly btnEnviar As New Button With {.Text = "Enviar", .Width = 160, .Height = 34}
    ''' <summary>
    ''' Filled by Cargar and left Nothing when the read fails; Enviar builds its request from the
    ''' text boxes, not from this.
    ''' </summary>
    Private datos As CorreoSalidaPos.DatosCorreoCfdiDTO

    Public Sub New(documentoId As Long)
        Me.documentoId = documentoId
        Me.Text = "Enviar factura por correo"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Size = New Size(900, 640)
        Me.MinimumSize = New Size(760, 560)

        lblDoc.SetBounds(16, 12, 850, 24) : lblDoc.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Me.Controls.Add(lblDoc)

        Dim g As New GroupBox With {.Text = "Correo", .Left = 12, .Top = 42, .Width = 860, .Height = 450, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom}
        UiHelpers.AgregarCampo(g, "Para", 16, 28, txtPara, 660, 24, UiHelpers.AnchoLabelEstandar)
        txtPara.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        chkGuardarEnFicha.Location = New Point(130, 56) : g.Controls.Add(chkGuardarEnFicha)
        UiHelpers.AgregarCampo(g, "Con copia", 16, 82, txtCc, 660, 24, UiHelpers.AnchoLabelEstandar)
        txtCc.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        UiHelpers.AgregarCampo(g, "Asunto", 16, 114, txtAsunto, 660, 24, UiHelpers.AnchoLabelEstandar)
        txtAsunto.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        UiHelpers.AgregarCampo(g, "Mensaje", 16, 146, txtMensaje, 660, 220, UiHelpers.AnchoLabelEstandar)
        txtMensaje.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        lblAdjuntos.SetBounds(16, 374, 820, 22) : lblAdjuntos.Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        g.Controls.Add(lblAdjuntos)
        lblEnvios.SetBounds(16, 398, 820, 44) : lblEnvios.Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        g.Controls.Add(lblEnvios)
        Me.Controls.Add(g)

        lblAviso.SetBounds(16, 500, 680, 40) : lblAviso.Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        Me.Controls.Add(lblAviso)
        btnEnviar.Location = New Point(712, 504) : btnEnviar.Anchor = AnchorStyles.Right Or AnchorStyles.Bottom
        AddHandler btnEnviar.Click, AddressOf Enviar
        Me.Controls.Add(btnEnviar)

        ' With no accept button, pressing Enter in a field does not trigger Enviar, and the
        ' multiline message keeps Enter for new lines.
        Me.AcceptButton = Nothing
        TemaVisual.AplicarTema(Me)
        ConteoGrid.NoAplica(Me)
        CambiosEnVivo.NoAplica(Me)
        ' Runs last so that every label, text box and button it writes to already exists.
        Cargar()
    End Sub

    Private Sub Cargar()
        Try
            ' On failure the fields stay empty and sending stays disabled for the life of the
            ' dialog.
            datos = ClienteApi.ObtenerDatosCorreoCfdi(documentoId)
        Catch ex As Exception
            lblAviso.Text = "No se pudieron leer los datos del CFDI: " & ex.Message
            btnEnviar.Enabled = False
            Return
        End Try

        lblDoc.Text = "Factura " & datos.Folio & "  ·  " & datos.Cliente & "  ·  UUID " & datos.Uuid
        txtPara.Text = datos.CorreoCliente
        txtAsunto.Text = datos.Asunto
        ' Normalizes line breaks in two steps. For example, "a CRLF b LF c" becomes "a LF b LF c"
        ' and then "a CRLF b CRLF c", so every break shows in the TextBox. Skipping the first step
        ' would turn an existing CRLF into CR CR LF.
        txtMensaje.Text = datos.Mensaje.Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)

        ' Si el cliente ya trae correo en su ficha, no preguntamos el checkbox de
        ' "guardar en la ficha" (ya existe); solo se ofrece cuando la ficha no tenia.
        chkGuardarEnFicha.Visible = datos.PuedeGuardarEnFicha AndAlso datos.CorreoCliente = ""

        ' "SUELTOS" lists the PDF and the XML. "ZIP" lists only the zip. Any other value lists the
        ' PDF plus the zip.
        lblAdjuntos.Text = If(datos.Adjuntos = "SUELTOS", "Adjuntos: " & datos.NombrePdf & "  y  " & datos.NombreXml,
                              If(datos.Adjuntos = "ZIP", "Adjunto: " & datos.NombreZip & "  (el PDF y el XML)",
                                 "Adjuntos: " & datos.NombrePdf & "  y  " & datos.NombreZip & "  (el PDF y el XML)"))
        ' Envios(0) is treated as the most recent send. The total count is appended only when
        ' there is more than one entry.
        If datos.Envios IsNot Nothing AndAlso datos.Envios.Count > 0 Then
            Dim ultimo = datos.Envios(0)
            lblEnvios.Text = If(ultimo.Exito,
                "Ya se envio el " & ultimo.Fecha & " a " & ultimo.Para & " (" & ultimo.Usuario & ").",
                "Ultimo intento el " & ultimo.Fecha & " a " & ultimo.Para & ": no salio -- " & ultimo.Motivo) &
                If(datos.Envios.Count > 1, "   (" & CStr(datos.Envios.Count) & " envios en total)", "")
        Else
            lblEnvios.Text = "Todavia no se ha enviado por correo."
        End If
        lblAviso.Text = datos.Aviso
        ' Any non-empty warning from the server blocks sending. In VB a Nothing string also
        ' compares equal to "", so a missing warning enables the button.
        btnEnviar.Enabled = (datos.Aviso = "")
        ' With no stored address, focus starts on the recipient field.
        If datos.CorreoCliente = "" Then Me.ActiveControl = txtPara
    End Sub

    Private Sub Enviar(sender As Object, e As EventArgs)
        ' A recipient made only of spaces counts as empty.
        If txtPara.Text.Trim() = "" Then
            lblAviso.Text = "Escribe a que correo mandar la factura."
            txtPara.Focus() : Return
        End If
        Try
            Me.Cursor = Cursors.WaitCursor
            ' Disabled for the duration of the call so a second click cannot send twice. Finally
            ' re-enables it unless the form is already disposed.
            btnEnviar.Enabled = False
            ' GuardarEnFicha is sent true only when the checkbox is visible. Its default
            ' Checked=True therefore has no effect when the client already has an address.
            Dim r = ClienteApi.EnviarCfdiPorCorreo(documentoId, New CorreoSalidaPos.EnviarCfdiCorreoRequestDTO With {
                .Para = txtPara.Text.Trim(),
                .Cc = txtCc.Text.Trim(),
                .Asunto = txtAsunto.Text.Trim(),
                .Mensaje = txtMensaje.Text,
                .GuardarEnFicha = chkGuardarEnFicha.Visible AndAlso chkGuardarEnFicha.Checked})
            ' Only success closes with DialogResult.OK. A server-side failure leaves the dialog
            ' open showing the returned message so the user can correct it and retry.
            If r.Exito Then
                MessageBox.Show(r.Mensaje, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Me.DialogResult = DialogResult.OK
                Me.Close()
            Else
                lblAviso.Text = r.Mensaje
            End If
        Catch ex As Exception
            ' Network or API exceptions land in the same warning label instead of closing the
            ' form.
            lblAviso.Text = ex.Message
        Finally
            Me.Cursor = Cursors.Default
            If Not Me.IsDisposed Then btnEnviar.Enabled = True
        End Try
    End Sub

    ''' <summary>Tras timbrar, ofrece imprimir (eligiendo el formato) y mandar por correo.</summary>
    Public Shared Sub OfrecerTrasTimbrar(owner As IWin32Window, documentoId As Long, uuid As String, Optional cajaId As Integer? = Nothing, Optional reimpresion As Boolean = False)
        ' reimpresion=True cuando el CFDI ya estaba timbrado: no hubo timbrado, es una reimpresion.
        Using aviso As New Form With {.Text = If(reimpresion, "Factura", "Factura timbrada"), .StartPosition = FormStartPosition.CenterScreen, .FormBorderStyle = FormBorderStyle.FixedDialog,
                                      .MaximizeBox = False, .MinimizeBox = False, .ClientSize = New Size(620, 190)}
            ' The UUID is shown on its own line under the status text.
            aviso.Controls.Add(New Label With {.Text = If(reimpresion, "Factura ya timbrada: reimprimir o enviar.", "Documento timbrado.") & vbCrLf & "UUID: " & uuid, .Left = 16, .Top = 14, .Width = 590, .Height = 44})

            ' ¿Ya se envió por correo? Si es así lo mostramos y el botón cambia a "Reenviar".
            Dim puedeCorreo = Sesion.TienePermiso("fisEnviarCfdiCorreo")
            ' Decides whether the mail button reads "Reenviar" or "Enviar".
            Dim yaEnviado = False
            If puedeCorreo Then
                ' col stays DimGray for the cases that do not set a color, including the
                ' no-outgoing-mail case and a failed query.
                Dim estado = "", detalle = "", col = Color.DimGray
                Try
                    Dim datos = ClienteApi.ObtenerDatosCorreoCfdi(documentoId)
                    ' Precedence of the status line: any successful send, then the latest attempt
                    ' if none succeeded, then outgoing mail not configured, then a client without
                    ' an address, otherwise pending.
                    Dim ultimoOk = datos.Envios.FirstOrDefault(Function(x) x.Exito)
                    Dim ultimo = datos.Envios.FirstOrDefault()
                    If ultimoOk IsNot Nothing Then
                        yaEnviado = True
                        estado = "Correo: enviada a " & ultimoOk.Para & " el " & ultimoOk.Fecha : col = Color.SeaGreen
                    ElseIf ultimo IsNot Nothing Then
                        estado = "Correo: NO se pudo enviar (" & ultimo.Fecha & "). " & ultimo.Motivo : col = Color.Firebrick
                    ElseIf Not datos.CorreoConfigurado Then
                        estado = "Correo: no hay correo de salida encendido."
                    ElseIf datos.CorreoCliente = "" Then
                        estado = "Correo: el cliente no tiene correo en su ficha; escríbelo y envía." : col = Color.DarkOrange
                    Else
                        estado = "Correo: sin enviar todavía (" & datos.CorreoCliente & ")." : col = Color.DarkOrange
                    End If
                    ' The tooltip repeats the full status, which may be cut off in the 40-pixel
                    ' label.
                    detalle = estado
                Catch ex As Exception
                    ' On a failed query, the label shows a generic text and only the tooltip
                    ' carries the exception message.
                    estado = "Correo: no se pudo consultar el estado del envío." : detalle = ex.Message
                End Try
                Dim lblCorreo As New Label With {.Text = estado, .Left = 16, .Top = 60, .Width = 590, .Height = 40, .ForeColor = col}
                aviso.Controls.Add(lblCorreo)
                Call New ToolTip().SetToolTip(lblCorreo, detalle)
            End If

            ' Formato de impresión + Imprimir. El combo de formatos se queda solo dentro de imprimir.
            ' El formato que marcó el usuario la última vez de ESTA factura, o el de la caja.
            Dim cbFormato = ImpresionFacturaCfdi.CrearCombo()
            ' Placed in the lower row, left of the print button.
            cbFormato.SetBounds(16, 128, 175, 24)
            ImpresionFacturaCfdi.PonerSugerido(cbFormato, documentoId, cajaId)
            aviso.Controls.Add(cbFormato)
            Dim btnImprimir As New Button With {.Text = If(reimpresion, "Reimprimir", "Imprimir"), .Left = 200, .Top = 120, .Width = 170, .Height = 40}
            AddHandler btnImprimir.Click, Sub()
                                              ' The format is read before Close, and printing
                                              ' starts after it, so the notice is dismissed before
                                              ' any print output.
                                              Dim formato = ImpresionFacturaCfdi.FormatoDe(cbFormato)
                                              aviso.Close()
                                              ImpresionFacturaCfdi.Imprimir(owner, documentoId, formato)
                                          End Sub
            ' The print button is added whether or not the user may send email.
            aviso.Controls.Add(btnImprimir)
            ' Enter (cerrar el aviso) = Imprimir, la acción normal recién timbrada (o reimprimir).
            aviso.AcceptButton = btnImprimir

            If puedeCorreo Then
                Dim btnCorreo As New Button With {.Text = If(yaEnviado, "Reenviar por correo", "Enviar por correo"), .Left = 390, .Top = 120, .Width = 200, .Height = 40}
                AddHandler btnCorreo.Click, Sub()
                    ' The notice is hidden while the email form is modal to the same owner. It is
                    ' closed afterwards whatever the email result was.
                    aviso.Hide()
                    ' Using disposes the email form once its ShowDialog returns.
                    Using f As New EnviarCfdiCorreoForm(documentoId)
                        f.ShowDialog(owner)
                    End Using
                    aviso.Close()
                End Sub
                aviso.Controls.Add(btnCorreo)
            End If

            TemaVisual.AplicarTema(aviso)
            ' Blocks until one of the buttons closes the notice or the user dismisses it; the
            ' enclosing Using then disposes it.
            aviso.ShowDialog(owner)
        End Using
    End Sub

    ''' <summary>Abre el PDF guardado para reimprimirlo.</summary>
    Public Shared Sub AbrirPdf(owner As IWin32Window, documentoId As Long)
        Try
            Dim pdf = ClienteApi.ObtenerCfdiPdf(documentoId)
            ' A missing PDF and a zero-length byte array both count as having no PDF.
            If pdf Is Nothing OrElse pdf.Length = 0 Then
                MessageBox.Show(owner, "Este CFDI no tiene PDF.", "PDF", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            ' The file name carries the document and a unique suffix, so opening it again writes
            ' a new temp file even while a viewer still has the earlier one locked.
            Dim ruta = Path.Combine(Path.GetTempPath(), "CFDI-" & documentoId & "-" & Guid.NewGuid().ToString("N") & ".pdf")
            File.WriteAllBytes(ruta, pdf)
            ' UseShellExecute opens the file with the viewer associated with .pdf. Without it
            ' Process.Start would try to run the PDF path as an executable.
            Process.Start(New ProcessStartInfo(ruta) With {.UseShellExecute = True})
        Catch ex As Exception
            ' Any failure in download, temp write or launch is reported in one error box and not
            ' rethrown.
            MessageBox.Show(owner, "No se pudo abrir el PDF: " & ex.Message, "PDF", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
