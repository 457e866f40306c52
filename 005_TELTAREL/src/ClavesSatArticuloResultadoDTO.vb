''' <summary>
''' Holds the article id, its code, and its SAT product and unit keys before and after
''' AsignarClavesSat writes them.
''' </summary>
Public Class ClavesSatArticuloResultadoDTO
    Public Property ArticuloId As Integer
    Public Property Codigo As String
    Public Property ClaveProdServAntes As String
    Public Property ClaveProdServDespues As String
    Public Property ClaveUnidadAntes As String
    Public Property ClaveUnidadDespues As String
End Class
