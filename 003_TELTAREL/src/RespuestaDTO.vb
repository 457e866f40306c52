Namespace TELTAREL
''' <summary>Un solo valor sugerido, como {"codigo": ...}, que es lo que el cliente lee.</summary>
Public Class RespuestaDTO(Of T)
    Public Property Codigo As T

    Public Sub New(codigo As T)
        Me.Codigo = codigo
    End Sub
End Class
End Namespace
