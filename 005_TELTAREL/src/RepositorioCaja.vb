' Holds two data carriers with no behaviour: one mirrors a financial repository row, with an
' optional branch and ledger account, and one reports a general cash box lookup's outcome, balance
' and message.
Imports Npgsql

#Region "DTOs"

Public Class RepositorioFinancieroDTO
    Public Property Id As Integer
    Public Property EmpresaId As Integer
    Public Property SucursalId As Integer?
    Public Property Tipo As String
    Public Property Codigo As String
    Public Property Nombre As String
    Public Property CuentaContableId As Integer?
    Public Property SaldoActual As Decimal
End Class

Public Class CajaGeneralDTO
    Public Property Encontrada As Boolean
    Public Property RepositorioId As Integer
    ''' <summary>
    ''' Nombre and Mensaje start as empty strings, not Nothing, so a result that is never filled in
    ''' still returns strings.
    ''' </summary>
    Public Property Nombre As String = ""
    Public Property Saldo As Decimal
    Public Property Mensaje As String = ""
End Class

#End Region
