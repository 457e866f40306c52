''' <summary>Un tipo de permiso o falta del catalogo de nomina (cliente y servidor).</summary>
Public Class TipoPermisoDTO
    Public Property Codigo As String
    Public Property Descripcion As String
    Public Property ConGoce As Boolean
End Class
