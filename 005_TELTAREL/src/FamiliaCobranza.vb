''' <summary>Con quién entra el PAGO en la cobranza colectiva.</summary>
Public Enum FamiliaCobranza
    ''' <summary>
    ''' The numbers are explicit, so reordering the members leaves their values unchanged.
    ''' </summary>
    Cliente = 0
    Proveedor = 1
End Enum
