' Request body that carries a sucursal id, the acting user's id and optional branch lock settings
' such as credit, delinquency grace days and invoicing rules.
Namespace TELTAREL
Public Class GuardarCandadosSucursalRequestDTO
    Public Property SucursalId As Integer
    ''' <summary>
    ''' Each setting is nullable, so a field absent from the JSON binds as Nothing and can be told
    ''' apart from False or zero.
    ''' </summary>
    Public Property BloquearVentaBajoCosto As Boolean?
    Public Property MorosoAutomatico As Boolean?
    Public Property MorosoGraciaDias As Integer?
    Public Property EfectivoSoloConRepositorio As Boolean?
    Public Property CrucePideAutorizacion As Boolean?
    Public Property SaldoNegativoPermitido As Boolean?
    Public Property FacturarSoloClienteValidadoSat As Boolean?
    Public Property ConsultasTodasLasCajas As Boolean?
    Public Property CreditoSiemprePideClave As Boolean?
    Public Property CreditoSinAutoautorizar As Boolean?
    Public Property KioscoPidePrecioCosto As Boolean?
    Public Property DevolucionDeCajaVenta As Boolean?
    Public Property UsuarioId As Integer
End Class
End Namespace
