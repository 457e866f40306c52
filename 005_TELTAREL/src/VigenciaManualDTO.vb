''' <summary>
''' Pairs a table name and JSON content with a start date, and both strings start non-null.
''' </summary>
Public Class VigenciaManualDTO
    Public Property Tabla As String = ""
    Public Property VigenteDesde As Date
    Public Property ContenidoJson As String = ""
End Class
