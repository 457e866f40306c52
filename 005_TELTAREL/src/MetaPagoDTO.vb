''' <summary>
''' Plain property-only data carriers with no behavior of their own. MetaPagoDTO bundles lists of
''' the document, installment and payment records declared above it. GuardarMetaPagoRequestDTO and
''' AbonarMetaPagoRequestDTO carry the inputs, and AbonoMetaPagoResultadoDTO returns a MetaPagoDTO
''' alongside its own fields.
''' </summary>
Public Class MetaDocumentoDTO
    Public Property DocumentoId As Long
    Public Property Folio As String = ""
    Public Property Fecha As Date
    ''' <summary>
    ''' Unlike Fecha, which defaults to Date.MinValue, Vence is nullable and stays Nothing when no
    ''' date is set.
    ''' </summary>
    Public Property Vence As Date?
    Public Property Total As Decimal
    Public Property SaldoAlLigar As Decimal
    Public Property Saldo As Decimal
End Class

Public Class MetaParcialidadDTO
    Public Property Fecha As Date
    Public Property Monto As Decimal
    Public Property Aplicado As Decimal
    Public Property Falta As Decimal
    Public Property Estado As String = ""
End Class

Public Class MetaPagoHechoDTO
    Public Property DocumentoId As Long
    Public Property Folio As String = ""
    Public Property Fecha As Date
    Public Property Importe As Decimal
    Public Property SalioDe As String = ""
    Public Property Usuario As String = ""
End Class

Public Class MetaPagoDTO
    Public Property Id As Integer
    Public Property SucursalId As Integer
    Public Property Sucursal As String = ""
    Public Property ProveedorId As Integer
    Public Property Proveedor As String = ""
    Public Property Concepto As String = ""
    ''' <summary>
    ''' Both flags start as True on construction, so a caller who never sets them gets True.
    ''' </summary>
    Public Property JuntaEnCaja As Boolean = True
    Public Property Activo As Boolean = True
    Public Property Objetivo As Decimal
    Public Property Pagado As Decimal
    Public Property Falta As Decimal
    Public Property SaldoFacturas As Decimal
    ''' <summary>
    ''' The three lists are created at construction, so they are empty rather than Nothing.
    ''' </summary>
    Public Property Documentos As New List(Of MetaDocumentoDTO)
    Public Property Parcialidades As New List(Of MetaParcialidadDTO)
    Public Property Pagos As New List(Of MetaPagoHechoDTO)
    ''' <summary>
    ''' Proxima has no initializer and stays Nothing until assigned.
    ''' </summary>
    Public Property Proxima As MetaParcialidadDTO
    Public Property UsuarioId As Integer
End Class

Public Class GuardarMetaPagoRequestDTO
    Public Property Id As Integer
    Public Property SucursalId As Integer
    Public Property ProveedorId As Integer
    Public Property Concepto As String = ""
    Public Property JuntaEnCaja As Boolean = True
    Public Property Activo As Boolean = True
    ''' <summary>
    ''' These are Long values, the same type as MetaDocumentoDTO.DocumentoId, not full document
    ''' records.
    ''' </summary>
    Public Property Documentos As New List(Of Long)
    Public Property Parcialidades As New List(Of MetaParcialidadDTO)
    Public Property UsuarioId As Integer
End Class

Public Class AbonarMetaPagoRequestDTO
    Public Property MetaId As Integer
    Public Property Importe As Decimal
    ''' <summary>
    ''' Both are nullable and stay Nothing when the caller omits them.
    ''' </summary>
    Public Property CajaSesionId As Long?
    Public Property RepositorioId As Integer?
    Public Property UsuarioId As Integer
End Class

Public Class AbonoMetaPagoResultadoDTO
    Public Property DocumentoPagoId As Long
    Public Property Mensaje As String = ""
    ''' <summary>
    ''' Meta has no initializer and stays Nothing unless set.
    ''' </summary>
    Public Property Meta As MetaPagoDTO
End Class
