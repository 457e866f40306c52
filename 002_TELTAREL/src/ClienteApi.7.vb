' Wraps the server's REST API for the point-of-sale client: catalogue searches, sister-company
' article audits, quick customer credit, database structure, backup and restore, migrations,
' import routines, ticket text, article codes, cached images and payroll. Most methods build a
' route with its query string and hand it to ObtenerJson or PostearJson, and tabular results go
' through DataTableJson.DeJson to become a DataTable. ObtenerJsonOPcional is this file's own GET
' variant: it turns a 404 into Nothing instead of an error. The backup and restore methods skip
' those helpers and stream files against _urlServidor directly, so they call CargarUrlServidor
' first, as ObtenerJsonOPcional does.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Net.Http.Json
Imports System.Text.Json
Imports TELTAREL.Offline

Partial Public Module ClienteApi

    ' ============================================================
    '  Partición adicional — BÚSQUEDAS CATALOGO GENERALES, NÓMINA, etc.
    '  Búsquedas de proveedores y clientes, estructura y respaldo
    '  de la BD, importaciones, tickets de reimpresión, códigos
    '  de artículo, cache-imagenes del servidor y nómina
    '  (períodos y puestos).
    ' ============================================================

#Region "Búsquedas — catálogo general"

    ''' <summary>Audita el catálogo de artículos contra el de una empresa hermana.</summary>
    Public Function AuditarArticulosHermana(esquema As String) As AuditoriaProductosResultadoDTO
        ' A Nothing schema is sent as an empty string instead of failing in Uri.EscapeDataString,
        ' so the server decides how to treat a missing schema.
        Return ObtenerJson(Of AuditoriaProductosResultadoDTO)("/api/hermanas/articulos/auditoria?esquema=" & Uri.EscapeDataString(If(esquema, "")))
    End Function

    ''' <summary>Iguala los artículos con los de una empresa hermana.</summary>
    Public Function IgualarArticulosHermana(req As IgualarProductosRequestDTO) As IgualarProductosResultadoDTO
        ' The request DTO is posted unchanged, and the server's result DTO is returned as
        ' PostearJson deserializes it.
        Return PostearJson(Of IgualarProductosRequestDTO, IgualarProductosResultadoDTO)("/api/hermanas/articulos/igualar", req)
    End Function
#End Region

