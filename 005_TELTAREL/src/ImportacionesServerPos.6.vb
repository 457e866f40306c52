' Moves data from the k95 source schema (read through cnPg) into the target catalog and sales
' tables (written through cnMy). LeerAplicaciones builds a map from a payment key to the documents
' it settles. CargarDocumentosKepler fills shared header and line dictionaries for each entry of
' FamiliasDocumento, and those dictionaries have the shapes that CrearDocumentoVenta takes to
' rebuild one sales document inside a transaction. The two catalog importers copy code/description
' rows into target tables by upsert, so they can be rerun over the same data.
Imports Npgsql

Partial Public Module ImportacionesServerPos

    ''' <summary>
    ''' Builds a case-insensitive map of payment key to a list of (document key, amount) pairs from
    ''' one k95 table's rows for the branch. Each row has two sides. pagoEnPos1 decides whether the
    ''' first side (c4–c6) or the second side (c7–c9) is the payment, and the other side becomes the
    ''' document.
    ''' </summary>
    Private Function LeerAplicaciones(cnPg As NpgsqlConnection, tabla As String, suc As String, pagoEnPos1 As Boolean) As Dictionary(Of String, List(Of Tuple(Of String, Decimal)))
        Dim aplicaciones As New Dictionary(Of String, List(Of Tuple(Of String, Decimal)))(StringComparer.OrdinalIgnoreCase)
        ' Only the type letter depends on the table ("U" for kduf, "X" otherwise). Both sides'
        ' nature letters come out the same for every table.
        Dim tipo As String = If(tabla = "kduf", "U", "X")
        Dim naturalezaCargo As String = If(tabla = "kduf", "D", "D")
        Dim naturalezaAbono As String = If(tabla = "kduf", "A", "A")
        Using cmd As New NpgsqlCommand("SELECT c4,c5,c6,c7,c8,c9,c10 FROM k95." & tabla & " WHERE c1=@suc", cnPg)
            cmd.Parameters.AddWithValue("@suc", suc)
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    ' Keys take the form type|nature|int|int|trimmed text. Converting the numeric
                    ' columns to Int32 drops the decimal part of their text, so c4=1.0, c5=7.0,
                    ' c6=" A1 " gives "U|D|1|7|A1" for kduf.
                    Dim claveCargo As String = tipo & "|" & naturalezaCargo & "|" & Convert.ToInt32(rd.GetDecimal(0)) & "|" & Convert.ToInt32(rd.GetDecimal(1)) & "|" & rd.GetString(2).Trim()
                    Dim claveAbono As String = tipo & "|" & naturalezaAbono & "|" & Convert.ToInt32(rd.GetDecimal(3)) & "|" & Convert.ToInt32(rd.GetDecimal(4)) & "|" & rd.GetString(5).Trim()
                    ' A NULL amount is read as zero, so rows with a NULL, zero or negative amount
                    ' add nothing to the map.
                    Dim importe As Decimal = If(rd.IsDBNull(6), 0D, rd.GetDecimal(6))
                    If importe > 0D Then
                        Dim clavePago As String = If(pagoEnPos1, claveCargo, claveAbono)
                        Dim claveDocumento As String = If(pagoEnPos1, claveAbono, claveCargo)
                        ' A payment can apply to several documents, so each payment key gathers a
                        ' list. The same document may appear twice if two rows repeat the same
                        ' pair.
                        If Not aplicaciones.ContainsKey(clavePago) Then
                            aplicaciones(clavePago) = New List(Of Tuple(Of String, Decimal))()
                        End If
                        aplicaciones(clavePago).Add(Tuple.Create(claveDocumento, importe))
                    End If
                End While
            End Using
        End Using
        Return aplicaciones
    End Function

    ''' <summary>
    ''' Runs two queries for each family key of FamiliasDocumento: headers inside the date window,
    ''' then all line rows for that family. Results are added to the caller's dictionaries, so
    ''' repeated calls accumulate into them.
    ''' </summary>
    Private Sub CargarDocumentosKepler(cnPg As NpgsqlConnection, suc As String, desde As DateTime, hasta As DateTime,
                                       encabezados As Dictionary(Of String, EncabezadoKepler),
                                       partidas As Dictionary(Of String, List(Of PartidaKepler)))
        For Each familia In FamiliasDocumento
            ' A family key splits on "|" into general, nature, group and type. Group and type are
            ' parsed as decimals, so these two parts must be numeric or CDec throws.
            Dim partes As String() = familia.Key.Split("|"c)
            Using cmdEnc As New NpgsqlCommand("
                SELECT m.c6, m.c9, m.c10, m.c16, m.c43
                FROM k95.kdm1 m
                WHERE m.c1=@suc AND m.c2=@gen AND m.c3=@nat AND m.c4=@gru AND m.c5=@tip
                  AND m.c9 >= @d AND m.c9 < @h", cnPg)
                cmdEnc.Parameters.AddWithValue("@suc", suc)
                cmdEnc.Parameters.AddWithValue("@gen", partes(0))
                cmdEnc.Parameters.AddWithValue("@nat", partes(1))
                cmdEnc.Parameters.AddWithValue("@gru", CDec(partes(2)))
                cmdEnc.Parameters.AddWithValue("@tip", CDec(partes(3)))
                cmdEnc.Parameters.AddWithValue("@d", desde)
                cmdEnc.Parameters.AddWithValue("@h", hasta)
                Using rd = cmdEnc.ExecuteReader()
                    While rd.Read()
                        Dim folioTexto As String = rd.GetString(0).Trim()
                        ' Header keys are the family key plus the trimmed folio text, the same
                        ' form the line loop builds. Lines are matched to their header through
                        ' this key.
                        Dim clave As String = familia.Key & "|" & folioTexto
                        Dim folio As Long = 0
                        ' Leading zeros are stripped before parsing, so "000123" gives 123. Text
                        ' that is not a number, or is all zeros, leaves folio at 0.
                        Long.TryParse(folioTexto.TrimStart("0"c), folio)
                        ' Assigning by key replaces any earlier header with the same key, so the
                        ' last row read wins.
                        encabezados(clave) = New EncabezadoKepler With {
                            .Clave = clave,
                            .TipoTeltarel = familia.Value.Tipo,
                            .Folio = folio,
                            .Fecha = rd.GetDateTime(1),
                            .TerceroClave = If(rd.IsDBNull(2), "", rd.GetString(2).Trim()),
                            .Total = If(rd.IsDBNull(3), 0D, rd.GetDecimal(3)),
                            .Cancelado = If(rd.IsDBNull(4), "", rd.GetString(4).Trim()) = "C",
                            .ACredito = familia.Value.ACredito,
                            .Serie = familia.Value.Serie,
                            .EsProveedor = familia.Value.EsProveedor,
                            .SinPartidas = familia.Value.SinInventario
                        }
                    End While
                End Using
            End Using

            ' The line query has no date filter. The ContainsKey check below limits the lines to
            ' headers already loaded, which carries the header query's date window over to the
            ' lines. Ordering by c6, c7 keeps each document's lines in source order.
            Using cmdPar As New NpgsqlCommand("
                SELECT m.c6, m.c8, m.c9, m.c12, m.c13
                FROM k95.kdm2 m
                WHERE m.c1=@suc AND m.c2=@gen AND m.c3=@nat AND m.c4=@gru AND m.c5=@tip
                ORDER BY m.c6, m.c7", cnPg)
                cmdPar.Parameters.AddWithValue("@suc", suc)
                cmdPar.Parameters.AddWithValue("@gen", partes(0))
                cmdPar.Parameters.AddWithValue("@nat", partes(1))
                cmdPar.Parameters.AddWithValue("@gru", CDec(partes(2)))
                cmdPar.Parameters.AddWithValue("@tip", CDec(partes(3)))
                Using rd = cmdPar.ExecuteReader()
                    While rd.Read()
                        Dim clave As String = familia.Key & "|" & rd.GetString(0).Trim()
                        If encabezados.ContainsKey(clave) Then
                            If Not partidas.ContainsKey(clave) Then
                                partidas(clave) = New List(Of PartidaKepler)()
                            End If
                            partidas(clave).Add(New PartidaKepler With {
                                .Clave = clave,
                                .Articulo = If(rd.IsDBNull(1), "", rd.GetString(1).Trim()),
                                .Cantidad = If(rd.IsDBNull(2), 0D, Convert.ToDecimal(rd.GetDouble(2))),
                                .Precio = If(rd.IsDBNull(3), 0D, Convert.ToDecimal(rd.GetDouble(3))),
                                .Importe = If(rd.IsDBNull(4), 0D, Convert.ToDecimal(rd.GetDouble(4)))
                            })
                        End If
                    End While
                End Using
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Returns the new document id, or 0 with motivo set. That happens when the type code is not
    ''' found, or when any insert fails and the transaction is rolled back.
    ''' </summary>
    Private Function CrearDocumentoVenta(cnMy As NpgsqlConnection, enc As EncabezadoKepler, lineas As List(Of PartidaKepler),
                                         articulo As Dictionary(Of String, Integer), sucursalId As Integer, almacenId As Integer,
                                         usuarioId As Integer, empresaId As Integer, ByRef motivo As String) As Long
        motivo = ""
        Dim tipoId As Integer = 0
        ' The ::citext cast makes the type-code match ignore case. This lookup runs outside the
        ' transaction.
        Using cmd As New NpgsqlCommand("SELECT id FROM ven_tipos_documento WHERE codigo=@c::citext LIMIT 1", cnMy)
            cmd.Parameters.AddWithValue("@c", enc.TipoTeltarel)
            Dim valor As Object = cmd.ExecuteScalar()
            If valor IsNot Nothing AndAlso Not TypeOf valor Is DBNull Then
                tipoId = Convert.ToInt32(valor)
            End If
        End Using
        If tipoId = 0 Then
            motivo = "tipo " & enc.TipoTeltarel & " no existe"
            Return 0
        End If

        Dim terceroId As Integer? = Nothing
        ' An empty or unmatched party code leaves terceroId null. The document is still created,
        ' with a NULL client or supplier.
        If enc.TerceroClave <> "" Then
            Using cmd As New NpgsqlCommand("SELECT id FROM " & If(enc.EsProveedor, "cat_proveedores", "cat_clientes") & " WHERE codigo=@c::citext AND empresa_id=@e LIMIT 1", cnMy)
                cmd.Parameters.AddWithValue("@c", enc.TerceroClave)
                cmd.Parameters.AddWithValue("@e", empresaId)
                Dim valor As Object = cmd.ExecuteScalar()
                If valor IsNot Nothing AndAlso Not TypeOf valor Is DBNull Then
                    terceroId = Convert.ToInt32(valor)
                End If
            End Using
        End If

        ' The subtotal sums every line passed in, including lines whose article is later skipped
        ' because it is not in the articulo map.
        Dim subtotal As Decimal = If(lineas IsNot Nothing, lineas.Sum(Function(l) l.Importe), 0D)
        ' Tax is whatever the header total exceeds the lines by: total 116 with lines summing 100
        ' gives 16. A gap under half a cent (100.003 vs 100) is set to 0.
        Dim impuesto As Decimal = enc.Total - subtotal
        If Math.Abs(impuesto) < 0.005D Then impuesto = 0D
        ' Only open credit documents carry a balance. Cash or cancelled documents start with saldo
        ' 0, and cancellation takes precedence in both saldo and estatus.
        Dim saldo As Decimal = If(enc.Cancelado OrElse Not enc.ACredito, 0D, enc.Total)
        Dim estatus As String = If(enc.Cancelado, "CANCELADO", If(enc.ACredito, "ABIERTO", "LIQUIDADO"))
        Dim documentoId As Long = 0

        Using tx = cnMy.BeginTransaction()
            Try
                ' The currency lookup receives the transaction, so it runs inside it alongside the
                ' inserts.
                Dim monedaId As Integer = CajaPos.ObtenerMonedaPredeterminadaId(cnMy, tx)
                ' Supplier documents store the party in proveedor_id and others in cliente_id.
                ' Both are bound to the same @cli value.
                Using cmd As New NpgsqlCommand("
                    INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, almacen_id, folio, serie, " & If(enc.EsProveedor, "proveedor_id", "cliente_id") & ", usuario_id, moneda_id, fecha, subtotal, impuesto_total, total, saldo, estatus, observaciones)
                    VALUES (@tipo,@suc,@alm,@folio,@ser,@cli,@usr,@mon,@fec,@sub,@imp,@tot,@sal,@est,@obs) RETURNING id", cnMy)
                    cmd.Transaction = tx
                    cmd.Parameters.AddWithValue("@tipo", tipoId)
                    cmd.Parameters.AddWithValue("@suc", sucursalId)
                    cmd.Parameters.AddWithValue("@alm", almacenId)
                    cmd.Parameters.AddWithValue("@folio", enc.Folio)
                    cmd.Parameters.AddWithValue("@ser", If(enc.Serie, ""))
                    cmd.Parameters.AddWithValue("@cli", If(terceroId.HasValue, CObj(terceroId.Value), DBNull.Value))
                    cmd.Parameters.AddWithValue("@usr", usuarioId)
                    cmd.Parameters.AddWithValue("@mon", monedaId)
                    cmd.Parameters.AddWithValue("@fec", enc.Fecha)
                    cmd.Parameters.AddWithValue("@sub", subtotal)
                    cmd.Parameters.AddWithValue("@imp", impuesto)
                    cmd.Parameters.AddWithValue("@tot", enc.Total)
                    cmd.Parameters.AddWithValue("@sal", saldo)
                    cmd.Parameters.AddWithValue("@est", estatus)
                    ' The header key is stored in observaciones, which is the only link from the
                    ' new document back to its source rows.
                    cmd.Parameters.AddWithValue("@obs", "Reconstruido de Kepler " & enc.Clave)
                    documentoId = Convert.ToInt64(cmd.ExecuteScalar())
                End Using

                Dim renglon As Integer = 0
                ' A null line list is treated as empty, giving a header with no detail rows.
                For Each partida In If(lineas, New List(Of PartidaKepler)())
                    If articulo.ContainsKey(partida.Articulo) Then
                        ' The line number advances only for mapped articles, so numbering has no
                        ' gaps for skipped lines. If the mapped id is missing from cat_articulos,
                        ' the INSERT…SELECT adds nothing, but the number is still used.
                        renglon += 1
                        Using cmd As New NpgsqlCommand("
                        INSERT INTO ven_documentos_detalle (documento_id, renglon, articulo_id, codigo_articulo, descripcion_articulo, almacen_id, unidad_id, cantidad, precio_unitario, importe_neto, total_linea, costo_unitario)
                        SELECT @doc, @ren, a.id, a.codigo, a.descripcion, @alm, a.unidad_base_id, @cant, @pre, @imp, @imp, COALESCE(a.costo_promedio,0)
                        FROM cat_articulos a WHERE a.id=@art", cnMy)
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@doc", documentoId)
                            cmd.Parameters.AddWithValue("@ren", renglon)
                            cmd.Parameters.AddWithValue("@alm", almacenId)
                            cmd.Parameters.AddWithValue("@cant", partida.Cantidad)
                            cmd.Parameters.AddWithValue("@pre", partida.Precio)
                            ' The same amount fills both importe_neto and total_linea. Cost falls
                            ' back to 0 when the article has no average cost.
                            cmd.Parameters.AddWithValue("@imp", partida.Importe)
                            cmd.Parameters.AddWithValue("@art", articulo(partida.Articulo))
                            cmd.ExecuteNonQuery()
                        End Using
                    End If
                Next
                tx.Commit()
            Catch ex As Exception
                tx.Rollback()
                motivo = ex.Message
                Return 0
            End Try
        End Using
        Return documentoId
    End Function

    ''' <summary>
    ''' Both table names are concatenated into the SQL, so they must be valid identifiers. Rows with
    ''' a NULL or blank code are filtered out in the query.
    ''' </summary>
    Private Function ImportarTablaCodigoDescripcion(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection,
                                                    tablaOrigen As String, tablaDestino As String,
                                                    empresaId As Integer) As ResultadoImportacionDTO
        Dim filas As Integer = 0
        Using cmd As New NpgsqlCommand("SELECT c1, c2 FROM k95." & tablaOrigen & " WHERE c1 IS NOT NULL AND trim(c1) <> ''", cnPg)
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    Dim codigo As String = rd.GetString(0).Trim()
                    Dim descripcion As String = If(rd.IsDBNull(1), "", rd.GetString(1)).Trim()
                    ' The upsert on (empresa_id, codigo) refreshes the description and reactivates
                    ' an existing row, so reruns update rather than duplicate. Each row is a
                    ' separate statement with no surrounding transaction.
                    Using ins As New NpgsqlCommand("INSERT INTO " & tablaDestino & " (empresa_id,codigo,descripcion,activo) VALUES (@e,@c,@d,true) ON CONFLICT (empresa_id,codigo) DO UPDATE SET descripcion=EXCLUDED.descripcion, activo=true", cnMy)
                        ins.Parameters.AddWithValue("@e", empresaId)
                        ins.Parameters.AddWithValue("@c", codigo)
                        ins.Parameters.AddWithValue("@d", descripcion)
                        ins.ExecuteNonQuery()
                    End Using
                    ' The count includes both inserted and updated rows. Any exception stops the
                    ' loop and propagates, so a returned result always reports success.
                    filas += 1
                End While
            End Using
        End Using
        Return New ResultadoImportacionDTO With {
            .Exitoso = True,
            .Mensaje = filas & " fila(s) importada(s)/actualizada(s) en " & tablaDestino & ".",
            .FilasProcesadas = filas
        }
    End Function

    ''' <summary>
    ''' Follows the same upsert pattern for unit codes from kdid.
    ''' </summary>
    Private Function ImportarUnidadesMedida(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection, empresaId As Integer) As ResultadoImportacionDTO
        Dim filas As Integer = 0
        Using cmd As New NpgsqlCommand("SELECT c1, c2 FROM k95.kdid WHERE c1 IS NOT NULL AND trim(c1) <> ''", cnPg)
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    Dim codigo As String = rd.GetString(0).Trim()
                    Dim descripcion As String = If(rd.IsDBNull(1), "", rd.GetString(1)).Trim()
                    ' permite_decimales is set to false only when a row is first inserted. The
                    ' conflict branch leaves it unchanged, so a value already set on an existing
                    ' unit is kept.
                    Using ins As New NpgsqlCommand("INSERT INTO cat_unidades_medida (empresa_id,codigo,descripcion,permite_decimales,activo) VALUES (@e, @c, @d, false, true) ON CONFLICT (empresa_id,codigo) DO UPDATE SET descripcion=EXCLUDED.descripcion, activo=true", cnMy)
                        ins.Parameters.AddWithValue("@e", empresaId)
                        ins.Parameters.AddWithValue("@c", codigo)
                        ins.Parameters.AddWithValue("@d", descripcion)
                        ins.ExecuteNonQuery()
                    End Using
                    filas += 1
                End While
            End Using
        End Using
        Return New ResultadoImportacionDTO With {
            .Exitoso = True,
            .Mensaje = filas & " fila(s) importada(s)/actualizada(s) en cat_unidades_medida.",
            .FilasProcesadas = filas
        }
    End Function

End Module
