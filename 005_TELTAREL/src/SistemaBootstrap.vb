Imports Npgsql

Public Partial Module SistemaBootstrap
    ' Cache que registra si el sistema debe permitir vender articulos
    ' sin existencia disponible.
    Private ReadOnly permiteVenderSinExistenciaCache As New Dictionary(Of Integer, Boolean)
    ' Cache del limite maximo de diferencia al cerrar una caja.
    ' Nullable(Of Decimal) indica que el campo puede estar vacio (sin limite
    ' configurado).
    Private ReadOnly limiteDiferenciaCajaCache As New Dictionary(Of Integer, Decimal?)

    ' Catalogos que aceptan datos multi-empresa: tienen columna empresa_id
    ' INTEGER y su PRIMARY KEY incluye a la empresa. El widget de catalogo
    ' los detecta aqui para activar el filtro automatico (WHERE empresa_id =
    ' SesionActual.EmpresaIdActual) sin hardcodear en cada formulario, y para
    ' marcar la columna empresa_id como oculta en el grid. Todo catalogo cuya
    ' PK incluye empresa_id esta aqui.
    Public ReadOnly CatalogosMultiEmpresa As New HashSet(Of String)(New String() {
        "cat_impuestos",
        "cat_formas_pago",
        "cat_marcas",
        "cat_zonas",
        "cat_grupos_clientes",
        "cat_grupos_proveedores",
        "cat_listas_precios",
        "sis_monedas",
        "cat_unidades_medida",
        "cat_lineas_articulo",
        "cat_grupos_articulo",
        "cat_vendedores",
        "cat_agrupadores"
    }, StringComparer.OrdinalIgnoreCase)

    ' Errores producidos durante la inicializacion del esquema (DDL).
    ' Cada fila registra el paso, la sentencia, el mensaje y un flag.
    Private ReadOnly _erroresArranque As New List(Of (Contexto As String, Comando As String, Detalle As String, Tolerado As Boolean))

    ' Paso que se esta ejecutando ahora mismo en AsegurarBase, y si sus
    ' errores se toleran.
    Private _pasoActual As String = "(arranque)"
    Private _pasoTolerante As Boolean = False

    Private Sub AplicarAuditoria(cn As NpgsqlConnection)
        ' Instala la capa de auditoria en el esquema activo a partir del
        ' script pg/auditoria.sql.
        Dim sqlPath = ResolverRutaScript(IO.Path.Combine("pg", "auditoria.sql"))

        If Not IO.File.Exists(sqlPath) Then
            Console.WriteLine("AVISO: no se encontro " & sqlPath & "; la auditoria NO quedo instalada.")
            Return
        End If

        Using cmd As New NpgsqlCommand(IO.File.ReadAllText(sqlPath), cn)
            ' The whole file is sent as one command. A missing file only prints a warning and does
            ' not stop startup.
            cmd.CommandTimeout = 120
            cmd.ExecuteNonQuery()
        End Using

        Console.WriteLine("Auditoria PostgreSQL aplicada desde: " & sqlPath)
    End Sub

    ' Siembra los catalogos fiscales que usa Nomina a partir del script
    ' pg/semillas_nomina.sql.
    Private Sub AplicarSemillasNomina(cn As NpgsqlConnection)
        Dim sqlPath = ResolverRutaScript(IO.Path.Combine("pg", "semillas_nomina.sql"))

        If Not IO.File.Exists(sqlPath) Then
            Console.WriteLine("AVISO: no se encontro " & sqlPath & "; los catalogos fiscales de Nomina NO quedaron sembrados.")
            Return
        End If

        Using cmd As New NpgsqlCommand(IO.File.ReadAllText(sqlPath), cn)
            cmd.CommandTimeout = 120
            cmd.ExecuteNonQuery()
        End Using

        Console.WriteLine("Semillas de Nomina aplicadas desde: " & sqlPath)
    End Sub

    ' Registra la empresa que esta instalacion esta levantando (su esquema)
    ' en el registro de la instalacion, para que el Respaldo y el Corte la
    ' abarquen. El codigo y el nombre se toman de tes_empresas; si no hay
    ' nombre, o es el generico, se usa el nombre del esquema.
    ' Para instalaciones sin esquema no hace nada.
    Private Sub RegistrarEmpresaDeLaInstalacion(cn As NpgsqlConnection)
        ' The registry is keyed by schema, so an installation without one has nothing to register.
        If String.IsNullOrWhiteSpace(Conexion.EsquemaEfectivo) Then Return

        Ejecutar(cn,
            "CREATE TABLE IF NOT EXISTS global.sis_instalacion_empresas (" &
            "esquema VARCHAR(63) PRIMARY KEY, codigo VARCHAR(20) NOT NULL DEFAULT '', " &
            "nombre VARCHAR(200) NOT NULL DEFAULT '', activo BOOLEAN NOT NULL DEFAULT TRUE, " &
            "orden INTEGER NOT NULL DEFAULT 0, visto_en TIMESTAMP NOT NULL DEFAULT CURRENT_TIMESTAMP)")

        Dim codigo As String = ""
        Dim nombre As String = ""
        Try
            ' The first company by id is the one that represents the schema.
            Using cmd As New NpgsqlCommand("SELECT COALESCE(codigo,''), COALESCE(nombre,'') FROM tes_empresas ORDER BY id LIMIT 1", cn)
                Using r = cmd.ExecuteReader()
                    If r.Read Then
                        codigo = r.GetString(0).Trim
                        nombre = r.GetString(1).Trim
                    End If
                End Using
            End Using
        Catch
        End Try
        ' A missing name, or the generic "Empresa 1", is replaced by the schema name so the
        ' registry shows something that tells companies apart.
        If nombre = "" OrElse nombre.Equals("Empresa 1", StringComparison.OrdinalIgnoreCase) Then
            nombre = Conexion.EsquemaEfectivo
        End If

        ' Re-running refreshes code, name and timestamp, and reactivates an inactive row. orden is
        ' left untouched on conflict.
        Using cmd As New NpgsqlCommand(
            "INSERT INTO global.sis_instalacion_empresas (esquema, codigo, nombre, activo, visto_en) " &
            "VALUES (@e, @c, @n, TRUE, CURRENT_TIMESTAMP) " &
            "ON CONFLICT (esquema) DO UPDATE SET codigo = EXCLUDED.codigo, nombre = EXCLUDED.nombre, " &
            "activo = TRUE, visto_en = CURRENT_TIMESTAMP", cn)
            cmd.Parameters.AddWithValue("@e", Conexion.EsquemaEfectivo)
            cmd.Parameters.AddWithValue("@c", codigo)
            cmd.Parameters.AddWithValue("@n", nombre)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Fija la identidad (razon social, RFC, codigo) de la empresa de un esquema.
    ''' Solo toca la fila mas temprana de tes_empresas, la de la propia empresa,
    ''' y actualiza el registro de la instalacion.
    ''' </summary>
    Public Sub FijarIdentidadEmpresa(esquema As String, razonSocial As String, rfc As String, codigo As String)
        ' The schema name is written into the SQL text as a quoted identifier, not sent as a
        ' parameter. Only lowercase names starting with a letter or underscore are accepted, up to
        ' 63 characters, which is PostgreSQL's identifier length.
        If Not System.Text.RegularExpressions.Regex.IsMatch(If(esquema, ""), "^[a-z_][a-z0-9_]{0,62}$") Then
            Throw New ArgumentException("Nombre de esquema no valido: '" & esquema & "'.")
        End If
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' The name is always written, even when it is empty. Code and RFC are set only when
            ' they are given, so blank arguments keep the stored values.
            Dim sets As New List(Of String) From {"nombre=@n", "updated_at=CURRENT_TIMESTAMP"}
            If Not String.IsNullOrWhiteSpace(codigo) Then sets.Add("codigo=@c")
            If Not String.IsNullOrWhiteSpace(rfc) Then sets.Add("rfc=@r")

            Using cmd As New NpgsqlCommand(
                "UPDATE """ & esquema & """.tes_empresas SET " & String.Join(", ", sets) &
                " WHERE id=(SELECT MIN(id) FROM """ & esquema & """.tes_empresas)", cn)
                cmd.Parameters.AddWithValue("@n", If(razonSocial, ""))
                If Not String.IsNullOrWhiteSpace(codigo) Then cmd.Parameters.AddWithValue("@c", codigo)
                If Not String.IsNullOrWhiteSpace(rfc) Then cmd.Parameters.AddWithValue("@r", rfc)
                cmd.ExecuteNonQuery()
            End Using

            ' Actualiza el registro de la instalacion para ese esquema.
            Using cmd As New NpgsqlCommand(
                "UPDATE global.sis_instalacion_empresas SET nombre=@n" &
                If(Not String.IsNullOrWhiteSpace(codigo), ", codigo=@c", "") &
                " WHERE esquema=@e", cn)
                cmd.Parameters.AddWithValue("@n", If(razonSocial, ""))
                If Not String.IsNullOrWhiteSpace(codigo) Then cmd.Parameters.AddWithValue("@c", codigo)
                cmd.Parameters.AddWithValue("@e", esquema)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' True si el esquema ya existe.
    ''' </summary>
    Public Function ExisteEsquema(esquema As String) As Boolean
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT 1 FROM information_schema.schemata WHERE schema_name=@e LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@e", If(esquema, ""))
                Return cmd.ExecuteScalar() IsNot Nothing
            End Using
        End Using
    End Function

    Private Sub AsegurarIdentidades(cn As NpgsqlConnection)
        ' Los usuarios viven en global.sis_usuarios; este paso asegura la
        ' estructura de identidades y promueve a global a los usuarios que
        ' esten en la tabla del esquema (ver IdentidadesPos).
        If String.IsNullOrWhiteSpace(Conexion.EsquemaEfectivo) Then Return

        ' The identity structure is created before users are promoted into it. Promotion problems
        ' come back as warnings and do not stop startup.
        IdentidadesPos.AsegurarEstructura(cn)
        Dim avisos = IdentidadesPos.PromoverUsuariosDelEsquema(cn, Conexion.EsquemaEfectivo)
        For Each s In avisos
            Console.WriteLine("AVISO identidades: " & s)
        Next
    End Sub

    ' Los catalogos de permisos y perfiles viven una vez, en global. Si la
    ' empresa trae su propia copia y en global no hay, se mueve a global. Si
    ' existen las dos, la copia de la empresa solo se retira cuando trae
    ' exactamente los mismos datos; si trae algo distinto se deja y se avisa.
    ' Idempotente. Mismo patron que MoverRespaldoAGlobal.
    Private Sub MoverCatalogoDePermisosAGlobal(cn As NpgsqlConnection)
        If String.IsNullOrWhiteSpace(Conexion.EsquemaEfectivo) Then Return

        Dim tablas = {"sis_perfil_permisos", "sis_perfiles", "sis_formularios"}
        Dim esquema = Conexion.EsquemaEfectivo

        For Each t In tablas
            ' to_regclass returns NULL for a missing table instead of raising an error. Escalar
            ' also reads any error as False.
            Dim enGlobal As Boolean = Escalar(cn, "SELECT to_regclass('global." & t & "') IS NOT NULL")

            If Escalar(cn, "SELECT to_regclass('" & esquema & "." & t & "') IS NOT NULL") Then
                If Not enGlobal Then
                    ' La tiene la empresa, no global. La movemos.
                    Ejecutar(cn, "ALTER TABLE " & esquema & "." & t & " SET SCHEMA global")
                    ' Busca la secuencia ligada a la tabla ya movida y la lleva
                    ' tambien a global.
                    Dim seq = Convert.ToString(EscalarValor(cn,
                        "SELECT s.relname FROM pg_class s JOIN pg_depend d ON d.objid = s.oid " &
                        "JOIN pg_class t2 ON t2.oid = d.refobjid JOIN pg_namespace n ON n.oid = t2.relnamespace " &
                        "WHERE s.relkind = 'S' AND t2.relname = '" & t & "' AND n.nspname = 'global' LIMIT 1"))
                    ' The lookup searches under global because the table has already moved. A
                    ' sequence owned by a column moves with the table, and IF EXISTS makes this
                    ' step do nothing in that case.
                    If seq <> "" Then Ejecutar(cn, "ALTER SEQUENCE IF EXISTS " & esquema & "." & seq & " SET SCHEMA global")
                    Console.WriteLine("Catalogo de permisos: " & t & " movido a global desde " & esquema & ".")
                    ' Once the table is moved there is no second copy to compare, so this skips to
                    ' the next table.
                    GoTo siguiente
                End If

                ' Las dos existen: global manda. La copia de la empresa se retira
                ' solo si trae exactamente los mismos datos.
                Dim cols = Convert.ToString(EscalarValor(cn,
                    "SELECT string_agg(quote_ident(column_name), ', ' ORDER BY ordinal_position) " &
                    "FROM information_schema.columns " &
                    "WHERE table_schema = 'global' AND table_name = '" & t & "' " &
                    "AND column_name NOT IN ('created_at', 'updated_at')"))
                ' With no columns to compare, nothing is dropped and the table is left for the
                ' next run.
                If String.IsNullOrWhiteSpace(cols) Then GoTo siguiente

                ' The difference is counted in both directions. Example: the company has rows A
                ' and B, global has A and C, so 1 + 1 = 2 and nothing is dropped. EXCEPT drops
                ' duplicate rows, so copies that differ only in how many times a row repeats count
                ' as equal.
                Dim diffValor = EscalarValor(cn,
                    "SELECT (SELECT count(*) FROM (SELECT " & cols & " FROM " & esquema & "." & t &
                        " EXCEPT SELECT " & cols & " FROM global." & t & ") a) + " &
                    "(SELECT count(*) FROM (SELECT " & cols & " FROM global." & t &
                        " EXCEPT SELECT " & cols & " FROM " & esquema & "." & t & ") b)")
                ' A count that failed (the company copy lacks a column global has) drops nothing;
                ' the table is left for the next run.
                If diffValor Is Nothing Then GoTo siguiente
                Dim diff As Integer = Convert.ToInt32(diffValor)
                If diff > 0 Then
                    Console.WriteLine("AVISO: " & esquema & "." & t & " tiene " & diff &
                        " fila(s) distintas de global." & t & ". NO se borra -- alguien la configuro aparte; hay que decidir cual vale antes de unificar.")
                Else
                    ' CASCADE also drops any object that depends on the company copy, such as
                    ' foreign keys that reference it.
                    Ejecutar(cn, "DROP TABLE " & esquema & "." & t & " CASCADE")
                    Console.WriteLine("Catalogo de permisos: " & esquema & "." & t & " era identica a global y se retiro.")
                End If
            End If
