''' <summary>
''' Dialog that settles a count discrepancy for one tag: the constructor shows the item description
''' and the already formatted counts, and collects a final quantity and a reason. The Resolver
''' button runs Aceptar, which rejects text that does not parse as a Decimal in the current culture
''' or is negative (zero passes), and a blank reason, warning and keeping the dialog open in either
''' case. Only when both pass does it send the tag id, quantity, current session user and trimmed
''' reason to ClienteApi.ResolverMarbete. On success the dialog closes with OK; any exception shows
''' its message and leaves the dialog open for another try, while Cancel or Esc close with Cancel
''' and no call.
''' </summary>
Public Class ResolverMarbeteForm
    Inherits Form

    Private ReadOnly marbeteId As Long
    Private ReadOnly txtCantidad As New TextBox()
    Private ReadOnly txtMotivo As New TextBox() With {.Multiline = True, .ScrollBars = ScrollBars.Vertical}

    Public Sub New(marbeteId As Long, descripcionArticulo As String, conteos As String)
        Me.marbeteId = marbeteId
        Text = "Resolver discrepancia de conteo"
        Width = 720 : Height = 380
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MinimizeBox = False : MaximizeBox = False

        Controls.Add(New Label() With {.Text = descripcionArticulo, .Left = 18, .Top = 18,
                                       .Width = 660, .Font = New Font("Segoe UI", 11.0F, FontStyle.Bold)})
        Controls.Add(New Label() With {.Text = "Lo que conto cada quien:  " & conteos, .Left = 18, .Top = 50,
                                       .Width = 660, .ForeColor = Color.Firebrick})
        Dim lblCantidad As Label = Nothing
        UiHelpers.AgregarCampo(Me, "Cantidad final", 18, 96, txtCantidad, 160, 28, 120, lblCantidad)
        txtCantidad.Font = New Font("Segoe UI", 12.0F)
        Controls.Add(New Label() With {.Text = "Esta cantidad es la que se va a ajustar en el inventario.",
                                       .Left = 320, .Top = 100, .AutoSize = True, .ForeColor = SystemColors.GrayText})

        Controls.Add(New Label() With {.Text = "Motivo", .Left = 18, .Top = 142, .Width = 120})
        txtMotivo.SetBounds(143, 139, 535, 110)
        Controls.Add(txtMotivo)

        Dim btnResolver As New Button() With {.Text = "Resolver", .Left = 438, .Top = 268, .Width = 120, .Height = 34}
        AddHandler btnResolver.Click, AddressOf Aceptar
        Controls.Add(btnResolver)
        Dim btnCancelar As New Button() With {.Text = "Cancelar", .Left = 566, .Top = 268, .Width = 112, .Height = 34,
                                              .DialogResult = DialogResult.Cancel}
        Controls.Add(btnCancelar)
        CancelButton = btnCancelar
        TemaVisual.AplicarTema(Me)
    End Sub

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

        Try
            ClienteApi.ResolverMarbete(marbeteId, cantidad, Sesion.UsuarioActualID, txtMotivo.Text.Trim())
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "No se pudo resolver", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
