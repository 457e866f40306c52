' Plain request holder with only auto-properties, and no validation or logic.
Namespace TELTAREL
Public Class EmparejarConciliacionRequestDTO
    Public Property RepositorioId As Integer
    Public Property Desde As Date
    Public Property Hasta As Date
    Public Property DiasDesfase As Integer
    Public Property UsuarioId As Integer
    ''' <summary>
    ''' Stays Nothing until a caller assigns a list.
    ''' </summary>
    Public Property Lineas As List(Of LineaEstadoCuentaDTO)
End Class
End Namespace
