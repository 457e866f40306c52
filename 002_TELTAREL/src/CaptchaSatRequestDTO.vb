''' <summary>
''' Pairs a Token string with a Captcha string; holds no logic.
''' </summary>
Friend Class CaptchaSatRequestDTO
    Public Property Token As String
    Public Property Captcha As String
End Class
