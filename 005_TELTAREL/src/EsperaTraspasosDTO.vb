''' <summary>
''' Plain data carriers for transfer notices, grouped into a list under one generation number.
''' </summary>
Public Class AvisoTraspasoDTO
    Public Property Id As Long
    ''' <summary>
    ''' Strings start empty rather than Nothing.
    ''' </summary>
    Public Property Clase As String = ""
    Public Property Folio As String = ""
    Public Property Sucursal As String = ""
    Public Property Renglones As Integer
    Public Property Fecha As Date
End Class

Public Class EsperaTraspasosDTO
    Public Property Generacion As Long
    Public Property Avisos As New List(Of AvisoTraspasoDTO)
End Class
