Partial Class FotosTicketForm
    Private ReadOnly mosaico As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True, .Padding = New Padding(8)}
    Private ReadOnly lbl As New Label With {.Dock = DockStyle.Top, .Height = 40, .Padding = New Padding(12, 10, 0, 0), .Font = New Drawing.Font("Segoe UI Semibold", 11.0!)}
End Class
