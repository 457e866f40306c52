''' <summary>
''' Resultado de SolicitarAutorizacion. Lleva el usuario que autorizo (quien puso la ficha) y la
''' ficha (folio estable del registro).
''' </summary>
Public Class ResultadoAutorizacion
    ''' <summary>
    ''' Name and Ficha are set only when a supervisor authorized through the dialog.
    ''' </summary>
    Public Property Autorizado As Boolean
    Public Property UsuarioAutorizoId As Integer?
    Public Property UsuarioAutorizoNombre As String
    Public Property Ficha As String
End Class
