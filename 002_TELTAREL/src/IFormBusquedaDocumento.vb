''' <summary>
''' Defines a selected document identifier as a read-only Long, not Integer.
''' </summary>
Public Interface IFormBusquedaDocumento
    ReadOnly Property SelectedDocumentoId As Long
End Interface
