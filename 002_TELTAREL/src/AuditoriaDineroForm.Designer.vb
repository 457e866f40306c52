Partial Class AuditoriaDineroForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly dtpDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly cboTabla As New ComboBox
    Private ReadOnly gridSaldos As New DataGridView
    Private ReadOnly gridSospechosas As New DataGridView
    Private ReadOnly gridEvidencia As New DataGridView
    Private ReadOnly lblResumen As New Label With {.AutoSize = False, .Height = 20}
    Private ReadOnly lblInicio As New Label With {.AutoSize = False, .Height = 20, .ForeColor = System.Drawing.Color.DimGray}
    Private ReadOnly btnIgualar As New Button With {.Text = "Igualar saldo..."}

End Class
