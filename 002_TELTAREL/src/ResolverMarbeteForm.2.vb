''' <summary>Resolver un empate de conteo (§G.3). Ventana chica: la cantidad pisa lo que
''' contaron los contadores, asi que el motivo es obligatorio. Sirve para los dos casos:
''' recuento partido a la mitad (gana el administrador) y diferencia al salir (con o sin conteo).</summary>
Public Class ResolverMarbeteForm
    Inherits Form

    ''' <summary>
    ''' Id of the count tag being resolved. It is fixed when the dialog is built and is sent to the
    ''' server unchanged when the user confirms.
    ''' </summary>
    Private ReadOnly marbeteId As Long
    Private ReadOnly txtCantidad As New TextBox
    Private ReadOnly txtMotivo As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Vertical}

    ''' <summary>
    ''' The conteos argument arrives as ready-made text and is shown as-is in the red label; the
    ''' form never parses it. The dialog ends with OK only after the server accepts the resolution.
    ''' </summary>
    Public Sub New(marbeteId As Long, descripcionArticulo As String, conteos As String)
        Me.marbeteId = marbeteId
        Text = "Resolver discrepancia de conteo"
        Width = 720 : Height = 380
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MinimizeBox = False : MaximizeBox = False

        Controls.Add(New Label With {
            .Text = descripcionArticulo, .Left = 18, .Top = 18, .Width = 660,
            .Font = New Drawing.Font("Segoe UI", 11, Drawing.FontStyle.Bold)})
        Controls.Add(New Label With {.Text = "Lo que conto cada quien:  " & conteos,
            .Left = 18, .Top = 50, .Width = 660, .ForeColor = Drawing.Color.Firebrick})

        UiHelpers.AgregarCampo(Me, "Cantidad final", 18, 96, txtCantidad, 160, 28, 120, Nothing)
        txtCantidad.Font = New Drawing.Font("Segoe UI", 12)
        Controls.Add(New Label With {.Text = "Esta cantidad es la que se va a ajustar en el inventario.",
            .Left = 320, .Top = 100, .AutoSize = True, .ForeColor = SystemColors.GrayText})
        Controls.Add(New Label With {.Text = "Motivo", .Left = 18, .Top = 142, .Width = 120})
        txtMotivo.SetBounds(143, 139, 535, 110)
        Controls.Add(txtMotivo)

        Dim btnAceptar As New Button With {.Text = "Resolver", .Left = 438, .Top = 268, .Width = 120, .Height = 34}
        AddHandler btnAceptar.Click, AddressOf Aceptar
        Controls.Add(btnAceptar)
        ' Because this button carries DialogResult.Cancel and is also set as CancelButton,
        ' clicking it or pressing Escape closes the modal dialog with Cancel, with no handler
        ' needed.
        Dim btnCancelar As New Button With {.Text = "Cancelar", .Left = 566, .Top = 268, .Width = 112, .Height = 34, .DialogResult = DialogResult.Cancel}
        Controls.Add(btnCancelar)
        CancelButton = btnCancelar

        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>
    ''' The quantity is checked first and the reason second, and either failure keeps the dialog
    ''' open. Zero is accepted, while negatives and non-numbers are rejected: "12.5" passes, but
    ''' "-1" or an empty box shows the warning. TryParse follows the current culture's number
    ''' format.
    ''' </summary>
    Private Sub Aceptar(sender As Object, e As EventArgs)
        Dim cantidad As Decimal
        If Not Decimal.TryParse(txtCantidad.Text, cantidad) OrElse cantidad < 0 Then
            MessageBox.Show(Me, "Captura la cantidad final.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If String.IsNullOrWhiteSpace(txtMotivo.Text) Then
            MessageBox.Show(Me, "Escribe el motivo: esta cantidad va a pisar lo que contaron los contadores.",
                Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtMotivo.Focus()
            Return
        End If

        ' DialogResult becomes OK, and the form closes, only when the call returns without
        ' throwing. On an exception the message is shown and the typed values stay in place for a
        ' retry. Only the reason is trimmed before it is sent.
        Try
            ClienteApi.ResolverMarbete(marbeteId, cantidad, Sesion.UsuarioActualID, txtMotivo.Text.Trim())
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "No se pudo resolver", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