#Region "Crédito rápido al cliente desde la venta"

    ''' <summary>
    ''' Guarda el crédito rápido del cliente. Devuelve el DTO que quedó guardado.
    ''' </summary>
    Public Function GuardarCreditoRapido(clienteId As Integer, req As ClientesPos.CreditoRapidoDTO) As ClientesPos.CreditoRapidoDTO
        ' The customer id goes into the route rather than the body, so the id in the route and any
        ' id inside req are two separate inputs.
        Return PostearJson(Of ClientesPos.CreditoRapidoDTO, ClientesPos.CreditoRapidoDTO)($"/api/clientes/{clienteId}/credito", req)
    End Function

#End Region

#Region "Búsquedas — resto de catálogos"

    ''' <summary>Busca usuarios.</summary>
    Public Function BuscarUsuarios(filtro As String) As DataTable
        ' A Nothing filter becomes an empty string. The table arrives as a DataTableJsonDTO, and
        ' DataTableJson.DeJson rebuilds it so callers can bind it like any other DataTable.
        Dim dto = ObtenerJson(Of DataTableJsonDTO)($"/api/busqueda/usuarios?filtro={Uri.EscapeDataString(If(filtro, ""))}")
        Return DataTableJson.DeJson(dto)
    End Function

    ''' <summary>Busca cuentas contables.</summary>
    Public Function BuscarCuentasContables(filtro As String) As DataTable
        ' Uses the same pattern as BuscarUsuarios: the filter is escaped, and Nothing is coalesced
        ' to an empty string before escaping.
        Dim dto = ObtenerJson(Of DataTableJsonDTO)($"/api/busqueda/cuentas-contables?filtro={Uri.EscapeDataString(If(filtro, ""))}")
        Return DataTableJson.DeJson(dto)
    End Function

    ''' <summary>Busca tipos de documento.</summary>
    Public Function BuscarTiposDocumento(filtro As String) As DataTable
        ' Uses the same search pattern; only the route segment differs from the other catalogue
        ' searches.
        Dim dto = ObtenerJson(Of DataTableJsonDTO)($"/api/busqueda/tipos-documento?filtro={Uri.EscapeDataString(If(filtro, ""))}")
        Return DataTableJson.DeJson(dto)
    End Function

    ''' <summary>Busca en las tablas del SAT.</summary>
    Public Function BuscarSat(tabla As String, filtro As String) As DataTable
        ' Only the filter is escaped. The table name goes into the path exactly as given, so
        ' callers must pass a name that is already a valid URL path segment.
        Dim dto = ObtenerJson(Of DataTableJsonDTO)($"/api/busqueda/sat/{tabla}?filtro={Uri.EscapeDataString(If(filtro, ""))}")
        Return DataTableJson.DeJson(dto)
    End Function

#End Region

#Region "Verificación y actualización de estructura BD"

    ''' <summary>
    ''' Returns Nothing in two cases: a 404 response, or a success whose body is blank. Callers such
    ''' as ContarFilasDestinoImportacion and DescargarContenidoImagen use Nothing to mean "the
    ''' server does not have it", while every other failure still throws.
    ''' </summary>
    Private Function ObtenerJsonOPcional(Of T As Class)(ruta As String) As T
        CargarUrlServidor()
        Dim resp = GetConMemoria(ruta)
        ' The 404 check comes before AsegurarExito, so a missing resource never reaches the
        ' generic error path.
        If resp.StatusCode = HttpStatusCode.NotFound Then Return Nothing
        ' For a 400 response the server's own message is shown to the user when the body can be
        ' parsed as an ErrorResponseDTO.
        If resp.StatusCode = HttpStatusCode.BadRequest Then
            Dim txtErr = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()
            Dim msg As String = Nothing
            If Not String.IsNullOrWhiteSpace(txtErr) Then
                Try
                    ' A body that is not valid ErrorResponseDTO JSON is swallowed here, leaving
                    ' msg as Nothing so that the fixed fallback message is used.
                    msg = JsonSerializer.Deserialize(Of ErrorResponseDTO)(txtErr, _jsonOpciones)?.Mensaje
                Catch
                End Try
            End If
            ' If the server sent no usable Mensaje, the fallback text names the route, for example
            ' "El servidor rechazo la solicitud (400) en
            ' /api/cache-imagenes/contenido?tabla=x&id=3."
            Throw New InvalidOperationException(If(msg, $"El servidor rechazo la solicitud (400) en {ruta}."))
        End If
        AsegurarExito(resp)
        Dim json = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()
        ' The raw body is handed to ContingenciaCliente.Espejar together with the route before the
        ' blank check, so even an empty successful body is passed on.
        ContingenciaCliente.Espejar(ruta, json)
        ' A blank body is treated like a missing resource, which avoids a JsonException from
        ' deserializing empty text.
        If String.IsNullOrWhiteSpace(json) Then Return Nothing
        Return JsonSerializer.Deserialize(Of T)(json, _jsonOpciones)
    End Function

    ''' <summary>Verifica si la estructura de servidor coincide con la versión actual del cliente. Devuelve (reporte, hayFaltantes).</summary>
    Public Function VerificarEstadoBD() As (String, Boolean)
        ' The server returns the report text and the missing-items flag together, and this method
        ' unpacks them into a tuple for callers.
        Dim dto = ObtenerJson(Of EstadoBdResponseDTO)("/api/admin/estado-bd")
        Return (dto.Reporte, dto.HayFaltantes)
    End Function

    ''' <summary>Sincroniza la estructura de la BD. Devuelve (aplicados, omitidos).</summary>
    Public Function ActualizarEstructuraBD() As (List(Of String), List(Of String))
        ' The POST has no body (Nothing); the endpoint itself triggers the sync, and the two name
        ' lists report what was applied and what was skipped.
        Dim dto = PostearJson(Of Object, ActualizarEstructuraResponseDTO)("/api/admin/actualizar-estructura", Nothing)
        Return (dto.Aplicados, dto.Omitidos)
    End Function

    ''' <summary>Versión del servidor ("" si no responde con versión).</summary>
    Public Function VersionDelServidor() As String
        ' The null-conditional and If() turn both a Nothing DTO and a Nothing Version into "". A
        ' transport error still propagates, unlike in BaseDatosDelServidor.
        Return If(ObtenerJson(Of SaludRespuestaDTO)("/api/sistema/salud")?.Version, "")
    End Function

    ''' <summary>Devuelve (versión, obligatoriaDesde) del servidor.</summary>
    Public Function VersionesDelServidor() As (String, String)
        Dim dto = ObtenerJson(Of SaludRespuestaDTO)("/api/sistema/salud")
        ' Each field is coalesced separately, so a reply that has a Version but no
        ' ObligatoriaDesde yields, for example, ("2.1", "").
        Return (If(dto?.Version, ""), If(dto?.ObligatoriaDesde, ""))
    End Function

    ''' <summary>Nombre de la base de datos del servidor ("" si falla).</summary>
    Public Function BaseDatosDelServidor() As String
        ' Every exception is caught here, so a server that is down, unreachable or returning an
        ' error all give "" and never throw to the caller.
        Try
            Return If(ObtenerJson(Of SaludRespuestaDTO)("/api/sistema/salud")?.BaseDatos, "")
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The response body is deserialized as Object and discarded; only success or an exception from
    ''' PostearJson matters.
    ''' </summary>
    Public Sub CrearBaseDatosAdmin(nombreBD As String)
        PostearJson(Of CrearBdRequestDTO, Object)("/api/admin/crear-bd", New CrearBdRequestDTO With {.NombreBD = nombreBD})
    End Sub

    ''' <summary>
    ''' The master key travels in the JSON body rather than the URL, so it is not placed in the
    ''' query string.
    ''' </summary>
    Public Sub InicializarSistemaAdmin(claveMaestra As String)
        PostearJson(Of InicializarSistemaRequestDTO, Object)("/api/admin/inicializar-sistema", New InicializarSistemaRequestDTO With {.ClaveMaestra = claveMaestra})
    End Sub

    ''' <summary>Carga el catálogo contable básico. Devuelve la advertencia del servidor, si hay.</summary>
    Public Function CargarCatalogoContableBasicoAdmin(Optional preguntarSiNoAplica As Boolean = True) As String
        Dim dto = PostearJson(Of Object, CatalogoContableResponseDTO)($"/api/admin/catalogo-contable-basico?preguntarSiNoAplica={preguntarSiNoAplica}", Nothing)
        ' Returns Nothing both when the server sends no warning and when it sends no DTO at all.
        Return dto?.Advertencia
    End Function
