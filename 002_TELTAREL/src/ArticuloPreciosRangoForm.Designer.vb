Partial Class ArticuloPreciosRangoForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly cboSucursal As New ComboBox
    Private ReadOnly grid As New DataGridView
    Private ReadOnly lblCostos As New Label

End Class
