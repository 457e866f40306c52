''' <summary>
''' Lists two keyboard modes, Letras and Numeros, which default to zero and one.
''' </summary>
Public Enum ModoTeclado
    Letras
    Numeros
End Enum
