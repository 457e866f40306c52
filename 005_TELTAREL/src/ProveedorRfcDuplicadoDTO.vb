''' <summary>
''' Holds two code-and-name string pairs with no logic, each left as Nothing until assigned.
''' </summary>
Public Class ProveedorRfcDuplicadoDTO
    Public Property ProveedorDuplicadoCodigo As String
    Public Property ProveedorDuplicadoNombre As String
    Public Property ClienteMismoRfcCodigo As String
    Public Property ClienteMismoRfcNombre As String
End Class
