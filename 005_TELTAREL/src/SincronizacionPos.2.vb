' Manages this database's identity as a sync site and the setup steps around it: declaring the
' local site, registering remote sites from the central, renumbering the lone company to the
' central's id, moving id sequences to the site's block, and adopting the central's catalog. Most
' flows start from the local site row read through SitioLocal, and several refuse to run until
' that row exists. The local install order is ActivarSitioLocal, which declares the site, fills
' uids and moves sequences, then AdoptarCatalogo, which needs the declared site and a base without
' facts (TieneHechos). AdoptarCatalogo empties catalog tables, applies the central package in one
' transaction, and moves the sequences again.
Imports Npgsql

Partial Public Module SincronizacionPos


    ''' <summary>
    ''' Si la base tiene una sola empresa y con otro numero que el que dicta el
    ''' central, la renumera al del central junto con todas sus referencias.
    ''' Si la base ya diverge, no la fuerza.
    ''' </summary>
    Private Sub AlinearEmpresaConElCentral(cn As NpgsqlConnection, empresaCentral As Integer)
        ' The renumbering is one anonymous PL/pgSQL block, and a DO block takes no bind
        ' parameters, so the central id is spliced in as text by replacing @e with its
        ' invariant-culture digits. It does nothing unless there is exactly one company, its id
        ' differs, and the target id is free. Worked case: one company id 1 with code ABC, central
        ' says 2. The code becomes ABC~1 and row 2 is inserted with code ABC. Children are moved
        ' from 1 to 2 while row 1 still exists, so their FKs hold, and then row 1 is deleted.
        Using cmd As New NpgsqlCommand("
DO $$
DECLARE
  v_local  int;
  v_cuantas int;
  v_hijo   record;
  v_cols   text;
BEGIN
  SELECT COUNT(*), MIN(id) INTO v_cuantas, v_local FROM tes_empresas;
  -- Una sola empresa aqui, y con otro numero. Cualquier otro caso: no es decision de un ciclo.
  IF v_cuantas <> 1 OR v_local = @e THEN RETURN; END IF;
  IF EXISTS (SELECT 1 FROM tes_empresas WHERE id = @e) THEN RETURN; END IF;

  -- LA VIEJA SE APARTA PRIMERO: hay un unico por codigo (uq_empresas_codigo) y no pueden convivir dos
  -- con el mismo ni un instante. Sin esto el INSERT truena y la alineacion no ocurre -- se descubrio
  -- probandolo contra la copia del kiosco, no leyendo el codigo. Es la misma leccion del dia, tercera vez.
  UPDATE tes_empresas SET codigo = codigo || '~' || id WHERE id = v_local;

  -- La empresa nueva es copia EXACTA de la que hay: solo cambia el numero (y recupera el codigo bueno).
  SELECT string_agg(quote_ident(column_name), ', ' ORDER BY ordinal_position) INTO v_cols
    FROM information_schema.columns
   WHERE table_name = 'tes_empresas' AND table_schema = current_schema()
     AND column_name NOT IN ('id', 'codigo');
  EXECUTE format('INSERT INTO tes_empresas (id, codigo, %s) SELECT $1, replace(codigo, ''~'' || id, ''''), %s FROM tes_empresas WHERE id = $2', v_cols, v_cols)
    USING @e, v_local;

  FOR v_hijo IN
    SELECT c.conrelid::regclass::text AS tabla, a.attname AS columna
      FROM pg_constraint c
      JOIN pg_attribute a ON a.attrelid = c.conrelid AND a.attnum = c.conkey[1]
     WHERE c.contype = 'f' AND c.confrelid = 'tes_empresas'::regclass AND array_length(c.conkey, 1) = 1
       AND c.conrelid <> 'tes_empresas'::regclass
  LOOP
    EXECUTE format('UPDATE %s SET %I = $1 WHERE %I = $2', v_hijo.tabla, v_hijo.columna, v_hijo.columna)
      USING @e, v_local;
  END LOOP;

  -- Las columnas empresa_id SIN llave foranea (las hay: sis_monedas es una) tambien se repuntan, o
  -- quedarian apuntando a una empresa que acaba de dejar de existir.
  FOR v_hijo IN
    SELECT c.table_name AS tabla, c.column_name AS columna
      FROM information_schema.columns c
     WHERE c.table_schema = current_schema() AND c.column_name = 'empresa_id'
       AND c.table_name <> 'tes_empresas'
       AND NOT EXISTS (
         SELECT 1 FROM pg_constraint k
          WHERE k.contype = 'f' AND k.confrelid = 'tes_empresas'::regclass
            AND k.conrelid = (quote_ident(c.table_schema) || '.' || quote_ident(c.table_name))::regclass)
  LOOP
    EXECUTE format('UPDATE %I SET %I = $1 WHERE %I = $2', v_hijo.tabla, v_hijo.columna, v_hijo.columna)
      USING @e, v_local;
  END LOOP;

  DELETE FROM tes_empresas WHERE id = v_local;
  RAISE NOTICE 'La empresa local paso del id % al % que dicta el central', v_local, @e;

