' Plain request and response shapes for charges, collections, supplier payments, reversing an
' application, changing a payment method, cancellations and anticipos. They carry no logic, so
' validation happens wherever they are consumed. Nullable members let a caller leave a value out,
' so an absent value is distinguished from zero.
Namespace TELTAREL
''' <summary>
''' Pairs a document with the amount applied to it. Both the collection and supplier-payment
''' requests carry lists of these.
''' </summary>
Public Class AplicacionDTO
    Public Property DocumentoId As Long
    Public Property Importe As Decimal
End Class

Public Class RegistrarCargoRequestDTO
    Public Property EntidadId As Integer
    Public Property SucursalId As Integer
    Public Property UsuarioId As Integer
    Public Property Importe As Decimal
    Public Property Concepto As String
    ''' <summary>
    ''' Both dates are nullable, so an omitted value arrives as Nothing instead of the default Date
    ''' value.
    ''' </summary>
    Public Property Fecha As Date?
    Public Property FechaVencimiento As Date?
End Class

Public Class RegistrarCobroRequestDTO
    Public Property ClienteId As Integer
    Public Property SucursalId As Integer
    Public Property UsuarioId As Integer
    ''' <summary>
    ''' These lists stay Nothing when the JSON omits them, so consumers must handle Nothing as well
    ''' as an empty list.
    ''' </summary>
    Public Property Pagos As List(Of PagoDTO)
    Public Property Aplicaciones As List(Of AplicacionDTO)
    Public Property CajaSesionId As Long?
    Public Property RepositorioFinancieroId As Integer?
    Public Property CuentaContableCxCId As Integer?
    Public Property Contingencia As ContingenciaTurnoDTO
    ''' <summary>
    ''' Because this is a plain Boolean, omitting it from the JSON yields False.
    ''' </summary>
    Public Property FueraDelSistema As Boolean
End Class

Public Class RegistrarPagoProveedorRequestDTO
    Public Property ProveedorId As Integer
    Public Property SucursalId As Integer
    Public Property RepositorioFinancieroId As Integer?
    Public Property UsuarioId As Integer
    Public Property Aplicaciones As List(Of AplicacionDTO)
    Public Property Concepto As String
    Public Property CuentaContableCxPId As Integer?
    Public Property CajaSesionId As Long?
    Public Property Contingencia As ContingenciaTurnoDTO
    Public Property FueraDelSistema As Boolean
End Class

''' <summary>
''' Identifies both the application document and the charge document it was applied to.
''' </summary>
Public Class DesaplicarAplicacionRequestDTO
    Public Property DocumentoAplicacionId As Long
    Public Property DocumentoCargoId As Long
    Public Property UsuarioId As Integer
    Public Property Motivo As String
End Class

''' <summary>
''' Wraps a single decimal so the response is a JSON object rather than a bare number.
''' </summary>
Public Class DecimalResponseDTO
    Public Property Valor As Decimal
End Class

' Cambia la forma de pago de un cobro.
Public Class CambiarFormaPagoCobroRequestDTO
    Public Property DocumentoId As Long
    Public Property UsuarioId As Integer
    Public Property FormaPagoId As Integer
    Public Property RepositorioId As Integer
    ''' <summary>
    ''' TerminalId is the only optional id here. FormaPagoId and RepositorioId become 0 when
    ''' omitted.
    ''' </summary>
    Public Property TerminalId As Integer?
    Public Property Referencia As String
    Public Property Motivo As String
End Class

Public Class CancelarConMotivoRequestDTO
    Public Property DocumentoId As Long
    Public Property UsuarioId As Integer
    Public Property Motivo As String
    Public Property CajaSesionId As Long?
End Class

Public Class RegistrarAnticipoRequestDTO
    Public Property Familia As String
    Public Property EntidadId As Integer
    Public Property SucursalId As Integer
    Public Property UsuarioId As Integer
    Public Property Importe As Decimal
    Public Property Concepto As String
    ''' <summary>
    ''' Unlike the payment-method change request, FormaPagoId is nullable here, so it may be left
    ''' out.
    ''' </summary>
    Public Property FormaPagoId As Integer?
    Public Property CajaSesionId As Long?
    Public Property RepositorioFinancieroId As Integer?
End Class

End Namespace
