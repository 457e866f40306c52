Partial Class EstadisticasAgricolaForm

    Private ReadOnly txtRancho As New TextBox With {.ReadOnly = True, .Text = "Todos los ranchos", .BackColor = SystemColors.Window}
    Private ReadOnly btnTodos As New Button With {.Text = "Todos", .Width = 70}
    Private ReadOnly dtpDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly pnlKpis As New FlowLayoutPanel With {.WrapContents = False, .AutoScroll = False}
    Private ReadOnly pnlTabs As New FlowLayoutPanel With {.WrapContents = False}
    Private ReadOnly lblTitulo As New Label With {.AutoSize = True, .Font = New Font("Segoe UI", 11.0!, FontStyle.Bold)}
    Private ReadOnly lblSub As New Label With {.AutoEllipsis = True, .ForeColor = Color.FromArgb(82, 81, 78)}
    Private ReadOnly lblAviso As New Label With {.AutoEllipsis = True, .ForeColor = Color.FromArgb(150, 80, 0)}
    Private ReadOnly grafica As New GraficaAgricola
    Private ReadOnly pnlGrafica As New Panel With {.Dock = DockStyle.Top, .Height = 330, .AutoScroll = True}
    Private ReadOnly grid As New DataGridView

End Class
