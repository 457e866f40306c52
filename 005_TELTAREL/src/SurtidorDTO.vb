''' <summary>
''' Unidad surtidora (gasolina / combustible). Puede estar asignada a una
''' sucursal o dar acceso a todas las sucursales.
''' </summary>
Public Class SurtidorDTO
    Public Property Id As Integer
    Public Property Codigo As String = ""
    Public Property Nombre As String = ""
    ''' <summary>
    ''' Nothing means no branch is assigned.
    ''' </summary>
    Public Property SucursalId As Integer?
    Public Property SucursalNombre As String = ""
    ''' <summary>
    ''' New dispensers default to active and open to all branches.
    ''' </summary>
    Public Property AccesoTodasSucursales As Boolean = True
    Public Property Activo As Boolean = True
End Class
