' Turns a deserialized value into a string or Nothing, so callers read a String, a JsonElement or
' any other boxed value the same way.
Imports System.Text.Json

Namespace TELTAREL

    Public Module JsonTextoFlexible

        ' Normaliza valores serializados pelo client: aceita texto puro, JsonElement escalar ou numeros.
        Public Function ATexto(valor As Object) As String
            If valor Is Nothing Then Return Nothing

            If TypeOf valor Is String Then Return CStr(valor)

            If TypeOf valor Is JsonElement Then
                Dim elemento = DirectCast(valor, JsonElement)
                Select Case elemento.ValueKind
                    Case JsonValueKind.Undefined, JsonValueKind.Null
                        Return Nothing
                    Case JsonValueKind.String
                        Return elemento.GetString()
                    Case JsonValueKind.Number
                        ' Numbers keep their exact JSON text, so 1.50 stays "1.50" instead of
                        ' being parsed again.
                        Return elemento.GetRawText()
                    Case JsonValueKind.True
                        Return "true"
                    Case JsonValueKind.False
                        Return "false"
                    Case Else
                        ' Objects and arrays come back as raw JSON text.
                        Return elemento.GetRawText()
                End Select
            End If

            ' Other types fall back to their own ToString formatting.
            Return valor.ToString()
        End Function

    End Module

End Namespace
