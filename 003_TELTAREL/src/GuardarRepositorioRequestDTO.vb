' Holds the data of a save request: integer keys, a few text fields and an active flag, with
' nullable members (Integer? and Boolean?) for values a caller may leave unset.
Namespace TELTAREL
Public Class GuardarRepositorioRequestDTO
    Public Property Id As Integer
    Public Property EmpresaId As Integer
    Public Property SucursalId As Integer?
    Public Property Tipo As String
    Public Property Codigo As String
    Public Property Nombre As String
    Public Property CuentaContableId As Integer?
    Public Property MonedaId As Integer
    Public Property ResponsableUsuarioId As Integer?
    Public Property Activo As Boolean
    Public Property EntregaARepositorioId As Integer?
    Public Property EntregaAProveedorId As Integer?
    Public Property SoloResponsableSaca As Boolean?
End Class
End Namespace
