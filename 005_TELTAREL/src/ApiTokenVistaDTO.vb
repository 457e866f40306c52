''' <summary>
''' Fields of TokenInfo without Hash; Nothing in UltimoUsoEn or RevocadoEn means that event has not
''' happened.
''' </summary>
Public Class ApiTokenVistaDTO
    Public Property Id As String = ""
    Public Property Etiqueta As String = ""
    Public Property CreadoEn As DateTime
    Public Property UltimoUsoEn As DateTime?
    Public Property UltimoUsoIp As String = ""
    Public Property RevocadoEn As DateTime?
End Class
