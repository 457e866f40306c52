Partial Class TalleresExternosForm
    Inherits Form

    Private ReadOnly txtFiltro As New TextBox()
    Private ReadOnly chkSoloCarretera As New CheckBox() With {.Text = "Solo los que atienden en carretera", .AutoSize = True}
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly txtId As New TextBox() With {.Visible = False}
    Private ReadOnly txtCodigo, txtNombre As New TextBox()
    Private ReadOnly txtProveedor As New TextBox() With {.ReadOnly = True}
    Private ReadOnly txtTelefono, txtContacto, txtDireccion, txtCiudad, txtEstado, txtCarreteraKm, txtEspecialidad, txtHorario, txtObservaciones As New TextBox()
    Private ReadOnly chkCarretera As New CheckBox() With {.Text = "Atiende en carretera", .AutoSize = True}
    Private ReadOnly chkActivo As New CheckBox() With {.Text = "Activo", .Checked = True, .AutoSize = True}
End Class
