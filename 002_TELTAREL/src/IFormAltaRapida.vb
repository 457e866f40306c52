''' <summary>
''' Defines one read-only integer property, IdGuardado, for implementing forms to expose.
''' </summary>
Public Interface IFormAltaRapida
    ReadOnly Property IdGuardado As Integer
End Interface
