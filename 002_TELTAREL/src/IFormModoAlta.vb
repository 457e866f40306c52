''' <summary>
''' Extends IFormAltaRapida with ActivarModoAlta, so implementers also expose IdGuardado.
''' </summary>
Public Interface IFormModoAlta
    Inherits IFormAltaRapida

    Sub ActivarModoAlta()
End Interface
