' Exposes HTTP endpoints under /api/admin and /api/migraciones for database upkeep: structure
' check and repair, database creation, system initialization, accounting catalog load, backup
' download, restore upload, versioned migrations and inventory residue cleanup. Mapear registers
' all routes and must be called on the WebApplication before it starts serving requests. Every
' handler except the compatibility query first checks the session for the bdConfig permission and
' answers 403 through SinPermisoBdConfig. The work itself is delegated to AdminSistemaPos,
' MigracionesPos, VersionPos and InventarioPos, whose tuple results are copied into the response
' DTOs declared at the end. Backup and restore move data through uniquely named temporary files.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
Public Module AdminSistemaEndpoints
    'Permiso para administrar las bases de datos y su estructura.
    Private Const PermisoBdConfig As String = "bdConfig"

    ''' <summary>
    ''' Builds the shared 403 answer with a JSON ErrorResponseDTO body, so the caller gets a
    ''' readable message in the same shape as the 400 errors the handlers return.
    ''' </summary>
    Private Function SinPermisoBdConfig() As IResult
        Return Results.Json(New ErrorResponseDTO With {.Mensaje = "No tienes permiso para administrar la base de datos."}, statusCode:=403)
    End Function

    ''' <summary>
    ''' Each lambda is bound by minimal APIs: DTO parameters come from the JSON body, and simple
    ''' nullable or string parameters come from the query string.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)
        'Estado de la estructura de la BD.
        app.MapGet("/api/admin/estado-bd", Function() As IResult
                                               ' The permission is checked before any database
                                               ' call, so a caller without it never triggers work.
                                               If Not Sesion.TienePermiso(PermisoBdConfig) Then
                                                   Return SinPermisoBdConfig()
                                               End If
                                               ' No Try here: an exception from the check is not
                                               ' turned into a 400 by this handler, unlike the
                                               ' mutating routes below.
                                               Dim resultado = AdminSistemaPos.VerificarEstadoBD()
                                               Return Results.Ok(New EstadoBdResponseDTO With {
                                                    .Reporte = resultado.Item1, .HayFaltantes = resultado.Item2})
                                           End Function)

        'Agrega columnas/tablas faltantes; devuelve los cambios aplicados y los omitidos.
        app.MapPost("/api/admin/actualizar-estructura", Function() As IResult
                                                            If Not Sesion.TienePermiso(PermisoBdConfig) Then
                                                                Return SinPermisoBdConfig()
                                                            End If
                                                            Try
                                                                ' Item1 holds the changes applied and Item2 those
                                                                ' skipped; any exception becomes a 400 carrying its
                                                                ' message.
                                                                Dim resultado = AdminSistemaPos.ActualizarEstructura()
                                                                Return Results.Ok(New ActualizarEstructuraResponseDTO With {
                                                                     .Aplicados = resultado.Item1, .Omitidos = resultado.Item2})
                                                            Catch ex As Exception
                                                                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                            End Try
                                                        End Function)

        'Crea la base de datos indicada.
        app.MapPost("/api/admin/crear-bd", Function(req As CrearBdRequestDTO) As IResult
                                               If Not Sesion.TienePermiso(PermisoBdConfig) Then
                                                   Return SinPermisoBdConfig()
                                               End If
                                               Try
                                                   ' NombreBD is passed as received; any rejection from
                                                   ' CrearBaseDatos reaches the client as a 400 with
                                                   ' the exception text.
                                                   AdminSistemaPos.CrearBaseDatos(req.NombreBD)
                                                   Return Results.Ok()
                                               Catch ex As Exception
                                                   Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                               End Try
                                           End Function)

        'Inicializa el sistema con la clave maestra recibida.
        app.MapPost("/api/admin/inicializar-sistema", Function(req As InicializarSistemaRequestDTO) As IResult
                                                          If Not Sesion.TienePermiso(PermisoBdConfig) Then
                                                              Return SinPermisoBdConfig()
                                                          End If
                                                          Try
                                                              ' Success returns an empty 200; failures surface
                                                              ' only through the exception message.
                                                              AdminSistemaPos.InicializarSistema(req.ClaveMaestra)
                                                              Return Results.Ok()
                                                          Catch ex As Exception
                                                              Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                          End Try
                                                      End Function)

        'Carga el catalogo contable basico.
        app.MapPost("/api/admin/catalogo-contable-basico", Function(preguntarSiNoAplica As Boolean?) As IResult
                                                               If Not Sesion.TienePermiso(PermisoBdConfig) Then
                                                                   Return SinPermisoBdConfig()
                                                               End If
                                                               Try
                                                                   ' The flag is read from the query string; when it is
                                                                   ' absent, GetValueOrDefault(True) passes True, so
                                                                   ' omitting it behaves as preguntarSiNoAplica=true.
                                                                   Dim advertencia = AdminSistemaPos.CargarCatalogoContableBasico(preguntarSiNoAplica.GetValueOrDefault(True))
                                                                   Return Results.Ok(New CatalogoContableResponseDTO With {.Advertencia = advertencia})
                                                               Catch ex As Exception
                                                                   Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                               End Try
                                                           End Function)

        'Genera y descarga un archivo de respaldo.
        'Binario por defecto; texto plano (sql) si formato=sql o si se filtra el ruido del ledger.
        '  GET /api/admin/respaldo?incluyeLobs=true&alcance=sistema|completo
        '                         &sinRuidoLedgerHasta=AAAA-MM-DD&formato=sql|backup
        app.MapGet("/api/admin/respaldo", Function(incluyeLobs As Boolean?, alcance As String, sinRuidoLedgerHasta As String, formato As String) As IResult
                                              If Not Sesion.TienePermiso(PermisoBdConfig) Then
                                                  Return SinPermisoBdConfig()
                                              End If
                                              Try
                                                  'El archivo se genera en un temporal que se borra al cerrarse (DeleteOnClose).
                                                  Dim rutaTemp = IO.Path.Combine(IO.Path.GetTempPath(), "teltarel_respaldo_" & Guid.NewGuid().ToString("N") & ".sql")
                                                  ' Only alcance equal to "sistema", in any letter
                                                  ' case, limits the backup; Nothing, "completo" or
                                                  ' any other value means a full backup.
                                                  Dim soloSistema = String.Equals(alcance, "sistema", StringComparison.OrdinalIgnoreCase)

                                                  'Filtro de fecha opcional: AAAA-MM-DD, con parse invariante y estricto.
                                                  Dim sinRuidoHasta As Date? = Nothing
                                                  ' The date is validated before anything is written,
                                                  ' so a malformed value returns 400 without creating
                                                  ' the temporary file.
                                                  If Not String.IsNullOrWhiteSpace(sinRuidoLedgerHasta) Then
                                                      Dim fechaTmp As Date
                                                      ' The exact pattern with the invariant culture
                                                      ' rejects values such as a one-digit month or
                                                      ' slashes; surrounding spaces are tolerated because
                                                      ' of Trim.
                                                      If Not Date.TryParseExact(sinRuidoLedgerHasta.Trim(), "yyyy-MM-dd",
                                                          Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, fechaTmp) Then
                                                          Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "sinRuidoLedgerHasta va como AAAA-MM-DD."})
                                                      End If
                                                      sinRuidoHasta = fechaTmp
                                                  End If

                                                  'El filtro de datos implica texto plano: se sirve .sql.
                                                  Dim comoSQL As Boolean = sinRuidoHasta.HasValue OrElse String.Equals((If(formato, "")).Trim(), "sql", StringComparison.OrdinalIgnoreCase)
                                                  ' The second argument is True exactly when the
                                                  ' binary format was chosen, and the optional date is
                                                  ' passed straight through.
                                                  AdminSistemaPos.GenerarRespaldoArchivo(rutaTemp, Not comoSQL, soloSistema, "", sinRuidoHasta)

                                                  'Descarga: el temporal se borra al cerrar el stream servido.
                                                  Dim fs As New IO.FileStream(rutaTemp, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read Or IO.FileShare.Delete, 81920, IO.FileOptions.DeleteOnClose)
                                                  ' The label is "sistema" for a system-only backup,
                                                  ' otherwise the effective schema name, falling back
                                                  ' to "completo" when that name is blank.
                                                  Dim alcanceEtiqueta = If(soloSistema, "sistema",
                                                      (If(String.IsNullOrWhiteSpace(Conexion.EsquemaEfectivo), "completo", Conexion.EsquemaEfectivo)))
                                                  ' The file name joins the label, a local timestamp
                                                  ' and an extension matching the format, for example
                                                  ' respaldo_sistema_ followed by the timestamp and
                                                  ' .sql.
                                                  Dim nombreArchivo = "respaldo_" & alcanceEtiqueta & "_" &
                                                      Date.Now.ToString("yyyyMMdd_HHmmss") & If(comoSQL, ".sql", ".backup")
                                                  ' Results.Stream disposes the stream after sending
                                                  ' it, which closes the handle and lets DeleteOnClose
                                                  ' remove the temporary file.
                                                  Return Results.Stream(fs, If(comoSQL, "application/sql", "application/octet-stream"), nombreArchivo)
                                              Catch ex As Exception
                                                  Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                              End Try
                                          End Function)

        'Restaura un respaldo desde el archivo subido como cuerpo crudo de la peticion.
        Dim restaurar As Func(Of HttpContext, Task(Of IResult)) =
            Async Function(ctx As HttpContext) As Task(Of IResult)
                ' The handler is declared as a Func taking HttpContext so the body is not bound as
                ' JSON and can be read raw.
                If Not Sesion.TienePermiso(PermisoBdConfig) Then Return SinPermisoBdConfig()

                'El respaldo puede ser grande: se quita el limite de tamano del cuerpo
                'para que la subida llegue entera.
                Dim tamano = ctx.Features.Get(Of Microsoft.AspNetCore.Http.Features.IHttpMaxRequestBodySizeFeature)()
                ' The feature can be missing or already read-only, for instance once the body has
                ' started to be read; then the server's default limit stays in force.
                If tamano IsNot Nothing AndAlso Not tamano.IsReadOnly Then tamano.MaxRequestBodySize = Nothing

                'Destino opcional de la restauracion (?destino=nombre).
                Dim destinoBrutoRestauracion As String = ctx.Request.Query("destino").ToString()

                'El cuerpo se copia en streaming a un temporal en disco.
                Dim rutaTemp = IO.Path.Combine(IO.Path.GetTempPath(), "teltarel_restaura_" & Guid.NewGuid().ToString("N") & ".bak")
                Try
                    ' The last argument opens the file for asynchronous I/O to match CopyToAsync;
                    ' the Using block closes it before the file is measured and read again.
                    Using fs As New IO.FileStream(rutaTemp, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, 81920, True)
                        Await ctx.Request.Body.CopyToAsync(fs)
                    End Using

                    ' A zero-length file means the request carried no body; the Finally block
                    ' still deletes the empty temporary file after this Return.
                    If New IO.FileInfo(rutaTemp).Length = 0 Then
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "No llego ningun archivo de respaldo en el cuerpo de la peticion."})
                    End If

                    ' Item1 and Item2 are counts of statements executed and statements that
                    ' failed.
                    Dim resultado = AdminSistemaPos.RestaurarDesdeArchivo(rutaTemp, destinoBrutoRestauracion)
                    Return Results.Ok(New RestaurarBdResponseDTO With {.Ejecutados = resultado.Item1, .Errores = resultado.Item2})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                Finally
                    Try
                        ' Finally runs on every exit path, including the early 400 returns and
                        ' exceptions, so the uploaded copy never remains after the request.
                        If IO.File.Exists(rutaTemp) Then IO.File.Delete(rutaTemp)
                    Catch
                        'Borrado best-effort del temporal.
                    End Try
                End Try
            End Function
        ' Mapping the named delegate gives the same route behaviour as the inline lambdas above.
        app.MapPost("/api/admin/restaurar", restaurar)

        'Migraciones versionadas sobre el sistema ya inicializado.

        'Catalogo de migraciones con su estado.
        app.MapGet("/api/migraciones/estados", Function() As IResult
                                                   If Not Sesion.TienePermiso(PermisoBdConfig) Then
                                                       Return SinPermisoBdConfig()
                                                   End If
                                                   Return Results.Ok(MigracionesPos.ObtenerEstados())
                                               End Function)

        'Aplica la migracion de la version indicada.
        app.MapPost("/api/migraciones/aplicar", Function(req As AplicarMigracionRequestDTO) As IResult
                                                    If Not Sesion.TienePermiso(PermisoBdConfig) Then
                                                        Return SinPermisoBdConfig()
                                                    End If
                                                    ' The version is matched by exact string equality
                                                    ' against the catalog; an unknown or empty version
                                                    ' yields Nothing and a 400.
                                                    Dim m = MigracionesPos.ObtenerCatalogo().FirstOrDefault(Function(x) x.Version = req.Version)
                                                    If m Is Nothing Then
                                                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Version de migracion no encontrada: " & req.Version})
                                                    End If
                                                    ' Whatever AplicarMigracion returns is serialized as
                                                    ' the response body unchanged.
                                                    Return Results.Ok(MigracionesPos.AplicarMigracion(m))
                                                End Function)

        'Compatibilidad de version de la BD: migraciones pendientes, version y mensaje.
        app.MapGet("/api/migraciones/compatibilidad", Function() As IResult
                                                          ' Item1 is the pending migration count, Item2 the
                                                          ' database version and Item3 the message, copied
                                                          ' into the DTO in that order.
                                                          Dim info = VersionPos.VerificarCompatibilidadBD()
                                                          Return Results.Ok(New CompatibilidadBdResponseDTO With {
                                                              .Pendientes = info.Item1, .VersionBD = info.Item2, .Mensaje = info.Item3})
                                                      End Function)

        'Limpia residuos insignificantes de inventario segun el umbral recibido.
        app.MapPost("/api/admin/limpiar-residuos-inventario", Function(req As LimpiarResiduosInventarioRequestDTO) As IResult
                                                                  If Not Sesion.TienePermiso(PermisoBdConfig) Then
                                                                      Return SinPermisoBdConfig()
                                                                  End If
                                                                  Try
                                                                      ' The current session user is passed along with the
                                                                      ' threshold; Item1 and Item2 become the adjusted and
                                                                      ' skipped results.
                                                                      Dim res = InventarioPos.LimpiarResiduosInsignificantes(req.Umbral, Sesion.UsuarioActualID)
                                                                      Return Results.Ok(New LimpiarResiduosInventarioResponseDTO With {
                                                                          .Ajustados = res.Item1, .Omitidos = res.Item2})
                                                                  Catch ex As Exception
                                                                      Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                                  End Try
                                                              End Function)
    End Sub
End Module

''' <summary>
''' Response of the structure check, holding the two parts of the tuple from VerificarEstadoBD.
''' </summary>
Public Class EstadoBdResponseDTO
    Public Property Reporte As String
    ''' <summary>
    ''' True when the check reported missing items.
    ''' </summary>
    Public Property HayFaltantes As Boolean
End Class

''' <summary>
''' Response of the structure update; both lists come directly from ActualizarEstructura.
''' </summary>
Public Class ActualizarEstructuraResponseDTO
    Public Property Aplicados As List(Of String)
    Public Property Omitidos As List(Of String)
End Class

''' <summary>
''' Body of the database creation request.
''' </summary>
Public Class CrearBdRequestDTO
    Public Property NombreBD As String
End Class

''' <summary>
''' Body of the system initialization request.
''' </summary>
Public Class InicializarSistemaRequestDTO
    Public Property ClaveMaestra As String
End Class

Public Class CatalogoContableResponseDTO
    'Advertencia devuelta por la carga del catalogo.
    Public Property Advertencia As String
End Class

''' <summary>
''' Response of the restore, holding the executed and failed counts from RestaurarDesdeArchivo.
''' </summary>
Public Class RestaurarBdResponseDTO
    Public Property Ejecutados As Integer
    Public Property Errores As Integer
End Class

''' <summary>
''' Body of the migration request; Version must equal a catalog entry's Version.
''' </summary>
Public Class AplicarMigracionRequestDTO
    Public Property Version As String
End Class

''' <summary>
''' Response of the compatibility query, filled from the three parts of the VersionPos tuple.
''' </summary>
Public Class CompatibilidadBdResponseDTO
    Public Property Pendientes As Integer
    Public Property VersionBD As String
    Public Property Mensaje As String
End Class
End Namespace
