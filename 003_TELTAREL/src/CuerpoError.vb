Namespace TELTAREL
''' <summary>
''' Cuerpo de error que los middlewares escriben por su cuenta: {"Mensaje": ...}, el mismo campo
''' que el cliente lee de ErrorResponseDTO.
''' </summary>
Public Class CuerpoError(Of T)
    Public Property Mensaje As T

    Public Sub New(mensaje As T)
        Me.Mensaje = mensaje
    End Sub
End Class
End Namespace
