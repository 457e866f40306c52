Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL

    ''' <summary>
    ''' Listar, emitir y revocar las llaves con las que entra una integracion que no es
    ''' una persona: otro sistema administrativo, un ERP, scripts. Emitir y revocar la llave
    ''' NO se da con una llave: solo quien si es persona y trae el permiso lo hace.
    ''' </summary>
    Public Module ApiTokensEndpoints

        Public Const Permiso As String = "sisApiTokens"

        ''' <summary>Serializa la emision para que la llave mas nueva sea la recien emitida.</summary>
        Private ReadOnly _candadoEmitir As New Object()

        ''' <summary>Rechaza a las integraciones; lo demas lo decide PermisosApi con el permiso del modulo.</summary>
        Private Function SoloPersonaConPermiso() As IResult
            ' Integrations are rejected before the permission check, so holding the permission
            ' never lets an integration list, issue or revoke keys.
            If Sesion.EsIntegracion Then
                Return Results.Json(New ErrorResponseDTO With {.Mensaje = "Las llaves de automatizacion se emiten y se revocan desde la aplicacion, con un usuario que tenga el permiso. Una integracion no puede emitirse otra."}, statusCode:=403)
            End If
            ' Nothing means allowed, and every endpoint returns any non-Nothing result before
            ' doing work.
            Return PermisosApi.Denegado(Permiso)
        End Function

        Public Sub Mapear(app As WebApplication)

            ' ─────────────────────────────────────────────
            ' LISTAR: las llaves, sin el token
            ' ─────────────────────────────────────────────
            app.MapGet("/api/sistema/api-tokens",
                Function() As IResult
                    Dim err = SoloPersonaConPermiso()
                    If err IsNot Nothing Then Return err
                    Try
                        ' The projection leaves out the token itself, so the list only identifies
                        ' keys and shows their last use and revocation.
                        Dim lista = ApiTokenServidor.Listar().Select(Function(t) New ApiTokenVistaDTO With {
                            .Id = t.Id,
                            .Etiqueta = t.Etiqueta,
                            .CreadoEn = t.CreadoEn,
                            .UltimoUsoEn = t.UltimoUsoEn,
                            .UltimoUsoIp = t.UltimoUsoIp,
                            .RevocadoEn = t.RevocadoEn}).ToList()
                        Return Results.Ok(lista)
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            ' ─────────────────────────────────────────────
            ' EMITIR: devuelve el token una sola vez; el listado no lo muestra
            ' ─────────────────────────────────────────────
            app.MapPost("/api/sistema/api-tokens/generar",
                Function(req As GenerarApiTokenRequestDTO) As IResult
                    Dim err = SoloPersonaConPermiso()
                    If err IsNot Nothing Then Return err

                    ' A missing body or label counts as empty, and a label of only spaces is
                    ' rejected.
                    Dim etiqueta = (If(req?.Etiqueta, "")).Trim()
                    If etiqueta = "" Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Ponle un nombre a la llave (para quien es o para que sirve): sin eso, el dia que haya cinco nadie sabra cual revocar."})

                    Try
                        SyncLock _candadoEmitir
                        Dim token = ApiTokenServidor.Generar(etiqueta)
                        ' Generar returns only the token, so the new key's id is taken as the
                        ' newest unrevoked one. If none is found, the response carries an empty
                        ' id.
                        Dim nueva = ApiTokenServidor.Listar().
                            Where(Function(t) Not t.RevocadoEn.HasValue).OrderByDescending(Function(t) t.CreadoEn).Select(Function(t) t.Id).FirstOrDefault()

                        ' Audit failures are swallowed so the token, which cannot be shown again,
                        ' still reaches the caller.
                        Try : Bitacora.RegistrarBitacora("GENERAR_API_TOKEN", "api_token", nueva, "Llave de automatizacion: " & etiqueta) : Catch : End Try

                        Return Results.Ok(New ApiTokenGeneradoDTO With {.Id = If(nueva, ""), .Token = token})
                        End SyncLock
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            ' ─────────────────────────────────────────────
            ' REVOCAR: apaga la llave
            ' ─────────────────────────────────────────────
            app.MapPost("/api/sistema/api-tokens/revocar",
                Function(req As RevocarApiTokenRequestDTO) As IResult
                    Dim err = SoloPersonaConPermiso()
                    If err IsNot Nothing Then Return err

                    Dim id = (If(req?.Id, "")).Trim()
                    If id = "" Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Falta cual llave revocar."})

                    Try
                        ' False covers both an unknown id and a key that is already revoked.
                        If Not ApiTokenServidor.Revocar(id) Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "No hay una llave vigente con ese id."})
                        ' An audit failure here does not hide a revocation that has already
                        ' happened.
                        Try : Bitacora.RegistrarBitacora("REVOCAR_API_TOKEN", "api_token", id, "Llave revocada") : Catch : End Try
                        Return Results.Ok()
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)
        End Sub

    End Module

End Namespace
