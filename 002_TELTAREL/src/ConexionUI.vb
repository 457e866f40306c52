' Recursively wires every text box under a container so entering it, or clicking without dragging
' a selection, selects all its text.
Imports System.Windows.Forms

Public Module ConexionUI
    Public Sub ActivarSeleccionTextoAlEntrar(contenedor As Control)
        For Each ctrl As Control In contenedor.Controls
            If TypeOf ctrl Is TextBoxBase Then
                AddHandler ctrl.Enter, Sub(sender, e) CType(sender, TextBoxBase).SelectAll()
                AddHandler ctrl.MouseUp, Sub(sender, e)
                                             Dim txt = CType(sender, TextBoxBase)
                                             ' A click places the caret and clears the selection
                                             ' made on Enter, so reselect only when nothing was
                                             ' dragged.
                                             If txt.SelectionLength = 0 Then txt.SelectAll()
                                         End Sub
            End If
            ' Recursion reaches text boxes nested inside panels or group boxes.
            If ctrl.HasChildren Then ActivarSeleccionTextoAlEntrar(ctrl)
        Next
    End Sub
End Module
