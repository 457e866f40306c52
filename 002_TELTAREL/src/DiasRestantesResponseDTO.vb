''' <summary>
''' Returns a single Decimal DiasSinAplicar, which can hold fractional day counts.
''' </summary>
Class DiasRestantesResponseDTO
    Public Property DiasSinAplicar As Decimal
End Class
