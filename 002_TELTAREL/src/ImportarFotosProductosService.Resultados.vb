''' <summary>
''' Holds a count, two byte totals, a folder string that starts empty rather than Nothing, and two
''' string lists that callers can fill but never replace.
''' </summary>
Public Class ResultadoImportarFotos
    Public Property Subidas As Integer
    Public Property CarpetaUsada As String = ""
    Public Property BytesOriginales As Long
    Public Property BytesGuardados As Long
    Public ReadOnly Property SinArticulo As New List(Of String)
    Public ReadOnly Property ConError As New List(Of String)
End Class
