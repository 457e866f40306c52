''' <summary>
''' Carries the coverage flags for one form; the resolution flags are nullable and may arrive as
''' Nothing, unlike the API, GUI and web flags.
''' </summary>
Public Class CoberturaMarcarRequestDTO
    Public Property NombreFormulario As String = ""
    Public Property TieneApi As Boolean
    Public Property TieneGui As Boolean
    Public Property TieneWeb As Boolean
    Public Property Opt1024x768 As Boolean?
    Public Property Opt1366x768 As Boolean?
    Public Property Opt1920x1080 As Boolean?

End Class
