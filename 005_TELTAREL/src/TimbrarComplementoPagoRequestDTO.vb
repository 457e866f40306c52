''' <summary>
''' Carries a Long DocumentoCobroId and an Integer user identifier, and unlike the other holders
''' sits outside any Namespace block.
''' </summary>
Public Class TimbrarComplementoPagoRequestDTO
    Public Property DocumentoCobroId As Long
    Public Property UsuarioId As Integer
End Class
