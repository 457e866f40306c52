Partial Class PuntosReordenForm
    Inherits Form

    Private ReadOnly numCobertura As New NumericUpDown With {.Minimum = 1, .Maximum = 365, .Value = 7, .TextAlign = HorizontalAlignment.Center}
    Private ReadOnly numHora As New NumericUpDown With {.Minimum = -1, .Maximum = 23, .Value = 19, .TextAlign = HorizontalAlignment.Center}
    Private ReadOnly lblUltimo As New Label With {.AutoSize = True}
    Private ReadOnly numHistoria As New NumericUpDown With {.Minimum = 30, .Maximum = 730, .Value = 180, .Increment = 30, .TextAlign = HorizontalAlignment.Center}
    Private ReadOnly btnCalcular As New Button With {.Width = 330, .Height = 40}
    Private ReadOnly lblResultado As New Label With {.AutoSize = False, .Font = New Font("Segoe UI", 10.5!)}

End Class