EXCEPTION WHEN unique_violation OR foreign_key_violation THEN
  -- NO SE FUERZA UNA BASE QUE YA DIVERGIO (2026-09-20). Una caja que lleva meses operando con su propio
  -- numero de empresa tiene el catalogo duplicado en las dos: el kiosco de Zenritor tiene ANTICIPO,
  -- PAGO y FLETE en la empresa 1 Y en la 2, y renumerar choca con uq_articulos_empresa_codigo. Fusionar
  -- catalogo por catalogo es una MIGRACION, no algo que deba pasar solo a media venta -- esta mañana ya
  -- aprendimos lo que cuesta que el arranque decida por su cuenta sobre el dato de un cliente.
  --
  -- Asi que esto alinea lo que se puede alinear limpio (una caja recien nacida, que es el caso que
  -- importa desde que el kiosco nace ADOPTADO) y se aparta cuando no. La divergencia vieja se corrige
  -- una vez, a proposito, con los numeros a la vista.
  RAISE NOTICE 'No se alineo la empresa al % que dicta el central: esta base ya tiene catalogo propio en su numeracion. Hace falta una migracion deliberada.', @e;
END $$;".Replace("@e", empresaCentral.ToString(System.Globalization.CultureInfo.InvariantCulture)), cn)
            ' On a unique or FK violation the handler rolls back the block's work and only raises
            ' a notice, so the caller gets no signal of whether the company was aligned or
            ' skipped; any other error reaches this call.
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Lee el primer sitio de sync_sitios que cumple el filtro dado.</summary>
    Private Function LeerSitio(cn As NpgsqlConnection, donde As String, parametros As Action(Of NpgsqlCommand)) As SitioSyncDTO
        ' On a base where sync_sitios was never created, this reports "no site" instead of failing
        ' the query.
        If Not ExisteTablaSitios(cn) Then Return Nothing
        ' The caller's `donde` text becomes the WHERE clause, and its values are bound through the
        ' `parametros` callback before execution. LIMIT 1 has no ORDER BY, so if several rows
        ' match, which one is returned is not fixed. COALESCE turns null url, error and
        ' verification into "" so GetString does not fail on them.
        Using cmd As New NpgsqlCommand("SELECT s.id,s.codigo,s.nombre,s.es_central,s.es_local,s.bloque_id,COALESCE(s.url_central,''),
                    s.empresa_id,s.lineas,s.ambitos,s.intervalo_segundos,s.ultima_conexion,s.ultima_bajada,
                    s.ultima_subida,COALESCE(s.ultimo_error,''),s.activo,
                    (SELECT COUNT(*) FROM sync_sitio_sucursales ss WHERE ss.sitio_id = s.id),
                    s.verificado_en, COALESCE(s.verificacion,''), s.verificacion_ok
             FROM sync_sitios s WHERE " & donde & " LIMIT 1", cn)
            If parametros IsNot Nothing Then parametros(cmd)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                If Not dr.Read() Then Return Nothing
                ' Columns are read by position, so this mapping must follow the SELECT order
                ' exactly. Nullable dates, empresa_id and verificacion_ok go through IsDBNull, and
                ' the branch count arrives as bigint, hence GetInt64 then CInt.
                Return New SitioSyncDTO() With {
                    .Id = dr.GetInt32(0), .Codigo = dr.GetString(1), .Nombre = dr.GetString(2),
                    .EsCentral = dr.GetBoolean(3), .EsLocal = dr.GetBoolean(4), .BloqueId = dr.GetInt32(5),
                    .UrlCentral = dr.GetString(6),
                    .EmpresaId = If(dr.IsDBNull(7), Nothing, CType(dr.GetInt32(7), Integer?)),
                    .Lineas = dr.GetString(8), .Ambitos = dr.GetString(9), .IntervaloSegundos = dr.GetInt32(10),
                    .UltimaConexion = If(dr.IsDBNull(11), Nothing, CType(dr.GetDateTime(11), Date?)),
                    .UltimaBajada = If(dr.IsDBNull(12), Nothing, CType(dr.GetDateTime(12), Date?)),
                    .UltimaSubida = If(dr.IsDBNull(13), Nothing, CType(dr.GetDateTime(13), Date?)),
                    .UltimoError = dr.GetString(14), .Activo = dr.GetBoolean(15),
                    .Sucursales = CInt(dr.GetInt64(16)),
                    .VerificadoEn = If(dr.IsDBNull(17), Nothing, CType(dr.GetDateTime(17), Date?)),
                    .Verificacion = dr.GetString(18),
                    .VerificacionOk = If(dr.IsDBNull(19), Nothing, CType(dr.GetBoolean(19), Boolean?))}
            End Using
        End Using
    End Function

    Private Function ExisteTablaSitios(cn As NpgsqlConnection) As Boolean
        ' to_regclass resolves the name through the search path and yields NULL rather than an
        ' error when the relation is missing.
        Using cmd As New NpgsqlCommand("SELECT to_regclass('sync_sitios') IS NOT NULL", cn)
            Return CBool(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' Checks run in order: license module, then a declared local site, then its active flag. The
    ''' first failure sets `motivo` and returns False; on success `motivo` is emptied, so it is
    ''' assigned on every path.
    ''' </summary>
    Public Function Activa(cn As NpgsqlConnection, ByRef motivo As String) As Boolean
        If Not LicenciaPos.ModulosDisponibles(cn).Contains(ModuloMultisitio) Then
            motivo = "El modulo MULTISITIO no esta en la licencia."
            Return False
        End If
        Dim sitio = SitioLocal(cn)
        If sitio Is Nothing Then
            motivo = "Esta instalacion todavia no esta declarada como sitio."
            Return False
        ElseIf Not sitio.Activo Then
            motivo = "El sitio " & sitio.Codigo & " esta marcado como inactivo."
            Return False
        End If
        motivo = ""
        Return True
    End Function

    ''' <summary>Declara esta base como sitio local (central en el bloque 0, remoto
    ''' del 1 al 20). Una base es un sitio y solo uno: cambiar de codigo exige
    ''' reemplazar a proposito. Devuelve el codigo normalizado.</summary>
    Public Function ActivarSitioLocal(codigo As String, nombre As String, esCentral As Boolean, bloqueId As Integer, urlCentral As String, Optional empresaId As Integer = 0, Optional sucursales As List(Of Integer) = Nothing, Optional reemplazar As Boolean = False) As String
        ' Normalizes the code, so a null or " caja1 " becomes "" or "CAJA1"; an empty result is
        ' rejected next.
        codigo = If(codigo, "").Trim().ToUpperInvariant()
        If codigo = "" Then Throw New ArgumentException("El sitio necesita un codigo.")
        ' Central must be block 0 and a remote site must be in 1..20; e.g. esCentral with bloqueId
        ' 3 throws, remote with 0 or 21 throws.
        If esCentral AndAlso bloqueId <> 0 Then Throw New ArgumentException("El central es siempre el bloque 0.")
        If Not esCentral Then
            If bloqueId < 1 OrElse bloqueId > 20 Then Throw New ArgumentException("El bloque de un sitio va de 1 a 20 (el 0 es del central).")
        End If
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim actual = SitioLocal(cn)
            ' The comparison ignores case, so declaring the same code again in another case counts
            ' as an update, not a replacement.
            If actual IsNot Nothing AndAlso Not String.Equals(actual.Codigo, codigo, StringComparison.OrdinalIgnoreCase) Then
                If Not reemplazar Then
                    Throw New InvalidOperationException("Esta base ya esta declarada como el sitio '" & actual.Codigo & "'. Una base es un sitio y solo uno. Para convertirla en '" & codigo & "' hay que RE-ENLAZAR (reemplazar=true).")
                End If
                ' With reemplazar, the other local rows are removed before the upsert; the citext
                ' cast keeps the row for the new code, if present, so the upsert below updates it
                ' in place.
                Using cmd As New NpgsqlCommand("DELETE FROM sync_sitios WHERE es_local=true AND codigo<>@c::citext", cn)
                    cmd.Parameters.AddWithValue("@c", codigo)
                    cmd.ExecuteNonQuery()
                End Using
            End If
            Using tx = cn.BeginTransaction()
                ' Upsert keyed on code: an existing row keeps its id and gets the new name, role,
                ' block and URL; NULLIF stores an empty URL as NULL. empresa_id is not touched
                ' here.
                Using cmd As New NpgsqlCommand("INSERT INTO sync_sitios (codigo,nombre,es_central,es_local,bloque_id,url_central)
                     VALUES (@c::citext,@n,@ce,TRUE,@b,NULLIF(@u,''))
                     ON CONFLICT (codigo) DO UPDATE SET nombre=EXCLUDED.nombre, es_central=EXCLUDED.es_central,
                        es_local=TRUE, bloque_id=EXCLUDED.bloque_id, url_central=EXCLUDED.url_central", cn, tx)
                    cmd.Parameters.AddWithValue("@c", codigo)
                    cmd.Parameters.AddWithValue("@n", If(nombre, codigo))
                    cmd.Parameters.AddWithValue("@ce", esCentral)
                    cmd.Parameters.AddWithValue("@b", bloqueId)
                    cmd.Parameters.AddWithValue("@u", If(urlCentral, ""))
                    cmd.ExecuteNonQuery()
                End Using
                tx.Commit()
            End Using
            ' Runs after the commit on the same connection; a central (block 0) keeps its
            ' sequences untouched.
            RellenarUids(cn)
            If bloqueId > 0 Then CorrerSecuenciasAlBloque(cn, bloqueId)
            SincronizacionVersiones.Asegurar(cn)
        End Using
        ' Company and branches are declared only when a positive empresaId or a non-empty list is
        ' given, after this connection has been closed.
        If empresaId > 0 OrElse (sucursales IsNot Nothing AndAlso sucursales.Count > 0) Then
            DeclararIdentidadLocal(empresaId, sucursales)
        End If
        Return codigo
    End Function

    ''' <summary>Da un uid a las filas de hechos que todavia no lo tienen.</summary>
    Public Function RellenarUids(cn As NpgsqlConnection) As Integer
        ' Sums the rows updated across TablasHechos, skipping tables without a uid column. A
        ' second run finds no NULL uids and returns 0. The 600-second timeout allows for large
        ' fact tables.
        Dim total As Integer = 0
        For Each tb As String In TablasHechos
            If TieneColumna(cn, tb, "uid") Then
                Using cmd As New NpgsqlCommand("UPDATE " & tb & " SET uid = gen_random_uuid() WHERE uid IS NULL", cn)
                    cmd.CommandTimeout = 600
                    total += cmd.ExecuteNonQuery()
                End Using
            End If
        Next
        Return total
    End Function

    ''' <summary>Reinicia las secuencias de id al inicio del bloque del sitio. Las
    ''' tablas que ya tienen ids arriba del bloque se dejan como estan y se avisan.</summary>
    Public Function CorrerSecuenciasAlBloque(cn As NpgsqlConnection, bloqueId As Integer) As List(Of String)
        Dim avisos As New List(Of String)
        ' The block's first id is TamanoBloque × bloqueId, so block 0 starts at 0. The query lists
        ' tables in the current schema with a live id column; pg_get_serial_sequence gives NULL
        ' when no sequence is owned by id, and those tables are skipped.
        Dim inicio As Long = TamanoBloque * bloqueId
        Dim secuencias As New List(Of (String, String))
        Using cmd As New NpgsqlCommand("SELECT c.relname,
                    pg_get_serial_sequence(quote_ident(n.nspname)||'.'||quote_ident(c.relname),'id')
             FROM pg_class c
               JOIN pg_namespace n ON n.oid = c.relnamespace
             WHERE n.nspname = current_schema() AND c.relkind='r'
               AND EXISTS (SELECT 1 FROM pg_attribute a
                           WHERE a.attrelid=c.oid AND a.attname='id' AND a.attnum>0 AND NOT a.attisdropped)
             ORDER BY c.relname", cn)
            ' All pairs are collected first because the reader must be closed before further
            ' commands run on this connection.
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    If Not dr.IsDBNull(1) Then secuencias.Add((dr.GetString(0), dr.GetString(1)))
                End While
            End Using
        End Using
        For Each s In secuencias
            Dim tabla As String = s.Item1
            Dim secuencia As String = s.Item2
            Dim maximo As Long = 0
            Using cmd As New NpgsqlCommand("SELECT COALESCE(MAX(id),0) FROM " & tabla, cn)
                maximo = Convert.ToInt64(cmd.ExecuteScalar())
            End Using
            ' E.g. with bloqueId 3 an empty table (max 0) is restarted at 3 × TamanoBloque, so its
            ' next id is exactly that start. A table whose max already reaches the start is left
            ' as is and reported in the returned warnings.
            If maximo >= inicio Then
                avisos.Add(tabla & ": ya tiene ids arriba del bloque (max " & maximo & "), se deja como esta.")
            Else
                ' RESTART WITH makes the next nextval return `inicio`; since maximo is below it
                ' here, no existing id can be reissued.
                Using cmd As New NpgsqlCommand("ALTER SEQUENCE " & secuencia & " RESTART WITH " & inicio, cn)
                    cmd.ExecuteNonQuery()
                End Using
            End If
        Next
        Return avisos
    End Function

    ''' <summary>La base ya opero: tiene ventas, movimientos de inventario,
    ''' sesiones de caja o movimientos de tesoreria.</summary>
    Public Function TieneHechos(cn As NpgsqlConnection) As Boolean
        ' Returns True at the first of the four tables holding any row; only when all four are
        ' empty is the base considered unused.
        For Each tb In {"ven_documentos", "inv_movimientos_inventario", "ven_caja_sesiones", "tes_movimientos_tesoreria"}
            Using cmd As New NpgsqlCommand("SELECT EXISTS (SELECT 1 FROM " & tb & " LIMIT 1)", cn)
                If CBool(cmd.ExecuteScalar()) Then Return True
            End Using
        Next
        Return False
    End Function

#Region "Adoptar el catalogo del central"

    ''' <summary>
    ''' Cuando un sitio nuevo se conecta y aun no opera, adopta el catalogo del
    ''' central en vez de subir el suyo: llega alineado, sin pelear ids ni codigos.
    ''' Vacia el catalogo local de las tablas que va a reemplazar y aplica el
    ''' paquete del central. Devuelve las filas aplicadas.
    ''' </summary>
    Public Function AdoptarCatalogo(paquete As PaqueteSyncDTO, ByRef mensaje As String, Optional soloCatalogoProducto As Boolean = False) As Integer
        mensaje = ""
        ' A null or empty package ends here with a message and 0 rows, without opening a
        ' connection.
        If paquete Is Nothing OrElse paquete.TotalFilas = 0 Then
            mensaje = "El central no mando catalogo."
            Return 0
        End If
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' This first connection only checks preconditions (declared site, no facts) and is
            ' closed before any change.
            If SitioLocal(cn) Is Nothing Then Throw New InvalidOperationException("Esta base todavia no esta declarada como sitio: no hay a nombre de quien adoptar nada.")
            ' GUARDIA: adoptar un catalogo VACIA las tablas antes de sembrar. Una base
            ' que ya tiene documentos, movimientos o cortes NO puede recibirlo: perderia datos.
            If TieneHechos(cn) Then Throw New InvalidOperationException(
                "Esta base ya tiene documentos, movimientos o cortes de caja: no se le puede cambiar el catalogo " &
                "debajo. Adoptar un catalogo es un paso de instalacion, sobre una base que todavia no opera. Si la " &
                "que ya opero es la otra, la incorporacion va al reves: que adopte la que esta vacia.")
        End Using
        ' Todo el adoptar va en UNA transaccion: si falla a la mitad, cae ENTERO y la
        ' base queda intacta. Las FKs se difieren hasta el COMMIT.
        Dim total As Integer = 0
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' La empresa del sitio, si la tiene, acota lo que se aplica.
            Dim efEmpresaId As Integer? = Nothing
            ' Only a positive empresa_id becomes the filter passed to AplicarTabla; otherwise it
            ' receives Nothing.
            Dim identidad = SitioLocal(cn)
            If identidad IsNot Nothing AndAlso
                identidad.EmpresaId.HasValue AndAlso identidad.EmpresaId.Value > 0 Then
                efEmpresaId = identidad.EmpresaId.Value
            End If
            ' Las tablas a vaciar: las del catalogo, sin las semillas del sistema ni la
            ' configuracion por empresa.
            Dim aLimpiar As List(Of String) =
                If(soloCatalogoProducto,
                   TablasFundacion.ToList().FindAll(
                       Function(x)
                           ' In both branches the system seed tables and sis_empresa_configuracion
                           ' are kept out of the emptying.
                           Return Not TablasSemillaSistema.Contains(x) AndAlso
                               Not x.Equals("sis_empresa_configuracion", StringComparison.OrdinalIgnoreCase)
                       End Function),
                   TablasCatalogo.Select(Function(x) x.Item1).Where(
                       Function(x) Not TablasSemillaSistema.Contains(x) AndAlso
                           Not x.Equals("sis_empresa_configuracion", StringComparison.OrdinalIgnoreCase)).ToList())
            ' With soloCatalogoProducto the list starts from TablasFundacion and is widened with
            ' every table that references them by FK, directly or indirectly, because those must
            ' be emptied too; otherwise it is the table names from TablasCatalogo.
            If soloCatalogoProducto Then ampliarHijasEn(cn, aLimpiar)
            Using tx = cn.BeginTransaction()
                ' Only constraints declared DEFERRABLE are postponed; they are checked at COMMIT,
                ' so deletes and inserts may run in any order in between.
                Using cmd As New NpgsqlCommand("SET CONSTRAINTS ALL DEFERRED", cn, tx)
                    cmd.ExecuteNonQuery()
                End Using
                MarcarAterrizaje(cn, tx)
                ' Vaciado ordenado: cada DELETE va en su savepoint propio; un fallo
                ' revierte SOLO ese borrado y la tabla espera su turno. Pasada tras
                ' pasada hasta vaciar; si no avanza nada, la base tiene datos propios encima.
                Dim pendientes As List(Of String) = New List(Of String)(aLimpiar)
                ' Worked case: B references A through a non-deferred FK and both are pending. Pass
                ' 1 fails on A and rolls that back, then empties B. Pass 2 empties A. At most 12
                ' passes are made.
                For pasada As Integer = 1 To 12
                    Dim trabada As New List(Of String)
                    For Each tb In pendientes
                        ' In PostgreSQL a failed statement aborts the whole transaction. Rolling
                        ' back to this savepoint undoes only the failed DELETE and keeps the
                        ' transaction usable. The same savepoint name is reused and released after
                        ' each success.
                        Using sp As New NpgsqlCommand("SAVEPOINT limpieza", cn, tx) : sp.ExecuteNonQuery() : End Using
                        Try
                            Using c As New NpgsqlCommand("DELETE FROM " & tb, cn, tx)
                                c.CommandTimeout = 300
                                c.ExecuteNonQuery()
                            End Using
                            Using sp As New NpgsqlCommand("RELEASE SAVEPOINT limpieza", cn, tx) : sp.ExecuteNonQuery() : End Using
                        Catch ex As Exception
                            Using rb As New NpgsqlCommand("ROLLBACK TO SAVEPOINT limpieza", cn, tx) : rb.ExecuteNonQuery() : End Using
                            trabada.Add(tb)
                        End Try
                    Next
                    If trabada.Count = 0 Then Exit For
                    ' A pass where every pending table failed means no progress is possible.
                    ' Throwing leaves the transaction uncommitted, so its disposal rolls back all
                    ' deletes.
                    If trabada.Count = pendientes.Count Then
                        Throw New InvalidOperationException(
                            "No se pudo vaciar el catalogo para adoptarlo: " & String.Join(", ", trabada) &
                            ". Casi siempre significa que esta base ya tiene datos propios colgando de ahi.")
                    End If
                    ' The next pass retries only the tables that failed in this one.
                    pendientes = trabada
                Next
                ' Con soloCatalogoProducto solo se aplican las tablas de fundacion.
                For Each tab As TablaSyncDTO In paquete.Tablas
                    ' With soloCatalogoProducto, package tables outside TablasFundacion are
                    ' ignored; the rows AplicarTabla reports are summed into the result.
                    If soloCatalogoProducto AndAlso Not TablasFundacion.Contains(tab.Tabla) Then Continue For
                    total += AplicarTabla(cn, tx, tab, ModoAplicacion.Catalogo, Nothing, efEmpresaId, Nothing, False)
                Next
                ' Deferred FKs are verified here; if they fail, the commit throws and the base
                ' keeps its previous catalog.
                tx.Commit()
            End Using
            ' Las secuencias se corren al bloque del sitio.
            Dim identidadCln = SitioLocal(cn)
            If identidadCln IsNot Nothing AndAlso identidadCln.BloqueId > 0 Then
                CorrerSecuenciasAlBloque(cn, identidadCln.BloqueId)
            End If
        End Using
        mensaje = "Catalogo adoptado: " & total & " filas."
        Return total
    End Function

#End Region

    ''' <summary>
    ''' Provision que ejecuta el CENTRAL: registra el sitio remoto con su bloque,
    ''' empresa y sucursales. El token se guarda hasheado y se devuelve en claro
    ''' por unica vez.
    ''' </summary>
    Public Function RegistrarSitioRemoto(dto As SitioSyncDTO, sucursales As List(Of Integer), Optional sucursalFuentePrecios As Integer? = Nothing) As String
        ' A remote site may only take blocks 1..20; block 0 is the central's.
        If dto.BloqueId < 1 OrElse dto.BloqueId > 20 Then
            Throw New ArgumentException("El bloque de un sitio remoto va de 1 a 20.")
        End If
        ' Con mas de una empresa, el sitio debe decir de cual es, salvo que se
        ' marque a proposito para todas.
        If Not dto.EmpresaId.HasValue OrElse dto.EmpresaId.Value <= 0 Then
            If Not dto.TodasLasEmpresas AndAlso CuantasEmpresas() > 1 Then
                Throw New ArgumentException("Este TELTAREL tiene mas de una empresa: hay que decir de cual es el sitio '" & dto.Codigo & "'. Si de verdad debe recibir el catalogo de TODAS, marcalo a proposito; dejarlo en blanco mezclaria los catalogos sin avisar.")
            End If
        End If
        ' Only HashToken's result is stored; the plain token exists solely in this method's return
        ' value.
        Dim tokenPlano As String = GenerarToken()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Dim id As Integer
                ' Upsert by code: re-registering an existing code overwrites its token_hash, so
                ' each call issues a new token for that code. es_central and es_local are only
                ' written on insert. RETURNING id yields the row id on both the insert and the
                ' update path.
                Using cmd As New NpgsqlCommand("INSERT INTO sync_sitios (codigo,nombre,es_central,es_local,bloque_id,token_hash,
                                              empresa_id,lineas,ambitos,intervalo_segundos,activo)
                     VALUES (@c::citext,@n,FALSE,FALSE,@b,@h,@e,@l,@a,@i,@act)
                     ON CONFLICT (codigo) DO UPDATE SET nombre=EXCLUDED.nombre, bloque_id=EXCLUDED.bloque_id,
                        token_hash=EXCLUDED.token_hash, empresa_id=EXCLUDED.empresa_id, lineas=EXCLUDED.lineas,
                        ambitos=EXCLUDED.ambitos, intervalo_segundos=EXCLUDED.intervalo_segundos,
                        activo=EXCLUDED.activo
                     RETURNING id", cn, tx)
                    ' Same normalization as ActivarSitioLocal, so " kiosco " and "KIOSCO" land on
                    ' the same row.
                    cmd.Parameters.AddWithValue("@c", dto.Codigo.Trim().ToUpperInvariant())
                    cmd.Parameters.AddWithValue("@n", If(dto.Nombre, ""))
                    cmd.Parameters.AddWithValue("@b", dto.BloqueId)
                    cmd.Parameters.AddWithValue("@h", HashToken(tokenPlano))
                    cmd.Parameters.AddWithValue("@e", If(dto.EmpresaId.HasValue, CType(dto.EmpresaId.Value, Object), DBNull.Value))
                    cmd.Parameters.AddWithValue("@l", If(dto.Lineas, ""))
                    cmd.Parameters.AddWithValue("@a", If(dto.Ambitos, ""))
                    ' An interval of 0 or less is stored as 120.
                    cmd.Parameters.AddWithValue("@i", If(dto.IntervaloSegundos <= 0, 120, dto.IntervaloSegundos))
                    cmd.Parameters.AddWithValue("@act", dto.Activo)
                    id = Convert.ToInt32(cmd.ExecuteScalar())
                End Using
                ' La asignación de sucursales es autoritativa: el tablero siempre manda la lista
                Using cmd As New NpgsqlCommand("DELETE FROM sync_sitio_sucursales WHERE sitio_id=@s", cn, tx)
                    cmd.Parameters.AddWithValue("@s", id)
                    cmd.ExecuteNonQuery()
                End Using
                ' A cada sucursal que entra al sitio se le duplican los precios de la
                ' sucursal fuente, si se indico una.
                For Each suc In If(sucursales, New List(Of Integer)())
                    ' The conflict is on sucursal_id, so a branch belongs to one site at a time;
                    ' listing it here moves it from any other site to this one.
                    Using cmd As New NpgsqlCommand("INSERT INTO sync_sitio_sucursales (sitio_id,sucursal_id) VALUES (@s,@u)
                         ON CONFLICT (sucursal_id) DO UPDATE SET sitio_id=EXCLUDED.sitio_id", cn, tx)
                        cmd.Parameters.AddWithValue("@s", id)
                        cmd.Parameters.AddWithValue("@u", suc)
                        cmd.ExecuteNonQuery()
                    End Using
                    ' Prices are copied only when a positive source branch is given and it is not
                    ' the branch being added.
                    If sucursalFuentePrecios.HasValue AndAlso sucursalFuentePrecios.Value > 0 AndAlso
                        sucursalFuentePrecios.Value <> suc Then DuplicarPreciosSucursal(cn, tx, sucursalFuentePrecios.Value, suc)
                Next
                tx.Commit()
            End Using
            ' Errors from Asegurar are swallowed here; the registration has already been
            ' committed.
            Try : SincronizacionVersiones.Asegurar(cn) : Catch : End Try
        End Using
        Return tokenPlano
    End Function

    ''' <summary>Sucursales activas que todavia no tienen sitio. empresaId 0 las
    ''' junta de cualquier empresa.</summary>
    ' Agrega a la lista las tablas del esquema que apuntan con llave foranea a alguna de ella, y
    ' las que apuntan a esas, hasta que no haya mas: vaciar una tabla exige vaciar sus hijas.
    Private Sub AmpliarHijasEn(cn As NpgsqlConnection, tablas As List(Of String))
        ' Fixed-point loop. Each round adds the current-schema tables that hold an FK to a listed
        ' table and are not yet listed, and it ends when a round adds none. E.g. {A}, where B
        ' references A and C references B: round 1 adds B, round 2 adds C, round 3 finds nothing.
        ' Self-references add nothing, and the caller's list is changed in place.
        Dim nuevas As Boolean = True
        While nuevas
            nuevas = False
            Using cmd As New NpgsqlCommand("SELECT DISTINCT h.relname::text FROM pg_constraint c
                 JOIN pg_class h ON h.oid = c.conrelid JOIN pg_class p ON p.oid = c.confrelid
                 WHERE c.contype = 'f' AND h.relnamespace = current_schema()::regnamespace
                   AND p.relname::text = ANY(@t) AND NOT (h.relname::text = ANY(@t))", cn)
                cmd.Parameters.AddWithValue("@t", tablas.ToArray())
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        tablas.Add(dr.GetString(0)) : nuevas = True
                    End While
                End Using
            End Using
        End While
    End Sub

    Public Function SucursalesLibres(empresaId As Integer) As List(Of OpcionIdentidadDTO)
        Dim lista As New List(Of OpcionIdentidadDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' empresaId of 0 or less lists every company's branches. A NULL activo counts as
            ' active. Branches already linked to any site are excluded, and a NULL empresa_id
            ' comes back as 0.
            Using cmd As New NpgsqlCommand("SELECT s.id, s.nombre, COALESCE(s.empresa_id,0)
                 FROM sis_sucursales s
                 WHERE (@e <= 0 OR s.empresa_id = @e)
                   AND COALESCE(s.activo, TRUE)
                   AND NOT EXISTS (SELECT 1 FROM sync_sitio_sucursales ss WHERE ss.sucursal_id = s.id)
                 ORDER BY s.nombre", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                    While dr.Read()
                        ' Names are trimmed before being returned; the list is in name order.
                        lista.Add(New OpcionIdentidadDTO() With {
                            .Id = dr.GetInt32(0), .Nombre = dr.GetString(1).Trim(), .EmpresaId = dr.GetInt32(2)})
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

End Module
