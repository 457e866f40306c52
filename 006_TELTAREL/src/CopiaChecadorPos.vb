Imports MySql.Data.MySqlClient
Imports Npgsql
Imports NpgsqlTypes

''' <summary>
''' Each call opens its own connections and transaction; the only shared state is the read-only key
''' and table lists.
''' </summary>
Public Module CopiaChecadorPos

    ' A partir de este número el INSERT se sustituye por COPY BINARY.
    Private Const UmbralCopy As Long = 5000

    ' Columnas que forman la llave natural de cada tabla: con ellas se
    ' detecta si el registro ya existe en el destino y no se duplica.
    Private ReadOnly LlaveNatural As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase) From {
        {"sis_usuarios", {"usuario"}},
        {"sis_sucursales", {"nombre"}},
        {"sis_formularios", {"nombre_formulario"}},
        {"sis_permisos", {"usuario_id", "formulario_id"}},
        {"sis_usuario_sucursales", {"usuario_id", "sucursal_id"}}
    }

    ' Tablas de una sola fila. Su id es 1 en las dos bases, así que el dato se
    ' actualiza en la fila que ya existe y nunca se inserta ni se borra.
    Private ReadOnly TablasSingleton As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "sis_empresa_configuracion"
    }

    ' Bitácoras de solo anexar: sus filas se copian sin buscar llave natural.
    Private ReadOnly TablasAnexa As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "sis_bitacora_sistema"
    }

    ''' <summary>Copia las tablas mapeadas del checador a la base nueva. Todo va
    ''' en una sola transacción; si alguna tabla revienta, se deshace todo y la
    ''' base queda como al entrar. En simulación también se deshace al final.</summary>
    Public Function Importar(opciones As OpcionesImportacionChecadorDTO) As ResultadoImportacionChecadorDTO
        ' Simulado is set before anything runs, so even an early failure reports the mode.
        Dim total As New ResultadoImportacionChecadorDTO With {.Simulado = opciones.Simular}
        Dim reloj As Stopwatch = Stopwatch.StartNew()
        ' This is outside the Try blocks, so an exception here reaches the caller.
        Dim conexionChecador As ConexionChecadorDTO = ImportacionChecadorPos.ObtenerConexionChecador()

        Dim mapa As MapaChecador
        Try
            ' A map that cannot be loaded ends the call before any connection opens; Exitoso stays
            ' False.
            mapa = MapaChecador.Cargar()
        Catch ex As Exception
            total.Mensaje = ex.Message
            Return total
        End Try

        Try
            Using cnMy As New MySqlConnection(ImportacionChecadorPos.CadenaMySql(conexionChecador))
                cnMy.Open()
                Using cnPg As NpgsqlConnection = Conexion.ObtenerConexion()
                    cnPg.Open()
                    Using tx As NpgsqlTransaction = cnPg.BeginTransaction()
                        ' Las llaves foráneas se validan al cierre, no fila por fila.
                        Using comando As New NpgsqlCommand("SET CONSTRAINTS ALL DEFERRED", cnPg, tx)
                            comando.ExecuteNonQuery()
                        End Using

                        Dim esquema As EsquemaDestino = EsquemaDestino.Leer(cnPg)
                        Dim columnasOrigen As Dictionary(Of String, List(Of String)) = LeerColumnasOrigen(cnMy, conexionChecador.BaseDatos)

                        ' Tablas que se van a copiar: destino -> origen.
                        Dim tablas As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                        For Each origen In columnasOrigen.Keys
                            If mapa.TablasNoViajan.ContainsKey(origen) Then
                                Continue For
                            End If
                            If Not mapa.Tablas.ContainsKey(origen) Then
                                Continue For
                            End If

                            Dim destino As String = mapa.Tablas(origen)
                            If esquema.Existe(destino) Then
                                ' If two source tables map to the same destination, only one of
                                ' them is kept.
                                tablas(destino) = origen
                            End If
                        Next

                        ' Orden topológico sobre las llaves foráneas del destino.
                        Dim orden As List(Of String) = esquema.OrdenTopologico(tablas.Keys)

                        ' Traducción de ids viejos a ids nuevos por tabla, para que
                        ' las llaves foráneas apunten al registro correcto.
                        Dim idsTraducidos As New Dictionary(Of String, Dictionary(Of Long, Long))(StringComparer.OrdinalIgnoreCase)

                        ' Tables come in foreign-key order so that referenced tables fill
                        ' idsTraducidos before the tables pointing at them read it in
                        ' ColumnasATraducir.
                        For Each destino In orden
                            Dim origen As String = tablas(destino)
                            Dim detalle As New TablaImportadaChecadorDTO With {.TablaOrigen = origen, .TablaDestino = destino}

                            Try
                                CopiarTabla(cnMy, cnPg, tx, mapa, esquema, origen, destino, columnasOrigen(origen), idsTraducidos, detalle)
                            Catch ex As Exception
                                detalle.Error = ex.Message
                                total.Tablas.Add(detalle)
                                total.Mensaje = $"Fallo en '{origen}' -> '{destino}': {ex.Message}. No se escribio nada (la transaccion completa se deshizo)."
                                ' Rolls back and returns at once. detalle keeps the failing table,
                                ' so the result shows how far the pass got.
                                tx.Rollback()
                                reloj.Stop()
                                total.SegundosTotales = reloj.Elapsed.TotalSeconds
                                Return total
                            End Try

                            total.Tablas.Add(detalle)

                            ' Segundo destino: la misma tabla del origen se copia
                            ' también a otra tabla del destino.
                            If mapa.SegundoDestino.ContainsKey(origen) Then
                                Dim destino2 As String = mapa.SegundoDestino(origen)

                                If esquema.Existe(destino2) Then
                                    Dim detalle2 As New TablaImportadaChecadorDTO With {.TablaOrigen = origen, .TablaDestino = destino2}

                                    Try
                                        CopiarTabla(cnMy, cnPg, tx, mapa, esquema, origen, destino2, columnasOrigen(origen), idsTraducidos, detalle2)
                                    Catch ex As Exception
                                        detalle2.Error = ex.Message
                                        total.Tablas.Add(detalle2)
                                        total.Mensaje = $"Fallo en '{origen}' -> '{destino2}': {ex.Message}. No se escribio nada."
                                        tx.Rollback()
                                        reloj.Stop()
                                        total.SegundosTotales = reloj.Elapsed.TotalSeconds
                                        Return total
                                    End Try

                                    total.Tablas.Add(detalle2)
                                End If
                            End If
                        Next

                        ' Runs after every table is written, inside the same transaction.
                        ReajustarSecuencias(cnPg, tx, esquema, orden, total)

                        ' Las filas que no se identificaron NO son "ya existían":
                        ' si las hay, es un hueco y se le cuenta al usuario.
                        Dim avisoSinLlave As String = ""
                        ' Only FusionarTabla counts SinLlave.
                        If total.TotalSinLlave > 0 Then
                            Dim foco As IEnumerable(Of String) = total.Tablas.
                                    Where(Function(t) t.SinLlave > 0).
                                    OrderByDescending(Function(t) t.SinLlave).
                                    Take(3).
                                    Select(Function(t) $"{t.TablaOrigen} ({t.SinLlave:N0})")
                            avisoSinLlave = $" ATENCION: {total.TotalSinLlave:N0} fila(s) NO se pudieron identificar y quedaron fuera" &
                                    $" ({String.Join(", ", foco)}). Eso no es 'ya existian': esos datos no llegaron."
                        End If

                        ' In a dry run every write really happens and is then rolled back, so the
                        ' counts and immediate errors match a real run. Deferred constraints are
                        ' checked only at commit, so they are not checked here.
                        If opciones.Simular Then
                            tx.Rollback()
                            total.Mensaje = $"SIMULACION correcta: {total.TotalInsertadas:N0} fila(s) se habrian insertado y {total.TotalOmitidas:N0} ya existian. No se escribio nada." & avisoSinLlave
                        Else
                            tx.Commit()
                            total.Mensaje = $"Importacion terminada: {total.TotalInsertadas:N0} fila(s) insertadas, {total.TotalOmitidas:N0} ya existian." & avisoSinLlave
                        End If

                        total.Exitoso = True
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Any failure outside a table copy lands here. The transaction was never committed and
            ' is rolled back when disposed; Exitoso stays False.
            total.Mensaje = "No fue posible importar: " & ex.Message
        End Try

        reloj.Stop()
        total.SegundosTotales = reloj.Elapsed.TotalSeconds
        Return total
    End Function

    ''' <summary>Columnas de cada tabla de la base origen, en su orden natural.</summary>
    Private Function LeerColumnasOrigen(cn As MySqlConnection, baseDatos As String) As Dictionary(Of String, List(Of String))
        Dim resultado As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        ' The join with tables drops views, so only base tables are candidates.
        Dim sql As String = "SELECT c.table_name, c.column_name " &
                "FROM information_schema.columns c " &
                "JOIN information_schema.tables t ON t.table_schema=c.table_schema " &
                "AND t.table_name=c.table_name AND t.table_type='BASE TABLE' " &
                "WHERE c.table_schema=@bd ORDER BY c.table_name, c.ordinal_position"

        Using comando As New MySqlCommand(sql, cn)
            comando.Parameters.AddWithValue("@bd", baseDatos)

            Using lector As MySqlDataReader = comando.ExecuteReader()
                While lector.Read()
                    Dim tabla As String = lector.GetString(0)
                    If Not resultado.ContainsKey(tabla) Then
                        resultado(tabla) = New List(Of String)()
                    End If
                    resultado(tabla).Add(lector.GetString(1))
                End While
            End Using
        End Using

        Return resultado
    End Function

    ''' <summary>Decide la columna destino de cada una del origen. Una columna
    ''' sin destino claro o generada en el destino se omite.</summary>
    Private Function MapearColumnas(mapa As MapaChecador, esquema As EsquemaDestino, origen As String, destino As String, columnas As List(Of String)) As Dictionary(Of String, String)
        Dim columnasDelDestino As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
        For Each t As String In esquema.Columnas.Keys
            columnasDelDestino(t) = New HashSet(Of String)(esquema.Columnas(t).Keys, StringComparer.OrdinalIgnoreCase)
        Next

        Dim mapeo As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each columna In columnas
            Dim r As (tabla As String, columna As String) = mapa.ResolverColumna(origen, columna, columnasDelDestino)

            If r.columna Is Nothing Then
                Continue For
            End If

            ' A column that resolves to another destination table belongs to that table's copy and
            ' is ignored here.
            If Not String.Equals(r.tabla, destino, StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If

            ' PostgreSQL rejects explicit values for generated columns, so they are never written.
            If esquema.EsGenerada(destino, r.columna) Then
                Continue For
            End If

            ' Dos columnas del origen no pueden bajar a la misma: si no se
            ' declara qué va a dónde, se aborta.
            Dim choque = mapeo.Where(Function(p) String.Equals(p.Value, r.columna, StringComparison.OrdinalIgnoreCase)).Select(Function(p) p.Key).FirstOrDefault()
            If choque IsNot Nothing Then
                Throw New InvalidOperationException($"'{origen}.{columna}' y '{origen}.{choque}' resuelven las dos a '{destino}.{r.columna}'. " &
                        "Una de las dos va a otra columna y la regla sistematica no lo puede saber: declarala en la seccion ""columnas"" de database/mapa_checador.json.")
            End If

            mapeo(columna) = r.columna
        Next
        Return mapeo
    End Function

    ''' <summary>Copia una tabla con la estrategia que le corresponde; todo corre
    ''' en la misma transacción.</summary>
    Private Sub CopiarTabla(cnMy As MySqlConnection, cnPg As NpgsqlConnection, tx As NpgsqlTransaction, mapa As MapaChecador,
                            esquema As EsquemaDestino, origen As String, destino As String, columnas As List(Of String),
                            idsTraducidos As Dictionary(Of String, Dictionary(Of Long, Long)), detalle As TablaImportadaChecadorDTO)

        Dim mapeo As Dictionary(Of String, String) = MapearColumnas(mapa, esquema, origen, destino, columnas)

        ' Columna que enlaza un segundo destino con su tabla principal.
        Dim columnaVinculo As String = Nothing

        ' Si el destino no es el principal del origen, es un segundo destino y
        ' necesita una llave foránea hacia la tabla principal.
        If Not String.Equals(mapa.Tablas(origen), destino, StringComparison.OrdinalIgnoreCase) Then
            Dim tablaPrincipal As String = mapa.Tablas(origen)

            If esquema.Foraneas.ContainsKey(destino) Then
                ' The first foreign key of the second destination that references the main table
                ' is used as the link.
                columnaVinculo = esquema.Foraneas(destino).Where(Function(p) String.Equals(p.Value, tablaPrincipal, StringComparison.OrdinalIgnoreCase)).Select(Function(p) p.Key).FirstOrDefault()
            End If

            If columnaVinculo Is Nothing Then
                detalle.Estrategia = "OMITIDA"
                detalle.Error = $"'{destino}' es segundo destino de '{origen}' pero no tiene una llave foranea hacia '{tablaPrincipal}'."
                Return
            End If
        End If

        ' No mapped columns and no link means there is nothing to write.
        If mapeo.Count = 0 AndAlso columnaVinculo Is Nothing Then
            detalle.Estrategia = "OMITIDA"
            Return
        End If

        ' Tablas de una sola fila: se actualiza la fila 1 con la primera del origen.
        Dim singleton As Boolean = TablasSingleton.Contains(destino)

        ' Bitácora de solo anexar: no se le busca llave.
        Dim anexa As Boolean = TablasAnexa.Contains(destino)

        ' Llave natural declarada o, si el destino ya tiene filas, un índice
        ' único cubierto por el mapeo y sin columnas que acepten nulos.
        Dim llave As String() = Nothing
        If Not singleton AndAlso Not anexa Then
            If LlaveNatural.ContainsKey(destino) Then
                llave = LlaveNatural(destino)
            ElseIf ContarDestino(cnPg, tx, destino) > 0 AndAlso esquema.Unicos.ContainsKey(destino) Then
                ' A unique index only serves as the key when every column is mapped and NOT NULL,
                ' because a nullable column never compares equal to a NULL parameter. A column
                ' whose nullability is unknown counts as nullable.
                Dim candidata As List(Of String) = esquema.Unicos(destino).FirstOrDefault(Function(u) u.All(Function(c) mapeo.Values.Contains(c, StringComparer.OrdinalIgnoreCase)) AndAlso u.All(Function(c) Not AceptaNulos(esquema, destino, c)))
                If candidata IsNot Nothing Then llave = candidata.ToArray()
            End If
        End If

        Dim conFusion As Boolean = (llave IsNot Nothing)

        ' Los ids del origen se conservan si la llave primaria del destino es
        ' "id" y el origen la trae mapeada.
        Dim llavePrimaria As List(Of String) = If(esquema.LlavePrimaria.ContainsKey(destino),
                esquema.LlavePrimaria(destino), New List(Of String)())
        ' Source ids are kept only on the plain copy path. That means the table is not merged, not
        ' singleton and not append-only, its PK is the single column id, and some source column
        ' maps to id. Merged tables always let the database assign ids.
        Dim conservaIds As Boolean = Not conFusion AndAlso Not singleton AndAlso Not anexa AndAlso
                llavePrimaria.Count = 1 AndAlso
                String.Equals(llavePrimaria(0), "id", StringComparison.OrdinalIgnoreCase) AndAlso
                mapeo.Values.Any(Function(v) String.Equals(v, "id", StringComparison.OrdinalIgnoreCase))

        ' Precedence is singleton, then merge, then append, then plain copy.
        detalle.Estrategia = If(singleton, "ACTUALIZA", If(conFusion, "FUSION", If(anexa, "ANEXA", "COPIA")))

        If singleton Then
            ActualizarSingleton(cnMy, cnPg, tx, mapa, origen, destino, mapeo, esquema, detalle)
            Return
        End If

        ' Columnas que apuntan a otra tabla: su valor se reescribe con el id nuevo.
        Dim traducciones As Dictionary(Of String, Dictionary(Of Long, Long)) = ColumnasATraducir(esquema, destino, idsTraducidos)

        If conFusion Then
            FusionarTabla(cnMy, cnPg, tx, mapa, origen, destino, mapeo, esquema, traducciones, idsTraducidos, llave, detalle)
            Return
        End If

        ' COPY sólo si se conservan los ids, el destino está vacío y el origen
        ' es grande; en cualquier otro caso, INSERT fila por fila.
        Dim totalOrigen As Long = ContarOrigen(cnMy, origen)
        Dim destinoVacio As Boolean = (ContarDestino(cnPg, tx, destino) = 0)

        ' COPY has no ON CONFLICT, so a single duplicate key would abort the whole import. It is
        ' only used on an empty destination that keeps the source ids. For example, 5,001 rows
        ' into an empty table with id preserved go by COPY, while 5,000 rows, or any table that
        ' already has rows, go by INSERT.
        If conservaIds AndAlso destinoVacio AndAlso totalOrigen > UmbralCopy Then
            CopiarConCopy(cnMy, cnPg, tx, mapa, origen, destino, mapeo, esquema, traducciones, detalle)
        Else
            CopiarConInsert(cnMy, cnPg, tx, origen, destino, mapeo, esquema, traducciones, columnaVinculo, mapa, idsTraducidos, conservaIds, detalle)
        End If
    End Sub

    ''' <summary>Qué columnas se traducen a id nuevo y contra qué tabla, resolviendo
    ''' cada llave foránea hacia la tabla del destino que ya tiene ids traducidos.</summary>
    Private Function ColumnasATraducir(esquema As EsquemaDestino, destino As String, idsTraducidos As Dictionary(Of String, Dictionary(Of Long, Long))) As Dictionary(Of String, Dictionary(Of Long, Long))
        Dim resultado As New Dictionary(Of String, Dictionary(Of Long, Long))(StringComparer.OrdinalIgnoreCase)
        If Not esquema.Foraneas.ContainsKey(destino) Then
            Return resultado
        End If

        For Each parFk In esquema.Foraneas(destino)
            ' Sólo se traduce si la tabla referida llegó antes en la pasada y
            ' quedó con ids conocidos; si no, la columna entra como viene.
            Dim tablaReferida As String = parFk.Value
            ' Only FusionarTabla adds entries to idsTraducidos, so references to tables copied
            ' with their original ids keep their values unchanged.
            If idsTraducidos.ContainsKey(tablaReferida) Then
                resultado(parFk.Key) = idsTraducidos(tablaReferida)
            End If
        Next

        Return resultado
    End Function

    ''' <summary>Si la columna apunta a una tabla con ids traducidos, el valor se
    ''' reescribe con el id nuevo; un id sin traducción queda nulo. Un valor
    ''' nulo se deja nulo.</summary>
    Private Function Traducir(valor As Object, columnaDestino As String, traducciones As Dictionary(Of String, Dictionary(Of Long, Long))) As Object
        If valor Is Nothing OrElse IsDBNull(valor) Then
            Return valor
        End If
        If Not traducciones.ContainsKey(columnaDestino) Then
            Return valor
        End If

        Dim idViejo As Long
        If Not Long.TryParse(valor.ToString(), idViejo) Then
            Return valor
        End If

        Dim mapa As Dictionary(Of Long, Long) = traducciones(columnaDestino)
        If mapa.ContainsKey(idViejo) Then
            Return mapa(idViejo)
        End If

        ' An old id missing from the map becomes NULL. With old id 7 and no entry for 7, a NOT
        ' NULL column then rejects the row and the whole import rolls back.
        Return DBNull.Value
    End Function

    ''' <summary>Cláusula FROM del origen. Si el mapa declara que sólo viaja una
    ''' fila por llave, se toma la primera de cada llave según el orden declarado.</summary>
    Private Function DesdeOrigen(mapa As MapaChecador, origen As String) As String
        Dim llave As (columnas As List(Of String), ordenVigencia As String) = Nothing
        If Not mapa.UnaPorLlave.TryGetValue(origen, llave) Then
            Return $" FROM `{origen}`"
        End If

        Dim particion As String = String.Join(", ", llave.columnas.Select(Function(c) $"`{c}`"))
        ' ROW_NUMBER needs a MySQL source with window functions. Only the row ranked 1 per key
        ' travels: three rows with the same key yield one, chosen by ordenVigencia.
        Return $" FROM (SELECT _o.*, ROW_NUMBER() OVER (PARTITION BY {particion} ORDER BY {llave.ordenVigencia}) AS _rn FROM `{origen}` _o) _u WHERE _u._rn = 1"
    End Function

    ''' <summary>Copia fila por fila con INSERT ... ON CONFLICT DO NOTHING. Si no se
    ''' conservan los ids del origen, la columna id se deja a la base nueva. En un
    ''' segundo destino, la columna vínculo recibe el id traducido de la tabla
    ''' principal.</summary>
    Private Sub CopiarConInsert(cnMy As MySqlConnection, cnPg As NpgsqlConnection, tx As NpgsqlTransaction, origen As String, destino As String,
                                mapeo As Dictionary(Of String, String), esquema As EsquemaDestino,
                                traducciones As Dictionary(Of String, Dictionary(Of Long, Long)),
                                columnaVinculo As String, mapa As MapaChecador,
                                idsTraducidos As Dictionary(Of String, Dictionary(Of Long, Long)),
                                conservaIds As Boolean, detalle As TablaImportadaChecadorDTO)

        Dim columnas As List(Of String) = mapeo.Keys.ToList()
        Dim cols As List(Of String) = columnas.Select(Function(c) mapeo(c)).ToList()

        ' Segundo destino: se lee el id del origen para resolver el vínculo.
        Dim indiceId As Integer = -1
        If columnaVinculo IsNot Nothing Then
            indiceId = columnas.FindIndex(Function(c) String.Equals(c, "id", StringComparison.OrdinalIgnoreCase))
            If indiceId < 0 Then
                ' The source id is appended only for reading. It sits past mapeo.Count, so the
                ' value loop below never maps it to a destination column.
                columnas.Add("id")
                indiceId = columnas.Count - 1
            End If
            If Not cols.Contains(columnaVinculo, StringComparer.OrdinalIgnoreCase) Then
                ' Values are placed by column name, so putting the link column first does not
                ' misalign the parameters.
                cols.Insert(0, columnaVinculo)
            End If
        End If
        If Not conservaIds Then
            ' Sin conservar ids, la columna id se deja fuera para que la
            ' asigne la base nueva.
            Dim idColumn As Integer = cols.FindIndex(Function(c) String.Equals(c, "id", StringComparison.OrdinalIgnoreCase))
            If idColumn >= 0 Then
                cols.RemoveAt(idColumn)
            End If
        End If
        If cols.Count = 0 Then
            detalle.Estrategia = "OMITIDA"
            Return
        End If

        Dim llavePrimaria As List(Of String) = If(esquema.LlavePrimaria.ContainsKey(destino),
                esquema.LlavePrimaria(destino), New List(Of String)())

        ' Si la llave primaria entra completa en el INSERT, el conflicto se
        ' resuelve sobre ella; si no, sobre cualquier restricción.
        Dim clausulaConflicto As String = ""
        ' With the full PK in the column list, only PK conflicts are skipped and any other unique
        ' violation raises. Without it, a conflict on any unique constraint skips the row.
        If llavePrimaria.Count > 0 AndAlso llavePrimaria.All(Function(c) cols.Contains(c, StringComparer.OrdinalIgnoreCase)) Then
            clausulaConflicto = $" ON CONFLICT (" & String.Join(", ", llavePrimaria.Select(Function(c) $"""{c}""")) & ") DO NOTHING"
        Else
            clausulaConflicto = " ON CONFLICT DO NOTHING"
        End If

        Dim insert As String = $"INSERT INTO ""{destino}"" (" & String.Join(", ", cols.Select(Function(c) $"""{c}""")) & ") " &
            "VALUES (" & String.Join(", ", cols.Select(Function(c, i) esquema.ExpresionValor(destino, c, "@p" & i))) & ")" & clausulaConflicto

        Using comando As New NpgsqlCommand(insert, cnPg, tx)
            For i As Integer = 0 To cols.Count - 1
                ' Types are fixed once and the statement is prepared, so each row only swaps
                ' values.
                comando.Parameters.Add(New NpgsqlParameter("@p" & i, TipoNpgsql(esquema.TipoDe(destino, cols(i)))))
            Next
            comando.Prepare()

            Using origenLect As New MySqlCommand("SELECT " & String.Join(", ", columnas.Select(Function(c) $"`{c}`")) & DesdeOrigen(mapa, origen), cnMy)
                Using lector As MySqlDataReader = origenLect.ExecuteReader()
                    While lector.Read()
                        detalle.Leidas += 1

                        ' Valores del origen por columna destino, ya traducidos.
                        Dim valoresOrigen As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                        ' The loop is bounded by mapeo.Count, not columnas.Count, so it skips the
                        ' extra id read for the link.
                        For i As Integer = 0 To mapeo.Count - 1
                            Dim colDestino = mapeo(columnas(i))
                            valoresOrigen(colDestino) = Traducir(mapa.TraducirValor(origen, columnas(i), lector.GetValue(i)), colDestino, traducciones)
                        Next

                        ' Segundo destino: el vínculo toma el id traducido de la principal.
                        If columnaVinculo IsNot Nothing Then
                            Dim tablaPrincipalOrigen As String = mapa.Tablas(origen)
                            Dim idOrigen = If(indiceId >= 0, lector.GetValue(indiceId), Nothing)
                            Dim idNuevo = idOrigen
                            ' If the main table kept its source ids it has no translation map, and
                            ' the source id is used as it is. Otherwise an id without a
                            ' translation becomes NULL.
                            If idsTraducidos.ContainsKey(tablaPrincipalOrigen) Then
                                Dim viejo As Long, traducidoNuevo As Long
                                If idOrigen IsNot Nothing AndAlso Long.TryParse(idOrigen.ToString(), viejo) AndAlso idsTraducidos(tablaPrincipalOrigen).TryGetValue(viejo, traducidoNuevo) Then
                                    idNuevo = traducidoNuevo
                                Else
                                    idNuevo = DBNull.Value
                                End If
                            End If
                            valoresOrigen(columnaVinculo) = idNuevo
                        End If

                        For i As Integer = 0 To cols.Count - 1
                            Dim valor = If(valoresOrigen.ContainsKey(cols(i)), valoresOrigen(cols(i)), DBNull.Value)
                            comando.Parameters(i).Value = Convertir(valor, esquema.TipoDe(destino, cols(i)))
                        Next

                        Try
                            ' ON CONFLICT DO NOTHING reports zero affected rows, which is what
                            ' counts the row as Omitidas.
                            If comando.ExecuteNonQuery() > 0 Then
                                detalle.Insertadas += 1
                            Else
                                detalle.Omitidas += 1
                            End If
                        Catch ex As PostgresException
                            ' A PostgreSQL error leaves the transaction aborted; the wrapped
                            ' exception reaches Importar, which rolls back.
                            Throw New Exception(Describir(ex, cols, comando), ex)
                        End Try
                    End While
                End Using
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Bulk copy by binary COPY for large tables that keep their source ids and go into an empty
    ''' destination. Unlike the INSERT path, it writes no link column and skips nothing.
    ''' </summary>
    Private Sub CopiarConCopy(cnMy As MySqlConnection, cnPg As NpgsqlConnection, tx As NpgsqlTransaction, mapa As MapaChecador,
                              origen As String, destino As String, mapeo As Dictionary(Of String, String), esquema As EsquemaDestino,
                              traducciones As Dictionary(Of String, Dictionary(Of Long, Long)), detalle As TablaImportadaChecadorDTO)

        Dim columnas As List(Of String) = mapeo.Keys.ToList()
        Dim cols As List(Of String) = columnas.Select(Function(c) mapeo(c)).ToList()
        Dim tipos As List(Of String) = cols.Select(Function(c) esquema.TipoDe(destino, c)).ToList()

        Using origenLect As New MySqlCommand("SELECT " & String.Join(", ", columnas.Select(Function(c) $"`{c}`")) & DesdeOrigen(mapa, origen), cnMy)
            ' 0 disables the command timeout, so long reads of large tables are not cut off.
            origenLect.CommandTimeout = 0

            Using lector As MySqlDataReader = origenLect.ExecuteReader()
                ' COPY runs on the connection and so inside the open transaction. Until Complete,
                ' this connection cannot run other commands.
                Using importador As NpgsqlBinaryImporter = cnPg.BeginBinaryImport(
                    $"COPY ""{destino}"" ({String.Join(", ", cols.Select(Function(c) $"""{c}"""))}) FROM STDIN (FORMAT BINARY)")

                    While lector.Read()
                        detalle.Leidas += 1
                        importador.StartRow()

                        For i As Integer = 0 To cols.Count - 1
                            Dim valorOrigen = mapa.TraducirValor(origen, columnas(i), lector.GetValue(i))
                            Dim valor = Convertir(Traducir(valorOrigen, cols(i), traducciones), tipos(i))

                            If valor Is Nothing OrElse IsDBNull(valor) Then
                                importador.WriteNull()
                            Else
                                ' The binary writer needs the CLR type that matches the declared
                                ' type. Convertir returns it for the same type name used by
                                ' TipoNpgsql.
                                importador.Write(valor, TipoNpgsql(tipos(i)))
                            End If
                        Next

                        ' COPY cannot skip rows, so every row read counts as inserted; a duplicate
                        ' makes the whole COPY fail.
                        detalle.Insertadas += 1
                    End While

                    ' Without Complete, disposing the importer cancels the COPY and nothing is
                    ' written.
                    importador.Complete()
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>Copia una tabla con llave natural: las filas cuya llave ya existe
    ''' se omiten y las nuevas se insertan. Si la llave primaria es "id", se anota
    ''' la traducción del id viejo al nuevo.</summary>
    Private Sub FusionarTabla(cnMy As MySqlConnection, cnPg As NpgsqlConnection, tx As NpgsqlTransaction, mapa As MapaChecador,
                              origen As String, destino As String, mapeo As Dictionary(Of String, String), esquema As EsquemaDestino,
                              traducciones As Dictionary(Of String, Dictionary(Of Long, Long)),
                              idsTraducidos As Dictionary(Of String, Dictionary(Of Long, Long)),
                              llave As String(), detalle As TablaImportadaChecadorDTO)

        Dim columnas As List(Of String) = mapeo.Keys.ToList()
        Dim tieneIdentidad As Boolean = esquema.LlavePrimaria.ContainsKey(destino) _
            AndAlso esquema.LlavePrimaria(destino).Count = 1 _
            AndAlso String.Equals(esquema.LlavePrimaria(destino)(0), "id", StringComparison.OrdinalIgnoreCase)
        ' The map exists even before any row is read, so every later table that references this
        ' one gets its foreign keys translated. An old id that never got an entry becomes NULL in
        ' Traducir.
        If tieneIdentidad AndAlso Not idsTraducidos.ContainsKey(destino) Then
            idsTraducidos(destino) = New Dictionary(Of Long, Long)()
        End If

        ' Columnas a insertar: las mapeadas menos el id, que lo asigna la base nueva.
        Dim cols As List(Of String) = columnas.Select(Function(c) mapeo(c)).Where(Function(c) Not String.Equals(c, "id", StringComparison.OrdinalIgnoreCase)).Distinct().ToList()

        If cols.Count = 0 Then
            detalle.Estrategia = "OMITIDA"
            Return
        End If

        ' The CAST lets a parameter sent with its .NET type compare against the destination
        ' column's type.
        Dim existe As String = "SELECT " & If(tieneIdentidad, "id", "1") & " FROM """ & destino & """ WHERE " & String.Join(" AND ", llave.Select(Function(c, i) """" & c & """ = CAST(@k" & i & " AS " & esquema.TipoDe(destino, c) & ")"))
        Dim insert As String = $"INSERT INTO ""{destino}"" (" & String.Join(", ", cols.Select(Function(c) """" & c & """")) & ") " &
            "VALUES (" & String.Join(", ", cols.Select(Function(c, i) esquema.ExpresionValor(destino, c, "@p" & i))) & ")" & If(tieneIdentidad, " RETURNING id", "")

        Using origenLect As New MySqlCommand("SELECT " & String.Join(", ", columnas.Select(Function(c) $"`{c}`")) & DesdeOrigen(mapa, origen), cnMy)
            Using lector As MySqlDataReader = origenLect.ExecuteReader()
                While lector.Read()
                    detalle.Leidas += 1

                    Dim valores As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    For i As Integer = 0 To columnas.Count - 1
                        Dim colDestino = mapeo(columnas(i))
                        valores(colDestino) = Traducir(mapa.TraducirValor(origen, columnas(i), lector.GetValue(i)), colDestino, traducciones)
                    Next

                    ' The id is read after Traducir. A missing, zero or non-numeric id records no
                    ' translation.
                    Dim idOrigen As Long = 0
                    If valores.ContainsKey("id") AndAlso Not IsDBNull(valores("id")) Then
                        Long.TryParse(valores("id").ToString(), idOrigen)
                    End If

                    ' Sin llave identificada no se duplica; se cuenta aparte.
                    If llave.Any(Function(c) Not valores.ContainsKey(c) OrElse valores(c) Is Nothing OrElse IsDBNull(valores(c))) Then
                        detalle.SinLlave += 1
                        Continue While
                    End If

                    Dim existente As Object = Nothing
                    ' The lookup runs in the same transaction, so it sees rows inserted earlier in
                    ' this pass. Two source rows with usuario "ana" end as one destination row:
                    ' the second is counted in Omitidas and its old id is mapped to the first
                    ' one's new id.
                    Using comando As New NpgsqlCommand(existe, cnPg, tx)
                        For i As Integer = 0 To llave.Length - 1
                            comando.Parameters.AddWithValue("@k" & i, Convertir(valores(llave(i)), esquema.TipoDe(destino, llave(i))))
                        Next
                        existente = comando.ExecuteScalar()
                    End Using

                    ' Ya existe: se omite y, si la tabla maneja identidad, el id
                    ' viejo se traduce al del registro existente.
                    If existente IsNot Nothing AndAlso Not IsDBNull(existente) Then
                        detalle.Omitidas += 1
                        If tieneIdentidad AndAlso idOrigen > 0 Then
                            ' Without this entry, child rows pointing at the old id would find no
                            ' translation and get NULL.
                            idsTraducidos(destino)(idOrigen) = Convert.ToInt64(existente)
                        End If
                        Continue While
                    End If

                    Using comando As New NpgsqlCommand(insert, cnPg, tx)
                        For i As Integer = 0 To cols.Count - 1
                            Dim valor = If(valores.ContainsKey(cols(i)), valores(cols(i)), DBNull.Value)
                            comando.Parameters.AddWithValue("@p" & i, Convertir(valor, esquema.TipoDe(destino, cols(i))))
                        Next

                        ' Con identidad, el id nuevo devuelto queda como traducción del viejo.
                        If tieneIdentidad Then
                            ' RETURNING id gives the identity just assigned.
                            Dim idNuevo = comando.ExecuteScalar()
                            If idOrigen > 0 AndAlso idNuevo IsNot Nothing Then
                                idsTraducidos(destino)(idOrigen) = Convert.ToInt64(idNuevo)
                            End If
                        Else
                            comando.ExecuteNonQuery()
                        End If
                        detalle.Insertadas += 1
                    End Using
                End While
            End Using
        End Using
    End Sub

    ''' <summary>Actualiza la única fila (id 1) de una tabla singleton con la
    ''' primera fila del origen. Si el origen no trae filas, no se toca nada.</summary>
    Private Sub ActualizarSingleton(cnMy As MySqlConnection, cnPg As NpgsqlConnection, tx As NpgsqlTransaction, mapa As MapaChecador,
                                    origen As String, destino As String, mapeo As Dictionary(Of String, String), esquema As EsquemaDestino,
                                    detalle As TablaImportadaChecadorDTO)

        ' id is never set; only the existing row 1 is updated.
        Dim columnas As List(Of String) = mapeo.Keys.Where(Function(c) Not String.Equals(mapeo(c), "id", StringComparison.OrdinalIgnoreCase)).ToList()
        If columnas.Count = 0 Then
            detalle.Estrategia = "OMITIDA"
            Return
        End If

        Dim sql As String = "SELECT " & String.Join(", ", columnas.Select(Function(c) $"`{c}`")) & " FROM `" & origen & "` LIMIT 1"

        Using comando As New MySqlCommand(sql, cnMy)
            Using lector As MySqlDataReader = comando.ExecuteReader()
                ' An empty source leaves the destination row unchanged and Leidas at 0.
                If Not lector.Read() Then Return

                detalle.Leidas = 1

                Dim asignaciones As IEnumerable(Of String) = columnas.Select(Function(c, i) $"""{mapeo(c)}"" = " & esquema.ExpresionValor(destino, mapeo(c), "@p" & i))

                Using update As New NpgsqlCommand("UPDATE """ & destino & """ SET " & String.Join(", ", asignaciones) & " WHERE id = 1", cnPg, tx)
                    For i As Integer = 0 To columnas.Count - 1
                        update.Parameters.AddWithValue("@p" & i, Convertir(mapa.TraducirValor(origen, columnas(i), lector.GetValue(i)), esquema.TipoDe(destino, mapeo(columnas(i)))))
                    Next

                    ' This is the number of rows updated. It is 0 if the destination has no row
                    ' with id 1, and that row is never created.
                    detalle.Insertadas = update.ExecuteNonQuery()
                End Using
            End Using
        End Using

    End Sub

    ''' <summary>Ajusta la secuencia de cada tabla copiada para que el próximo
    ''' registro nuevo no choque contra un registro del checador.</summary>
    Private Sub ReajustarSecuencias(cnPg As NpgsqlConnection, tx As NpgsqlTransaction, esquema As EsquemaDestino, tablas As List(Of String), r As ResultadoImportacionChecadorDTO)
        ' Una secuencia que no se pueda reajustar no tumba la importación:
        ' se anota y se avisa.
        Dim fallidas As New List(Of String)()
        For Each tabla In tablas
            ' Tables without a PK, or with a composite PK, have no single sequence to reset.
            If Not esquema.LlavePrimaria.ContainsKey(tabla) OrElse esquema.LlavePrimaria(tabla).Count <> 1 Then
                Continue For
            End If
            Dim pk As String = esquema.LlavePrimaria(tabla)(0)

            ' Cada ajuste va en su propio savepoint para que un fallo no
            ' invalide la transacción completa.
            Dim savepoint As String = "sp_seq_" & Math.Abs(tabla.GetHashCode()).ToString()
            Using sp As New NpgsqlCommand("SAVEPOINT " & savepoint, cnPg, tx)
                sp.ExecuteNonQuery()
            End Using
            Try
                ' setval marks the value as used, so the next nextval returns one more than the
                ' highest key. With MAX(id) = 340 the next new row gets 341. On an empty table
                ' GREATEST raises 0 to 1, because setval rejects a value below the sequence
                ' minimum, so the first new row gets 2. Tables without an owned sequence yield no
                ' row and are left unchanged.
                Using comando As New NpgsqlCommand("SELECT setval(s.seq, GREATEST(COALESCE((SELECT MAX(""" & pk & """) FROM """ & tabla & """), 0), 1)) FROM (SELECT pg_get_serial_sequence(@t, @c) AS seq) s WHERE s.seq IS NOT NULL", cnPg, tx)
                    comando.Parameters.AddWithValue("@t", tabla)
                    comando.Parameters.AddWithValue("@c", pk)
                    comando.ExecuteScalar()
                End Using
                Using rel As New NpgsqlCommand("RELEASE SAVEPOINT " & savepoint, cnPg, tx)
                    rel.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                ' After an error PostgreSQL refuses further commands until the savepoint is rolled
                ' back. Without this, the later tables and the commit would fail.
                Using rb As New NpgsqlCommand("ROLLBACK TO SAVEPOINT " & savepoint, cnPg, tx)
                    rb.ExecuteNonQuery()
                End Using
                fallidas.Add(tabla & ": " & ex.Message)
            End Try
        Next

        If fallidas.Count > 0 Then
            ' Only the first five failures are listed; the count includes all of them.
            r.AvisoSecuencias = $"{fallidas.Count} secuencia(s) no se pudieron reajustar y hay que revisarlas " &
                    $"antes de dar de alta registros nuevos: {String.Join(" | ", fallidas.Take(5))}"
        End If
    End Sub

    ''' <summary>Vuelve legible una violación de integridad: dice qué tenía que ir
    ''' en cada columna y enseña el error, no sólo el nombre técnico.</summary>
    Private Function Describir(ex As PostgresException, columnas As List(Of String), cmd As NpgsqlCommand) As String
        Dim partes As New List(Of String)()
        ' Parameters are in the same order as columnas, which here are the destination columns.
        For i As Integer = 0 To columnas.Count - 1
            Dim valor = cmd.Parameters(i).Value
            Dim texto As String = If(valor Is Nothing OrElse IsDBNull(valor), "NULL", valor.ToString())
            If texto.Length > 60 Then
                texto = texto.Substring(0, 60) & "..."
            End If
            partes.Add($"{columnas(i)}={texto}")
        Next

        Dim detalle As String = ex.MessageText
        If Not String.IsNullOrEmpty(ex.ConstraintName) Then
            detalle &= $" [restriccion {ex.ConstraintName}]"
        End If
        If Not String.IsNullOrEmpty(ex.ColumnName) Then
            detalle &= $" [columna {ex.ColumnName}]"
        End If

        Return $"{detalle}. La fila traia: {String.Join(", ", partes)}. " &
            "Si es un catalogo cerrado que del otro lado se llama distinto, declaralo en la seccion ""valores"" de database/mapa_checador.json."
    End Function

    Private Function ContarOrigen(cn As MySqlConnection, tabla As String) As Long
        ' Counts the raw table, before any one-per-key filter, so the COPY threshold is compared
        ' with the full source size.
        Using comando As New MySqlCommand("SELECT COUNT(*) FROM `" & tabla.Replace("`", "``") & "`", cn)
            Return Convert.ToInt64(comando.ExecuteScalar())
        End Using
    End Function

    ''' <summary>Indica si la columna del destino admite nulos; si no se conoce,
    ''' se asume que sí.</summary>
    Private Function AceptaNulos(esquema As EsquemaDestino, tabla As String, columna As String) As Boolean
        ' Unknown counts as nullable, which keeps such a column out of a unique-index key.
        If Not esquema.Columnas.ContainsKey(tabla) Then
            Return True
        End If
        If Not esquema.Columnas(tabla).ContainsKey(columna) Then
            Return True
        End If

        Return esquema.Columnas(tabla)(columna).AceptaNulos
    End Function

    Private Function ContarDestino(cn As NpgsqlConnection, tx As NpgsqlTransaction, tabla As String) As Long
        Using comando As New NpgsqlCommand("SELECT COUNT(*) FROM """ & tabla.Replace("""", """""") & """", cn, tx)
            Return Convert.ToInt64(comando.ExecuteScalar())
        End Using
    End Function

    ''' <summary>Normaliza el valor del origen al tipo nativo del destino.
    ''' Un fallo de conversión devuelve NULL para que el proceso siga.</summary>
    Private Function Convertir(valor As Object, tipoPg As String) As Object
        If valor Is Nothing OrElse IsDBNull(valor) Then
            Return DBNull.Value
        End If

        ' Una fecha cero de MySQL no es válida: llega como nulo.
        If TypeOf valor Is Date AndAlso CDate(valor) = Date.MinValue Then Return DBNull.Value
        If TypeOf valor Is MySql.Data.Types.MySqlDateTime Then
            Dim fecha As MySql.Data.Types.MySqlDateTime = CType(valor, MySql.Data.Types.MySqlDateTime)
            If Not fecha.IsValidDateTime Then
                Return DBNull.Value
            End If
            valor = fecha.GetDateTime()
        End If
        Try
            Select Case tipoPg
                Case "bool"
                    If TypeOf valor Is Boolean Then
                        Return valor
                    End If
                    Dim texto As String = valor.ToString().Trim()
                    If texto.Length = 0 Then
                        Return DBNull.Value
                    End If
                    If String.Equals(texto, "true", StringComparison.OrdinalIgnoreCase) Then
                        Return True
                    End If
                    If String.Equals(texto, "false", StringComparison.OrdinalIgnoreCase) Then
                        Return False
                    End If
                    ' Numeric text is true when nonzero: "0" is False, "1" or "2" True. Text such
                    ' as "si" fails to parse and becomes NULL.
                    Return Convert.ToDouble(texto) <> 0
                Case "int2"
                    Return Convert.ToInt16(valor)
                Case "int4"
                    Return Convert.ToInt32(valor)
                Case "int8"
                    Return Convert.ToInt64(valor)
                Case "numeric"
                    Return Convert.ToDecimal(valor)
                Case "float4"
                    Return Convert.ToSingle(valor)
                Case "float8"
                    Return Convert.ToDouble(valor)
                Case "date", "timestamp", "timestamptz"
                    Return Convert.ToDateTime(valor)
                Case "time"
                    If TypeOf valor Is TimeSpan Then
                        Return valor
                    End If
                    Return TimeSpan.Parse(valor.ToString())
                Case "bytea"
                    If TypeOf valor Is Byte() Then
                        Return valor
                    End If
                    Return Text.Encoding.UTF8.GetBytes(valor.ToString())
                Case Else
                    ' Any other type, including citext, bpchar and text, is sent as a string.
                    Return valor.ToString()
            End Select
        Catch
            Return DBNull.Value
        End Try
    End Function

    ''' <summary>Tipo de parámetro nativo del destino para que llegue tal cual.</summary>
    Private Function TipoNpgsql(tipoPg As String) As NpgsqlDbType
        Select Case tipoPg
            Case "bool"
                Return NpgsqlDbType.Boolean
            Case "int2"
                Return NpgsqlDbType.Smallint
            Case "int4"
                Return NpgsqlDbType.Integer
            Case "int8"
                Return NpgsqlDbType.Bigint
            Case "numeric"
                Return NpgsqlDbType.Numeric
            Case "float4"
                Return NpgsqlDbType.Real
            Case "float8"
                Return NpgsqlDbType.Double
            Case "date"
                Return NpgsqlDbType.Date
            Case "timestamp"
                Return NpgsqlDbType.Timestamp
            Case "timestamptz"
                Return NpgsqlDbType.TimestampTz
            Case "time"
                Return NpgsqlDbType.Time
            Case "bytea"
                Return NpgsqlDbType.Bytea
            Case "citext"
                Return NpgsqlDbType.Citext
            Case "bpchar"
                Return NpgsqlDbType.Char
            Case Else
                ' Type names are PostgreSQL internal names such as int4; any unlisted type is sent
                ' as text.
                Return NpgsqlDbType.Text
        End Select
    End Function

End Module
