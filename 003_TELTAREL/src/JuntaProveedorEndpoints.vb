' Registers the minimal-API HTTP endpoints under /api/compras/junta-proveedor and routes each
' request into JuntaProveedorPos. Every handler follows the same path. It checks the
' "cxpJuntaProveedor" permission, builds a new data source with Fuente, and turns the query values
' into a FiltroJunta through Filtro. It then calls one JuntaProveedorPos method and wraps the
' result in a 200 response. Any exception inside the Try becomes a 400 through Falla. No state is
' kept between requests. Mapear must be called on the WebApplication before it starts serving, or
' none of these routes exist.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
Public Module JuntaProveedorEndpoints

    ''' <summary>
    ''' Builds a new ProveedorTeltarelFuente on every call and caches nothing. A handler that calls
    ''' Fuente() and also Filtro() therefore works with two separate source instances: one for the
    ''' filter and one for the query.
    ''' </summary>
    Private Function Fuente() As IFuenteJuntaProveedor
        Return New ProveedorTeltarelFuente()
    End Function

    ''' <summary>
    ''' Every exception type is mapped to the same 400 Bad Request. Only ex.Message goes into the
    ''' ErrorResponseDTO, so the client gets the message text but not the exception type or stack
    ''' trace.
    ''' </summary>
    Private Function Falla(ex As Exception) As IResult
        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
    End Function

    ''' <summary>
    ''' Fuente is passed without parentheses, which in Visual Basic invokes it, so Resolver receives
    ''' a freshly built source rather than a delegate. The texto argument lets callers feed a
    ''' free-text search into the filter; only the documentos route passes a non-empty value.
    ''' </summary>
    Private Function Filtro(prov As String, sucursales As String, desde As Date?, hasta As Date?, texto As String) As FiltroJunta
        Return JuntaProveedorPos.Resolver(Fuente, prov, sucursales, desde, hasta, texto)
    End Function

    ''' <summary>
    ''' The lambda parameter names become query-string keys through minimal-API binding, for example
    ''' ?prov=..&amp;desde=... Nullable dates that are left out arrive as Nothing, and missing
    ''' strings arrive as Nothing unless a handler substitutes a default.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)

        ' ── GET /api/compras/junta-proveedor/proveedores: proveedores descubiertos + grupos + sucursales ──
        app.MapGet("/api/compras/junta-proveedor/proveedores", Function() As IResult
                                                                   ' The permission check runs before the Try. A
                                                                   ' non-Nothing result is returned as is, and an
                                                                   ' exception thrown by PermisosApi.Denegado is not
                                                                   ' turned into a 400 by Falla. All other routes in
                                                                   ' this module repeat this same check with the same
                                                                   ' permission key.
                                                                   Dim denegado = PermisosApi.Denegado("cxpJuntaProveedor")
                                                                   If denegado IsNot Nothing Then Return denegado
                                                                   Try
                                                                       ' One source instance serves both the Proveedores
                                                                       ' and the Sucursales calls. Grupos comes from
                                                                       ' JuntaProveedorPos instead of the source.
                                                                       Dim f = Fuente()
                                                                       ' The anonymous object is serialized with the
                                                                       ' property names Proveedores, Grupos and Sucursales.
                                                                       ' A client that reads this response depends on those
                                                                       ' names.
                                                                       Return Results.Ok(New With {
                                                                            .Proveedores = f.Proveedores(),
                                                                            .Grupos = JuntaProveedorPos.Grupos(),
                                                                            .Sucursales = f.Sucursales()
                                                                        })
                                                                   Catch ex As Exception
                                                                       Return Falla(ex)
                                                                   End Try
                                                               End Function)

        ' ── GET /api/compras/junta-proveedor/resumen: Ventas, Compras, Consignación y Otros ──
        app.MapGet("/api/compras/junta-proveedor/resumen", Function(prov As String, sucursales As String, desde As Date?, hasta As Date?) As IResult
                                                               Dim denegado = PermisosApi.Denegado("cxpJuntaProveedor")
                                                               If denegado IsNot Nothing Then Return denegado
                                                               Try
                                                                   ' prov is passed twice: once inside the filter, and
                                                                   ' once again as a separate argument to Resumen. The
                                                                   ' text search is always empty for this route.
                                                                   Return Results.Ok(JuntaProveedorPos.Resumen(Fuente(), Filtro(prov, sucursales, desde, hasta, ""), prov))
                                                               Catch ex As Exception
                                                                   Return Falla(ex)
                                                               End Try
                                                           End Function)

        ' ── GET /api/compras/junta-proveedor/pagos: estado de cuenta + vencimientos del proveedor ──
        app.MapGet("/api/compras/junta-proveedor/pagos", Function(prov As String, sucursales As String, desde As Date?, hasta As Date?) As IResult
                                                             Dim denegado = PermisosApi.Denegado("cxpJuntaProveedor")
                                                             If denegado IsNot Nothing Then Return denegado
                                                             Try
                                                                 Return Results.Ok(JuntaProveedorPos.Pagos(Fuente(), Filtro(prov, sucursales, desde, hasta, "")))
                                                             Catch ex As Exception
                                                                 Return Falla(ex)
                                                             End Try
                                                         End Function)

        ' ── GET /api/compras/junta-proveedor/ventas: ventas y costo a precio de lista ──
        app.MapGet("/api/compras/junta-proveedor/ventas", Function(prov As String, sucursales As String, desde As Date?, hasta As Date?, canal As String, presentacion As String) As IResult
                                                              Dim denegado = PermisosApi.Denegado("cxpJuntaProveedor")
                                                              If denegado IsNot Nothing Then Return denegado
                                                              Try
                                                                  ' canal and presentacion are passed through
                                                                  ' unchecked. When the client leaves them out, Ventas
                                                                  ' receives Nothing.
                                                                  Return Results.Ok(JuntaProveedorPos.Ventas(Fuente(), Filtro(prov, sucursales, desde, hasta, ""), canal, presentacion))
                                                              Catch ex As Exception
                                                                  Return Falla(ex)
                                                              End Try
                                                          End Function)

        ' ── GET /api/compras/junta-proveedor/inventario: existencia y precio por sucursal ──
        app.MapGet("/api/compras/junta-proveedor/inventario", Function(prov As String, sucursales As String) As IResult
                                                                  Dim denegado = PermisosApi.Denegado("cxpJuntaProveedor")
                                                                  If denegado IsNot Nothing Then Return denegado
                                                                  Try
                                                                      ' Dates are forced to Nothing. Any desde or hasta in
                                                                      ' the query string is not bound by this lambda, so
                                                                      ' inventory is never limited by a date range here.
                                                                      Return Results.Ok(JuntaProveedorPos.Inventario(Fuente(), Filtro(prov, sucursales, Nothing, Nothing, "")))
                                                                  Catch ex As Exception
                                                                      Return Falla(ex)
                                                                  End Try
                                                              End Function)

        ' ── GET /api/compras/junta-proveedor/articulos: lista de articulos del proveedor con precio ──
        app.MapGet("/api/compras/junta-proveedor/articulos", Function(prov As String, sucursales As String, desde As Date?, hasta As Date?) As IResult
                                                                 Dim denegado = PermisosApi.Denegado("cxpJuntaProveedor")
                                                                 If denegado IsNot Nothing Then Return denegado
                                                                 Try
                                                                     Return Results.Ok(JuntaProveedorPos.Articulos(Fuente(), Filtro(prov, sucursales, desde, hasta, "")))
                                                                 Catch ex As Exception
                                                                     Return Falla(ex)
                                                                 End Try
                                                             End Function)

        ' ── GET /api/compras/junta-proveedor/articulo: detalle de precios y fechas de un articulo ──
        app.MapGet("/api/compras/junta-proveedor/articulo", Function(prov As String, sucursales As String, desde As Date?, hasta As Date?, articulo As String) As IResult
                                                                Dim denegado = PermisosApi.Denegado("cxpJuntaProveedor")
                                                                If denegado IsNot Nothing Then Return denegado
                                                                ' A missing or blank articulo is rejected with a
                                                                ' fixed 400 message before any source is built, so
                                                                ' JuntaProveedorPos.Articulo never receives an empty
                                                                ' key. This check sits outside the Try, and the
                                                                ' other routes do not validate their parameters
                                                                ' here.
                                                                If String.IsNullOrWhiteSpace(articulo) Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Falta el articulo."})
                                                                Try
                                                                    Return Results.Ok(JuntaProveedorPos.Articulo(Fuente(), Filtro(prov, sucursales, desde, hasta, ""), articulo))
                                                                Catch ex As Exception
                                                                    Return Falla(ex)
                                                                End Try
                                                            End Function)

        ' ── GET /api/compras/junta-proveedor/documentos: libro auxiliar de cabeceras ──
        ' Devuelve DataTableJsonDTO.
        app.MapGet("/api/compras/junta-proveedor/documentos", Function(prov As String, sucursales As String, desde As Date?, hasta As Date?, familia As String, texto As String, limite As Integer?) As IResult
                                                                  Dim denegado = PermisosApi.Denegado("cxpJuntaProveedor")
                                                                  If denegado IsNot Nothing Then Return denegado
                                                                  Try
                                                                      ' Defaults are applied at this point. A missing
                                                                      ' familia becomes "", and a missing limite becomes
                                                                      ' 500. For example, ?limite=50 passes 50, and
                                                                      ' omitting it passes 500. The texto value goes into
                                                                      ' the filter, which makes this the only route where
                                                                      ' a request text reaches Resolver.
                                                                      Return Results.Ok(JuntaProveedorPos.Documentos(Fuente(), Filtro(prov, sucursales, desde, hasta, texto), If(familia, ""), If(limite, 500)))
                                                                  Catch ex As Exception
                                                                      Return Falla(ex)
                                                                  End Try
                                                              End Function)

        ' ── GET /api/compras/junta-proveedor/documento: detalle de un documento del libro ──
        app.MapGet("/api/compras/junta-proveedor/documento", Function(prov As String, llave As String) As IResult
                                                                 Dim denegado = PermisosApi.Denegado("cxpJuntaProveedor")
                                                                 If denegado IsNot Nothing Then Return denegado
                                                                 Try
                                                                     ' The filter is built from prov alone, with empty
                                                                     ' sucursales, no dates and no text, so the lookup
                                                                     ' depends only on prov and llave. llave is not
                                                                     ' checked here and goes to Documento even when it is
                                                                     ' missing.
                                                                     Dim det = JuntaProveedorPos.Documento(Fuente(), Filtro(prov, "", Nothing, Nothing, ""), llave)
                                                                     ' A Nothing result is reported as 404, not 400. The
                                                                     ' message covers both a document that does not exist
                                                                     ' and one that is cancelled, because this code
                                                                     ' cannot tell them apart.
                                                                     If det Is Nothing Then Return Results.NotFound(New ErrorResponseDTO With {.Mensaje = "No existe el documento (o esta cancelado)."})
                                                                     Return Results.Ok(det)
                                                                 Catch ex As Exception
                                                                     Return Falla(ex)
                                                                 End Try
                                                             End Function)

        ' ── POST /api/compras/junta-proveedor/grupos: crear o editar un grupo de proveedores ──
        app.MapPost("/api/compras/junta-proveedor/grupos", Function(req As JuntaProveedorPos.GrupoJuntaDTO) As IResult
                                                               Dim denegado = PermisosApi.Denegado("cxpJuntaProveedor")
                                                               If denegado IsNot Nothing Then Return denegado
                                                               Try
                                                                   ' The DTO comes from the JSON request body. The user
                                                                   ' ID is taken from Sesion.UsuarioActualID, not from
                                                                   ' the request. The response contains only the Id
                                                                   ' returned by GuardarGrupo, which the client needs
                                                                   ' to refer to the group afterwards.
                                                                   Return Results.Ok(New With {.Id = JuntaProveedorPos.GuardarGrupo(req, Sesion.UsuarioActualID)})
                                                               Catch ex As Exception
                                                                   Return Falla(ex)
                                                               End Try
                                                           End Function)

        ' ── DELETE /api/compras/junta-proveedor/grupos/{id}: borra un grupo ──
        app.MapDelete("/api/compras/junta-proveedor/grupos/{id}", Function(id As Integer) As IResult
                                                                      ' id is bound from the route segment as an Integer.
                                                                      ' A non-numeric segment fails binding before this
                                                                      ' handler runs, so the permission check and
                                                                      ' BorrarGrupo are never reached in that case.
                                                                      Dim denegado = PermisosApi.Denegado("cxpJuntaProveedor")
                                                                      If denegado IsNot Nothing Then Return denegado
                                                                      Try
                                                                          ' When BorrarGrupo returns without throwing, the
                                                                          ' route always answers {ok: true}. Only an exception
                                                                          ' from BorrarGrupo produces a different response,
                                                                          ' which is a 400 through Falla.
                                                                          JuntaProveedorPos.BorrarGrupo(id)
                                                                          Return Results.Ok(New With {.ok = True})
                                                                      Catch ex As Exception
                                                                          Return Falla(ex)
                                                                      End Try
                                                                  End Function)

    End Sub

End Module
End Namespace
