Partial Class BancosForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly grid As New DataGridView()
    Private ReadOnly txtId As New TextBox()
    Private ReadOnly txtClave, txtNombre, txtRazonSocial, txtFiltro As New TextBox()
    Private ReadOnly chkActivo As New CheckBox() With {.Text = "Activo", .Checked = True}
    Private ReadOnly chkVerInactivos As New CheckBox() With {.Text = "Ver tambien los inactivos"}

End Class
