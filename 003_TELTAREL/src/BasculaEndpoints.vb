' Registers the HTTP routes for the serial scale: a status read, a port configuration save gated
' by the basculaConfig permission, and a weight read for a register. Each handler delegates to
' BasculaServerPos and turns exceptions into a message body.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL

Public Module BasculaEndpoints

    ''' <summary>
    ''' Endpoints de la bascula serial. El estado y el peso se consultan
    ''' sin permiso; configurar el puerto requiere el permiso de la bascula.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)
        app.MapGet("/api/bascula/estado",
            Function() As IResult
                Return Results.Ok(BasculaServerPos.Estado())
            End Function)

        app.MapPost("/api/bascula/configurar",
            Function(req As BasculaServerPos.ConfiguracionBasculaServidor) As IResult
                Dim denegado = PermisosApi.Denegado("basculaConfig")
                If denegado IsNot Nothing Then Return denegado
                Try
                    BasculaServerPos.GuardarConfiguracion(req)
                    ' After a successful save, the response carries the current status, so the
                    ' client sees the new configuration without a second request.
                    Return Results.Ok(BasculaServerPos.Estado())
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/bascula/peso",
            Function(cajaId As Integer?) As IResult
                Try
                    ' A missing cajaId query value becomes 0 through GetValueOrDefault, so
                    ' LeerPeso always receives an integer.
                    Return Results.Ok(BasculaServerPos.LeerPeso(cajaId.GetValueOrDefault()))
                Catch ex As Exception
                    ' A failed read answers 409 Conflict, unlike the 400 used when saving the
                    ' configuration fails.
                    Return Results.Conflict(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)
    End Sub

End Module

End Namespace
