''' <summary>
''' Modal dialog that asks where a new family goes in an already ordered list. The list shows each
''' existing name numbered from 1, plus a last "(al final)" entry. The list and the number box are
''' kept in step both ways. The caller reads Posicion after the dialog returns OK. For example,
''' three families give four entries, a range of 1 to 4, and a default of 4.
''' </summary>
Public Class PosicionFamiliaForm
    Inherits Form

    Private ReadOnly lista As New ListBox()
    Private ReadOnly nud As New NumericUpDown()

    ''' <summary>
    ''' Lugar elegido (1 = primera posicion, N = al final) al confirmar.
    ''' </summary>
    Public ReadOnly Property Posicion As Integer
        Get
            ' One-based place, equal to the selected list index plus one.
            Return Convert.ToInt32(nud.Value)
        End Get
    End Property

    Public Sub New(nombreNuevo As String, familias As IEnumerable(Of String))
        Me.Text = "¿En que lugar va " & nombreNuevo & "?"
        Me.Width = 520
        Me.Height = 560
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        Dim instruccion As New Label() With {.Left = 20, .Top = 15, .Width = 460, .Height = 34,
                                             .Text = "La tira del punto de venta ya esta acomodada. Toca la " &
                                                     "familia ANTES de la cual va la nueva; las de abajo recorren " &
                                                     "su lugar."}
        Controls.Add(instruccion)

        lista.SetBounds(20, 55, 460, 380)
        lista.IntegralHeight = False
        Dim numero = 1
        For Each nombre In familias
            lista.Items.Add($"{numero}.  {nombre}")
            numero += 1
        Next
        ' The extra entry takes the number after the last family, so choosing it means appending.
        lista.Items.Add($"{numero}.  (al final)")
        ' This runs before the SelectedIndexChanged handler is attached, so it does not yet write
        ' to nud while nud still has its default range.
        lista.SelectedIndex = lista.Items.Count - 1
        Controls.Add(lista)
        AddHandler lista.DoubleClick, Sub() Me.Aceptar()
        AddHandler lista.SelectedIndexChanged, Sub() nud.Value = lista.SelectedIndex + 1

        Controls.Add(New Label() With {.Text = "Lugar", .Left = 20, .Top = 452, .Width = 50})
        nud.SetBounds(75, 449, 70, 26)
        nud.Minimum = 1
        ' Includes the "(al final)" entry, so every list index maps to a valid value.
        nud.Maximum = lista.Items.Count
        nud.Value = lista.Items.Count
        Controls.Add(nud)
        ' Each handler only changes the other control's value, and those controls raise their
        ' events only on a real change, so the two-way sync settles after one round.
        AddHandler nud.ValueChanged, Sub() lista.SelectedIndex = Convert.ToInt32(nud.Value) - 1

        Dim btn As New Button() With {.Text = "Colocar aqui", .Left = 165, .Top = 447, .Width = 140, .Height = 32}
        Controls.Add(btn)
        AddHandler btn.Click, Sub() Me.Aceptar()
        Me.AcceptButton = btn
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Aceptar()
        ' Lets the caller of ShowDialog tell a confirmed choice from closing the window.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class
