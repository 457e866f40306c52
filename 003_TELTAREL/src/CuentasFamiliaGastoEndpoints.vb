' Request bodies for expense-family data: one carries an optional ledger account id, the other a
' save request whose CuentaEnUtilidad and Activo start as True.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Routing

Namespace TELTAREL
Public Class CuentaFamiliaGastoRequestDTO
    Public Property CuentaContableId As Integer?
End Class

Public Class GuardarFamiliaGastoRequestDTO
    Public Property Id As Integer
    Public Property Codigo As String
    Public Property Nombre As String
    Public Property CuentaEnUtilidad As Boolean = True
    Public Property RequiereEmpleado As Boolean
    Public Property EmpleadoObligatorio As Boolean
    Public Property Activo As Boolean = True
End Class
End Namespace
