' Plain request holder whose commission fields are non-nullable Decimals, so unset values read as
' zero.
Namespace TELTAREL
Public Class GuardarComisionCuentaRequestDTO
    Public Property RepositorioId As Integer
    Public Property FormaPagoId As Integer
    Public Property ComisionPorcentaje As Decimal
    Public Property ComisionFija As Decimal
    Public Property ComisionIvaTasa As Decimal
    Public Property UsuarioId As Integer
End Class
End Namespace
