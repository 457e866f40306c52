Partial Class ArticuloLimitesInventarioForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly cboSucursal As New ComboBox
    Private ReadOnly grid As New DataGridView

End Class
