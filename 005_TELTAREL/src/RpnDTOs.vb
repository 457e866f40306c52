''' <summary>
''' Property bag with no behavior; its string properties start as empty strings rather than Nothing,
''' and Existencia starts at zero.
''' </summary>
Public Class ExistenciaJuntaDTO
    Public Property SucursalClave    As String  = ""
    Public Property Sucursal         As String  = ""
    Public Property Almacen          As String  = ""
    Public Property Articulo         As String  = ""
    Public Property Descripcion      As String  = ""
    Public Property Unidad           As String  = ""
    Public Property Existencia       As Decimal
    ''' <summary>
    ''' Kg, Bultos and UltimoMovimiento are nullable, so a row can hold no value for them, unlike
    ''' Existencia.
    ''' </summary>
    Public Property Kg               As Decimal?
    Public Property Bultos           As Decimal?
    Public Property UltimoMovimiento As DateTime?
End Class

Public Class SerieMesJuntaDTO           ' vta-series-mes
    ''' <summary>
    ''' Periodo is held as text rather than a date, so its format depends on whatever fills it.
    ''' </summary>
    Public Property Periodo   As String  = ""
    Public Property Familia   As String  = ""
    Public Property Documentos As Integer
    Public Property Total      As Decimal
End Class

Public Class VolumenMesJuntaDTO         ' vta-volumen-mes
    Public Property Periodo   As String  = ""
    ''' <summary>
    ''' Unlike ExistenciaJuntaDTO, Kg and Bultos here are not nullable and read as zero when never
    ''' set.
    ''' </summary>
    Public Property Kg        As Decimal
    Public Property Bultos    As Decimal
    Public Property Articulos As Integer
End Class

Public Class ArticuloCompraJuntaDTO    ' com-articulos
    Public Property Articulo      As String   = ""
    Public Property Descripcion   As String   = ""
    Public Property Unidad        As String   = ""
    Public Property Cantidad      As Decimal
    Public Property Importe       As Decimal
    Public Property Kg            As Decimal
    Public Property Bultos        As Decimal
    Public Property Renglones     As Integer
    Public Property PrecioMin     As Decimal
    Public Property PrecioMax     As Decimal
    ''' <summary>
    ''' Only the last price per kg and the last purchase date are nullable; the other numeric values
    ''' default to zero.
    ''' </summary>
    Public Property UltimoPrecioKg As Decimal?
    Public Property UltimaCompra  As DateTime?
End Class

Public Class PrecioMesJuntaDTO         ' com-precio-mes
    Public Property Periodo   As String  = ""
    ''' <summary>
    ''' Cantidad and Importe sit alongside Kg and Bultos, and all four default to zero.
    ''' </summary>
    Public Property Cantidad  As Decimal
    Public Property Kg        As Decimal
    Public Property Bultos    As Decimal
    Public Property Importe   As Decimal
End Class
