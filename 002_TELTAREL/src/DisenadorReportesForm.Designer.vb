Partial Class DisenadorReportesForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly lstReportes As New ListBox
    Private ReadOnly txtCodigo As New TextBox
    Private ReadOnly txtNombre As New TextBox
    Private ReadOnly txtGrupo As New TextBox
    Private ReadOnly txtDescripcion As New TextBox
    Private ReadOnly txtPermiso As New TextBox
    Private ReadOnly numTope As New NumericUpDown
    Private ReadOnly txtSustantivo As New TextBox
    Private ReadOnly chkActivo As New CheckBox With {.Text = "Activo", .Checked = True}
    Private ReadOnly cboAmbito As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtSql As New TextBox
    Private ReadOnly gridParametros As New DataGridView
    Private ReadOnly gridColumnas As New DataGridView
    Private ReadOnly lblEntorno As New Label
    Private ReadOnly lblEstadoFabrica As New Label
    Private ReadOnly tipEstadoFabrica As New ToolTip
    Private ReadOnly btnAdoptarFabrica As New Button With {
        .Text = "Adoptar la de fabrica", .Width = 170, .Height = 26, .Visible = False}

End Class
