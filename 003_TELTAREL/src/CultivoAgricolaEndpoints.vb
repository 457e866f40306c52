' Registers the HTTP routes of the farm catalogues, ranchos and ciclos, on a WebApplication, and
' each handler delegates to a function imported from CultivoAgricolaPos. Every handler follows the
' same order. It asks permisosapi.Denegado for the agrCultivo permission and returns that result
' unchanged when it is not Nothing. Otherwise it calls the catalogue function inside a Try and
' wraps the value in a 200 response. Any exception from that call is turned by Falla into a 400
' that carries only the exception message, so clients see one error shape across all routes. The
' routes exist only once Mapear has been called during startup.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports TELTAREL.CultivoAgricolaPos

Namespace TELTAREL

''' <summary>Endpoints /api/agricola/ranchos y /api/agricola/ciclos.
''' Requiere PERMISO agrCultivo.</summary>
Public Module CultivoAgricolaEndpoints

    ''' <summary>
    ''' Converts any caught failure into 400 Bad Request with ex.Message in
    ''' ErrorResponseDTO.Mensaje. Neither the exception type nor the stack trace is sent, so a
    ''' missing record and a failed query look alike to the client.
    ''' </summary>
    Private Function Falla(ex As Exception) As IResult
        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
    End Function

    ''' <summary>
    ''' Adds eight routes to app. The permission check is written into each lambda rather than
    ''' shared, so any new route must repeat it.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)

        '~ Catálogo ranchos
        app.MapGet("/api/agricola/ranchos", Function() As IResult
                                                ' The check runs before the Try, so an exception
                                                ' thrown by Denegado itself is not caught by Falla.
                                                Dim denegado = permisosapi.Denegado("agrCultivo")
                                                If denegado IsNot Nothing Then Return denegado
                                                Try
                                                    ' List results pass through datatablejson.ajson
                                                    ' before being serialized, while the single-record
                                                    ' routes return their object directly.
                                                    Return Results.Ok(datatablejson.ajson(ListarRanchos()))
                                                Catch ex As Exception
                                                    Return Falla(ex)
                                                End Try
                                            End Function)

        ' nombre is bound from the query string and reaches SugerirCodigoRancho as Nothing when
        ' absent. The literal segment sugerir cannot be taken by the {id:int} route, because it is
        ' not an integer.
        app.MapGet("/api/agricola/ranchos/sugerir", Function(nombre As String) As IResult
                                                        Dim denegado = permisosapi.Denegado("agrCultivo")
                                                        If denegado IsNot Nothing Then Return denegado
                                                        Try
                                                            ' The suggested code is wrapped in RespuestaDTO(Of
                                                            ' String), so the client receives an object rather
                                                            ' than a bare JSON string.
                                                            Return Results.Ok(New RespuestaDTO(Of String)(SugerirCodigoRancho(nombre)))
                                                        Catch ex As Exception
                                                            Return Falla(ex)
                                                        End Try
                                                    End Function)

        ' The int constraint keeps non-numeric ids away from this handler. A request such as
        ' /api/agricola/ranchos/abc matches no route and gets 404, not 400.
        app.MapGet("/api/agricola/ranchos/{id:int}", Function(id As Integer) As IResult
                                                         Dim denegado = permisosapi.Denegado("agrCultivo")
                                                         If denegado IsNot Nothing Then Return denegado
                                                         Try
                                                             Return Results.Ok(ObtenerRancho(id))
                                                         Catch ex As Exception
                                                             Return Falla(ex)
                                                         End Try
                                                     End Function)

        ' req is bound from the JSON body. A body that cannot be parsed is rejected by the
        ' framework before this lambda runs, so Falla never sees it.
        app.MapPost("/api/agricola/ranchos", Function(req As RanchoAgricolaDTO) As IResult
                                                 Dim denegado = permisosapi.Denegado("agrCultivo")
                                                 If denegado IsNot Nothing Then Return denegado
                                                 Try
                                                     ' Whatever GuardarRancho returns becomes the 200
                                                     ' body, and errors it raises surface as 400 through
                                                     ' Falla.
                                                     Return Results.Ok(GuardarRancho(req))
                                                 Catch ex As Exception
                                                     Return Falla(ex)
                                                 End Try
                                             End Function)

        '~ Catálogo ciclos
        app.MapGet("/api/agricola/ciclos", Function() As IResult
                                               Dim denegado = permisosapi.Denegado("agrCultivo")
                                               If denegado IsNot Nothing Then Return denegado
                                               Try
                                                   ' Same conversion through datatablejson.ajson as the
                                                   ' rancho list.
                                                   Return Results.Ok(datatablejson.ajson(ListarCiclos()))
                                               Catch ex As Exception
                                                   Return Falla(ex)
                                               End Try
                                           End Function)

        app.MapGet("/api/agricola/ciclos/catalogos", Function() As IResult
                                                         Dim denegado = permisosapi.Denegado("agrCultivo")
                                                         If denegado IsNot Nothing Then Return denegado
                                                         Try
                                                             ' CatalogosCultivo is returned without conversion,
                                                             ' so its own shape is what the client receives.
                                                             Return Results.Ok(CatalogosCultivo())
                                                         Catch ex As Exception
                                                             Return Falla(ex)
                                                         End Try
                                                     End Function)

        ' sectorId and articuloId are non-nullable, so a request that lacks either is refused with
        ' 400 during binding. fecha is optional.
        app.MapGet("/api/agricola/ciclos/sugerir", Function(sectorId As Integer, articuloId As Integer, fecha As Date?) As IResult
                                                       Dim denegado = permisosapi.Denegado("agrCultivo")
                                                       If denegado IsNot Nothing Then Return denegado
                                                       Try
                                                           ' A missing fecha becomes Date.Today, evaluated per
                                                           ' request. For example, ?sectorId=3&articuloId=7
                                                           ' suggests the code for the current day.
                                                           Return Results.Ok(New RespuestaDTO(Of String)(SugerirCodigoCiclo(sectorId, articuloId, If(fecha, Date.Today))))
                                                       Catch ex As Exception
                                                           Return Falla(ex)
                                                       End Try
                                                   End Function)

        app.MapGet("/api/agricola/ciclos/{id:int}", Function(id As Integer) As IResult
                                                        Dim denegado = permisosapi.Denegado("agrCultivo")
                                                        If denegado IsNot Nothing Then Return denegado
                                                        Try
                                                            ' The id constraint on the route means only integers
                                                            ' reach ObtenerCiclo; a failed lookup surfaces as
                                                            ' 400 through Falla.
                                                            Return Results.Ok(ObtenerCiclo(id))
                                                        Catch ex As Exception
                                                            Return Falla(ex)
                                                        End Try
                                                    End Function)

        ' Mirrors the rancho POST: the body is bound to CicloAgricolaDTO, the result of
        ' GuardarCiclo is returned with 200, and exceptions are mapped to 400.
        app.MapPost("/api/agricola/ciclos", Function(req As CicloAgricolaDTO) As IResult
                                                Dim denegado = permisosapi.Denegado("agrCultivo")
                                                If denegado IsNot Nothing Then Return denegado
                                                Try
                                                    Return Results.Ok(GuardarCiclo(req))
                                                Catch ex As Exception
                                                    Return Falla(ex)
                                                End Try
                                            End Function)

    End Sub

End Module

End Namespace
