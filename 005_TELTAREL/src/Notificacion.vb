Imports System.Net.Http

''' <summary>Avisos por HTTP a otro equipo, sin esperar respuesta util: si no contesta, se reintenta.</summary>
Public NotInheritable Class Notificacion
    Private Sub New()
    End Sub

    Private Shared ReadOnly Cliente As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(10)}

    ''' <summary>
    ''' POST del cuerpo (JSON) a la url, hasta <paramref name="intentos"/> veces, con una pausa que
    ''' crece entre intentos. True si alguno respondio 2xx; un equipo caido da False, nunca una excepcion.
    ''' </summary>
    Public Shared Async Function ReintentarHttpAsync(url As String, cuerpo As String, intentos As Integer) As Task(Of Boolean)
        For i = 1 To Math.Max(1, intentos)
            Try
                Using contenido As New StringContent(If(cuerpo, ""), Encoding.UTF8, "application/json")
                    Using resp = Await Cliente.PostAsync(url, contenido)
                        If resp.IsSuccessStatusCode Then Return True
                    End Using
                End Using
            Catch
            End Try
            If i < intentos Then Await Task.Delay(1000 * i)
        Next
        Return False
    End Function
End Class
