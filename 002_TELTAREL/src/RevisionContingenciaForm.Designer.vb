Partial Class RevisionContingenciaForm
    Inherits Form

    Private ReadOnly grid As New DataGridView
    Private ReadOnly btnAtendida As New Button With {.Text = "Marcar atendida", .Width = 150, .Height = 34}
    Private ReadOnly btnRefrescar As New Button With {.Text = "Actualizar", .Width = 110, .Height = 34}
    Private ReadOnly chkTodas As New CheckBox With {.Text = "Incluir las ya atendidas", .AutoSize = True}
    Private ReadOnly lblNadie As New Label With {.AutoSize = True, .ForeColor = Color.DimGray}

    Private ReadOnly gridConciliacion As New DataGridView
    Private ReadOnly btnAtenderFaltantes As New Button _
        With {.Text = "Dar por atendidos los folios faltantes", .Width = 300, .Height = 30}
    Private ReadOnly grpConciliacion As New GroupBox _
        With {.Text = "Correspondencia por terminal: lo que la tableta declara contra lo que el servidor recibio"}
End Class
