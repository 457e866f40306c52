' Recomputes weighted-average inventory costs for chosen articles from a start date onward, either
' as a preview or as a committed change. Recalcular validates the request, picks the article ids
' (given, or every article with movements since the date), and opens a single transaction. For
' each article it finds the first movement id on or after the date and hands it to
' RecalcularArticulo, which replays the article's movements in id order with two running chains:
' "Prev" is the recalculated one and "Rec" is what the kardex holds. Preview and apply run the
' same writes; a preview simply rolls them back. When applying, the authorization is consumed and
' a trace header is opened before any write, and Totalizar and CerrarRastro fill that header just
' before the commit.
Imports Npgsql

''' <summary>
''' Recalculo de costos desde una fecha hacia adelante: capturas tardias, movimientos corregidos o costos
''' fijados a mano por error.
'''
''' Base: promedio ponderado. Las <b>entradas que toman su costo de otro movimiento</b> (traspasos y
''' cancelaciones del ultimo costo, devoluciones de la salida de su documento de origen) lo heredan; las
''' <b>entradas externas</b> (compra, saldo inicial) respetan el costo capturado. Los <b>articulos de servicio,
''' no inventariables y kits no se tocan</b>. Lo que depende de un costo que no se sabe reproducir
''' <b>excluye</b> al articulo (sin tocarlo).
'''
''' El costo del catalogo (costo promedio, costo ultimo) se actualiza al final. Los movimientos se graban con
''' su nueva cantidad, costo, promedio posterior y existencia. Al aplicar se escribe un rastro de cada celda
''' que cambia en <c>inv_recalculos_costo_cambios</c> (tabla, fila, campo, antes y despues), incluidos los
''' renglones de venta que se corrigieron (<c>ven_documentos_detalle.costo_unitario</c>).
''' </summary>
Public Module RecalculoCostoPos

    ''' <summary>
    ''' Operation code passed to the authorization check when a recalculation is applied.
    ''' </summary>
    Public Const OperacionAutorizacion As String = "AJUSTE_COSTO"
    ''' <summary>
    ''' Entity name that goes with the fiche key in the authorization check.
    ''' </summary>
    Public Const EntidadFicha As String = "inv_recalculo_costo"
    ''' <summary>
    ''' Two costs within this distance count as equal. It is half of the last decimal R4 keeps, so
    ''' 10.0004 and 10.0000 match but 10.0006 and 10.0000 do not.
    ''' </summary>
    Private Const Tolerancia As Decimal = 0.0005D

    ' Tipos de articulo que no llevan costo de inventario.
    Private ReadOnly TiposSinInventario() As String = {"SERVICIO", "NO_INVENTARIABLE", "KIT"}

#Region "Clasificacion de movimientos"

    ''' <summary>
    ''' How an entry gets its cost during the replay. NoSoportado excludes the whole article instead
    ''' of guessing its cost.
    ''' </summary>
    Private Enum OrigenCosto
        Externo      ' compra / saldo inicial: respeta el costo capturado
        Ultimo       ' traspaso entrada / cancelacion: toma el ultimo costo
        EspejoVenta  ' devolucion: costo de la salida de su documento de origen
        NoSoportado  ' otra contraparte: excluye al articulo
    End Enum

    ''' <summary>
    ''' Type matching ignores case, and a null type becomes empty, which ends in NoSoportado. The
    ''' explicit names are checked first, so "IE0301" and "IE0601" never reach the generic pattern
    ''' rule under Case Else.
    ''' </summary>
    Private Function OrigenDeEntrada(tipo As String) As OrigenCosto
        Select Case (If(tipo, "")).ToUpperInvariant()
            Case "ENTRADA_TRASPASO", "ENTRADA_TRASPASO_RECEPCION", "ENTRADA_TRASPASO_REGRESO",
                 "CANCELACION", "CANCELACION_ORDEN_TALLER", "IE0301"
                Return OrigenCosto.Ultimo
            Case "ENTRADA_DEVOLUCION"
                Return OrigenCosto.EspejoVenta
            Case "ENTRADA_COMPRA", "ENTRADA_SALDO_INICIAL", "CANCELACION_DEVOLUCION_COMPRA",
                 "AJUSTE_LIMPIEZA_RESIDUO"
                Return OrigenCosto.Externo
            Case "IE0601"
                Return OrigenCosto.NoSoportado
            Case Else
                Dim t = (If(tipo, "")).ToUpperInvariant()
                If t.StartsWith("KEP_") Then Return OrigenCosto.Externo
                ' Only six-character codes of "CE" or "IE" plus four digits count as external,
                ' e.g. "ie1234" becomes "IE1234" and gives Externo, while "IE12A4" or "IE12345"
                ' give NoSoportado.
                If t.Length = 6 AndAlso (t.StartsWith("CE") OrElse t.StartsWith("IE")) AndAlso t.Substring(2).All(AddressOf Char.IsDigit) Then
                    Return OrigenCosto.Externo                                    ' CEnnnn / IEnnnn
                End If
                Return OrigenCosto.NoSoportado
        End Select
    End Function

    ' Salidas cuyo costo no se sabe reproducir (produccion, conversion, maquila, IS0601, PS0101).
    Private Function SalidaNoSoportada(tipo As String) As Boolean
        ' These are substring and prefix tests, so any exit type that contains PRODUCCION or
        ' CONVERSION, or starts with MAQ, excludes the article. A null type is treated as empty
        ' and is supported.
        Dim t = (If(tipo, "")).ToUpperInvariant()
        Return t.Contains("PRODUCCION") OrElse t.Contains("CONVERSION") OrElse t.StartsWith("MAQ") _
            OrElse t = "IS0601" OrElse t = "PS0101"
    End Function

    ''' <summary>
    ''' Four-decimal rounding used for every stored cost and average. Midpoints go away from zero:
    ''' 1.23455 gives 1.2346 and -1.23455 gives -1.2346.
    ''' </summary>
    Private Function R4(v As Decimal) As Decimal
        Return Math.Round(v, 4, MidpointRounding.AwayFromZero)
    End Function

    ' Costo manual legitimo: una cifra positiva. El cero (y los negativos) NO es un costo.
    Private Function SeRespeta(valor As Decimal, respetarManuales As Boolean) As Boolean
        ' Decides whether a value that differs from the chain is kept as a deliberate manual cost.
        ' When respetarManuales is False, every such value is replaced by the recalculated one.
        Return respetarManuales AndAlso valor > 0D
    End Function

    ' Aviso de un costo fijado a mano que salta de un numero a otro.
    Private Sub AvisarSalto(r As RecalculoArticuloDTO, fecha As Date?, que As String, antes As Decimal, fijado As Decimal, respetado As Boolean)
        ' Without a date, which is the catalog case, the text starts directly with "el". The
        ' ending gives one of three outcomes: respected, ignored because the value is zero or
        ' negative, or ignored because the caller asked to ignore manual costs.
        r.Avisos.Add(
            If(fecha IsNot Nothing, "El " & fecha.Value.ToString(FormatoPos.FormatoFechaHora) & " ", "") _
            & "el " & que & " se fijo a mano de " & antes.ToString("#,##0.00##") & " a " & fijado.ToString("#,##0.00##") & ": " _
            & If(respetado, "se respeta.",
                 If(fijado <= 0D, "se ignora (cero no es un costo).", "se ignora (asi se pidio).")))
    End Sub

    ' Promedio ponderado despues de una entrada. Sin saldo previo (o si la entrada no deja saldo)
    ' el promedio es el costo de la entrada.
    Private Function PromedioTrasEntrada(existenciaPrevia As Decimal, promedioPrevio As Decimal,
                                         cantidad As Decimal, costo As Decimal) As Decimal
        ' Example: previous stock 10 at average 5 plus an entry of 5 at 8 gives (50 + 40) / 15 =
        ' 6. With previous stock 0 or -2, the average is just the entry cost.
        Dim nuevaExistencia = existenciaPrevia + cantidad
        If existenciaPrevia <= 0D OrElse nuevaExistencia <= 0D Then Return R4(costo)
        Return R4((existenciaPrevia * promedioPrevio + cantidad * costo) / nuevaExistencia)
    End Function

    ' Llave estable de una ficha de recalculo (la misma para los mismos articulos y la misma fecha).
    ' Va en la autorizacion.
    Public Function LlaveFicha(articuloIds As IEnumerable(Of Integer), desde As Date) As String
        ' Ids are deduplicated and sorted, so order and repeats do not change the key, and a null
        ' list counts as empty. The date uses the invariant culture, so the key does not depend on
        ' regional settings.
        Dim fuente = desde.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture) & ":" & String.Join(",", If(articuloIds, Enumerable.Empty(Of Integer)()).Distinct().OrderBy(Function(x) x))
        Using sha = Security.Cryptography.SHA1.Create()
            ' The 20-byte SHA-1 hash becomes 40 hex characters with the dashes removed. The first
            ' 30 are kept, and with the "RC" prefix the key has 32 characters.
            Return "RC" & BitConverter.ToString(sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(fuente))).Replace("-", "").Substring(0, 30)
        End Using
    End Function

