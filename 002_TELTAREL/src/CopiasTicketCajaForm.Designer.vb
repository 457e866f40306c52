Partial Class CopiasTicketCajaForm
    Inherits Form

    Private ReadOnly grid As New DataGridView()

End Class
