Partial Class TraspasosPanelForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly grid As New DataGridView()
    Private txtBuscar As TextBox
    Private ReadOnly numDias As New NumericUpDown() With {.Minimum = 1, .Maximum = 90, .Value = 7, .Width = 60}
    Private ReadOnly btnPiden As New Button With {.Height = 40, .Width = 220}
    Private ReadOnly btnSolicitudes As New Button With {.Height = 40, .Width = 220}
    Private ReadOnly btnEnvios As New Button With {.Height = 40, .Width = 220}
    Private ReadOnly btnNueva As New Button With {.Text = "+ Nueva solicitud", .Height = 40, .Width = 150}
    Private ReadOnly btnDirecta As New Button With {.Text = "Transferencia directa", .Height = 40, .Width = 150}
    Private ReadOnly btnAbrir As New Button With {.Text = "Abrir", .Height = 40, .Width = 150}
    Private ReadOnly btnReimprimir As New Button With {.Text = "Reimprimir", .Height = 40, .Width = 150}
    Private ReadOnly btnDescartar As New Button With {.Text = "Descartar lo pendiente", .Height = 40, .Width = 150}
    Private ReadOnly btnDetalle As New Button With {.Text = "Ver detalle", .Height = 40, .Width = 150}
    Private ReadOnly chkCerrados As New CheckBox With {.Text = "Mostrar tambien lo cerrado", .AutoSize = True}
End Class
