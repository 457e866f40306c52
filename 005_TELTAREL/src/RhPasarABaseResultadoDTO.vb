' Resultado de PasarArchivosABase: los archivos pendientes que se pasaron a la base.
Public Class RhPasarABaseResultadoDTO
    Public Property Pendientes As Integer
    Public Property Pasados As Integer
    ''' <summary>
    ''' Both lists start empty rather than Nothing, so callers can Add directly.
    ''' </summary>
    Public Property NoEncontrados As List(Of String) = New List(Of String)
    Public Property FueraDeTamano As List(Of String) = New List(Of String)
End Class
