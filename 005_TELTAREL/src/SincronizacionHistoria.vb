Imports Npgsql

''' <summary>
''' Resguardo para la historia capturada en un satelite antes de enlazarlo con la central.
'''
''' Un satelite nuevo captura durante un tiempo filas con ids por debajo de su bloque. Al
''' enlazarlo, esas filas chocarian por llave duplicada con las de la central. Aqui se mira la
''' tabla completa del satelite: lo que quede por debajo del bloque y no exista ya en la central
''' se lleva al bloque del sitio, con ids nuevos y sus referencias ajustadas.
'''
''' Tambien se calcula el cuadre (conteo y suma de ids por tabla) entre el satelite y la central.
''' </summary>
Public Module SincronizacionHistoria

    ''' <summary>
    ''' Tope de filas por tanda cuando queda historia por subir.
    ''' </summary>
    Public Const TopeTandaHistoria As Integer = 20000

    ''' <summary>
    ''' This value serves both as the text length limit and as the command timeout in seconds.
    ''' </summary>
    Private Const LargoMaximoVerificacion As Integer = 600

    ''' <summary>
    ''' Referencias a las tablas hechas que no estan declaradas como llave foranea en el catalogo.
    ''' Al llevar las filas al bloque tambien se ajustan.
    ''' </summary>
    Private ReadOnly RefsSueltas As (String, String, String)() = {
        ("ven_documentos", "caja_sesion_id", "ven_caja_sesiones"),
        ("ven_cobros_terminal", "caja_sesion_id", "ven_caja_sesiones"),
        ("ven_tickets_abiertos", "caja_sesion_id", "ven_caja_sesiones"),
        ("ven_caja_movimientos", "movimiento_cancelado_id", "ven_caja_movimientos"),
        ("ven_documentos_detalle", "detalle_referencia_id", "ven_documentos_detalle"),
        ("cxc_documentos_aplicaciones", "documento_cargo_id", "ven_documentos"),
        ("cxc_documentos_aplicaciones", "documento_pago_id", "ven_documentos"),
        ("cxc_movimientos", "documento_id", "ven_documentos"),
        ("cxp_movimientos", "documento_id", "ven_documentos"),
        ("fis_movimientos_cfdi", "documento_id", "ven_documentos"),
        ("sis_autorizaciones", "documento_id", "ven_documentos"),
        ("sis_enlaces_pendientes", "documento_origen_id", "ven_documentos"),
        ("sis_enlaces_pendientes", "documento_destino_id", "ven_documentos"),
        ("ven_cobros_terminal", "documento_id", "ven_documentos"),
        ("ven_tickets_abiertos", "documento_id", "ven_documentos"),
        ("wha_cola", "documento_id", "ven_documentos"),
        ("wha_comprobantes", "documento_cobro_id", "ven_documentos"),
        ("log_embarques", "documento_venta_id", "ven_documentos"),
        ("log_embarques", "documento_cxp_id", "ven_documentos"),
        ("log_embarques_gastos", "documento_cxp_id", "ven_documentos"),
        ("log_ordenes_taller", "documento_cxp_id", "ven_documentos"),
        ("log_ordenes_taller", "documento_pedido_id", "ven_documentos"),
        ("log_ordenes_taller", "documento_salida_id", "ven_documentos"),
        ("maq_devoluciones", "documento_entrada_id", "ven_documentos"),
        ("maq_devoluciones", "documento_salida_id", "ven_documentos"),
        ("maq_envios", "documento_entrada_id", "ven_documentos"),
        ("maq_envios", "documento_salida_id", "ven_documentos"),
        ("maq_recepciones", "documento_consumo_id", "ven_documentos"),
        ("maq_recepciones", "documento_cxp_id", "ven_documentos"),
        ("maq_recepciones", "documento_entrada_id", "ven_documentos"),
        ("pro_ordenes_produccion", "documento_entrada_id", "ven_documentos"),
        ("pro_ordenes_produccion", "documento_salida_id", "ven_documentos")
    }

    Private Function Rango(ByVal bloqueId As Integer) As (Desde As Long, Hasta As Long)
        ' Block N covers N*100000000 up to, but not including, (N+1)*100000000. Block 3 is
        ' 300000000 to 399999999. TamanoBloque is a Long, which keeps the product from overflowing Integer.
        Dim d As Long = TamanoBloque * bloqueId
        Return (d, d + TamanoBloque)
    End Function

    Private Function Existe(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction, ByVal tabla As String, Optional ByVal columna As String = "id") As Boolean
        ' to_regclass gives NULL for an unknown table, so the answer is false rather than an
        ' error. attnum > 0 skips system columns.
        Using cmd As New NpgsqlCommand("SELECT EXISTS (SELECT 1 FROM pg_attribute WHERE attrelid = to_regclass(@t) AND attname = @c AND attnum > 0 AND NOT attisdropped)", cn, tx)
            cmd.Parameters.AddWithValue("@t", tabla)
            cmd.Parameters.AddWithValue("@c", columna)
            Return CBool(cmd.ExecuteScalar())
        End Using
    End Function

    Private Sub Ej(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction, ByVal sql As String)
        Using cmd As New NpgsqlCommand(sql, cn, tx)
            cmd.CommandTimeout = LargoMaximoVerificacion
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Que filas del satelite quedan fuera del bloque, por tabla y con sus llaves estables
    ''' (uid): todo lo que esta por debajo de bloqueId*100000000.
    ''' </summary>
    Public Function CandidatosFueraDelBloque(ByVal bloqueId As Integer) As Dictionary(Of String, List(Of String))
        Dim resultado As New Dictionary(Of String, List(Of String))
        ' Without a positive block there is nothing to move into.
        If bloqueId <= 0 Then Return resultado

        Dim r = Rango(bloqueId)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            For Each tabla As String In SincronizacionPos.TablasHechos
                If Not Existe(cn, Nothing, tabla, "uid") Then Continue For
                Dim lista As New List(Of String)
                ' Rows with a null uid never become candidates and are never moved.
                Using cmd As New NpgsqlCommand("SELECT uid::text FROM " & tabla & " WHERE id < @d AND uid IS NOT NULL ORDER BY id", cn)
                    cmd.Parameters.AddWithValue("@d", r.Desde)
                    Using dr = cmd.ExecuteReader()
                        While dr.Read() : lista.Add(dr.GetString(0)) : End While
                    End Using
                End Using
                If lista.Count > 0 Then resultado(tabla) = lista
            Next
        End Using
        Return resultado
    End Function

    ''' <summary>
    ''' Que de lo capturado antes del enlace ya existe en la central, por tabla y por llave
    ''' estable (uid).
    ''' </summary>
    Public Function UidsQueYaExisten(ByVal solicitud As ExistenSolicitudDTO) As Dictionary(Of String, List(Of String))
        Dim resultado As New Dictionary(Of String, List(Of String))
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            For Each par As KeyValuePair(Of String, List(Of String)) In solicitud.Tablas
                ' Only names in TablasHechos reach the SQL text below. Other keys are dropped from
                ' the result.
                If Not SincronizacionPos.TablasHechos.Contains(par.Key) Then Continue For
                If par.Value Is Nothing OrElse par.Value.Count = 0 Then Continue For
                If Not Existe(cn, Nothing, par.Key, "uid") Then Continue For

                Dim existentes As New List(Of String)
                ' The uid text comes back in PostgreSQL's own form, which may differ in case from
                ' what was sent. The later comparison ignores case.
                Using cmd As New NpgsqlCommand("SELECT uid::text FROM " & par.Key & " WHERE uid = ANY(@u::uuid[])", cn)
                    cmd.Parameters.AddWithValue("@u", par.Value.ToArray())
                    Using dr = cmd.ExecuteReader()
                        While dr.Read() : existentes.Add(dr.GetString(0)) : End While
                    End Using
                End Using
                ' A requested table with no matches still gets an empty list.
                resultado(par.Key) = existentes
            Next
        End Using
        Return resultado
    End Function

    ''' <summary>
    ''' Lleva al bloque, en el satelite, la historia capturada antes del enlace que no exista
    ''' ya en la central. Las filas reciben nuevos ids dentro del bloque y se ajustan todas las
    ''' referencias a ellas. El mapa id viejo -> id nuevo queda en sync_traslados.
    ''' </summary>
    Public Function LlevarHistoriaAlBloque(ByVal sitioLocalId As Integer, ByVal bloqueId As Integer, ByVal candidatos As Dictionary(Of String, List(Of String)), ByVal yaEnCentral As Dictionary(Of String, List(Of String))) As Dictionary(Of String, Integer)
        Dim resumen As New Dictionary(Of String, Integer)
        If bloqueId <= 0 OrElse candidatos Is Nothing OrElse candidatos.Count = 0 Then Return resumen

        Dim r = Rango(bloqueId)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                ' Deferring lets ids and references change in any order inside the transaction.
                ' This only affects constraints declared deferrable. The pending checks run at SET
                ' CONSTRAINTS ALL IMMEDIATE, before commit.
                Ej(cn, tx, "SET CONSTRAINTS ALL DEFERRED")
                ' ON COMMIT DROP removes the temporary tables at commit. A rollback removes them
                ' as well.
                Ej(cn, tx, "CREATE TEMP TABLE _sync_mapa (tabla text, viejo bigint, nuevo bigint) ON COMMIT DROP")
                Ej(cn, tx, "CREATE TEMP TABLE _sync_mover (tabla text, uid uuid) ON COMMIT DROP")

                ' Solo se mueve la historia que la central aun no tiene; yaEnCentral solo
                ' sirve para separar esas filas.
                For Each par As KeyValuePair(Of String, List(Of String)) In candidatos
                    ' A table missing from yaEnCentral means none of its rows exist in central, so
                    ' every candidate moves.
                    Dim enCentral As New HashSet(Of String)(If(yaEnCentral IsNot Nothing AndAlso yaEnCentral.ContainsKey(par.Key), yaEnCentral(par.Key), New List(Of String)), StringComparer.OrdinalIgnoreCase)
                    Dim nuevos = par.Value.Where(Function(u) Not enCentral.Contains(u)).ToArray()
                    If nuevos.Length = 0 Then Continue For
                    Using cmd As New NpgsqlCommand("INSERT INTO _sync_mover SELECT @t, unnest(@u::uuid[])", cn, tx)
                        cmd.Parameters.AddWithValue("@t", par.Key)
                        cmd.Parameters.AddWithValue("@u", nuevos)
                        cmd.ExecuteNonQuery()
                    End Using
                Next

                ' Referencias desde el catalogo y desde las referencias sueltas.
                Dim refs As New List(Of (String, String, String))(RefsSueltas)
                ' Catalog foreign keys that point at fact tables in the current schema. Only the
                ' first column of each key is read. Keys with ON UPDATE CASCADE are left out
                ' because PostgreSQL carries the id change to them by itself. Entries that repeat
                ' RefsSueltas do no harm: after the first pass no value equals an old id, since
                ' new ids lie in the block and old ones below it.
                Using cmd As New NpgsqlCommand("SELECT ch.relname, a.attname, pa.relname FROM pg_constraint c JOIN pg_class ch ON ch.oid = c.conrelid JOIN pg_class pa ON pa.oid = c.confrelid JOIN pg_attribute a ON a.attrelid = c.conrelid AND a.attnum = c.conkey[1] WHERE c.contype = 'f' AND c.confupdtype <> 'c' AND pa.relnamespace = to_regnamespace(current_schema()) AND pa.relname = ANY(@p)", cn, tx)
                    cmd.Parameters.AddWithValue("@p", SincronizacionPos.TablasHechos)
                    Using dr = cmd.ExecuteReader()
                        While dr.Read() : refs.Add((dr.GetString(0), dr.GetString(1), dr.GetString(2))) : End While
                    End Using
                End Using

                ' Silenciar los disparadores de las tablas hechas y de las que las referencian.
                Dim tablasDispar As New List(Of String)
                For Each t As String In SincronizacionPos.TablasHechos.Concat(refs.Select(Function(x) x.Item1)).Distinct()
                    If Existe(cn, tx, t) Then tablasDispar.Add(t)
                Next
                For Each t As String In tablasDispar
                    ' DISABLE TRIGGER USER leaves the internal foreign key triggers active, so
                    ' cascades and checks still apply. ALTER TABLE holds an exclusive lock on each
                    ' table until the transaction ends. A rollback also undoes the disable.
                    Ej(cn, tx, "ALTER TABLE " & t & " DISABLE TRIGGER USER")
                Next

                For Each tabla As String In SincronizacionPos.TablasHechos
                    If Not Existe(cn, tx, tabla, "uid") Then Continue For

                    ' Cuantas filas de esta tabla se mueven; si ninguna, se sigue con la siguiente.
                    Dim capturadas As Long
                    Using cmd As New NpgsqlCommand("SELECT count(*) FROM " & tabla & " x JOIN _sync_mover m ON m.tabla=@t AND m.uid=x.uid WHERE x.id < @d", cn, tx)
                        cmd.Parameters.AddWithValue("@t", tabla) : cmd.Parameters.AddWithValue("@d", r.Desde)
                        capturadas = Convert.ToInt64(cmd.ExecuteScalar())
                    End Using
                    If capturadas = 0 Then Continue For

                    Dim seq As String
                    ' No serial or identity sequence on id gives an empty name, and the sequence
                    ' steps are then skipped.
                    Using cmd As New NpgsqlCommand("SELECT pg_get_serial_sequence(quote_ident(current_schema())||'.'||quote_ident(@t),'id')", cn, tx)
                        cmd.Parameters.AddWithValue("@t", tabla)
                        Dim s = cmd.ExecuteScalar()
                        seq = If(s Is Nothing OrElse IsDBNull(s), "", CStr(s))
                    End Using

                    Dim ultimoEnBloque As Long
                    ' This is the highest id already in the block, or Desde-1 when the block is
                    ' empty. An empty block therefore gives nBase = Desde.
                    Using cmd As New NpgsqlCommand("SELECT COALESCE(MAX(id), @d - 1) FROM " & tabla & " WHERE id >= @d AND id < @h", cn, tx)
                        cmd.Parameters.AddWithValue("@d", r.Desde) : cmd.Parameters.AddWithValue("@h", r.Hasta)
                        ultimoEnBloque = Convert.ToInt64(cmd.ExecuteScalar())
                    End Using
                    Dim nBase As Long = ultimoEnBloque + 1

                    If seq <> "" Then
                        ' When is_called is false, last_value has not been handed out yet, so the
                        ' last used value is one less. A sequence still below the block is ignored
                        ' and the base comes only from the rows already in it.
                        Using cmd As New NpgsqlCommand("SELECT CASE WHEN is_called THEN last_value ELSE last_value - 1 END FROM " & seq, cn, tx)
                            Dim ultimoDeSecuencia As Long = Convert.ToInt64(cmd.ExecuteScalar())
                            If ultimoDeSecuencia >= r.Desde AndAlso ultimoDeSecuencia < r.Hasta Then nBase = Math.Max(nBase, ultimoDeSecuencia + 1)
                        End Using
                    End If

                    ' The new ids run from nBase to nBase+capturadas-1 and must stay below Hasta.
                    ' With Hasta 400000000 and nBase 399999999, one row fits and two throw. The
                    ' throw rolls back the whole transaction, so no table is moved at all.
                    If nBase + capturadas > r.Hasta Then
                        Throw New InvalidOperationException("La historia de " & tabla & " (" & capturadas & " filas) no cabe en el bloque " & bloqueId & ".")
                    End If

                    ' New ids are consecutive in the order of the old ids. With nBase 300000501
                    ' and old ids 12, 40, 41, the new ids are 300000501, 300000502, 300000503.
                    Using cmd As New NpgsqlCommand("INSERT INTO _sync_mapa SELECT @t, x.id, @b + row_number() OVER (ORDER BY x.id) - 1 FROM " & tabla & " x JOIN _sync_mover m ON m.tabla=@t AND m.uid=x.uid WHERE x.id < @d", cn, tx)
                        cmd.Parameters.AddWithValue("@t", tabla) : cmd.Parameters.AddWithValue("@b", nBase) : cmd.Parameters.AddWithValue("@d", r.Desde)
                        cmd.ExecuteNonQuery()
                    End Using

                    ' La secuencia se empuja por encima de los ids asignados, para que las
                    ' filas nuevas no choquen con lo trasladado.
                    If seq <> "" Then
                        ' With is_called true, the next nextval returns nBase+capturadas, just
                        ' past the moved rows.
                        Using cmd As New NpgsqlCommand("SELECT setval(@s, @v, true)", cn, tx)
                            cmd.Parameters.AddWithValue("@s", seq) : cmd.Parameters.AddWithValue("@v", nBase + capturadas - 1)
                            cmd.ExecuteNonQuery()
                        End Using
                    End If

                    ' The old ids lie below the block and the new ones inside it, so the update
                    ' can never hit a key that is still in use.
                    Using cmd As New NpgsqlCommand("UPDATE " & tabla & " x SET id = m.nuevo FROM _sync_mapa m WHERE m.tabla=@t AND x.id = m.viejo", cn, tx)
                        cmd.Parameters.AddWithValue("@t", tabla) : cmd.ExecuteNonQuery()
                    End Using
                    resumen(tabla) = CInt(capturadas)
                Next

                ' Ajustar toda referencia a los ids trasladados.
                For Each ta In refs
                    ' References are adjusted only for target tables that moved rows, and only
                    ' when the referencing column exists.
                    If resumen.ContainsKey(ta.Item3) AndAlso Existe(cn, tx, ta.Item1, ta.Item2) Then
                        Using cmd As New NpgsqlCommand("UPDATE " & ta.Item1 & " x SET " & ta.Item2 & " = m.nuevo FROM _sync_mapa m WHERE m.tabla=@p AND x." & ta.Item2 & " = m.viejo", cn, tx)
                            cmd.Parameters.AddWithValue("@p", ta.Item3) : cmd.ExecuteNonQuery()
                        End Using
                    End If
                Next

                Ej(cn, tx, "SET CONSTRAINTS ALL IMMEDIATE")
                For Each t As String In tablasDispar
                    Ej(cn, tx, "ALTER TABLE " & t & " ENABLE TRIGGER USER")
                Next

                ' El mapa id viejo -> id nuevo se guarda en sync_traslados.
                Ej(cn, tx, "INSERT INTO sync_traslados (tabla, id_viejo, id_nuevo) SELECT tabla, viejo, nuevo FROM _sync_mapa")
                tx.Commit()
            End Using
        End Using

        ' The log entry is written only when some table actually moved rows.
        If resumen.Count > 0 Then
            Dim det = String.Join(", ", resumen.Select(Function(p) p.Key & " " & p.Value.ToString("N0")))
            SincronizacionPos.RegistrarBitacoraSync(sitioLocalId, "TRASLADAR_HISTORIA", "OK", resumen.Values.Sum(), "Historia capturada antes del enlace llevada al bloque " & bloqueId & " para subirla: " & det & ". El mapa id viejo -> id nuevo queda en sync_traslados.")
        End If

        Return resumen
    End Function

    ''' <summary>
    ''' Tamano normal de la tanda, ampliado si queda mas historia sin subir que la tanda normal,
    ''' pero nunca mas alla del tope de la tanda del resguardo.
    ''' </summary>
    Public Function TamanoTanda(ByVal local As SitioSyncDTO, ByVal centralId As Integer, ByVal normal As Integer) As Integer
        If local Is Nothing OrElse local.BloqueId <= 0 Then Return normal
        Dim r = Rango(local.BloqueId)
        Dim restante As Long = 0
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            For Each tabla As String In SincronizacionPos.TablasHechos
                If Not Existe(cn, Nothing, tabla) Then Continue For
                Dim desdeA As Long = SincronizacionPos.ObtenerMarca(cn, centralId, tabla, "SUBE")
                ' Counting starts 500 below the SUBE mark but never before the block start. With
                ' Desde 300000000 and mark 300001200, it counts ids above 300000700. restante is
                ' the largest count of any table, not their sum.
                Dim pos As Long = Math.Max(r.Desde - 1L, desdeA - 500L)
                Using cmd As New NpgsqlCommand("SELECT count(*) FROM " & tabla & " WHERE id > @p AND id >= @d AND id < @h", cn)
                    cmd.Parameters.AddWithValue("@p", pos) : cmd.Parameters.AddWithValue("@d", r.Desde) : cmd.Parameters.AddWithValue("@h", r.Hasta)
                    restante = Math.Max(restante, Convert.ToInt64(cmd.ExecuteScalar()))
                End Using
            Next
        End Using

        ' Si queda mas que la tanda normal, se sube hasta el tope del resguardo.
        If restante <= normal Then Return normal
        ' The result is capped at TopeTandaHistoria (20000).
        Return CInt(Math.Min(TopeTandaHistoria, restante))
    End Function

    ''' <summary>
    ''' Cuanto hay del rango del bloque ya subido (hasta la marca), por tabla, con conteo y suma
    ''' de ids, mas la nota de lo que aun no se sube.
    ''' </summary>
    Public Function CuadreLocal(ByVal local As SitioSyncDTO, ByVal centralId As Integer, ByRef nota As String) As List(Of CuadreTablaDTO)
        Dim lista As New List(Of CuadreTablaDTO)
        Dim r = Rango(local.BloqueId)
        Dim sinSubir As Long = 0
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            For Each tabla As String In SincronizacionPos.TablasHechos
                If Not Existe(cn, Nothing, tabla) Then Continue For
                Dim desdeA As Long = SincronizacionPos.ObtenerMarca(cn, centralId, tabla, "SUBE")
                ' The mark is clamped to the block range. A mark below the block gives Desde-1, so
                ' the count is 0. A mark past the block stops at Hasta-1.
                Dim listo As Long = Math.Min(r.Hasta - 1L, Math.Max(desdeA, r.Desde - 1L))
                ' Count and sum are taken together, so the same number of rows with different ids
                ' still shows up. The sum is numeric and is read as Decimal.
                Using cmd As New NpgsqlCommand("SELECT count(*) FILTER (WHERE id >= @d AND id <= @m), COALESCE(sum(id::numeric) FILTER (WHERE id >= @d AND id <= @m),0), count(*) FILTER (WHERE id > @m AND id < @h) FROM " & tabla, cn)
                    cmd.Parameters.AddWithValue("@d", r.Desde) : cmd.Parameters.AddWithValue("@m", listo) : cmd.Parameters.AddWithValue("@h", r.Hasta)
                    Using dr = cmd.ExecuteReader()
                        dr.Read()
                        lista.Add(New CuadreTablaDTO With {.Tabla = tabla, .Hasta = listo, .Conteo = dr.GetInt64(0), .Suma = dr.GetDecimal(1)})
                        sinSubir += dr.GetInt64(2)
                    End Using
                End Using
            Next
        End Using
        nota = If(sinSubir > 0, sinSubir.ToString("N0") & " fila(s) nuevas todavia sin subir (van en el siguiente ciclo).", "")
        Return lista
    End Function

    ''' <summary>
    ''' La central cuenta y suma los ids de cada tabla en el rango del sitio, redacta el resultado
    ''' y lo guarda en sync_sitios.
    ''' </summary>
    Public Function CuadrarEnCentral(ByVal sitio As SitioSyncDTO, ByVal solicitud As CuadreSolicitudDTO) As ResultadoCuadreDTO
        Dim resultado As New ResultadoCuadreDTO With {.Ok = True}
        Dim r = Rango(sitio.BloqueId)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            For Each par As CuadreTablaDTO In solicitud.Tablas
                If Not SincronizacionPos.TablasHechos.Contains(par.Tabla) Then Continue For

                If Existe(cn, Nothing, par.Tabla) Then
                    Using cmd As New NpgsqlCommand("SELECT count(*), COALESCE(sum(id::numeric),0) FROM " & par.Tabla & " WHERE id >= @d AND id <= @m", cn)
                        ' Central counts the same range the satellite reported, cut at the end of
                        ' the block.
                        cmd.Parameters.AddWithValue("@d", r.Desde) : cmd.Parameters.AddWithValue("@m", Math.Min(par.Hasta, r.Hasta - 1))
                        Using dr = cmd.ExecuteReader()
                            dr.Read()
                            par.ConteoCentral = dr.GetInt64(0) : par.SumaCentral = dr.GetDecimal(1)
                        End Using
                    End Using
                End If
                resultado.Tablas.Add(par)
            Next
        End Using

        ' Redactar overwrites Ok by reference, replacing the initial True.
        resultado.Texto = Redactar(resultado.Tablas, solicitud.NotaSatelite, resultado.Ok, solicitud.HistoriaSinSubir)
        GuardarVerificacion(sitio.Id, resultado.Texto, resultado.Ok)

        ' Si todo cuadra, se reintentan las filas del sitio que siguen en cuarentena.
        ' Los errores aqui no detienen el cuadre.
        If resultado.Ok Then
            Try
                Dim pendientes As New List(Of Long)
                ' The pending ids are read in full and this connection is closed before any retry
                ' runs.
                Using cn2 = Conexion.ObtenerConexion()
                    cn2.Open()
                    Using cmd2 As New NpgsqlCommand("SELECT id FROM sync_cuarentena WHERE sitio_id = @s AND resuelto_en IS NULL", cn2)
                        cmd2.Parameters.AddWithValue("@s", sitio.Id)
                        Using dr2 = cmd2.ExecuteReader()
                            While dr2.Read() : pendientes.Add(dr2.GetInt64(0)) : End While
                        End Using
                    End Using
                End Using
                For Each idc In pendientes
                    SincronizacionPos.ReintentarCuarentena(idc)
                Next
            Catch ex As Exception
            End Try
        End If

        Return resultado
    End Function

    ''' <summary>
    ''' Redaccion de lo que cuadro y lo que no. Incluye la historia que el satelite aun no ha
    ''' subido (historiaSinSubir). El veredicto ok queda en falso mientras haya historia sin
    ''' subir o alguna tabla no cuadre.
    ''' </summary>
    Public Function Redactar(ByVal tablas As List(Of CuadreTablaDTO), ByVal nota As String, ByRef ok As Boolean, Optional ByVal historiaSinSubir As Long = 0) As String
        ' A table fails when either its count or its id sum differs.
        Dim nocuadra = tablas.Where(Function(t) t.Conteo <> t.ConteoCentral OrElse t.Suma <> t.SumaCentral).ToList()
        ' Any unsent history makes the verdict false, even if every table matches.
        ok = (nocuadra.Count = 0 AndAlso historiaSinSubir = 0)
        Dim docs = tablas.FirstOrDefault(Function(t) t.Tabla = "ven_documentos")
        Dim texto As String
        If historiaSinSubir > 0 Then
            ' Si ademas algo no cuadra, se agrega como contexto.
            Dim contexto = If(nocuadra.Count > 0, " Y ademas no cuadra: " & String.Join("; ", nocuadra.Select(Function(t) t.Tabla & " aqui " & t.Conteo.ToString("N0") & ", central " & t.ConteoCentral.ToString("N0"))), "")
            texto = "FALTA HISTORIA: " & historiaSinSubir.ToString("N0") & " fila(s) capturadas antes del enlace no existen en la central." & contexto
        ElseIf ok Then
            texto = "Todo existe en los dos lados: " & tablas.Count & " tablas iguales" & If(docs Is Nothing, "", " (ven_documentos " & docs.Conteo.ToString("N0") & ")") & "."
        Else
            ' Equal counts with unequal sums mean the same number of rows under other ids.
            texto = "NO CUADRA: " & String.Join("; ", nocuadra.Select(Function(t) t.Tabla & " aqui " & t.Conteo.ToString("N0") & ", central " & t.ConteoCentral.ToString("N0") & If(t.Conteo = t.ConteoCentral, " (mismo numero, otros ids)", "")))
        End If
        If Not String.IsNullOrWhiteSpace(nota) Then texto &= " " & nota
        ' The text is cut to 597 characters plus "...", 600 in all. The note is added first, so it
        ' may be cut off.
        If texto.Length > LargoMaximoVerificacion Then texto = texto.Substring(0, 597) & "..."
        Return texto
    End Function

    Public Sub GuardarVerificacion(ByVal sitioId As Integer, ByVal texto As String, ByVal ok As Boolean)
        ' The same 600-character limit applies to text passed in directly. A null text is stored
        ' as given.
        If texto IsNot Nothing AndAlso texto.Length > LargoMaximoVerificacion Then texto = texto.Substring(0, 597) & "..."
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("UPDATE sync_sitios SET verificado_en = CURRENT_TIMESTAMP, verificacion = @t, verificacion_ok = @o WHERE id = @s", cn)
                cmd.Parameters.AddWithValue("@t", texto) : cmd.Parameters.AddWithValue("@o", ok) : cmd.Parameters.AddWithValue("@s", sitioId)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Module
