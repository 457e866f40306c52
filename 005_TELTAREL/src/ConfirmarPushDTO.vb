''' <summary>
''' Carries a code, a token and a list of long ids, plus error and message text keyed by id.
''' </summary>
Public Class ConfirmarPushDTO
    Public Property Codigo As String = ""
    Public Property Token As String = ""
    Public Property Ids As New List(Of Long)
    Public Property Errores As New Dictionary(Of Long, String)
    Public Property Mensajes As New Dictionary(Of Long, String)
End Class
