''' <summary>
''' Sets whether one document type is required for one job position.
''' </summary>
Friend Class FijarRequisitoPuestoRequestDTO
    Public Property PuestoId As Integer
    Public Property DocumentoTipoId As Integer
    Public Property Requerido As Boolean
End Class
