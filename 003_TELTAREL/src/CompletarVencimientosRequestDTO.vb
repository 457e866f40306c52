Namespace TELTAREL
''' <summary>
''' Leaving ClienteId out of the request means every client.
''' </summary>
Public Class CompletarVencimientosRequestDTO
    '/// <summary>
    '/// null = todos los clientes
    '/// numero = cliente seleccionado
    '/// </summary>
    Public Property ClienteId As Integer?
End Class
End Namespace
