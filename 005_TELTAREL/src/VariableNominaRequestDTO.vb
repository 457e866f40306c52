''' <summary>Alta o cambio de una variable de nomina (cliente y servidor).</summary>
Public Class VariableNominaRequestDTO
    Public Property Id As Integer
    Public Property Nombre As String
    Public Property Descripcion As String
    Public Property TipoDato As String
    Public Property Origen As String
    Public Property Activo As Boolean
End Class
