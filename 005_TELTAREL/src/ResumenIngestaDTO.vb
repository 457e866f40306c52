''' <summary>
''' Holds inserted, duplicate and error counts plus a per-reading detail list that starts empty.
''' </summary>
Public Class ResumenIngestaDTO
    Public Property Insertados As Integer
    Public Property Duplicados As Integer
    Public Property Errores As Integer
    Public Property Detalle As New List(Of ResultadoLecturaDTO)
End Class
