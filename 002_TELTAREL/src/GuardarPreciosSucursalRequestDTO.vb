' Pairs one article id with a list of per-branch price lines.
Imports System.Collections.Generic

Friend Class GuardarPreciosSucursalRequestDTO
    Public Property ArticuloId As Integer
    Public Property Lineas As List(Of LineaPrecioSucursalInfo)
End Class
