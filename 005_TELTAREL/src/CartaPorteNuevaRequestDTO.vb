''' <summary>
''' Carries the vehicle, driver, origin, destination and goods IDs, receiver RFC and weight in
''' kilograms for a new carta porte.
''' </summary>
Public Class CartaPorteNuevaRequestDTO
    Public Property VehiculoId As Integer
    Public Property ChoferId As Integer
    Public Property ReceptorRfc As String = ""
    Public Property OrigenId As Integer
    Public Property DestinoId As Integer
    Public Property MercanciaId As Integer
    Public Property PesoKg As Decimal
End Class
