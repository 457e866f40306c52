''' <summary>
''' Carries one employee row of the calculation: identity and branch, attendance counts, earning and
''' deduction amounts, loans and Neto, and the list of items behind them.
''' </summary>
Public Class PrenominaEmpleadoDTO
    Public Property EmpleadoId As Integer
    Public Property SucursalId As Integer
    Public Property Empleado As String     ' PUEDE IR O NO
    Public Property Numero As String
    Public Property Sucursal As String
    Public Property TipoPago As String
    Public Property SueldoBase As Decimal
    Public Property DiasTrabajados As Integer
    Public Property Faltas As Integer
    Public Property Justificadas As Integer
    Public Property Retardos As Integer
    Public Property Bonos As Decimal
    Public Property Viajes As Decimal
    Public Property DescuentoFaltas As Decimal
    Public Property Deducciones As Decimal
    Public Property Prestamos As Decimal
    Public Property SaldoPrestamos As Decimal
    Public Property Adelantos As Decimal
    Public Property Neto As Decimal
    ''' <summary>
    ''' Tope defaults to an empty string, while the other text fields start as Nothing.
    ''' </summary>
    Public Property Tope As String = ""
    ''' <summary>
    ''' Each row gets its own list, created empty with the instance.
    ''' </summary>
    Public Property Conceptos As New List(Of PrenominaConceptoDTO)

End Class
