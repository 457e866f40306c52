' Registers the Kepler HTTP API on an ASP.NET Core app: GET routes read status, types,
' equivalences, sends and their attempts, and POST routes send a document, cancel a send and save
' configuration. Every handler first calls PermisosApi.Denegado with one or two permission keys
' and returns that result unchanged when it is not Nothing; only then does it delegate to
' KeplerPos. Tabular results go through DataTableJson.AJson before Results.Ok. The request classes
' bind JSON bodies, and EnvioKeplerRequest.APeticion fills defaults before a send reaches
' KeplerPos.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL

''' <summary>Endpoints del modulo Kepler.</summary>
Public Module KeplerEndpoints

    ''' <summary>
    ''' Only registers the routes and does no work itself, so it must run on the app before it
    ''' starts serving requests.
    ''' </summary>
    Public Sub Mapear(ByVal app As WebApplication)

        app.MapGet("/api/kepler/estado", Function()
                                             ' Denegado yields Nothing when access is allowed; any
                                             ' other IResult is the response and stops the
                                             ' handler.
                                             Dim d As IResult = PermisosApi.Denegado("keplerConfig")
                                             If d IsNot Nothing Then Return d
                                             Try
                                                 ' The cast sits inside the Try, so if Estado returns
                                                 ' another type the cast error becomes a 400 carrying
                                                 ' its message.
                                                 Return Results.Ok(CType(KeplerPos.Estado(), Dictionary(Of String, Object)))
                                             Catch ex As System.Exception
                                                 Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                             End Try
                                         End Function)

        app.MapGet("/api/kepler/tipos", Function()
                                            ' Both keys are handed to Denegado; how they combine
                                            ' is decided there.
                                            Dim d As IResult = PermisosApi.Denegado("keplerConfig", "keplerEnviar")
                                            If d IsNot Nothing Then Return d
                                            ' With no Try here, an exception from ObtenerTipos is
                                            ' not turned into a 400 but passes to the ASP.NET Core
                                            ' pipeline.
                                            Return Results.Ok(DataTableJson.AJson(KeplerPos.ObtenerTipos()))
                                        End Function)

        ' entidad binds from the query string; when it is absent it arrives as Nothing and is
        ' replaced by "".
        app.MapGet("/api/kepler/equivalencias", Function(entidad As String)
                                                    Dim d As IResult = PermisosApi.Denegado("keplerConfig")
                                                    If d IsNot Nothing Then Return d
                                                    Return Results.Ok(DataTableJson.AJson(KeplerPos.ObtenerEquivalencias(If(entidad, ""))))
                                                End Function)

        app.MapGet("/api/kepler/envios", Function(estado As String, empresaId As Integer?, desde As Date?, hasta As Date?, limite As Integer?)
                                             Dim d As IResult = PermisosApi.Denegado("keplerConfig", "keplerEnviar")
                                             If d IsNot Nothing Then Return d
                                             ' Missing query values are filled here: for
                                             ' /api/kepler/envios?estado=ERROR, empresaId becomes
                                             ' 0, limite becomes 200, and desde and hasta stay
                                             ' Nothing.
                                             Return Results.Ok(DataTableJson.AJson(KeplerPos.ObtenerEnvios(If(estado, ""), If(empresaId, 0), desde, hasta, If(limite, 200))))
                                         End Function)

        ' The {id:long} constraint means a non-numeric id never matches this route, so the handler
        ' is not reached.
        app.MapGet("/api/kepler/envios/{id:long}/intentos", Function(id As Long)
                                                                Dim d As IResult = PermisosApi.Denegado("keplerConfig")
                                                                If d IsNot Nothing Then Return d
                                                                Return Results.Ok(DataTableJson.AJson(KeplerPos.ObtenerIntentos(id)))
                                                            End Function)

        app.MapPost("/api/kepler/documento", Function(req As EnvioKeplerRequest)
                                                 Dim d As IResult = PermisosApi.Denegado("keplerEnviar")
                                                 If d IsNot Nothing Then Return d
                                                 ' A null body is rejected before KeplerPos is
                                                 ' called.
                                                 If req Is Nothing Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Peticion vacia"})
                                                 Try
                                                     Dim res As KeplerPos.ResultadoKepler = KeplerPos.EnviarDocumento(req.APeticion())
                                                     ' Order matters: success is checked first, and a
                                                     ' document already sent returns the whole
                                                     ' ResultadoKepler with 409 so the caller sees its
                                                     ' details, while other failures return 409 with only
                                                     ' the error text.
                                                     If res.Ok Then Return Results.Ok(res)
                                                     If res.YaEnviado Then Return Results.Conflict(res)
                                                     Return Results.Conflict(New ErrorResponseDTO With {.Mensaje = res.Error})
                                                 Catch ex As System.Exception
                                                     Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                 End Try
                                             End Function)

        app.MapPost("/api/kepler/cancelar", Function(req As CancelacionKeplerRequest)
                                                Dim d As IResult = PermisosApi.Denegado("keplerEnviar")
                                                If d IsNot Nothing Then Return d
                                                If req Is Nothing Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Peticion vacia"})
                                                ' A missing or whitespace-only reason is rejected
                                                ' with 400 before any cancellation is attempted.
                                                If String.IsNullOrWhiteSpace(req.Motivo) Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "El motivo de cancelacion es obligatorio"})
                                                Try
                                                    ' EnvioId and UsuarioId are passed as bound; an
                                                    ' omitted EnvioId arrives as 0.
                                                    Dim res As KeplerPos.ResultadoKepler = KeplerPos.Cancelar(req.EnvioId, req.Motivo, req.UsuarioId)
                                                    If res.Ok Then Return Results.Ok(res)
                                                    Return Results.Conflict(New ErrorResponseDTO With {.Mensaje = res.Error})
                                                Catch ex As System.Exception
                                                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                End Try
                                            End Function)

        app.MapPost("/api/kepler/configuracion", Function(req As ConfiguracionKeplerRequest)
                                                     Dim d As IResult = PermisosApi.Denegado("keplerConfig")
                                                     If d IsNot Nothing Then Return d
                                                     If req Is Nothing Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Peticion vacia"})
                                                     Try
                                                         KeplerPos.GuardarConfiguracion(req.UrlBase, req.Activo, req.Datasource, req.TimeoutSegundos)
                                                         ' Status is re-read after saving so the response
                                                         ' shows the stored configuration; if saving throws,
                                                         ' it is not read and a 400 is returned.
                                                         Return Results.Ok(CType(KeplerPos.Estado(), Dictionary(Of String, Object)))
                                                     Catch ex As System.Exception
                                                         Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                     End Try
                                                 End Function)

    End Sub

End Module

''' <summary>
''' The initializers cover fields left out of the JSON, but an explicit null can still overwrite
''' them, which is why APeticion re-applies the defaults.
''' </summary>
Public Class EnvioKeplerRequest
    Public Property Tipo As String = ""
    Public Property EmpresaId As Integer = 0
    Public Property OrigenTabla As String = ""
    Public Property OrigenId As Long? = Nothing
    Public Property Fecha As Date? = Nothing
    Public Property Tercero As String = ""
    Public Property Referencia As String = ""
    Public Property Comentario As String = ""
    Public Property Moneda As String = "PESOS"
    Public Property Paridad As Decimal = 1
    Public Property Importe As Decimal = 0
    Public Property Plazo As Integer = 0
    Public Property Condiciones As String = ""
    Public Property AlmacenKepler As String = ""
    Public Property UsuarioId As Integer? = Nothing
    Public Property Partidas As List(Of KeplerPos.PartidaKepler) = Nothing
    Public Property Cartera As List(Of KeplerPos.CarteraKepler) = Nothing

    Public Function APeticion() As KeplerPos.PeticionKepler
        ' Example: with Moneda " ", Paridad 0 and no Fecha, the request gets Moneda "PESOS",
        ' Paridad 1 and today's date, and Importe and Plazo are copied unchanged.
        Dim p As New KeplerPos.PeticionKepler With {
            .TipoCodigo = If(Tipo, ""),
            .EmpresaId = EmpresaId,
            .OrigenTabla = If(OrigenTabla, ""),
            .OrigenId = OrigenId,
            .Fecha = If(Fecha, Date.Today),
            .Tercero = If(Tercero, ""),
            .Referencia = If(Referencia, ""),
            .Comentario = If(Comentario, ""),
            .Moneda = If(String.IsNullOrWhiteSpace(Moneda), "PESOS", Moneda),
            .Paridad = If(Paridad = 0, 1, Paridad),
            .Importe = Importe,
            .Plazo = Plazo,
            .Condiciones = If(Condiciones, ""),
            .AlmacenKepler = If(AlmacenKepler, ""),
            .UsuarioId = UsuarioId
        }
        ' The items are appended to lists the new PeticionKepler already holds, so this relies on
        ' p.Partidas and p.Cartera existing after construction; a null list in the body adds
        ' nothing.
        If Partidas IsNot Nothing Then p.Partidas.AddRange(Partidas)
        If Cartera IsNot Nothing Then p.Cartera.AddRange(Cartera)
        Return p
    End Function
End Class

''' <summary>
''' Body for the cancel route, which requires Motivo to contain non-blank text.
''' </summary>
Public Class CancelacionKeplerRequest
    Public Property EnvioId As Long = 0
    Public Property Motivo As String = ""
    Public Property UsuarioId As Integer? = Nothing
End Class

''' <summary>
''' Its values go to GuardarConfiguracion in order; a TimeoutSegundos of 0 is passed through without
''' any default here.
''' </summary>
Public Class ConfiguracionKeplerRequest
    Public Property UrlBase As String = ""
    Public Property Activo As Boolean = False
    Public Property Datasource As String = ""
    Public Property TimeoutSegundos As Integer = 0
End Class

''' <summary>
''' Its properties have no initializers, so Renglones stays Nothing unless the body supplies it.
''' </summary>
Public Class GuardarPreciosMaquilaRequestDTO
    Public Property MaquiladorId As Integer
    Public Property Renglones As List(Of PrecioMaquilaDTO)

End Class

End Namespace
