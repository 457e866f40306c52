''' <summary>
''' Holds an article's code, description and last cost, plus its base and alternate units (each as
''' id and code) and the conversion factor between them.
''' </summary>
Public Class ArticuloParaCompraDTO
    Public Property Codigo As String
    Public Property Descripcion As String
    Public Property CostoUltimo As Decimal
    Public Property UnidadBaseId As Integer
    Public Property UnidadBaseCodigo As String
    Public Property UnidadAltId As Integer
    Public Property UnidadAltCodigo As String
    Public Property FactorConversion As Decimal
End Class