#End Region

    ''' <summary>
    ''' Recalcula (o previsualiza) los costos de los articulos con movimientos desde
    ''' <see cref="RecalcularCostoRequestDTO.Desde"/>.
    ''' </summary>
    Public Function Recalcular(req As RecalcularCostoRequestDTO) As RecalculoCostoResultadoDTO
        ' All request checks run before the database is opened.
        If req Is Nothing Then Throw New InvalidOperationException("Falta la solicitud.")

        ' The time of day is dropped. Date.MinValue is read as "no date given".
        Dim desde = req.Desde.Date
        If desde = Date.MinValue OrElse desde > Date.Today Then
            Throw New InvalidOperationException("Indica desde que dia se recalcula (no puede ser futuro).")
        End If
        Dim motivo = If(req.Motivo, "").Trim()
        ' A reason is required only when applying, and it must have at least 5 characters after
        ' trimming.
        If req.Aplicar AndAlso motivo.Length < 5 Then Throw New InvalidOperationException("Escribe el motivo del recalculo (que se capturo mal y desde cuando).")

        Dim r As New RecalculoCostoResultadoDTO() With {.Desde = desde}

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Explicit ids are only deduplicated. Otherwise every article with a movement dated on
            ' or after the start is taken, in ascending order. The key is computed before the
            ' transaction, so a preview and the apply of the same selection give the same key.
            Dim ids As List(Of Integer) = If(req.ArticuloIds IsNot Nothing AndAlso req.ArticuloIds.Count > 0,
                                             req.ArticuloIds.Distinct().ToList(), ArticulosConMovimientosDesde(cn, desde))
            r.LlaveFicha = LlaveFicha(ids, desde)

            ' One transaction covers all articles, so an apply commits every article or none.
            Using tx = cn.BeginTransaction()
                Try
                    If req.Aplicar Then
                        ' Autorizacion ANTES de escribir.
                        FichasAutorizacionPos.ConsumirOPermiso(cn, tx, req.Ficha, req.UsuarioId, OperacionAutorizacion, "invCostoSinClave", EntidadFicha, r.LlaveFicha)
                        ' In a preview, RecalculoId is not set here. RecalcularArticulo writes
                        ' per-cell change rows only when this id is positive.
                        r.RecalculoId = AbrirRastro(cn, tx, req.UsuarioId, desde, motivo, "RECALCULO")
                    End If

                    For Each id In ids
                        ' An article with no movement on or after the date is skipped and does not
                        ' appear in the result, even if it was requested explicitly.
                        Dim primer = PrimerMovimientoDesde(cn, tx, id, desde)
                        If primer Is Nothing Then Continue For
                        ' No quantity adjustments are passed from here. Rows are locked only when
                        ' applying, because bloquear receives req.Aplicar.
                        Dim ra = RecalcularArticulo(cn, tx, id, primer.Value, Nothing, req.Aplicar, r.RecalculoId, req.ConKardex, req.RespetarCostosManuales)
                        r.Articulos.Add(ra)
                    Next

                    ' Totals must exist before CerrarRastro, which copies them into the trace
                    ' header.
                    Totalizar(r)
                    If req.Aplicar Then
                        CerrarRastro(cn, tx, r)
                        tx.Commit()
                        r.Aplicado = True
                    Else
                        ' RecalcularArticulo runs its UPDATE and INSERT statements in preview too,
                        ' so this rollback is what leaves the database unchanged.
                        tx.Rollback()
                    End If
                Catch
                    ' A failure while rolling back is swallowed so that the original exception is
                    ' the one rethrown.
                    Try : tx.Rollback() : Catch : End Try
                    Throw
                End Try
            End Using
        End Using

        If r.Aplicado Then
            ' The log entry is written only after a successful commit, outside the connection and
            ' the transaction.
            Bitacora.RegistrarBitacora("RECALCULO_COSTO", "inv_recalculos_costo", r.RecalculoId,
                $"Recalculo de costos desde {desde.ToString(FormatoPos.FormatoFecha)}: {r.ArticulosRecalculados} articulo(s), {r.MovimientosCambiados} movimiento(s), {r.RenglonesVentaCambiados} renglon(es) de venta; utilidad {r.CambioUtilidad.ToString("N2")}. Motivo: {motivo}")
        End If

        Return r
    End Function

    ''' <summary>
    ''' Excluded articles are only counted and add nothing to the sums. The sums are rounded to two
    ''' decimals here, at the total level.
    ''' </summary>
    Friend Sub Totalizar(r As RecalculoCostoResultadoDTO)
        r.ArticulosExcluidos = r.Articulos.Where(Function(x) x.Excluido).Count()
        Dim reales = r.Articulos.Where(Function(x) Not x.Excluido).ToList()
        r.ArticulosRecalculados = reales.Count
        r.MovimientosCambiados = reales.Sum(Function(x) x.MovimientosCambiados)
        r.RenglonesVentaCambiados = reales.Sum(Function(x) x.RenglonesVentaCambiados)
        r.RenglonesUnidadCorregida = reales.Sum(Function(x) x.RenglonesUnidadCorregida)
        r.CambioUtilidad = Math.Round(reales.Sum(Function(x) x.CambioUtilidad), 2)
        r.ValorAntes = Math.Round(reales.Sum(Function(x) x.ValorAntes), 2)
        r.ValorDespues = Math.Round(reales.Sum(Function(x) x.ValorDespues), 2)
    End Sub

    ''' <summary>
    ''' Runs on the bare connection before the transaction begins. It is used only when the request
    ''' names no articles.
    ''' </summary>
    Private Function ArticulosConMovimientosDesde(cn As NpgsqlConnection, desde As Date) As List(Of Integer)
        Dim ids As New List(Of Integer)()
        Using cmd As New NpgsqlCommand("SELECT DISTINCT articulo_id FROM inv_movimientos_inventario WHERE fecha >= @d ORDER BY 1", cn)
            cmd.Parameters.AddWithValue("@d", desde)
            Using dr = cmd.ExecuteReader()
                While dr.Read() : ids.Add(dr.GetInt32(0)) : End While
            End Using
        End Using
        Return ids
    End Function

    Private Function PrimerMovimientoDesde(cn As NpgsqlConnection, tx As NpgsqlTransaction, articuloId As Integer, desde As Date) As Long?
        ' MIN(id) is used because the replay runs in id order. Because desde has no time part, the
        ' fecha comparison includes the whole start day.
        Using cmd As New NpgsqlCommand("SELECT MIN(id) FROM inv_movimientos_inventario WHERE articulo_id=@a AND fecha >= @d", cn, tx)
            cmd.Parameters.AddWithValue("@a", articuloId)
            cmd.Parameters.AddWithValue("@d", desde)
            Dim v = cmd.ExecuteScalar()
            ' MIN over no rows returns DBNull, which becomes Nothing, so the caller skips the
            ' article.
            Return If(v Is Nothing OrElse IsDBNull(v), Nothing, CType(Convert.ToInt64(v), Long?))
        End Using
    End Function

    ''' <summary>
    ''' One kardex movement as read. The fields without the N prefix hold the stored values; the N
    ''' fields are filled during the replay and compared with them to decide what to write.
    ''' </summary>
    Private Class Mov
        Public Id As Long
        Public Tipo As String
        Public Naturaleza As String
        Public AlmacenId As Integer
        Public Cantidad As Decimal
        Public Costo As Decimal                 ' costo actual (kardex)
        Public Posterior As Decimal?            ' promedio posterior actual
        Public ExistenciaPosterior As Decimal
        Public DocumentoId As Long?
        Public Fecha As Date
        Public NCantidad As Decimal             ' nuevos
        Public NCosto As Decimal
        Public NPosterior As Decimal
        Public NExistencia As Decimal
    End Class

    ' Recalcula un articulo. Se usa la MISMA ruta para guardar y para previsualizar (Aplicar=False: calcula y
    ' la transaccion se cancela). <paramref name="ajustes"/> cambia la cantidad (y el costo) de movimientos dados.
    Friend Function RecalcularArticulo(cn As NpgsqlConnection, tx As NpgsqlTransaction, articuloId As Integer,
                                       desdeMovimientoId As Long, ajustes As Dictionary(Of Long, AjusteMovimientoRecalculo),
                                       bloquear As Boolean, recalculoId As Long, Optional conKardex As Boolean = False,
                                       Optional respetarManuales As Boolean = True) As RecalculoArticuloDTO
        ' Every exclusion below returns before any write. Writes happen only after the whole
        ' replay is done, so an excluded article is left exactly as it was.
        Dim res As New RecalculoArticuloDTO() With {.ArticuloId = articuloId}

        ' ---- Articulo y servicios.
        Dim tipo As String, costoCat As Decimal, costoUltimoCat As Decimal
        ' When bloquear is True, FOR UPDATE locks the catalog row until the transaction ends. A
        ' missing article is reported as excluded, not raised as an error.
        Using cmd As New NpgsqlCommand("SELECT codigo, descripcion, COALESCE(tipo_producto,''), COALESCE(costo_promedio,0), COALESCE(costo_ultimo,0) FROM cat_articulos WHERE id=@a" & If(bloquear, " FOR UPDATE", ""), cn, tx)
            cmd.Parameters.AddWithValue("@a", articuloId)
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then
                    res.Excluido = True : res.Motivo = "El articulo no existe." : Return res
                End If
                res.Codigo = dr.GetString(0) : res.Descripcion = dr.GetString(1)
                tipo = dr.GetString(2).ToUpperInvariant() : costoCat = dr.GetDecimal(3) : costoUltimoCat = dr.GetDecimal(4)
            End Using
        End Using
        ' Both costs start at the catalog value, so an excluded article reports no change in cost.
        res.CostoAntes = costoCat : res.CostoDespues = costoCat

        ' The type is uppercased and matched exactly. An empty type, from COALESCE, is not
        ' excluded.
        If TiposSinInventario.Contains(tipo) Then
            res.Excluido = True : res.Motivo = "Es " & tipo & ": no lleva costo de inventario." : Return res
        End If

        If bloquear Then
            ' Locks the stock rows of every warehouse for this article before the movements are
            ' read. The same rows are updated near the end.
            Using lock1 As New NpgsqlCommand("SELECT 1 FROM cat_existencias_articulo WHERE articulo_id=@a FOR UPDATE", cn, tx)
                lock1.Parameters.AddWithValue("@a", articuloId) : lock1.ExecuteNonQuery()
            End Using
        End If

        ' ---- Punto de partida: promedio (y ultimo costo) posterior al movimiento inmediato anterior.
        Dim promAnterior As Decimal? = Nothing, ultimoAnterior As Decimal = costoUltimoCat
        ' A SELECT without FROM always returns one row, so the unchecked dr.Read is fine. With no
        ' earlier movement the previous average stays Nothing, and the last cost falls back to the
        ' catalog's costo_ultimo.
        Using cmd As New NpgsqlCommand("SELECT (SELECT costo_promedio_posterior FROM inv_movimientos_inventario WHERE articulo_id=@a AND id < @d ORDER BY id DESC LIMIT 1)," &
                                       "        (SELECT costo_unitario FROM inv_movimientos_inventario WHERE articulo_id=@a AND id < @d AND naturaleza='ENTRADA' ORDER BY id DESC LIMIT 1)", cn, tx)
            cmd.Parameters.AddWithValue("@a", articuloId) : cmd.Parameters.AddWithValue("@d", desdeMovimientoId)
            Using dr = cmd.ExecuteReader()
                dr.Read()
                If Not dr.IsDBNull(0) Then promAnterior = dr.GetDecimal(0)
                If Not dr.IsDBNull(1) Then ultimoAnterior = dr.GetDecimal(1)
            End Using
        End Using

        ' ---- Movimientos a rehacer.
        Dim movs As New List(Of Mov)()
        ' Movements are selected by id, not by date. Every later id is replayed, whatever its
        ' fecha.
        Using cmd As New NpgsqlCommand("SELECT id, tipo_movimiento, naturaleza, almacen_id, cantidad, costo_unitario, costo_promedio_posterior, existencia_posterior, documento_id, fecha FROM inv_movimientos_inventario WHERE articulo_id=@a AND id >= @d ORDER BY id", cn, tx)
            cmd.Parameters.AddWithValue("@a", articuloId) : cmd.Parameters.AddWithValue("@d", desdeMovimientoId)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    movs.Add(New Mov() With {.Id = dr.GetInt64(0), .Tipo = dr.GetString(1), .Naturaleza = dr.GetString(2),
                        .AlmacenId = dr.GetInt32(3), .Cantidad = dr.GetDecimal(4), .Costo = dr.GetDecimal(5),
                        .Posterior = If(dr.IsDBNull(6), CType(Nothing, Decimal?), dr.GetDecimal(6)),
                        .ExistenciaPosterior = dr.GetDecimal(7), .DocumentoId = If(dr.IsDBNull(8), CType(Nothing, Long?), dr.GetInt64(8)),
                        .Fecha = dr.GetDateTime(9)})
                End While
            End Using
        End Using
        res.Movimientos = movs.Count
        If movs.Count = 0 Then Return res

        ' ---- Exclusiones por contraparte no soportada (excluye al articulo).
        Dim raros = movs.Where(Function(m) If(m.Naturaleza = "ENTRADA", OrigenDeEntrada(m.Tipo) = OrigenCosto.NoSoportado, SalidaNoSoportada(m.Tipo))) _
                        .Select(Function(m) m.Tipo).Distinct().ToList()
        If raros.Count > 0 Then
            res.Excluido = True
            res.Motivo = "Tiene movimientos cuyo costo depende de otro articulo o que no se saben reproducir: " & String.Join(", ", raros) & "."
            Return res
        End If

        ' A movement without a stored posterior average cannot be compared with the chain, so the
        ' whole article is excluded.
        If movs.Any(Function(m) m.Posterior Is Nothing) Then
            res.Excluido = True
            res.Motivo = "Tiene movimientos anteriores a la 3.295 sin costo posterior guardado: recalcula desde una fecha mas reciente."
            Return res
        End If

        ' ---- Excluye si alguno se movio en un almacen de una caja remota: ese kardex lo escribe ella.
        For Each pid In movs.Select(Function(m) m.AlmacenId).Distinct()
            ' Each distinct warehouse is checked, and the first one tied to a remote site excludes
            ' the article.
            Dim sitio = OrdenesRemotasPos.SitioRemotoDeAlmacen(cn, tx, pid)
            If sitio IsNot Nothing Then
                res.Excluido = True
                res.Motivo = "Se movio en el almacen " & sitio.Almacen & ", que es de la caja " & sitio.Nombre & ": ese kardex lo escribe ella."
                Return res
            End If
        Next

        ' ---- Devoluciones: su costo es el de la salida de su documento de origen.
        Dim fijoOrigen As New Dictionary(Of Long, (Id As Long, Costo As Decimal))()   ' entrada devolucion -> su salida de origen
        ' Only return entries that carry a document can be traced to the exit they mirror.
        Dim devoluciones = movs.Where(Function(x) x.Naturaleza = "ENTRADA" AndAlso OrigenDeEntrada(x.Tipo) = OrigenCosto.EspejoVenta AndAlso x.DocumentoId.HasValue).ToList()
        If devoluciones.Count > 0 Then
            ' For each return, the query follows its document to the document it references and
            ' takes that document's first exit of the same article, by lowest id. A return with no
            ' such exit gets no entry in the map and keeps its stored cost later.
            Using cmd As New NpgsqlCommand("SELECT e.id, s.id, s.costo_unitario FROM inv_movimientos_inventario e JOIN ven_documentos d ON d.id=e.documento_id " &
                                           "JOIN LATERAL (SELECT s.id, s.costo_unitario FROM inv_movimientos_inventario s WHERE s.documento_id=d.documento_referencia_id AND s.articulo_id=e.articulo_id " &
                                           "              AND s.naturaleza='SALIDA' ORDER BY s.id LIMIT 1) s ON true " &
                                           "WHERE e.id = ANY(@ids)", cn, tx)
                cmd.Parameters.AddWithValue("@ids", devoluciones.Select(Function(x) x.Id).ToArray())
                Using dr = cmd.ExecuteReader()
                    While dr.Read() : fijoOrigen(dr.GetInt64(0)) = (dr.GetInt64(1), dr.GetDecimal(2)) : End While
                End Using
            End Using
        End If

        ' ---- Entradas de una compra que despues se cancelo.
        Dim entCompraCancelada As New HashSet(Of Long)()
        ' External entries with a document are candidates. The query keeps those whose document is
        ' CANCELADO and of the COMPRA genre.
        Dim cancEntrOrigen = movs.Where(Function(x) x.Naturaleza = "ENTRADA" AndAlso x.DocumentoId.HasValue AndAlso OrigenDeEntrada(x.Tipo) = OrigenCosto.Externo).ToList()
        If cancEntrOrigen.Count > 0 Then
            Using cmd As New NpgsqlCommand("SELECT m.id FROM inv_movimientos_inventario m JOIN ven_documentos d ON d.id=m.documento_id JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id WHERE m.id = ANY(@ids) AND d.estatus='CANCELADO' AND t.genero='COMPRA'", cn, tx)
                cmd.Parameters.AddWithValue("@ids", cancEntrOrigen.Select(Function(x) x.Id).ToArray())
                Using dr = cmd.ExecuteReader() : While dr.Read() : entCompraCancelada.Add(dr.GetInt64(0)) : End While : End Using
            End Using
        End If

        ' ---- Recorrido: "Prev" es lo recalculado, "Rec" lo grabado en el kardex.
        Dim promedioPrev = If(promAnterior, movs.First().Costo)
        Dim promedioRec = If(promAnterior, movs.First().Costo)
        Dim ultimoPrev = ultimoAnterior
        Dim ultimoRec = ultimoAnterior
        ' Per warehouse, the running quantity difference that adjustments have introduced. Without
        ' adjustments it stays zero everywhere.
        Dim exPrev As New Dictionary(Of Integer, Decimal)()               ' cambio de existencia por almacen
        Dim consignadoPrev As New Dictionary(Of Integer, Decimal)()       ' existencia de compras canceladas (recalculado)
        Dim consignadoRec As New Dictionary(Of Integer, Decimal)()        ' existencia de compras canceladas (grabado)
        ' Recalculated exit costs, used by the return entries that come later in the replay.
        Dim costoSalida As New Dictionary(Of Long, Decimal)()             ' salida -> su costo nuevo
        Dim ajustesIn = If(ajustes, New Dictionary(Of Long, AjusteMovimientoRecalculo)())

        For Each m In movs
            Dim exp As Decimal = 0D : exPrev.TryGetValue(m.AlmacenId, exp)
            Dim aj As AjusteMovimientoRecalculo = Nothing : ajustesIn.TryGetValue(m.Id, aj)
            m.NCantidad = If(aj IsNot Nothing, aj.CantidadNueva, m.Cantidad)
            Dim signo = If(m.Naturaleza = "ENTRADA", 1D, -1D)
            ' Example: an entry adjusted from 10 to 12 adds +2, and an exit adjusted from 5 to 3
            ' also adds +2, because less stock leaves.
            Dim expPost = exp + signo * (m.NCantidad - m.Cantidad)
            exPrev(m.AlmacenId) = expPost
            ' New stock after the movement is the stored stock plus the running difference for
            ' that warehouse.
            m.NExistencia = m.ExistenciaPosterior + expPost

            ' True while any warehouse carries a nonzero difference. It turns false again only if
            ' the differences cancel back to zero.
            Dim cambiaExistencia = exPrev.Values.Any(Function(x) x <> 0D)
            ' True when the recalculated chain has drifted from the stored one. A respected manual
            ' jump is then worth a warning, because its surroundings changed.
            Dim promedioAlteraCosto = cambiaExistencia _
                OrElse Math.Abs(promedioPrev - promedioRec) > Tolerancia OrElse Math.Abs(ultimoPrev - ultimoRec) > Tolerancia

            If m.Naturaleza = "SALIDA" Then
                ' An exit normally leaves at the stored running average. A gap larger than the
                ' tolerance is read as a manual cost.
                If Math.Abs(m.Costo - promedioRec) > Tolerancia Then
                    ' La salida se grabo con un costo distinto del promedio: se fijo a mano.
                    If SeRespeta(m.Costo, respetarManuales) Then promedioPrev = m.Costo
                    If promedioAlteraCosto OrElse Not SeRespeta(m.Costo, respetarManuales) Then AvisarSalto(res, m.Fecha, "costo promedio", promedioRec, m.Costo, SeRespeta(m.Costo, respetarManuales))
                End If
                ' La salida sale al promedio recalculado si algo cambio antes.
                Dim alteraSalida = cambiaExistencia OrElse Math.Abs(promedioPrev - m.Costo) > Tolerancia
                ' Example: with a chain at 10.2 and a stored cost of 10, the exit takes 10.2 as
                ' both its cost and its posterior, since an exit does not move the average. With
                ' no drift, the stored figures are kept exactly.
                m.NCosto = If(alteraSalida, promedioPrev, m.Costo)
                m.NPosterior = If(alteraSalida, promedioPrev, m.Posterior.Value)
                costoSalida(m.Id) = m.NCosto

                Dim gc As Decimal = 0D
                ' Cancelling a purchase lowers the cancelled-purchase stock of the warehouse,
                ' floored at zero. The recalculated chain subtracts the new quantity and the
                ' stored chain the stored one. Nothing happens if that warehouse has no such stock
                ' yet.
                If m.Tipo = "SALIDA_CANCELACION_COMPRA" AndAlso consignadoPrev.TryGetValue(m.AlmacenId, gc) Then
                    consignadoPrev(m.AlmacenId) = Math.Max(0D, gc - m.NCantidad)
                End If
                If m.Tipo = "SALIDA_CANCELACION_COMPRA" AndAlso consignadoRec.TryGetValue(m.AlmacenId, gc) Then
                    consignadoRec(m.AlmacenId) = Math.Max(0D, gc - m.Cantidad)
                End If

            Else
                ' Promedio que debio quedar segun lo grabado (con y sin la existencia de compras canceladas).
                Dim existenciaPreviaRec = m.ExistenciaPosterior - m.Cantidad
                ' Example: stored stock after the entry 15 and quantity 5 give a previous stock of
                ' 10. At average 5 and cost 8, the expected average is 6.
                Dim promedioEsperado = PromedioTrasEntrada(existenciaPreviaRec, promedioRec, m.Cantidad, m.Costo)
                Dim consignadoRecAlm As Decimal = 0D
                consignadoRec.TryGetValue(m.AlmacenId, consignadoRecAlm)
                ' Second candidate: the same formula without the cancelled-purchase stock already
                ' in the stored chain.
                Dim promedioEsperadoSinConsignado = PromedioTrasEntrada(existenciaPreviaRec - consignadoRecAlm, promedioRec, m.Cantidad, m.Costo)
                ' Updated after both expectations are computed, so the entry is not subtracted
                ' from its own calculation.
                If entCompraCancelada.Contains(m.Id) Then
                    consignadoRec(m.AlmacenId) = consignadoRecAlm + m.Cantidad
                End If
                ' Si lo grabado no cuadra con ninguno, el promedio previo se fijo a mano: se deduce del grabado.
                If Math.Abs(promedioEsperado - m.Posterior.Value) > Tolerancia AndAlso
                   Math.Abs(promedioEsperadoSinConsignado - m.Posterior.Value) > Tolerancia AndAlso existenciaPreviaRec > 0D AndAlso m.ExistenciaPosterior > 0D Then
                    ' Solves the weighted formula backwards. Example: stored average 6.5 on 15
                    ' units, minus 5 at 8, divided by 10 previous units gives 5.75. The
                    ' positive-stock conditions above keep the divisor nonzero.
                    Dim promedioImplicito = R4(((m.Posterior.Value * m.ExistenciaPosterior) - (m.Cantidad * m.Costo)) / existenciaPreviaRec)
                    If SeRespeta(promedioImplicito, respetarManuales) Then promedioPrev = promedioImplicito
                    If promedioAlteraCosto OrElse Not SeRespeta(promedioImplicito, respetarManuales) Then AvisarSalto(res, m.Fecha, "costo promedio", promedioRec, promedioImplicito, SeRespeta(promedioImplicito, respetarManuales))
                End If

                Dim costoHeredado As Decimal
                Select Case OrigenDeEntrada(m.Tipo)
                    Case OrigenCosto.Ultimo
                        ' A transfer or cancellation entry should carry the stored last cost. A
                        ' different positive value, if respected, resets the recalculated last
                        ' cost.
                        If Math.Abs(m.Costo - ultimoRec) > Tolerancia Then
                            If SeRespeta(m.Costo, respetarManuales) Then ultimoPrev = m.Costo
                            If promedioAlteraCosto OrElse Not SeRespeta(m.Costo, respetarManuales) Then AvisarSalto(res, m.Fecha, "ultimo costo", ultimoRec, m.Costo, SeRespeta(m.Costo, respetarManuales))
                        End If
                        costoHeredado = ultimoPrev
                    Case OrigenCosto.EspejoVenta
                        Dim origen As (Id As Long, Costo As Decimal)
                        ' Uses the origin exit's recalculated cost if that exit was replayed
                        ' earlier in this pass. Otherwise it uses the cost stored for that exit.
                        If fijoOrigen.TryGetValue(m.Id, origen) Then
                            Dim corr As Decimal
                            ' El costo nuevo de la salida de origen, si se recalculo; si no, el grabado.
                            costoHeredado = If(costoSalida.TryGetValue(origen.Id, corr), corr, origen.Costo)
                        Else
                            costoHeredado = m.Costo
                        End If
                    Case Else
                        ' External entries, and any other origin reaching this point, keep their
                        ' captured cost.
                        costoHeredado = m.Costo
                End Select

                ' An explicit adjusted cost overrides the inherited one. The cancelled-purchase
                ' rule below still replaces it.
                If aj IsNot Nothing AndAlso aj.CostoNuevo.HasValue Then costoHeredado = aj.CostoNuevo.Value

                Dim esConsignado = entCompraCancelada.Contains(m.Id)
                If esConsignado Then
                    ' La compra cancelada entra al promedio vigente.
                    If Math.Abs(costoHeredado - promedioPrev) > Tolerancia Then
                        res.Avisos.Add("El " & m.Fecha.ToString(FormatoPos.FormatoFechaHora) & " entro una compra que despues se cancelo, a " _
                                     & costoHeredado.ToString("#,##0.00##") & ": no cuenta para el costo (entra al promedio, " _
                                     & promedioPrev.ToString("#,##0.00##") & ").")
                    End If
                    costoHeredado = promedioPrev
                End If
                ' El promedio se calcula sin la existencia de compras canceladas.
                Dim exInc = m.NExistencia - m.NCantidad
                ' Stock before the entry in the new chain, minus the cancelled-purchase stock of
                ' the warehouse. Example: 20 after, quantity 5 and 3 cancelled units give 12 as
                ' the base.
                Dim consignadoInc As Decimal = 0D
                consignadoPrev.TryGetValue(m.AlmacenId, consignadoInc)
                Dim promInm = PromedioTrasEntrada(exInc - consignadoInc, promedioPrev, m.NCantidad, costoHeredado)
                If esConsignado Then
                    ' Added after the average is computed, so later entries in this warehouse
                    ' exclude this quantity.
                    consignadoPrev(m.AlmacenId) = consignadoInc + m.NCantidad
                End If

                ' When nothing differs, the stored cost and posterior are kept exactly. The
                ' movement then does not count as changed, and later exact comparisons stay
                ' stable.
                Dim alteraCosto = cambiaExistencia OrElse aj IsNot Nothing OrElse
                                  Math.Abs(costoHeredado - m.Costo) > Tolerancia OrElse Math.Abs(promInm - m.Posterior.Value) > Tolerancia
                m.NCosto = If(alteraCosto, R4(costoHeredado), m.Costo)
                m.NPosterior = If(alteraCosto, promInm, m.Posterior.Value)

                ' A cancelled-purchase entry does not update the recalculated last cost. The
                ' stored chain always takes the stored entry cost.
                If Not esConsignado Then ultimoPrev = m.NCosto
                ultimoRec = m.Costo
            End If
            ' Both chains move forward together, so the next movement compares against the average
            ' each chain left behind.
            promedioPrev = m.NPosterior : promedioRec = m.Posterior.Value
        Next

        ' ---- Renglones de venta: costo de cada documento (salida o devolucion) antes y despues.
        Dim cambiosVenta As New Dictionary(Of Long, (Antes As Decimal, Despues As Decimal))()   ' documento -> (costo antes, costo nuevo)
        ' One before/after pair per document. When a document has several matching movements, the
        ' first one in id order wins.
        For Each mv In movs
            If Not mv.DocumentoId.HasValue Then Continue For
            If mv.Naturaleza = "SALIDA" OrElse OrigenDeEntrada(mv.Tipo) = OrigenCosto.EspejoVenta Then
                If Not cambiosVenta.ContainsKey(mv.DocumentoId.Value) Then
                    cambiosVenta(mv.DocumentoId.Value) = (mv.Costo, mv.NCosto)
                End If
            End If
        Next

        Dim re As New List(Of (Id As Long, Cantidad As Decimal, Antes As Decimal, Despues As Decimal, MayorEscala As Boolean, SoloUnidad As Boolean))()
        If cambiosVenta.Count > 0 Then
            ' Gets this article's lines in those documents, skipping purchase-genre documents. A
            ' factor of zero or null is treated as 1. The sixth column marks sales-type documents
            ' and may be null, which is read as False.
            Using cmd As New NpgsqlCommand("SELECT dd.id, dd.documento_id, dd.cantidad, dd.costo_unitario, " &
                                           "COALESCE(NULLIF(dd.factor_conversion,0),1), " &
                                           "(td.proceso_negocio IN ('VENTA_CICLO','VENTA_MOSTRADOR','DEVOLUCION_VENTA') OR td.genero IN ('VENTA','FACTURA_GLOBAL')) " &
                                           "FROM ven_documentos_detalle dd " &
                                           "JOIN ven_documentos d ON d.id=dd.documento_id " &
                                           "JOIN ven_tipos_documento td ON td.id=d.tipo_documento_id " &
                                           "WHERE dd.articulo_id=@a AND dd.documento_id = ANY(@docs) " &
                                           "AND COALESCE(td.genero,'') <> 'COMPRA'", cn, tx)
                cmd.Parameters.AddWithValue("@a", articuloId)
                cmd.Parameters.AddWithValue("@docs", cambiosVenta.Keys.ToArray())
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        Dim co = cambiosVenta(dr.GetInt64(1)), costoRenglon = dr.GetDecimal(3), factor = dr.GetDecimal(4)
                        ' A line matches when it holds the movement cost times the factor: a cost
                        ' of 2.5 with factor 12 gives 30. unidadMal catches a line with factor 12
                        ' that still holds 2.5, the per-unit cost.
                        Dim coincide = Math.Abs(costoRenglon - R4(co.Antes * factor)) <= Tolerancia
                        Dim unidadMal = factor <> 1D AndAlso Math.Abs(costoRenglon - co.Antes) <= Tolerancia
                        If coincide OrElse unidadMal Then
                            Dim desp = R4(co.Despues * factor)
                            ' The new line cost is always scaled by the factor, and it is written
                            ' only when it differs by more than 0.00005.
                            If Math.Abs(desp - costoRenglon) > 0.00005D Then
                                re.Add((dr.GetInt64(0), dr.GetDecimal(2), costoRenglon, desp, If(dr.IsDBNull(5), False, dr.GetBoolean(5)), unidadMal AndAlso Not coincide))
                            End If
                        End If
                    End While
                End Using
            End Using
        End If

        ' ---- Movimientos cambiados, kardex y utilidad.
        Dim cambiados = movs.Where(Function(m) m.NCosto <> m.Costo OrElse m.NPosterior <> m.Posterior.Value OrElse m.NCantidad <> m.Cantidad OrElse m.NExistencia <> m.ExistenciaPosterior).ToList()
        res.MovimientosCambiados = cambiados.Count
        If conKardex Then res.Kardex = movs.Select(Function(m) New MovimientoRecalculadoDTO() With {
            .Id = m.Id, .Fecha = m.Fecha, .Tipo = m.Tipo, .Naturaleza = m.Naturaleza,
            .AlmacenId = m.AlmacenId, .CantidadAntes = m.Cantidad, .CantidadDespues = m.NCantidad,
            .CostoAntes = m.Costo, .CostoDespues = m.NCosto,
            .PromedioAntes = m.Posterior.Value, .PromedioDespues = m.NPosterior,
            .ExistenciaAntes = m.ExistenciaPosterior, .ExistenciaDespues = m.NExistencia}).ToList()
        res.RenglonesVentaCambiados = re.Count
        res.RenglonesUnidadCorregida = re.Where(Function(x) x.SoloUnidad).Count()
        ' Only sales-type lines affect profit: (cost before - cost after) × quantity. Example: 30
        ' to 33 over 2 units gives -6.
        res.CambioUtilidad = Math.Round(re.Where(Function(x) x.MayorEscala) _
            .Sum(Function(x) (x.Antes - x.Despues) * x.Cantidad), 2)

        ' ---- Existencia y valor.
        Dim ultimo = movs(movs.Count - 1)
        ' The catalog average counts as consistent when it equals the last movement's stored
        ' posterior. Otherwise it was set by hand, and it is kept only if respected.
        Dim costoFijoOk = Math.Abs(costoCat - ultimo.Posterior.Value) <= Tolerancia
        Dim nuevoPromedioCat = If(costoFijoOk OrElse Not SeRespeta(costoCat, respetarManuales), ultimo.NPosterior, costoCat)
        If Not costoFijoOk AndAlso (ultimo.NPosterior <> ultimo.Posterior.Value OrElse nuevoPromedioCat <> costoCat) Then _
                AvisarSalto(res, Nothing, "costo del catalogo (despues del ultimo movimiento)", ultimo.Posterior.Value, costoCat, nuevoPromedioCat = costoCat)
        ' The catalog last cost is compared with the last stored entry cost, or with the pre-start
        ' fallback if no entry was replayed.
        Dim nuevoUltimoCat = If(Math.Abs(costoUltimoCat - ultimoRec) <= Tolerancia OrElse Not SeRespeta(costoUltimoCat, respetarManuales), ultimoPrev, costoUltimoCat)

        res.CostoDespues = nuevoPromedioCat
        Dim existenciaTotal As Decimal
        ' Read before the stock updates below, so it is the "before" figure.
        Using cmd As New NpgsqlCommand("SELECT COALESCE(SUM(existencia),0) FROM cat_existencias_articulo WHERE articulo_id=@a", cn, tx)
            cmd.Parameters.AddWithValue("@a", articuloId)
            existenciaTotal = Convert.ToDecimal(cmd.ExecuteScalar())
        End Using
        ' The sum of the per-warehouse adjustment differences. It is zero when no adjustments were
        ' given.
        Dim delta = exPrev.Values.Sum()
        res.ExistenciaAntes = existenciaTotal
        res.ExistenciaDespues = existenciaTotal + delta
        res.ValorAntes = Math.Round(existenciaTotal * costoCat, 2)
        res.ValorDespues = Math.Round(res.ExistenciaDespues * nuevoPromedioCat, 2)

        ' ---- Escribir movimientos cambiados.
        If cambiados.Count > 0 Then
            ' One bulk update from parallel arrays. unnest pairs them by position, so all five
            ' come from the same ordered list.
            Using cmd As New NpgsqlCommand("UPDATE inv_movimientos_inventario m SET cantidad=v.cant, costo_unitario=v.costo, costo_promedio_posterior=v.post, existencia_posterior=v.exis " &
                                           "FROM unnest(@ids, @cant, @costo, @post, @exis) AS v(id, cant, costo, post, exis) WHERE m.id=v.id", cn, tx)
                cmd.Parameters.AddWithValue("@ids", cambiados.Select(Function(x) x.Id).ToArray())
                cmd.Parameters.AddWithValue("@cant", cambiados.Select(Function(x) x.NCantidad).ToArray())
                cmd.Parameters.AddWithValue("@costo", cambiados.Select(Function(x) x.NCosto).ToArray())
                cmd.Parameters.AddWithValue("@post", cambiados.Select(Function(x) x.NPosterior).ToArray())
                cmd.Parameters.AddWithValue("@exis", cambiados.Select(Function(x) x.NExistencia).ToArray())
                cmd.ExecuteNonQuery()
            End Using
        End If

        ' ---- Escribir renglones de venta cambiados.
        If re.Count > 0 Then
            ' Same parallel-array pattern for the sales lines, keyed by detail id.
            Using cmd As New NpgsqlCommand("UPDATE ven_documentos_detalle dd SET costo_unitario=v.costo FROM unnest(@ids, @costo) AS v(id, costo) WHERE dd.id=v.id", cn, tx)
                cmd.Parameters.AddWithValue("@ids", re.Select(Function(x) x.Id).ToArray())
                cmd.Parameters.AddWithValue("@costo", re.Select(Function(x) x.Despues).ToArray())
                cmd.ExecuteNonQuery()
            End Using
        End If

        ' ---- Existencia por almacen.
        For Each kv In exPrev.Where(Function(x) x.Value <> 0D)
            ' Each warehouse stock update runs inside an AuditoriaExistenciasPos.Marcar scope.
            ' Only warehouses with a nonzero difference are touched.
            Using ap = AuditoriaExistenciasPos.Marcar(cn, tx, "APP", Nothing)
                Using cmd As New NpgsqlCommand("UPDATE cat_existencias_articulo SET existencia = existencia + @d WHERE articulo_id=@a AND almacen_id=@alm", cn, tx)
                    cmd.Parameters.AddWithValue("@d", kv.Value) : cmd.Parameters.AddWithValue("@a", articuloId) : cmd.Parameters.AddWithValue("@alm", kv.Key)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Next

        ' ---- Costos del catalogo.
        If nuevoPromedioCat <> costoCat OrElse nuevoUltimoCat <> costoUltimoCat Then
            ' Both catalog costs are written together whenever either one changed.
            Using cmd As New NpgsqlCommand("UPDATE cat_articulos SET costo_promedio=@p, costo_ultimo=@u WHERE id=@a", cn, tx)
                cmd.Parameters.AddWithValue("@p", nuevoPromedioCat) : cmd.Parameters.AddWithValue("@u", nuevoUltimoCat)
                cmd.Parameters.AddWithValue("@a", articuloId) : cmd.ExecuteNonQuery()
            End Using
        End If

        ' ---- Rastro de cada celda que cambia (antes/despues).
        If recalculoId > 0 Then
            ' One row per changed cell: movement fields, sales lines and catalog costs. None are
            ' written in a preview, because recalculoId is not positive there.
            Dim antesyDespues As New List(Of (T As String, F As Long, C As String, An As Decimal, De As Decimal))()
            For Each m In cambiados
                If m.NCantidad <> m.Cantidad Then antesyDespues.Add(("inv_movimientos_inventario", m.Id, "cantidad", m.Cantidad, m.NCantidad))
                If m.NCosto <> m.Costo Then antesyDespues.Add(("inv_movimientos_inventario", m.Id, "costo_unitario", m.Costo, m.NCosto))
                If m.NPosterior <> m.Posterior.Value Then antesyDespues.Add(("inv_movimientos_inventario", m.Id, "costo_promedio_posterior", m.Posterior.Value, m.NPosterior))
                If m.NExistencia <> m.ExistenciaPosterior Then antesyDespues.Add(("inv_movimientos_inventario", m.Id, "existencia_posterior", m.ExistenciaPosterior, m.NExistencia))
            Next
            For Each v In re
                antesyDespues.Add(("ven_documentos_detalle", v.Id, "costo_unitario", v.Antes, v.Despues))
            Next
            If nuevoPromedioCat <> costoCat Then antesyDespues.Add(("cat_articulos", CType(articuloId, Long), "costo_promedio", costoCat, nuevoPromedioCat))
            If nuevoUltimoCat <> costoUltimoCat Then antesyDespues.Add(("cat_articulos", CType(articuloId, Long), "costo_ultimo", costoUltimoCat, nuevoUltimoCat))
            If antesyDespues.Count > 0 Then
                ' Inserts every trace row in one statement from parallel arrays, tagged with the
                ' run id and the article.
                Using cmd As New NpgsqlCommand("INSERT INTO inv_recalculos_costo_cambios (recalculo_id, articulo_id, tabla, fila_id, campo, antes, despues) " &
                                               "SELECT @r, @a, v.t, v.f, v.c, v.an, v.de FROM unnest(@t, @f, @c, @an, @de) AS v(t, f, c, an, de)", cn, tx)
                    cmd.Parameters.AddWithValue("@r", recalculoId)
                    cmd.Parameters.AddWithValue("@a", articuloId)
                    cmd.Parameters.AddWithValue("@t", antesyDespues.Select(Function(x) x.T).ToArray())
                    cmd.Parameters.AddWithValue("@f", antesyDespues.Select(Function(x) x.F).ToArray())
                    cmd.Parameters.AddWithValue("@c", antesyDespues.Select(Function(x) x.C).ToArray())
                    cmd.Parameters.AddWithValue("@an", antesyDespues.Select(Function(x) x.An).ToArray())
                    cmd.Parameters.AddWithValue("@de", antesyDespues.Select(Function(x) x.De).ToArray())
                    cmd.ExecuteNonQuery()
                End Using
            End If
        End If

        Return res
    End Function

