' Plain data holder, without logic, for one option with an id, a label and a default flag.
Imports System

Public Class TerminalOpcionCobroDTO
    Public Property Id As Integer
    Public Property Etiqueta As String
    Public Property EsDefault As Boolean
End Class
