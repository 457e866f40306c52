' Carries a company id, a promotion context and the cart lines to evaluate.
Imports System.Collections.Generic

Friend Class EvaluarPromocionesRequestDTO
    Public Property EmpresaId As Integer
    Public Property Contexto As ContextoPromocionDTO
    Public Property Lineas As List(Of LineaCarritoPromoDTO)
End Class
