''' <summary>
''' Defines a selected key and its description, both read-only strings.
''' </summary>
Public Interface IFormBusquedaClave
    ReadOnly Property SelectedClave As String
    ReadOnly Property SelectedDescripcion As String
End Interface
