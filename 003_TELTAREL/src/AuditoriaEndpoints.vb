' Maps the audit HTTP API onto the web application. The GET endpoints return reports on
' authorizations, cancelled documents, CFDI cancellations, the behavior log, executed processes
' and catalog changes. Two POST endpoints write authorizations and log entries. Most handlers
' first ask PermisosApi.Denegado about one permission key and return its result when it is not
' Nothing. Otherwise they pass their query parameters to a data-layer method and send its result
' as JSON through DataTableJson.AJson. The POST handlers use Sesion for the current user, and only
' some handlers turn exceptions into a 400 with the exception message.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports TELTAREL

Namespace TELTAREL
''' <summary>
''' Body of the catalogos/estado response: Desde comes from AuditoriaCatalogosPos.ObtenerInicio and
''' may be Nothing, and TablasVigiladas comes from ContarTablasVigiladas.
''' </summary>
Public Class AuditoriaCatalogosEstadoDTO
    Public Property Desde As DateTime?
    Public Property TablasVigiladas As Integer
End Class

''' <summary>
''' Body of registrar-autorizacion; Motivo and a positive UsuarioAutorizoId are required, and
''' UsuarioSolicitoId is bound but the handler sends Sesion.UsuarioActualID in its place.
''' </summary>
Public Class RegistrarAutorizacionRequestDTO
    Public Property TipoDocumentoId As Integer?
    Public Property TipoDocumentoCodigo As String
    Public Property Motivo As String
    Public Property UsuarioSolicitoId As Integer
    Public Property UsuarioAutorizoId As Integer
    Public Property UsuarioAutorizoNombre As String
    Public Property Entidad As String
    Public Property EntidadId As String
    Public Property ValorOriginal As String
    Public Property ValorNuevo As String
    Public Property Detalle As String
    Public Property DocumentoId As Long?
    Public Property CajaId As Integer?
    Public Property Ficha As String
End Class

''' <summary>
''' Body of bitacora/registrar; only Accion is validated, and the other fields are passed on as
''' received, including Nothing.
''' </summary>
Public Class RegistrarBitacoraRequestDTO
    Public Property Accion As String
    Public Property Entidad As String
    Public Property EntidadId As String
    Public Property Detalle As String
End Class

