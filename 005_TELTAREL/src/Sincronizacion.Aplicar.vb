Imports Npgsql

Partial Public Module SincronizacionPos

    Private Function AplicarTabla(cn As NpgsqlConnection, tx As NpgsqlTransaction, t As TablaSyncDTO, modo As ModoAplicacion, Optional idsAplicados As List(Of Long) = Nothing, Optional empresaDestino As Integer? = Nothing, Optional equivalencias As Dictionary(Of String, Dictionary(Of String, String)) = Nothing, Optional sucursalGana As Boolean = False) As Integer
        ' An empty batch returns before any catalog query or schema check.
        If t.Filas.Count = 0 Then Return 0
        If Not EsTablaDeLaEmpresa(cn, tx, t.Tabla) Then Return 0

        ' Columnas que de verdad existen en esta base (ni mas ni menos).
        Dim tipos As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' to_regclass follows the search_path. If the table is not visible, the schema subquery is
        ' null, nothing is returned, and the throw below fires. Limiting to that schema avoids
        ' mixing in columns from a same-named table elsewhere.
        Using cm As New NpgsqlCommand(
            "SELECT column_name, udt_name FROM information_schema.columns
             WHERE table_name=@t
               AND table_schema = (SELECT relnamespace::regnamespace::text FROM pg_class WHERE oid = to_regclass(@t))", cn, tx)
            cm.Parameters.AddWithValue("@t", t.Tabla)
            Using rd = cm.ExecuteReader()
                While rd.Read() : tipos(rd.GetString(0)) = rd.GetString(1) : End While
            End Using
        End Using
        If tipos.Count = 0 Then Throw New InvalidOperationException($"La tabla {t.Tabla} no existe en esta base.")

        ' Índices de columna (uno por columna del manifiesto) que existan en el destino.
        Dim idx = Enumerable.Range(0, t.Columnas.Count).Where(Function(i) tipos.ContainsKey(t.Columnas(i))).ToList()
        ' Las copias espejo del catálogo nunca se suben al satélite.
        If modo = ModoAplicacion.Catalogo Then idx = idx.Where(Function(i) Not NoViajaAlSatelite(t.Tabla, t.Columnas(i))).ToList()
        If idx.Count = 0 Then Return 0

        ' En modo catálogo las filas se realinean por su llave natural; las filas
        ' realineadas no se vuelven a insertar.
        Dim realineados As New HashSet(Of String)
        If modo = ModoAplicacion.Catalogo Then
            Dim faltante As String = Nothing
            ' faltante is filled by Realinear. The log entry is OK when at least one row was
            ' realigned and AVISO otherwise.
            realineados = SincronizacionRealineacion.Realinear(cn, tx, t, faltante, empresaDestino)
            If Not String.IsNullOrEmpty(faltante) Then
                Using cb As New NpgsqlCommand("INSERT INTO sync_bitacora (sitio_id,operacion,fecha_fin,registros,estado,detalle)
                     VALUES ((SELECT id FROM sync_sitios WHERE es_local LIMIT 1),'REALINEAR',CURRENT_TIMESTAMP,@r,@e,@d)", cn, tx)
                    cb.Parameters.AddWithValue("@r", realineados.Count)
                    cb.Parameters.AddWithValue("@e", If(realineados.Count > 0, "OK", "AVISO"))
                    cb.Parameters.AddWithValue("@d", faltante)
                    cb.ExecuteNonQuery()
                End Using
            End If
        End If

        ' Columnas efectivas y expresion-valor por parametro.
        Dim cols = idx.Select(Function(i) t.Columnas(i)).ToList()
        Dim exprs As New List(Of String)
        For k = 0 To idx.Count - 1
            Dim udt = tipos(t.Columnas(idx(k)))
            exprs.Add(ExpresionValor("@p" & k, udt))
        Next

        ' ON CONFLICT segun el modo.
        ' Transacción: por uid se ignora el reenvío, o se actualiza si trae una sync_version mayor.
        ' Catálogo: por llave primaria se actualiza; sin llave primaria se ignora.
        Dim conflicto As String
        If modo = ModoAplicacion.Transaccion Then
            ' ON CONFLICT (uid) needs uid both in the destination and in the manifest. Otherwise
            ' any conflict is ignored.
            conflicto = If(tipos.ContainsKey("uid") AndAlso t.Columnas.Contains("uid"),
                " ON CONFLICT (uid) DO NOTHING", " ON CONFLICT DO NOTHING")
            If tipos.ContainsKey("uid") AndAlso t.Columnas.Contains("uid") AndAlso tipos.ContainsKey("sync_version") AndAlso t.Columnas.Contains("sync_version") Then
                ' id and uid are never overwritten, so the local id survives an update.
                Dim updCols = idx.Select(Function(i) t.Columnas(i)).Where(Function(c) Not c.Equals("id", StringComparison.OrdinalIgnoreCase) AndAlso Not c.Equals("uid", StringComparison.OrdinalIgnoreCase)).Select(Function(c) $"{Comillas(c)}=EXCLUDED.{Comillas(c)}").ToList()
                ' When the WHERE is false, the conflicting row is left as is and the count is 0. A
                ' null version counts as -1. Existing null vs incoming 0 updates, but both null
                ' does not.
                If updCols.Count > 0 Then conflicto = " ON CONFLICT (uid) DO UPDATE SET " & String.Join(",", updCols) & " WHERE COALESCE(" & Comillas(t.Tabla) & ".sync_version, -1) < COALESCE(EXCLUDED.sync_version, -1)"
            End If
        Else
            Dim pk = LlavePrimaria(cn, tx, t.Tabla)
            If pk.Count = 0 Then
                conflicto = " ON CONFLICT DO NOTHING"
            Else
                Dim updCols = idx.Select(Function(i) t.Columnas(i)).Where(Function(c) Not pk.Contains(c, StringComparer.OrdinalIgnoreCase)).Select(Function(c) $"{Comillas(c)}=EXCLUDED.{Comillas(c)}").ToList()
                ' When every sent column is part of the key there is nothing to update.
                If updCols.Count = 0 Then
                    conflicto = " ON CONFLICT (" & String.Join(",", pk.Select(AddressOf Comillas)) & ") DO NOTHING"
                Else
                    conflicto = " ON CONFLICT (" & String.Join(",", pk.Select(AddressOf Comillas)) & ") DO UPDATE SET " & String.Join(",", updCols)
                    ' "La sucursal gana": si la fila ya existe, solo la reemplaza una
                    ' versión MÁS reciente (por updated_at, o created_at si no hay).
                    If sucursalGana AndAlso updCols.Count > 0 AndAlso TablasPrecioPorLlave.Contains(t.Tabla) AndAlso
                       tipos.ContainsKey("created_at") AndAlso tipos.ContainsKey("updated_at") AndAlso
                       t.Columnas.Contains("created_at") AndAlso t.Columnas.Contains("updated_at") Then
                        ' If both timestamps are null on either side, the comparison is null and
                        ' the branch row is kept. Equal timestamps also keep it.
                        conflicto &= " WHERE COALESCE(" & Comillas(t.Tabla) & ".updated_at, " & Comillas(t.Tabla) & ".created_at) < COALESCE(EXCLUDED.updated_at, EXCLUDED.created_at)"
                    End If
                End If
            End If
        End If

        Dim insertSql = $"INSERT INTO {t.Tabla} ({String.Join(",", cols)}) VALUES ({String.Join(",", exprs)}){conflicto}"
        Dim total As Integer = 0
        Dim iId As Integer = t.Columnas.IndexOf("id")
        Dim setEmpresa As Boolean = empresaDestino.HasValue AndAlso t.Tabla.Equals("tes_empresas", StringComparison.OrdinalIgnoreCase)
        ' Traduccion FK por columna de esta tabla (solo catalogo, con equivalencias activas).
        Dim mapaPorCol As New Dictionary(Of Integer, Dictionary(Of String, String))
        If modo = ModoAplicacion.Catalogo AndAlso equivalencias IsNot Nothing Then
            For Each fk In LlavesForaneasSimples(cn, tx, t.Tabla)
                ' ci is a position within idx, the same k used for the @p parameters. It is not a
                ' manifest index.
                Dim ci = idx.FindIndex(Function(i) t.Columnas(i).Equals(fk.Item1, StringComparison.OrdinalIgnoreCase))
                If ci >= 0 Then
                    ' The same dictionary object is shared with equivalencias. Equivalences
                    ' recorded for that parent table in earlier tables' passes are visible here,
                    ' so parents must be applied before their children.
                    If Not equivalencias.ContainsKey(fk.Item2) Then equivalencias(fk.Item2) = New Dictionary(Of String, String)
                    mapaPorCol(ci) = equivalencias(fk.Item2)
                End If
            Next
        End If
        ' The array is overwritten in full for every row, so after an error it holds only the
        ' failing row's values.
        Dim aplicados(idx.Count - 1) As String
        ' "La sucursal gana": identifica las filas de rango que la sucursal ya posee y
        ' NO se sobrescriben por la versión traída (se conserva la de la sucursal).
        ' Solo aplica al bajar el catálogo a la sucursal.
        Dim consePorSucursal As HashSet(Of Integer) = Nothing
        If sucursalGana AndAlso modo = ModoAplicacion.Catalogo AndAlso
           t.Tabla.Equals("cat_articulo_precios_rango", StringComparison.OrdinalIgnoreCase) Then
            consePorSucursal = FilasDeRangoQueConservaLaSucursal(cn, tx, t)
        End If
        Dim fila_i As Integer = -1
        Dim iUid As Integer = t.Columnas.IndexOf("uid")
        Using cm As New NpgsqlCommand(insertSql, cn, tx)
            ' Every parameter is sent as text, and the casts in ExpresionValor convert it in SQL.
            ' The command is prepared once and reused for every row.
            For k = 0 To idx.Count - 1 : cm.Parameters.Add("@p" & k, NpgsqlTypes.NpgsqlDbType.Text) : Next
            cm.Prepare()
            For Each fila In t.Filas
                fila_i += 1
                ' "La sucursal gana": no se sobrescribe una fila de rango que la sucursal
                ' ya tiene; se conserva la de la sucursal.
                If consePorSucursal IsNot Nothing AndAlso consePorSucursal.Contains(fila_i) Then Continue For
                ' Fila ya realineada por su llave natural: no se vuelve a insertar.
                If realineados.Count > 0 AndAlso iId >= 0 AndAlso fila(iId) IsNot Nothing AndAlso realineados.Contains(fila(iId)) Then Continue For
                For k = 0 To idx.Count - 1
                    Dim valor = fila(idx(k))
                    If empresaDestino.HasValue Then
                        Dim cn2 = t.Columnas(idx(k))
                        If cn2.Equals("empresa_id", StringComparison.OrdinalIgnoreCase) Then
                            ' A null empresa_id stays null. Only non-null values are forced to the
                            ' destination company.
                            If valor IsNot Nothing Then valor = empresaDestino.Value.ToString()
                        ElseIf setEmpresa AndAlso cn2.Equals("id", StringComparison.OrdinalIgnoreCase) Then
                            ' In tes_empresas the row's own id becomes the destination company id.
                            valor = empresaDestino.Value.ToString()
                        End If
                    End If
                    Dim mapa As Dictionary(Of String, String) = Nothing, nuevoV As String = Nothing
                    ' FK translation runs after the company substitution. The map is keyed by the
                    ' value's text form.
                    If valor IsNot Nothing AndAlso mapaPorCol IsNot Nothing AndAlso mapaPorCol.TryGetValue(k, mapa) AndAlso mapa.TryGetValue(valor, nuevoV) Then valor = nuevoV
                    aplicados(k) = valor
                    cm.Parameters("@p" & k).Value = If(valor IsNot Nothing, CObj(valor), DBNull.Value)
                Next
                ' En catálogo cada fila va en su propio savepoint: una llave única
                ' repetida no debe abortar la transacción entera; esa fila se omite
                ' y el resto sigue su ciclo.
                Dim usaSavepoint As Boolean = (modo = ModoAplicacion.Catalogo)
                ' After an error PostgreSQL rejects every later statement in the transaction until
                ' a rollback. The savepoint limits that to this row. In transaction mode there is
                ' no savepoint, so any unique violation ends up thrown.
                If usaSavepoint Then
                    Using cs As New NpgsqlCommand("SAVEPOINT ap", cn, tx) : cs.ExecuteNonQuery() : End Using
                End If
                Try
                    Dim soloNueva As Boolean = False
                    ' The existence check has to run before the insert. The insert's row count
                    ' cannot tell a new row from an update: when the incoming sync_version is
                    ' higher, DO UPDATE also returns 1, and without this check the balance would
                    ' be applied twice.
                    If modo = ModoAplicacion.Transaccion AndAlso iUid >= 0 AndAlso
                       String.Equals(t.Tabla, "tes_movimientos_tesoreria", StringComparison.OrdinalIgnoreCase) Then
                        Using selNuevo As New NpgsqlCommand("SELECT 1 FROM tes_movimientos_tesoreria WHERE uid::text = @u", cn, tx)
                            selNuevo.Parameters.AddWithValue("@u", If(fila(iUid), ""))
                            soloNueva = (selNuevo.ExecuteScalar() Is Nothing)
                        End Using
                    End If
                    Dim r = cm.ExecuteNonQuery()
                    ' El saldo del repositorio se ajusta solo cuando el movimiento es
                    ' nuevo aquí (INSERT con éxito); nunca al reenviarse.
                    If soloNueva AndAlso r > 0 Then
                        ' set_config with true lasts only until the current transaction ends. The
                        ' UPDATE reads importe and naturaleza from the row just inserted, so it
                        ' must follow ExecuteNonQuery. Example: INGRESO 150 adds 150 to
                        ' saldo_actual, and any other naturaleza subtracts 150.
                        Using upSaldo As New NpgsqlCommand(
                            "SELECT set_config('teltarel.origen', 'REPLICA', true);
                             UPDATE tes_repositorios_financieros r
                                SET saldo_actual = r.saldo_actual + CASE WHEN m.naturaleza = 'INGRESO' THEN m.importe ELSE -m.importe END
                               FROM tes_movimientos_tesoreria m
                              WHERE m.uid::text = @u AND r.id = m.repositorio_id", cn, tx)
                            upSaldo.Parameters.AddWithValue("@u", fila(iUid))
                            upSaldo.ExecuteNonQuery()
                        End Using
                    End If
                    total += r
                    Dim idAp As Long
                    ' Only rows the database actually inserted or updated, and whose id parses as
                    ' Long, are reported.
                    If r > 0 AndAlso idsAplicados IsNot Nothing AndAlso iId >= 0 AndAlso Long.TryParse(fila(iId), idAp) Then idsAplicados.Add(idAp)
                    If usaSavepoint Then
                        Using ce As New NpgsqlCommand("RELEASE SAVEPOINT ap", cn, tx) : ce.ExecuteNonQuery() : End Using
                    End If
                Catch ex As PostgresException When ex.SqlState = "23505"
                    Dim con As String = If(ex.ConstraintName, "")
                    ' A uid collision is recognised only by the constraint name containing "uid".
                    Dim esUid As Boolean = con.IndexOf("uid", StringComparison.OrdinalIgnoreCase) >= 0
                    If usaSavepoint Then
                        Using cr As New NpgsqlCommand("ROLLBACK TO SAVEPOINT ap", cn, tx) : cr.ExecuteNonQuery() : End Using
                    End If
                    If modo = ModoAplicacion.Catalogo AndAlso Not esUid Then
                        ' Catálogo: otro id global que choca en una única (folio/serie/clave).
                        ' La central se queda con la suya; se guarda la equivalencia para
                        ' cruzar la FK de los hijos y se omite la fila del satélite.
                        If equivalencias IsNot Nothing AndAlso iId >= 0 AndAlso fila(iId) IsNot Nothing Then
                            ' This runs after ROLLBACK TO SAVEPOINT ap, so the transaction is
                            ' usable again. aplicados holds the values actually sent, after the
                            ' empresa and FK substitution, so the key lookup uses the same values
                            ' that collided.
                            Dim idCentral = IdLocalPorLlave(cn, tx, t.Tabla, con, cols, aplicados)
                            If idCentral IsNot Nothing AndAlso idCentral <> fila(iId) Then
                                If Not equivalencias.ContainsKey(t.Tabla) Then equivalencias(t.Tabla) = New Dictionary(Of String, String)
                                equivalencias(t.Tabla)(fila(iId)) = idCentral
                            End If
                        End If
                        Continue For
                    End If
                    Dim filaId = If(iId >= 0, fila(iId), "?")
                    ' An empty constraint name also falls into the primary key branch.
                    If con <> "" AndAlso Not con.EndsWith("_pkey", StringComparison.OrdinalIgnoreCase) Then
                        ' Llave única compuesta repetida: el registro del satélite lleva
                        ' una llave natural (folio, serie, nomenclatura, clave) que en la
                        ' central ya la usa otra fila. Suele ser el mismo registro con id
                        ' distinto (espejo no gestionado) o un folio reiniciado a mano.
                        Throw New InvalidOperationException(
                            $"Llave unica repetida en {t.Tabla} ({con}): la fila con id {filaId} trae una llave natural (folio/serie/clave) que otra fila del destino ya ocupa. Revisa si es un espejo o un duplicado del mismo documento. ({ex.Message})", ex)
                    Else
                        ' Colisión de llave primaria: este sitio se reinstaló reusando un
                        ' bloque de ids que ya había usado con datos distintos. Es un tema
                        ' de operación, no de código.
                        Throw New InvalidOperationException(
                            $"Colision de id en {t.Tabla}: el destino ya tiene el id {filaId} con otro identificador global. Casi siempre significa que este sitio se reinstalo reusando un bloque que ya se habia usado. Dale un bloque distinto o limpia en el central lo que subio la instalacion anterior. ({ex.Message})", ex)
                    End If
                End Try
            Next
        End Using
        Return total
    End Function

    ''' <summary>En las tablas de rango ("la sucursal gana"), identifica las filas del lote
    ''' cuya identidad (articulo_id, lista_precio_id, sucursal_id) ya existe aquí con un id
    ''' local DISTINTO. Si la versión traída es MÁS reciente, se borran las filas locales y
    ''' entra la traída; si no, se conserva la de la sucursal.
    ''' Devuelve las filas del lote que NO se deben insertar/actualizar.</summary>
    Private Function FilasDeRangoQueConservaLaSucursal(cn As NpgsqlConnection, tx As NpgsqlTransaction, t As TablaSyncDTO) As HashSet(Of Integer)
        Dim consePorLocal As New HashSet(Of Integer)
        Dim iId = t.Columnas.IndexOf("id"), iArt = t.Columnas.IndexOf("articulo_id")
        Dim iLista = t.Columnas.IndexOf("lista_precio_id"), iSuc = t.Columnas.IndexOf("sucursal_id")
        Dim iCreated = t.Columnas.IndexOf("created_at"), iUpdated = t.Columnas.IndexOf("updated_at")
        ' sucursal_id and updated_at are optional. Without the other columns nothing is kept and
        ' every row follows the normal flow.
        If iId < 0 OrElse iArt < 0 OrElse iLista < 0 OrElse iCreated < 0 Then Return consePorLocal
        ' Agrupa por la identidad de llave natural (las filas del lote).
        Dim grupos As New Dictionary(Of String, List(Of Integer))
        For i = 0 To t.Filas.Count - 1
            Dim f = t.Filas(i)
            If f(iArt) Is Nothing OrElse f(iLista) Is Nothing Then Continue For
            ' Example: articulo 12, lista 3 and null sucursal give "12|3|".
            Dim clave = f(iArt) & "|" & f(iLista) & "|" & If(iSuc >= 0 AndAlso f(iSuc) IsNot Nothing, f(iSuc), "")
            If Not grupos.ContainsKey(clave) Then grupos(clave) = New List(Of Integer)
            grupos(clave).Add(i)
        Next
        Dim dtFmt = Globalization.CultureInfo.InvariantCulture
        For Each g In grupos
            Dim idxs = g.Value, f0 = t.Filas(idxs(0))
            ' Marca temporal de actualización del lote (lo más reciente de los suyos).
            Dim maxRemoto As DateTime = DateTime.MinValue, okFecha As Boolean = True
            Dim idsLote As New HashSet(Of Long)
            For Each ia In idxs
                Dim fa = t.Filas(ia)
                Dim lid As Long
                If Long.TryParse(fa(iId), lid) Then idsLote.Add(lid)
                Dim ts = If(iUpdated >= 0 AndAlso fa(iUpdated) IsNot Nothing, fa(iUpdated), fa(iCreated))
                Dim d As DateTime
                ' One unparseable or missing timestamp makes the whole group follow the normal
                ' flow.
                If ts Is Nothing OrElse Not DateTime.TryParse(ts, dtFmt, Globalization.DateTimeStyles.None, d) Then
                    okFecha = False : Exit For
                End If
                If d > maxRemoto Then maxRemoto = d
            Next
            If Not okFecha Then Continue For
            ' ¿Ya hay una fila de esta identidad aquí con un id local distinto?
            Dim idsLocales As New List(Of Long), maxLocal As DateTime = DateTime.MinValue
            Using sel As New NpgsqlCommand(
                "SELECT id, COALESCE(updated_at, created_at) FROM cat_articulo_precios_rango
                  WHERE articulo_id = @a::int AND lista_precio_id = @l::int
                    AND sucursal_id IS NOT DISTINCT FROM @s::int", cn, tx)
                sel.Parameters.AddWithValue("@a", f0(iArt))
                sel.Parameters.AddWithValue("@l", f0(iLista))
                sel.Parameters.Add("@s", NpgsqlTypes.NpgsqlDbType.Text).Value = If(iSuc >= 0 AndAlso f0(iSuc) IsNot Nothing, CType(f0(iSuc), Object), DBNull.Value)
                Using rd = sel.ExecuteReader()
                    While rd.Read()
                        Dim lid = rd.GetInt64(0)
                        ' Ids present in the batch are the same rows and are left to ON CONFLICT.
                        ' Their dates still count toward maxLocal.
                        If Not idsLote.Contains(lid) Then idsLocales.Add(lid)
                        If Not rd.IsDBNull(1) AndAlso rd.GetDateTime(1) > maxLocal Then maxLocal = rd.GetDateTime(1)
                    End While
                End Using
            End Using
            If idsLocales.Count = 0 Then Continue For   ' no hay empate por identidad: flujo normal
            ' The comparison is strict, so a tie keeps the branch row. If every local timestamp is
            ' null, maxLocal stays at MinValue and the incoming rows win.
            If maxRemoto > maxLocal Then
                ' El traído es más nuevo y gana: retira lo de la sucursal.
                Using d1 = New NpgsqlCommand("DELETE FROM cat_articulo_precios_rango WHERE id = ANY(@ids)", cn, tx)
                    d1.Parameters.AddWithValue("@ids", idsLocales.ToArray())
                    d1.ExecuteNonQuery()
                End Using
            Else
                ' Empate (mismo dato) o la sucursal es más nueva: conserva la de la sucursal
                ' (el traído se descarta).
                For Each ia In idxs : consePorLocal.Add(ia) : Next
            End If
        Next
        Return consePorLocal
    End Function

    ''' <summary>Expresion SQL que convierte el parametro al tipo de destino
    ''' (udt_name de information_schema). Los arrays (_int4, _text...) se castean
    ''' a su tipo de arreglo.</summary>
    Private Function ExpresionValor(parametro As String, udt As String) As String
        ' bytea arrives as hex text and is decoded rather than cast.
        If udt = "bytea" Then Return $"decode({parametro},'hex')"   ' bytea llega en hex
        Dim tipo = udt
        ' Example: "_int4" becomes "int4[]".
        If tipo.StartsWith("_") Then tipo = tipo.Substring(1) & "[]"
        Return $"{parametro}::{tipo}"
    End Function

    ''' <summary>Llaves foráneas simples de una tabla: (columna_local, tabla_padre). Son
    ''' las que se intercambian cuando la central usa otro id para la misma fila.</summary>
    Private Function LlavesForaneasSimples(cn As NpgsqlConnection, tx As NpgsqlTransaction, tabla As String) As List(Of (String, String))
        Dim fks As New List(Of (String, String))
        Using cfk As New NpgsqlCommand("SELECT a.attname::text, cf.relname::text
               FROM pg_constraint c
               JOIN pg_attribute a ON a.attrelid = c.conrelid AND a.attnum = c.conkey[1]
               JOIN pg_class cf ON cf.oid = c.confrelid
              WHERE c.contype = 'f' AND c.conrelid = to_regclass(@t) AND array_length(c.conkey, 1) = 1", cn, tx)
            cfk.Parameters.AddWithValue("@t", tabla)
            Using rr = cfk.ExecuteReader()
                While rr.Read() : fks.Add((rr.GetString(0), rr.GetString(1))) : End While
            End Using
        End Using
        Return fks
    End Function

    ''' <summary>Resuelve el id LOCAL de una fila por su llave natural (la única que
    ''' colisionó). Corre dentro de un savepoint propio para que, si por alguna rareza
    ''' no se puede resolver, la transacción siga intacta y se devuelva Nothing en vez
    ''' de abortar todo.</summary>
    Private Function IdLocalPorLlave(cn As NpgsqlConnection, tx As NpgsqlTransaction,
        tabla As String, indice As String, columnas As List(Of String), valores() As String) As String
        ' A unique violation with no constraint name cannot be resolved.
        If String.IsNullOrEmpty(indice) Then Return Nothing
        Using sp As New NpgsqlCommand("SAVEPOINT id_llave", cn, tx) : sp.ExecuteNonQuery() : End Using
        Try
            Dim res = BuscarIdLocalPorLlave(cn, tx, tabla, indice, columnas, valores)
            Using re As New NpgsqlCommand("RELEASE SAVEPOINT id_llave", cn, tx) : re.ExecuteNonQuery() : End Using
            Return res
        Catch
            Using ro As New NpgsqlCommand("ROLLBACK TO SAVEPOINT id_llave", cn, tx) : ro.ExecuteNonQuery() : End Using
            Return Nothing
        End Try
    End Function

    ''' <summary>Resuelve el id LOCAL de la fila del indice único <paramref name="indice"/>.
    ''' Lo hace igualando cada columna de la llave contra el valor de la fila del satélite.
    ''' Cuando la parte de la llave trae un valor por omisión, se compara con COALESCE.
    ''' Las partes se leen con pg_get_indexdef / pg_index.</summary>
    Private Function BuscarIdLocalPorLlave(cn As NpgsqlConnection, tx As NpgsqlTransaction,
        tabla As String, indice As String, columnas As List(Of String), valores() As String) As String
        Dim partes As New List(Of String)
        Using sd As New NpgsqlCommand(
            "SELECT pg_get_indexdef(i.indexrelid, k::int, true)
               FROM pg_index i CROSS JOIN LATERAL generate_series(1, i.indnkeyatts) AS k
              WHERE i.indexrelid = to_regclass(@i) ORDER BY k", cn, tx)
            sd.Parameters.AddWithValue("@i", indice)
            Using rd = sd.ExecuteReader()
                While rd.Read() : partes.Add(rd.GetString(0)) : End While
            End Using
        End Using
        If partes.Count = 0 Then Return Nothing
        Dim preds As New List(Of String)
        Using cm As New NpgsqlCommand() : cm.Connection = cn : cm.Transaction = tx
            For q = 0 To partes.Count - 1
                Dim parte = SincronizacionRealineacion.LeerParteDeLlave(partes(q))
                If parte.Item1 Is Nothing Then Return Nothing
                Dim idx = columnas.FindIndex(Function(c) c.Equals(parte.Item1, StringComparison.OrdinalIgnoreCase))
                If idx < 0 Then Return Nothing
                Dim v = valores(idx)
                ' A null value falls back to the key part's default. If both are null, no lookup
                ' is made.
                If v Is Nothing Then v = parte.Item2
                If v Is Nothing Then Return Nothing
                ' Columns are compared as text because the incoming values are text.
                Dim expr = Comillas(parte.Item1) & "::text"
                If parte.Item2 IsNot Nothing Then
                    cm.Parameters.AddWithValue("@n" & q, parte.Item2)
                    expr = "COALESCE(" & expr & ", @n" & q & ")"
                End If
                cm.Parameters.AddWithValue("@v" & q, v)
                preds.Add(expr & " = @v" & q)
            Next
            ' LIMIT 1 returns a single id even if the predicates match more than one row.
            cm.CommandText = "SELECT id::text FROM " & tabla & " WHERE " & String.Join(" AND ", preds) & " LIMIT 1"
            Dim r = cm.ExecuteScalar()
            Return If(r Is Nothing OrElse IsDBNull(r), Nothing, CStr(r))
        End Using
    End Function

    ''' <summary>Columnas de llave primaria de una tabla (para el modo catálogo).</summary>
    Private Function LlavePrimaria(cn As NpgsqlConnection, tx As NpgsqlTransaction, tabla As String) As List(Of String)
        Dim pk As New List(Of String)
        Using cpk As New NpgsqlCommand("SELECT a.attname FROM pg_index i
               JOIN pg_attribute a ON a.attrelid = i.indrelid AND a.attnum = ANY(i.indkey)
             WHERE i.indrelid = (@t)::regclass AND i.indisprimary", cn, tx)
            cpk.Parameters.AddWithValue("@t", tabla)
            Using rp = cpk.ExecuteReader()
                While rp.Read() : pk.Add(rp.GetString(0)) : End While
            End Using
        End Using
        Return pk
    End Function

End Module
