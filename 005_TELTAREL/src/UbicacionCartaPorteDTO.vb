''' <summary>Ubicación de la Carta Porte (origen o destino).</summary>
Public Class UbicacionCartaPorteDTO
    ''' <summary>
    ''' A new instance is a destination until Tipo is set to "Origen".
    ''' </summary>
    Public Property Tipo As String = "Destino"   ' "Origen" | "Destino"
    Public Property UbicacionId As Integer
    Public Property Rfc As String = ""
    Public Property Nombre As String = ""
    Public Property CodigoPostal As String = ""
    Public Property Estado As String = ""
    Public Property Municipio As String = ""
    Public Property Localidad As String = ""
    Public Property Colonia As String = ""
    Public Property Calle As String = ""
    Public Property NumeroExterior As String = ""
    ''' <summary>
    ''' FechaHora starts at Date.MinValue and Km at zero, and both stay that way unless the caller
    ''' sets them.
    ''' </summary>
    Public Property FechaHora As Date
    Public Property Km As Decimal
End Class
