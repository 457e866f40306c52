' Maps the HTTP endpoints for agricultural lots: listing, per-type catalogs, reading one lot,
' saving a lot and changing its status. Each handler first checks the "agrLotes" permission
' through PermisosApi.Denegado and returns its result when one is given. Otherwise it calls the
' matching LotesAgricolaPos method inside a Try, and Falla turns any exception into a 400. Listing
' and catalogs share the same lot-type default of COSECHA.
Option Explicit On
Option Strict On

Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
Public Module LotesAgricolaEndpoints
    ''' <summary>
    ''' Converts a failure into a 400 Bad Request whose ErrorResponseDTO carries the exception
    ''' message. It is private to this module, so each endpoint module keeps its own copy.
    ''' </summary>
    Private Function Falla(ex As Exception) As IResult
        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
    End Function

    Public Sub Mapear(app As WebApplication)
        ' GET /api/agricola/lotes?tipo=&desde=&hasta= - listado (COSECHA por defecto)
        app.MapGet("/api/agricola/lotes", Function(tipo As String, desde As Date?, hasta As Date?)
                                              ' Denied requests return here, before the Try, so
                                              ' LotesAgricolaPos is never called for them.
                                              Dim denegado = PermisosApi.Denegado("agrLotes")
                                              If denegado IsNot Nothing Then Return denegado
                                              Try
                                                  ' If(tipo, "COSECHA") only replaces a missing value.
                                                  ' A request to /api/agricola/lotes with no tipo
                                                  ' lists COSECHA lots, while ?tipo=X passes X through
                                                  ' unchanged.
                                                  Return Results.Ok(DataTableJson.AJson(LotesAgricolaPos.Listar(If(tipo, "COSECHA"), desde, hasta)))
                                              Catch ex As Exception
                                                  Return Falla(ex)
                                              End Try
                                          End Function)

        ' GET /api/agricola/lotes/catalogos?tipo= - catálogos por tipo
        app.MapGet("/api/agricola/lotes/catalogos", Function(tipo As String)
                                                        Dim denegado = PermisosApi.Denegado("agrLotes")
                                                        If denegado IsNot Nothing Then Return denegado
                                                        Try
                                                            ' Uses the same COSECHA default as the listing, so
                                                            ' the catalogs match the list a client gets when
                                                            ' neither call names a type.
                                                            Return Results.Ok(LotesAgricolaPos.Catalogos(If(tipo, "COSECHA")))
                                                        Catch ex As Exception
                                                            Return Falla(ex)
                                                        End Try
                                                    End Function)

        ' GET /api/agricola/lotes/{id} - un lote
        app.MapGet("/api/agricola/lotes/{id:int}", Function(id As Integer)
                                                       Dim denegado = PermisosApi.Denegado("agrLotes")
                                                       If denegado IsNot Nothing Then Return denegado
                                                       Try
                                                           ' Reached only for integer ids because of the :int
                                                           ' route constraint. Lookup failures from Obtener
                                                           ' come back as a 400 with their message.
                                                           Return Results.Ok(LotesAgricolaPos.Obtener(id))
                                                       Catch ex As Exception
                                                           Return Falla(ex)
                                                       End Try
                                                   End Function)

        ' POST /api/agricola/lotes - guarda un lote
        app.MapPost("/api/agricola/lotes", Function(req As LotesAgricolaPos.LoteAgricolaDTO)
                                               Dim denegado = PermisosApi.Denegado("agrLotes")
                                               If denegado IsNot Nothing Then Return denegado
                                               Try
                                                   ' The lot id travels inside the body, not the path.
                                                   ' The signed-in user's name is supplied by the
                                                   ' session, not by the client.
                                                   Return Results.Ok(LotesAgricolaPos.Guardar(req, Sesion.NombreUsuarioActual))
                                               Catch ex As Exception
                                                   Return Falla(ex)
                                               End Try
                                           End Function)

        ' POST /api/agricola/lotes/{id}/estatus - cambia el estatus
        app.MapPost("/api/agricola/lotes/{id:int}/estatus", Function(id As Integer, req As LotesAgricolaPos.EstatusLoteRequest)
                                                                Dim denegado = PermisosApi.Denegado("agrLotes")
                                                                If denegado IsNot Nothing Then Return denegado
                                                                Try
                                                                    ' A missing body yields an empty status string
                                                                    ' instead of a null dereference, leaving validation
                                                                    ' of the value to CambiarEstatus.
                                                                    Return Results.Ok(LotesAgricolaPos.CambiarEstatus(id, If(req Is Nothing, "", req.Estatus), Sesion.NombreUsuarioActual))
                                                                Catch ex As Exception
                                                                    Return Falla(ex)
                                                                End Try
                                                            End Function)
    End Sub
End Module
End Namespace
