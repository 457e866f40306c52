' Registers the customer HTTP routes on an ASP.NET Core WebApplication and defines the small
' request and response bodies they bind. Every handler first asks PermisosApi for a denial result
' and returns it unchanged when it is not Nothing, so the work in ValidacionSatMasivaPos,
' ValidacionSatCaptchaPos, ClientesPos and MorosidadPos runs only after that check passes. The
' three permission arrays are shared by reference between handlers, and the save route compares
' against them with Is to tell a new customer from an edit. Exceptions that a handler catches
' become 400 responses carrying the exception message in an ErrorResponseDTO.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports TELTAREL

Namespace TELTAREL
Public Class FechaResponseDTO
    Public Property Fecha As Date
End Class

Public Class IdLargoResponseDTO
    Public Property Id As Long
End Class

''' <summary>
''' Body returned by the save route; Mensaje is filled only when Duplicado is true.
''' </summary>
Public Class GuardarClienteResponseDTO
    Public Property Id As Integer
    Public Property Duplicado As Boolean
    Public Property Codigo As String
    Public Property Mensaje As String
End Class

''' <summary>
''' Body of the reactivation route; UsuarioId is checked with PermisosApi.UsuarioNoCoincide before
''' all three fields reach MorosidadPos.Reactivar.
''' </summary>
Public Class ReactivarClienteRequestDTO
    Public Property ClienteId As Integer
    Public Property UsuarioId As Integer
    Public Property Ficha As String
End Class

''' <summary>
''' Body of the RFC duplicate check; its three fields go to ClientesPos.ValidarRfcDuplicado in the
''' declared order.
''' </summary>
Public Class ValidarRfcClienteRequestDTO
    Public Property Rfc As String
    Public Property IdExcluir As Integer
    Public Property EmpresaId As Integer
End Class

''' <summary>
''' When the body is missing, the captcha start route passes ClienteId as 0.
''' </summary>
Public Class ValidarSatClienteRequestDTO
    Public Property ClienteId As Integer
End Class

''' <summary>
''' Contenido is passed to ValidacionSatMasivaPos.AplicarRespuesta, or Nothing when the body is
''' missing.
''' </summary>
Public Class RespuestaSatRequestDTO
    Public Property Contenido As String
End Class

''' <summary>
''' Shared by the route that asks for another captcha, which sends only Token, and the route that
''' answers one, which sends Token and Captcha.
''' </summary>
Public Class CaptchaSatRequestDTO
    Public Property Token As String
    Public Property Captcha As String
End Class

