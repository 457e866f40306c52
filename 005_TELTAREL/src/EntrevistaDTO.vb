''' <summary>
''' Holds one interview record as plain properties with no behaviour. Text fields start as empty
''' strings rather than Nothing, Activo starts as True, and the nullable VacanteId, SucursalId,
''' ExpectativaSalarial and EmpleadoId may stay Nothing when unset.
''' </summary>
Public Class RhEntrevistaDTO
    Public Property Id As Integer
    Public Property VacanteId As Integer?
    Public Property PuestoId As Integer
    Public Property PuestoNombre As String = ""
    Public Property SucursalId As Integer?
    Public Property SucursalNombre As String = ""
    Public Property Candidato As String = ""
    Public Property Telefono As String = ""
    Public Property Residencia As String = ""
    Public Property Escolaridad As String = ""
    Public Property ExpectativaSalarial As Decimal?
    Public Property Fecha As Date
    Public Property Entrevistador As String = ""
    Public Property Estado As String = ""
    Public Property Recomendacion As String = ""
    Public Property Observaciones As String = ""
    Public Property ArchivoNombre As String = ""
    Public Property ArchivoBytes As Integer
    Public Property EmpleadoId As Integer?
    Public Property Activo As Boolean = True
End Class

''' <summary>
''' Carries a file as a name plus its content as Base64 text, so callers must decode ContenidoBase64
''' to get the raw bytes.
''' </summary>
Public Class ArchivoEntrevistaDTO
    Public Property Nombre As String = ""
    Public Property ContenidoBase64 As String = ""
End Class
