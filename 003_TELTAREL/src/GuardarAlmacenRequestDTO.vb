Namespace TELTAREL
Public Class GuardarAlmacenRequestDTO
    Public Property Id As Integer
    Public Property SucursalId As Integer?      ' Requerido al crear (el alta elige la sucursal)
    Public Property Codigo As String
    Public Property Nombre As String
    Public Property Tipo As String
    Public Property ResponsableUsuarioId As Integer?   ' FK a sis_usuarios (responsable del almacen)
    Public Property Activo As Boolean
    ''' <summary>
    ''' The /api/catalogos/tabla listing sorts cat_almacenes by this first, ahead of nombre or
    ''' codigo.
    ''' </summary>
    Public Property Orden As Integer?           ' Posicion en el recorrido de picking
End Class
End Namespace
