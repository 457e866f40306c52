' Data classes for point-of-sale electronic invoicing: invoice rows and withholdings, missing
' fiscal data, stamping summaries, ticket-splitting proposals and results, and cancellation,
' substitution and correction outcomes. They hold no logic. Collection and string properties with
' initializers give each new instance an empty list, dictionary or string, so callers can add or
' append without first checking for Nothing.
Imports Npgsql
Imports System.Reflection
Imports System.IO.Compression

Partial Public Module FacturacionElectronicaPos

    Partial Private Class RenglonCfdiDTO
        Public Property BaseIva As Decimal
        ''' <summary>
        ''' Each row starts with its own empty list. The entries are value tuples, so an entry's
        ''' fields cannot be changed in place through the list indexer; a changed entry must be
        ''' written back as a whole new tuple.
        ''' </summary>
        Public Property Retenciones As New List(Of (Tipo As String, Base As Decimal, Porcentaje As Decimal, Importe As Decimal, Clave As String))
        Public Property DetalleId As Long
        Public Property PesoUnitarioKg As Decimal
        Public Property MaterialPeligroso As Boolean
    End Class


    Public Class FaltantesFiscalesDTO
        Public Property Cliente As List(Of String) = New List(Of String)
        ''' <summary>
        ''' Keyed by Integer, so each key holds one text; Dictionary.Add with a key already present
        ''' throws, while assigning through the indexer replaces the earlier text.
        ''' </summary>
        Public Property Articulos As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)
    End Class

    Public Class RenglonResumenTimbradoDTO
        Public Property Codigo As String
        Public Property Descripcion As String
        Public Property Cantidad As Decimal
        Public Property Unidad As String
        Public Property Precio As Decimal
        Public Property Importe As Decimal
        Public Property Falta As String
    End Class

    Public Class ResumenTimbradoDTO
        Public Property DocumentoId As Long
        Public Property Folio As String
        Public Property Fecha As DateTime
        Public Property TipoDocumento As String
        Public Property Sucursal As String
        Public Property Cliente As String
        Public Property Rfc As String
        Public Property RegimenFiscal As String
        Public Property CpFiscal As String
        Public Property UsoCfdi As String
        Public Property MetodoPago As String
        Public Property FormaPago As String
        Public Property FormaPagoOrigen As String
        Public Property PagosRegistrados As String
        Public Property Saldo As Decimal
        Public Property Subtotal As Decimal
        Public Property Iva As Decimal
        Public Property Ieps As Decimal
        Public Property OtrosImpuestos As Decimal
        Public Property Total As Decimal
        ''' <summary>
        ''' Unlike the per-row list on RenglonCfdiDTO, withholdings here are one Decimal amount.
        ''' </summary>
        Public Property Retenciones As Decimal
        Public Property EsGlobal As Boolean
        ''' <summary>
        ''' Both lists start empty per instance, so a summary with no rows or no missing items has
        ''' empty lists rather than Nothing.
        ''' </summary>
        Public Property Renglones As New List(Of RenglonResumenTimbradoDTO)
        Public Property Faltantes As New List(Of String)
    End Class

    Public Class ParteRenglonTicketDTO
        Public Property DetalleId As Long
        Public Property Descripcion As String = ""
        Public Property Cantidad As Decimal
        Public Property ImporteNeto As Decimal
        Public Property Descuento As Decimal
        Public Property Impuesto1 As Decimal
        Public Property Impuesto2 As Decimal
        Public Property Impuesto3 As Decimal
        Public Property Impuesto4 As Decimal
        Public Property Impuesto5 As Decimal
        Public Property Total As Decimal
    End Class

    Public Class ParteFacturaTicketDTO
        Public Property Numero As Integer
        Public Property Total As Decimal
        ''' <summary>
        ''' Total is a separate value and is not recalculated from these rows by this class.
        ''' </summary>
        Public Property Renglones As New List(Of ParteRenglonTicketDTO)
    End Class

    Public Class PropuestaPartesTicketDTO
        Public Property TicketId As Long
        Public Property Folio As String = ""
        Public Property TotalTicket As Decimal
        Public Property YaFacturado As Decimal
        Public Property Tope As Decimal
        Public Property Facturas As New List(Of ParteFacturaTicketDTO)
    End Class

    Public Class ResultadoFacturaEnPartesDTO
        ''' <summary>
        ''' Total is an Integer held apart from Facturas; nothing here keeps it equal to
        ''' Facturas.Count.
        ''' </summary>
        Public Property Facturas As New List(Of ResultadoTimbradoDTO)
        Public Property Total As Integer
        Public Property MensajeError As String = ""
    End Class

    Private Class LineaTicketParte
        Public Id As Long
        Public Descripcion As String = ""
        Public Cantidad As Decimal
        ''' <summary>
        ''' In VB the bound 7 is the top index, so this array has eight slots, indices 0 through 7;
        ''' index 8 is out of range.
        ''' </summary>
        Public Montos(7) As Decimal
    End Class

    Public Class CancelarTicketYFacturaResultadoDTO
        Public Property FacturaCancelada As Boolean
        Public Property EstatusFactura As String = ""
        Public Property TicketCancelado As Boolean
        Public Property CancelacionId As Long
        Public Property Mensaje As String = ""
    End Class


    Public Class SustitucionCfdiResultadoDTO
        Public Property Exitoso As Boolean
        Public Property UuidNuevo As String = ""
        Public Property UuidAnterior As String = ""
        Public Property EstatusAnterior As String = ""
        Public Property Mensaje As String = ""

        '' Datos del CFDI recien emitido (timbrado con los datos corregidos)
        Public Property DocumentoIdNuevo As Long
        ''' <summary>
        ''' Starts as an empty string rather than Nothing, so reading it before a new CFDI is issued
        ''' gives "".
        ''' </summary>
        Public Property FolioNuevo As String = ""
    End Class

    Public Class ObservacionPartidaDTO
        Public Property Renglon As Integer
        ''' <summary>
        ''' Texto starts as Nothing while RemisionFolio starts as "", so callers can tell an
        ''' observation that was never set from one set to empty text.
        ''' </summary>
        Public Property Texto As String = Nothing
        Public Property RemisionFolio As String = ""
    End Class

    Public Class CorreccionCfdiDTO
        ''' <summary>
        ''' Starts as Nothing, not "", which keeps "no document observations given" apart from an
        ''' empty text.
        ''' </summary>
        Public Property ObservacionesDocumento As String = Nothing
        Public Property ConservarTotal As Boolean
    End Class

    Public Class RetencionCapturaRenglonDTO
        Public Property ArticuloId As Integer
        Public Property Importe As Decimal
        Public Property Iva As Decimal
        Public Property Ieps As Decimal
    End Class

    Partial Public Class RetencionCapturaRequestDTO
        ''' <summary>
        ''' Every new request gets its own empty Renglones list, so rows can be added straight away.
        ''' </summary>
        Public Sub New()
            Renglones = New List(Of RetencionCapturaRenglonDTO)
        End Sub
    End Class

End Module
