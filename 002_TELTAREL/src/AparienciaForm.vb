' Shows a small dialog that names the active theme. Its Apply button re-applies the visual theme
' to this form, records the action in the audit log through ClienteApi and confirms it to the
' user, and its other button closes the dialog.
Imports System.Windows.Forms

Public Class AparienciaForm
    Inherits Form

    Public Sub New()
        Me.Text = "Apariencia del sistema"
        Me.Width = 520
        Me.Height = 280
        Me.StartPosition = FormStartPosition.CenterParent

        Dim lbl As New Label() With {.Left = 35, .Top = 30, .Width = 420, .Height = 70, .Text = "Tema activo: Claro profesional" & Environment.NewLine & "Este modulo queda listo para guardar paletas por base de datos."}
        Dim aplicar As New Button() With {.Text = "Aplicar", .Left = 35, .Top = 120, .Width = 130, .Height = 34}
        Dim cerrar As New Button() With {.Text = "Cerrar", .Left = 180, .Top = 120, .Width = 130, .Height = 34}
        ' The steps run in order, so the confirmation appears only after both the theme call and
        ' the log call have returned without throwing.
        AddHandler aplicar.Click, Sub()
                                      TemaVisual.AplicarTema(Me)
                                      ClienteApi.RegistrarBitacora("APLICAR", "temas_visuales", "Claro profesional", "Tema aplicado")
                                      MessageBox.Show("Tema aplicado.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                  End Sub
        AddHandler cerrar.Click, Sub() Me.Close()
        Me.Controls.AddRange(New Control() {lbl, aplicar, cerrar})

        TemaVisual.AplicarTema(Me)
    End Sub

End Class
