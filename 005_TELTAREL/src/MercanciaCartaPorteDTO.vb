''' <summary>
''' One goods line of a carta porte, with quantity, kilograms and hazardous-material data;
''' ClaveUnidad defaults to "KGM", other strings to empty and numbers to 0.
''' </summary>
Public Class MercanciaCartaPorteDTO
    Public Property MercanciaId As Integer
    Public Property ClaveSat As String = ""
    Public Property Descripcion As String = ""
    Public Property ClaveUnidad As String = "KGM"
    Public Property Cantidad As Decimal
    Public Property PesoKg As Decimal

    Public Property MaterialPeligroso As Boolean
    Public Property ClaveMaterialPeligroso As String = ""

    Public Property Embalaje As String = ""
    Public Property Articulos As String = ""
End Class
