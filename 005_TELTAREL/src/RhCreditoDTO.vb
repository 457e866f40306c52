''' <summary>
''' A discount credit of an employee (INFONAVIT, FONACOT...) as the client sends it to be saved.
''' </summary>
Public Class RhCreditoDTO
    Public Property Id As Integer
    Public Property EmpleadoId As Integer
    Public Property Tipo As String
    Public Property NumeroCredito As String
    Public Property TipoDescuento As String
    Public Property ValorDescuento As Decimal
    Public Property SaldoInicial As Decimal
    Public Property FechaInicio As Date
    Public Property FechaFin As Date?
    Public Property Activo As Boolean = True
    Public Property Observaciones As String
End Class
