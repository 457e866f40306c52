Namespace TELTAREL
''' <summary>
''' SucursalId is 0 when unset; only ConfigId can be Nothing.
''' </summary>
Public Class EmisorSucursalRequestDTO
    Public Property SucursalId As Integer
    ' null = quitar el override (la sucursal vuelve a usar el emisor general).
    Public Property ConfigId As Integer?
End Class
End Namespace
