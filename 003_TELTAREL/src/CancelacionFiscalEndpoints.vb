' Maps the fiscal cancellation endpoints: SAT reasons, a document summary, replacement candidates,
' replacement verification, the cancellation itself and a history. Every route except the reasons
' list first resolves a permission from the document type through PermisoDe and returns
' PermisosApi's denial when one is given. Exceptions from CancelacionFiscalPos or
' FichasAutorizacionPos become 400 responses through Falla. Cancelling a VENTA also consumes a
' supervisor authorization ficha before CancelacionFiscalPos.Cancelar runs.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
Public Module CancelacionFiscalEndpoints
    ''' <summary>
    ''' The type is trimmed and upper-cased, so " nomina " gives "nomFiscal"; Nothing, "VENTA" and
    ''' any unknown type all fall to "fisCancelarCfdi".
    ''' </summary>
    Private Function PermisoDe(tipo As String) As String
        Select Case (If(tipo, "")).Trim.ToUpperInvariant
            Case "CARTA_PORTE" : Return "logCartaPorteTimbrar"
            Case "NOMINA" : Return "nomFiscal"
            Case Else : Return "fisCancelarCfdi"
        End Select
    End Function

    Private Function Falla(ex As Exception) As IResult
        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
    End Function

    Public Sub Mapear(app As WebApplication)
        app.MapGet("/api/fiscal/cancelacion/motivos",
            Function() As IResult
                ' Each MotivosSat entry is indexed by position: 0 becomes Clave, 1 Nombre and 2
                ' Cuando.
                Return Results.Ok(CancelacionFiscalPos.MotivosSat.Select(Function(m) New With {.Clave = m(0), .Nombre = m(1), .Cuando = m(2)}).ToList())
            End Function)

        app.MapGet("/api/fiscal/cancelacion/ficha",
            Function(tipo As String, id As Long?) As IResult
                ' The permission check comes before the id check, so a caller without the
                ' permission is denied even when id is missing.
                Dim f = PermisosApi.Denegado(PermisoDe(tipo))
                If f IsNot Nothing Then Return f
                If Not id.HasValue Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Falta el id."})
                Try : Return Results.Ok(CancelacionFiscalPos.Ficha(tipo, id.Value))
                Catch ex As Exception : Return Falla(ex)
                End Try
            End Function)

        app.MapGet("/api/fiscal/cancelacion/sustitutos",
            Function(tipo As String, id As Long?) As IResult
                Dim f = PermisosApi.Denegado(PermisoDe(tipo))
                If f IsNot Nothing Then Return f
                If Not id.HasValue Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Falta el id."})
                Try : Return Results.Ok(CancelacionFiscalPos.Candidatos(tipo, id.Value))
                Catch ex As Exception : Return Falla(ex)
                End Try
            End Function)

        app.MapPost("/api/fiscal/cancelacion/verificar-sustituto",
            Function(req As VerificarSustitutoRequestDTO) As IResult
                ' The null-conditional lets a missing body reach the permission lookup as type
                ' Nothing, which maps to fisCancelarCfdi.
                Dim f = PermisosApi.Denegado(PermisoDe(req?.Tipo))
                If f IsNot Nothing Then Return f
                Try : Return Results.Ok(CancelacionFiscalPos.VerificarSustituto(req.Tipo, req.Id, req.Uuid))
                Catch ex As Exception : Return Falla(ex)
                End Try
            End Function)

        app.MapPost("/api/fiscal/cancelacion/cancelar",
            Function(req As CancelarFiscalRequestDTO) As IResult
                If req Is Nothing Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Falta la solicitud."})
                Dim f = PermisosApi.Denegado(PermisoDe(req.Tipo))
                If f IsNot Nothing Then Return f
                Dim noCoincide = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
                If noCoincide IsNot Nothing Then Return noCoincide
                Try
                    ' Only VENTA documents need an authorization ficha; the comparison trims the
                    ' type and ignores case.
                    If String.Equals((If(req.Tipo, "")).Trim, "VENTA", StringComparison.OrdinalIgnoreCase) Then
                        ' The early rejection applies only when no ficha is sent and the session
                        ' has no server token; with a token, an empty ficha is passed on to
                        ' ConsumirOFallar.
                        If String.IsNullOrWhiteSpace(req.Ficha) AndAlso String.IsNullOrEmpty(Sesion.Actual.TokenServidor) Then
                            Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "CANCELAR_CFDI[" & req.Id & "]: cancelar la factura ante el SAT necesita la autorizacion de un supervisor (el supervisor puede firmar la suya)."})
                        End If
                        ' The ficha is consumed for action CANCELAR_CFDI on ven_documentos with
                        ' the document id as text, before Cancelar runs; an exception from either
                        ' call ends in Falla.
                        FichasAutorizacionPos.ConsumirOFallar(req.Ficha, req.UsuarioId, "CANCELAR_CFDI", "ven_documentos", req.Id.ToString)
                    End If
                    Return Results.Ok(CancelacionFiscalPos.Cancelar(req.Tipo, req.Id, req.Motivo, req.UuidSustitucion, req.UsuarioId, Sesion.EmpresaActivaId))
                Catch ex As Exception : Return Falla(ex)
                End Try
            End Function)

        app.MapGet("/api/fiscal/cancelaciones",
            Function(desde As Date?, hasta As Date?, tipo As String, texto As String) As IResult
                ' A type is readable when its cancel permission is held; VENTA is also readable
                ' through fisConsultaCfdi.
                Dim lecturas = {"VENTA", "CARTA_PORTE", "NOMINA"}.Where(
                    Function(x) Sesion.TienePermiso(PermisoDe(x)) OrElse
                                (x = "VENTA" AndAlso Sesion.TienePermiso("fisConsultaCfdi"))).ToList()
                ' With no readable type, the denial is reported against fisCancelarCfdi.
                If lecturas.Count = 0 Then Return PermisosApi.Denegado("fisCancelarCfdi")
                Dim qTipo = (If(tipo, "")).Trim.ToUpperInvariant
                If qTipo <> "" AndAlso Not lecturas.Contains(qTipo) Then Return PermisosApi.Denegado(PermisoDe(qTipo))
                Try
                    ' Missing dates default to the span from one month before today through today.
                    Dim dt = CancelacionFiscalPos.Historial(If(desde, Date.Today.AddMonths(-1)), If(hasta, Date.Today), qTipo, texto)
                    ' With no type filter and fewer than all three types readable, rows whose
                    ' tipo_codigo is not readable are removed. ToList materializes the rows first,
                    ' so the table is not changed while it is being enumerated.
                    If qTipo = "" AndAlso lecturas.Count < 3 Then
                        For Each fila In dt.Select().Where(Function(x) Not lecturas.Contains(Convert.ToString(x("tipo_codigo")))).ToList()
                            dt.Rows.Remove(fila)
                        Next
                    End If
                    Return Results.Ok(DataTableJson.AJson(dt))
                Catch ex As Exception : Return Falla(ex)
                End Try
            End Function)
    End Sub
End Module
End Namespace
