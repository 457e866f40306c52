' Prepares and maintains the point-of-sale PostgreSQL database: it seeds default users, copies
' branches and users from a separate database named checador, prints row counts, applies catalog
' structure and runs SQL scripts. Script text goes from EjecutarArchivoSql or EjecutarTextoSql
' through DividirSentenciasSql, which splits it into statements. EjecutarScriptSql then runs each
' one, retrying lock and serialization failures. Each step writes start, progress, end and error
' lines to a shared import log through EscribirLogImportacion. Most seeding statements use ON
' CONFLICT or NOT EXISTS guards, so running them again leaves existing rows in place.
Imports System.IO
Imports System.Text
Imports System.Threading
Imports Npgsql

Partial Public Module SistemaBootstrap

    Public Sub AsegurarGerenteGeneral(cn As NpgsqlConnection)
        ' Stops at once if the account already exists, so repeated runs never reset its password
        ' or assignments.
        Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM sis_usuarios WHERE usuario='gerentegeneral'::citext", cn)
            If Convert.ToInt64(cmd.ExecuteScalar()) > 0 Then Exit Sub
        End Using
        Dim sucursalId As Integer
        ' The account is tied to the lowest-numbered active branch; with no active branch, nothing
        ' is created.
        Using cmd As New NpgsqlCommand("SELECT MIN(id) FROM sis_sucursales WHERE activo=true", cn)
            Dim valor = cmd.ExecuteScalar()
            If valor Is Nothing OrElse IsDBNull(valor) Then Exit Sub
            sucursalId = Convert.ToInt32(valor)
        End Using
        Dim usuarioId As Integer
        ' When a concurrent insert wins the unique conflict on usuario, RETURNING yields no row
        ' and the method exits before any assignments are made.
        Using cmd As New NpgsqlCommand("INSERT INTO sis_usuarios (nombre, usuario, password_hash, activo, sucursal_id, perfil_id, acceso_todas_sucursales)
VALUES ('Gerente general', 'gerentegeneral', @p, true, @s, (SELECT id FROM sis_perfiles WHERE codigo='GERENTE'::citext LIMIT 1), true)
ON CONFLICT (usuario) DO NOTHING RETURNING id", cn)
            ' The initial password is the hash of the username itself.
            cmd.Parameters.AddWithValue("@p", PasswordPos.Hashear("gerentegeneral"))
            cmd.Parameters.AddWithValue("@s", sucursalId)
            Dim valor = cmd.ExecuteScalar()
            If valor Is Nothing OrElse IsDBNull(valor) Then Exit Sub
            usuarioId = Convert.ToInt32(valor)
        End Using
        ' Links the account as manager to every active branch, matching the
        ' acceso_todas_sucursales flag set above.
        Ejecutar(cn, "INSERT INTO sis_usuario_sucursales (usuario_id, sucursal_id, es_cajero, es_supervisor_caja, es_gerente)
SELECT " & usuarioId & ", s.id, false, false, true FROM sis_sucursales s WHERE s.activo ON CONFLICT DO NOTHING")
        ' Grants opening rights only on the form named autorizaSupervisor; if no such form exists,
        ' the SELECT inserts nothing.
        Ejecutar(cn, "INSERT INTO sis_permisos (usuario_id, formulario_id, puede_abrir)
SELECT " & usuarioId & ", f.id, true FROM sis_formularios f WHERE f.nombre_formulario='autorizaSupervisor' ON CONFLICT DO NOTHING")
    End Sub
    Private Sub AsegurarUsuariosOperativosBase(cn As NpgsqlConnection)
        ' Seeding runs only while the only user present, if any, is named admin in any letter
        ' case; any other user skips the whole set.
        Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM sis_usuarios WHERE LOWER(usuario) <> 'admin'", cn)
            If Convert.ToInt64(cmd.ExecuteScalar()) > 0 Then Exit Sub
        End Using
        Dim sucursalId As Integer
        Using cmd As New NpgsqlCommand("SELECT MIN(id) FROM sis_sucursales WHERE activo=true", cn)
            Dim valor = cmd.ExecuteScalar()
            If valor Is Nothing OrElse IsDBNull(valor) Then Exit Sub
            sucursalId = Convert.ToInt32(valor)
        End Using
        ' Each tuple is (login, display name, profile code), and the profile code is looked up in
        ' sis_perfiles. An unknown code leaves perfil_id null.
        Dim usuarios = {
            Tuple.Create("caja", "Cajero", "CAJERO"),
            Tuple.Create("cajatab", "Cajero de tableta", "CAJERO"),
            Tuple.Create("supervisor", "Supervisor de caja", "SUPERVISOR_CAJA"),
            Tuple.Create("gerente", "Gerente", "GERENTE"),
            Tuple.Create("cxc", "Encargado CxC", "CXC"),
            Tuple.Create("cxp", "Encargado CxP", "CXP"),
            Tuple.Create("almacen", "Almacenista", "ALMACEN"),
            Tuple.Create("inventarios", "Encargado de inventarios", "INVENTARIOS")}
        For Each usuario As Tuple(Of String, String, String) In usuarios
            ' The NOT EXISTS guard skips a login that is already taken, compared
            ' case-insensitively through citext, so each of the eight is inserted at most once.
            Using cmd As New NpgsqlCommand("INSERT INTO sis_usuarios (nombre, usuario, password_hash, activo, sucursal_id, perfil_id, acceso_todas_sucursales)
SELECT @n, @u, @p, true, @s, (SELECT id FROM sis_perfiles WHERE codigo=@perfil::citext LIMIT 1), false
WHERE NOT EXISTS (SELECT 1 FROM sis_usuarios WHERE usuario=@u::citext)", cn)
                cmd.Parameters.AddWithValue("@n", usuario.Item2)
                cmd.Parameters.AddWithValue("@u", usuario.Item1)
                cmd.Parameters.AddWithValue("@p", PasswordPos.Hashear(usuario.Item1))
                cmd.Parameters.AddWithValue("@s", sucursalId)
                cmd.Parameters.AddWithValue("@perfil", usuario.Item3)
                cmd.ExecuteNonQuery()
            End Using
        Next
        ' Branch roles go only to the user's home branch: caja and cajatab as cashiers, supervisor
        ' as cash supervisor and gerente as manager.
        Ejecutar(cn, "INSERT INTO sis_usuario_sucursales (usuario_id, sucursal_id, es_cajero, es_supervisor_caja)
SELECT u.id, u.sucursal_id, true, false FROM sis_usuarios u WHERE u.usuario IN ('caja','cajatab') AND u.sucursal_id IS NOT NULL ON CONFLICT DO NOTHING")
        Ejecutar(cn, "INSERT INTO sis_usuario_sucursales (usuario_id, sucursal_id, es_cajero, es_supervisor_caja)
SELECT u.id, u.sucursal_id, false, true FROM sis_usuarios u WHERE u.usuario='supervisor' AND u.sucursal_id IS NOT NULL ON CONFLICT DO NOTHING")
        Ejecutar(cn, "INSERT INTO sis_usuario_sucursales (usuario_id, sucursal_id, es_cajero, es_supervisor_caja, es_gerente)
SELECT u.id, u.sucursal_id, false, false, true FROM sis_usuarios u WHERE u.usuario='gerente' AND u.sucursal_id IS NOT NULL ON CONFLICT DO NOTHING")
        ' Gives six of the eight users every active warehouse of their home branch; cxc and cxp
        ' get none.
        Ejecutar(cn, "INSERT INTO sis_usuario_almacenes (usuario_id, almacen_id)
SELECT u.id, a.id FROM sis_usuarios u INNER JOIN cat_almacenes a ON a.sucursal_id=u.sucursal_id AND a.activo=true
WHERE u.usuario IN ('almacen','inventarios','caja','cajatab','supervisor','gerente') ON CONFLICT DO NOTHING")
    End Sub

    Public Sub CopiarUsuariosDesdeChecador()
        Conexion.CargarConfiguracionConexion()
        ' The source uses the same server settings as the main connection, with the database name
        ' appended as checador.
        Dim cadena = Conexion.ObtenerCadenaConexion(False) & "Database=checador;"
        Using origen As New NpgsqlConnection(cadena)
            Using destino = Conexion.ObtenerConexion()
                origen.Open()
                destino.Open()
                ' Branches are copied before users, and permissions are then assigned on the
                ' destination only after both copies finish.
                CopiarSucursales(origen, destino)
                CopiarUsuarios(origen, destino)
                AsignarPermisosUsuarios(destino)
            End Using
        End Using
    End Sub
    Public Sub ImprimirEstado()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Console.WriteLine("Base: " & Conexion.BaseDatos)
            ' A fixed list of table names is concatenated into the query; a missing table raises
            ' an exception here that is not caught.
            Dim tablas = {"sis_usuarios", "sis_sucursales", "sis_formularios", "sis_permisos", "sis_empresa_configuracion", "sis_temas_visuales", "sis_bitacora_sistema", "sis_monedas"}
            For Each tabla In tablas
                Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM " & tabla, cn)
                    Console.WriteLine(tabla & ": " & Convert.ToInt32(cmd.ExecuteScalar()).ToString())
                End Using
            Next
        End Using
        ' The checador counts are optional: any failure to connect or query is printed as
        ' unavailable and does not abort the report.
        Try
            Using origen As New NpgsqlConnection(
                Conexion.ObtenerCadenaConexion(False) & "Database=checador;")
                origen.Open()
                Console.WriteLine("Origen checador:")
                For Each tabla In {"usuarios", "sucursales"}
                    Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM " & tabla, origen)
                        Console.WriteLine(tabla & ": " & Convert.ToInt32(cmd.ExecuteScalar()).ToString())
                    End Using
                Next
            End Using
        Catch ex As Exception
            Console.WriteLine("Origen checador no disponible: " & ex.Message)
        End Try
    End Sub
    Public Sub AplicarCatalogosPuntoVenta()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Price-list seeding needs both tables; the other structure steps each run regardless,
            ' in this fixed order.
            If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_listas_precios") AndAlso
               Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_articulos") Then
                AsegurarEstructuraPreciosPos(cn)
            End If
            AsegurarEstructuraArticulosExtendida(cn)
            AsegurarEstructuraFiscalClientes(cn)
            AsegurarEstructuraFiscalProveedores(cn)
            AsegurarEstructuraRolesProveedor(cn)
            AsegurarEstructuraMultiEmpresaTerceros(cn)
            AsegurarEstructuraMultiEmpresaCatalogos(cn)
            AsegurarEstructuraMultiEmpresaArticulos(cn)
            AsegurarEstructuraImpuestosGeneralizados(cn)
            AsegurarEstructuraVendedores(cn)
            AsegurarEstructuraImagenesLineas(cn)
            AsegurarEstructuraLimitesInventario(cn)
            AplicarAuditoria(cn)
            AsegurarEstructuraBasculaPos(cn)
            AsegurarEstructuraArticuloBascula(cn)
            AsegurarLimpiezaColumnasReferenciaExterna(cn)
            Console.WriteLine("Catalogos POS aplicados.")
        End Using
        ' Initial data is seeded on a fresh connection, opened after the structure connection has
        ' been disposed.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            SembrarDatosIniciales(cn)
        End Using
    End Sub
    Public Sub EjecutarArchivoSql(ruta As String)
        ' A missing file throws before anything is logged, so the log only records files that
        ' exist.
        If Not File.Exists(ruta) Then Throw New FileNotFoundException("No se encontro el archivo SQL.", ruta)
        Dim cronometro = Stopwatch.StartNew()
        EscribirLogImportacion("INICIO archivo=" & ruta)
        Try
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                Dim sentencias = EjecutarScriptSql(cn, File.ReadAllText(ruta))
                Console.WriteLine("SQL aplicado desde: " & ruta)
                Console.WriteLine("Sentencias ejecutadas: " & sentencias.ToString())
                EscribirLogImportacion($"FIN archivo={ruta} sentencias={sentencias} duracion={cronometro.Elapsed.TotalSeconds:0.0}s")
            End Using
        Catch ex As Exception
            EscribirLogImportacion($"ERROR archivo={ruta} duracion={cronometro.Elapsed.TotalSeconds:0.0}s -- {ex.Message}")
            ' The error is logged with its elapsed time and then rethrown unchanged, so callers
            ' still see the original exception.
            Throw
        End Try
    End Sub
    Public Function EjecutarTextoSql(sql As String) As Integer
        Dim cronometro = Stopwatch.StartNew()
        ' Only the text length is logged, not its contents.
        EscribirLogImportacion("INICIO texto (" & sql.Length & " caracteres)")
        Try
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                Dim sentencias = EjecutarScriptSql(cn, sql)
                EscribirLogImportacion($"FIN texto sentencias={sentencias} duracion={cronometro.Elapsed.TotalSeconds:0.0}s")
                Return sentencias
            End Using
        Catch ex As Exception
            EscribirLogImportacion($"ERROR texto duracion={cronometro.Elapsed.TotalSeconds:0.0}s -- {ex.Message}")
            Throw
        End Try
    End Function

    Public Sub EscribirLogImportacion(mensaje As String)
        Try
            ' The log lives in a logs folder under the application base directory, and the folder
            ' is created on first use.
            Dim destino = Path.Combine(AppContext.BaseDirectory, "logs", "import.log")
            Dim carpeta = Path.GetDirectoryName(destino)
            If Not Directory.Exists(carpeta) Then Directory.CreateDirectory(carpeta)
            File.AppendAllText(destino, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & "  " & mensaje & Environment.NewLine)
        Catch
        End Try
    End Sub

    Private Function EsErrorReintentable(ex As PostgresException) As Boolean
        ' PostgreSQL codes for deadlock detected (40P01), lock not available (55P03) and
        ' serialization failure (40001).
        Return ex.SqlState = "40P01" OrElse ex.SqlState = "55P03" OrElse ex.SqlState = "40001"
    End Function
    ''' <summary>
    ''' Runs the statements one by one in autocommit mode on the given connection. Once one fails
    ''' without a retry, earlier statements stay applied.
    ''' </summary>
    Private Function EjecutarScriptSql(cn As NpgsqlConnection, sql As String) As Integer
        Dim sentencias = DividirSentenciasSql(sql)
        Dim ejecutadas = 0
        Dim cronometro = Stopwatch.StartNew()
        For Each sentencia In sentencias
            Dim intentos = 0
            Do
                Try
                    ' Each statement may run for up to 120 seconds before the command times out.
                    Using cmd As New NpgsqlCommand(sentencia, cn)
                        cmd.CommandTimeout = 120
                        cmd.ExecuteNonQuery()
                        ejecutadas += 1
                    End Using
                    Exit Do
                Catch ex As PostgresException When EsErrorReintentable(ex) AndAlso intentos < 3
                    intentos += 1
                    EscribirLogImportacion($"REINTENTO {intentos}/3 tras {ex.SqlState} " &
                        $"en sentencia {ejecutadas + 1}/{sentencias.Count}: {ex.Message}")
                    Thread.Sleep(300 * intentos)
                Catch ex As Exception
                    ' Logs only the first 200 characters of the failing statement, together with
                    ' its one-based position in the script.
                    EscribirLogImportacion($"ERROR en sentencia {ejecutadas + 1}/{sentencias.Count}: " &
                        $"{sentencia.Substring(0, Math.Min(200, sentencia.Length))} -- {ex.Message}")
                    Throw
                End Try
            Loop
            ' Writes progress after every 200th successful statement with a statements-per-second
            ' rate. The 0.001 floor avoids division by zero on a zero elapsed time.
            If ejecutadas Mod 200 = 0 Then _
                EscribirLogImportacion($"progreso {ejecutadas}/{sentencias.Count} sentencias " &
                    $"({cronometro.Elapsed.TotalSeconds:0.0}s, {ejecutadas / Math.Max(cronometro.Elapsed.TotalSeconds, 0.001):0.0}/s)")
        Next
        Return ejecutadas
    End Function

    ''' <summary>
    ''' Splits on semicolons outside single-quoted strings and drops -- line comments outside
    ''' strings. For example, "INSERT INTO t VALUES ('a;b'); -- x" followed by a newline and "SELECT
    ''' 1" yields two statements: the INSERT with 'a;b' intact, and SELECT 1.
    ''' </summary>
    Private Function DividirSentenciasSql(sql As String) As List(Of String)
        ' CRLF is normalized to LF so that comment skipping only needs to search for a single
        ' newline character.
        Dim texto = sql.Replace(vbCrLf, vbLf)
        Dim sentencias As New List(Of String)
        Dim actual As New StringBuilder
        Dim enCadena = False
        Dim i = 0
        While i < texto.Length
            Dim caracter = texto(i)
            If enCadena Then
                ' Inside a string, a backslash and the character after it are copied together, so
                ' an escaped quote does not close the string.
                If caracter = "\"c AndAlso i + 1 < texto.Length Then
                    actual.Append(caracter).Append(texto(i + 1))
                    i += 2
                ElseIf caracter = "'"c Then
                    ' A doubled quote '' is copied as is and keeps the string open.
                    If i + 1 < texto.Length AndAlso texto(i + 1) = "'"c Then
                        actual.Append("''")
                        i += 2
                    Else
                        enCadena = False
                        actual.Append(caracter)
                        i += 1
                    End If
                Else
                    actual.Append(caracter)
                    i += 1
                End If
            ElseIf caracter = "'"c Then
                enCadena = True
                actual.Append(caracter)
                i += 1
            ElseIf caracter = "-"c AndAlso i + 1 < texto.Length AndAlso texto(i + 1) = "-"c Then
                ' Jumps to the newline, which the next pass appends as ordinary text; a comment
                ' with no newline after it discards the rest of the input.
                Dim fin = texto.IndexOf(vbLf(0), i)
                If fin < 0 Then Exit While
                i = fin
            ElseIf caracter = ";"c Then
                Dim sentencia = actual.ToString().Trim()
                ' Empty pieces, such as those from ;; or a trailing semicolon, are not added.
                If sentencia.Length > 0 Then sentencias.Add(sentencia)
                actual.Clear()
                i += 1
            Else
                actual.Append(caracter)
                i += 1
            End If
        End While
        ' Text after the last semicolon still becomes a statement, so the final statement needs no
        ' terminator.
        Dim final = actual.ToString().Trim()
        If final.Length > 0 Then sentencias.Add(final)
        Return sentencias
    End Function
    Private Sub AsegurarEstructuraPreciosPos(cn As NpgsqlConnection)
        ' Seeds five lists with fixed ids 1 to 5. A code already stored under a different id is
        ' skipped, and an existing id is only reactivated.
        Ejecutar(cn, "INSERT INTO cat_listas_precios (id,codigo,nombre,orden,es_default,activo) " &
"SELECT v.id, v.codigo, v.nombre, v.orden, v.es_default, true FROM (VALUES " &
"(1,'PUBLICO','Publico',1,true),(2,'MEDIO','MedMay',2,false),(3,'MAYOREO','Mayoreo',3,false)," &
"(4,'ESPDIST','Distribuidor',4,false),(5,'RUTA','Ruta',5,false)) AS v(id,codigo,nombre,orden,es_default) " &
"WHERE NOT EXISTS (SELECT 1 FROM cat_listas_precios l WHERE l.codigo = v.codigo AND l.id <> v.id) " &
"ON CONFLICT (id) DO UPDATE SET activo=true")
        ' Gives every company its own copy of the five lists; pairs that already exist are left
        ' untouched.
        Ejecutar(cn, "INSERT INTO cat_listas_precios (empresa_id, codigo, nombre, orden, es_default, activo) " &
"SELECT e.id, v.codigo, v.nombre, v.orden, v.es_default, true FROM tes_empresas e " &
"CROSS JOIN (VALUES ('PUBLICO','Publico',1,true),('MEDIO','MedMay',2,false),('MAYOREO','Mayoreo',3,false)," &
"('ESPDIST','Distribuidor',4,false),('RUTA','Ruta',5,false)) AS v(codigo,nombre,orden,es_default) " &
"ON CONFLICT (empresa_id, codigo) DO NOTHING")
        ' Maps each list's orden to the article's matching price column, so a list with orden 3
        ' takes precio_venta3; orden 5 and any other value fall to precio_venta5. The list must
        ' belong to the article's company.
        Ejecutar(cn, "INSERT INTO cat_articulo_precios(articulo_id,lista_precio_id,moneda_id,precio,activo) " &
"SELECT a.id, l.id, a.moneda_venta_id, " &
"CASE l.orden WHEN 1 THEN a.precio_venta1 WHEN 2 THEN a.precio_venta2 WHEN 3 THEN a.precio_venta3 WHEN 4 THEN a.precio_venta4 ELSE a.precio_venta5 END, a.activo " &
"FROM cat_articulos a JOIN cat_listas_precios l ON l.empresa_id = a.empresa_id AND l.orden BETWEEN 1 AND 5 " &
"ON CONFLICT (articulo_id,lista_precio_id) DO UPDATE SET precio=EXCLUDED.precio, moneda_id=EXCLUDED.moneda_id, " &
"activo=EXCLUDED.activo WHERE cat_articulo_precios.precio IS DISTINCT FROM EXCLUDED.precio OR " &
"cat_articulo_precios.moneda_id IS DISTINCT FROM EXCLUDED.moneda_id OR " &
"cat_articulo_precios.activo IS DISTINCT FROM EXCLUDED.activo")
    End Sub

    Private Sub AsegurarEstructuraArticulosExtendida(cn As NpgsqlConnection)
        ' Catalog structure is applied only when the article table exists.
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_articulos") Then Exit Sub
        AsegurarEstructuraCatalogosSat(cn)
    End Sub
    Private Sub AsegurarEstructuraCatalogosSat(cn As NpgsqlConnection)
    End Sub
    Private Sub AsegurarEstructuraFiscalClientes(cn As NpgsqlConnection)
        Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_sat_uso_cfdi")
        ' SAT catalogs are seeded before the client column is added.
        SembrarCatalogosSatFiscales(cn)
        SembrarCatalogosSatGrandes(cn)
        ' The column is added only when the table exists and lacks it, so the step can be
        ' repeated.
        If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_clientes") AndAlso
           Not Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "cat_clientes", "uso_cfdi_default") Then
            Ejecutar(cn, "ALTER TABLE cat_clientes ADD COLUMN uso_cfdi_default VARCHAR(4) NULL")
        End If
    End Sub
    Private Sub SembrarCatalogosSatGrandes(cn As NpgsqlConnection)
        ' Pairs each catalog table with the script file that fills it when the table is empty.
        Dim catalogos = New (tabla As String, script As String)() {
            ("cat_sat_clave_prod_serv", "import_sat_clave_prod_serv.sql"),
            ("cat_sat_clave_unidad", "import_sat_clave_unidad.sql")}
        For Each catalogo As (tabla As String, script As String) In catalogos
            Try
                ' Missing tables and tables that already hold rows are skipped, so a loaded
                ' catalog is never reimported.
                If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, catalogo.tabla) Then Continue For
                Using cmd As New NpgsqlCommand(
                    "SELECT EXISTS (SELECT 1 FROM " & catalogo.tabla & ")", cn)
                    If Convert.ToBoolean(cmd.ExecuteScalar()) Then Continue For
                End Using
                Dim ruta = ResolverRutaScript(Path.Combine("backups", catalogo.script))
                ' A missing script leaves a warning in AvisosSistemaPos.ErrorCatalogoSat instead
                ' of failing; a later catalog's warning overwrites an earlier one.
                If Not File.Exists(ruta) Then
                    AvisosSistemaPos.ErrorCatalogoSat =
                        "El catalogo del SAT " & catalogo.tabla & " esta vacio y no se encontro su archivo de fabrica (" & ruta & ")."
                    Continue For
                End If
                ' The whole file loads in one transaction. A failing line leaves the transaction
                ' uncommitted, so disposing it rolls back and the table stays empty.
                Using tran = cn.BeginTransaction()
                    ' Each non-blank line is treated as one complete statement.
                    For Each linea In File.ReadLines(ruta, Encoding.UTF8)
                        If linea.Trim() = "" Then Continue For
                        Dim instruccion = linea
                        Dim idxSat = instruccion.LastIndexOf(" ON DUPLICATE KEY UPDATE", StringComparison.OrdinalIgnoreCase)
                        ' A MySQL-style ON DUPLICATE KEY UPDATE tail is cut off at its last
                        ' occurrence and replaced with ON CONFLICT (clave) DO NOTHING.
                        If idxSat >= 0 Then instruccion = instruccion.Substring(0, idxSat) & " ON CONFLICT (clave) DO NOTHING;"
                        Using cmd As New NpgsqlCommand(instruccion, cn, tran)
                            cmd.CommandTimeout = 120
                            cmd.ExecuteNonQuery()
                        End Using
                    Next
                    tran.Commit()
                End Using
            Catch ex As Exception
                ' Any failure is recorded as the SAT warning and written to standard error, and
                ' the loop moves on to the next catalog.
                AvisosSistemaPos.ErrorCatalogoSat =
                    "No se pudo cargar el catalogo del SAT " & catalogo.tabla & ": " & ex.Message
                Console.Error.WriteLine(AvisosSistemaPos.ErrorCatalogoSat)
            End Try
        Next
    End Sub
    Private Function Bandera(valor As String) As String
        ' Only "1", ignoring surrounding spaces, maps to "true"; " 1 " gives "true", while "0" or
        ' "yes" give "false".
        Return If(valor.Trim() = "1", "true", "false")
    End Function
End Module
