Partial Class ReporteSaldosMaquiladorForm
    Inherits Form

    Private ReadOnly cboMaquilador As New ComboBox
    Private ReadOnly btnBuscar As New Button With {.Text = "Buscar", .Width = 130, .Height = 32}
    Private ReadOnly btnImprimir As New Button With {.Text = "Imprimir", .Width = 130, .Height = 32}
    Private ReadOnly grid As New DataGridView
    Private ReadOnly lblTotal As New Label With {.Font = New Font(Control.DefaultFont.FontFamily, 11, FontStyle.Bold)}
End Class
