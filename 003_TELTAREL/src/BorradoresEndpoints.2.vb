' Declares three request classes and maps the point-of-sale draft endpoints. Each handler requires
' a non-zero Sesion.UsuarioActualID and otherwise answers 401 before touching
' BorradoresDocumentoPos. After that check, the handler passes the work to BorradoresDocumentoPos,
' and any exception becomes a 400 carrying its message.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
    ''' <summary>
    ''' Request shape carrying a list of article ids and optional client and branch ids. The
    ''' nullable ids read as Nothing, not 0, when absent.
    ''' </summary>
    Public Class MotivoNoFacturableRequestDTO
        Public Property ArticuloIds As List(Of Integer)
        Public Property ClienteId As Integer?
        Public Property SucursalId As Integer?
    End Class

    ''' <summary>
    ''' Request shape with a Long payment id and an optional terminal id. A missing TerminalId stays
    ''' Nothing.
    ''' </summary>
    Public Class ReasignarPagoRequestDTO
        Public Property PagoId As Long
        Public Property TerminalId As Integer?
        Public Property RepositorioId As Integer
        Public Property Motivo As String
        Public Property UsuarioId As Integer
    End Class

    ''' <summary>
    ''' Request shape carrying two Long ids, a user id, and free-text Motivo and Ficha.
    ''' </summary>
    Public Class CancelarMovimientoCajaRequestDTO
        Public Property MovimientoId As Long
        Public Property CajaSesionId As Long
        Public Property UsuarioId As Integer
        Public Property Motivo As String
        Public Property Ficha As String
    End Class
End Namespace

Namespace TELTAREL

    ''' <summary>Borradores del punto de venta: guardar, listar, descartar y marcar
    ''' como convertido.</summary>
    Public Module BorradoresEndpoints

        Public Sub Mapear(app As WebApplication)

            app.MapPost("/api/borradores", Function(req As BorradoresDocumentoPos.GuardarBorradorRequestDTO) As IResult
                                                If Sesion.UsuarioActualID = 0 Then Return Results.Unauthorized()
                                                Try
                                                    ' UsuarioId is overwritten from the session, so any
                                                    ' value the client sent in the body is ignored.
                                                    req.UsuarioId = Sesion.UsuarioActualID
                                                    Return Results.Ok(New BorradorIdResponseDTO With {.Id = BorradoresDocumentoPos.Guardar(req)})
                                                Catch ex As Exception
                                                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                End Try
                                            End Function)

            ' tipo comes from the query string and is passed unchanged to Listar, including
            ' Nothing when the parameter is absent.
            app.MapGet("/api/borradores", Function(tipo As String) As IResult
                                               If Sesion.UsuarioActualID = 0 Then Return Results.Unauthorized()
                                               Try
                                                   Return Results.Ok(BorradoresDocumentoPos.Listar(tipo))
                                               Catch ex As Exception
                                                   Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                               End Try
                                           End Function)

            app.MapPost("/api/borradores/descartar", Function(req As BorradorAccionRequestDTO) As IResult
                                                          If Sesion.UsuarioActualID = 0 Then Return Results.Unauthorized()
                                                          Try
                                                              ' Exito carries Descartar's Boolean, but Mensaje is
                                                              ' the same fixed text either way, so clients must
                                                              ' read Exito to know the outcome.
                                                              Return Results.Ok(New ResultadoSimpleDTO With {.Exito = BorradoresDocumentoPos.Descartar(req.Id), .Mensaje = "Borrador descartado."})
                                                          Catch ex As Exception
                                                              Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                          End Try
                                                      End Function)

            app.MapPost("/api/borradores/convertido", Function(req As BorradorAccionRequestDTO) As IResult
                                                           If Sesion.UsuarioActualID = 0 Then Return Results.Unauthorized()
                                                           Try
                                                               ' MarcarConvertido returns nothing checked here, so
                                                               ' Exito is True whenever the call does not throw.
                                                               BorradoresDocumentoPos.MarcarConvertido(req.Id, req.DocumentoId)
                                                               Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True})
                                                           Catch ex As Exception
                                                               Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                           End Try
                                                       End Function)

        End Sub

    End Module

End Namespace
