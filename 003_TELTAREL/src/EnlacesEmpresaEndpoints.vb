' Exposes the company-link rules and their pending documents as HTTP routes under
' /api/enlaces-empresa, and hands every read and write to EnlacesEmpresaPos. Each handler first
' asks PermisosApi.Denegado for a rejection result and returns it unchanged when one comes back,
' so no EnlacesEmpresaPos call runs for a refused request. Optional query values get fixed
' defaults before the call, and most mutating routes turn a thrown exception into a 400 carrying
' the exception message. The generate and discard routes also require the body's user id to match
' the session user.
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Builder

Namespace TELTAREL
Public Module EnlacesEmpresaEndpoints

    ''' <summary>
    ''' Only registers handlers on the given application; none of the lambdas run until a matching
    ''' request arrives.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)

        ' Reglas de enlace de empresas
        app.MapGet("/api/enlaces-empresa",
            Function(soloActivos As Boolean?) As IResult
                ' A non-Nothing result from Denegado is already a complete HTTP response, so it is
                ' returned as is and the rule store is never touched.
                Dim denegado = PermisosApi.Denegado(New String() {"sisEnlacesEmpresa"})
                If denegado IsNot Nothing Then Return denegado
                ' A missing soloActivos query value becomes False, so a bare GET
                ' /api/enlaces-empresa asks for all rules rather than only active ones.
                Return Results.Ok(EnlacesEmpresaPos.ObtenerEnlaces(If(soloActivos, False)))
            End Function)
        app.MapGet("/api/enlaces-empresa/opciones/empresas",
            Function() As IResult
                Dim denegado = PermisosApi.Denegado(New String() {"sisEnlacesEmpresa"})
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(EnlacesEmpresaPos.ObtenerEmpresasParaEnlace())
            End Function)
        app.MapGet("/api/enlaces-empresa/opciones/otras-empresas",
            Function() As IResult
                Dim denegado = PermisosApi.Denegado(New String() {"sisEnlacesEmpresa"})
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(EnlacesEmpresaPos.ObtenerEmpresasDeOtrosEsquemas())
            End Function)
        app.MapGet("/api/enlaces-empresa/opciones/tipos",
            Function(esquema As String) As IResult
                Dim denegado = PermisosApi.Denegado(New String() {"sisEnlacesEmpresa"})
                If denegado IsNot Nothing Then Return denegado
                ' A missing esquema is sent as an empty string rather than Nothing; the
                ' contrapartes and almacenes routes apply the same substitution.
                Return Results.Ok(EnlacesEmpresaPos.ObtenerTiposDocumentoParaEnlace(If(esquema, "")))
            End Function)
        app.MapGet("/api/enlaces-empresa/opciones/contrapartes",
            Function(empresaId As Integer, esCliente As Boolean?, esquema As String) As IResult
                Dim denegado = PermisosApi.Denegado(New String() {"sisEnlacesEmpresa"})
                If denegado IsNot Nothing Then Return denegado
                ' empresaId is a non-nullable Integer, so binding requires it, while a missing
                ' esCliente defaults to True; ?empresaId=5 therefore asks for counterparts with
                ' esCliente True and an empty esquema.
                Return Results.Ok(EnlacesEmpresaPos.ObtenerContrapartes(empresaId, If(esCliente, True), If(esquema, "")))
            End Function)
        app.MapGet("/api/enlaces-empresa/opciones/almacenes",
            Function(empresaId As Integer, esquema As String) As IResult
                Dim denegado = PermisosApi.Denegado(New String() {"sisEnlacesEmpresa"})
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(EnlacesEmpresaPos.ObtenerAlmacenesDeEmpresa(empresaId, If(esquema, "")))
            End Function)
        app.MapPost("/api/enlaces-empresa/{id}/activo", Function(id As Integer, valor As Boolean?) As IResult
                                                            Dim denegado = PermisosApi.Denegado(New String() {"sisEnlacesEmpresa"})
                                                            If denegado IsNot Nothing Then Return denegado
                                                            ' The flag comes from the query and is mandatory:
                                                            ' POST /api/enlaces-empresa/7/activo?valor=false
                                                            ' switches rule 7 off, while the same call without
                                                            ' valor gets this 400 before CambiarActivo runs.
                                                            If Not valor.HasValue Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Falta valor=true|false."})
                                                            Try
                                                                EnlacesEmpresaPos.CambiarActivo(id, valor.Value)
                                                                ' The message reflects the requested state, not a
                                                                ' value read back after the change.
                                                                Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = If(valor.Value, "Regla prendida.", "Regla apagada.")})
                                                            Catch ex As Exception
                                                                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                            End Try
                                                        End Function)
        app.MapPost("/api/enlaces-empresa/guardar", Function(dto As EnlaceEmpresaDTO) As IResult
                                                        Dim denegado = PermisosApi.Denegado(New String() {"sisEnlacesEmpresa"})
                                                        If denegado IsNot Nothing Then Return denegado
                                                        Try
                                                            ' The 200 body carries the Id returned by
                                                            ' GuardarEnlace; any exception it throws comes back
                                                            ' as a 400 with its message.
                                                            Return Results.Ok(New GuardarCatalogoSimpleResponseDTO With {.Id = EnlacesEmpresaPos.GuardarEnlace(dto)})
                                                        Catch ex As Exception
                                                            Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                        End Try
                                                    End Function)
        app.MapPost("/api/enlaces-empresa/{id}/eliminar", Function(id As Integer) As IResult
                                                              Dim denegado = PermisosApi.Denegado(New String() {"sisEnlacesEmpresa"})
                                                              If denegado IsNot Nothing Then Return denegado
                                                              Try
                                                                  ' Success answers with an empty 200; an exception
                                                                  ' from EliminarEnlace becomes a 400 with its
                                                                  ' message.
                                                                  EnlacesEmpresaPos.EliminarEnlace(id)
                                                                  Return Results.Ok()
                                                              Catch ex As Exception
                                                                  Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                              End Try
                                                          End Function)

        ' Enlaces pendientes y generacion
        app.MapGet("/api/enlaces-empresa/pendientes",
            Function(estado As String, empresaDestinoId As Integer?) As IResult
                ' This listing passes two permission names to Denegado, while the rule routes
                ' above pass only "sisEnlacesEmpresa".
                Dim d = PermisosApi.Denegado(New String() {"sisEnlacesPendientes", "sisEnlacesEmpresa"})
                If d IsNot Nothing Then Return d
                ' Absent filters become an empty estado and a destination company id of 0 before
                ' ObtenerPendientes is called.
                Return Results.Ok(EnlacesEmpresaPos.ObtenerPendientes(If(estado, ""), If(empresaDestinoId, 0)))
            End Function)

        ' Genera el documento destino del pendiente para el usuario de la Sesion.
        app.MapPost("/api/enlaces-empresa/generar",
            Function(req As GenerarEnlaceRequestDTO) As IResult
                Dim d = PermisosApi.Denegado(New String() {"sisEnlacesPendientes"})
                If d IsNot Nothing Then Return d
                ' A session user id of 0 is rejected, and so is a body whose UsuarioId differs
                ' from the session user, so a request cannot act under another user's id.
                If Sesion.UsuarioActualID = 0 OrElse req.UsuarioId <> Sesion.UsuarioActualID Then
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Sesion invalida."})
                End If
                ' Whatever GenerarDestino returns is serialized as the 200 body.
                Return Results.Ok(EnlacesEmpresaPos.GenerarDestino(req.PendienteId, req.UsuarioId))
            End Function)

        app.MapPost("/api/enlaces-empresa/descartar",
            Function(req As GenerarEnlaceRequestDTO) As IResult
                Dim d = PermisosApi.Denegado(New String() {"sisEnlacesPendientes"})
                If d IsNot Nothing Then Return d
                If Sesion.UsuarioActualID = 0 OrElse req.UsuarioId <> Sesion.UsuarioActualID Then
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Sesion invalida."})
                End If

                Try
                    ' Any exception from DescartarPendiente becomes a 400 with its message;
                    ' success returns an empty 200.
                    EnlacesEmpresaPos.DescartarPendiente(req.PendienteId, req.UsuarioId)
                    Return Results.Ok()
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)
    End Sub
End Module
End Namespace
