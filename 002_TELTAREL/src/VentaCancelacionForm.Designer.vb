Partial Class VentaCancelacionForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly txtFolio As New TextBox
    Private ReadOnly grid As New DataGridView
    Private ReadOnly txtMotivo As New TextBox
    Private ReadOnly btnCancelar As New Button With {.Text = "Cancelar documento seleccionado", .Left = 20, .Top = 430, .Width = 220, .Enabled = False}
End Class
