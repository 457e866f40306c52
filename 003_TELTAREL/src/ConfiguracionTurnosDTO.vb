' Four plain request classes with public settable properties and no logic, each grouping the
' values for one turn operation, keyed by SucursalId or TurnoId.
Namespace TELTAREL
    Public Class TurnoSacarRequestDTO
        Public Property SucursalId As Integer
        ''' <summary>
        ''' Nullable, so a request may leave ServicioId as Nothing.
        ''' </summary>
        Public Property ServicioId As Integer?
        Public Property Prefijo As String
        Public Property Origen As String
        Public Property Nota As String
    End Class

    Public Class TurnoConfigRequestDTO
        Public Property SucursalId As Integer
        ''' <summary>
        ''' These nullable flags can stay Nothing, which keeps an omitted setting apart from an
        ''' explicit False.
        ''' </summary>
        Public Property Activo As Boolean?
        Public Property ImprimeTicket As Boolean?
        Public Property UnSoloActivoPorPuesto As Boolean?
    End Class

    Public Class TurnoAsignarRequestDTO
        Public Property TurnoId As Long
        Public Property PuestoId As Integer
    End Class

    Public Class TurnoBotonRequestDTO
        Public Property SucursalId As Integer
        Public Property Codigo As String
    End Class
End Namespace
