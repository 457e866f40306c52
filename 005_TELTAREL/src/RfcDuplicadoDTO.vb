''' <summary>
''' One customer and one supplier sharing an RFC. A pair left unassigned stays Nothing.
''' </summary>
Public Class RfcDuplicadoDTO

    ''' <summary>Código del cliente que ya usa el RFC</summary>
    Public Property ClienteDuplicadoCodigo As String

    ''' <summary>Nombre del cliente duplicado</summary>
    Public Property ClienteDuplicadoNombre As String

    ''' <summary>Código del proveedor con mismo RFC</summary>
    Public Property ProveedorMismoRfcCodigo As String

    ''' <summary>Nombre del proveedor con mismo RFC</summary>
    Public Property ProveedorMismoRfcNombre As String

End Class
