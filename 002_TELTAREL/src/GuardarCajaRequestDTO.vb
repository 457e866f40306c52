''' <summary>
''' A plain data holder with no methods, so there is no call order to keep and each instance carries
''' only the values a caller assigns. Every member is an auto-implemented public property with a
''' getter and a setter. The Boolean? and Integer? properties, such as PideSurtidor, MuestraReorden,
''' MonedaId and AlmacenId, can stay Nothing, which is a third state apart from True, False or 0.
''' The non-nullable Boolean, Integer and Decimal properties read as False or 0 when never set. The
''' String properties, including HoraAutoCierre, start as Nothing.
''' </summary>
Class GuardarCajaRequestDTO
    Public Property PideSurtidor As Boolean?
    Public Property AceptaPrecios As Boolean?
    Public Property AceptaCompras As Boolean?
    Public Property CompraTipo As String
    Public Property MuestraExistencia As Boolean?
    Public Property MuestraEsperadoCierre As Boolean?
    Public Property FormatoFactura As String

    Public Property Id As Integer
    Public Property SucursalId As Integer
    Public Property Codigo As String
    Public Property Descripcion As String
    Public Property MonedaId As Integer?
    Public Property EfectivoPermitido As Decimal
    Public Property EfectivoMinimo As Decimal
    Public Property Activo As Boolean
    Public Property AceptaCobranzaCxC As Boolean
    Public Property AceptaDevoluciones As Boolean
    Public Property AceptaGastos As Boolean
    Public Property AceptaPagoProveedores As Boolean
    Public Property AceptaMermas As Boolean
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
    Public Property AutoApertura As Boolean
    Public Property AutoCierre As Boolean
    Public Property HoraAutoCierre As String
    Public Property FondoFijo As Decimal
    Public Property AnchoTicket As Integer
    Public Property ModoKiosco As Boolean
    Public Property ModoTickets As String
    Public Property EquipoTurno As String
    Public Property Modulo As String
End Class
