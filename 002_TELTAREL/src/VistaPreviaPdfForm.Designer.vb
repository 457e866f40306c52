Partial Public Class VistaPreviaPdfForm
    Inherits Form

    Private ReadOnly panel As New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True, .BackColor = Color.DimGray}
    Private ReadOnly barra As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 56, .Padding = New Padding(8, 6, 8, 6)}
    Private ReadOnly btnImprimir As New Button With {.Text = "Imprimir", .Width = 120, .Height = 44, .Name = "btnImprimirPdf"}
    Private ReadOnly btnGuardar As New Button With {.Text = "Guardar PDF", .Width = 130, .Height = 44, .Name = "btnGuardarPdf"}
    Private ReadOnly lblInfo As New Label With {.AutoSize = True, .Margin = New Padding(14, 14, 0, 0)}

End Class
