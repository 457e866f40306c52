Partial Class ChoferesForm
    Inherits System.Windows.Forms.Form

#Region "Campos UI"
    Private ReadOnly grid As New DataGridView
    Private ReadOnly txtId As New TextBox
    Private ReadOnly txtCodigo As New TextBox
    Private ReadOnly txtNombre As New TextBox
    Private ReadOnly txtTelefono As New TextBox
    Private ReadOnly txtLicenciaNumero As New TextBox
    Private ReadOnly chkActivo As New CheckBox With {.Text = "Activo"}
    Private ReadOnly txtRfc As New TextBox
    Private ReadOnly cboTipoFigura As New ComboBox
#End Region

End Class