''' <summary>
''' Rutas HTTP de clientes para los frontends: validación SAT, detalle, validación de RFC,
''' alta y edición, datos fiscales, reactivación, crédito, lista de precios y la lista para venta.
''' </summary>
Public Module ClientesEndpoints

    ''' <summary>Permisos del CU Catalogo-Clientes: el de Clientes y el de Catálogo Clientes.</summary>
    Private ReadOnly PermisosCatalogoCliente As String() = {"posClientes", "posCatalogoClientes"}

    ''' <summary>Permisos del alta inline de cliente desde cualquier CU de ventas/cobros.</summary>
    Private ReadOnly PermisosAltaCliente As String() =
    {"posClientes", "posCatalogoClientes", "posVenta", "posVentaContado", "posVentaCredito",
     "posDocCotizacion", "posDocPedido", "posDocRemision", "fisFacturaDirecta",
     "fisFacturaReferenciada", "cxcCobranza", "cxcCargo", "cxcAnticipo",
     "cxcBonificacion", "cxcEstadoCuenta"}

    ''' <summary>Permisos para la validación SAT con captcha.</summary>
    Private ReadOnly PermisosValidarSat As String() = {"posClientes", "posClienteValidarSat"}

    ''' <summary>
    ''' Following minimal API binding, scalar parameters come from the route template or the query
    ''' string, and DTO parameters come from the JSON request body.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)

        app.MapGet("/api/clientes/validacion-sat/archivos",
            Function(soloPendientes As Boolean?) As IResult
                ' The two-argument If returns the denial when it is not Nothing and only otherwise
                ' evaluates the Ok branch, so files are generated only for allowed callers; an
                ' omitted soloPendientes defaults to True.
                Return If(PermisosApi.Denegado("posClientes"),
                          Results.Ok(ValidacionSatMasivaPos.GenerarArchivos(If(soloPendientes, True))))
            End Function)

        app.MapPost("/api/clientes/validacion-sat/respuesta",
            Function(req As RespuestaSatRequestDTO) As IResult
                Dim ctxDenegar = PermisosApi.Denegado("posClientes")
                If ctxDenegar IsNot Nothing Then Return ctxDenegar
                Try
                    ' Any exception from applying the response, not only a validation error, is
                    ' turned into a 400 with its message.
                    Return Results.Ok(ValidacionSatMasivaPos.AplicarRespuesta(req?.Contenido))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/clientes/validacion-sat/captcha",
            Function(req As ValidarSatClienteRequestDTO) As IResult
                Dim ctxDenegar = PermisosApi.Denegado(PermisosValidarSat)
                If ctxDenegar IsNot Nothing Then Return ctxDenegar
                Try
                    ' Checked against PermisosValidarSat rather than the inline-creation list; a
                    ' missing body starts validation with ClienteId 0.
                    Return Results.Ok(ValidacionSatCaptchaPos.Iniciar(If(req?.ClienteId, 0)))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/clientes/validacion-sat/captcha/otro",
            Function(req As CaptchaSatRequestDTO) As IResult
                Dim ctxDenegar = PermisosApi.Denegado(PermisosValidarSat)
                If ctxDenegar IsNot Nothing Then Return ctxDenegar
                Try
                    Return Results.Ok(ValidacionSatCaptchaPos.OtroCaptcha(req?.Token))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/clientes/validacion-sat/captcha/responder",
            Function(req As CaptchaSatRequestDTO) As IResult
                Dim ctxDenegar = PermisosApi.Denegado(PermisosValidarSat)
                If ctxDenegar IsNot Nothing Then Return ctxDenegar
                Try
                    ' A missing body sends Nothing for both Token and Captcha, and any exception
                    ' becomes a 400.
                    Return Results.Ok(ValidacionSatCaptchaPos.Responder(req?.Token, req?.Captcha))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/clientes/{clienteId}/detalle",
            Function(clienteId As Integer) As IResult
                Dim ctxDenegar = PermisosApi.Denegado(PermisosAltaCliente)
                If ctxDenegar IsNot Nothing Then Return ctxDenegar
                ' There is no Try block here, so an exception from the lookup is not converted to
                ' a 400 as it is in the SAT routes.
                Return Results.Ok(DataTableJson.AJson(ClientesPos.ObtenerClienteDetalle(clienteId)))
            End Function)

        app.MapPost("/api/clientes/validar-rfc-duplicado",
            Function(req As ValidarRfcClienteRequestDTO) As IResult
                Dim ctxDenegar = PermisosApi.Denegado(PermisosAltaCliente)
                If ctxDenegar IsNot Nothing Then Return ctxDenegar
                ' The result of ValidarRfcDuplicado is returned directly as the JSON body.
                Return Results.Ok(ClientesPos.ValidarRfcDuplicado(req.Rfc, req.IdExcluir, req.EmpresaId))
            End Function)

        app.MapPost("/api/clientes/datos-fiscales",
            Function(dto As ClienteDatosFiscalesDTO) As IResult
                Dim ctxDenegar = PermisosApi.Denegado(PermisosAltaCliente)
                If ctxDenegar IsNot Nothing Then Return ctxDenegar
                Try
                    ' Only InvalidOperationException is mapped to a 400; other exceptions
                    ' propagate out of the handler.
                    ClientesPos.GuardarDatosFiscales(dto)
                    Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True})
                Catch ex As InvalidOperationException
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/clientes/guardar",
            Function(dto As ClienteGuardarDTO) As IResult
                ' A missing dto or an Id of zero or less counts as a new customer and is checked
                ' against the wide inline-creation list; a positive Id, e.g. 57, counts as an edit
                ' and is checked against the catalog list only.
                Dim permisos = If(dto Is Nothing OrElse dto.Id <= 0,
                                  PermisosAltaCliente, PermisosCatalogoCliente)
                Dim ctxDenegar = PermisosApi.Denegado(permisos)
                If ctxDenegar IsNot Nothing Then Return ctxDenegar

                '- El alta exige empresa; si no viene se toma la empresa activa.
                If permisos Is PermisosAltaCliente AndAlso dto IsNot Nothing AndAlso dto.EmpresaId <= 0 Then
                    ' For example, an active company of 0 gives EmpresaId 1, and an active company
                    ' of 3 gives 3.
                    dto.EmpresaId = Math.Max(1, Sesion.EmpresaActivaId)
                End If

                '- Sin CU de asignacion de precios no se permite cambiar la lista de un cliente
                '  existente: se reinyecta la que ya tiene para no perderla en la edicion.
                If dto IsNot Nothing AndAlso Not Sesion.TienePermiso("posClienteListaPrecio") Then
                    ' For a new customer the list is cleared to Nothing; for an edit it is
                    ' reloaded from ClientesPos.ListaPrecioActual, so the value sent by the client
                    ' is ignored in both cases.
                    dto.ListaPrecioId = If(permisos Is PermisosAltaCliente, Nothing,
                                           ClientesPos.ListaPrecioActual(dto.Id))
                End If

                Try
                    ' Item1 is the saved id and Item2 the duplicate flag; Codigo is read from dto
                    ' after the call, and the duplicate message is built from the same company and
                    ' code.
                    Dim resultado = ClientesPos.GuardarCliente(dto)
                    Return Results.Ok(New GuardarClienteResponseDTO With {
                        .Id = resultado.Item1,
                        .Duplicado = resultado.Item2,
                        .Codigo = dto.Codigo,
                        .Mensaje = If(resultado.Item2, CodigosPos.MensajeDuplicado("clientes", dto.EmpresaId, dto.Codigo), Nothing)})
                Catch ex As InvalidOperationException
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/clientes/reactivar",
            Function(req As ReactivarClienteRequestDTO) As IResult
                Dim ctxDenegar = PermisosApi.Denegado(PermisosCatalogoCliente)
                If ctxDenegar IsNot Nothing Then Return ctxDenegar
                ' The user check runs only after the permission check, so a caller without
                ' permission never gets the user mismatch result.
                Dim ctxUsuario = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
                If ctxUsuario IsNot Nothing Then Return ctxUsuario
                Try
                    MorosidadPos.Reactivar(req.ClienteId, req.UsuarioId, req.Ficha)
                    Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Cliente reactivado."})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/clientes/{clienteId}/credito",
            Function(clienteId As Integer, req As ClientesPos.CreditoRapidoDTO) As IResult
                ' Unlike the other routes, this one uses PermisosApi.DenegadoSalvoTurno, passing
                ' the string key and the two catalog permission names.
                Dim ctxDenegar = PermisosApi.DenegadoSalvoTurno("CREDITO_CLIENTES", "posClientes",
                                                                "posCatalogoClientes")
                If ctxDenegar IsNot Nothing Then Return ctxDenegar
                Try
                    ' Both InvalidOperationException and ArgumentException from
                    ' GuardarCreditoRapido become 400 responses carrying their message.
                    Return Results.Ok(ClientesPos.GuardarCreditoRapido(clienteId, req))
                Catch ex As InvalidOperationException
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                Catch ex As ArgumentException
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/clientes/{clienteId}/lista-precio",
            Function(clienteId As Integer, req As ListaPrecioClienteRequestDTO) As IResult
                Dim ctxDenegar = PermisosApi.Denegado("posClienteListaPrecio")
                If ctxDenegar IsNot Nothing Then Return ctxDenegar
                ' Rejects a missing body or a ListaPrecioId of zero or less before ClientesPos is
                ' called; for example, a ListaPrecioId of 0 returns "Falta la lista de precios.".
                If req Is Nothing OrElse req.ListaPrecioId <= 0 Then
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Falta la lista de precios."})
                End If
                Try
                    ' The response reuses the request DTO type and holds the list id returned by
                    ' AsignarListaPrecio, not the one that was sent.
                    Return Results.Ok(New ListaPrecioClienteRequestDTO With {
                        .ListaPrecioId = ClientesPos.AsignarListaPrecio(clienteId, req.ListaPrecioId)})
                Catch ex As InvalidOperationException
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/clientes/siguiente-codigo",
            Function(empresaId As Integer) As IResult
                Dim ctxDenegar = PermisosApi.Denegado(PermisosAltaCliente)
                If ctxDenegar IsNot Nothing Then Return ctxDenegar
                ' empresaId is bound from the query string, and the next code is wrapped in
                ' TextoTicketResponseDTO.Texto.
                Return Results.Ok(New TextoTicketResponseDTO With {.Texto = ClientesPos.SiguienteCodigoCliente(empresaId)})
            End Function)

        app.MapGet("/api/clientes/para-venta",
            Function() As IResult
                Dim ctxDenegar = PermisosApi.Denegado(PermisosAltaCliente)
                If ctxDenegar IsNot Nothing Then Return ctxDenegar
                ' Uses the same inline-creation permission list as detalle, and the table is
                ' serialized through DataTableJson.AJson.
                Return Results.Ok(DataTableJson.AJson(ClientesPos.ObtenerClientesParaVenta()))
            End Function)

    End Sub

End Module
End Namespace
