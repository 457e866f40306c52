' Registers the HTTP routes that read and save POS locks, either for a whole branch or for a
' single register, and hands the real work to CandadosPos. Each handler checks session permissions
' first. The two save routes then run the PermisosApi user check, and only after both pass do they
' call the save routine. An exception thrown inside a handler's Try becomes a 400 response whose
' body carries the exception message.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
'======================================================================================
' CandadosEndpoints.vb
' Endpoints para leer y GUARDAR los candados de POS. La logica vive en CandadosPos.vb.
'
'  GET  /api/candados/sucursal/{id}  -> candados de una sucursal
'  POST /api/candados/sucursal       -> guarda los candados de una sucursal
'  POST /api/candados/caja           -> guarda los candados POR CAJA
'======================================================================================

Public Module CandadosEndpoints
    ''' <summary>
    ''' Must run during startup on the built WebApplication, because none of these routes is
    ''' reachable until it has been called.
    ''' </summary>
    Public Sub Mapear(app As Microsoft.AspNetCore.Builder.WebApplication)
        ' GET /api/candados/sucursal/{id}  (lee candados de la sucursal)
        app.MapGet("/api/candados/sucursal/{sucursalId}",
            Function(sucursalId As Integer) As IResult
                ' Either permission is enough to pass. The denial always names posCandados, even
                ' when the caller has neither permission.
                If Not Sesion.TienePermiso("posCandados") AndAlso Not Sesion.TienePermiso("crudSucursales") Then
                    Return PermisosApi.Denegado("posCandados")
                End If
                Try
                    ' The route template's {sucursalId} binds by name to this lambda parameter, so
                    ' renaming only one of them breaks the binding.
                    Return Results.Ok(CandadosPos.Obtener(sucursalId))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' POST /api/candados/sucursal  (guarda los candados de sucursal)
        app.MapPost("/api/candados/sucursal",
            Function(req As GuardarCandadosSucursalRequestDTO) As IResult
                If Not Sesion.TienePermiso("posCandados") AndAlso Not Sesion.TienePermiso("crudSucursales") Then
                    Return PermisosApi.Denegado("posCandados")
                End If
                ' Runs after the permission check and before the Try, so a non-Nothing result here
                ' ends the request without anything being saved.
                Dim noCoincide = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
                If noCoincide IsNot Nothing Then Return noCoincide
                Try
                    ' Arguments are passed by position, so their order must match
                    ' GuardarSucursal's parameter list. Swapping two flags of the same type would
                    ' still compile but would store values in the wrong locks.
                    Return Results.Ok(CandadosPos.GuardarSucursal(req.SucursalId, req.BloquearVentaBajoCosto, req.UsuarioId, req.MorosoAutomatico, req.MorosoGraciaDias, req.EfectivoSoloConRepositorio, req.CrucePideAutorizacion, req.SaldoNegativoPermitido, req.FacturarSoloClienteValidadoSat, req.ConsultasTodasLasCajas, req.CreditoSiemprePideClave, req.CreditoSinAutoautorizar, req.DevolucionDeCajaVenta, req.KioscoPidePrecioCosto))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' POST /api/candados/caja  (guarda los candados POR CAJA)
        app.MapPost("/api/candados/caja",
            Function(req As GuardarCandadosCajaRequestDTO) As IResult
                ' Register-level saves accept posCajas as the alternative permission, where the
                ' branch routes accept crudSucursales.
                If Not Sesion.TienePermiso("posCandados") AndAlso Not Sesion.TienePermiso("posCajas") Then
                    Return PermisosApi.Denegado("posCandados")
                End If
                Dim noCoincide = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
                If noCoincide IsNot Nothing Then Return noCoincide
                Try
                    ' The same positional rule applies here. UsuarioId sits fourth, between
                    ' EquipoTurno and ArqueoOtroEquipo.
                    Return Results.Ok(CandadosPos.GuardarCaja(req.CajaId, req.ExigeAutorizacionCambioPrecio, req.ExigeAutorizacionCancelarMovimiento, req.EquipoTurno, req.UsuarioId, req.ArqueoOtroEquipo))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)
    End Sub
End Module
End Namespace