Public Module AuditoriaEndpoints
    ''' <summary>
    ''' Registers every route on app; each lambda runs per request and reads session and permissions
    ''' at that moment.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)

        '--- Reporte de autorizaciones -----------------------------
        app.MapGet("/api/auditoria/autorizaciones",
            Function(desde As DateTime, hasta As DateTime, filtro As String) As IResult
                ' Denegado returns Nothing when access is allowed, else a ready IResult that is
                ' returned unchanged; desde and hasta are non-nullable, so both must be bound from
                ' the request, while filtro may be Nothing.
                Dim rechazo = PermisosApi.Denegado("sisAutorizaciones") : If rechazo IsNot Nothing Then Return rechazo
                Return Results.Ok(DataTableJson.AJson(AutorizacionesReportePos.ObtenerAutorizaciones(desde, hasta, filtro)))
            End Function)

        '--- Kardex de documentos cancelados -----------------------
        app.MapGet("/api/auditoria/cancelaciones",
            Function(desde As DateTime, hasta As DateTime, filtro As String, usuario As String,
                     sucursalId As Integer?, modulo As String) As IResult
                ' Uses its own permission key; sucursalId stays nullable and is passed through to
                ' the query as is.
                Dim rechazo = PermisosApi.Denegado("posHistorialCancelaciones") : If rechazo IsNot Nothing Then Return rechazo
                Return Results.Ok(DataTableJson.AJson(DocumentosPos.ObtenerHistorialCancelaciones(desde, hasta, filtro, usuario, sucursalId, modulo)))
            End Function)

        '--- Cancelaciones CFDI -------------------------------------
        app.MapGet("/api/auditoria/cancelaciones-cfdi",
            Function(desde As DateTime, hasta As DateTime, filtro As String, sucursalId As Integer?) As IResult
                ' Unlike the plain reports, this call and the catalog calls below are wrapped so a
                ' failure returns 400 with ex.Message instead of propagating.
                Dim rechazo = PermisosApi.Denegado("fisConsultaCfdi") : If rechazo IsNot Nothing Then Return rechazo
                Try
                    Return Results.Ok(DataTableJson.AJson(IntegridadModulosPos.ObtenerCancelacionesCfdi(desde, hasta, sucursalId, filtro)))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                End Try
            End Function)

        '--- Bitacora general de comportamiento ---------------------
        app.MapGet("/api/auditoria/bitacora",
            Function(desde As DateTime, hasta As DateTime, filtro As String, usuario As String, accion As String,
                     modulo As String, formulario As String) As IResult
                Dim rechazo = PermisosApi.Denegado("sisBitacoraGeneral") : If rechazo IsNot Nothing Then Return rechazo
                Return Results.Ok(DataTableJson.AJson(Bitacora.ObtenerBitacora(desde, hasta, filtro, usuario, accion, modulo, formulario)))
            End Function)

        app.MapGet("/api/auditoria/bitacora-valores-filtro",
            Function(desde As DateTime, hasta As DateTime) As IResult
                ' Either of two permissions opens the filter values, since both the log and the
                ' processes screens use them; when neither is held, the rejection is built under
                ' the sisBitacoraGeneral key.
                If Not (Sesion.TienePermiso("sisBitacoraGeneral") OrElse Sesion.TienePermiso("sisProcesosEjecutados")) Then
                    Return PermisosApi.Denegado("sisBitacoraGeneral")
                End If
                Return Results.Ok(DataTableJson.AJson(Bitacora.ObtenerValoresFiltroBitacora(desde, hasta)))
            End Function)

        '--- Procesos ejecutados -------------------------------------
        app.MapGet("/api/auditoria/procesos-ejecutados",
            Function(desde As DateTime, hasta As DateTime, usuario As String) As IResult
                ' Only usuario narrows the result besides the date range.
                Dim rechazo = PermisosApi.Denegado("sisProcesosEjecutados") : If rechazo IsNot Nothing Then Return rechazo
                Return Results.Ok(DataTableJson.AJson(Bitacora.ObtenerProcesosEjecutados(desde, hasta, usuario)))
            End Function)

        '--- Registro de autorizaciones (cliente) --------------------
        ' El usuario que requirio la autorizacion se toma de la sesion.
        app.MapPost("/api/auditoria/registrar-autorizacion",
            Function(req As RegistrarAutorizacionRequestDTO) As IResult
                ' A current user ID of 0 means no session; this is checked before the body so a
                ' valid body cannot be recorded anonymously.
                If Sesion.UsuarioActualID = 0 Then Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = "Sesion invalida."})
                ' Null body, blank or whitespace Motivo, or an authorizer ID of 0 or less are
                ' rejected; for example, UsuarioAutorizoId = 0 returns this message.
                If req Is Nothing OrElse String.IsNullOrWhiteSpace(req.Motivo) OrElse req.UsuarioAutorizoId <= 0 Then
                    Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = "Una autorizacion necesita motivo y quien la autorizo."})
                End If
                ' The requester is always the session user, whatever UsuarioSolicitoId says; all
                ' other fields go through unchecked, including null optional IDs.
                AutorizacionesReportePos.RegistrarAutorizacion(req.TipoDocumentoId, req.TipoDocumentoCodigo, req.Motivo,
                    Sesion.UsuarioActualID, req.UsuarioAutorizoId, req.UsuarioAutorizoNombre, req.Entidad, req.EntidadId,
                    req.ValorOriginal, req.ValorNuevo, req.Detalle, req.DocumentoId, req.CajaId, req.Ficha)
                Return Results.Ok()
            End Function)

        '--- Registrar accion en bitacora (desde el cliente) ---------
        app.MapPost("/api/bitacora/registrar",
            Function(req As RegistrarBitacoraRequestDTO) As IResult
                ' This route has no permission check, only the session-free Accion check, so any
                ' caller reaching it can add a log entry.
                If req Is Nothing OrElse String.IsNullOrWhiteSpace(req.Accion) Then
                    Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = "Falta la accion."})
                End If
                ' Bitacora.RegistrarBitacora receives no user argument here.
                Bitacora.RegistrarBitacora(req.Accion, req.Entidad, req.EntidadId, req.Detalle)
                Return Results.Ok()
            End Function)

        '--- Cambios en catalogos -----------------------------------
        app.MapGet("/api/auditoria/catalogos",
            Function(desde As DateTime, hasta As DateTime, tabla As String, usuario As String,
                     campo As String, filtro As String, soloFueraDeLaApp As Boolean?) As IResult
                ' A missing soloFueraDeLaApp becomes False through GetValueOrDefault, so the
                ' default is not to filter.
                Dim rechazo = PermisosApi.Denegado("sisAuditoriaCatalogos") : If rechazo IsNot Nothing Then Return rechazo
                Try
                    Return Results.Ok(DataTableJson.AJson(
                        AuditoriaCatalogosPos.ObtenerCambios(desde, hasta, tabla, usuario, campo,
                                                             filtro, soloFueraDeLaApp.GetValueOrDefault())))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' The history of one record has no date range; tabla and registroId identify it and are
        ' passed as strings.
        app.MapGet("/api/auditoria/catalogos/historial",
            Function(tabla As String, registroId As String) As IResult
                Dim rechazo = PermisosApi.Denegado("sisAuditoriaCatalogos") : If rechazo IsNot Nothing Then Return rechazo
                Try
                    Return Results.Ok(DataTableJson.AJson(AuditoriaCatalogosPos.ObtenerHistorial(tabla, registroId)))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Supplies the distinct values for the catalog filter fields within the date range.
        app.MapGet("/api/auditoria/catalogos/valores-filtro",
            Function(desde As DateTime, hasta As DateTime) As IResult
                Dim rechazo = PermisosApi.Denegado("sisAuditoriaCatalogos") : If rechazo IsNot Nothing Then Return rechazo
                Try
                    Return Results.Ok(DataTableJson.AJson(AuditoriaCatalogosPos.ObtenerValoresFiltro(desde, hasta)))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/auditoria/catalogos/estado",
            Function() As IResult
                Dim rechazo = PermisosApi.Denegado("sisAuditoriaCatalogos") : If rechazo IsNot Nothing Then Return rechazo
                Try
                    ' Two separate calls fill the status; if either throws, the whole response
                    ' becomes a 400.
                    Return Results.Ok(New AuditoriaCatalogosEstadoDTO() With {
                        .Desde = AuditoriaCatalogosPos.ObtenerInicio(),
                        .TablasVigiladas = AuditoriaCatalogosPos.ContarTablasVigiladas()})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                End Try
            End Function)

    End Sub

End Module
End Namespace
