''' <summary>
''' FormaPago and FacturamaSandbox have defaults; the other strings start as Nothing.
''' </summary>
Public Class EmisorNominaDTO
    Public Property Id As Integer

    ''' <summary>RFC del emisor que factura nómina (puede diferir del RFC de sucursal/franquicia)</summary>
    Public Property RfcEmisor As String

    ''' <summary>Razón social del emisor</summary>
    Public Property NombreEmisor As String

    ''' <summary>Clave de régimen fiscal SAT (ej: 601 = General Personas Morales)</summary>
    Public Property RegimenFiscalEmisor As String

    ''' <summary>Lugar de expedición del CFDI (C.P. del emisor)</summary>
    Public Property CodigoPostalExpedicion As String

    ''' <summary>Registro patronal IMSS</summary>
    Public Property RegistroPatronal As String

    Public Property Serie As String

    ''' <summary>Clave de forma de pago SAT (03 = Transferencia)</summary>
    Public Property FormaPago As String = "03"

    ''' <summary>CURP del emisor si aplica</summary>
    Public Property CurpEmisor As String

    Public Property FacturamaUsuario As String
    Public Property FacturamaPassword As String
    ''' <summary>
    ''' Defaults to True, so a new emitter is in sandbox mode unless this is set to False.
    ''' </summary>
    Public Property FacturamaSandbox As Boolean = True
    ''' <summary>
    ''' Defaults to False, so a new emitter is inactive until this is set.
    ''' </summary>
    Public Property Activo As Boolean
    Public Property EsDefault As Boolean
End Class
