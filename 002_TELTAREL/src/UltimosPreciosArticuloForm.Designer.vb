Partial Public Class UltimosPreciosArticuloForm
    Inherits Form

    Private ReadOnly txtArticulo As New TextBox() With {.ReadOnly = True, .BackColor = SystemColors.Window}
    Private ReadOnly numTope As New NumericUpDown() With {.Minimum = 10, .Maximum = 5000, .Value = 200, .Increment = 50}
    Private ReadOnly grid As New DataGridView()

End Class
