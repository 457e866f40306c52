' Request and response shapes for saving one cash register's configuration under a branch. The
' request covers code and description, currency, cash limits, which operations are accepted,
' ticket printing, and automatic opening and closing. The response returns an Id and a Duplicado
' flag.
Namespace TELTAREL
Public Class GuardarCajaRequestDTO
    Public Property Id As Integer
    Public Property SucursalId As Integer
    Public Property Codigo As String
    Public Property Descripcion As String
    ''' <summary>
    ''' MonedaId and AlmacenId are Integer?, so a request can carry no currency or warehouse, while
    ''' SucursalId always holds a value and defaults to 0.
    ''' </summary>
    Public Property MonedaId As Integer?
    Public Property EfectivoPermitido As Decimal
    Public Property EfectivoMinimo As Decimal
    Public Property Activo As Boolean
    Public Property AceptaCobranzaCxC As Boolean
    Public Property AceptaDevoluciones As Boolean
    Public Property AceptaGastos As Boolean
    Public Property AceptaPagoProveedores As Boolean
    Public Property AceptaMermas As Boolean
    ''' <summary>
    ''' These Boolean? flags have three states, so consumers can tell an unset value apart from an
    ''' explicit False.
    ''' </summary>
    Public Property PideSurtidor As Boolean?
    Public Property AceptaPrecios As Boolean?
    Public Property AceptaCompras As Boolean?
    Public Property CompraTipo As String
    Public Property MuestraExistencia As Boolean?
    Public Property MuestraEsperadoCierre As Boolean?
    Public Property FormatoFactura As String
    Public Property AceptaPrecioMargen As Boolean
    Public Property AlmacenId As Integer?
    Public Property UsaBascula As Boolean
    Public Property Cobra As Boolean
    Public Property VendeACredito As Boolean
    Public Property ExigeAutorizacionCambioPrecio As Boolean
    Public Property MuestraReorden As Boolean?
    Public Property ExigeCancelarMovimiento As Boolean?
    Public Property RecordatorioRetiroActivo As Boolean
    Public Property RecordatorioRetiroMonto As Decimal
    Public Property RecordatorioRetiroRestrictivo As Boolean
    Public Property PagareBeneficiario As String
    Public Property Grupo As String
    Public Property ImpresoraTickets As String
    Public Property ModoRapido As Boolean
    Public Property SoloEfectivo As Boolean
    ''' <summary>
    ''' HoraAutoCierre is plain text, so this type enforces no time format.
    ''' </summary>
    Public Property AutoApertura As Boolean
    Public Property AutoCierre As Boolean
    Public Property HoraAutoCierre As String
    Public Property FondoFijo As Decimal
    Public Property Modulo As String
    Public Property AnchoTicket As Integer
    Public Property ModoKiosco As Boolean
    Public Property ModoTickets As String
    Public Property EquipoTurno As String
End Class

Public Class GuardarCajaResponseDTO
    Public Property Id As Integer
    Public Property Duplicado As Boolean
End Class
End Namespace
