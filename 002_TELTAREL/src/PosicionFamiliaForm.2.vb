' Dialog asking where a new family goes in an already ordered list, returned as a 1-based place.
' The list and the spinner mirror each other, so either one sets Posicion; double-click or the
' button closes with OK.
Imports System.Windows.Forms

Public Class PosicionFamiliaForm
    Inherits Form
    Private ReadOnly lista As New ListBox()
    Private ReadOnly nud As New NumericUpDown()
    ''' <summary>
    ''' 1-based; one more than the family count means after the last family.
    ''' </summary>
    Public ReadOnly Property Posicion As Integer
        Get
            Return CInt(nud.Value)
        End Get
    End Property
    Public Sub New(nombreNuevo As String, familias As IEnumerable(Of String))
        Text = "¿En que lugar va " & nombreNuevo & "?"
        Width = 520
        Height = 560
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Dim info As New Label With {.Left = 20, .Top = 15, .Width = 460, .Height = 34,
                                    .Text = "La tira del punto de venta ya esta acomodada. Toca la familia ANTES de la cual va la nueva; las de abajo recorren su lugar."}
        Controls.Add(info)
        lista.SetBounds(20, 55, 460, 380)
        lista.IntegralHeight = False
        ' Numbering starts at 1 so each row label matches the spinner value; three families give
        ' rows 1 to 4, row 4 being the end.
        Dim n = 1
        For Each f In familias
            lista.Items.Add(n.ToString() & ".  " & f)
            n += 1
        Next
        lista.Items.Add(n.ToString() & ".  (al final)")
        lista.SelectedIndex = lista.Items.Count - 1
        Controls.Add(lista)
        AddHandler lista.DoubleClick, Sub() Aceptar()
        ' Row index 0 maps to place 1, so the spinner reads the row number shown.
        AddHandler lista.SelectedIndexChanged, Sub() nud.Value = CDec(lista.SelectedIndex + 1)
        Controls.Add(New Label With {.Text = "Lugar", .Left = 20, .Top = 452, .Width = 50})
        nud.SetBounds(75, 449, 70, 26)
        nud.Minimum = 1
        ' The maximum counts the end row, so the spinner can't point past the list.
        nud.Maximum = lista.Items.Count
        nud.Value = lista.Items.Count
        Controls.Add(nud)
        AddHandler nud.ValueChanged, Sub() lista.SelectedIndex = CInt(nud.Value) - 1
        Dim btnOk As New Button With {.Text = "Colocar aqui", .Left = 165, .Top = 447, .Width = 140, .Height = 32}
        Controls.Add(btnOk)
        AddHandler btnOk.Click, Sub() Aceptar()
        AcceptButton = btnOk
        TemaVisual.AplicarTema(Me)
    End Sub
    Private Sub Aceptar()
        ' Set before closing so the caller gets OK.
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
