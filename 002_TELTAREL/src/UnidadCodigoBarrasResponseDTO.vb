' Returns a nullable UnidadId with a Decimal CantidadUnidadBase; UnidadId stays Nothing when
' unset.
Imports System

Public Class UnidadCodigoBarrasResponseDTO
    Public Property UnidadId As Integer?
    Public Property CantidadUnidadBase As Decimal
End Class
