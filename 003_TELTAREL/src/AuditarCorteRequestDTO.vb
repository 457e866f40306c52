' Request and result shapes for auditing a cash cut: counted cash goes in, a difference comes
' back.
Namespace TELTAREL
Public Class AuditarCorteRequestDTO
    Public Property EfectivoContado As Decimal
    Public Property Observaciones As String
End Class
Public Class AuditarCorteResultadoDTO
    Public Property Diferencia As Decimal
End Class
End Namespace
