' Registers the HTTP routes for payment goals: reading them, saving them, viewing them from a
' cash-register session, and recording a payment against one. Each handler runs a permission check
' through PermisosApi first and returns that result whenever it is not Nothing. The data work goes
' to MetasPagoPos, and the result is wrapped in Results.Ok. The write routes also require the
' body's UsuarioId to pass UsuarioNoCoincide. Exceptions caught from MetasPagoPos become 400
' responses that carry the exception message.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
''' <summary>Proyección Metas de Pago.</summary>
Public Module MetasPagoEndpoints

    ''' <summary>
    ''' Read routes accept this permission or "tesPagosDelDia", while saving a goal requires this
    ''' one alone.
    ''' </summary>
    Public Const PermisoMetas As String = "tesMetasPago"

    Public Sub Mapear(app As WebApplication)

        app.MapGet("/api/metas-pago",
            Function(sucursalId As Integer?, incluirCumplidas As Boolean?) As IResult
                Dim d = PermisosApi.Denegado({PermisoMetas, "tesPagosDelDia"})
                If d IsNot Nothing Then Return d
                ' Omitted query values become 0 for the branch and False for including fulfilled
                ' goals. This route has no Try, so an exception from Listar is not turned into a
                ' 400.
                Return Results.Ok(MetasPagoPos.Listar(If(sucursalId, 0), If(incluirCumplidas, False)))
            End Function)

        app.MapGet("/api/metas-pago/{id}",
            Function(id As Integer) As IResult
                Dim d = PermisosApi.Denegado({PermisoMetas, "tesPagosDelDia"})
                If d IsNot Nothing Then Return d
                Try
                    Return Results.Ok(MetasPagoPos.Obtener(id))
                Catch ex As Exception
                    ' Lookup failures, such as an id that Obtener rejects, come back as 400 with
                    ' the exception text rather than a 404.
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/metas-pago/guardar",
            Function(req As GuardarMetaPagoRequestDTO) As IResult
                Dim d = PermisosApi.Denegado({PermisoMetas})
                If d IsNot Nothing Then Return d
                ' The null check must come before UsuarioNoCoincide, which reads req.UsuarioId and
                ' would otherwise throw on a missing body.
                If req Is Nothing Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Falta la meta."})
                Dim noCoincide = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
                If noCoincide IsNot Nothing Then Return noCoincide
                Try
                    Return Results.Ok(New IdResponseDTO With {.Id = MetasPagoPos.Guardar(req)})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/metas-pago/caja/{sesionId}",
            Function(sesionId As Long) As IResult
                ' Access is checked with DenegadoSalvoCaja against this cash session instead of
                ' the plain permission list, so it depends on the session id as well as the user.
                Dim d = PermisosApi.DenegadoSalvoCaja(0, sesionId, "PAGO_PROVEEDORES", "posCajaPagoProveedores", {"cxpPago"})
                If d IsNot Nothing Then Return d
                Return Results.Ok(MetasPagoPos.ParaCaja(sesionId))
            End Function)

        app.MapPost("/api/metas-pago/abonar",
            Function(req As AbonarMetaPagoRequestDTO) As IResult
                ' This check comes before the permission step because choosing which check to run
                ' reads req.CajaSesionId.
                If req Is Nothing Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Falta el abono."})

                ' A positive CajaSesionId selects the cash-session check, and Nothing, 0 or a
                ' negative value falls back to the plain "cxpPago" permission. For example,
                ' CajaSesionId = 15 calls DenegadoSalvoCaja(0, 15, ...), while Nothing gives
                ' GetValueOrDefault() = 0 and calls Denegado({"cxpPago"}).
                Dim d = If(req.CajaSesionId.GetValueOrDefault() > 0,
                           PermisosApi.DenegadoSalvoCaja(0, req.CajaSesionId,
                                                         "PAGO_PROVEEDORES",
                                                         "posCajaPagoProveedores",
                                                         {"cxpPago"}),
                           PermisosApi.Denegado({"cxpPago"}))
                If d IsNot Nothing Then Return d

                Dim noCoincide = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
                If noCoincide IsNot Nothing Then Return noCoincide
                Try
                    Return Results.Ok(MetasPagoPos.Abonar(req))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

    End Sub

End Module
End Namespace
