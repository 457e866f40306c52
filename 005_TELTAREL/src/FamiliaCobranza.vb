''' <summary>Con quién entra el PAGO en la cobranza colectiva.</summary>
Public Enum FamiliaCobranza
    ''' <summary>
    ''' The numbers are explicit, so reordering the members leaves their values unchanged.
    ''' </summary>
    Cliente = 0
    Proveedor = 1
    ' Other names the screens use for the same two families.
    CuentasPorCobrar = 0
    CXC = 0
    ClienteCobro = 0
    Normal = 0
    CuentasPorPagar = 1
    Cuentaporpagar = 1
    ProveedorPago = 1
End Enum
