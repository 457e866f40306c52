''' <summary>
''' Carries an Estado string and a Comentario string, with no checks on either.
''' </summary>
Class ResolverAutorizacionRequestDTO
    Public Property Estado As String
    Public Property Comentario As String
End Class
