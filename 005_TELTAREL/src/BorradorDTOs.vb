''' <summary>Respuesta con el id de un borrador recien creado o actualizado.</summary>
Public Class BorradorIdResponseDTO
    ''' <summary>
    ''' May differ from the requested Id when Guardar had to insert a new row.
    ''' </summary>
    Public Property Id As Long
End Class

''' <summary>Request de las operaciones sobre un borrador existente (por id).</summary>
Public Class BorradorAccionRequestDTO
    Public Property Id As Long
    Public Property DocumentoId As Long
End Class
