Partial Class ImportarAccessForm

    Private ReadOnly txtArchivo As New TextBox
    Private ReadOnly cboEmpresa As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtValorMinimo As New TextBox With {.Text = "50", .TextAlign = HorizontalAlignment.Right}
    Private ReadOnly txtMeses As New TextBox With {.Text = "12", .TextAlign = HorizontalAlignment.Right}
    Private ReadOnly chkUnirEtiquetas As New CheckBox With {
        .Text = "Un articulo por producto (unir las etiquetas de procedencia; el precio sale de la que mas se vende)",
        .Checked = True, .AutoSize = True}
    Private ReadOnly btnImportar As New Button
    Private ReadOnly lblEstado As New Label
    Private ReadOnly barra As New ProgressBar
    Private ReadOnly txtReporte As New TextBox

End Class
