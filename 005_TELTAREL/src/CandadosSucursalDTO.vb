''' <summary>
''' Groups one branch's settings with a per-register detail list of CandadosCajaDTO; it only stores
''' values and does no validation or loading itself.
''' </summary>
Public Class CandadosSucursalDTO
    Public Property SucursalId As Integer
    Public Property SucursalNombre As String = ""

    ' Restricciones
    Public Property BloquearVentaBajoCosto As Boolean
    Public Property MorosoAutomatico As Boolean
    ''' <summary>
    ''' Plain Integer with no range check, so it defaults to 0 when not set.
    ''' </summary>
    Public Property MorosoGraciaDias As Integer
    Public Property EfectivoSoloConRepositorio As Boolean = True
    Public Property CrucePideAutorizacion As Boolean = True
    Public Property SaldoNegativoPermitido As Boolean
    Public Property FacturarSoloClienteValidadoSat As Boolean
    Public Property ConsultasTodasLasCajas As Boolean = True
    Public Property CreditoSiemprePideClave As Boolean
    Public Property CreditoSinAutoautorizar As Boolean
    Public Property DevolucionDeCajaVenta As Boolean = True
    Public Property KioscoPidePrecioCosto As Boolean

    ' Detalle por caja
    Public Property Cajas As New List(Of CandadosCajaDTO)
End Class
