''' <summary>
''' Carries one carta porte record between layers as settable properties with no logic of its own:
''' header and party data, amounts, vehicle and trailers, driver, locations, goods, source-file
''' diagnostics, replacement links and a trail list. Each String starts non-Nothing and each List
''' starts empty, so readers can compare or Add without null checks. ChoferDomicilio is the only
''' reference property left Nothing until assigned.
''' </summary>
Public Class CartaPorteDTO

    Public Property Id As Long
    Public Property Estatus As String = "BORRADOR"
    Public Property OrigenDato As String = "TELTAREL"

    Public Property Tipo As String = "T"
    Public Property Clase As String = "TRASLADO"
    ''' <summary>
    ''' The initializer runs once per instance, so a new object carries the time it was created;
    ''' code loading a stored record has to assign Fecha or it keeps that creation time.
    ''' </summary>
    Public Property Fecha As Date = DateTime.Now

    Public Property Serie As String = ""
    Public Property Folio As String = ""
    Public Property Uuid As String = ""
    Public Property IdCcp As String = ""

    Public Property EmisorRfc As String = ""
    Public Property EmisorNombre As String = ""
    Public Property EmisorId As Integer
    Public Property CancelableSat As Boolean

    Public Property ReceptorRfc As String = ""
    Public Property ReceptorNombre As String = ""
    Public Property ReceptorRegimen As String = ""
    Public Property ReceptorCp As String = ""
    Public Property ReceptorUsoCfdi As String = ""

    Public Property Concepto As String = "FLETE"
    ''' <summary>
    ''' Subtotal, Iva, IvaRetenido and Total are independent values; nothing here derives Total from
    ''' the others, so whoever fills them keeps them consistent.
    ''' </summary>
    Public Property Subtotal As Decimal
    Public Property Iva As Decimal
    Public Property IvaRetenido As Decimal
    Public Property Total As Decimal
    Public Property ObjetoImp As String = ""
    Public Property TasaRetencion As Decimal

    Public Property ArticuloFlete As String = ""

    Public Property MetodoPago As String = "PPD"
    Public Property FormaPago As String = "99"

    Public Property VehiculoId As Integer
    Public Property Placa As String = ""
    Public Property ConfigVehicular As String = ""
    Public Property AnioModelo As Integer
    Public Property PesoBrutoVehicular As Decimal

    Public Property PermSct As String = ""
    Public Property NumPermisoSct As String = ""
    Public Property Aseguradora As String = ""
    Public Property Poliza As String = ""

    Public Property Remolques As New List(Of RemolqueCartaPorteDTO)

    Public Property ChoferId As Integer
    Public Property ChoferRfc As String = ""
    Public Property ChoferNombre As String = ""
    Public Property ChoferLicencia As String = ""
    ''' <summary>
    ''' Unlike the lists, this property has no initializer, so check it for Nothing before reading
    ''' its fields.
    ''' </summary>
    Public Property ChoferDomicilio As UbicacionCartaPorteDTO

    Public Property Ubicaciones As New List(Of UbicacionCartaPorteDTO)

    Public Property Mercancias As New List(Of MercanciaCartaPorteDTO)

    Public Property EmbarqueOrigen As String = ""
    Public Property Remisiones As New List(Of String)

    Public Property ArchivoOrigen As String = ""
    Public Property Falla As String = ""
    Public Property Faltantes As New List(Of String)
    Public Property Avisos As New List(Of String)

    ''' <summary>
    ''' These Long links read 0 when unset, and the related strings read empty.
    ''' </summary>
    Public Property SustituyeId As Long
    Public Property SustituyeUuid As String = ""
    Public Property SustituyeFolio As String = ""
    Public Property SustituidaPorId As Long
    Public Property SustituidaPorFolio As String = ""
    Public Property Sustituible As Boolean

    Public Property Rastro As New List(Of RastroCartaPorteDTO)

    Public Property Impresiones As Integer
    Public Property Correos As Integer
    Public Property CorreoSugerido As String = ""

End Class
