' DTO para el modulo Catalogos > Usuarios.
Public Class SucursalRolDTO
    Public Property SucursalId As Integer
    Public Property Nombre As String
    ''' <summary>
    ''' Asignada marks the branch as assigned to the user. The role flags below are kept for each
    ''' branch row, so the same user can hold a different role in each branch.
    ''' </summary>
    Public Property Asignada As Boolean
    Public Property EsCajero As Boolean
    Public Property EsSupervisorCaja As Boolean
    Public Property EsGerente As Boolean
    ' Empresa a la que pertenece la sucursal (multiempresa). Se llena al leer
    ' para que la UI marque solo las que son de la empresa globalmente elegida.
    Public Property EmpresaId As Integer
End Class
' Acceso a un almacen (empresa-sucursal-almacen) por usuario, multiusuario.
Public Class AlmacenAccesoDTO
    Public Property AlmacenId As Integer
    Public Property Sucursal As String          ' nombre de la sucursal (solo lectura)
    Public Property Nombre As String            ' nombre del almacen (solo lectura)
    Public Property Asignada As Boolean
End Class
' Empleado que se puede ligar al usuario (se propone al seleccionarlo por nombre).
Public Class EmpleadoLigableDTO
    Public Property Id As Integer
    Public Property Descripcion As String = ""
End Class
Public Class CambiarMiPasswordDTO
    ''' <summary>
    ''' Both fields start as an empty string. An omitted value stays "" instead of Nothing.
    ''' </summary>
    Public Property Actual As String = ""
    Public Property Nueva As String = ""
End Class
' La sucursal de toma de pedido (cajero/supervisor caja/gerente) la lleva cada sucursal.
Public Class UsuarioGuardarDTO
    Public Property Id As Integer
    Public Property Nombre As String
    Public Property Usuario As String
    Public Property Password As String
    Public Property Activo As Boolean
    ''' <summary>
    ''' This and the other nullable ids below use Nothing for "no value", which is distinct from 0.
    ''' </summary>
    Public Property SucursalId As Integer?
    ' Solo afecta al capturista de catalogos y al gerente: si es True ve la info
    ' de TODAS las sucursales de la empresa (ignora las asignaciones individuales).
    ' Para cajero/supervisor caja no aplica (su sucursal la define su asignacion).
    Public Property AccesoTodasSucursales As Boolean
    Public Property PerfilId As Integer?
    Public Property EmpleadoId As Integer?
    ''' <summary>
    ''' Sucursales and Almacenes have no initializer and can be Nothing, so callers must check for
    ''' it before iterating.
    ''' </summary>
    Public Property Sucursales As List(Of SucursalRolDTO)
    ' Almacenes a los que tiene acceso el usuario (multiusuario).
    Public Property Almacenes As List(Of AlmacenAccesoDTO)
End Class
