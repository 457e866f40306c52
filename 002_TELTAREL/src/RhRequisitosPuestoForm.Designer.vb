Partial Class RhRequisitosPuestoForm
    Inherits Form

    Private ReadOnly cboPuesto As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly lblConteo As New Label() With {.AutoSize = False, .Width = 560, .Font = New Font("Segoe UI Semibold", 9.0F, FontStyle.Bold)}
    Private ReadOnly lblAyuda As New Label() With {.AutoSize = False, .Width = 1400, .Height = 34, .ForeColor = Color.DimGray}

End Class
