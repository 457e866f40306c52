' Drives imports of a legacy .mdb database into the server for one company, along two paths. The
' fixed path finds a prepared .sql for each routine code by climbing from the executable to
' database\backups, then sends its text through ClienteApi.AplicarSqlImportacion. The guided path
' runs a Python script as a subprocess to analyze catalogs, preview one, map photos, or write a
' .sql into a temporary folder that is then sent the same way. Before sending, both paths ask the
' server which codes are already applied and refuse to run while any prerequisite from
' DependenciasRutinaAccess is missing. ValorMinimoBasura and MesesSinMovimiento are shared
' settings read on every single-catalog analysis and generation, and the DTOs at the end mirror
' the script's JSON.
Imports System.Data.OleDb

''' <summary>
''' Because this is a Module, its members are shared across the whole process. The dependency and
''' file maps are fixed at load, while the two rule properties are mutable values that every later
''' wizard call reads.
''' </summary>
Public Module ImportacionesPos

    ' === MOTOR DE IMPORTACIONES DESDE ACCESS (PROGRAMA ABA ANTIGUO) - PROBADOR VIVO ===
    ' El cliente ejecuta las rutinas importadoras del server de forma
    ' escalonada. No lee el .mdb directamente ni hace el mapeo de columnas: solo
    ' manda los pares de inserts ya armados por el agente (los .sql de
    ' database/backups/) al endpoint generico del server.
    ' Orden: no se corre una rutina si las rutinas de las que depende no han
    ' sido aplicadas antes (sus tablas destino o sus datos previos no existirian).
    ' ADVERTENCIA: no se marca ninguna rutina "ya aplicada" porque el .mdb de
    ' origen cambio (llego uno nuevo con datos frescos, el upload directo del
    ' cliente) -- todas estas rutinas BORRAN y reimportan su tabla completa: si
    ' se saltan "porque ya se corrieron", se detiene una parte completa de la
    ' migracion sin dejar rastro claro.

    ''' <summary>
    ''' Las rutinas importadoras del programa antiguo (Rutinas_Micro del agente),
    ''' cada una con sus rutinas previas cuyas tablas o datos usa.
    ''' </summary>
    Private ReadOnly DependenciasRutinaAccess As New Dictionary(Of String, String()) From {
        {"01", Array.Empty(Of String)()}, {"02", Array.Empty(Of String)()}, {"03", Array.Empty(Of String)()},
        {"04", Array.Empty(Of String)()}, {"05", Array.Empty(Of String)()}, {"06", Array.Empty(Of String)()},
        {"07", Array.Empty(Of String)()}, {"08", Array.Empty(Of String)()},
        {"09", {"01", "02", "08"}}, {"10", {"09", "04"}}, {"11", {"04"}}, {"12", Array.Empty(Of String)()},
        {"13", {"09", "05"}}, {"14", Array.Empty(Of String)()}, {"15", {"11"}}, {"16", {"12"}},
        {"17", {"09", "12"}}, {"18", {"15", "16"}}, {"19", {"09"}}, {"23", {"11"}}}

    ''' <summary>Archivo .sql fijo por rutina (los genera el agente).</summary>
    Private ReadOnly NombresArchivoRutinaAccess As New Dictionary(Of String, String) From {
        {"01", "import_aba_01_unidades_medida.sql"},
        {"02", "import_aba_02_lineas_articulo.sql"},
        {"03", "import_aba_03_monedas.sql"},
        {"04", "import_aba_04_listas_precios.sql"},
        {"05", "import_aba_05_almacenes.sql"},
        {"06", "import_aba_06_zonas_grupos.sql"},
        {"07", "import_aba_07_conceptos_gasto.sql"},
        {"08", "import_aba_08_impuestos.sql"},
        {"09", "import_aba_09_articulos.sql"},
        {"10", "import_aba_10_precios.sql"},
        {"11", "import_aba_11_clientes.sql"},
        {"12", "import_aba_12_proveedores.sql"},
        {"13", "import_aba_13_existencias.sql"},
        {"14", "import_aba_14_usuarios.sql"},
        {"15", "import_aba_15_saldos_cxc.sql"},
        {"16", "import_aba_16_saldos_cxp.sql"},
        {"17", "import_aba_17_proveedor_articulo.sql"}}

    ''' <summary>
    ''' Opens the .mdb through OLE DB only to confirm it can be read and to count its user tables.
    ''' It imports nothing and is independent of the routine and wizard paths.
    ''' </summary>
    Public Function ProbarConexionAccess(rutaArchivo As String) As ImportacionesServerPos.ResultadoConexionDTO
        ' A blank path, or one that does not point to an existing file, returns a failure without
        ' touching OLE DB.
        If String.IsNullOrWhiteSpace(rutaArchivo) OrElse Not IO.File.Exists(rutaArchivo) Then
            Return New ImportacionesServerPos.ResultadoConexionDTO With {.Exitoso = False, .Mensaje = $"El archivo no existe: {rutaArchivo}"}
        End If

        Try
            Dim cadena As String = $"Provider=Microsoft.ACE.OLEDB.12.0;Data Source={rutaArchivo};"
            Using conn As New OleDbConnection(cadena)
                ' Any failure to open, such as a missing provider or an unreadable file, lands in
                ' the Catch below and comes back as a failed result rather than an exception.
                conn.Open()

                ' The four restriction slots are catalog, schema, table name and table type. Only
                ' the type is fixed, to TABLE, so views and system tables are left out of the
                ' count.
                Dim tablas = conn.GetSchema("Tables", New String() {Nothing, Nothing, Nothing, "TABLE"})
                ' Returning inside Using still closes the connection before the result reaches the
                ' caller.
                Return New ImportacionesServerPos.ResultadoConexionDTO With {.Exitoso = True, .Mensaje = $"Conexion exitosa. {tablas.Rows.Count} tablas encontradas."}
            End Using
        Catch ex As Exception
            Return New ImportacionesServerPos.ResultadoConexionDTO With {.Exitoso = False, .Mensaje = $"No se pudo conectar: {ex.Message}"}
        End Try
    End Function

    ''' <summary>
    ''' Lista las rutinas importadoras disponibles, con su dependencia.
    ''' El pre-chequeo real (las dependencias de cada rutina ya aplicadas) lo hace
    ''' <see cref="ObtenerDependenciasFaltantes"/> contra el log del server.
    ''' </summary>
    Public Function ObtenerRutinasAccess() As List(Of ImportacionesServerPos.RutinaImportacionDTO)
        ' A fresh list is built on every call, so a caller may edit or reorder it without
        ' affecting later calls. Descriptions are display text only and play no part in execution.
        Dim rutinas As New List(Of ImportacionesServerPos.RutinaImportacionDTO) From {
            New ImportacionesServerPos.RutinaImportacionDTO With {.Codigo = "01", .Nombre = "Unidades de medida", .Descripcion = "Med_Unidades -> cat_unidades_medida"},
            New ImportacionesServerPos.RutinaImportacionDTO With {.Codigo = "02", .Nombre = "Lineas de articulo", .Descripcion = "Familias -> cat_lineas_articulo"},
            New ImportacionesServerPos.RutinaImportacionDTO With {.Codigo = "03", .Nombre = "Monedas", .Descripcion = "Monedas -> sis_monedas"},
            New ImportacionesServerPos.RutinaImportacionDTO With {.Codigo = "04", .Nombre = "Listas de precio (renombre)", .Descripcion = "Nivel de PRE_Niveles -> renombra los 5 slots de cat_listas_precios"},
            New ImportacionesServerPos.RutinaImportacionDTO With {.Codigo = "05", .Nombre = "Almacenes", .Descripcion = "INV_Almacenes -> cat_almacenes (ALM/BOD1)"},
            New ImportacionesServerPos.RutinaImportacionDTO With {.Codigo = "06", .Nombre = "Zonas y grupos de proveedor", .Descripcion = "Sin evidencia real suficiente -- archivo solo con nota, no inserta filas"},
            New ImportacionesServerPos.RutinaImportacionDTO With {.Codigo = "07", .Nombre = "Conceptos de gasto", .Descripcion = "Con_Conceptos -> cat_conceptos_gasto"},
            New ImportacionesServerPos.RutinaImportacionDTO With {.Codigo = "08", .Nombre = "Impuestos", .Descripcion = "Imp_ProductoImpuesto -> cat_impuestos (agrega IVA12)"},
            New ImportacionesServerPos.RutinaImportacionDTO With {.Codigo = "09", .Nombre = "Articulos", .Descripcion = "Pro_Unicos + Productos -> cat_articulos (13,613 de 15,208)"},
            New ImportacionesServerPos.RutinaImportacionDTO With {.Codigo = "10", .Nombre = "Precios por nivel", .Descripcion = "PRE_Niveles -> cat_articulo_precios_rango"},
            New ImportacionesServerPos.RutinaImportacionDTO With {.Codigo = "11", .Nombre = "Clientes", .Descripcion = "Clientes -> cat_clientes"},
            New ImportacionesServerPos.RutinaImportacionDTO With {.Codigo = "12", .Nombre = "Proveedores", .Descripcion = "Proveedores -> cat_proveedores"},
            New ImportacionesServerPos.RutinaImportacionDTO With {.Codigo = "13", .Nombre = "Existencias", .Descripcion = "Existencias (por lote) -> cat_existencias_articulo (agregado)"},
            New ImportacionesServerPos.RutinaImportacionDTO With {.Codigo = "14", .Nombre = "Usuarios", .Descripcion = "RH_Usuarios -> sis_usuarios (password reseteado, sin perfil)"},
            New ImportacionesServerPos.RutinaImportacionDTO With {.Codigo = "15", .Nombre = "Saldos iniciales CxC (staging)", .Descripcion = "CXC_SaldoRemision -> stg_saldos_iniciales_cxc -- requiere correr despues --procesar-saldos-iniciales-aba"},
            New ImportacionesServerPos.RutinaImportacionDTO With {.Codigo = "16", .Nombre = "Saldos iniciales CxP (staging)", .Descripcion = "CXP_PagosProveedores -> stg_saldos_iniciales_cxp -- requiere correr despues --procesar-saldos-iniciales-aba"},
            New ImportacionesServerPos.RutinaImportacionDTO With {.Codigo = "17", .Nombre = "Proveedor principal por articulo", .Descripcion = "OrdenCompra (historial de compras) -> cat_articulos.proveedor_principal_id + respaldo SIN CLASIFICAR"},
            New ImportacionesServerPos.RutinaImportacionDTO With {.Codigo = "18", .Nombre = "Aplicar saldos iniciales CxC/CxP", .Descripcion = "stg_saldos_iniciales_cxc/cxp -> cargos reales via CxCPos/CxPPos (motor de documentos), antes solo por consola"},
            New ImportacionesServerPos.RutinaImportacionDTO With {.Codigo = "19", .Nombre = "Presentaciones (bultos y kilos)", .Descripcion = "Pro_Unicos + Empaques -> cat_productos_base + el factor de cada presentacion (docs/44)"}}
        ' Dependencies come from the same map that ObtenerDependenciasFaltantes enforces, so what
        ' the list shows and what execution checks agree. The indexer throws KeyNotFoundException
        ' for a code without an entry, and every code listed above has one.
        For Each rutina In rutinas
            rutina.Dependencias = DependenciasRutinaAccess(rutina.Codigo)
        Next

        Return rutinas
    End Function

    ''' <summary>Codigos de rutina que ya fueron aplicados a una empresa, segun el log del server.</summary>
    Public Function ObtenerRutinasAccessAplicadas(empresaId As Integer) As HashSet(Of String)
        ' Delegates to ClienteApi on each call with nothing cached here, so a routine applied a
        ' moment ago is seen by the next dependency check.
        Return ClienteApi.ObtenerRutinasAccessAplicadas(empresaId)
    End Function

    ''' <summary>Dependencias de una rutina que aun no aparecen aplicadas en esa empresa.</summary>
    Public Function ObtenerDependenciasFaltantes(codigo As String, aplicadas As HashSet(Of String)) As List(Of String)
        ' A code absent from the dependency map is treated as having no prerequisites rather than
        ' raising an error.
        Dim dependencias = If(DependenciasRutinaAccess.ContainsKey(codigo), DependenciasRutinaAccess(codigo), Array.Empty(Of String)())
        ' Keeps the order in which dependencies are declared. Example: code 10 with applied set
        ' {04} starts from {09, 04}, drops 04 and returns [09].
        Return dependencias.Where(Function(d) Not aplicadas.Contains(d)).ToList()
    End Function

    ''' <summary>Sube desde el ejecutable hasta encontrar la carpeta database\backups.</summary>
    Private Function BuscarCarpetaBackups() As String
        ' Starts at the executable's folder and climbs one parent at a time, so the nearest
        ' database\backups above the binaries wins.
        Dim actual = New IO.DirectoryInfo(AppContext.BaseDirectory)

        While actual IsNot Nothing
            ' For a base directory C:\a\b the candidates are C:\a\b\database\backups, then
            ' C:\a\database\backups, then C:\database\backups.
            Dim candidato = IO.Path.Combine(actual.FullName, "database", "backups")
            If IO.Directory.Exists(candidato) Then
                Return candidato
            End If

            actual = actual.Parent
        End While

        ' Reaching the drive root without a match yields Nothing, which EjecutarRutinaAccess turns
        ' into a failed result.
        Return Nothing
    End Function

    ''' <summary>Lee el .sql generado por el agente y se lo manda al server.</summary>
    Public Function EjecutarRutinaAccess(codigo As String, empresaId As Integer) As ImportacionesServerPos.ResultadoImportacionDTO
        Try
            ' Only codes with a fixed .sql name can run here. A code present in the dependency map
            ' but absent from the file map is reported as unknown before any server call.
            If Not NombresArchivoRutinaAccess.ContainsKey(codigo) Then
                Return New ImportacionesServerPos.ResultadoImportacionDTO With {.Exitoso = False, .Mensaje = "Rutina desconocida: " & codigo}
            End If

            ' The dependency check runs before any file access, against the codes the server log
            ' reports for this company. A blocked routine sends nothing.
            Dim faltantes = ObtenerDependenciasFaltantes(codigo, ObtenerRutinasAccessAplicadas(empresaId))
            If faltantes.Count > 0 Then
                ' All missing codes are listed at once, comma-separated, so the user sees the full
                ' set to run first.
                Return New ImportacionesServerPos.ResultadoImportacionDTO With {
                    .Exitoso = False,
                    .Mensaje = "Bloqueado: corre primero la(s) rutina(s) " & String.Join(", ", faltantes) & " (el orden 01->18 importa, ver dependencias)."}
            End If

            Dim carpeta = BuscarCarpetaBackups()
            If carpeta Is Nothing Then
                Return New ImportacionesServerPos.ResultadoImportacionDTO With {.Exitoso = False, .Mensaje = "No se encontro la carpeta database\backups (herramienta pensada para correr desde el repo en desarrollo)."}
            End If

            ' The file name comes only from NombresArchivoRutinaAccess, so the caller's code is
            ' never used to build a path directly.
            Dim rutaArchivo = IO.Path.Combine(carpeta, NombresArchivoRutinaAccess(codigo))
            If Not IO.File.Exists(rutaArchivo) Then
                Return New ImportacionesServerPos.ResultadoImportacionDTO With {.Exitoso = False, .Mensaje = "No se encontro el archivo: " & rutaArchivo}
            End If

            ' The whole file is read as UTF-8 and sent in one call tagged IMPORTAR_ACCESS, with
            ' the routine code and company. The wizard path uses the same parameters with a
            ' different tag, and whatever the server returns is passed straight back.
            Return ClienteApi.AplicarSqlImportacion(IO.File.ReadAllText(rutaArchivo, System.Text.Encoding.UTF8), "IMPORTAR_ACCESS", codigo, empresaId)
        Catch ex As Exception
            ' Any exception, including one from the server call, becomes a failed result, so
            ' callers need no Try of their own around this method.
            Return New ImportacionesServerPos.ResultadoImportacionDTO With {.Exitoso = False, .Mensaje = "Error: " & ex.Message}
        End Try
    End Function

    ''' <summary>
    ''' Runs the server-side step that the descriptions of routines 15 and 16 say must follow them.
    ''' No dependency check is made here.
    ''' </summary>
    Public Function EjecutarProcesarSaldosInicialesAba(empresaId As Integer) As ImportacionesServerPos.ResultadoImportacionDTO
        Return ClienteApi.ProcesarSaldosInicialesAbaAccess(empresaId)
    End Function

    ' === MOTOR DE IMPORTACION GUIADA (CLASIFICAR LO VIEJO) - PROBADOR VIVO ===
    ' Sube desde el ejecutable buscando el script database\scripts\importar_aba_access.py.
    Private Function BuscarScriptAccess() As String
        ' Same upward walk as BuscarCarpetaBackups, but for a single script file, taking the
        ' closest match above the executable.
        Dim actual = New IO.DirectoryInfo(AppContext.BaseDirectory)

        While actual IsNot Nothing
            Dim candidato = IO.Path.Combine(actual.FullName, "database", "scripts", "importar_aba_access.py")
            If IO.File.Exists(candidato) Then
                Return candidato
            End If

            actual = actual.Parent
        End While

        Return Nothing
    End Function

    ''' <summary>Corre el script de analisis como subproceso, recibe el JSON puro por stdout y lo deserializa en el llamador.</summary>
    Private Function EjecutarScriptAnalisisAccess(argumentos As String) As String
        Dim script = BuscarScriptAccess()
        ' A missing script raises an exception rather than returning a result object. The analysis
        ' and photo callers let it escape, while GenerarYAplicarCatalogoAccess converts it into a
        ' failed result.
        If script Is Nothing Then
            Throw New Exception("No se encontro database\scripts\importar_aba_access.py junto al programa. Viaja con el instalador del cliente: reinstalar el cliente lo repone.")
        End If

        ' The script path is wrapped in quotes so spaces survive, but argumentos is appended as
        ' given, so callers quote their own paths. Redirecting both streams requires
        ' UseShellExecute False, and both are decoded as UTF-8 to match the script's JSON.
        Dim psi As New ProcessStartInfo With {
            .FileName = "python",
            .Arguments = """" & script & """ " & argumentos,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True,
            .UseShellExecute = False,
            .CreateNoWindow = True,
            .StandardOutputEncoding = System.Text.Encoding.UTF8,
            .StandardErrorEncoding = System.Text.Encoding.UTF8}
        SistemaBootstrap.EscribirLogImportacion("PYTHON INICIO: " & argumentos)

        ' The stopwatch starts before Process.Start, so the logged duration covers process startup
        ' as well as the run.
        Dim cronometro = Stopwatch.StartNew()
        Try
            Using proceso = Process.Start(psi)
                ' Standard error is drained asynchronously while standard output is read to the
                ' end. Reading both synchronously one after the other can hang once the child
                ' fills the pipe that nobody is reading.
                Dim tareaErrores = proceso.StandardError.ReadToEndAsync()
                Dim salida = proceso.StandardOutput.ReadToEnd()
                Dim errores = tareaErrores.Result
                ' Waiting after both streams have ended makes ExitCode available for the log and
                ' the check below.
                proceso.WaitForExit()

                SistemaBootstrap.EscribirLogImportacion($"PYTHON FIN: exitcode={proceso.ExitCode} duracion={cronometro.Elapsed.TotalSeconds:0.0}s")
                ' A nonzero exit raises an exception carrying the script's stderr text, or the
                ' bare exit code when stderr is blank; stdout is discarded in that case.
                If proceso.ExitCode <> 0 Then
                    Throw New Exception(If(String.IsNullOrWhiteSpace(errores), "El script termino con codigo " & proceso.ExitCode, errores))
                End If

                ' On success the raw stdout is returned untouched, and every caller treats it as a
                ' single JSON document.
                Return salida
            End Using
        Catch ex As System.ComponentModel.Win32Exception
            ' Process.Start raises Win32Exception when the python executable cannot be started,
            ' typically because it is not on PATH, and it is rewrapped here with a user-facing
            ' hint. This Catch must stay before the general one, which would otherwise take it.
            SistemaBootstrap.EscribirLogImportacion($"PYTHON ERROR: no se pudo iniciar -- {ex.Message}")
            Throw New Exception("No se pudo ejecutar Python. Verifica que este instalado y en el PATH del sistema. Detalle: " & ex.Message)
        Catch ex As Exception
            ' Other failures, including the nonzero-exit exception thrown above, are logged with
            ' the elapsed time and rethrown unchanged.
            SistemaBootstrap.EscribirLogImportacion($"PYTHON ERROR: duracion={cronometro.Elapsed.TotalSeconds:0.0}s -- {ex.Message}")
            Throw
        End Try
    End Function

    ''' <summary>Carpeta Imagen/ vecina al archivo .mdb, o Nothing si no existe.</summary>
    Public Function CarpetaFotosAba(archivo As String) As String
        ' Looks only for a folder named Imagen in the same directory as the .mdb, with no upward
        ' search.
        Dim carpeta As String = IO.Path.Combine(IO.Path.GetDirectoryName(archivo), "Imagen")
        If Not IO.Directory.Exists(carpeta) Then Return Nothing
        Return carpeta
    End Function

    ''' <summary>Mapa de fotos de articulos y familias ABA contra su carpeta Imagen/. Un punto, datos chicos, no vale la pena el stream de elegir_catalogos.</summary>
    Public Function ObtenerFotosAba(archivo As String, carpeta As String) As ImportacionesPos.MapaFotosAbaDTO
        ' Both paths are wrapped in double quotes inside the argument string. The result groups
        ' article photos, family photos and names that had no file, as the script reports them.
        Return Text.Json.JsonSerializer.Deserialize(Of ImportacionesPos.MapaFotosAbaDTO)(EjecutarScriptAnalisisAccess($"--accion fotos --archivo ""{archivo}"" --carpeta-imagenes ""{carpeta}"""))
    End Function

    Public Function AnalizarCatalogosAccess(archivo As String, empresaId As Integer) As List(Of ImportacionesPos.CatalogoResumenAccessDTO)
        ' Lists every catalog with its source row count. Unlike the single-catalog calls, it
        ' passes no --catalogo and no rule arguments.
        Dim salida = EjecutarScriptAnalisisAccess($"--accion analizar --archivo ""{archivo}"" --empresa-id {empresaId}")
        ' The script's JSON has a top-level catalogos array, hence the private wrapper type, and
        ' only the inner list is returned. Estado and Seleccionado are not filled from the JSON.
        Dim resumen = Text.Json.JsonSerializer.Deserialize(Of ImportacionesPos.ListaCatalogosAccessDTO)(salida)
        Return resumen.Catalogos
    End Function

    ''' <summary>Umbral de valor a partir del cual un movimiento cuenta como actividad real reciente.</summary>
    Public Property ValorMinimoBasura As Decimal = 50D
    ''' <summary>
    ''' Sent as --meses-sin-movimiento. Like ValorMinimoBasura it is read at call time, so changing
    ''' it between a preview and a generate makes the two use different rules.
    ''' </summary>
    Public Property MesesSinMovimiento As Integer = 12

    Private Function ArgumentosRegla() As String
        ' Starts with a space so it can be appended directly after --empresa-id. InvariantCulture
        ' keeps a dot as the decimal separator whatever the machine culture, so 50.5 is sent as
        ' "50.5", not "50,5". With the defaults the result is " --valor-minimo 50
        ' --meses-sin-movimiento 12".
        Return $" --valor-minimo {ValorMinimoBasura.ToString(Globalization.CultureInfo.InvariantCulture)} --meses-sin-movimiento {MesesSinMovimiento}"
    End Function

    Public Function AnalizarCatalogoAccess(archivo As String, codigo As String, empresaId As Integer) As ImportacionesPos.PreviewCatalogoAccessDTO
        ' Adds --catalogo and the rule arguments to the analyze action, so the preview reflects
        ' the current threshold and month count.
        Dim salida = EjecutarScriptAnalisisAccess($"--accion analizar --archivo ""{archivo}"" --catalogo {codigo} --empresa-id {empresaId}{ArgumentosRegla()}")
        Return Text.Json.JsonSerializer.Deserialize(Of ImportacionesPos.PreviewCatalogoAccessDTO)(salida)
    End Function

    ''' <summary>Genera el .sql real del silo en una carpeta temporal y se lo manda al server -- el .sql nunca se guarda en el repo.</summary>
    Public Function GenerarYAplicarCatalogoAccess(archivo As String, codigo As String, empresaId As Integer) As ImportacionesServerPos.ResultadoImportacionDTO
        Dim temp As String = Nothing
        Try
            ' The wizard reuses the routine dependency map keyed by the catalog code, so catalog
            ' codes share numbering with the fixed routines. A code with no entry is never
            ' blocked.
            Dim faltantes = ObtenerDependenciasFaltantes(codigo, ObtenerRutinasAccessAplicadas(empresaId))
            If faltantes.Count > 0 Then
                Return New ImportacionesServerPos.ResultadoImportacionDTO With {
                    .Exitoso = False,
                    .Mensaje = "Bloqueado: corre primero la(s) rutina(s) " & String.Join(", ", faltantes) & " (el orden 01->18 importa, ver dependencias)."}
            End If

            ' A GUID in "N" format (32 hex digits, no dashes) gives each call its own folder, so
            ' concurrent runs cannot overwrite each other's .sql.
            temp = IO.Path.Combine(IO.Path.GetTempPath(), "teltarel_import_aba_" & Guid.NewGuid().ToString("N"))
            IO.Directory.CreateDirectory(temp)
            Dim archivoSql = IO.Path.Combine(temp, "import_aba_" & codigo & ".sql")

            ' The script's stdout is ignored here. Success is judged only by the exit code, where
            ' a nonzero one throws, and by the file check below.
            EjecutarScriptAnalisisAccess($"--accion generar --archivo ""{archivo}"" --catalogo {codigo} --salida ""{archivoSql}"" --empresa-id {empresaId}{ArgumentosRegla()}")

            If Not IO.File.Exists(archivoSql) Then
                Return New ImportacionesServerPos.ResultadoImportacionDTO With {.Exitoso = False, .Mensaje = "El script no genero el archivo esperado."}
            End If

            ' Tagged IMPORTAR_ACCESS_WIZARD rather than IMPORTAR_ACCESS, with the same code and
            ' company as the fixed path.
            Return ClienteApi.AplicarSqlImportacion(IO.File.ReadAllText(archivoSql, System.Text.Encoding.UTF8), "IMPORTAR_ACCESS_WIZARD", codigo, empresaId)
        Catch ex As Exception
            Return New ImportacionesServerPos.ResultadoImportacionDTO With {.Exitoso = False, .Mensaje = "Error: " & ex.Message}
        Finally
            Try
                ' Runs on every exit path, including the early Bloqueado return, where temp is
                ' still Nothing and nothing is deleted. Deletion is recursive, and any error is
                ' swallowed so cleanup cannot replace the result already being returned.
                If temp IsNot Nothing AndAlso IO.Directory.Exists(temp) Then IO.Directory.Delete(temp, True)
            Catch
            End Try
        End Try
    End Function

    ' === DTOs DE IMPORTACION GUIADA ===
    ' Espejo 1:1 de dtos_import_aba.py; en snake_case porque eso produce el JSON del agente.

    Public Class CatalogoResumenAccessDTO
        ''' <summary>
        ''' Property names map to the snake_case keys of the script's JSON. If a key is renamed on
        ''' either side, the property silently stays at its default.
        ''' </summary>
        <System.Text.Json.Serialization.JsonPropertyName("codigo")>
        Public Property Codigo As String

        <System.Text.Json.Serialization.JsonPropertyName("nombre")>
        Public Property Nombre As String

        <System.Text.Json.Serialization.JsonPropertyName("descripcion")>
        Public Property Descripcion As String

        <System.Text.Json.Serialization.JsonPropertyName("filas_origen")>
        Public Property FilasOrigen As Integer

        ' El estado lo asigna el server, nunca el agente.
        <System.Text.Json.Serialization.JsonIgnore>
        Public Property Estado As String

        ''' <summary>
        ''' Every catalog starts selected. The value is set only by client code, never by
        ''' deserialization.
        ''' </summary>
        <System.Text.Json.Serialization.JsonIgnore>
        Public Property Seleccionado As Boolean = True
    End Class

    ''' <summary>
    ''' Private wrapper matching the top-level object of the analyze-all output; only
    ''' AnalizarCatalogosAccess uses it.
    ''' </summary>
    Private Class ListaCatalogosAccessDTO
        <System.Text.Json.Serialization.JsonPropertyName("catalogos")>
        Public Property Catalogos As List(Of CatalogoResumenAccessDTO)
    End Class

    Public Class MuestraFilaAccessDTO
        ''' <summary>
        ''' Values are kept as JsonElement so each cell keeps its JSON kind (string, number, null)
        ''' without fixing a .NET type per column. Column names are the dictionary keys.
        ''' </summary>
        <System.Text.Json.Serialization.JsonPropertyName("origen")>
        Public Property Origen As Dictionary(Of String, System.Text.Json.JsonElement)

        ' La pide el preview del server al armar la tabla.
        <System.Text.Json.Serialization.JsonPropertyName("destino")>
        Public Property Destino As Dictionary(Of String, System.Text.Json.JsonElement)
    End Class

    Public Class PreviewCatalogoAccessDTO
        ''' <summary>
        ''' Filled by AnalizarCatalogoAccess for one catalog: source and destination column lists,
        ''' sample rows, counts and warnings, as the script reports them.
        ''' </summary>
        <System.Text.Json.Serialization.JsonPropertyName("codigo")>
        Public Property Codigo As String

        <System.Text.Json.Serialization.JsonPropertyName("nombre")>
        Public Property Nombre As String

        <System.Text.Json.Serialization.JsonPropertyName("columnas_origen")>
        Public Property ColumnasOrigen As List(Of String)

        <System.Text.Json.Serialization.JsonPropertyName("columnas_destino")>
        Public Property ColumnasDestino As List(Of String)

        <System.Text.Json.Serialization.JsonPropertyName("muestra")>
        Public Property Muestra As List(Of MuestraFilaAccessDTO)

        <System.Text.Json.Serialization.JsonPropertyName("conteo_esperado")>
        Public Property ConteoEsperado As Integer

        <System.Text.Json.Serialization.JsonPropertyName("conteo_origen_total")>
        Public Property ConteoOrigenTotal As Integer

        <System.Text.Json.Serialization.JsonPropertyName("advertencias")>
        Public Property Advertencias As List(Of String)
    End Class

    Public Class FotoAbaDTO
        ''' <summary>
        ''' One photo entry, pairing a code with a file name as the script reports them.
        ''' </summary>
        <System.Text.Json.Serialization.JsonPropertyName("codigo")>
        Public Property Codigo As String

        <System.Text.Json.Serialization.JsonPropertyName("archivo")>
        Public Property Archivo As String
    End Class

    Public Class MapaFotosAbaDTO
        ''' <summary>
        ''' Result of the fotos action. A list whose key is absent from the JSON stays Nothing,
        ''' since System.Text.Json leaves missing properties at their default.
        ''' </summary>
        <System.Text.Json.Serialization.JsonPropertyName("articulos")>
        Public Property Articulos As List(Of FotoAbaDTO)

        <System.Text.Json.Serialization.JsonPropertyName("familias")>
        Public Property Familias As List(Of FotoAbaDTO)

        <System.Text.Json.Serialization.JsonPropertyName("nombres_sin_archivo")>
        Public Property NombresSinArchivo As List(Of String)
    End Class

End Module
