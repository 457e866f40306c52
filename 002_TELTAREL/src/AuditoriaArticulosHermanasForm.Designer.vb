Partial Class AuditoriaArticulosHermanasForm
    Inherits Form

    Private ReadOnly pnlHermanas As New FlowLayoutPanel() With {.WrapContents = False, .AutoScroll = True}
    Private ReadOnly pnlEstados As New FlowLayoutPanel() With {.WrapContents = False, .AutoScroll = True}
    Private ReadOnly lblResumen As New Label() With {.AutoSize = False, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
    Private ReadOnly btnIgualarSel As New Button() With {.Text = "Igualar los seleccionados"}
    Private ReadOnly btnIgualarTodo As New Button() With {.Text = "Igualar lo seguro"}
    Private ReadOnly grid As New DataGridView()

End Class