#End Region

#Region "Respaldo y restauración"

    ''' <summary>Descarga un respaldo de la BD al archivo indicado. Devuelve el tamaño en bytes.</summary>
    Public Function DescargarRespaldoBD(rutaDestino As String, todoElSistema As Boolean, comprimido As Boolean) As Long
        ' Loads the server URL first, because the full URL is built here from _urlServidor instead
        ' of going through a helper.
        CargarUrlServidor()
        ' Maps the flag to the scope value: True gives "sistema" and False gives "empresa". With
        ' comprimido False the URL ends in &formato=sql.
        Dim alcance = If(todoElSistema, "sistema", "empresa")
        Dim url = $"{_urlServidor}/api/admin/respaldo?alcance={alcance}&formato={If(comprimido, "comprimido", "sql")}"
        ' ResponseHeadersRead returns as soon as the headers arrive, so the backup body is
        ' streamed to disk instead of being buffered whole in memory. The _httpImportacionLarga
        ' client is used, the same one given to the long import calls.
        Using resp = _httpImportacionLarga.GetAsync(url, HttpCompletionOption.ResponseHeadersRead).GetAwaiter().GetResult()
            ' A 400 is checked before AsegurarExito so the server's message reaches the user. The
            ' body is read as ErrorResponseDTO, with a fixed fallback text.
            If resp.StatusCode = HttpStatusCode.BadRequest Then
                Dim err = resp.Content.ReadFromJsonAsync(Of ErrorResponseDTO)(_jsonOpciones).GetAwaiter().GetResult()
                Throw New InvalidOperationException(If(err?.Mensaje, "Solicitud invalida."))
            End If
            AsegurarExito(resp)
            Using origen = resp.Content.ReadAsStreamAsync().GetAwaiter().GetResult()
                ' FileMode.Create overwrites any existing file at rutaDestino, and FileShare.None
                ' keeps other processes out while it is written. The buffer is 81920 bytes, the
                ' same size as the copy buffer.
                Using destino As New FileStream(rutaDestino, FileMode.Create, FileAccess.Write, FileShare.None, 81920)
                    origen.CopyTo(destino, 81920)
                End Using
            End Using
        End Using
        ' The size is read only after every Using block has closed the file, so the length counts
        ' all the bytes flushed to disk.
        Return New FileInfo(rutaDestino).Length
    End Function

    ''' <summary>Restaura un respaldo en la BD destino. Devuelve (ejecutados, errores).</summary>
    Public Function RestaurarBD(rutaArchivo As String, nombreBDDestino As String) As (Integer, Integer)
        CargarUrlServidor()
        ' The backup file is opened for async reading and shared for reading only, so other
        ' readers may open it but no one may write to it during the upload.
        Using archivo As New FileStream(rutaArchivo, FileMode.Open, FileAccess.Read, FileShare.Read, 81920, True)
            Using contenido As New StreamContent(archivo)
                ' The body is labelled as raw binary, so the server receives the file bytes
                ' unchanged whether it is plain SQL or compressed.
                contenido.Headers.ContentType = New MediaTypeHeaderValue("application/octet-stream")
                ' A Nothing destination name is sent as an empty string, and the server decides
                ' what an empty destino means.
                Dim url = $"{_urlServidor}/api/admin/restaurar?destino={Uri.EscapeDataString(If(nombreBDDestino, ""))}"
                ' Unlike the backup download, the upload goes through the _http client, not
                ' _httpImportacionLarga.
                Dim resp = _http.PostAsync(url, contenido).GetAwaiter().GetResult()
                ' A 400 is handled the same way as in DescargarRespaldoBD: the server's Mensaje is
                ' shown, or "Solicitud invalida." if there is none.
                If resp.StatusCode = HttpStatusCode.BadRequest Then
                    Dim err = resp.Content.ReadFromJsonAsync(Of ErrorResponseDTO)(_jsonOpciones).GetAwaiter().GetResult()
                    Throw New InvalidOperationException(If(err?.Mensaje, "Solicitud invalida."))
                End If
                AsegurarExito(resp)
                Dim dto = resp.Content.ReadFromJsonAsync(Of RestaurarBdResponseDTO)(_jsonOpciones).GetAwaiter().GetResult()
                ' Returns the count of executed statements and the count of errors reported by the
                ' server. A nonzero error count does not throw, so callers must check it.
                Return (dto.Ejecutados, dto.Errores)
            End Using
        End Using
    End Function
