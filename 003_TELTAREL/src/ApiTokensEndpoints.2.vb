' Exposes three endpoints that list, issue and revoke automation keys, all delegating storage to
' ApiTokenServidor. Every handler first calls SoloPersonaConPermiso and carries on only when it
' returns Nothing. Issuing holds _candadoEmitir from Generar through the lookup of the new key's
' Id, so the two calls act as one step. Audit entries through Bitacora are written only after the
' store call succeeds, and their failures are ignored. Exceptions from the store come back as 400
' with the exception text.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL

    ''' <summary>
    '''  Las llaves de automatizacion. Se generan y se revocan SOLO desde la
    '''  aplicacion, por una persona con el permiso "sisApiTokens"; un token de
    '''  integracion no puede emitir otro. Por eso la emision exige una sesion
    '''  de personal y no un token.
    ''' </summary>
    Public Module ApiTokensEndpoints

        ''' <summary>
        ''' The permission name passed to PermisosApi.Denegado, which SoloPersonaConPermiso checks
        ''' for all three endpoints.
        ''' </summary>
        Public Const Permiso As String = "sisApiTokens"

        ''' <summary>Serializa la emision para que la llave mas nueva sea la recien emitida.</summary>
        Private ReadOnly _candadoEmitir As New Object()

        ''' <summary>
        ''' Returns Nothing when the caller may proceed, or else the ready error response. The
        ''' integration test runs first, so an integration session gets this 403 whatever
        ''' permissions it holds, and PermisosApi.Denegado is never consulted for it.
        ''' </summary>
        Private Function SoloPersonaConPermiso() As IResult
            If Sesion.EsIntegracion Then
                Return Results.Json(
                    New ErrorResponseDTO With {
                        .Mensaje = "Las llaves de automatizacion se emiten y se revocan desde la aplicacion, con un usuario que tenga el permiso. Una integracion no puede emitirse otra."
                    },
                    statusCode:=403)
            End If
            Return PermisosApi.Denegado(Permiso)
        End Function

        Public Sub Mapear(app As WebApplication)

            ' Returns key metadata only: the projection copies six descriptive fields and no token
            ' value.
            app.MapGet("/api/sistema/api-tokens", Function() As IResult
                                                      Dim denegado = SoloPersonaConPermiso()
                                                      If denegado IsNot Nothing Then Return denegado
                                                      Try
                                                          Dim lista = ApiTokenServidor.Listar()
                                                          ' ToList forces the lazy Select to run inside the
                                                          ' Try, so an error raised while enumerating the list
                                                          ' is caught here and not later during serialization.
                                                          Return Results.Ok(lista.Select(Function(t) New ApiTokenVistaDTO With {
                                                                .Id = t.Id,
                                                                .Etiqueta = t.Etiqueta,
                                                                .CreadoEn = t.CreadoEn,
                                                                .UltimoUsoEn = t.UltimoUsoEn,
                                                                .UltimoUsoIp = t.UltimoUsoIp,
                                                                .RevocadoEn = t.RevocadoEn
                                                            }).ToList())
                                                      Catch ex As Exception
                                                          Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                      End Try
                                                  End Function)

            app.MapPost("/api/sistema/api-tokens/generar", Function(req As GenerarApiTokenRequestDTO) As IResult
                                                               Dim denegado = SoloPersonaConPermiso()
                                                               If denegado IsNot Nothing Then Return denegado
                                                               ' A missing body or a missing label both become "",
                                                               ' and Trim makes a label of only spaces count as
                                                               ' empty.
                                                               Dim etiqueta As String = If(req?.Etiqueta, "").Trim()
                                                               If etiqueta = "" Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Ponle un nombre a la llave (para quien es o para que sirve): sin eso, el dia que haya cinco nadie sabra cual revocar."})
                                                               Try
                                                                   SyncLock _candadoEmitir
                                                                   Dim token As String = ApiTokenServidor.Generar(etiqueta)
                                                                   ' Generar hands back only the token text, so the Id
                                                                   ' is recovered by listing: the unrevoked key with
                                                                   ' the latest CreadoEn. If none matches, id stays
                                                                   ' Nothing and the response sends "". If two keys
                                                                   ' share the same CreadoEn, this code sets no order
                                                                   ' between them.
                                                                   Dim id As String = ApiTokenServidor.Listar().
                                                                   Where(Function(t) Not t.RevocadoEn.HasValue).
                                                                   OrderByDescending(Function(t) t.CreadoEn).
                                                                   Select(Function(t) t.Id).FirstOrDefault()
                                                                   ' An audit failure is swallowed, so the caller still
                                                                   ' receives the token that was already generated and
                                                                   ' stored.
                                                                   Try
                                                                       Bitacora.RegistrarBitacora("GENERAR_API_TOKEN", "api_token", id, "Llave de automatizacion: " & etiqueta)
                                                                   Catch
                                                                   End Try
                                                                   ' Returning from inside SyncLock releases the lock
                                                                   ' on the way out, even when an exception is thrown.
                                                                   Return Results.Ok(New ApiTokenGeneradoDTO With {.Id = If(id, ""), .Token = token})
                                                                   End SyncLock
                                                               Catch ex As Exception
                                                                   ' Reached when Generar or Listar throws. The lock
                                                                   ' has already been released here.
                                                                   Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                               End Try
                                                           End Function)

            app.MapPost("/api/sistema/api-tokens/revocar", Function(req As RevocarApiTokenRequestDTO) As IResult
                                                               Dim denegado = SoloPersonaConPermiso()
                                                               If denegado IsNot Nothing Then Return denegado
                                                               ' The Id is normalised the same way as the label on
                                                               ' issue, so a missing body or an Id of only spaces
                                                               ' is rejected before the store is touched.
                                                               Dim id As String = If(req?.Id, "").Trim()
                                                               If id = "" Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Falta cual llave revocar."})
                                                               Try
                                                                   ' A False result from Revocar ends with a 400 and
                                                                   ' writes no audit entry.
                                                                   If Not ApiTokenServidor.Revocar(id) Then
                                                                       Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "No hay una llave vigente con ese id."})
                                                                   End If
                                                                   ' The audit runs only after a successful revocation,
                                                                   ' and its failure is ignored, so the revocation
                                                                   ' still answers 200.
                                                                   Try
                                                                       Bitacora.RegistrarBitacora("REVOCAR_API_TOKEN", "api_token", id, "Llave revocada")
                                                                   Catch
                                                                   End Try
                                                                   Return Results.Ok()
                                                               Catch ex As Exception
                                                                   Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                               End Try
                                                           End Function)

        End Sub

    End Module

End Namespace
