Partial Class ArticuloExistenciaAlmacenForm
    Inherits Form

    Private ReadOnly grid As New DataGridView()
    Private ReadOnly gridHermanos As New DataGridView()
    Private ReadOnly lblTotal As New Label()
    Private ReadOnly lblConsolidado As New Label()
    Private ReadOnly grpHermanos As New GroupBox() With {.Text = "Otras presentaciones del mismo producto"}
End Class
