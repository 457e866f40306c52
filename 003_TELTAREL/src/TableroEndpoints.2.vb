Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
''' <summary>
''' Contexto inicial de la Web PRO (el encabezado de la SPA): empresa, sucursal,
''' licencia, casillas decididas.
''' </summary>
Public Class ContextoWebDTO
    ''' <summary>
    ''' These initial values are what the client receives whenever the licence lookup below throws.
    ''' </summary>
    Public Property Licencia As String = "ACTIVO"
    Public Property LicenciaMotivo As String = ""
    Public Property LicenciaDias As Integer
    'Texto del candado (BLOQUEAR o AVISO): qué hacer con "Suspendido".
    Public Property LicenciaCandado As String = "AVISO"
    Public Property Empresa As String = ""
    Public Property Casillas As New Dictionary(Of String, Boolean)
    'Identidad de la instalación, para el encabezado (empresa/sucursal).
    Public Property Sucursal As String = ""
    'Número de sucursal.
    Public Property SucursalId As Integer
    'Para el encabezado (Nombre del Usuario).
    Public Property Usuario As String = ""
    'Para el pie (versión).
    Public Property Version As String = ""
    'Si la base respondió con el contexto; si no, PRO arranca pidiendo la conexión.
    Public Property BdAlcanzable As Boolean = True
    'Formato de la instalación (FormatoPos.DecimalesGeneral y FormatoPos.FormatoFecha);
    'defaults por si la base no responde.
    Public Property Decimales As Integer = 2
    Public Property FormatoFecha As String = "dd/MM/yyyy"
    'Si el usuario tiene perfil de administrador.
    Public Property EsAdministrador As Boolean
    'Último aterrizaje del usuario, para que reabra donde se quedó:
    '"PRINCIPAL" o el tag del menú-raíz de la PRO.
    Public Property PantallaInicio As String = "PRINCIPAL"
    'Si el usuario tiene el permiso de venta del POS (posVenta).
    Public Property PuedeVender As Boolean
    'Categorías con módulos visibles en el menú y avisos del sistema.
    Public Property Categorias As New List(Of String)
    Public Property Avisos As New List(Of String)
End Class

''' <summary>
''' Start-up context and dashboard endpoints. Every route first rejects requests with no logged-in
''' user (UsuarioActualID = 0).
''' </summary>
Public Module TableroEndpoints
    Public Sub Mapear(app As WebApplication)
        app.MapGet("/api/sistema/contexto-web",
                   Function()
                       ' UsuarioActualID 0 means no logged-in user. The check runs before any
                       ' database access.
                       If Sesion.UsuarioActualID = 0 Then Return Results.Unauthorized()
                       Dim w As New ContextoWebDTO() With {
                           .Usuario = Sesion.Actual.NombreUsuarioActual,
                           .Version = "3.637",
                           .EsAdministrador = Sesion.EsAdministradorPerfil,
                           .PantallaInicio = If(String.IsNullOrWhiteSpace(Sesion.PantallaInicio), "PRINCIPAL", Sesion.PantallaInicio.ToUpperInvariant()),
                           .PuedeVender = Sesion.TienePermiso("posVenta"),
                           .SucursalId = Sesion.SucursalPrincipalID}
                       ' Each lookup has its own Try, so one failing source leaves the rest of the
                       ' context intact. Only a failure here sets BdAlcanzable to False.
                       Try
                           Dim id = SincronizacionPos.IdentidadDeLaInstalacion()
                           w.Empresa = id.Empresa
                           w.Sucursal = id.Sucursal
                       Catch
                           'si no responde la base, la pro arranca pidiendo la conexión
                           w.BdAlcanzable = False
                       End Try
                       ' On failure the defaults stay: 2 decimals and "dd/MM/yyyy".
                       Try
                           w.Decimales = FormatoPos.DecimalesGeneral
                           w.FormatoFecha = FormatoPos.FormatoFecha
                       Catch
                           'si no responde la base, quedan los defaults
                       End Try
                       ' If this throws, the client sees Licencia "ACTIVO", LicenciaCandado
                       ' "AVISO", LicenciaDias 0 and an empty reason.
                       Try
                           Dim e = LicenciaEstadoPos.EstadoDelSistema()
                           w.Licencia = e.Estado
                           w.LicenciaMotivo = e.Motivo
                           w.LicenciaDias = e.Dias
                           'el modo del candado decide qué hacer con "Suspendido": bloquear o solo avisar
                           w.LicenciaCandado = LicenciaEstadoPos.ModoCandado()
                       Catch
                       End Try
                       ' Categorias, Avisos and Casillas stay empty when their lookups throw, so
                       ' the client still gets a usable menu frame.
                       Try
                           w.Categorias = ModulosPorCategoria.CategoriasDisponibles()
                       Catch
                       End Try
                       Try
                           w.Avisos = AvisosSistemaPos.Obtener()
                       Catch
                       End Try
                       Try
                           w.Casillas = CasillasInicialesPos.ValoresDecididos()
                       Catch
                       End Try
                       Return Results.Ok(w)
                   End Function)

        'Tablero: resumen del período (7 días si no se indica).
        app.MapGet("/api/tablero",
                   Function(dias As Integer?)
                       If Sesion.UsuarioActualID = 0 Then Return Results.Unauthorized()
                       Try
                           ' A missing dias means 7. The value is not range-checked here, so zero
                           ' or negative values reach TableroPos as sent.
                           Return Results.Ok(TableroPos.Obtener(If(dias, 7)))
                       Catch ex As Exception
                           Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                       End Try
                   End Function)

        'Detalle de un día de un origen (hoy si no se indica la fecha).
        app.MapGet("/api/tablero/dia",
                   Function(fecha As Date?, origen As String)
                       If Sesion.UsuarioActualID = 0 Then Return Results.Unauthorized()
                       Try
                           ' A missing fecha means the server's current local date. origen is
                           ' passed on even when it is absent.
                           Return Results.Ok(TableroPos.DetalleDia(If(fecha, Date.Today), origen))
                       Catch ex As Exception
                           Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                       End Try
                   End Function)

        app.MapGet("/api/tablero/bajo-minimo",
                   Function()
                       If Sesion.UsuarioActualID = 0 Then Return Results.Unauthorized()
                       'Si no tiene acceso al catálogo de artículos, no ve ni el conteo
                       'ni el detalle: la alerta se queda fuera, como si no existiera.
                       Dim bloqueo = PermisosApi.Denegado("posArticulos")
                       If bloqueo IsNot Nothing Then Return bloqueo
                       Try
                           Return Results.Ok(TableroPos.BajoMinimo())
                       Catch ex As Exception
                           Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                       End Try
                   End Function)

        app.MapGet("/api/tablero/vencidos/{modulo}",
                   Function(modulo As String)
                       If Sesion.UsuarioActualID = 0 Then Return Results.Unauthorized()
                       'El que NO ve el módulo no ve sus vencidos: ni conteos, ni detalle,
                       'ni sumas; el bloque se queda fuera, como si no existiera.
                       Dim bloquearVencidos = PermisosApi.Denegado(TableroPos.PermisoDeVencidos(modulo))
                       If bloquearVencidos IsNot Nothing Then Return bloquearVencidos
                       Try
                           Return Results.Ok(TableroPos.ListaVencidos(modulo))
                       Catch ex As Exception
                           Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                       End Try
                   End Function)

        app.MapGet("/api/tablero/vencidos/{modulo}/{terceroId}",
                   Function(modulo As String, terceroId As Integer)
                       If Sesion.UsuarioActualID = 0 Then Return Results.Unauthorized()
                       ' Same rule as the module list: without the module's permission, no
                       ' document of any third party is returned.
                       Dim bloquearVencidos = PermisosApi.Denegado(TableroPos.PermisoDeVencidos(modulo))
                       If bloquearVencidos IsNot Nothing Then Return bloquearVencidos
                       Try
                           Return Results.Ok(TableroPos.VencidosDe(modulo, terceroId))
                       Catch ex As Exception
                           Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                       End Try
                   End Function)
    End Sub
End Module
End Namespace
