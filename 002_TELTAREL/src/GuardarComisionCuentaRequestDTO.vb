' Sets the commission for one repository and payment form as a Decimal percentage, fixed amount
' and VAT rate, with the acting user.
Imports System

Friend Class GuardarComisionCuentaRequestDTO
    Public Property RepositorioId As Integer
    Public Property FormaPagoId As Integer
    Public Property ComisionPorcentaje As Decimal
    Public Property ComisionFija As Decimal
    Public Property ComisionIvaTasa As Decimal
    Public Property UsuarioId As Integer
End Class
