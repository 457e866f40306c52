' Maps the endpoints that read and save ticket rounding per branch through RedondeoTicketPos.
' Listing and saving require the "sisSucursales" permission, and a non-Nothing result from
' PermisosApi.Denegado is returned as is. The per-branch read has no permission check. That read
' answers with the branch configuration, switched off with a zero step when the given document
' type is not rounded.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL

    Public Module RedondeoEndpoints

        Public Sub Mapear(app As WebApplication)

            app.MapGet("/api/redondeo", Function() As IResult
                                            Dim denegado = PermisosApi.Denegado("sisSucursales")
                                            If denegado IsNot Nothing Then Return denegado
                                            Try
                                                Return Results.Ok(RedondeoTicketPos.Listar())
                                            Catch ex As Exception
                                                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                            End Try
                                        End Function)

            ' sucursalId is bound from the route and tipo from the query string. Without tipo, the
            ' stored configuration is returned untouched.
            app.MapGet("/api/redondeo/sucursal/{sucursalId}", Function(sucursalId As Integer, tipo As String) As IResult
                                                                  Try
                                                                      Dim cfg = RedondeoTicketPos.ConfiguracionDeSucursal(sucursalId)
                                                                      ' Si el tipo de documento no se redondea, se va
                                                                      ' apagado y con el paso en cero.
                                                                      If tipo IsNot Nothing AndAlso Not RedondeoTicketPos.AplicaATipo(tipo) Then
                                                                          cfg.Activo = False
                                                                          cfg.Paso = 0D
                                                                      End If
                                                                      Return Results.Ok(cfg)
                                                                  Catch ex As Exception
                                                                      Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                                  End Try
                                                              End Function)

            app.MapPost("/api/redondeo", Function(req As RedondeoTicketPos.ConfiguracionSucursalDTO) As IResult
                                             Dim denegado = PermisosApi.Denegado("sisSucursales")
                                             If denegado IsNot Nothing Then Return denegado
                                             Try
                                                 RedondeoTicketPos.Guardar(req.SucursalId, req.Activo, req.Paso)
                                                 ' The message follows req and not the stored values.
                                                 ' For example, Activo True with Paso 0.5 reads
                                                 ' "multiplos de 0.50", and Activo False gives the
                                                 ' centavos message. ToString uses the current
                                                 ' culture, so the decimal separator may vary.
                                                 Return Results.Ok(New ResultadoSimpleDTO With {
                                                     .Exito = True,
                                                     .Mensaje = If(req.Activo, "El ticket va a cerrar en multiplos de " & req.Paso.ToString("0.00") & ".", "El ticket vuelve a cobrarse con centavos.")
                                                     })
                                             Catch ex As Exception
                                                 Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                             End Try
                                         End Function)

        End Sub

    End Module

End Namespace
