Imports System.Collections.Generic

Namespace TELTAREL
''' <summary>
''' Aplicar un anticipo a una lista de documentos (créditos/débitos).
''' El usuario elige qué documentos y cómo repartirlos.
''' </summary>
Public Class AplicarAnticipoRequestDTO
    Public Property Familia As String
    Public Property AnticipoId As Long
    Public Property UsuarioId As Integer
    ''' <summary>
    ''' Aplicaciones has no initializer, so it stays Nothing when the request omits it; consumers
    ''' must handle Nothing as well as an empty list.
    ''' </summary>
    Public Property Aplicaciones As List(Of AplicacionDTO)
End Class

''' <summary>
''' Desaplicar (revertir) una aplicación de anticipo.
''' Crea contraasientos idénticos reversando columnas F-Dh, F-Ch, F-Imp2, D04.
''' </summary>
Public Class DesaplicarAnticipoRequestDTO
    Public Property Familia As String
    Public Property AnticipoId As Long
    Public Property DocumentoId As Long
    Public Property UsuarioId As Integer
    Public Property Motivo As String
End Class

''' <summary>
''' Registrar bonificación financiera como documento independiente.
''' Crea F-Ch=1 (el documento crea saldo) + emite evento SaldoCambiado
''' para actualizar automáticamente los documentos referenciados.
''' </summary>
Public Class RegistrarBonificacionRequestDTO
    Public Property Familia As String
    Public Property EntidadId As Integer
    Public Property SucursalId As Integer
    Public Property UsuarioId As Integer
    Public Property DocumentoReferenciaId As Long
    ''' <summary>
    ''' Amounts use Decimal, which holds base-ten money values exactly, e.g. 0.10 + 0.20 = 0.30.
    ''' </summary>
    Public Property Importe As Decimal
    Public Property Concepto As String
End Class

''' <summary>
''' Ajuste de saldo en lote: recibe varias aplicaciones
''' y genera N documentos financieros de ajuste positivo o negativo.
''' </summary>
Public Class AjusteSaldoLoteRequestDTO
    Public Property Familia As String
    Public Property EntidadId As Integer
    Public Property SucursalId As Integer
    Public Property UsuarioId As Integer
    ''' <summary>
    ''' Like the advance request, this list is Nothing unless the request supplies it.
    ''' </summary>
    Public Property Aplicaciones As List(Of AplicacionDTO)
    Public Property Concepto As String
End Class

''' <summary>
''' Respuesta al ajuste de saldo en lote.
''' </summary>
Public Class AjusteSaldoLoteResponseDTO
    ''' <summary>
    ''' DocumentoIds also starts as Nothing, so whoever builds the response must assign a list, even
    ''' an empty one.
    ''' </summary>
    Public Property DocumentoIds As List(Of Long)
    Public Property Total As Decimal
End Class

''' <summary>
''' Alta o actualización de crédito cliente.
''' </summary>
Public Class CreditoClienteRequestDTO
    Public Property ClienteId As Integer
    Public Property Limite As Decimal
    Public Property PlazoDias As Integer
End Class

''' <summary>
''' Completar vencimientos de cheques de cliente (que tienen fecha 
''' pero no vencimiento) después de cierre de caja.
''' </summary>
Public Class CompletarVencimientosRequestDTO
    ''' <summary>
    ''' Being nullable, an omitted ClienteId binds as Nothing rather than 0, so "no client given"
    ''' stays distinct from client 0.
    ''' </summary>
    Public Property ClienteId As System.Nullable(Of Integer)
End Class

''' <summary>
''' Registrar cheque devuelto: anula el cheque + genera deuda
''' del cliente + comisión bancaria.
''' Implementa una transacción compuesta de 3 fases:
'''   Fase 1: F-Ch=0, FDevolucionCheque (descuenta cartera)
'''   Fase 2: BAT_AnularCobro(modo='M') solo columnas Dh
'''   Fase 3: F-Dh=1 (nace saldo) + emite SaldoCambiado
''' </summary>
Public Class RegistrarChequeDevueltoRequestDTO
    Public Property Familia As String
    Public Property DocumentoDineroId As Long
    Public Property UsuarioId As Integer
    Public Property Motivo As String
    Public Property Comision As Decimal
    ''' <summary>
    ''' Both ids are nullable, so a missing cash session or repository arrives as Nothing instead of
    ''' 0.
    ''' </summary>
    Public Property CajaSesionId As System.Nullable(Of Long)
    Public Property RepositorioComisionId As System.Nullable(Of Integer)
End Class
End Namespace