#End Region

#Region "Migraciones y mantenimiento"

    Public Function ObtenerEstadosMigraciones() As List(Of EstadoMigracionDTO)
        ' The whole list of migration states comes from the server in one GET.
        Return ObtenerJson(Of List(Of EstadoMigracionDTO))("/api/migraciones/estados")
    End Function

    Public Function AplicarMigracion(version As String) As ResultadoMigracionDTO
        ' The version string is wrapped in a request DTO, and the server's migration result is
        ' returned as is.
        Return PostearJson(Of AplicarMigracionRequestDTO, ResultadoMigracionDTO)("/api/migraciones/aplicar", New AplicarMigracionRequestDTO With {.Version = version})
    End Function

    ''' <summary>Devuelve (pendientes, versiónBD, mensaje).</summary>
    Public Function VerificarCompatibilidadBD() As (Integer, String, String)
        Dim dto = ObtenerJson(Of CompatibilidadBdResponseDTO)("/api/migraciones/compatibilidad")
        ' Unpacks the server's compatibility reply as (pending count, database version, message).
        Return (dto.Pendientes, dto.VersionBD, dto.Mensaje)
    End Function

    ''' <summary>Ajusta residuos de inventario bajo el umbral. Devuelve (ajustados, omitidos).</summary>
    Public Function LimpiarResiduosInventario(umbral As Decimal) As (Integer, Integer)
        ' The threshold goes in the body as a Decimal. The tuple returned is (adjusted, skipped)
        ' as counted by the server.
        Dim dto = PostearJson(Of LimpiarResiduosInventarioRequestDTO, LimpiarResiduosInventarioResponseDTO)("/api/admin/limpiar-residuos-inventario", New LimpiarResiduosInventarioRequestDTO With {.Umbral = umbral})
        Return (dto.Ajustados, dto.Omitidos)
    End Function
#End Region

