' Maps the HTTP endpoints for agricultural settlements: listing, merma reasons, reading one
' settlement, saving its expenses, saving its capture and changing its status. Every handler
' follows the same order. First it asks PermisosApi.Denegado about the "agrLiquidaciones"
' permission and returns that result when it is not Nothing. Only then does it call the matching
' LiquidacionesAgricolaPos method inside a Try. Any exception from that call goes through Falla,
' so the client sees a 400 instead of an unhandled error.
Option Explicit On
Option Strict On

Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
Public Module LiquidacionesAgricolaEndpoints
    ''' <summary>
    ''' Shared by every handler in this module. It turns an exception into a 400 Bad Request whose
    ''' ErrorResponseDTO body holds only ex.Message, so clients get the text but no stack trace.
    ''' </summary>
    Private Function Falla(ex As Exception) As IResult
        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
    End Function

    Public Sub Mapear(app As WebApplication)
        ' GET /api/agricola/liquidaciones?desde=&hasta= - listado
        app.MapGet("/api/agricola/liquidaciones", Function(desde As Date?, hasta As Date?)
                                                      ' The permission check sits outside the Try, so a
                                                      ' denied request returns the permission result
                                                      ' untouched. An exception raised by Denegado itself
                                                      ' is not converted by Falla.
                                                      Dim denegado = PermisosApi.Denegado("agrLiquidaciones")
                                                      If denegado IsNot Nothing Then Return denegado
                                                      Try
                                                          ' desde and hasta are optional query values. When
                                                          ' omitted they arrive as Nothing and are passed to
                                                          ' Listar as is. The listing is run through
                                                          ' DataTableJson.AJson before being wrapped in a 200
                                                          ' response.
                                                          Return Results.Ok(DataTableJson.AJson(LiquidacionesAgricolaPos.Listar(desde, hasta)))
                                                      Catch ex As Exception
                                                          Return Falla(ex)
                                                      End Try
                                                  End Function)

        ' GET /api/agricola/liquidaciones/motivos-merma - motivos de merma
        app.MapGet("/api/agricola/liquidaciones/motivos-merma", Function()
                                                                    ' The literal segment motivos-merma is not an
                                                                    ' integer, so it never matches the {id:int} route
                                                                    ' below. The two GET routes therefore do not
                                                                    ' compete.
                                                                    Dim denegado = PermisosApi.Denegado("agrLiquidaciones")
                                                                    If denegado IsNot Nothing Then Return denegado
                                                                    Try
                                                                        Return Results.Ok(LiquidacionesAgricolaPos.MotivosMerma())
                                                                    Catch ex As Exception
                                                                        Return Falla(ex)
                                                                    End Try
                                                                End Function)

        ' GET /api/agricola/liquidaciones/{id} - una liquidación
        app.MapGet("/api/agricola/liquidaciones/{id:int}", Function(id As Integer)
                                                               Dim denegado = PermisosApi.Denegado("agrLiquidaciones")
                                                               If denegado IsNot Nothing Then Return denegado
                                                               Try
                                                                   ' The :int constraint means a path such as
                                                                   ' /liquidaciones/abc matches no route at all. Only
                                                                   ' integer ids reach Obtener.
                                                                   Return Results.Ok(LiquidacionesAgricolaPos.Obtener(id))
                                                               Catch ex As Exception
                                                                   Return Falla(ex)
                                                               End Try
                                                           End Function)

        ' POST /api/agricola/liquidaciones/{id}/gastos - guarda gastos
        app.MapPost("/api/agricola/liquidaciones/{id:int}/gastos", Function(id As Integer, req As LiquidacionesAgricolaPos.GastosLiquidacionDTO)
                                                                       Dim denegado = PermisosApi.Denegado("agrLiquidaciones")
                                                                       If denegado IsNot Nothing Then Return denegado
                                                                       Try
                                                                           ' The session's user name is passed along with the
                                                                           ' id and body, so the save is attributed to whoever
                                                                           ' is signed in.
                                                                           Return Results.Ok(LiquidacionesAgricolaPos.GuardarGastos(id, req, Sesion.NombreUsuarioActual))
                                                                       Catch ex As Exception
                                                                           Return Falla(ex)
                                                                       End Try
                                                                   End Function)

        ' POST /api/agricola/liquidaciones/{id} - guarda la captura
        app.MapPost("/api/agricola/liquidaciones/{id:int}", Function(id As Integer, req As LiquidacionesAgricolaPos.CapturaLiquidacionDTO)
                                                                Dim denegado = PermisosApi.Denegado("agrLiquidaciones")
                                                                If denegado IsNot Nothing Then Return denegado
                                                                Try
                                                                    ' This POST and the gastos POST share the id segment
                                                                    ' and differ only by the trailing /gastos. A request
                                                                    ' to /liquidaciones/5/gastos therefore goes to
                                                                    ' GuardarGastos, while /liquidaciones/5 lands here.
                                                                    Return Results.Ok(LiquidacionesAgricolaPos.GuardarCaptura(id, req, Sesion.NombreUsuarioActual))
                                                                Catch ex As Exception
                                                                    Return Falla(ex)
                                                                End Try
                                                            End Function)

        ' POST /api/agricola/liquidaciones/{id}/estatus - cambia el estatus
        app.MapPost("/api/agricola/liquidaciones/{id:int}/estatus", Function(id As Integer, req As LiquidacionesAgricolaPos.EstatusLiquidacionRequest)
                                                                        Dim denegado = PermisosApi.Denegado("agrLiquidaciones")
                                                                        If denegado IsNot Nothing Then Return denegado
                                                                        Try
                                                                            ' A null request body is replaced by an empty status
                                                                            ' string rather than dereferenced. CambiarEstatus
                                                                            ' then decides what an empty status means, and any
                                                                            ' exception it throws returns as a 400.
                                                                            Return Results.Ok(LiquidacionesAgricolaPos.CambiarEstatus(id, If(req Is Nothing, "", req.Estatus), Sesion.NombreUsuarioActual))
                                                                        Catch ex As Exception
                                                                            Return Falla(ex)
                                                                        End Try
                                                                    End Function)
    End Sub
End Module
End Namespace
