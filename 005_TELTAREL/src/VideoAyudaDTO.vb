''' <summary>
''' Describes one help video by permission, module, feature and process, with separate PC and phone
''' URLs, an optional date and a version.
''' </summary>
Public Class VideoAyudaDTO
    Public Property Permiso As String = ""
    Public Property Modulo As String = ""
    Public Property Funcionalidad As String = ""
    Public Property Proceso As String = ""
    Public Property UrlPc As String = ""
    Public Property UrlCelular As String = ""
    Public Property Fecha As Date?
    Public Property Version As String = ""

End Class