siguiente:
        Next

        ' La empresa ya no lleva los catalogos: se quitan las llaves foraneas
        ' que apuntaban a sus copias.
        Ejecutar(cn, "ALTER TABLE " & esquema & ".sis_usuarios DROP CONSTRAINT IF EXISTS fk_usuarios_perfil_global")
        Ejecutar(cn, "ALTER TABLE " & esquema & ".sis_permisos DROP CONSTRAINT IF EXISTS fk_permisos_formulario_global")
    End Sub

    ' La configuracion de respaldo y su bitacora viven una vez, en global: un
    ' respaldo es de la instancia, no de una empresa. Si la empresa trae su
    ' propia copia y en global no hay, se mueve a global. Si existen las dos:
    ' la bitacora de la empresa se suma a la de global y se retira; la
    ' configuracion de la empresa pasa a global si solo ella esta configurada,
    ' y si las dos lo estan no se borra ninguna y se avisa. Idempotente.
    Private Sub MoverRespaldoAGlobal(cn As NpgsqlConnection)
        If String.IsNullOrWhiteSpace(Conexion.EsquemaEfectivo) Then Return

        Dim esquema = Conexion.EsquemaEfectivo
        For Each t In {"sis_config_respaldo", "sis_respaldo_bitacora"}
            If Escalar(cn, "SELECT to_regclass('" & esquema & "." & t & "') IS NOT NULL") Then
                ' This is checked anew for each table, so one of the pair can move while the other
                ' is merged.
                If Not Escalar(cn, "SELECT to_regclass('global." & t & "') IS NOT NULL") Then
                    Ejecutar(cn, "ALTER TABLE " & esquema & "." & t & " SET SCHEMA global")
                    Console.WriteLine("Respaldo: " & t & " movido a global desde " & esquema & ".")
                ElseIf t = "sis_respaldo_bitacora" Then
                    ' La bitacora no tiene empresa_id, asi que basta con sumarle
                    ' sus eventos a la de global.
                    Ejecutar(cn, "INSERT INTO global.sis_respaldo_bitacora (inicio, fin, disparador, horario, resultado, mensaje, archivo, objeto, bytes, base_datos, equipo) " &
                             "SELECT inicio, fin, disparador, horario, resultado, mensaje, archivo, objeto, bytes, base_datos, equipo FROM " & esquema & ".sis_respaldo_bitacora")
                    Ejecutar(cn, "DROP TABLE " & esquema & ".sis_respaldo_bitacora")
                    Console.WriteLine("Respaldo: bitacora de " & esquema & " sumada a global y retirada.")
                Else
                    ' La fila de configuracion de cada copia.
                    Dim enEmpresa As Boolean = Escalar(cn, "SELECT EXISTS (SELECT 1 FROM " & esquema & ".sis_config_respaldo WHERE id=1 AND (respaldo_nube_habilitado OR COALESCE(respaldo_nube_clave,'') <> '' OR COALESCE(respaldo_nube_horarios,'') <> ''))")
                    Dim enElGlobal As Boolean = Escalar(cn, "SELECT EXISTS (SELECT 1 FROM global.sis_config_respaldo WHERE id=1 AND (respaldo_nube_habilitado OR COALESCE(respaldo_nube_clave,'') <> '' OR COALESCE(respaldo_nube_horarios,'') <> ''))")
                    If enEmpresa AndAlso enElGlobal Then
                        ' Ninguna se borra sin saber cual vale: hay que decidirlo a mano.
                        Console.WriteLine("AVISO: " & esquema & ".sis_config_respaldo y global.sis_config_respaldo" &
                                " estan configuradas las dos. NO se borra ninguna -- hay que decidir cual vale (Panel > Implementacion > Respaldo) y retirar la otra.")
                    Else
                        ' When neither copy is configured, the company copy is dropped without
                        ' copying anything.
                        If enEmpresa Then
                            ' La configuracion esta en la copia de la empresa: se lleva
                            ' a global por nombre de columna, solo las que existen en
                            ' las dos copias.
                            Dim cols As String = Convert.ToString(EscalarValor(cn,
                                "SELECT string_agg(quote_ident(c.column_name), ', ') FROM information_schema.columns c " &
                                "WHERE c.table_schema='global' AND c.table_name='sis_config_respaldo' AND c.column_name <> 'id' " &
                                "AND EXISTS (SELECT 1 FROM information_schema.columns e WHERE e.table_schema='" & esquema &
                                    "' AND e.table_name='sis_config_respaldo' AND e.column_name=c.column_name)"))
                            ' The global row id = 1 must exist before the UPDATE below, or the
                            ' UPDATE would match no row.
                            Ejecutar(cn, "INSERT INTO global.sis_config_respaldo (id) VALUES (1) ON CONFLICT (id) DO NOTHING")
                            ' Only columns that exist in both copies are copied, and id is left
                            ' out, so the global row keeps id = 1.
                            Ejecutar(cn, "UPDATE global.sis_config_respaldo g SET (" & cols & ") = (SELECT " & cols &
                                     " FROM " & esquema & ".sis_config_respaldo WHERE id=1) WHERE g.id=1")
                            Console.WriteLine("Respaldo: la configuracion de " & esquema & " pasa a global.")
                        End If

                        Ejecutar(cn, "DROP TABLE " & esquema & ".sis_config_respaldo")
                        Console.WriteLine("Respaldo: " & esquema & ".sis_config_respaldo retirada; manda la de global.")
                    End If
                End If
            End If
        Next
    End Sub

    ' Ejecuta un SELECT y devuelve el primer valor como Boolean (DBNull, sin
    ' filas o cualquier error -> False).
    Private Function Escalar(cn As NpgsqlConnection, sql As String) As Boolean
        Dim v = EscalarValor(cn, sql)
        ' A missing value, DBNull or an error reads as False.
        Return v IsNot Nothing AndAlso Convert.ToBoolean(v)
    End Function

    ' Como Escalar pero devuelve el valor tal cual (Nothing si DBNull, sin filas
    ' o cualquier error).
    Private Function EscalarValor(cn As NpgsqlConnection, sql As String) As Object
        Try
            Using cmd As New NpgsqlCommand(sql, cn)
                Dim v = cmd.ExecuteScalar()
                ' DBNull is turned into Nothing so callers test only one empty value.
                If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
                Return v
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    Private Sub AplicarEsquemaGenerado(cn As NpgsqlConnection)
        Dim sqlPath = ResolverRutaScript(IO.Path.Combine("pg", "esquema_postgres.sql"))

        If Not IO.File.Exists(sqlPath) Then
            ' Unlike the audit and payroll scripts, a missing schema script stops startup, because
            ' the later steps need those tables.
            Throw New IO.FileNotFoundException("No se encontro el esquema de PostgreSQL. Vive en database/pg/esquema_postgres.sql y el .vbproj lo copia junto al ejecutable.", sqlPath)
        End If

        Dim script = IO.File.ReadAllText(sqlPath)

        ' Las tablas que ya viven en global no se crean dentro de la empresa:
        ' se les quita su bloque del script.
        script = QuitarTablasQueVivenEnGlobal(script, cn)

        Using cmd As New NpgsqlCommand(script, cn)
            ' The full schema script gets 300 seconds, far above Npgsql's 30-second default.
            cmd.CommandTimeout = 300
            cmd.ExecuteNonQuery()
        End Using

        Console.WriteLine("Esquema PostgreSQL aplicado desde: " & sqlPath)
    End Sub

    ' Le quita al esquema generado el bloque CREATE TABLE de las tablas que ya
    ' viven en global (ver AplicarEsquemaGenerado). Sin esquema de empresa no
    ' hay copia que evitar y el script queda igual.
    Private Function QuitarTablasQueVivenEnGlobal(sql As String, cn As NpgsqlConnection) As String
        ' Without a company schema the script is returned unchanged.
        If String.IsNullOrWhiteSpace(Conexion.EsquemaEfectivo) Then Return sql

        ' Formularios, perfiles y respaldo viven en global; si ya existen alla,
        ' se les quita su bloque CREATE TABLE.
        For Each t In {"sis_formularios", "sis_perfiles", "sis_perfil_permisos", "sis_config_respaldo", "sis_respaldo_bitacora"}
            If Escalar(cn, "SELECT to_regclass('global." & t & "') IS NOT NULL") Then
                Dim inicioTxt = "CREATE TABLE IF NOT EXISTS " & t & " ("
                Dim inicio = sql.IndexOf(inicioTxt, StringComparison.Ordinal)
                ' Only the first occurrence of each block is removed. The match is ordinal and
                ' needs the exact text "CREATE TABLE IF NOT EXISTS name (". A block written any
                ' other way stays in the script.
                If inicio >= 0 Then
                    ' A block's end is the first line that starts with ");" after its CREATE
                    ' TABLE. Adding 3 takes in the newline, ")" and ";". If the block starts at
                    ' 100 and "\n);" sits at 480, characters 100 through 482 are removed.
                    Dim fin = sql.IndexOf(vbLf & ");", inicio, StringComparison.Ordinal)
                    If fin >= 0 Then
                        fin += 3
                        sql = sql.Remove(inicio, fin - inicio)
                    End If
                End If
            End If
        Next

        Return sql
    End Function

    Private Function ResolverRutaScript(nombreArchivo As String) As String
        ' Busca el archivo SQL en database/ junto al ejecutable y, si no esta,
        ' en las carpetas superiores (hasta seis niveles); los .vbproj deben
        ' copiar database/*.sql con CopyToOutputDirectory.
        Dim candidato = IO.Path.Combine(AppContext.BaseDirectory, "database", nombreArchivo)
        If IO.File.Exists(candidato) Then Return candidato

        Dim dir As New IO.DirectoryInfo(AppContext.BaseDirectory)
        ' The first pass checks the executable's folder again, so six passes cover it and five
        ' parent folders.
        For profundidad = 1 To 6
            If dir Is Nothing Then Exit For
            Dim c = IO.Path.Combine(dir.FullName, "database", nombreArchivo)
            If IO.File.Exists(c) Then Return c
            dir = dir.Parent
        Next

        ' If nothing is found, the first path is returned anyway, so the caller's File.Exists
        ' check fails and reports that path.
        Return candidato
    End Function

    ' Resuelve una carpeta dentro de database/ igual que ResolverRutaScript.
    Public Function ResolverCarpetaScript(nombreCarpeta As String) As String
        Dim candidato = IO.Path.Combine(AppContext.BaseDirectory, "database", nombreCarpeta)
        If IO.Directory.Exists(candidato) Then Return candidato

        Dim dir As New IO.DirectoryInfo(AppContext.BaseDirectory)
        For profundidad = 1 To 6
            If dir Is Nothing Then Exit For
            Dim c = IO.Path.Combine(dir.FullName, "database", nombreCarpeta)
            If IO.Directory.Exists(c) Then Return c
            dir = dir.Parent
        Next

        Return candidato
    End Function

    ' Actualiza a esta version todas las demas empresas activas registradas en
    ' global.sis_instalacion_empresas. A cada una se le corre AsegurarBase
    ' como si fuera la empresa de trabajo; sus fallos se registran como aviso
    ' de esa empresa. La empresa de trabajo se omite. Devuelve el resumen de
    ' todo el barrido (una fila por empresa actualizada y otra por cada falla).
    Public Function ActualizarOtrasEmpresasDeLaInstalacion() As List(Of (Critico As Boolean, Descripcion As String))
        Dim resumen As New List(Of (Critico As Boolean, Descripcion As String))
        ' Without a company schema there is nothing to sweep, and an empty summary is returned.
        If String.IsNullOrWhiteSpace(Conexion.EsquemaEmpresa) Then Return resumen
        Dim esquemas As New List(Of String)
        Try
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                ' If the registry table does not exist yet, no companies have been registered, and
                ' the summary is empty.
                If Not Escalar(cn, "SELECT to_regclass('global.sis_instalacion_empresas') IS NOT NULL") Then Return resumen
                ' The working company is left out because it was already updated. The order
                ' follows orden first, then the schema name.
                Using cmd As New NpgsqlCommand("SELECT esquema FROM global.sis_instalacion_empresas WHERE activo AND esquema <> @e ORDER BY orden, esquema", cn)
                    cmd.Parameters.AddWithValue("@e", Conexion.EsquemaEmpresa)
                    Using r = cmd.ExecuteReader()
                        While r.Read
                            esquemas.Add(r.GetString(0))
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            AvisosSistemaPos.ErroresOtrasEmpresas("(directorio)") = "No se pudo leer el directorio de empresas para actualizarlas a esta version: " & ex.Message
            resumen.Add((True, AvisosSistemaPos.ErroresOtrasEmpresas("(directorio)")))
            Return resumen
        End Try
        Dim fuera As String = Nothing
        ' Once the directory is read, a warning left from an earlier failed read is cleared.
        AvisosSistemaPos.ErroresOtrasEmpresas.TryRemove("(directorio)", fuera)
        For Each esquema In esquemas
            ' Names that fail the check are skipped without a summary row, because the schema name
            ' is put into SQL text in quotes.
            If Not System.Text.RegularExpressions.Regex.IsMatch(esquema, "^[a-z_][a-z0-9_]{0,62}$") Then Continue For
            Try
                ' Se toma la primera empresa del esquema.
                Dim empresaId As Integer
                Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                    cn.Open()
                    ' An empty tes_empresas gives 1 as the company id.
                    Using cmd As New NpgsqlCommand("SELECT COALESCE(MIN(id),1) FROM """ & esquema & """.tes_empresas", cn)
                        empresaId = Convert.ToInt32(cmd.ExecuteScalar())
                    End Using
                End Using
                ' The Using scope limits the switch to another company to this block. AsegurarBase
                ' and the steps after it run against that schema.
                Using Sesion.ComoOtraEmpresa(esquema, empresaId, 0)
                    ' Errors from this run are sliced off the shared list so they are not reported
                    ' as the working company's own. Example: with 3 entries before and 2 added,
                    ' antes = 3 and entries 3 and 4 are removed.
                    Dim antes As Integer = _erroresArranque.Count
                    AsegurarBase()
                    Dim cuantos = _erroresArranque.Skip(antes).ToList()
                    If cuantos.Count > 0 Then _erroresArranque.RemoveRange(antes, cuantos.Count)
                    Dim criticos = cuantos.Where(Function(e) Not e.Tolerado).ToList()
                    If criticos.Count > 0 Then
                        ' Throwing here sends the failure to the Catch below, so the schema gets
                        ' its warning and VersionPos.SellarVersionBD is not reached.
                        Throw New InvalidOperationException(criticos.Count & " sentencia(s) de esquema fallaron; la primera: " & Left(criticos(0).Detalle, 300))
                    End If
                    ' The version is stamped only after the schema step has finished without
                    ' throwing.
                    VersionPos.SellarVersionBD()
                    AdminSistemaPos.AplicarModulosLicenciados()
                End Using
                ' A success clears any earlier warning for this schema.
                AvisosSistemaPos.ErroresOtrasEmpresas.TryRemove(esquema, fuera)
                resumen.Add((False, "Empresa del esquema '" & esquema & "' actualizada a esta version."))
            Catch ex As Exception
                AvisosSistemaPos.ErroresOtrasEmpresas(esquema) = "La empresa del esquema '" & esquema & "' NO se pudo actualizar a esta version: " & ex.Message & " -- sus pantallas pueden fallar hasta corregirlo (revisa la bitacora del servidor)."
                resumen.Add((True, AvisosSistemaPos.ErroresOtrasEmpresas(esquema)))
            End Try
        Next
        Return resumen
    End Function

    ' Espera a que el servidor acepte conexiones en vez de fallar a la primera:
    ' como servicio de Windows puede arrancar antes de que PostgreSQL este
    ' listo. Reintenta cada 2 segundos durante un maximo de 30 segundos.
    Private Sub EsperarAQuePostgresAcepte()
        Dim limite = DateTime.UtcNow.AddSeconds(30)
        Dim intentos As Integer = 0
        Do
            intentos += 1
            Try
                ' This connects to the postgres maintenance database, so the wait works even
                ' before the application's database exists.
                Using cn As New NpgsqlConnection(Conexion.ObtenerCadenaConexion(False) & "Database=postgres;")
                    cn.Open()
                End Using
                If intentos > 1 Then Console.WriteLine("PostgreSQL acepto conexiones al intento " & intentos & ".")
            Catch ex As PostgresException When ex.SqlState = "57P03"
                ' El servidor esta arriba pero todavia se esta iniciando. Se
                ' espera hasta el limite; despues se aborta el arranque.
                If DateTime.UtcNow >= limite Then
                    Throw New InvalidOperationException("PostgreSQL lleva 30 segundos iniciandose y todavia no acepta conexiones. El servicio no arranca para no quedarse a medias; vuelve a intentarlo cuando la base este arriba.", ex)
                End If
                ' With a 30-second limit and 2-second pauses, this makes about 15 to 16 attempts,
                ' plus the time each connection attempt takes.
                Threading.Thread.Sleep(2000)
                Continue Do
            Catch ex As NpgsqlException When ex.InnerException IsNot Nothing AndAlso TypeOf ex.InnerException Is Net.Sockets.SocketException
                If DateTime.UtcNow >= limite Then Throw
                Threading.Thread.Sleep(2000)
                Continue Do
            End Try
            ' Reached only after a successful open. Every failing path has either continued the
            ' loop or thrown.
            Exit Do
        Loop
    End Sub
End Module
