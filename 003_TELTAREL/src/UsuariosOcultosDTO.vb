' Carries a single integer Total, which is zero until set.
Namespace TELTAREL
Public Class UsuariosOcultosDTO
    Public Property Total As Integer
End Class
End Namespace
