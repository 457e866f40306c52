''' <summary>
''' Flat save payload; every field from PosOcultarSinExistencia down is nullable, so each can be
''' Nothing, which is distinct from False or zero.
''' </summary>
Class GuardarSucursalRequestDTO
    Property Id As Integer
    Property Nombre As String
    Property Domicilio As String
    Property Telefono As String
    Property Activo As Boolean
    Property CodigoPostal As String
    Property PosOcultarSinExistencia As Boolean?
    Property BloquearVentaBajoCosto As Boolean?
    Property RedondearTotal As Boolean?
    Property RedondeoPaso As Decimal?
    Property FaltantePermitidoActivo As Boolean?
    Property FaltantePermitido As Decimal?
    Property ValeDevolucionDias As Integer?
End Class
