Partial Class ArticuloPreciosSucursalForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly grid As New DataGridView

End Class
