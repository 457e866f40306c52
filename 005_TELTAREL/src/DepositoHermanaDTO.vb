''' <summary>
''' Holds one record's values as plain settable properties with no behavior; string properties start
''' as empty strings rather than Nothing, and Medio starts as "EFECTIVO".
''' </summary>
Public Class DepositoHermanaDTO
    Public Property Id As Long
    Public Property Empresa As String = ""
    Public Property Folio As String = ""
    Public Property Tipo As String = ""
    Public Property Fecha As DateTime
    Public Property Total As Decimal
    Public Property ClienteId As Integer
    Public Property RepositorioId As Integer
    Public Property Repositorio As String = ""
    Public Property Medio As String = "EFECTIVO"
    Public Property OrigenRepositorio As String = ""
    Public Property Motivo As String = ""
End Class
