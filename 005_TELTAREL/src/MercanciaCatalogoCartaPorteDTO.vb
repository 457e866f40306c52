''' <summary>
''' Catalog goods entry: the descriptive fields of a goods line without quantity or weight, with the
''' same defaults, ClaveUnidad "KGM" included.
''' </summary>
Public Class MercanciaCatalogoCartaPorteDTO
    Public Property Id As Integer
    Public Property ClaveSat As String = ""
    Public Property Descripcion As String = ""
    Public Property ClaveUnidad As String = "KGM"

    Public Property MaterialPeligroso As Boolean
    Public Property ClaveMaterialPeligroso As String = ""

    Public Property Embalaje As String = ""
    Public Property Articulos As String = ""
End Class
