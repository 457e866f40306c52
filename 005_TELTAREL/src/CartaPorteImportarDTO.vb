Public Class RastroCartaPorteDTO
    Public Property Fecha As DateTime
    Public Property Usuario As String = ""
    Public Property Que As String = ""
    Public Property Para As String = ""
    ''' <summary>
    ''' Defaults to True, so an entry counts as successful unless set otherwise.
    ''' </summary>
    Public Property Exito As Boolean = True
    Public Property Detalle As String = ""
End Class

' Resultado de parsear un XML: nombre original, contenido y si está cancelado
Public Class ArchivoXmlDTO
    Public Property Nombre As String = ""
    Public Property Contenido As String = ""
    Public Property Cancelado As Boolean
End Class

' Resultado de la importación de Cartas Porte
Public Class ResultadoImportacionCartaPorteDTO
    Public Property Nuevas As Integer
    Public Property Repetidas As Integer
    Public Property SinCartaPorte As Integer
    Public Property LigadasAEmbarque As Integer
    ''' <summary>
    ''' Starts as an empty list, so errors can be added without creating it first.
    ''' </summary>
    Public Property Errores As New List(Of String)
End Class
