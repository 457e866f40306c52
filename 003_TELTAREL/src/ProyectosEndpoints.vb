Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL

Public Module ProyectosEndpoints
    Public Sub Mapear(app As WebApplication)
        ' Lista de proyectos: ?abiertos=true lista los abiertos
        ' (valida los permisos con la cadena de cobijo GASTOS)
        ' ?abiertos=false devuelve TODOS (requiere "tesProyectos").
        ' Sin ?abiertos se asume false (listado completo)
        app.MapGet("/api/proyectos",
            Function(abiertos As Boolean?) As IResult
                If abiertos.GetValueOrDefault() Then
                    Dim denegado As IResult = PermisosApi.DenegadoSalvoTurno("GASTOS", "posCajaMovimiento", "tesProyectos", "gtoAlta", "cxpPago", "cxcCobranza", "tesMovimientos")
                    If denegado IsNot Nothing Then Return denegado
                    Dim lista As List(Of ProyectoDTO) = ProyectosPos.Listar(True)
                    ' Sin tesProyectos: no muestra absolutamente nada sobre montos de proyectos.
                    If Not Sesion.TienePermiso("tesProyectos") Then
                        For Each p As ProyectoDTO In lista
                            p.Presupuesto = 0D
                            p.Ejercido = 0D
                            p.Disponible = 0D
                            p.PresupuestoInicial = 0D
                            p.Ampliado = 0D
                            p.MontosOcultos = True
                        Next
                    End If
                    Return Results.Ok(lista)
                Else
                    Dim denegado As IResult = PermisosApi.Denegado("tesProyectos")
                    If denegado IsNot Nothing Then Return denegado
                    Return Results.Ok(ProyectosPos.Listar(False))
                End If
            End Function)

        ' Proyectos pensados para los filtros de las grillas (requiere sesion iniciada).
        ' GET /api/proyectos/para-filtro
        app.MapGet("/api/proyectos/para-filtro",
            Function() As IResult
                If Sesion.UsuarioActualID = 0 Then Return Results.Unauthorized()
                Return Results.Ok(DataTableJson.AJson(ProyectosPos.ParaFiltro()))
            End Function)

        ' Resumen economico de un proyecto (presupuesto, ampliaciones, ejercido y disponible)
        ' GET /api/proyectos/{id}/resumen
        app.MapGet("/api/proyectos/{id}/resumen",
            Function(id As Integer)
                Dim denegado As IResult = PermisosApi.Denegado("tesProyectos")
                If denegado IsNot Nothing Then Return denegado
                Dim r As ProyectoDTO = ProyectosPos.Resumen(id)
                If r Is Nothing Then Return Results.NotFound()
                Return Results.Ok(r)
            End Function)

        ' Guarda un proyecto (alta o cambio)
        ' POST /api/proyectos/guardar
        ' Body: ProyectoDTO. Devuelve 400 si el guardado falla.
        app.MapPost("/api/proyectos/guardar",
            Function(req As ProyectoDTO) As IResult
                Dim denegado As IResult = PermisosApi.Denegado("tesProyectos")
                If denegado IsNot Nothing Then Return denegado
                Dim denegadoUsuario As IResult = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
                If denegadoUsuario IsNot Nothing Then Return denegadoUsuario
                Try
                    Return Results.Ok(New IdResponseDTO With {.Id = ProyectosPos.Guardar(req)})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Listado de gastos del proyecto
        ' GET /api/proyectos/{id}/gastos
        app.MapGet("/api/proyectos/{id}/gastos",
            Function(id As Integer) As IResult
                Dim denegado As IResult = PermisosApi.Denegado("tesProyectos")
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(ProyectosPos.Gastos(id))
            End Function)

        ' Ampliaciones al presupuesto del proyecto
        ' GET /api/proyectos/{id}/ampliaciones
        app.MapGet("/api/proyectos/{id}/ampliaciones",
            Function(id As Integer) As IResult
                Dim denegado As IResult = PermisosApi.Denegado("tesProyectos")
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(ProyectosPos.Ampliaciones(id))
            End Function)
    End Sub
End Module

End Namespace
