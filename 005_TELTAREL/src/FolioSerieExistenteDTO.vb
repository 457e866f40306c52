Public Class FolioSerieExistenteDTO
    Public Property Id As Integer?  ' Nothing = no existe
    ''' <summary>
    ''' Long, same type as the folio Formatear pads to eight digits.
    ''' </summary>
    Public Property UltimoFolio As Long
End Class
