''' <summary>
''' Holds a code, a token and an article's code and description, all empty strings by default.
''' </summary>
Public Class ExistenciasGrupoSolicitudDTO
    Public Property Codigo As String = ""
    Public Property Token As String = ""
    Public Property ArticuloCodigo As String = ""
    Public Property ArticuloDescripcion As String = ""
End Class
