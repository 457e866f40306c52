''' <summary>
''' Holds one form's coverage record: whether it has API, GUI and web versions, and, for each of the
''' 1024x768, 1366x768 and 1920x1080 resolutions, a flag with an optional date and a version, plus
''' screen, review and video fields. Strings start empty, so a new instance has no Nothing text,
''' while dates stay Nothing until set.
''' </summary>
Public Class CoberturaFormularioDTO
    Public Property NombreFormulario As String = ""
    Public Property Descripcion As String = ""
    Public Property Categoria As String = ""
    Public Property TieneApi As Boolean
    Public Property TieneGui As Boolean
    Public Property TieneWeb As Boolean
    Public Property Opt1024x768 As Boolean
    Public Property Opt1366x768 As Boolean
    Public Property Opt1920x1080 As Boolean
    Public Property Opt1024x768En As Date?
    Public Property Opt1366x768En As Date?
    Public Property Opt1920x1080En As Date?
    Public Property Opt1024x768Version As String = ""
    Public Property Opt1366x768Version As String = ""
    Public Property Opt1920x1080Version As String = ""
    Public Property OptPantalla As String = ""
    Public Property OptPorRevisar As Boolean
    Public Property OptVideo As String = ""
    Public Property OptVideoEn As Date?
    Public Property OptVideoVersion As String = ""

End Class
