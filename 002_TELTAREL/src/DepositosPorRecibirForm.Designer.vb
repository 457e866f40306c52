Partial Class DepositosPorRecibirForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly lblResumen As New Label() With {
        .Dock = DockStyle.Top, .Height = 48,
        .Font = New Font("Segoe UI Semibold", 13), .Padding = New Padding(14, 12, 0, 0)}
End Class
