' Carries range price lines for one article at one branch, plus a flag allowing prices below cost.
Imports System.Collections.Generic

Friend Class GuardarPreciosRangoRequestDTO
    Public Property ArticuloId As Integer
    Public Property SucursalId As Integer
    Public Property Lineas As List(Of LineaPrecioRangoInfo)
    Public Property PermitirBajoCosto As Boolean
End Class
