Partial Class PuntosReordenForm
    Inherits Form

    Private ReadOnly numCobertura As New NumericUpDown() With {.Minimum = 1, .Maximum = 365, .Value = 7, .TextAlign = HorizontalAlignment.Right}
    Private ReadOnly numHistoria As New NumericUpDown() With {.Minimum = 30, .Maximum = 730, .Value = 180, .Increment = 30, .TextAlign = HorizontalAlignment.Right}
    Private ReadOnly lblResultado As New Label() With {.AutoSize = False, .Font = New Font("Segoe UI", 10.5F)}

End Class
