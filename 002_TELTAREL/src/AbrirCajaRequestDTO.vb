''' <summary>
''' Plain property bag with no logic; nullable CajaId may stay unset, and Contingencia nests a
''' ContingenciaTurnoDTO.
''' </summary>
Friend Class AbrirCajaRequestDTO
    Public Property SucursalId As Integer
    Public Property UsuarioId As Integer
    Public Property FondoInicial As Decimal
    Public Property Observaciones As String
    Public Property CajaId As Integer?
    Public Property Ficha As String
    Public Property Contingencia As ContingenciaTurnoDTO
End Class
