Partial Public Class TransitoTraspasosForm

    Private ReadOnly grid As New DataGridView()
    Private ReadOnly lblResumen As New Label() With {.Font = New Font("Segoe UI", 9, FontStyle.Bold)}

End Class
