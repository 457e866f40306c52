''' <summary>
''' Carries a remote receipt for one SurtidoId as a list of DetalleId and Referenciada pairs,
''' starting empty.
''' </summary>
Public Class LineaRecepcionRemotaDTO
    Public Property DetalleId As Long
    Public Property Referenciada As Decimal
End Class

Public Class RecepcionSurtidoRemotaDTO
    Public Property SurtidoId As Long
    Public Property Lineas As List(Of LineaRecepcionRemotaDTO) = New List(Of LineaRecepcionRemotaDTO)
End Class
