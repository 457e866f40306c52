''' <summary>
''' Pago programado registrado en la tabla TesoreriaPagoProgramado.
''' </summary>
Public Class PagoProgramadoDTO
    Public Property Id As Integer
    Public Property SucursalId As Integer
    Public Property Sucursal As String = ""
    Public Property Concepto As String = ""
    ''' <summary>
    ''' A new instance starts as a weekly, active, collected-in-till scheduled payment unless these
    ''' defaults are overwritten.
    ''' </summary>
    Public Property Origen As String = "PROGRAMADO"
    ''' <summary>
    ''' Decimal keeps money exact in base ten, so 0.10 + 0.20 sums to exactly 0.30.
    ''' </summary>
    Public Property MontoAproximado As Decimal
    Public Property Frecuencia As String = "SEMANAL"
    Public Property DiaSemana As Integer?
    Public Property DiaMes As Integer?
    Public Property FechaUnica As Date?
    Public Property ConceptoGastoId As Integer?
    Public Property ConceptoGasto As String = ""
    Public Property JuntaEnCaja As Boolean = True
    Public Property Activo As Boolean = True
    Public Property UsuarioId As Integer
End Class

''' <summary>
''' Un pago del dia: proveniente de un programado o de una captura libre.
''' </summary>
Public Class PagoDelDiaDTO
    Public Property Origen As String = "" ' PROGRAMADO | LIBRE
    Public Property ProgramadoId As Integer?
    Public Property DocumentoId As Long?
    ''' <summary>
    ''' Not nullable: if it is never assigned it holds Date.MinValue instead of Nothing.
    ''' </summary>
    Public Property FechaOriginal As Date
    Public Property SucursalId As Integer
    Public Property Sucursal As String = ""
    Public Property Concepto As String = ""
    Public Property Monto As Decimal
    Public Property Aplicado As Decimal ' mayor a cero = ya cobrado / ejecutado
    Public Property Estado As String = "" ' Pendiente | Saldado
    Public Property JuntaEnCaja As Boolean
    Public Property Nota As String = ""
End Class

''' <summary>
''' Juntado neto de efectivo por sucursal en una fecha.
''' </summary>
Public Class JuntadoSucursalDTO
    Public Property SucursalId As Integer
    Public Property Sucursal As String = ""
    Public Property Juntado As Decimal
    Public Property PorPagar As Decimal ' programados pendientes que juntarán en caja
End Class

''' <summary>
''' Consulta consolidada de pagos del dia para Tesoreria.
''' </summary>
Public Class PagosDelDiaDTO
    Public Property Fecha As Date
    ''' <summary>
    ''' Both lists start empty rather than Nothing, so a day with no payments or branches still
    ''' serializes as empty arrays and callers can loop without null checks.
    ''' </summary>
    Public Property Pagos As New List(Of PagoDelDiaDTO)
    Public Property Sucursales As New List(Of JuntadoSucursalDTO)
End Class

''' <summary>
''' Solicitud de accion sobre un pago programado en una fecha especifica.
''' </summary>
Public Class MarcarPagoDiaRequestDTO
    Public Property ProgramadoId As Integer
    Public Property Fecha As Date
    Public Property Accion As String = "" ' Saldar | Posponer
    Public Property FechaNueva As Date?
    Public Property Nota As String = ""
    Public Property UsuarioId As Integer
End Class
