''' <summary>
''' Bundles a repository id, a Desde–Hasta date range, a DiasDesfase day count, the acting user and
''' account statement lines to match.
''' </summary>
Friend Class EmparejarConciliacionRequestDTO
    Public Property RepositorioId As Integer
    Public Property Desde As Date
    Public Property Hasta As Date
    Public Property DiasDesfase As Integer
    Public Property UsuarioId As Integer
    Public Property Lineas As List(Of LineaEstadoCuentaDTO)
End Class
