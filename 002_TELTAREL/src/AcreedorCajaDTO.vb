''' <summary>
''' Public holder pairing an integer ProveedorId with a Nombre string.
''' </summary>
Public Class AcreedorCajaDTO
    Public Property ProveedorId As Integer
    Public Property Nombre As String
End Class
