''' <summary>
''' Holds the values for saving a document number series: branch, document type, optional register,
''' serie text, last number and active flag.
''' </summary>
Public Class SerieFolioGuardarDTO
    Public Property Id As Integer ' 0 = nuevo
    Public Property SucursalId As Integer
    Public Property TipoDocumentoId As Integer
    Public Property CajaId As Integer? ' serie de caja (opcional)
    Public Property Serie As String
    Public Property UltimoFolio As Long
    Public Property Activo As Boolean
End Class
