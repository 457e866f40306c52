Partial Class WhatsAppConsentimientoForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly tabs As New TabControl()
    Private ReadOnly gridPadron As New DataGridView()
    Private ReadOnly gridCandidatos As New DataGridView()
    Private ReadOnly cboEstado As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboTipo As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
End Class
