' Exposes the HTTP endpoints for per-branch advertising files, delegating all storage work to
' TurnosPublicidadPos. Each handler first calls PermisosApi.Denegado and returns its result
' unchanged when it is not Nothing. The reading endpoints pass three permission names, while
' upload, save and delete pass only "turConfigurar". Exceptions from TurnosPublicidadPos come back
' as a 400 carrying the exception message.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports TELTAREL

Namespace TELTAREL
Public Module TurnosPublicidadEndpoints
    ''' <summary>
    ''' Runs the supplied work and wraps its value in a 200. Any exception becomes a 400 with an
    ''' ErrorResponseDTO, the same error shape the upload endpoint builds by hand.
    ''' </summary>
    Private Function Cuerpo(f As Func(Of Object)) As IResult
        Try
            Return Results.Ok(f())
        Catch ex As Exception
            Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
        End Try
    End Function

    Public Sub Mapear(app As WebApplication)
        app.MapGet("/api/turnos/publicidad",
            Function(sucursalId As Integer, soloActivos As Boolean?) As IResult
                Dim denegado = PermisosApi.Denegado("turConsultar", "turOperar", "turConfigurar")
                If denegado IsNot Nothing Then Return denegado
                ' A missing soloActivos value reaches Listar as False.
                Return Cuerpo(Function() TurnosPublicidadPos.Listar(sucursalId, soloActivos.GetValueOrDefault(False)))
            End Function)

        app.MapGet("/api/turnos/publicidad/archivo",
            Function(nombre As String) As IResult
                Dim denegado = PermisosApi.Denegado("turConsultar", "turOperar", "turConfigurar")
                If denegado IsNot Nothing Then Return denegado
                Dim ruta = TurnosPublicidadPos.RutaArchivo(nombre)
                ' A missing file gives a 404 here instead of an exception from Results.File.
                If Not System.IO.File.Exists(ruta) Then Return Results.NotFound()
                ' Range processing lets clients request byte ranges and receive partial responses,
                ' which media players use to seek.
                Return Results.File(ruta, TurnosPublicidadPos.TipoMime(ruta), enableRangeProcessing:=True)
            End Function)

        ' Sube un archivo de publicidad (hasta 60 MB) para la sucursal indicada.
        app.MapPost("/api/turnos/publicidad/subir",
            Async Function(ctx As HttpContext) As Task(Of IResult)
                Dim denegado = PermisosApi.Denegado("turConfigurar")
                If denegado IsNot Nothing Then Return denegado
                Dim maxPeso = ctx.Features.Get(Of Features.IHttpMaxRequestBodySizeFeature)()
                ' The limit must be raised before the body is read. Once reading starts the
                ' feature becomes read-only, and the server's default limit stays in force. The
                ' limit is the file cap that Agregar checks, 62,914,560 bytes.
                If maxPeso IsNot Nothing AndAlso Not maxPeso.IsReadOnly Then maxPeso.MaxRequestBodySize = TurnosPublicidadPos.TopeBytes
                Try
                    ' A missing sucursalId reads as an empty string, so Integer.Parse throws and
                    ' the catch answers 400 before the body is read.
                    Dim idSucursal As Integer = Integer.Parse(ctx.Request.Query("sucursalId").ToString)
                    Using ms As New System.IO.MemoryStream
                        Await ctx.Request.Body.CopyToAsync(ms)
                        ' The buffered body is rewound so that Agregar reads the file from its
                        ' first byte; left at the end, the stream would yield no data.
                        ms.Position = 0
                        Dim segundos As Integer = 10
                        Integer.TryParse(ctx.Request.Query("segundos").ToString, segundos)
                        Dim id = TurnosPublicidadPos.Agregar(
                            idSucursal,
                            ctx.Request.Query("nombre").ToString,
                            ms,
                            ctx.Request.Query("titulo").ToString,
                            segundos)
                        Return Results.Ok(New GuardarCatalogoSimpleResponseDTO With {.Id = id})
                    End Using
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/turnos/publicidad/guardar",
            Function(req As TurnoPublicidadDTO) As IResult
                Dim denegado = PermisosApi.Denegado("turConfigurar")
                If denegado IsNot Nothing Then Return denegado
                Return Cuerpo(Function() As Object
                                  ' The response echoes the Id sent in the request, not a value
                                  ' read back after Cambiar.
                                  TurnosPublicidadPos.Cambiar(req)
                                  Return New GuardarCatalogoSimpleResponseDTO With {.Id = req.Id}
                              End Function)
            End Function)

        ' Because of the int constraint, a non-numeric id does not match this route at all.
        app.MapPost("/api/turnos/publicidad/{id:int}/eliminar",
            Function(id As Integer) As IResult
                Dim denegado = PermisosApi.Denegado("turConfigurar")
                If denegado IsNot Nothing Then Return denegado
                Return Cuerpo(Function() As Object
                                  TurnosPublicidadPos.Eliminar(id)
                                  Return New GuardarCatalogoSimpleResponseDTO With {.Id = id}
                              End Function)
            End Function)
    End Sub
End Module
End Namespace
