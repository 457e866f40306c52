Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Net.Http.Json
Imports System.Text.Json
Imports TELTAREL.ClientesPos
Imports TELTAREL.Core

Partial Public Module ClienteApi

#Region "Integradas al servidor"


    Public Function AuditarArticulosHermana(esquema As String) As AuditoriaProductosResultadoDTO
        ' A null esquema becomes "" because Uri.EscapeDataString throws ArgumentNullException on
        ' Nothing.
        Return ObtenerJson(Of AuditoriaProductosResultadoDTO)($"/api/hermanas/articulos/auditoria?esquema={Uri.EscapeDataString(If(esquema, ""))}")
    End Function

    Public Function IgualarArticulosHermana(req As IgualarProductosRequestDTO) As IgualarProductosResultadoDTO
        Return PostearJson(Of IgualarProductosRequestDTO, IgualarProductosResultadoDTO)("/api/hermanas/articulos/igualar", req)
    End Function

    ''' <summary>
    ''' Guarda el credito del cliente (limite, dias, parametros de mora) y
    ''' devuelve el estado resultante (saldo y disponible agrupados y por lista B).
    ''' </summary>
    Public Function GuardarCreditoRapido(clienteId As Integer, req As ClientesPos.CreditoRapidoDTO) As ClientesPos.CreditoRapidoDTO
        ' The server's response replaces the client's copy, because it carries the resulting
        ' balance and available amounts.
        Return PostearJson(Of ClientesPos.CreditoRapidoDTO, ClientesPos.CreditoRapidoDTO)(
            $"/api/clientes/{clienteId}/credito", req)
    End Function

    ''' <summary>Asigna la lista de precios del cliente desde el POS.</summary>
    Public Sub AsignarListaPrecioCliente(clienteId As Integer, listaPrecioId As Integer)
        ' The response is discarded. Only a non-success status surfaces, as an exception from
        ' PostearJson.
        PostearJson(Of ListaPrecioClienteRequestDTO, ListaPrecioClienteRequestDTO)(
            $"/api/clientes/{clienteId}/lista-precio",
            New ListaPrecioClienteRequestDTO With {.ListaPrecioId = listaPrecioId})
    End Sub

#Region "Busquedas del ayudantillo (server)"

    Public Function BuscarUsuarios(filtro As String) As DataTable
        ' filtro is coerced to "" for the same reason, so a null filter searches with an empty
        ' value instead of throwing. This also holds for the other searches below.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/busqueda/usuarios?filtro={Uri.EscapeDataString(If(filtro, ""))}"))
    End Function

    Public Function BuscarCuentasContables(filtro As String) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/busqueda/cuentas-contables?filtro={Uri.EscapeDataString(If(filtro, ""))}"))
    End Function

    Public Function BuscarTiposDocumento(filtro As String) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/busqueda/tipos-documento?filtro={Uri.EscapeDataString(If(filtro, ""))}"))
    End Function

    Public Function BuscarSat(tabla As String, filtro As String) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/busqueda/sat/{tabla}?filtro={Uri.EscapeDataString(If(filtro, ""))}"))
    End Function

#End Region
    ''' <summary>
    ''' Guardia de salud de la base de datos del servidor (regla de oro: nada
    ''' toca la BD local hasta validar que la del servidor tiene estructura
    ''' completa). Devuelve el reporte legible y si HAY faltantes.
    ''' </summary>
    Public Function VerificarEstadoBD() As (Reporte As String, HayFaltantes As Boolean)
        Dim r = ObtenerJson(Of EstadoBdResponseDTO)("/api/admin/estado-bd")
        ' Callers gate on HayFaltantes. The report text is for display only.
        Return (r.Reporte, r.HayFaltantes)
    End Function

    ''' <summary>
    ''' Corrige la estructura de la BD del servidor antes de poblarla (solo los
    ''' recursos que falten, sin tocar datos). Devuelve los recursos creados y
    ''' los omitidos-hermana (saltados porque la BD los trajo mal definidos).
    ''' </summary>
    Public Function ActualizarEstructuraBD() As (Aplicados As List(Of String), Omitidos As List(Of String))
        ' Nothing is posted as the body. The endpoint takes no payload; the work is chosen by the
        ' route alone.
        Dim r = PostearJson(Of Object, ActualizarEstructuraResponseDTO)(
            "/api/admin/actualizar-estructura", Nothing)
        Return (r.Aplicados, r.Omitidos)
    End Function

    ''' <summary>Version (commit git) del servidor; "" si no se pudo.</summary>
    Public Function VersionDelServidor() As String
        ' Exceptions from ObtenerJson propagate here. "" is returned only when the response or its
        ' Version is Nothing.
        Dim s = ObtenerJson(Of SaludRespuestaDTO)("/api/sistema/salud")
        Return If(s?.Version, "")
    End Function

    ''' <summary>
    ''' Versiones del servidor: la COMMIT (precisa) y la MANUAL de release con
    ''' su fecha de obligatoriedad. El guardián decide contra la manual.
    ''' </summary>
    Public Function VersionesDelServidor() As (Version As String, ObligatoriaDesde As String)
        ' Either element is "" when the response or that field is missing. Exceptions propagate.
        Dim s = ObtenerJson(Of SaludRespuestaDTO)("/api/sistema/salud")
        Return (If(s?.Version, ""), If(s?.ObligatoriaDesde, ""))
    End Function

    ''' <summary>
    ''' Nombre de la base de datos con la que trabaja este servidor (y por tanto
    ''' la cliente, dado que comparten). Para saber si se esta trabajando en
    ''' produccion o en desarrollo. "" si no se pudo obtener.
    ''' </summary>
    Public Function BaseDatosDelServidor() As String
        Try
            ' This is the only health-endpoint call that swallows every exception. Any failure,
            ' including no connection, returns "".
            Dim s = ObtenerJson(Of SaludRespuestaDTO)("/api/sistema/salud")
            Return If(s?.BaseDatos, "")
        Catch
            Return ""
        End Try
    End Function

    Public Sub CrearBaseDatosAdmin(nombreBD As String)
        ' Object is used as the response type because the body is ignored. Failures still surface
        ' through PostearJson.
        PostearJson(Of CrearBdRequestDTO, Object)("/api/admin/crear-bd",
            New CrearBdRequestDTO With {.NombreBD = nombreBD})
    End Sub
    Public Sub InicializarSistemaAdmin(claveMaestra As String)
        PostearJson(Of InicializarSistemaRequestDTO, Object)("/api/admin/inicializar-sistema",
            New InicializarSistemaRequestDTO() With {.ClaveMaestra = claveMaestra})
    End Sub
    Public Function CargarCatalogoContableBasicoAdmin(Optional preguntarSiNoAplica As Boolean = True) As String
        Dim r = PostearJson(Of Object, CatalogoContableResponseDTO)(
            $"/api/admin/catalogo-contable-basico?preguntarSiNoAplica={preguntarSiNoAplica}", Nothing)
        ' Nothing is returned both when the response is empty and when there is no warning.
        Return r?.Advertencia
    End Function

    ''' <summary>
    ''' Descarga un respaldo .sql de la base activa que el servidor genera con
    ''' pg_dump. Lo hereda el backoffice local para restaurar la misma base en
    ''' su Postgres local. Devuelve el tamano del archivo.
    ''' </summary>
    Public Function DescargarRespaldoBD(rutaDestino As String, todoElSistema As Boolean,
                                         comprimido As Boolean) As Long
        CargarUrlServidor()
        Dim alcance = If(todoElSistema, "sistema", "empresa")
        Dim url = $"{_urlServidor}/api/admin/respaldo?alcance={alcance}&formato={If(comprimido, "comprimido", "sql")}"
        ' ResponseHeadersRead returns as soon as the headers arrive, so the dump body is streamed
        ' to disk instead of being buffered whole in memory. This goes through
        ' _httpImportacionLarga rather than _http, unlike RestaurarBD.
        Using resp = _httpImportacionLarga.GetAsync(url, HttpCompletionOption.ResponseHeadersRead).GetAwaiter().GetResult()
            ' A 400 is checked before AsegurarExito so that the server's own message from
            ' ErrorResponseDTO reaches the user. The fixed text is used only when the body carries
            ' no Mensaje.
            If resp.StatusCode = Net.HttpStatusCode.BadRequest Then
                Dim err = resp.Content.ReadFromJsonAsync(Of ErrorResponseDTO)(_jsonOpciones).GetAwaiter().GetResult()
                Throw New InvalidOperationException(If(err?.Mensaje, "Solicitud invalida."))
            End If
            AsegurarExito(resp)
            Using stream = resp.Content.ReadAsStreamAsync().GetAwaiter().GetResult(),
                  fs As New IO.FileStream(rutaDestino, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, 81920)
                stream.CopyTo(fs, 81920)
            End Using
        End Using
        ' The length is read only after both Using blocks have closed the streams, so it reflects
        ' the fully flushed file.
        Return New IO.FileInfo(rutaDestino).Length
    End Function

    ''' <summary>
    ''' Restaura un respaldo .sql en el servidor, valida la base resultante y,
    ''' si esta completa, la activa en la config del servidor (unico pase
    ''' supervisado: "trabajar directo sobre la BD laboral en una ventana").
    ''' Devuelve (sentencias ejecutadas, errores).
    ''' </summary>
    Public Function RestaurarBD(rutaArchivo As String, nombreBDDestino As String) As (Ejecutados As Integer, Errores As Integer)
        CargarUrlServidor()
        ' The file is opened for async reads and handed to StreamContent, so the dump is streamed
        ' as the request body rather than loaded into memory. FileShare.Read lets other readers
        ' open the same file during the upload.
        Using fs As New IO.FileStream(rutaArchivo, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read, 81920, useAsync:=True)
            Using contenido As New StreamContent(fs)
                contenido.Headers.ContentType = New MediaTypeHeaderValue("application/octet-stream")
                ' Tambien por query string: las clientes viejas no tenian el
                ' campo "destino" del cuerpo (lo mandaban y se perdia).
                Dim url = $"{_urlServidor}/api/admin/restaurar?destino={Uri.EscapeDataString(If(nombreBDDestino, ""))}"
                Using resp = _http.PostAsync(url, contenido).GetAwaiter().GetResult()
                    If resp.StatusCode = Net.HttpStatusCode.BadRequest Then
                        Dim err = resp.Content.ReadFromJsonAsync(Of ErrorResponseDTO)(_jsonOpciones).GetAwaiter().GetResult()
                        Throw New InvalidOperationException(If(err?.Mensaje, "Solicitud invalida."))
                    End If
                    AsegurarExito(resp)
                    Dim r = resp.Content.ReadFromJsonAsync(Of RestaurarBdResponseDTO)(_jsonOpciones).GetAwaiter().GetResult()
                    ' Both counts come from the server. Errores above zero does not raise here, so
                    ' callers must check it.
                    Return (r.Ejecutados, r.Errores)
                End Using
            End Using
        End Using
    End Function


    Public Function ObtenerEstadosMigraciones() As List(Of EstadoMigracionDTO)
        Return ObtenerJson(Of List(Of EstadoMigracionDTO))("/api/migraciones/estados")
    End Function

    Public Function AplicarMigracion(version As String) As ResultadoMigracionDTO
        Return PostearJson(Of AplicarMigracionRequestDTO, ResultadoMigracionDTO)(
            "/api/migraciones/aplicar",
            New AplicarMigracionRequestDTO With {.Version = version})
    End Function

    ''' <summary>Version e integridad anti-tampering de la BD (guardia 1-C4).</summary>
    Public Function VerificarCompatibilidadBD() As (Pendientes As Integer, VersionBD As String, Mensaje As String)
        Dim r = ObtenerJson(Of CompatibilidadBdResponseDTO)("/api/migraciones/compatibilidad")
        Return (r.Pendientes, r.VersionBD, r.Mensaje)
    End Function


    ''' <summary>
    ''' Ajusta los articulos que se quedaron con un residuo de stock por
    ''' debajo del umbral. Devuelve los ajustados y los omitidos.
    ''' </summary>
    Public Function LimpiarResiduosInventario(umbral As Decimal) As (Ajustados As Integer, Omitidos As Integer)
        Dim r = PostearJson(Of LimpiarResiduosInventarioRequestDTO, LimpiarResiduosInventarioResponseDTO)(
            "/api/admin/limpiar-residuos-inventario",
            New LimpiarResiduosInventarioRequestDTO With {.Umbral = umbral})
        Return (r.Ajustados, r.Omitidos)
    End Function

    ''' <summary>
    ''' Trata 404 como Nothing (no es un error: la consulta no tiene
    ''' resultado), a diferencia de ObtenerJson(Of T).
    ''' </summary>
    Private Function ObtenerJsonOPcional(Of T As Class)(ruta As String) As T
        CargarUrlServidor()
        ' 404 is checked first and returns Nothing. This is the one difference from ObtenerJson(Of
        ' T): callers can tell "no result" apart from a failure.
        Dim resp = GetConMemoria(ruta)
        If resp.StatusCode = Net.HttpStatusCode.NotFound Then Return Nothing
        If resp.StatusCode = Net.HttpStatusCode.BadRequest Then
            Dim cuerpo = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()
            Dim mensaje As String = Nothing
            If Not String.IsNullOrWhiteSpace(cuerpo) Then
                ' A 400 body that is not valid JSON is ignored on purpose. The exception below
                ' still carries the route in its fallback text, e.g. "El servidor rechazo la
                ' solicitud (400) en /api/importaciones/...".
                Try : mensaje = JsonSerializer.Deserialize(Of ErrorResponseDTO)(cuerpo, _jsonOpciones)?.Mensaje : Catch : End Try
            End If
            Throw New InvalidOperationException(If(mensaje, $"El servidor rechazo la solicitud (400) en {ruta}."))
        End If
        AsegurarExito(resp)
        Dim cuerpoJson = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()
        ' Espejo offline (mejor esfuerzo): lo que devolvio el servidor queda
        ' en el cache local, para sobrevivir a una caida del servidor.
        Espejar(ruta, cuerpoJson)
        ' An empty or whitespace body is treated like a 404. Deserialize would throw on it.
        If String.IsNullOrWhiteSpace(cuerpoJson) Then Return Nothing
        Return JsonSerializer.Deserialize(Of T)(cuerpoJson, _jsonOpciones)
    End Function

#Region "Importaciones PgAdmin/Samtel"


    ''' <summary>
    ''' Lee del servidor la conexion de importacion guardada para una base
    ''' (pgadmin/samtel). Si no existe, devuelve Nothing.
    ''' </summary>
    Public Function ObtenerConexionImportacion(codigo As String) As ImportacionesServerPos.ConexionImportacionDTO
        Return ObtenerJsonOPcional(Of ImportacionesServerPos.ConexionImportacionDTO)(
            $"/api/importaciones/pgadmin/conexion/{codigo}")
    End Function

    ''' <summary>
    ''' Guarda del lado del servidor la informacion de conexion seleccionada
    ''' por el usuario.
    ''' </summary>
    Public Sub GuardarConexionImportacion(dto As ImportacionesServerPos.ConexionImportacionDTO)
        ' Object is used as the response type because the body is ignored. Failures still surface
        ' through PostearJson.
        PostearJson(Of ImportacionesServerPos.ConexionImportacionDTO, Object)(
            "/api/importaciones/pgadmin/conexion/guardar", dto)
    End Sub

    ''' <summary>
    ''' Prueba, en el servidor, si la conexion a una base PostgreSQL en la red
    ''' indicada esta disponible. Devuelve en un solo viaje si conecto y si la
    ''' base ya tiene datos.
    ''' </summary>
    Public Function ProbarConexionPostgres(dto As ImportacionesServerPos.ConexionImportacionDTO) As ImportacionesServerPos.ResultadoConexionDTO
        Return PostearJson(Of ImportacionesServerPos.ConexionImportacionDTO, ImportacionesServerPos.ResultadoConexionDTO)(
            "/api/importaciones/pgadmin/probar-conexion", dto)
    End Function

    ''' <summary>
    ''' Obtiene del lado del servidor, por una sola ruta, el catalogo de rutinas
    ''' para las bases PgAdmin/Samtel de las conexiones de importacion.
    ''' </summary>
    Public Function ObtenerRutinasRpPgAdmin() As List(Of ImportacionesServerPos.RutinaImportacionDTO)
        Return ObtenerJson(Of List(Of ImportacionesServerPos.RutinaImportacionDTO))(
            "/api/importaciones/pgadmin/rutinas")
    End Function

    ''' <summary>
    ''' Entrega al servidor las rutinas y regresa desde el servidor la lista
    ''' con el conteo actual de registros en base de origen.
    ''' </summary>
    Public Function ActualizarConteosOrigenPgAdmin(rutinas As List(Of ImportacionesServerPos.RutinaImportacionDTO)) As List(Of ImportacionesServerPos.RutinaImportacionDTO)
        Return PostearJson(Of List(Of ImportacionesServerPos.RutinaImportacionDTO), List(Of ImportacionesServerPos.RutinaImportacionDTO))(
            "/api/importaciones/pgadmin/actualizar-conteos", rutinas)
    End Function

    ''' <summary>
    ''' Pide al servidor, en un solo viaje, los tablones completos de origen
    ''' y destino.
    ''' </summary>
    Public Function ObtenerPreviewCompletoPgAdmin(codigo As String, empresaId As Integer) As (Origen As DataTable, Destino As DataTable)
        Dim r = ObtenerJson(Of PreviewCompletoPgAdminResponseDTO)(
            $"/api/importaciones/pgadmin/preview-completo/{codigo}?empresaId={empresaId}")
        ' Both tables come from one round trip and are converted separately.
        Return (DataTableJson.DeJson(r.Origen), DataTableJson.DeJson(r.Destino))
    End Function

    ''' <summary>
    ''' Pide al servidor, en una sola ruta, las rutinas de PgAdmin ya aplicadas
    ''' en una empresa (marcador en base de destino).
    ''' </summary>
    Public Function ObtenerRutinasPgAdminAplicadas(empresaId As Integer) As HashSet(Of String)
        ' The HashSet constructor throws ArgumentNullException if the server returns no list.
        ' Duplicate codes collapse into one entry.
        Return New HashSet(Of String)(ObtenerJson(Of List(Of String))(
            $"/api/importaciones/pgadmin/rutinas-aplicadas/{empresaId}"))
    End Function

    ''' <summary>
    ''' Pide al servidor las dependencias faltantes de una rutina de PgAdmin
    ''' en la empresa de destino.
    ''' </summary>
    Public Function ObtenerDependenciasFaltantesPgAdmin(codigo As String, empresaId As Integer) As List(Of String)
        Return ObtenerJson(Of List(Of String))(
            $"/api/importaciones/pgadmin/dependencias-faltantes/{codigo}?empresaId={empresaId}")
    End Function

    ''' <summary>
    ''' Ejecuta del lado del servidor una rutina de importacion de PgAdmin.
    ''' </summary>
    Public Function EjecutarRutinaPgAdmin(codigo As String, empresaId As Integer) As ImportacionesServerPos.ResultadoImportacionDTO
        ' The long-import client is passed explicitly. Without the last argument, PostearJson
        ' would use its default client.
        Return PostearJson(Of EjecutarRutinaPgAdminRequestDTO, ImportacionesServerPos.ResultadoImportacionDTO)(
            "/api/importaciones/pgadmin/ejecutar-rutina",
            New EjecutarRutinaPgAdminRequestDTO With {.Codigo = codigo, .EmpresaId = empresaId},
            _httpImportacionLarga)
    End Function

    ''' <summary>
    ''' Aplica del lado del servidor el SQL de una rutina Access y guarda en la
    ''' base de destino el marcador de que esa rutina ya se aplico.
    ''' </summary>
    Public Function AplicarSqlImportacion(sqlTexto As String, procesoLog As String, codigo As String, empresaId As Integer) As ImportacionesServerPos.ResultadoImportacionDTO
        ' The long-import client is passed explicitly, as in EjecutarRutinaPgAdmin.
        Return PostearJson(Of AplicarSqlImportacionRequestDTO, ImportacionesServerPos.ResultadoImportacionDTO)(
            "/api/importaciones/access/aplicar-sql",
            New AplicarSqlImportacionRequestDTO With {
                .SqlTexto = sqlTexto,
                .ProcesoLog = procesoLog,
                .Codigo = codigo,
                .EmpresaId = empresaId
            },
            _httpImportacionLarga)
    End Function

    ''' <summary>
    ''' Pide al servidor, en una sola ruta, las rutinas Access ya aplicadas en
    ''' una empresa (marcador en base de destino).
    ''' </summary>
    Public Function ObtenerRutinasAccessAplicadas(empresaId As Integer) As HashSet(Of String)
        ' Same rules as ObtenerRutinasPgAdminAplicadas: a null list throws and duplicates
        ' collapse.
        Return New HashSet(Of String)(ObtenerJson(Of List(Of String))(
            $"/api/importaciones/access/rutinas-aplicadas/{empresaId}"))
    End Function

    ''' <summary>
    ''' Procesa del lado del servidor, en una sola ruta, los saldos iniciales
    ''' (Access) de una empresa.
    ''' </summary>
    Public Function ProcesarSaldosInicialesAbaAccess(empresaId As Integer) As ImportacionesServerPos.ResultadoImportacionDTO
        Return PostearJson(Of Object, ImportacionesServerPos.ResultadoImportacionDTO)(
            $"/api/importaciones/access/procesar-saldos-iniciales?empresaId={empresaId}", Nothing)
    End Function

    ''' <summary>
    ''' Pide al servidor, en una sola ruta, los almacenes existentes de la
    ''' empresa.
    ''' </summary>
    Public Function ObtenerAlmacenesEmpresa(empresaId As Integer) As List(Of ImportacionesServerPos.AlmacenExistenteDTO)
        Return ObtenerJson(Of List(Of ImportacionesServerPos.AlmacenExistenteDTO))(
            $"/api/importaciones/almacenes-empresa/{empresaId}")
    End Function

    ''' <summary>
    ''' Aplica del lado del servidor el resultado del paso de aplicación de
    ''' almacenes, sujeto al merge definido, y regresa el resultado.
    ''' </summary>
    Public Function AplicarAlmacenesConMerge(almacenExistenteId As Integer, sucursalId As Integer,
                                             filas As List(Of (Codigo As String, Nombre As String)),
                                             codigoPrincipal As String,
                                             empresaId As Integer) As ImportacionesServerPos.ResultadoImportacionDTO
        Dim req = New AplicarAlmacenesMergeRequestDTO With {
            .AlmacenExistenteId = almacenExistenteId,
            .SucursalId = sucursalId,
            .CodigoPrincipal = codigoPrincipal,
            .EmpresaId = empresaId
        }
        ' The tuples are copied into named DTOs before sending. System.Text.Json skips fields by
        ' default, and tuple element names do not exist at runtime, so raw tuples would not carry
        ' Codigo and Nombre. If filas is Nothing, Select throws.
        req.Filas = filas.Select(Function(f) New LineaAlmacenMergeDTO With {.Codigo = f.Codigo, .Nombre = f.Nombre}).ToList()
        Return PostearJson(Of AplicarAlmacenesMergeRequestDTO, ImportacionesServerPos.ResultadoImportacionDTO)(
            "/api/importaciones/almacenes/merge", req)
    End Function

    ''' <summary>
    ''' Pide al servidor ligar las cajas de la empresa con el almacen
    ''' principal existente.
    ''' </summary>
    Public Function LigarCajasAlmacenPrincipal(empresaId As Integer) As ImportacionesServerPos.ResultadoImportacionDTO
        Return PostearJson(Of Object, ImportacionesServerPos.ResultadoImportacionDTO)(
            $"/api/importaciones/cajas/ligar-almacen?empresaId={empresaId}", Nothing)
    End Function

    ''' <summary>
    ''' Pide al servidor, en una sola ruta, las listas de precio existentes de
    ''' la empresa.
    ''' </summary>
    Public Function ObtenerListasPrecioExistentesEmpresa(empresaId As Integer) As List(Of ImportacionesServerPos.ListaPrecioExistenteDTO)
        Return ObtenerJson(Of List(Of ImportacionesServerPos.ListaPrecioExistenteDTO))(
            $"/api/importaciones/listas-precio-empresa/{empresaId}")
    End Function

    ''' <summary>
    ''' Fusiona del lado del servidor una lista de precio huérfana en la
    ''' oficial y regresa el resultado.
    ''' </summary>
    Public Function FusionarListaPrecio(idHuerfana As Integer, idOficial As Integer, empresaId As Integer) As ImportacionesServerPos.ResultadoImportacionDTO
        Return PostearJson(Of FusionarListaPrecioRequestDTO, ImportacionesServerPos.ResultadoImportacionDTO)(
            "/api/importaciones/listas-precio/fusionar",
            New FusionarListaPrecioRequestDTO With {
                .IdHuerfana = idHuerfana, .IdOficial = idOficial, .EmpresaId = empresaId})
    End Function

    ''' <summary>
    ''' Pide al servidor, en una sola ruta, el conteo actual de un tablon
    ''' destino de importacion en la base de destino.
    ''' </summary>
    Public Function ContarFilasDestinoImportacion(origen As String, codigo As String, Optional empresaId As Integer? = Nothing) As Integer?
        ' codigo is escaped here, and Uri.EscapeDataString throws ArgumentNullException if codigo
        ' is Nothing. empresaId is appended only when it has a value, e.g.
        ' "?origen=x&codigo=A%201&empresaId=3".
        Dim ruta = $"?origen={origen}&codigo={Uri.EscapeDataString(codigo)}"
        If empresaId.HasValue Then ruta &= $"&empresaId={empresaId.Value}"
        Dim r = ObtenerJsonOPcional(Of IdResponseDTO)($"/api/importaciones/contar-filas-destino{ruta}")
        ' The CType is required. Without it, VB infers Integer for the If expression, Nothing
        ' becomes 0, and a missing count would read as zero rows.
        Return If(r Is Nothing, CType(Nothing, Integer?), r.Id)
    End Function

    ''' <summary>
    ''' Mapea un texto de regimen fiscal a su clave de catalogo SAT. Lo hace
    ''' el servidor. Devuelve Nothing si no hay coincidencia.
    ''' </summary>
    Public Function ResolverClaveRegimen(textoRegimen As String) As String
        Dim r = ObtenerJsonOPcional(Of ClaveRegimenResponseDTO)(
            $"/api/constancia-fiscal/resolver-clave-regimen?textoRegimen={Uri.EscapeDataString(textoRegimen)}")
        Return r?.Clave
    End Function

    ''' <summary>
    ''' Construye el texto del ticket de una venta ya guardada. Lo arma el
    ''' servidor; el cliente solo manda a imprimir el texto que regresa.
    ''' "leyenda" se pasa tal cual al servidor.
    ''' </summary>
    Public Function ConstruirTextoTicket(documentoId As Long, Optional leyenda As String = Nothing,
                                         Optional marcarDevuelto As Boolean = False) As String
        Dim params As New List(Of String)
        ' Nothing and "" both omit leyenda. marcarDevuelto travels only when True, so False leaves
        ' the server's default. Example: leyenda "COPIA" with marcarDevuelto gives
        ' "?leyenda=COPIA&marcarDevuelto=true".
        If Not String.IsNullOrEmpty(leyenda) Then params.Add($"leyenda={Uri.EscapeDataString(leyenda)}")
        If marcarDevuelto Then params.Add("marcarDevuelto=true")
        Dim query = If(params.Count = 0, "", "?" & String.Join("&", params))
        Dim r = ObtenerJson(Of TextoTicketResponseDTO)($"/api/tickets/venta/{documentoId}{query}")
        Return r.Texto
    End Function

    ''' <summary>
    ''' Construye el texto de un pagare del servidor. El cliente solo manda a
    ''' imprimir el texto.
    ''' </summary>
    Public Function ConstruirTextoPagare(documentoId As Long, Optional cajaId As Integer? = Nothing) As String
        ' cajaId is omitted when it has no value, leaving the choice to the server.
        Dim query = If(cajaId.HasValue, $"?cajaId={cajaId.Value}", "")
        Dim r = ObtenerJson(Of TextoTicketResponseDTO)($"/api/tickets/pagare/{documentoId}{query}")
        Return r.Texto
    End Function

    ''' <summary>
    ''' Construye el comprobante de apertura de caja. El cliente solo manda a
    ''' imprimir el texto.
    ''' </summary>
    Public Function ConstruirTextoAperturaCaja(cajaSesionId As Long) As String
        Dim r = ObtenerJson(Of TextoTicketResponseDTO)($"/api/tickets/apertura/{cajaSesionId}")
        Return r.Texto
    End Function

    ''' <summary>
    ''' Construye el ticket de corte de caja (resumen de la sesion).
    ''' </summary>
    Public Function ConstruirTextoCorte(cajaSesionId As Long) As String
        Dim r = ObtenerJson(Of TextoTicketResponseDTO)($"/api/tickets/corte/{cajaSesionId}")
        Return r.Texto
    End Function

    ''' <summary>
    ''' Construye el pagare de fondeo faltante de la apertura, solo si lo hay.
    ''' </summary>
    Public Function ConstruirTextoPagareFaltanteSiHay(cajaSesionId As Long) As String
        Dim r = ObtenerJson(Of TextoTicketResponseDTO)(
            $"/api/tickets/pagare-faltante/{cajaSesionId}?soloSiHay=true")
        Return r.Texto
    End Function

    ''' <summary>
    ''' Construye el recibo de un abono/cobranza ya capturado.
    ''' </summary>
    Public Function ConstruirTextoReciboCobranza(documentoId As Long) As String
        Dim r = ObtenerJson(Of TextoTicketResponseDTO)($"/api/tickets/recibo-cobranza/{documentoId}")
        Return r.Texto
    End Function

    ''' <summary>
    ''' Construye el texto del ticket del vale (préstamo). El cliente solo lo
    ''' manda a imprimir.
    ''' </summary>
    Public Function ConstruirTextoValePrestamo(prestamoId As Integer) As String
        Dim r = ObtenerJson(Of TextoTicketResponseDTO)($"/api/tickets/vale-prestamo/{prestamoId}")
        Return r.Texto
    End Function

    ''' <summary>Vales de préstamo asentados del servidor (estado de cuenta POS).</summary>
    Public Function ObtenerValesPrestamo(sucursalId As Integer) As List(Of ValePrestamoDTO)
        ' A null response becomes an empty list, so callers can iterate without a check.
        Return If(ObtenerJson(Of List(Of ValePrestamoDTO))(
            $"/api/caja/vales-prestamo?sucursalId={sucursalId}"), New List(Of ValePrestamoDTO))
    End Function

    ''' <summary>
    ''' Construye el ticket de un movimiento de caja.
    ''' </summary>
    Public Function ConstruirTextoMovimientoCaja(movimientoId As Long) As String
        Dim r = ObtenerJson(Of TextoTicketResponseDTO)($"/api/tickets/movimiento-caja/{movimientoId}")
        Return r.Texto
    End Function

    ''' <summary>
    ''' Construye el ticket de un arqueo de caja.
    ''' </summary>
    Public Function ConstruirTextoArqueoCaja(arqueoId As Long) As String
        Dim r = ObtenerJson(Of TextoTicketResponseDTO)($"/api/tickets/arqueo-caja/{arqueoId}")
        Return r.Texto
    End Function

    ''' <summary>
    ''' Construye el ticket de un arqueo de tesoreria.
    ''' </summary>
    Public Function ConstruirTextoArqueoTesoreria(arqueoId As Long) As String
        Dim r = ObtenerJson(Of TextoTicketResponseDTO)($"/api/tickets/arqueo-tesoreria/{arqueoId}")
        Return r.Texto
    End Function

    ''' <summary>Ticket de un movimiento (entrada/salida/traspaso) de tesoreria.</summary>
    Public Function ConstruirTextoMovimientoTesoreria(movimientoId As Long) As String
        Dim r = ObtenerJson(Of TextoTicketResponseDTO)($"/api/tickets/movimiento-tesoreria/{movimientoId}")
        Return r.Texto
    End Function

    ''' <summary>
    ''' Construye el ticket de un gasto (documento de gasto guardado).
    ''' </summary>
    Public Function ConstruirTextoGasto(documentoId As Long) As String
        Dim r = ObtenerJson(Of TextoTicketResponseDTO)($"/api/tickets/gasto/{documentoId}")
        Return r.Texto
    End Function

    ''' <summary>
    ''' Construye los tickets de guardado de un documento, en base al origen
    ''' por el que se guardo. Devuelve los textos a mandar a imprimir; una
    ''' lista vacia si no toca imprimir.
    ''' </summary>
    Public Function ConstruirTextosDeOrigen(origen As String, id As Long) As List(Of String)
        Dim r = ObtenerJson(Of TextosTicketResponseDTO)(
            $"/api/tickets/origen/{Uri.EscapeDataString(origen)}/{id}")
        ' Textos being Nothing is normalized to an empty list, which means "nothing to print".
        ' origen is escaped because it travels as a path segment.
        Return If(r.Textos, New List(Of String))
    End Function

    ' Indica si la venta guardada es a credito (no hay pagaré).
    Public Function EsVentaACredito(documentoId As Long) As Boolean
        ' Valor is read directly from the response.
        Return ObtenerJson(Of BooleanResponseDTO)($"/api/tickets/venta/{documentoId}/es-a-credito").Valor
    End Function

    ''' <summary>
    ''' Construye los tickets de una venta ya guardada: una posicion por copia
    ''' a imprimir. La caja y las copias son opcionales; si no se indican, las
    ''' decide el servidor.
    ''' </summary>
    Public Function ConstruirTicketsDeVenta(documentoId As Long,
                                            Optional cajaId As Integer? = Nothing,
                                            Optional copias As Integer? = Nothing) As List(Of String)
        Dim p As New List(Of String)
        ' Each optional value is added only when present. Example: cajaId 2 with copias 3 gives
        ' "?cajaId=2&copias=3", and neither gives no query.
        If cajaId.HasValue Then p.Add($"cajaId={cajaId.Value}")
        If copias.HasValue Then p.Add($"copias={copias.Value}")
        Dim q = If(p.Count > 0, "?" & String.Join("&", p), "")
        ' Textos is returned as it arrives, without the empty-list substitution used by
        ' ConstruirTextosDeOrigen.
        Return ObtenerJson(Of TextosTicketResponseDTO)(
            $"/api/tickets/venta/{documentoId}/textos{q}").Textos
    End Function

    Public Function ConstruirTicketsDeVentaConQr(documentoId As Long,
                                                Optional cajaId As Integer? = Nothing,
                                                Optional copias As Integer? = Nothing) As TextosTicketResponseDTO
        Dim p As New List(Of String)
        If cajaId.HasValue Then p.Add($"cajaId={cajaId.Value}")
        If copias.HasValue Then p.Add($"copias={copias.Value}")
        Dim q = If(p.Count > 0, "?" & String.Join("&", p), "")
        ' Same route and query as ConstruirTicketsDeVenta, but the whole response is returned
        ' instead of only Textos.
        Return ObtenerJson(Of TextosTicketResponseDTO)(
            $"/api/tickets/venta/{documentoId}/textos{q}")
    End Function

    Public Function ObtenerTipoCodigoDocumentoTraspaso(documentoId As Long) As String
        Return ObtenerJson(Of TextoTicketResponseDTO)(
            $"/api/tickets/traspaso/{documentoId}/tipo-codigo").Texto
    End Function

    ''' <summary>Construye el texto del documento de traspaso. esReimpresion
    ''' viaja siempre; copiaLeyenda solo si viene.</summary>
    Public Function ConstruirTextoDocumentoTraspaso(documentoId As Long,
                                                   Optional copiaLeyenda As String = Nothing,
                                                   Optional esReimpresion As Boolean = False) As String
        ' VB interpolates a Boolean as "True" or "False", so this sends "?esReimpresion=False"
        ' when the flag is off. The parameter is always present.
        Dim q = $"?esReimpresion={esReimpresion}"
        ' An empty leyenda is treated like Nothing and left out of the query.
        If Not String.IsNullOrEmpty(copiaLeyenda) Then
            q &= $"&copiaLeyenda={Uri.EscapeDataString(copiaLeyenda)}"
        End If
        Return ObtenerJson(Of TextoTicketResponseDTO)(
            $"/api/tickets/traspaso/{documentoId}{q}").Texto
    End Function

    ''' <summary>El cliente ha impreso el documento de traspaso: el servidor lo
    ''' marca como impreso y responde si es reimpresion.</summary>
    Public Function MarcarImpresoYObtenerSiEsReimpresionTraspaso(documentoId As Long) As Boolean
        ' This call marks the document on the server as a side effect. Call it only after
        ' printing, since it is not a pure query.
        Return PostearJson(Of Object, BooleanResponseDTO)(
            $"/api/tickets/traspaso/{documentoId}/marcar-impreso", Nothing).Valor
    End Function

    ''' <summary>
    ''' Indica si el POS oculta del listado los articulos con existencia 0,
    ''' para la sucursal dada. Lo decide el servidor.
    ''' </summary>
    Public Function PosOcultaSinExistencia(sucursalId As Integer?) As Boolean
        ' A Nothing sucursalId sends no parameter, so the server applies its own default.
        Dim query = If(sucursalId.HasValue, $"?sucursalId={sucursalId.Value}", "")
        Dim r = ObtenerJson(Of BooleanResponseDTO)($"/api/articulos/pos-oculta-sin-existencia{query}")
        Return r.Valor
    End Function

    ''' <summary>
    ''' Obtiene del servidor las lineas de articulo (catalogo de busqueda),
    ''' devueltas en formato DataTable.
    ''' </summary>
    Public Function ObtenerCodigosLineasArticulo() As DataTable
        ' This delegates to ObtenerLineasArticuloCatalogo and keeps this name for callers.
        Return ObtenerLineasArticuloCatalogo()
    End Function

    ''' <summary>
    ''' Obtiene del servidor los codigos de articulos.
    ''' </summary>
    Public Function ObtenerCodigosArticulos() As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/articulos/codigos"))
    End Function