#Region "Rastro y utilidades de UI"

    ' Recalculos mas recientes: que, cuando, por quien y por que.
    Public Function Historial() As DataTable
        ' Uses its own connection, outside any transaction, and returns the latest 500 runs by id.
        ' The user label falls back from name to login to the numeric id.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using ad As New NpgsqlDataAdapter("SELECT r.id, r.fecha, r.desde, r.origen, COALESCE(u.nombre, u.usuario, r.usuario_id::text) usuario, r.articulos, r.movimientos," &
                                               "        r.renglones_venta, r.cambio_utilidad, r.valor_antes, r.valor_despues, r.motivo FROM inv_recalculos_costo r " &
                                               "LEFT JOIN sis_usuarios u ON u.id = r.usuario_id ORDER BY r.id DESC LIMIT 500", cn)
                Dim dt As New DataTable() : ad.Fill(dt) : Return dt
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The reason is cut to 500 characters. The id returned becomes the key that every change row
    ''' of this run refers to.
    ''' </summary>
    Friend Function AbrirRastro(cn As NpgsqlConnection, tx As NpgsqlTransaction, usuarioId As Integer, desde As Date, motivo As String, origen As String) As Long
        Using cmd As New NpgsqlCommand("INSERT INTO inv_recalculos_costo (usuario_id, desde, motivo, origen) VALUES (@u, @d, @m, @o) RETURNING id", cn, tx)
            cmd.Parameters.AddWithValue("@u", usuarioId) : cmd.Parameters.AddWithValue("@d", desde)
            cmd.Parameters.AddWithValue("@m", If(motivo.Length > 500, motivo.Substring(0, 500), motivo)) : cmd.Parameters.AddWithValue("@o", origen)
            Return Convert.ToInt64(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' Copies the totals from Totalizar into the header opened by AbrirRastro, inside the same
    ''' transaction.
    ''' </summary>
    Friend Sub CerrarRastro(cn As NpgsqlConnection, tx As NpgsqlTransaction, r As RecalculoCostoResultadoDTO)
        Using cmd As New NpgsqlCommand("UPDATE inv_recalculos_costo SET articulos=@a, movimientos=@m, renglones_venta=@v, cambio_utilidad=@u, valor_antes=@va, valor_despues=@vd WHERE id=@id", cn, tx)
            cmd.Parameters.AddWithValue("@a", r.ArticulosRecalculados) : cmd.Parameters.AddWithValue("@m", r.MovimientosCambiados)
            cmd.Parameters.AddWithValue("@v", r.RenglonesVentaCambiados) : cmd.Parameters.AddWithValue("@u", r.CambioUtilidad)
            cmd.Parameters.AddWithValue("@va", r.ValorAntes) : cmd.Parameters.AddWithValue("@vd", r.ValorDespues) : cmd.Parameters.AddWithValue("@id", r.RecalculoId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

#End Region

End Module