#Region "Importaciones"

    Public Function ObtenerConexionImportacion(codigo As String) As ImportacionesServerPos.ConexionImportacionDTO
        ' Uses the optional GET, so a code the server does not know returns Nothing instead of
        ' throwing. The code is inserted into the path without escaping.
        Return ObtenerJsonOPcional(Of ImportacionesServerPos.ConexionImportacionDTO)($"/api/importaciones/pgadmin/conexion/{codigo}")
    End Function

    Public Sub GuardarConexionImportacion(dto As ImportacionesServerPos.ConexionImportacionDTO)
        ' The connection DTO is saved as sent, and the response body is ignored.
        PostearJson(Of ImportacionesServerPos.ConexionImportacionDTO, Object)("/api/importaciones/pgadmin/conexion/guardar", dto)
    End Sub

    Public Function ProbarConexionPostgres(dto As ImportacionesServerPos.ConexionImportacionDTO) As ImportacionesServerPos.ResultadoConexionDTO
        ' Returns the server's test result DTO, so a failed connection can be reported through
        ' that DTO instead of an exception when the server answers successfully.
        Return PostearJson(Of ImportacionesServerPos.ConexionImportacionDTO, ImportacionesServerPos.ResultadoConexionDTO)("/api/importaciones/pgadmin/probar-conexion", dto)
    End Function

    Public Function ObtenerRutinasRpPgAdmin() As List(Of ImportacionesServerPos.RutinaImportacionDTO)
        Return ObtenerJson(Of List(Of ImportacionesServerPos.RutinaImportacionDTO))("/api/importaciones/pgadmin/rutinas")
    End Function

    Public Function ActualizarConteosOrigenPgAdmin(rutinas As List(Of ImportacionesServerPos.RutinaImportacionDTO)) As List(Of ImportacionesServerPos.RutinaImportacionDTO)
        ' Posts the current routine list and returns the list the server sends back, which carries
        ' the refreshed source counts. Callers should use the returned list, not the one they
        ' passed in.
        Return PostearJson(Of List(Of ImportacionesServerPos.RutinaImportacionDTO), List(Of ImportacionesServerPos.RutinaImportacionDTO))("/api/importaciones/pgadmin/actualizar-conteos", rutinas)
    End Function

    ''' <summary>Devuelve (origen, destino) de la vista previa completa.</summary>
    Public Function ObtenerPreviewCompletoPgAdmin(codigo As String, empresaId As Integer) As (DataTable, DataTable)
        Dim dto = ObtenerJson(Of PreviewCompletoPgAdminResponseDTO)($"/api/importaciones/pgadmin/preview-completo/{codigo}?empresaId={empresaId}")
        ' Both grids arrive in one response and are rebuilt separately, in the order (source,
        ' destination).
        Return (DataTableJson.DeJson(dto.Origen), DataTableJson.DeJson(dto.Destino))
    End Function

    Public Function ObtenerRutinasPgAdminAplicadas(empresaId As Integer) As HashSet(Of String)
        ' The server's list of applied routine codes is copied into a HashSet, so duplicates
        ' collapse and callers can test a code with Contains.
        Return New HashSet(Of String)(ObtenerJson(Of List(Of String))($"/api/importaciones/pgadmin/rutinas-aplicadas/{empresaId}"))
    End Function

    Public Function ObtenerDependenciasFaltantesPgAdmin(codigo As String, empresaId As Integer) As List(Of String)
        ' The routine code goes into the path and the company id into the query string.
        Return ObtenerJson(Of List(Of String))($"/api/importaciones/pgadmin/dependencias-faltantes/{codigo}?empresaId={empresaId}")
    End Function

    Public Function EjecutarRutinaPgAdmin(codigo As String, empresaId As Integer) As ImportacionesServerPos.ResultadoImportacionDTO
        ' The client _httpImportacionLarga is passed as the third argument, the same one
        ' DescargarRespaldoBD uses, rather than PostearJson's default client.
        Return PostearJson(Of EjecutarRutinaPgAdminRequestDTO, ImportacionesServerPos.ResultadoImportacionDTO)("/api/importaciones/pgadmin/ejecutar-rutina", New EjecutarRutinaPgAdminRequestDTO With {.Codigo = codigo, .EmpresaId = empresaId}, _httpImportacionLarga)
    End Function

    Public Function AplicarSqlImportacion(sqlTexto As String, procesoLog As String, codigo As String, empresaId As Integer) As ImportacionesServerPos.ResultadoImportacionDTO
        ' The SQL text travels in the JSON body together with the log process name, the code and
        ' the company, and the call uses the same _httpImportacionLarga client.
        Return PostearJson(Of AplicarSqlImportacionRequestDTO, ImportacionesServerPos.ResultadoImportacionDTO)("/api/importaciones/access/aplicar-sql", New AplicarSqlImportacionRequestDTO With {.SqlTexto = sqlTexto, .ProcesoLog = procesoLog, .Codigo = codigo, .EmpresaId = empresaId}, _httpImportacionLarga)
    End Function

    Public Function ObtenerRutinasAccessAplicadas(empresaId As Integer) As HashSet(Of String)
        ' Works like ObtenerRutinasPgAdminAplicadas, but for routines imported from Access.
        Return New HashSet(Of String)(ObtenerJson(Of List(Of String))($"/api/importaciones/access/rutinas-aplicadas/{empresaId}"))
    End Function

    Public Function ProcesarSaldosInicialesAbaAccess(empresaId As Integer) As ImportacionesServerPos.ResultadoImportacionDTO
        ' There is no request body; the company id goes only in the query string.
        Return PostearJson(Of Object, ImportacionesServerPos.ResultadoImportacionDTO)($"/api/importaciones/access/procesar-saldos-iniciales?empresaId={empresaId}", Nothing)
    End Function

    Public Function ObtenerAlmacenesEmpresa(empresaId As Integer) As List(Of ImportacionesServerPos.AlmacenExistenteDTO)
        ' Returns the company's existing warehouses, which can be offered as the merge target for
        ' AplicarAlmacenesConMerge.
        Return ObtenerJson(Of List(Of ImportacionesServerPos.AlmacenExistenteDTO))($"/api/importaciones/almacenes-empresa/{empresaId}")
    End Function

    ''' <summary>
    ''' Each tuple in filas is read as (code, name): Item1 becomes Codigo and Item2 becomes Nombre
    ''' in the merge lines.
    ''' </summary>
    Public Function AplicarAlmacenesConMerge(almacenExistenteId As Integer, sucursalId As Integer, filas As List(Of (String, String)), codigoPrincipal As String, empresaId As Integer) As ImportacionesServerPos.ResultadoImportacionDTO
        Dim req As New AplicarAlmacenesMergeRequestDTO With {
            .AlmacenExistenteId = almacenExistenteId,
            .SucursalId = sucursalId,
            .CodigoPrincipal = codigoPrincipal,
            .EmpresaId = empresaId,
            .Filas = filas.Select(Function(f) New LineaAlmacenMergeDTO With {.Codigo = f.Item1, .Nombre = f.Item2}).ToList()
        }
        Return PostearJson(Of AplicarAlmacenesMergeRequestDTO, ImportacionesServerPos.ResultadoImportacionDTO)("/api/importaciones/almacenes/merge", req)
    End Function

    Public Function LigarCajasAlmacenPrincipal(empresaId As Integer) As ImportacionesServerPos.ResultadoImportacionDTO
        ' There is no request body; the server links the company's cash registers using only the
        ' empresaId in the query.
        Return PostearJson(Of Object, ImportacionesServerPos.ResultadoImportacionDTO)($"/api/importaciones/cajas/ligar-almacen?empresaId={empresaId}", Nothing)
    End Function

    Public Function ObtenerListasPrecioExistentesEmpresa(empresaId As Integer) As List(Of ImportacionesServerPos.ListaPrecioExistenteDTO)
        ' Returns the company's existing price lists, whose ids can then be passed to
        ' FusionarListaPrecio.
        Return ObtenerJson(Of List(Of ImportacionesServerPos.ListaPrecioExistenteDTO))($"/api/importaciones/listas-precio-empresa/{empresaId}")
    End Function

    Public Function FusionarListaPrecio(idHuerfana As Integer, idOficial As Integer, empresaId As Integer) As ImportacionesServerPos.ResultadoImportacionDTO
        ' Sends the orphan list id and the official list id together with the company id.
        Return PostearJson(Of FusionarListaPrecioRequestDTO, ImportacionesServerPos.ResultadoImportacionDTO)("/api/importaciones/listas-precio/fusionar", New FusionarListaPrecioRequestDTO With {.IdHuerfana = idHuerfana, .IdOficial = idOficial, .EmpresaId = empresaId})
    End Function

    ''' <summary>Cuenta las filas destino de una importación; Nothing si el servidor no la conoce.</summary>
    Public Function ContarFilasDestinoImportacion(origen As String, codigo As String, Optional empresaId As Integer? = Nothing) As Integer?
        ' Only codigo is escaped, so it must not be Nothing, because Uri.EscapeDataString rejects
        ' null. origen is inserted as given. For example, "access", "A B" and empresaId 5 give
        ' "?origen=access&codigo=A%20B&empresaId=5", and without empresaId that last pair is
        ' omitted.
        Dim qs = $"?origen={origen}&codigo={Uri.EscapeDataString(codigo)}" &
                 If(empresaId.HasValue, $"&empresaId={empresaId.Value}", "")
        Dim dto = ObtenerJsonOPcional(Of IdResponseDTO)($"/api/importaciones/contar-filas-destino{qs}")
        ' A 404 or a blank body from the optional GET returns Nothing, which callers can tell
        ' apart from a count of zero.
        If dto Is Nothing Then Return Nothing
        Return dto.Id
    End Function

    Public Function ResolverClaveRegimen(textoRegimen As String) As String
        ' textoRegimen must not be Nothing because of EscapeDataString. An unresolved regime
        ' returns Nothing through the optional GET.
        Dim dto = ObtenerJsonOPcional(Of ClaveRegimenResponseDTO)($"/api/constancia-fiscal/resolver-clave-regimen?textoRegimen={Uri.EscapeDataString(textoRegimen)}")
        Return dto?.Clave
    End Function
