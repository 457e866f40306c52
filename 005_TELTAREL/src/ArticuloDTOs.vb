''' <summary>
''' Holds article data in plain auto-implemented properties with no validation or behaviour, so any
''' checks rest with the code that fills or reads these objects. ArticuloGuardarDTO gathers every
''' article field in one object, ClavesSatArticuloDTO carries only the two Sat key strings, and
''' ClavesSatArticuloResultadoDTO pairs Antes and Despues values of those keys for one article.
''' Members left unset keep language defaults: Nothing for strings and nullable values, 0 for
''' Integer and Decimal, and False for Boolean.
''' </summary>
Public Class ArticuloGuardarDTO
    Public Property Id As Integer
    Public Property EmpresaId As Integer

    Public Property Codigo As String
    Public Property Descripcion As String
    Public Property NombreCorto As String
    Public Property CodigoBarras As String

    ''' <summary>
    ''' These references are nullable, so an absent link is Nothing and stays distinct from an id of
    ''' 0.
    ''' </summary>
    Public Property LineaId As Integer?
    Public Property GrupoId As Integer?
    Public Property MarcaId As Integer?
    Public Property ProveedorId As Integer?

    Public Property UnidadBaseId As Integer?
    Public Property UnidadAlternaId As Integer?
    ''' <summary>
    ''' This is not nullable, so it reads 0 rather than Nothing when never assigned.
    ''' </summary>
    Public Property FactorConversion As Decimal

    Public Property MonedaVentaId As Integer?
    Public Property MonedaCompraId As Integer?

    Public Property ImpuestoId As Integer?
    Public Property Impuesto2Id As Integer?
    Public Property Impuesto3Id As Integer?
    Public Property Impuesto4Id As Integer?
    Public Property Impuesto5Id As Integer?

    Public Property CostoUltimo As Decimal
    Public Property CostoPromedio As Decimal

    Public Property Precio1 As Decimal
    Public Property Precio2 As Decimal
    Public Property Precio3 As Decimal
    Public Property Precio4 As Decimal
    Public Property Precio5 As Decimal

    Public Property InventarioMinimo As Decimal
    Public Property InventarioReorden As Decimal
    Public Property InventarioMaximo As Decimal

    Public Property AltoCm As Decimal
    Public Property AnchoCm As Decimal
    Public Property FondoCm As Decimal
    Public Property Peso As Decimal

    Public Property TipoProducto As String

    Public Property ControlaSerie As Boolean
    Public Property ControlaLote As Boolean
    Public Property TieneVidaUtil As Boolean
    ''' <summary>
    ''' This is nullable, so an unset value is Nothing even when TieneVidaUtil is True, and nothing
    ''' here ties the two together.
    ''' </summary>
    Public Property VidaUtilValor As Decimal?
    Public Property VidaUtilUnidad As String
    Public Property PermiteExistenciaNegativa As Boolean
    ''' <summary>
    ''' This is the only member with an initializer, so a new instance allows fractions while every
    ''' other Boolean starts False.
    ''' </summary>
    Public Property PermiteFraccion As Boolean = True
    Public Property ProducirAlVender As Boolean
    Public Property VentaMinima As Decimal
    Public Property VentaMinimaImporte As Decimal
    Public Property Activo As Boolean
    Public Property UsaBascula As Boolean

    Public Property ClaveProdServSat As String
    Public Property ClaveUnidadSat As String
    Public Property ClaveUnidadSatSecundaria As String
    Public Property IvaExento As Boolean
    Public Property ObjetoImpuesto As String
    Public Property MaterialPeligroso As Boolean

    ' ComercioExterior / AduanaMex
    Public Property FraccionArancelaria As String
    Public Property PaisOrigen As String
    Public Property DescripcionPaisOrigen As String
    Public Property EsImportado As Boolean
    Public Property PorcentajeDta As Decimal
End Class

Public Class ClavesSatArticuloDTO

    Public Property ClaveProdServSat As String
    Public Property ClaveUnidadSat As String

End Class

Public Class ClavesSatArticuloResultadoDTO
    ''' <summary>
    ''' The article that the Antes and Despues pairs below belong to.
    ''' </summary>
    Public Property ArticuloId As Integer
    Public Property Codigo As String

    Public Property ClaveProdServAntes As String
    Public Property ClaveProdServDespues As String

    Public Property ClaveUnidadAntes As String
    Public Property ClaveUnidadDespues As String

End Class
