''' <summary>
''' Every setting except SucursalId and UsuarioId is nullable, so a request can leave any flag or
''' MorosoGraciaDias unset; the class carries values only and checks no range.
''' </summary>
Friend Class GuardarCandadosSucursalRequestDTO
    Public Property SucursalId As Integer
    Public Property BloquearVentaBajoCosto As Boolean?
    Public Property MorosoAutomatico As Boolean?
    Public Property MorosoGraciaDias As Integer?
    Public Property EfectivoSoloConRepositorio As Boolean?
    Public Property CrucePideAutorizacion As Boolean?
    Public Property SaldoNegativoPermitido As Boolean?
    Public Property FacturarSoloClienteValidadoSat As Boolean?
    Public Property ConsultasTodasLasCajas As Boolean?
    Public Property UsuarioId As Integer
End Class
