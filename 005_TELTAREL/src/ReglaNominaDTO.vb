''' <summary>
''' Describes a rule as one list of condition lines and one list of action lines. Each instance
''' starts with both lists empty, and both use the same line type.
''' </summary>
Public Class ReglaNominaDTO
    Public Property Id As Integer
    Public Property Nombre As String
    Public Property Descripcion As String = ""
    Public Property Activo As Boolean = True
    Public Property Condiciones As New List(Of ReglaNominaLineaDTO)
    Public Property Acciones As New List(Of ReglaNominaLineaDTO)
End Class

Public Class ReglaNominaLineaDTO
    Public Property Campo As String = ""
    Public Property Operador As String = ""
    Public Property Accion As String = ""
    Public Property Valor As String = ""
    ''' <summary>
    ''' Every line starts with Orden 1, so lines added without setting it all share the same value.
    ''' </summary>
    Public Property Orden As Integer = 1
End Class
