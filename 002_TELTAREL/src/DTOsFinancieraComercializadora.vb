''' <summary>
''' Friend request and response carriers; nullable members (Long?, Integer?) tell an omitted value,
''' Nothing, apart from zero, while plain Integer members default to 0 and lists to Nothing.
''' </summary>
Friend Class RegistrarCobroRequestDTO
    Public Property ClienteId As Integer
    Public Property SucursalId As Integer
    Public Property UsuarioId As Integer
    Public Property Pagos As List(Of PagoDTO)
    Public Property Aplicaciones As List(Of AplicacionDTO)
    ''' <summary>
    ''' Long? accepts values beyond Integer.MaxValue (2147483647); when unset it is Nothing.
    ''' </summary>
    Public Property CajaSesionId As Long?
    Public Property RepositorioFinancieroId As Integer?
    Public Property CuentaContableCxCId As Integer?
    Public Property Contingencia As ContingenciaTurnoDTO
End Class

Friend Class RegistrarPagoProveedorRequestDTO
    Public Property ProveedorId As Integer
    Public Property SucursalId As Integer
    Public Property RepositorioFinancieroId As Integer?
    Public Property UsuarioId As Integer
    Public Property Aplicaciones As List(Of AplicacionDTO)
    Public Property Concepto As String
    Public Property CuentaContableCxPId As Integer?
    Public Property CajaSesionId As Long?
    ''' <summary>
    ''' This uses the same ContingenciaTurnoDTO type as the cobro request and stays Nothing unless
    ''' assigned.
    ''' </summary>
    Public Property Contingencia As ContingenciaTurnoDTO
End Class

Friend Class DesaplicarAplicacionRequestDTO
    ''' <summary>
    ''' Both identifiers are plain Long values, so they read as 0 when omitted.
    ''' </summary>
    Public Property DocumentoAplicacionId As Long
    Public Property DocumentoCargoId As Long
    Public Property UsuarioId As Integer
    Public Property Motivo As String
End Class

Friend Class DecimalResponseDTO
    Public Property Valor As Decimal
End Class
