Namespace TELTAREL
''' <summary>Solicitud de eliminación fisica o baja logica generica.</summary>
Public Class EliminarOBajaRequestDTO
    Public Property Tabla As String
    Public Property Id As Integer
    Public Property FiltroEmpresa As String  ' si la tabla tiene empresa_id

End Class

''' <summary>Solicitud de desactivacion en lote.</summary>
Public Class DesactivarLoteRequestDTO
    ''' <summary>
    ''' Carries the same table and company-filter fields as EliminarOBajaRequestDTO, but a list of
    ''' ids instead of one.
    ''' </summary>
    Public Property Tabla As String
    Public Property Ids As List(Of Integer)
    Public Property FiltroEmpresa As String

End Class

''' <summary>Respuesta generica con un valor booleano.</summary>
Public Class BooleanResponseDTO
    Public Property Valor As Boolean
End Class

End Namespace
