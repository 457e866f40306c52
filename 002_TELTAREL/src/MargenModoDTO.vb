''' <summary>DTO para el modo de cálculo de margen del usuario.</summary>
Friend Class MargenModoDTO
    ''' <summary>
    ''' Free text; stays Nothing when the payload omits it.
    ''' </summary>
    Public Property Modo As String
End Class
