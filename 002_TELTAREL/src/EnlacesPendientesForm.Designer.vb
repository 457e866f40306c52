Partial Public Class EnlacesPendientesForm
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly cboEstado As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtBuscar As New TextBox()
    Private ReadOnly lblConteo As New Label() With {.ForeColor = Color.DimGray, .AutoSize = False}
    Private ReadOnly lblDetalle As New Label() With {.ForeColor = Color.Firebrick, .AutoSize = False}
    Private ReadOnly btnGenerar As New Button() With {.Text = "Generar documento"}
    Private ReadOnly btnDescartar As New Button() With {.Text = "Descartar"}
    Private ReadOnly btnRefrescar As New Button() With {.Text = "Refrescar"}
End Class