#End Region

#Region "Tickets"

    Public Function ConstruirTextoTicket(documentoId As Long, Optional leyenda As String = Nothing, Optional marcarDevuelto As Boolean = False) As String
        ' The query string is assembled from only the options that were given, so the route
        ' carries no empty parameters.
        Dim partes As New List(Of String)
        If Not String.IsNullOrEmpty(leyenda) Then
            partes.Add($"leyenda={Uri.EscapeDataString(leyenda)}")
        End If
        If marcarDevuelto Then
            partes.Add("marcarDevuelto=true")
        End If
        ' With no options the route has no "?". With leyenda "COPIA" and marcarDevuelto True the
        ' query is "?leyenda=COPIA&marcarDevuelto=true".
        Dim qs = If(partes.Count = 0, "", "?" & String.Join("&", partes))
        Return ObtenerJson(Of TextoTicketResponseDTO)($"/api/tickets/venta/{documentoId}{qs}").Texto
    End Function

    Public Function ConstruirTextoPagare(documentoId As Long, Optional cajaId As Integer? = Nothing) As String
        ' The caja id is added only when it is present, for example "?cajaId=4".
        Dim qs = If(cajaId.HasValue, $"?cajaId={cajaId.Value}", "")
        Return ObtenerJson(Of TextoTicketResponseDTO)($"/api/tickets/pagare/{documentoId}{qs}").Texto
    End Function

    Public Function ConstruirTextoAperturaCaja(cajaSesionId As Long) As String
        Return ObtenerJson(Of TextoTicketResponseDTO)($"/api/tickets/apertura/{cajaSesionId}").Texto
    End Function

    Public Function ConstruirTextoCorte(cajaSesionId As Long) As String
        Return ObtenerJson(Of TextoTicketResponseDTO)($"/api/tickets/corte/{cajaSesionId}").Texto
    End Function

    Public Function ConstruirTextoPagareFaltanteSiHay(cajaSesionId As Long) As String
        ' Sends soloSiHay=true, so whether any text comes back is left to the server.
        Return ObtenerJson(Of TextoTicketResponseDTO)($"/api/tickets/pagare-faltante/{cajaSesionId}?soloSiHay=true").Texto
    End Function

    Public Function ConstruirTextoReciboCobranza(documentoId As Long) As String
        Return ObtenerJson(Of TextoTicketResponseDTO)($"/api/tickets/recibo-cobranza/{documentoId}").Texto
    End Function

    Public Function ConstruirTextoValePrestamo(prestamoId As Integer) As String
        Return ObtenerJson(Of TextoTicketResponseDTO)($"/api/tickets/vale-prestamo/{prestamoId}").Texto
    End Function

    Public Function ObtenerValesPrestamo(sucursalId As Integer) As List(Of ValePrestamoDTO)
        ' A Nothing list from the server becomes an empty list, so callers can loop over the
        ' result without a null check.
        Return If(ObtenerJson(Of List(Of ValePrestamoDTO))($"/api/caja/vales-prestamo?sucursalId={sucursalId}"), New List(Of ValePrestamoDTO))
    End Function

    Public Function ConstruirTextoMovimientoCaja(movimientoId As Long) As String
        Return ObtenerJson(Of TextoTicketResponseDTO)($"/api/tickets/movimiento-caja/{movimientoId}").Texto
    End Function

    Public Function ConstruirTextoArqueoCaja(arqueoId As Long) As String
        Return ObtenerJson(Of TextoTicketResponseDTO)($"/api/tickets/arqueo-caja/{arqueoId}").Texto
    End Function

    Public Function ConstruirTextoArqueoTesoreria(arqueoId As Long) As String
        Return ObtenerJson(Of TextoTicketResponseDTO)($"/api/tickets/arqueo-tesoreria/{arqueoId}").Texto
    End Function

    Public Function ConstruirTextoMovimientoTesoreria(movimientoId As Long) As String
        Return ObtenerJson(Of TextoTicketResponseDTO)($"/api/tickets/movimiento-tesoreria/{movimientoId}").Texto
    End Function

    Public Function ConstruirTextoGasto(documentoId As Long) As String
        Return ObtenerJson(Of TextoTicketResponseDTO)($"/api/tickets/gasto/{documentoId}").Texto
    End Function

    Public Function ConstruirTextosDeOrigen(origen As String, id As Long) As List(Of String)
        ' The origen value is escaped because it is used as a path segment. A Nothing Textos
        ' becomes an empty list.
        Return If(ObtenerJson(Of TextosTicketResponseDTO)($"/api/tickets/origen/{Uri.EscapeDataString(origen)}/{id}").Textos, New List(Of String))
    End Function

    Public Function EsVentaACredito(documentoId As Long) As Boolean
        Return ObtenerJson(Of BooleanResponseDTO)($"/api/tickets/venta/{documentoId}/es-a-credito").Valor
    End Function

    Public Function ConstruirTicketsDeVenta(documentoId As Long, Optional cajaId As Integer? = Nothing, Optional copias As Integer? = Nothing) As List(Of String)
        ' Builds the optional query from cajaId and copias; for example, 2 and 3 give
        ' "?cajaId=2&copias=3".
        Dim partes As New List(Of String)
        If cajaId.HasValue Then
            partes.Add($"cajaId={cajaId.Value}")
        End If
        If copias.HasValue Then
            partes.Add($"copias={copias.Value}")
        End If
        Dim qs = If(partes.Count > 0, "?" & String.Join("&", partes), "")
        Return ObtenerJson(Of TextosTicketResponseDTO)($"/api/tickets/venta/{documentoId}/textos{qs}").Textos
    End Function

    ''' <summary>
    ''' Calls the same endpoint as ConstruirTicketsDeVenta, but returns the whole DTO rather than
    ''' only its Textos, so any other data in the response reaches the caller.
    ''' </summary>
    Public Function ConstruirTicketsDeVentaConQr(documentoId As Long, Optional cajaId As Integer? = Nothing, Optional copias As Integer? = Nothing) As TextosTicketResponseDTO
        Dim partes As New List(Of String)
        If cajaId.HasValue Then
            partes.Add($"cajaId={cajaId.Value}")
        End If
        If copias.HasValue Then
            partes.Add($"copias={copias.Value}")
        End If
        Dim qs = If(partes.Count > 0, "?" & String.Join("&", partes), "")
        Return ObtenerJson(Of TextosTicketResponseDTO)($"/api/tickets/venta/{documentoId}/textos{qs}")
    End Function

    Public Function ObtenerTipoCodigoDocumentoTraspaso(documentoId As Long) As String
        Return ObtenerJson(Of TextoTicketResponseDTO)($"/api/tickets/traspaso/{documentoId}/tipo-codigo").Texto
    End Function

    Public Function ConstruirTextoDocumentoTraspaso(documentoId As Long, Optional copiaLeyenda As String = Nothing, Optional esReimpresion As Boolean = False) As String
        ' esReimpresion is always sent as "True" or "False". A copy legend is appended only when
        ' it is not empty, for example "?esReimpresion=False&copiaLeyenda=COPIA".
        Dim qs = $"?esReimpresion={esReimpresion}"
        If Not String.IsNullOrEmpty(copiaLeyenda) Then
            qs &= $"&copiaLeyenda={Uri.EscapeDataString(copiaLeyenda)}"
        End If
        Return ObtenerJson(Of TextoTicketResponseDTO)($"/api/tickets/traspaso/{documentoId}{qs}").Texto
    End Function

    Public Function MarcarImpresoYObtenerSiEsReimpresionTraspaso(documentoId As Long) As Boolean
        ' A POST with no body that returns the server's Valor, which tells the caller whether this
        ' print counts as a reprint.
        Return PostearJson(Of Object, BooleanResponseDTO)($"/api/tickets/traspaso/{documentoId}/marcar-impreso", Nothing).Valor
    End Function
