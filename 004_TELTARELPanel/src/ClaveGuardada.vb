''' <summary>
''' Cuando un ajuste sensible (la contrasena del administrador, la clave del
''' correo) ya esta guardado, el panel nunca la vuelve a escribir en la caja:
''' deja la caja vacia con una leyenda que indica que, vacia, se conserva. Si luego el
''' administrador teclea algo, prevalece lo tecleado.
''' </summary>
Public Module ClaveGuardada
  Private Const Leyenda = "(guardada: vacia = se conserva)"

  ''' <summary>
  ''' Keyed weakly by the box, so a stored secret goes away with its TextBox and is never copied
  ''' into any field.
  ''' </summary>
  Private ReadOnly Guardadas As New Runtime.CompilerServices.ConditionalWeakTable(Of TextBox, String)()

  Public Sub Mostrar(caja As TextBox, guardada As String)
    ' Remove before Add, because Add throws on a key already present; this also drops an old
    ' secret when the new one is empty.
    Guardadas.Remove(caja)
    If Not String.IsNullOrEmpty(guardada) Then Guardadas.Add(caja, guardada)
    caja.Clear()
#If Not NETFRAMEWORK Then
    caja.PlaceholderText = If(String.IsNullOrEmpty(guardada), "", Leyenda)
#End If
  End Sub

  Public Function Valor(caja As TextBox) As String
    ' Anything typed wins, even a single space.
    If caja.TextLength > 0 Then Return caja.Text
    Dim previo As String = Nothing
    Return If(Guardadas.TryGetValue(caja, previo), previo, "")
  End Function
End Module
