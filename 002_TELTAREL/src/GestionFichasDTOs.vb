''' <summary>Respuesta para endpoints que devuelven solo un ID (duplicar y save-receta retornan el Id creado/existente).</summary>
Friend Class IdResponseDTO
    Public Property Id As Integer
End Class

Friend Class BorrarRecetaRespuestaDTO
    ''' <summary>
    ''' Two separate counters; a total needs both added together.
    ''' </summary>
    Public Property Borradas As Integer
    Public Property DadasDeBaja As Integer
    Public Property Mensaje As String
End Class
