''' <summary>Contadores de la revisión (uno por tipo de problema).</summary>
Public Class RevisionUnidadesResumenDTO
    Public Property FactorDistinto As Integer
    Public Property UnidadDelProducto As Integer
    Public Property UnidadesMezcladas As Integer
    Public Property FactorEnSuUnidad As Integer
End Class

''' <summary>
''' Opcion is trimmed and upper-cased before use. Any value other than PRESENTACION or ALTERNA,
''' including null, is rejected.
''' </summary>
Public Class CorregirFactorUnidadRequestDTO
    Public Property ArticuloId As Integer
    Public Property PresentacionId As Integer
    ''' <summary>PRESENTACION = el bulto toma el factor del artículo; ALTERNA = el artículo toma el factor del bulto.</summary>
    Public Property Opcion As String
End Class
