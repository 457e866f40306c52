Partial Public Class CobrosTerminalForm
    Inherits Form

    Private ReadOnly grid As New DataGridView()
    Private ReadOnly cboDias As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtDocumento As New TextBox()
    Private ReadOnly lblAyuda As New Label()
End Class
