''' <summary>
''' Holds a set of settings as plain properties with no logic or validation: boolean switches, mode
''' choices kept as free strings, money amounts, a ticket copy count and details of an open session.
''' A new instance starts with MuestraExistencia True and text defaults such as ModoCaptura "AMBOS",
''' ModoTickets "SERVIDOR" and EquipoTurno "LIBRE". Other booleans start False, numbers zero and the
''' remaining strings Nothing. AlmacenId and MonedaId are nullable, so an unset value stays distinct
''' from zero.
''' </summary>
Public Class CajaPuntoVentaDTO
    Public Property Id As Integer
    Public Property Codigo As String
    Public Property Descripcion As String
    Public Property AlmacenId As Integer?
    Public Property AlmacenNombre As String
    Public Property MonedaId As Integer?
    Public Property Cobra As Boolean
    Public Property VendeACredito As Boolean
    Public Property UsaBascula As Boolean
    Public Property AceptaDevoluciones As Boolean
    Public Property AceptaCobranzaCxC As Boolean
    Public Property AceptaRemisiones As Boolean
    Public Property PideSurtidor As Boolean
    Public Property AceptaPrecios As Boolean
    Public Property AceptaCompras As Boolean
    Public Property CompraTipo As String = "CE0104"
    Public Property MuestraExistencia As Boolean = True
    Public Property ModoCompacto As Boolean
    Public Property ModoKiosco As Boolean
    Public Property KioscoPidePrecioCosto As Boolean
    Public Property ModoDetalle As Boolean
    Public Property ModoCaptura As String = "AMBOS"
    Public Property ModoRenglones As String = "AGRUPADO"
    Public Property ExigeAutorizacionCambioPrecio As Boolean
    Public Property EfectivoPermitido As Decimal
    Public Property CopiasTicket As Integer
    Public Property Grupo As String = "MOSTRADOR"
    Public Property ImpresoraTickets As String = ""
    Public Property ModoRapido As Boolean
    Public Property SoloEfectivo As Boolean
    Public Property AutoApertura As Boolean
    Public Property FondoFijo As Decimal
    Public Property ModoTickets As String = "SERVIDOR"
    Public Property EquipoTurno As String = "LIBRE"
    Public Property SesionAbiertaId As Long
    Public Property SesionAbiertaUsuario As String
    Public Property TipoDocumentoVenta As String
End Class
