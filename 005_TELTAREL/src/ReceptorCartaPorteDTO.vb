''' <summary>Receptor de la Carta Porte (queda guardado por cliente).</summary>
Public Class ReceptorCartaPorteDTO
    Public Property Rfc As String = ""
    Public Property Nombre As String = ""
    Public Property Regimen As String = ""
    Public Property CodigoPostal As String = ""
    ''' <summary>
    ''' Defaults to G03 when no value is loaded for the customer.
    ''' </summary>
    Public Property UsoCfdi As String = "G03"
End Class
