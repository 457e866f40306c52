Partial Class DiagnosticoImpuestosForm
    Inherits Form

    Private ReadOnly grid As New DataGridView
    Private ReadOnly cboProblema As New ComboBox
    Private ReadOnly txtFiltro As New TextBox
    Private ReadOnly chkSoloBloqueantes As New CheckBox With {.Text = "Solo los que impiden guardar", .AutoSize = True}
    Private ReadOnly lblResumen As New Label With {.AutoSize = False}
    Private ReadOnly btnRefrescar As New Button With {.Text = "Refrescar", .Width = 110, .Height = 30}
    Private ReadOnly btnDesactivar As New Button With {.Text = "Desactivar los que estan mal", .Width = 180, .Height = 30}
    Private ReadOnly btnReactivar As New Button With {.Text = "Reactivar los ya corregidos", .Width = 180, .Height = 30}
End Class
