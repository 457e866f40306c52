''' <summary>
''' Bundles every value for one record as plain settable properties with no checks of its own, where
''' integers, decimals and Booleans default to 0 or False, while GrupoId, ZonaId, MonedaId and
''' CapturarSinImpuestos are nullable so Nothing can mark them as unset rather than being read as
''' zero or False.
''' </summary>
Public Class ProveedorGuardarDTO
    Public Property Id As Integer
    Public Property EmpresaId As Integer
    Public Property Codigo As String
    Public Property Nombre As String
    Public Property Rfc As String
    Public Property Email As String
    Public Property Direccion As String
    Public Property Colonia As String
    Public Property Poblacion As String
    Public Property Estado As String
    Public Property CodigoPostal As String
    Public Property Telefono As String
    Public Property Telefono2 As String
    Public Property Telefono3 As String
    Public Property Agente As String
    Public Property GrupoId As Integer?
    Public Property ZonaId As Integer?
    Public Property MonedaId As Integer?
    Public Property LimiteCredito As Decimal
    Public Property PlazoCreditoDias As Integer
    Public Property Descuento1 As Decimal
    Public Property Descuento2 As Decimal
    Public Property Descuento3 As Decimal
    Public Property BloquearCompra As Boolean
    Public Property Activo As Boolean
    Public Property Curp As String
    Public Property Nacionalidad As String
    Public Property NumeroRegistroIdTrib As String
    Public Property RazonSocial As String
    Public Property CpFiscal As String
    Public Property EsMaquilador As Boolean
    Public Property EsTransportista As Boolean
    Public Property CapturarSinImpuestos As Boolean?
End Class
