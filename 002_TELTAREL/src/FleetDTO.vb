''' <summary>
''' Property-only request shapes for a check-in flow: starting one for a vehicle, capturing a result
''' per point, and closing it, each carrying the acting user's id.
''' </summary>
Friend Class IniciarCheckinRequestDTO
    Public Property VehiculoId As Integer
    Public Property ChoferId As Integer
    Public Property SucursalId As Integer
    Public Property Kilometraje As Decimal
    Public Property Observaciones As String
    Public Property UsuarioId As Integer
End Class

Friend Class CapturarPuntoCheckinRequestDTO
    ''' <summary>
    ''' DetalleId names one detail item of a check-in, not the check-in itself, and Resultado is
    ''' free text with no allowed values enforced.
    ''' </summary>
    Public Property DetalleId As Integer
    Public Property Resultado As String
    Public Property Observaciones As String
    Public Property UsuarioId As Integer
End Class

Friend Class CerrarCheckinRequestDTO
    Public Property CheckinId As Integer
    Public Property UsuarioId As Integer
End Class