#End Region

#Region "Artículos e imágenes"

    Public Function PosOcultaSinExistencia(sucursalId As Integer?) As Boolean
        ' Without a sucursal the route has no query string, and the server applies whatever it
        ' does when none is given.
        Dim qs = If(sucursalId.HasValue, $"?sucursalId={sucursalId.Value}", "")
        Return ObtenerJson(Of BooleanResponseDTO)($"/api/articulos/pos-oculta-sin-existencia{qs}").Valor
    End Function

    Public Function ObtenerCodigosLineasArticulo() As DataTable
        ' Delegates to ObtenerLineasArticuloCatalogo and adds no request of its own.
        Return ObtenerLineasArticuloCatalogo()
    End Function

    Public Function ObtenerCodigosArticulos() As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/articulos/codigos"))
    End Function

    Public Function DescargarContenidoImagen(tabla As String, id As Integer) As Byte()
        ' tabla goes into the query string without escaping. An image the server lacks returns
        ' Nothing through the optional GET, as does a reply whose Contenido is Nothing.
        Dim dto = ObtenerJsonOPcional(Of ContenidoImagenResponseDTO)($"/api/cache-imagenes/contenido?tabla={tabla}&id={id}")
        Return dto?.Contenido
    End Function

    Public Sub GuardarImagen(tabla As String, id As Integer, contenido As Byte())
        ' The image bytes travel inside the JSON DTO together with the table and the id, and the
        ' response is ignored.
        PostearJson(Of GuardarImagenRequestDTO, Object)("/api/cache-imagenes/guardar", New GuardarImagenRequestDTO With {.Tabla = tabla, .Id = id, .Contenido = contenido})
    End Sub
#End Region

#Region "Nómina"

    Public Function NominaPeriodos(Optional incluirInactivos As Boolean = False) As DataTable
        ' The flag is sent as "True" or "False", and the tabular reply is rebuilt into a
        ' DataTable.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/nomina/periodos?incluirInactivos={incluirInactivos}"))
    End Function

    Public Function NominaGuardarPeriodo(id As Integer, descripcion As String, dias As Integer, activo As Boolean) As Integer
        ' The whole period goes in the body, and the method returns the Id from the server's
        ' IdResponseDTO.
        Return PostearJson(Of PeriodoNominaRequestDTO, IdResponseDTO)("/api/nomina/periodos", New PeriodoNominaRequestDTO With {.Id = id, .Descripcion = descripcion, .Dias = dias, .Activo = activo}).Id
    End Function

    Public Function NominaPuestos(Optional incluirInactivos As Boolean = False) As DataTable
        ' Follows the same pattern as NominaPeriodos, but for job positions.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/nomina/puestos?incluirInactivos={incluirInactivos}"))
    End Function
#End Region

End Module
