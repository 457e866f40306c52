' Declares two request bodies: one pairs EmpresaId with a PromocionInfo, the other pairs
' PromocionId with a CondicionPromocionInfo.
Namespace TELTAREL

#Region "Request DTOs"

' Promociones
Public Class GuardarPromocionRequestDTO
    Public Property EmpresaId As Integer
    Public Property Promocion As PromocionInfo
End Class

' Condiciones de promoción
Public Class GuardarCondicionPromocionRequestDTO
    Public Property PromocionId As Integer
    Public Property Condicion As CondicionPromocionInfo
End Class

#End Region

End Namespace
