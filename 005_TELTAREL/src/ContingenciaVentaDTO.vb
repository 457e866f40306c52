''' <summary>Venta de contingencia enviada por la tableta.</summary>
Public Class ContingenciaVentaDTO
    Public Property FechaOriginal As String
    Public Property Terminal As String
    Public Property Serie As String
    Public Property Folio As Long
    Public Property Canon As String
    Public Property Firma As String
    Public Property CatalogoVersion As String
    ''' <summary>Auditoría cuando la venta documentada es de crédito.</summary>
    Public Property AutorizoCreditoId As Integer?
End Class

''' <summary>La tableta intentó vender al crédito pero el CLIENTE no tiene crédito autorizable.
''' El punto de venta debe ofrecer pagar de contado (o cancelar).</summary>
Public Class CreditoRestringidoException
    Inherits InvalidOperationException
    ''' <summary>
    ''' Callers can match on this fixed code instead of the message text. Because it is a Const,
    ''' its value is compiled into calling assemblies, so changing it means rebuilding them.
    ''' </summary>
    Public Const Codigo As String = "CREDITO_AUTORIZABLE"

    ''' <summary>
    ''' Only a message overload exists, so the cause cannot be attached as an inner exception.
    ''' Since it derives from InvalidOperationException, handlers for that type also catch this
    ''' one.
    ''' </summary>
    Public Sub New(mensaje As String)
        MyBase.New(mensaje)
    End Sub
End Class

''' <summary>Declaración de turno cerrado en modo contingencia.</summary>
Public Class ContingenciaTurnoDTO
    Public Property IntentoId As String
    Public Property FechaOriginal As String
    Public Property Terminal As String
    Public Property Canon As String
    Public Property Firma As String
End Class

''' <summary>Datos de un intento de venta de contingencia.</summary>
Public NotInheritable Class ContingenciaEntrada
    Public Property Fecha As Date
    Public Property Terminal As String
    Public Property Serie As String
    Public Property Folio As Long
    ''' <summary>Total a cobrar según la tableta.</summary>
    Public Property TotalTableta As Decimal
    ''' <summary>Identificador del intento de venta de la tableta.</summary>
    Public Property IntentoId As String
    ''' <summary>Auditoría cuando el intento fue de crédito: quién lo autorizó.</summary>
    Public Property AutorizoCreditoId As Integer?
    ''' <summary>Pares fecha original y canon.</summary>
    Public ReadOnly Property Revisiones As New List(Of (FechaOriginal As String, Canon As String))
End Class

''' <summary>Llave pública de contingencia emitida por el cloud.</summary>
Public Class LlaveContingenciaDTO
    Public Property Terminal As String
    Public Property Serie As String
    Public Property LlaveBase64 As String
End Class

''' <summary>Venta observada para revisión.</summary>
Public Class RevisionVentaDTO
    Public Property Id As Long
    ''' <summary>
    ''' Both the document and the folio are optional, so a review row can exist without either.
    ''' </summary>
    Public Property DocumentoId As Long?
    Public Property Terminal As String
    Public Property Serie As String
    Public Property Folio As Long?
    Public Property Motivo As String
    Public Property Detalle As String
    Public Property Creado As Date
    Public Property RevisadoPor As Integer?
    Public Property RevisadoEn As Date?
End Class

''' <summary>Un folio concreto en la cola de una terminal. Rechazada marca el folio
''' que el cloud no aceptó.</summary>
Public Class FolioEnColaDTO
    Public Property Folio As Long
    Public Property Total As Decimal
    Public Property Rechazada As Boolean
End Class

''' <summary>Estado de una terminal en Centinela.</summary>
Public Class EstadoTerminalContingenciaDTO
    Public Property CajaId As Integer
    Public Property Terminal As String
    ''' <summary>Último folio de contingencia de esta terminal.</summary>
    Public Property UltimoFolio As Long
    ''' <summary>
    ''' There is no initializer, so this stays Nothing until assigned, unlike the lists in
    ''' ConciliacionTerminalDTO. Readers must check for Nothing.
    ''' </summary>
    Public Property EnCola As List(Of FolioEnColaDTO)
End Class

''' <summary>Diagnóstico enviado por la tableta (texto libre, tal cual llega).</summary>
Public Class DiagnosticoTerminalContingenciaDTO
    Public Property CajaId As Integer
    Public Property Terminal As String
    Public Property Datos As String
End Class

''' <summary>Diagnóstico de una caja ya almacenado en el cloud.</summary>
Public Class DiagnosticoTerminalGuardadoDTO
    Public Property Terminal As String
    Public Property Serie As String
    ''' <summary>
    ''' This is nullable here but required in DiagnosticoTerminalContingenciaDTO, so a stored
    ''' diagnostic may lack a caja.
    ''' </summary>
    Public Property CajaId As Integer?
    Public Property CajaNombre As String
    Public Property Recibido As Date?
    Public Property Usuario As String
    Public Property Datos As String
End Class

''' <summary>Folio faltante que SOP dice haber atendido fuera de línea.</summary>
Public Class FolioAtendidoDTO
    Public Property Folio As Long
    Public Property Nota As String
    Public Property Usuario As String
    Public Property Fecha As Date
End Class

Public Class AtenderFaltantesRequestDTO
    Public Property Serie As String
    ''' <summary>
    ''' This is also Nothing unless the request supplies it. An empty list and a missing one are
    ''' different cases.
    ''' </summary>
    Public Property Folios As List(Of Long)
    Public Property Nota As String
End Class

''' <summary>Reconciliación de recepción vs. declaración de terminal para Centinela:
''' faltantes, recibos en cola y ventas rechazadas.</summary>
Public Class ConciliacionTerminalDTO
    Public Property Terminal As String
    Public Property Serie As String
    Public Property CajaId As Integer?
    Public Property CajaNombre As String
    Public Property UltimoContacto As Date?
    Public Property UltimoFolioDeclarado As Long
    Public Property Recibidas As Integer
    Public Property ImporteRecibido As Decimal
    Public Property EnCola As Integer
    Public Property ImporteEnCola As Decimal
    Public Property Rechazadas As Integer
    ''' <summary>
    ''' This starts empty rather than Nothing. It is still settable, so a caller can replace it
    ''' with Nothing.
    ''' </summary>
    Public Property Faltantes As New List(Of Long)
    ''' <summary>Folios que SOP ya atendió.</summary>
    Public Property Atendidos As New List(Of FolioAtendidoDTO)
    ''' <summary>Estado de la tableta.</summary>
    Public Property Estado As String
End Class
