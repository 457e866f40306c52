''' <summary>
''' Defines one read-only integer property, SelectedId, for implementing forms to expose.
''' </summary>
Public Interface IFormBusqueda
    ReadOnly Property SelectedId As Integer
End Interface
