Public Class ContextoSesion
    Public Property UsuarioActualID As Integer = 0
    Public Property NombreUsuarioActual As String = ""
    Public Property LoginActual As String = ""
    Public Property FormularioActual As String = ""
    Public Property TerminalActual As String = ""
    Public Property EquipoActual As String = ""
    Public Property IpActual As String = ""
    Public Property TokenServidor As String = ""
    ''' <summary>
    ''' Keys compare ordinal and case-insensitive, so "Ventas" and "VENTAS" are the same entry, and
    ''' a second add with different casing collides.
    ''' </summary>
    Public Property Permisos As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>Módulos contratados/licenciados por la empresa.</summary>
    Public Property ModulosLicenciados As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Three states: Nothing is distinct from False, so check HasValue rather than treating Nothing
    ''' as False.
    ''' </summary>
    Public Property CajaPermiteVerCosto As Boolean?
    Public Property AccesoTodasSucursales As Boolean = False
    Public Property SucursalesPermitidas As New List(Of Integer)
    Public Property SucursalPrincipalID As Integer = 0
    Public Property SucursalesDeEmpresaActiva As New List(Of Integer)
    Public Property AlmacenesDeEmpresaActiva As New List(Of Integer)
    ''' <summary>
    ''' Almacenes permitidos para el usuario — subconjunto de AlmacenesDeEmpresaActiva
    ''' que el usuario puede seleccionar o gestionar (según su perfil).
    ''' </summary>
    Public Property AlmacenesPermitidos As New List(Of Integer)
    ''' <summary>
    ''' Nothing means no profile has been set, not profile 0.
    ''' </summary>
    Public Property PerfilId As Integer?
    Public Property PantallaInicio As String = "PRINCIPAL"
    ''' <summary>True si el usuario tiene acceso a formularios de integración.</summary>
    Public Property EsIntegracion As Boolean = False
    ''' <summary>True si el usuario posee el perfil de Administrador.</summary>
    Public Property EsAdministradorPerfil As Boolean = False
    ''' <summary>
    ''' Id de la empresa activa seleccionada en la sesión.
    ''' </summary>
    Public Property EmpresaActivaId As Integer = 1
    ''' <summary>
    ''' Shallow copy: strings and numbers are copied, but Permisos, ModulosLicenciados and the
    ''' branch and warehouse lists stay shared with the original, so adding to or removing from them
    ''' in the copy also changes the original session.
    ''' </summary>
    Public Function Copia() As ContextoSesion
        Return DirectCast(MemberwiseClone(), ContextoSesion)
    End Function
    ''' <summary>Nombre de la empresa activa.</summary>
    Public Property EmpresaActivaNombre As String = ""
    ''' <summary>Nombre de la sucursal principal del usuario.</summary>
    Public Property SucursalPrincipalNombre As String = ""
    ''' <summary>Base de datos de la instalación activa.</summary>
    Public Property InstalacionBaseDatos As String = ""
    ''' <summary>Esquema de la instalación activa.</summary>
    Public Property InstalacionEsquema As String = ""
    ''' <summary>Esquema de la BD de la empresa activa.</summary>
    Public Property EsquemaEmpresa As String = ""
    ''' <summary>Nombre del puesto (cat_puestos) del usuario de la sesion.</summary>
    Public Property Puesto As String = ""
End Class
