' Maps endpoints that read and save lock settings for a branch and for a register, together with
' the request bodies the two saves bind. Each handler accepts either posCandados or a second
' permission, which is crudSucursales for branches and posCajas for registers. When both are
' missing, it answers with PermisosApi.Denegado("posCandados"). Before calling CandadosPos, each
' save also checks the body's UsuarioId with UsuarioNoCoincide. Any exception from CandadosPos
' becomes a 400 carrying its message.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Namespace TELTAREL
Public Class GuardarCandadosSucursalRequestDTO
    Public Property SucursalId As Integer
    ''' <summary>
    ''' The switches are nullable, so a field left out of the JSON reaches GuardarSucursal as
    ''' Nothing rather than False. What Nothing means there is decided by GuardarSucursal.
    ''' </summary>
    Public Property BloquearVentaBajoCosto As Boolean?
    Public Property MorosoAutomatico As Boolean?
    ''' <summary>
    ''' This is a nullable count, forwarded unchanged, so Nothing and 0 stay distinct.
    ''' </summary>
    Public Property MorosoGraciaDias As Integer?
    Public Property EfectivoSoloConRepositorio As Boolean?
    Public Property CrucePideAutorizacion As Boolean?
    Public Property SaldoNegativoPermitido As Boolean?
    Public Property FacturarSoloClienteValidadoSat As Boolean?
    Public Property ConsultasTodasLasCajas As Boolean?
    ''' <summary>
    ''' This id must pass UsuarioNoCoincide before the branch save runs.
    ''' </summary>
    Public Property UsuarioId As Integer
End Class

Public Class GuardarCandadosCajaRequestDTO
    Public Property CajaId As Integer
    ''' <summary>
    ''' These are nullable like the branch switches and are forwarded to GuardarCaja as they arrive.
    ''' </summary>
    Public Property ExigeAutorizacionCambioPrecio As Boolean?
    Public Property ExigeAutorizacionCancelarMovimiento As Boolean?
    ''' <summary>
    ''' This plain string is passed through without validation here.
    ''' </summary>
    Public Property EquipoTurno As String
    Public Property UsuarioId As Integer
End Class

Public Module CandadosEndpoints
    Public Sub Mapear(app As WebApplication)

        app.MapGet("/api/candados/sucursal/{sucursalId}",
            Function(sucursalId As Integer) As IResult
                ' Access is denied only when both permissions are missing; either one alone is
                ' enough to read.
                If Not Sesion.TienePermiso("posCandados") AndAlso Not Sesion.TienePermiso("crudSucursales") Then
                    Return PermisosApi.Denegado("posCandados")
                End If
                Try
                    Return Results.Ok(CandadosPos.Obtener(sucursalId))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/candados/sucursal",
            Function(req As GuardarCandadosSucursalRequestDTO) As IResult
                If Not Sesion.TienePermiso("posCandados") AndAlso Not Sesion.TienePermiso("crudSucursales") Then
                    Return PermisosApi.Denegado("posCandados")
                End If
                Dim deny = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
                If deny IsNot Nothing Then Return deny

                Try
                    ' The positional order differs from the DTO: UsuarioId goes third, right after
                    ' BloquearVentaBajoCosto. Any change to the GuardarSucursal signature must
                    ' keep these arguments aligned.
                    Return Results.Ok(CandadosPos.GuardarSucursal(req.SucursalId, req.BloquearVentaBajoCosto, req.UsuarioId, req.MorosoAutomatico, req.MorosoGraciaDias, req.EfectivoSoloConRepositorio, req.CrucePideAutorizacion, req.SaldoNegativoPermitido, req.FacturarSoloClienteValidadoSat, req.ConsultasTodasLasCajas))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/candados/caja",
            Function(req As GuardarCandadosCajaRequestDTO) As IResult
                ' Register saves accept posCajas as the alternative permission, where branch
                ' endpoints accept crudSucursales.
                If Not Sesion.TienePermiso("posCandados") AndAlso Not Sesion.TienePermiso("posCajas") Then
                    Return PermisosApi.Denegado("posCandados")
                End If
                Dim deny = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
                If deny IsNot Nothing Then Return deny

                Try
                    ' UsuarioId is passed last here, unlike the branch save.
                    Return Results.Ok(CandadosPos.GuardarCaja(req.CajaId, req.ExigeAutorizacionCambioPrecio, req.ExigeAutorizacionCancelarMovimiento, req.EquipoTurno, req.UsuarioId))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                End Try
            End Function)
    End Sub
End Module
End Namespace
