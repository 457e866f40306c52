''' <summary>
''' Holds one client's full record as settable properties with no validation, combining contact,
''' credit, sales-control and fiscal fields.
''' </summary>
Public Class ClienteGuardarDTO
    Public Property Id As Integer
    Public Property EmpresaId As Integer
    Public Property Codigo As String
    Public Property Nombre As String
    Public Property Rfc As String
    Public Property Curp As String
    Public Property Email As String
    Public Property Direccion As String
    Public Property Colonia As String
    Public Property Poblacion As String
    Public Property Estado As String
    Public Property CodigoPostal As String
    Public Property Telefono As String
    Public Property Telefono2 As String
    ''' <summary>
    ''' These four links are nullable, so Nothing can mark an unset value, while Id and EmpresaId
    ''' default to 0.
    ''' </summary>
    Public Property GrupoId As Integer?
    Public Property ZonaId As Integer?
    Public Property ListaPrecioId As Integer?
    Public Property VendedorId As Integer?
    ''' <summary>
    ''' Unset Decimal and Boolean fields read as 0 and False, so an unassigned Activo is False.
    ''' </summary>
    Public Property LimiteCredito As Decimal
    Public Property PlazoCreditoDias As Integer
    Public Property LimitePagoEfectivo As Decimal
    Public Property FacturarTickets As Boolean
    Public Property BloquearVenta As Boolean
    Public Property Activo As Boolean
    ''' <summary>
    ''' These fiscal fields match ClienteDatosFiscalesDTO in name and type.
    ''' </summary>
    Public Property RazonSocial As String
    Public Property RegimenFiscal As String
    Public Property CpFiscal As String
    Public Property UsoCfdiDefault As String
    Public Property FormaPagoDefault As String
    Public Property CuentaPagoDefault As String
    Public Property EsExtranjero As Boolean
    Public Property PaisResidencia As String
    Public Property FormatoFactura As String
End Class
