Partial Class BitacoraReplicaForm

    Private ReadOnly grid As New DataGridView()
    Private txtBuscar As TextBox

End Class
