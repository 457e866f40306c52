' Declares the plain data classes that the FacturacionElectronicaPos module passes around for
' electronic invoicing. They cover a batch of point-of-sale tickets grouped under one payment
' form, the outcome of stamping a CFDI, and a preview of a CFDI broken into concepts and their
' taxes. Two private classes capture issuer data and invoice rows for use inside the module. The
' classes hold no logic, and string and list properties with initializers start as empty strings
' or empty lists rather than Nothing.
Imports System.Net.Http.Headers
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports TELTAREL.TeltarelClient
Imports System.Xml
Imports System.Xml.XPath

Partial Public Module FacturacionElectronicaPos

#Region "DTOs FACTURA POR LOTE DE TICKETS"

    ''' <summary>
    ''' Groups tickets that share one payment form. TicketIds and Folios have no initializer, so
    ''' they stay Nothing until a caller assigns them, and code reading them must not assume an
    ''' empty list.
    ''' </summary>
    Public Class LoteFacturaTicketsDTO
        Public Property FormaPagoClave As String
        Public Property FormaPago As String
        Public Property TicketIds As List(Of Long)
        Public Property Folios As List(Of String)
        Public Property Total As Decimal
        Public Property NoCabe As Boolean
    End Class

#End Region

#Region "TIMBRADO DEL CFDI (FACTURAMA)"

    ''' <summary>
    ''' Carries the outcome of one stamping attempt. The Correo fields and Avisos start empty, so
    ''' callers can compare the strings or append warnings without null checks, even when no mail
    ''' step or warning happened.
    ''' </summary>
    Public Class ResultadoTimbradoDTO
        Public Property Exitoso As Boolean
        Public Property Uuid As String
        Public Property FacturamaId As String
        Public Property Xml As String
        Public Property PdfBase64 As String
        Public Property MensajeError As String
        Public Property CorreoEstado As String = ""
        Public Property CorreoMensaje As String = ""
        Public Property CorreoPara As String = ""
        Public Property DocumentoId As Long
        Public Property RetencionTotal As Decimal
        Public Property Avisos As List(Of String) = New List(Of String)
    End Class

#End Region

#Region "PREVIA COMO EL SAT"

    ''' <summary>
    ''' Holds a full CFDI preview. Every string and list member is initialized, so a freshly built
    ''' instance can be filled piece by piece or rendered without Nothing checks on any of them.
    ''' </summary>
    Public Class PreviaCfdiDTO
        Public Property DocumentoId As Long
        Public Property Folio As String = ""
        Public Property FolioNuevo As String = ""
        Public Property ObservacionesDocumento As String = ""
        Public Property TipoComprobante As String = ""
        Public Property MetodoPago As String = ""
        Public Property FormaPago As String = ""
        Public Property Moneda As String = ""
        Public Property CondicionesPago As String = ""
        Public Property ReceptorNombre As String = ""
        Public Property ReceptorRfc As String = ""
        Public Property ReceptorRegimen As String = ""
        Public Property ReceptorCp As String = ""
        Public Property UsoCfdi As String = ""
        Public Property TipoRelacion As String = ""
        Public Property UuidsRelacionados As List(Of String) = New List(Of String)
        Public Property Conceptos As List(Of PreviaConceptoDTO) = New List(Of PreviaConceptoDTO)
        Public Property Subtotal As Decimal
        Public Property Descuento As Decimal
        Public Property TotalTrasladados As Decimal
        Public Property TotalRetenidos As Decimal
        Public Property Total As Decimal
        Public Property TotalCfdiVigente As Decimal
        Public Property Cancelacion As String = ""
        Public Property Avisos As List(Of String) = New List(Of String)
        Public Property Payload As String = ""
        Public Property Texto As String = ""
    End Class

    ''' <summary>
    ''' One concept row of the preview. Its Impuestos list starts empty, so each row can gather its
    ''' own taxes with Add.
    ''' </summary>
    Public Class PreviaConceptoDTO
        Public Property Renglon As Integer
        Public Property Observaciones As String = ""
        Public Property ClaveSat As String = ""
        Public Property Cantidad As Decimal
        Public Property Unidad As String = ""
        Public Property Descripcion As String = ""
        Public Property ValorUnitario As Decimal
        Public Property Importe As Decimal
        Public Property ObjetoImpuesto As String = ""
        Public Property Impuestos As List(Of PreviaImpuestoDTO) = New List(Of PreviaImpuestoDTO)
    End Class

    ''' <summary>
    ''' One tax line of a preview concept. Retencion separates withheld taxes from transferred ones,
    ''' matching the TotalRetenidos and TotalTrasladados split kept in PreviaCfdiDTO.
    ''' </summary>
    Public Class PreviaImpuestoDTO
        Public Property Retencion As Boolean
        Public Property Impuesto As String = ""
        Public Property Base As Decimal
        Public Property Tasa As Decimal
        Public Property Importe As Decimal
        Public Property Regla As String = ""
    End Class

#End Region

#Region "CAPTURAS INTERNAS"

    ''' <summary>
    ''' Private to the module, so the issuer data and the service user, key and mode it carries are
    ''' reachable only from module code. None of its properties have initializers.
    ''' </summary>
    Private Class DatosEmisorDTO
        Public Property EmpresaId As Integer
        Public Property Nombre As String
        Public Property Rfc As String
        Public Property RegimenFiscal As String
        Public Property CodigoPostal As String
        Public Property Direccion As String
        Public Property Ciudad As String
        Public Property Estado As String
        Public Property FacturamaUsuario As String
        Public Property FacturamaApiKey As String
        Public Property FacturamaModo As String
    End Class

    Partial Private Class RenglonCfdiDTO
        Public Property Cantidad As Decimal
        Public Property ClaveProdServSat As String
        Public Property ClaveUnidadSat As String
        Public Property Descripcion As String
        Public Property PrecioUnitario As Decimal
        Public Property Subtotal As Decimal
        Public Property Total As Decimal
        Public Property Descuento As Decimal
        Public Property ObjetoImpuesto As String
        ''' <summary>
        ''' Each instance gets its own empty list of named tuples (Impuesto, Base, Tasa, Tipo,
        ''' Factor), so a row can add taxes directly without creating the list first.
        ''' </summary>
        Public Property Impuestos As New List(Of (Impuesto As String, Base As Decimal, Tasa As Decimal, Tipo As String, Factor As String))
    End Class

#End Region

End Module
