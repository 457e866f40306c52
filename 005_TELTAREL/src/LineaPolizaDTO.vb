''' <summary>
''' Data holder for one line: account id, Cargo, Abono and Concepto.
''' </summary>
Public Class LineaPolizaDTO
    Public Property CuentaContableId As Integer
    Public Property Cargo As Decimal
    Public Property Abono As Decimal
    Public Property Concepto As String
End Class
