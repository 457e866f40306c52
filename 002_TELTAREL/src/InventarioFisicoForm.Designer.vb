Partial Class InventarioFisicoForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly cboAlmacen As New ComboBox
    Private ReadOnly cboTipo As New ComboBox
    Private ReadOnly cboPolitica As New ComboBox
    Private ReadOnly chkApartar As New CheckBox With {
        .Text = "Apartar la mercancia mientras se cuenta", .Checked = True, .AutoSize = True}
    Private ReadOnly cboFamilia As New ComboBox
    Private ReadOnly cboClasificacion As New ComboBox
    Private ReadOnly txtArticulos As New TextBox
    Private ReadOnly numConteos As New NumericUpDown With {
        .Minimum = 1, .Maximum = 3, .Value = 2}
    Private ReadOnly txtObservaciones As New TextBox

    Private ReadOnly grid As New DataGridView
    Private ReadOnly tabs As New TabControl
    Private ReadOnly gridMarbetes As New DataGridView
    Private ReadOnly gridRecuento As New DataGridView
    Private ReadOnly gridDiscrepancias As New DataGridView
    Private ReadOnly gridProductividad As New DataGridView

End Class
