''' <summary>
''' Article summary holding only its last cost and a useful-life flag.
''' </summary>
Public Class ArticuloResumenDTO
    Public Property CostoUltimo As Decimal
    Public Property TieneVidaUtil As Boolean
End Class
