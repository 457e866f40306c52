' Maps the HTTP endpoints for agricultural labour capture. These serve the capture catalogs, the
' list of captured days for a labour type, a single day, and saving a day. Each handler checks the
' "agrManoObra" permission via PermisosApi.Denegado before calling ManoObraAgricolaPos inside a
' Try. Any exception is returned through Falla as a 400 carrying its message. The labour type
' always comes from the path, and single-day routes also need a date segment.
Option Explicit On
Option Strict On

Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
Public Module ManoObraAgricolaEndpoints
    ''' <summary>
    ''' Builds the 400 Bad Request used by every handler here, carrying only the exception message
    ''' in an ErrorResponseDTO.
    ''' </summary>
    Private Function Falla(ex As Exception) As IResult
        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
    End Function

    Public Sub Mapear(app As WebApplication)
        ' GET /api/agricola/manoobra/catalogos - catálogos de la captura
        app.MapGet("/api/agricola/manoobra/catalogos", Function()
                                                           ' Denied requests return before the Try, so
                                                           ' ManoObraAgricolaPos.Catalogos runs only for
                                                           ' permitted callers.
                                                           Dim denegado = PermisosApi.Denegado("agrManoObra")
                                                           If denegado IsNot Nothing Then Return denegado
                                                           Try
                                                               Return Results.Ok(ManoObraAgricolaPos.Catalogos())
                                                           Catch ex As Exception
                                                               Return Falla(ex)
                                                           End Try
                                                       End Function)

        ' GET /api/agricola/manoobra/{tipo}?desde=&hasta= - días capturados
        app.MapGet("/api/agricola/manoobra/{tipo}", Function(tipo As String, desde As Date?, hasta As Date?)
                                                        ' ASP.NET Core routing prefers literal segments over
                                                        ' parameters. A GET to /manoobra/catalogos therefore
                                                        ' reaches the catalogs handler above rather than
                                                        ' this one with tipo = "catalogos".
                                                        Dim denegado = PermisosApi.Denegado("agrManoObra")
                                                        If denegado IsNot Nothing Then Return denegado
                                                        Try
                                                            ' tipo comes from the path and is passed through
                                                            ' without a default, unlike the lots endpoints. The
                                                            ' optional desde and hasta query values arrive as
                                                            ' Nothing when omitted.
                                                            Return Results.Ok(DataTableJson.AJson(ManoObraAgricolaPos.ListarDias(tipo, desde, hasta)))
                                                        Catch ex As Exception
                                                            Return Falla(ex)
                                                        End Try
                                                    End Function)

        ' GET /api/agricola/manoobra/{tipo}/{fecha} - un día
        app.MapGet("/api/agricola/manoobra/{tipo}/{fecha:datetime}", Function(tipo As String, fecha As Date)
                                                                         Dim denegado = PermisosApi.Denegado("agrManoObra")
                                                                         If denegado IsNot Nothing Then Return denegado
                                                                         Try
                                                                             ' The :datetime constraint rejects segments that do
                                                                             ' not parse as dates at routing time. For example,
                                                                             ' /manoobra/X/hoy matches no route, while
                                                                             ' /manoobra/X/2020-01-31 binds fecha.
                                                                             Return Results.Ok(ManoObraAgricolaPos.ObtenerDia(tipo, fecha))
                                                                         Catch ex As Exception
                                                                             Return Falla(ex)
                                                                         End Try
                                                                     End Function)

        ' POST /api/agricola/manoobra/{tipo}/{fecha} - guarda el día
        app.MapPost("/api/agricola/manoobra/{tipo}/{fecha:datetime}", Function(tipo As String, fecha As Date, req As ManoObraAgricolaPos.GuardarDiaRequest)
                                                                          Dim denegado = PermisosApi.Denegado("agrManoObra")
                                                                          If denegado IsNot Nothing Then Return denegado
                                                                          Try
                                                                              ' The same tipo and fecha pair that identifies the
                                                                              ' day in the GET route also identifies it on save.
                                                                              ' The body carries the day's data, and the session
                                                                              ' supplies the user name recorded with it.
                                                                              Return Results.Ok(ManoObraAgricolaPos.GuardarDia(tipo, fecha, req, Sesion.NombreUsuarioActual))
                                                                          Catch ex As Exception
                                                                              Return Falla(ex)
                                                                          End Try
                                                                      End Function)
    End Sub
End Module
End Namespace
