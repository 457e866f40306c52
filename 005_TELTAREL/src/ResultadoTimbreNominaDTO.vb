''' <summary>
''' DTO de resultado de timbrado CFDI de nómina.
''' </summary>
Public Class ResultadoTimbreNominaDTO
    ''' <summary>
    ''' Nothing links Exitoso to the other fields. A default instance reads as a failure, with
    ''' TimbreId 0 and every string Nothing.
    ''' </summary>
    Public Property Exitoso As Boolean

    ''' <summary>
    ''' ID del registro en NOMINA_TIMBRE
    ''' </summary>
    Public Property TimbreId As Long

    ''' <summary>
    ''' UUID del CFDI asignado por el SAT
    ''' </summary>
    Public Property Uuid As String

    ''' <summary>
    ''' Serie del CFDI (viene de emisor_nomina o XML de Facturama)
    ''' </summary>
    Public Property Serie As String

    ''' <summary>
    ''' Folio del CFDI (consecutivo interno del emisor)
    ''' </summary>
    Public Property Folio As String

    ''' <summary>
    ''' Mensaje de error en caso de fallo
    ''' </summary>
    Public Property MensajeError As String
End Class
