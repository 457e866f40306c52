''' <summary>
''' Returns one Decimal Saldo, which stays 0 until it is assigned.
''' </summary>
Class SaldoResponseDTO
    Public Property Saldo As Decimal
End Class