#End Region

#Region "Imagenes de articulos (caché en servidor)"

    ''' <summary>
    ''' Descarga del servidor el contenido binario de la imagen (caché en
    ''' servidor) de una tabla e id. Devuelve Nothing si el servidor no la
    ''' tiene (404) o no hay imagen cargada. Lanza si el servidor falla.
    ''' </summary>
    Public Function DescargarContenidoImagen(tabla As String, id As Integer) As Byte()
        Dim r = ObtenerJsonOPcional(Of ContenidoImagenResponseDTO)(
            $"/api/cache-imagenes/contenido?tabla={tabla}&id={id}")
        Return r?.Contenido
    End Function

    ''' <summary>
    ''' Entrega una imagen al servidor, como bytes, para que actualice su caché.
    ''' </summary>
    Public Sub GuardarImagen(tabla As String, id As Integer, contenido As Byte())
        ' The bytes go inside the JSON body. System.Text.Json writes a Byte() as a base64 string.
        PostearJson(Of GuardarImagenRequestDTO, Object)("/api/cache-imagenes/guardar",
            New GuardarImagenRequestDTO With {.Tabla = tabla, .Id = id, .Contenido = contenido})
    End Sub

#End Region

#Region "Nómina (server)"

#Region "Sueldo diario del empleado (explicacion)"
    ''' <summary>
    ''' Devuelve en texto plano, desglosado y formateado, cómo se calcula el
    ''' sueldo diario del empleado, para la sucursal indicada.
    ''' </summary>
    Public Function NominaExplicacionSueldo(tipoPago As String, sueldo As Decimal, sucursalId As Integer) As String
        Dim r = ObtenerJson(Of TextoResponseDTO)(
            "/api/nomina/sueldo/explicacion" &
            "?tipoPago=" & Uri.EscapeDataString(If(tipoPago, "")) &
            "&sueldo=" & sueldo.ToString(System.Globalization.CultureInfo.InvariantCulture) &
            "&sucursalId=" & sucursalId)
        ' A null response yields "" rather than Nothing.
        Return If(r IsNot Nothing, r.Valor, "")
    End Function
#End Region

#Region "Periodos"
    Public Function NominaPeriodos(Optional incluirInactivos As Boolean = False) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/nomina/periodos?incluirInactivos={incluirInactivos}"))
    End Function
    Public Function NominaGuardarPeriodo(id As Integer, descripcion As String, dias As Integer, activo As Boolean) As Integer
        ' The Id returned is the one the server reports for the saved row, not necessarily the id
        ' passed in.
        Return PostearJson(Of PeriodoNominaRequestDTO, IdResponseDTO)("/api/nomina/periodos",
            New PeriodoNominaRequestDTO With {.Id = id, .Descripcion = descripcion, .Dias = dias, .Activo = activo}).Id
    End Function
#End Region

#Region "Puestos / Tipos de contrato / Días festivos"
    Public Function NominaPuestos(Optional incluirInactivos As Boolean = False) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/nomina/puestos?incluirInactivos={incluirInactivos}"))
    End Function
    Public Function NominaGuardarPuesto(id As Integer, descripcion As String, activo As Boolean) As Integer
        Return PostearJson(Of CatalogoDescripcionRequestDTO, IdResponseDTO)("/api/nomina/puestos",
            New CatalogoDescripcionRequestDTO With {.Id = id, .Descripcion = descripcion, .Activo = activo}).Id
    End Function

    Public Function NominaTiposContrato(Optional incluirInactivos As Boolean = False) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/nomina/tipos-contrato?incluirInactivos={incluirInactivos}"))
    End Function
    Public Function NominaGuardarTipoContrato(id As Integer, descripcion As String, activo As Boolean) As Integer
        Return PostearJson(Of CatalogoDescripcionRequestDTO, IdResponseDTO)("/api/nomina/tipos-contrato",
            New CatalogoDescripcionRequestDTO With {.Id = id, .Descripcion = descripcion, .Activo = activo}).Id
    End Function

    Public Function NominaDiasFestivos(anio As Integer) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/nomina/dias-festivos?anio={anio}"))
    End Function
    Public Function NominaGuardarDiaFestivo(id As Integer, fecha As Date, descripcion As String) As Integer
        Return PostearJson(Of DiaFestivoRequestDTO, IdResponseDTO)("/api/nomina/dias-festivos",
            New DiaFestivoRequestDTO With {.Id = id, .Fecha = fecha, .Descripcion = descripcion}).Id
    End Function
    Public Sub NominaEliminarDiaFestivo(id As Integer)
        ' Deletion is a POST to an /eliminar route with no body, not an HTTP DELETE.
        PostearJson(Of Object, Object)($"/api/nomina/dias-festivos/{id}/eliminar", Nothing)
    End Sub
#End Region

#End Region

#End Region

#Region "Búsquedas y empresas hermanas"

    ''' <summary>Busca proveedores. Devuelve DataTable compacto.</summary>
    Public Function BuscarProveedores(filtro As String, Optional empresaId As Integer? = Nothing, Optional incluirInactivos As Boolean = False, Optional soloConSaldo As Boolean = False, Optional rol As String = Nothing) As DataTable
        ' Booleans are interpolated with their .NET text ("True"/"False"). A Nothing filtro is
        ' sent as empty, and a blank or whitespace-only rol is left out of the query.
        Dim qs = $"?filtro={Uri.EscapeDataString(If(filtro, ""))}&incluirInactivos={incluirInactivos}&soloConSaldo={soloConSaldo}" &
                 If(empresaId.HasValue, $"&empresaId={empresaId.Value}", "") &
                 If(Not String.IsNullOrWhiteSpace(rol), $"&rol={Uri.EscapeDataString(rol)}", "")
        Dim dto = ObtenerJson(Of DataTableJsonDTO)($"/api/busqueda/proveedores{qs}")
        Return DataTableJson.DeJson(dto)
    End Function

    ''' <summary>Busca clientes. Devuelve DataTable con columnas para los buscadores.
    ''' Por default esta extendida; si solo necesita datos mínimos usar extendida:=False.
    ''' </summary>
    Public Function BuscarClientes(filtro As String,
            Optional empresaId As Integer? = Nothing, Optional incluirInactivos As Boolean = False,
            Optional columna As String = Nothing,
            Optional extendida As Boolean = True,
            Optional limitarSucursalId As Integer? = Nothing,
            Optional soloConSaldo As Boolean = False) As DataTable
        ' columna is only checked for empty, so a whitespace-only value is still sent. empresaId
        ' and limitarSucursalId are added only when they have a value.
        Dim qs = $"?filtro={Uri.EscapeDataString(If(filtro, ""))}&incluirInactivos={incluirInactivos}&extendida={extendida}&soloConSaldo={soloConSaldo}" &
                 If(empresaId.HasValue, $"&empresaId={empresaId.Value}", "") &
                 If(Not String.IsNullOrEmpty(columna), $"&columna={Uri.EscapeDataString(columna)}", "") &
                 If(limitarSucursalId.HasValue, $"&limitarSucursalId={limitarSucursalId.Value}", "")
        Dim dto = ObtenerJson(Of DataTableJsonDTO)($"/api/busqueda/clientes{qs}")
        Return DataTableJson.DeJson(dto)
    End Function

    ''' <summary>Obtiene las opciones de empresas hermanas.</summary>
    Public Function ObtenerOpcionesHermanas() As List(Of EmpresasHermanasPos.OpcionHermanaDTO)
        Return ObtenerJson(Of List(Of EmpresasHermanasPos.OpcionHermanaDTO))("/api/hermanas/opciones")
    End Function

    ''' <summary>Lee de qué empresa es hermana un proveedor/cliente antes ya declarado.</summary>
    Public Function HermanaDe(tipo As String, id As Integer) As String
        ' A null response or a null Valor both come back as "". tipo goes into the path unescaped.
        Return If(ObtenerJson(Of StringResponseDTO)($"/api/{tipo}/{id}/hermana")?.Valor, "")
    End Function

    ''' <summary>Declara que un registro es el hermano de otro registro en otro esquema.</summary>
    Public Function DeclararHermana(tipo As String, id As Integer, esquema As String) As String
        ' A Nothing esquema is posted as "". Like HermanaDe, tipo is placed in the path without
        ' escaping.
        Dim body As New EmpresasHermanasPos.OpcionHermanaDTO With {.Esquema = If(esquema, "")}
        Return PostearJson(Of EmpresasHermanasPos.OpcionHermanaDTO, ResultadoSimpleDTO)($"/api/{tipo}/{id}/hermana", body).Mensaje
    End Function

#End Region

End Module
