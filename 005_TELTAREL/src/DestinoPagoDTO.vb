' Plain data holder, without logic, for a label, a current flag, a repository id and a terminal id
' that may be null.
Imports System

Public Class DestinoPagoDTO
    Public Property TerminalId As Integer?
    Public Property RepositorioId As Integer
    Public Property Etiqueta As String
    Public Property EsActual As Boolean
End Class
