' Maps the project endpoints: listing, a light filter catalog, a summary, saving, and per-project
' gastos and ampliaciones lists. Each handler first asks PermisosApi for a denial; a non-null
' result is returned as-is, and the handler continues only when it gets Nothing.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Routing

Namespace TELTAREL
Public Module ProyectosEndpoints
    Public Sub Mapear(ByVal app As WebApplication)
        app.MapGet("/api/proyectos",
            Function(ByVal abiertos As Boolean?) As IResult
                ' The open-projects list is checked with DenegadoSalvoTurno and a set of
                ' alternative permission keys, instead of tesProyectos alone.
                If abiertos.GetValueOrDefault() Then
                    Dim permGasto = PermisosApi.DenegadoSalvoTurno("GASTOS",
                                        "posCajaMovimiento",
                                        New String() {"tesProyectos", "gtoAlta",
                                                      "cxpPago", "cxcCobranza", "tesMovimientos"})
                    If permGasto IsNot Nothing Then Return permGasto
                    Dim proys = ProyectosPos.Listar(True)
                    ' Callers admitted without tesProyectos still get the projects, but every
                    ' amount is zeroed and MontosOcultos is set so the client can tell hidden
                    ' amounts from real zeros.
                    If Not Sesion.TienePermiso("tesProyectos") Then
                        For Each p In proys
                            p.Presupuesto = 0
                            p.Ejercido = 0
                            p.Disponible = 0
                            p.PresupuestoInicial = 0
                            p.Ampliado = 0
                            p.MontosOcultos = True
                        Next
                    End If
                    Return Results.Ok(proys)
                End If
                ' A null or false abiertos lists projects with Listar(False) and requires
                ' tesProyectos.
                Dim perm = PermisosApi.Denegado("tesProyectos")
                If perm IsNot Nothing Then Return perm
                Return Results.Ok(ProyectosPos.Listar(False))
            End Function)

        ' Catálogo ligero para pickers (whereHouse / whereCompany), respeta RLS.
        app.MapGet("/api/proyectos/para-filtro",
            Function() As IResult
                ' No permission key is checked here; a current user id of 0 yields 401.
                If Sesion.UsuarioActualID = 0 Then Return Results.Unauthorized()
                Return Results.Ok(DataTableJson.AJson(ProyectosPos.ParaFiltro()))
            End Function)

        app.MapGet("/api/proyectos/{id}/resumen",
            Function(ByVal id As Integer) As IResult
                Dim perm = PermisosApi.Denegado("tesProyectos")
                If perm IsNot Nothing Then Return perm
                Dim p = ProyectosPos.Resumen(id)
                ' A missing project gives 404.
                If p Is Nothing Then Return Results.NotFound()
                Return Results.Ok(p)
            End Function)

        app.MapPost("/api/proyectos/guardar",
            Function(ByVal req As ProyectoDTO) As IResult
                Dim perm = PermisosApi.Denegado("tesProyectos")
                If perm IsNot Nothing Then Return perm
                ' After the permission check, a non-null result from UsuarioNoCoincide for the
                ' body's UsuarioId stops the save.
                Dim bad = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
                If bad IsNot Nothing Then Return bad
                Try
                    ' Returns the id produced by Guardar; any exception it throws becomes 400 with
                    ' its message.
                    Return Results.Ok(New IdResponseDTO With {.Id = ProyectosPos.Guardar(req)})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/proyectos/{id}/gastos",
            Function(ByVal id As Integer) As IResult
                Dim perm = PermisosApi.Denegado("tesProyectos")
                If perm IsNot Nothing Then Return perm
                ' No existence check or exception handling is done here, unlike the summary and
                ' save handlers.
                Return Results.Ok(ProyectosPos.Gastos(id))
            End Function)

        app.MapGet("/api/proyectos/{id}/ampliaciones",
            Function(ByVal id As Integer) As IResult
                Dim perm = PermisosApi.Denegado("tesProyectos")
                If perm IsNot Nothing Then Return perm
                Return Results.Ok(ProyectosPos.Ampliaciones(id))
            End Function)
    End Sub
End Module
End Namespace
