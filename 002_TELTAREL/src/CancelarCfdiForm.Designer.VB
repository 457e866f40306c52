Partial Class CancelarCfdiForm
    Inherits Form

    Private ReadOnly cboMotivo As New ComboBox
    Private ReadOnly txtUuidSustitucion As New TextBox
End Class
