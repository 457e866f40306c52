Partial Class BuscarEnListaAgricolaForm

    Private ReadOnly txt As New TextBox With {.Dock = DockStyle.Top}
    Private ReadOnly g As New DataGridView With {
    .Dock = DockStyle.Fill,
    .ReadOnly = True,
    .AllowUserToAddRows = False,
    .RowHeadersVisible = False,
    .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
    .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
    }

End Class
