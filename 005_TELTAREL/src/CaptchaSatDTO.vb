''' <summary>DTO para el flujo del captcha del SAT.</summary>
Public Class CaptchaSatDTO
    Public Property Token As String
    Public Property ImagenBase64 As String
    Public Property Rfc As String
    Public Property Nombre As String
    Public Property Cp As String
    Public Property CpDelDomicilio As Boolean
End Class

''' <summary>
''' Result of one captcha attempt: whether the captcha was rejected, an image in Base64, whether
''' validation succeeded, and a message for the user.
''' </summary>
Public Class ResultadoCaptchaSatDTO
    Public Property CaptchaIncorrecto As Boolean
    Public Property ImagenBase64 As String
    Public Property Validado As Boolean
    Public Property Mensaje As String
End Class
