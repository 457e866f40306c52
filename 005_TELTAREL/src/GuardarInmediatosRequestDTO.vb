' Request shape mapping group names to on/off flags, plus an optional interval.
Imports System.Text.Json.Serialization

Public Class GuardarInmediatosRequestDTO
    Public Property Grupos As New Dictionary(Of String, Boolean)
    Public Property IntervaloSegundos As Integer?
End Class
