Imports Npgsql

Public Module SincronizacionRealineacion
    ' Se pospuso al detectar turnos de caja abiertos; se vuelve a intentar al cerrar.
    Private _pospuesto As Boolean

    ' Sitio->central de los Ids de cat_cajas movidos en la baja en curso, para que el
    ' llamador reemplace la caja heredada con ese Id de una sola pasada.
    Private ReadOnly _cajasMovidas As New Dictionary(Of Long, Long)

    Private ReadOnly ConservanValoresDelSitio As New HashSet(Of String)(
        {"cat_cajas", "sis_usuarios"}, StringComparer.OrdinalIgnoreCase)

    Public Property AlRenumerarCajas As Action(Of IReadOnlyDictionary(Of Long, Long))

    Public ReadOnly Property Pospuesto As Boolean
        Get
            Return _pospuesto
        End Get
    End Property

    Public Sub IniciarBajada()
        _pospuesto = False
        _cajasMovidas.Clear()
    End Sub

    Public Sub ConfirmarBajada()
        ' With no handler, the moves are kept until IniciarBajada clears them.
        If _cajasMovidas.Count = 0 OrElse AlRenumerarCajas Is Nothing Then Return
        ' The handler gets its own copy. The list is cleared before the call, so a handler that
        ' throws does not leave these moves for the next confirmation.
        Dim movidas = New Dictionary(Of Long, Long)(_cajasMovidas)
        _cajasMovidas.Clear()
        AlRenumerarCajas.Invoke(movidas)
    End Sub

    Public Function HayTurnoAbierto(cn As NpgsqlConnection) As Boolean
        Using cmd As New NpgsqlCommand("SELECT to_regclass('ven_caja_sesiones') IS NOT NULL AND EXISTS (SELECT 1 FROM ven_caja_sesiones WHERE estatus = 'ABIERTA')", cn)
            Return CBool(cmd.ExecuteScalar())
        End Using
    End Function

    ' Realinea, antes de insertar las filas bajadas del central de UNA tabla, el id que el sitio ya
    ' usa para ese mismo registro: cada fila local cuya llave natural coincide con una fila central
    ' de otro id toma el id del central, y las referencias a ella se reescriben. Devuelve los ids
    ' (como texto) de las filas que deben conservar sus valores del sitio (cat_cajas y sis_usuarios).
    ' Si un turno sigue abierto no toca nada y deja el aviso.
    Friend Function Realinear(cn As NpgsqlConnection, tx As NpgsqlTransaction, t As TablaSyncDTO, ByRef aviso As String, Optional empresaDestino As Integer? = Nothing) As HashSet(Of String)
        aviso = ""
        Dim conservar As New HashSet(Of String)
        Dim iId = t.Columnas.IndexOf("id")
        ' Nothing is realigned on the central site, for tes_empresas, or when there is no id
        ' column or no rows.
        If iId < 0 OrElse t.Filas.Count = 0 OrElse Not EsSatelite(cn, tx) _
            OrElse t.Tabla.Equals("tes_empresas", StringComparison.OrdinalIgnoreCase) Then Return conservar

        ' Definiciones de llave natural cuyas columnas vienen todas en t (en el orden de atributos del indice).
        Dim llaves = LlavesNaturales(cn, tx, t.Tabla).Where(Function(lla) lla.All(Function(parte) t.Columnas.Contains(parte.col, StringComparer.OrdinalIgnoreCase))).ToList()
        If llaves.Count = 0 Then Return conservar

        ' Pares sitio->central: de cada fila central mira la version local con esa llave natural;
        ' si ese registro local tiene en el central otro id, se anota el par.
        Dim mapeo As New Dictionary(Of Long, Long)
        For Each lla In llaves
            Dim idxs = lla.Select(Function(pc) t.Columnas.FindIndex(Function(x) x.Equals(pc.col, StringComparison.OrdinalIgnoreCase))).ToList()
            Dim centralDe As New Dictionary(Of String, Long)
            For Each f In t.Filas
                Dim idCentral As Long
                ' Rows whose id is not an integer take no part in matching.
                If Not Long.TryParse(f(iId), idCentral) Then Continue For
                Dim clave As New List(Of String)
                Dim llaveNula = False
                For j = 0 To lla.Count - 1
                    Dim v = f(idxs(j))
                    ' The company column is compared as the target company, because central rows
                    ' arrive under another empresa_id. A null value is left for the COALESCE
                    ' default.
                    If v IsNot Nothing AndAlso empresaDestino IsNot Nothing AndAlso t.Columnas(idxs(j)).Equals("empresa_id", StringComparison.OrdinalIgnoreCase) Then v = empresaDestino.Value.ToString()
                    ' A null key part takes the COALESCE default, as the unique index does. If
                    ' there is no default, the row has no natural key and is skipped.
                    If v Is Nothing Then v = lla(j).val
                    If v Is Nothing Then llaveNula = True : Exit For
                    clave.Add(v)
                Next
                ' Parts are joined with ChrW(1) so that values like "a,b" cannot merge with
                ' neighbouring parts. When two central rows share a key, the later one wins.
                If Not llaveNula Then centralDe(String.Join(ChrW(1), clave)) = idCentral
            Next
            If centralDe.Count = 0 Then Continue For

            ' Key columns are read as text so they compare against the textual values in t.Filas.
            ' Both text forms must match exactly.
            Dim selP = "SELECT id::text, " & String.Join(",", lla.Select(Function(c) Comillas(c.col) & "::text")) & " FROM " & t.Tabla
            Using cmd = New NpgsqlCommand(selP, cn, tx)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        Dim clave As New List(Of String)
                        Dim llaveNula = False
                        For j = 1 To lla.Count
                            If dr.IsDBNull(j) Then
                                If lla(j - 1).val Is Nothing Then llaveNula = True : Exit For
                                clave.Add(lla(j - 1).val)
                            Else
                                clave.Add(dr.GetString(j))
                            End If
                        Next
                        If llaveNula Then Continue While
                        Dim idLocal As Long
                        If Long.TryParse(dr.GetString(0), idLocal) Then
                            Dim existFilas As Long
                            ' When a local row matches under several unique keys, the first key
                            ' that matched decides its new id.
                            If centralDe.TryGetValue(String.Join(ChrW(1), clave), existFilas) AndAlso existFilas <> idLocal AndAlso Not mapeo.ContainsKey(idLocal) Then
                                mapeo(idLocal) = existFilas
                            End If
                        End If
                    End While
                End Using
            End Using
        Next
        If mapeo.Count = 0 Then Return conservar

        ' Los movidos conservan la fila local; ningun destino central puede estar ocupado ni repetido.
        Dim refs = ReferenciasA(cn, tx, t.Tabla)
        Dim hechos As New HashSet(Of String)(SincronizacionPos.TablasHechos, StringComparer.OrdinalIgnoreCase)
        ' An open shift is checked only when the table or a table referencing it is in
        ' TablasHechos. In that case nothing moves, and Pospuesto tells the caller to retry.
        If hechos.Contains(t.Tabla) OrElse refs.Any(Function(q) hechos.Contains(q.tab)) Then
            Using c2 = New NpgsqlCommand("SELECT to_regclass('ven_caja_sesiones') IS NOT NULL AND EXISTS (SELECT 1 FROM ven_caja_sesiones WHERE estatus = 'ABIERTA')", cn, tx)
                If CBool(c2.ExecuteScalar()) Then
                    _pospuesto = True
                    aviso = t.Tabla & ": " & mapeo.Count & " fila(s) por tomar el id del central; se hace al cerrar el ultimo turno abierto."
                    Return conservar
                End If
            End Using
        End If
        ' Two site rows would both be moved onto one central id. The table is left unchanged in
        ' that case.
        If mapeo.Values.Distinct().Count() <> mapeo.Count Then aviso = t.Tabla & ": dos filas del sitio coinciden con la misma del central; no se realinea." : Return conservar

        Dim centrales As New HashSet(Of Long)(mapeo.Values)

        ' Las filas del sitio que no se moverian estorbarian si su id coincide con el de una fila
        ' central por someterse; se mueven a un id nuevo de la secuencia de la tabla.
        Dim barrer As New List(Of Long)
        ' A site row whose id equals a central target but which is not moving itself would block
        ' the move. It gets a fresh id from the sequence and is added to mapeo, so its references
        ' follow. Example: mapeo {3->7} with an unmatched row 7 becomes {3->7, 7->120}.
        Using c3 = New NpgsqlCommand("SELECT id FROM " & t.Tabla & " WHERE id = ANY(@d)", cn, tx)
            c3.Parameters.AddWithValue("@d", centrales.ToArray())
            Using dr3 = c3.ExecuteReader()
                While dr3.Read()
                    Dim id = Convert.ToInt64(dr3.GetValue(0))
                    If Not mapeo.ContainsKey(id) Then barrer.Add(id)
                End While
            End Using
        End Using
        If barrer.Count > 0 Then
            Dim seq As String = Nothing
            ' pg_get_serial_sequence returns NULL when no sequence is owned by id. In that case
            ' the blocking row cannot be moved aside.
            Using c4 = New NpgsqlCommand("SELECT pg_get_serial_sequence(@t, 'id')", cn, tx)
                c4.Parameters.AddWithValue("@t", t.Tabla)
                Dim r = c4.ExecuteScalar()
                If r IsNot Nothing AndAlso Not IsDBNull(r) Then seq = CStr(r)
            End Using
            If seq Is Nothing Then
                aviso = t.Tabla & ": un id del central esta ocupado y la tabla no tiene secuencia para moverlo; no se realinea."
                Return conservar
            End If
            For Each s In barrer
                Using c4 = New NpgsqlCommand("SELECT nextval(@s)", cn, tx)
                    c4.Parameters.AddWithValue("@s", seq)
                    mapeo(s) = Convert.ToInt64(c4.ExecuteScalar())
                End Using
            Next
        End If

        Dim tieneVersion As Boolean
        Using c = New NpgsqlCommand("SELECT to_regclass('sync_version_seq') IS NOT NULL", cn, tx)
            tieneVersion = CBool(c.ExecuteScalar())
        End Using

        ' With replica, ordinary triggers and foreign key checks do not fire, so rows and
        ' references can be rewritten in any order. SET LOCAL lasts only until the transaction
        ' ends.
        Ejecutar(cn, tx, "SET LOCAL session_replication_role = replica")
        Try
            ' The method runs once per table in the same transaction. The temp table therefore
            ' survives earlier calls until commit and must be emptied before use.
            Ejecutar(cn, tx, "CREATE TEMP TABLE IF NOT EXISTS _realinear (viejo bigint PRIMARY KEY, nuevo bigint NOT NULL) ON COMMIT DROP")
            Ejecutar(cn, tx, "TRUNCATE _realinear")
            For Each par In mapeo
                Using cmd = New NpgsqlCommand("INSERT INTO _realinear VALUES (@v, @n)", cn, tx)
                    cmd.Parameters.AddWithValue("@v", par.Key)
                    cmd.Parameters.AddWithValue("@n", par.Value)
                    cmd.ExecuteNonQuery()
                End Using
            Next
            ' Every moved row first goes to the negative of its old id, so no row lands on an id
            ' another row still holds. With 3->7 and 7->120, row 3 would otherwise collide with
            ' row 7. This assumes the stored ids are positive.
            Ejecutar(cn, tx, "UPDATE " & t.Tabla & " x SET id = -m.viejo FROM _realinear m WHERE x.id = m.viejo")
            Ejecutar(cn, tx, "UPDATE " & t.Tabla & " x SET id = m.nuevo FROM _realinear m WHERE x.id = -m.viejo")

            ' Cada referencia pasa al id nuevo de la fila movida; se escribe primero en negativo
            ' para no confundirla con otro id viejo y luego se vuelve positiva. Se marca
            ' sync_version donde la tabla la tiene.
            Dim refsMovidas As Long = 0
            For Each ren In refs
                ' sync_version is bumped only in fact tables that have that column and only when
                ' the sequence exists.
                Dim versionR = If(tieneVersion AndAlso hechos.Contains(ren.tab) AndAlso TieneColumna(cn, tx, ren.tab, "sync_version"), _
                    ", sync_version = nextval('sync_version_seq')", "")
                Using cmd1 = New NpgsqlCommand("UPDATE " & Comillas(ren.tab) & " x SET " & Comillas(ren.col) & " = -m.nuevo" & versionR & " FROM _realinear m WHERE x." & Comillas(ren.col) & " = m.viejo", cn, tx)
                    ' Rewriting references in large tables may exceed the default command timeout,
                    ' so this allows 600 seconds.
                    cmd1.CommandTimeout = 600
                    refsMovidas += cmd1.ExecuteNonQuery()
                End Using
                Using cmd2 = New NpgsqlCommand("UPDATE " & Comillas(ren.tab) & " SET " & Comillas(ren.col) & " = -" & Comillas(ren.col) & " WHERE " & Comillas(ren.col) & " < 0", cn, tx)
                    cmd2.CommandTimeout = 600
                    cmd2.ExecuteNonQuery()
                End Using
            Next
            Ejecutar(cn, tx, "SET LOCAL session_replication_role = origin")

            If t.Tabla.Equals("cat_cajas", StringComparison.OrdinalIgnoreCase) Then
                For Each par In mapeo
                    _cajasMovidas(par.Key) = par.Value
                Next
            End If

            If ConservanValoresDelSitio.Contains(t.Tabla) Then
                For Each par In mapeo
                    ' Rows moved aside to a sequence id are skipped, because only rows that took a
                    ' central id keep their site values. The ids are returned as text.
                    If centrales.Contains(par.Value) Then conservar.Add(par.Value.ToString())
                Next
            End If
            ' Only the first 12 pairs are listed, to keep the message short.
            aviso = t.Tabla & ": " & mapeo.Count & " fila(s) tomaron el id del central (" & String.Join(", ", mapeo.Take(12).Select(Function(p) p.Key & "->" & p.Value)) & If(mapeo.Count > 12, ", ...", "") & "); " & refsMovidas & " referencia(s) reescritas."
        Catch
            ' After a failed statement the transaction is aborted and this SET fails too. That
            ' failure is swallowed so the original exception is the one rethrown.
            Try : Ejecutar(cn, tx, "SET LOCAL session_replication_role = origin") : Catch : End Try
            Throw
        End Try
        Return conservar
    End Function

    ' ¿El sitio activo es satelite? El central no se renumera.
    Private Function EsSatelite(cn As NpgsqlConnection, tx As NpgsqlTransaction) As Boolean
        Using cmd = New NpgsqlCommand("SELECT to_regclass('sync_sitios') IS NOT NULL AND EXISTS (SELECT 1 FROM sync_sitios WHERE es_local AND NOT es_central)", cn, tx)
            Return CBool(cmd.ExecuteScalar())
        End Using
    End Function

    ' Columnas de cada indice unico de la tabla (llave natural), en el orden de sus atributos,
    ' con el valor por defecto como val si la parte es un COALESCE.
    Private Function LlavesNaturales(cn As NpgsqlConnection, tx As NpgsqlTransaction, tabla As String) As List(Of List(Of (col As String, val As String)))
        Dim llaves As New List(Of List(Of (col As String, val As String)))
        ' Each key column is read as its own expression. INCLUDE columns, partial indexes and the
        ' primary key are excluded.
        Dim sql = "SELECT array_agg(pg_get_indexdef(i.indexrelid, k.ord::int, true) ORDER BY k.ord)
               FROM pg_index i
               CROSS JOIN LATERAL generate_series(1, i.indnkeyatts) AS k(ord)
              WHERE i.indrelid = to_regclass(@t) AND i.indisunique AND NOT i.indisprimary AND i.indpred IS NULL
              GROUP BY i.indexrelid"
        Using cmd = New NpgsqlCommand(sql, cn, tx)
            cmd.Parameters.AddWithValue("@t", tabla)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    Dim llave As New List(Of (col As String, val As String))
                    Dim ok = True
                    For Each parte As String In CType(dr.GetValue(0), String())
                        Dim p = LeerParteDeLlave(parte)
                        If p.col Is Nothing Then ok = False : Exit For
                        llave.Add(p)
                    Next
                    ' Keys that include uid are not used for matching.
                    If ok AndAlso Not llave.Any(Function(c) c.col.Equals("uid", StringComparison.OrdinalIgnoreCase)) Then llaves.Add(llave)
                End While
            End Using
        End Using
        Return llaves
    End Function

    Friend Function LeerParteDeLlave(parte As String) As (col As String, val As String)
        Dim p = parte.Trim()
        ' Columna simple: nombre en minusculas u "Mayusculas".
        Dim m = System.Text.RegularExpressions.Regex.Match(p, "^""?([A-Za-z_][A-Za-z0-9_]*)""?$")
        If m.Success Then Return (m.Groups(1).Value, Nothing)
        ' Llave por COALESCE: "COALESCE(col, valor)".
        m = System.Text.RegularExpressions.Regex.Match(p, "^COALESCE\(""?([A-Za-z_][A-Za-z0-9_]*)""?,\s*(.+)\)$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        If Not m.Success Then Return (Nothing, Nothing)
        ' A trailing cast is removed outside and inside the parentheses, then quotes. Example: "('N'::character
        ' varying)" becomes "N". A default that is not a literal gives no key.
        Dim val = System.Text.RegularExpressions.Regex.Replace(m.Groups(2).Value.Trim(), "::[A-Za-z _\[\]]+$", "")
        If val.StartsWith("(") AndAlso val.EndsWith(")") Then val = val.Substring(1, val.Length - 2)
        val = System.Text.RegularExpressions.Regex.Replace(val.Trim(), "::[A-Za-z _\[\]]+$", "")
        If val.StartsWith("'") AndAlso val.EndsWith("'") AndAlso val.Length >= 2 Then
            val = val.Substring(1, val.Length - 2).Replace("''", "'")
        ElseIf Not System.Text.RegularExpressions.Regex.IsMatch(val, "^-?[0-9]+(\.[0-9]+)?$") Then
            Return (Nothing, Nothing)
        End If
        Return (m.Groups(1).Value, val)
    End Function

    ' =============== RENUMERACION ===============
    ' Columnas que apuntan a la tabla: (tabla, columna). Las declaradas por llave foranea y
    ' tambien las de otras tablas del esquema, sin constraint, con el mismo nombre y tipo entero.
    Private Function ReferenciasA(cn As NpgsqlConnection, tx As NpgsqlTransaction, tabla As String) As List(Of (tab As String, col As String))
        Dim refs As New List(Of (String, String))
        ' Only single-column foreign keys are counted. Same-named integer columns in other base
        ' tables of the same schema are also treated as references, even without a constraint.
        Dim sql = "WITH destino AS (SELECT to_regclass(@t) AS oid),
                  fk AS (
                    SELECT c.conrelid, a.attname::text AS col
                      FROM pg_constraint c JOIN pg_attribute a ON a.attrelid = c.conrelid AND a.attnum = c.conkey[1]
                     WHERE c.contype = 'f' AND c.confrelid = (SELECT oid FROM destino) AND array_length(c.conkey, 1) = 1)
             SELECT DISTINCT cl.relname::text, x.col FROM (
                 SELECT conrelid, col FROM fk
                 UNION
                 SELECT cl2.oid, col.column_name::text
                   FROM information_schema.columns col
                   JOIN pg_class cl2 ON cl2.relname = col.table_name
                                    AND cl2.relnamespace = (SELECT relnamespace FROM pg_class WHERE oid = (SELECT oid FROM destino))
                   JOIN information_schema.tables tb ON tb.table_schema = col.table_schema AND tb.table_name = col.table_name AND tb.table_type = 'BASE TABLE'
                  WHERE col.table_schema = (SELECT relnamespace::regnamespace::text FROM pg_class WHERE oid = (SELECT oid FROM destino))
                    AND col.column_name IN (SELECT col FROM fk)
                    AND col.data_type IN ('integer', 'bigint', 'smallint')
                    AND cl2.oid <> (SELECT oid FROM destino)
             ) x JOIN pg_class cl ON cl.oid = x.conrelid"
        Using cmd = New NpgsqlCommand(sql, cn, tx)
            cmd.Parameters.AddWithValue("@t", tabla)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    refs.Add((dr.GetString(0), dr.GetString(1)))
                End While
            End Using
        End Using
        Return refs
    End Function

    ' ¿La tabla tiene esa columna? Filtra sync_version en la renumeracion: si la tabla no la trae,
    ' asignarla haria fallar la reescritura de las referencias.
    Private Function TieneColumna(cn As NpgsqlConnection, tx As NpgsqlTransaction, tabla As String, columna As String) As Boolean
        Using cmd = New NpgsqlCommand("SELECT EXISTS (SELECT 1 FROM pg_attribute WHERE attrelid = to_regclass(@t) AND attname = @c AND NOT attisdropped)", cn, tx)
            cmd.Parameters.AddWithValue("@t", tabla)
            cmd.Parameters.AddWithValue("@c", columna)
            Return CBool(cmd.ExecuteScalar())
        End Using
    End Function

    Private Sub Ejecutar(cn As NpgsqlConnection, tx As NpgsqlTransaction, sql As String)
        Using cmd = New NpgsqlCommand(sql, cn, tx)
            cmd.ExecuteNonQuery()
        End Using
    End Sub
    Private Function Comillas(s As String) As String
        ' Embedded double quotes are doubled, so the name stays one quoted identifier.
        Return """" & s.Replace("""", """""") & """"
    End Function
End Module
