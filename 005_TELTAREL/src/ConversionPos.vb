' Manages conversions between a bulk source article and the consumer article it is broken into,
' using PostgreSQL through Npgsql. Rows in cat_articulos_conversion link a consumer and a source
' with a nominal factor and a picking order. Convertir posts a source outflow and a consumer
' inflow, each with its own document, and links the two documents so a sale cancellation can later
' reverse them. Sales drive this through AsegurarExistenciaConvirtiendo inside their own
' transaction. Receipts feed ActualizarFactorRealPromedio, whose stored average overrides the
' nominal factor afterwards. The remaining members keep the linked articles consistent in price
' ladders, units and fiscal fields.
Imports Npgsql

Public Module ConversionPos

    ''' <summary>
    ''' One row of ObtenerFuentesDisponibles: a source of the given consumer, with the factor
    ''' already chosen and the stock net of reserved quantity. AsegurarExistenciaConvirtiendo sizes
    ''' each conversion from FactorAplicable and ExistenciaBultos.
    ''' </summary>
    Public Class FuenteConversionDTO
        Public Property FuenteArticuloId As Integer
        Public Property FuenteCodigo As String
        Public Property FuenteDescripcion As String
        ''' <summary>
        ''' Picking order; the query sorts by it and then by conversion id, so rows with equal order
        ''' keep a stable sequence.
        ''' </summary>
        Public Property OrdenSurtido As Integer
        Public Property FactorExacto As Boolean
        ''' <summary>Factor usado para convertir: el real promedio si existe y es positivo; si no, el nominal.</summary>
        Public Property FactorAplicable As Decimal
        ''' <summary>
        ''' Configured factor, kept next to FactorAplicable so both are visible when a stored real
        ''' average overrides it.
        ''' </summary>
        Public Property FactorNominal As Decimal
        ''' <summary>Bultos de la fuente disponibles en el almacen (existencia - apartado).</summary>
        Public Property ExistenciaBultos As Decimal
    End Class

    ''' <summary>Tolerancia por defecto del factor real contra el nominal (15%).</summary>
    Public Const ToleranciaFactorDefault As Decimal = 0.15D

    ''' <summary>
    ''' Fuentes disponibles de un articulo en almacen, en el orden de surtido, con su existencia en bultos.
    ''' </summary>
    Public Function ObtenerFuentesDisponibles(ByVal consumidorArticuloId As Integer,
                                              ByVal almacenId As Integer) As List(Of FuenteConversionDTO)
        ' Opens its own connection and runs outside any transaction; only sources with positive
        ' available stock are returned.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Return ObtenerFuentesDisponibles(cn, Nothing, consumidorArticuloId, almacenId, soloConExistencia:=True)
        End Using
    End Function

    ''' <summary>
    ''' Shared by the public wrapper and by AsegurarExistenciaConvirtiendo; passing the caller's
    ''' transaction keeps the reads inside it. With soloConExistencia False, every active source is
    ''' returned, including those with no stock row.
    ''' </summary>
    Private Function ObtenerFuentesDisponibles(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction,
                                               ByVal consumidorArticuloId As Integer, ByVal almacenId As Integer,
                                               ByVal soloConExistencia As Boolean) As List(Of FuenteConversionDTO)
        Dim resultado As New List(Of FuenteConversionDTO)
        ' The warehouse condition sits in the LEFT JOIN's ON clause, so a source with no stock row
        ' in this warehouse is kept, with stock 0 through COALESCE and a NULL real average. Column
        ' 7 (existence minus reserved) is what the filter and ExistenciaBultos use; column 6 holds
        ' raw existence.
        Dim sql = "SELECT c.fuente_articulo_id, a.codigo, a.descripcion, c.orden_surtido, c.factor_exacto, c.factor_nominal,
                     COALESCE(e.existencia,0), COALESCE(e.existencia,0) - COALESCE(e.apartado,0), e.factor_real_promedio
                   FROM cat_articulos_conversion c
                   INNER JOIN cat_articulos a ON a.id = c.fuente_articulo_id
                   LEFT JOIN cat_existencias_articulo e ON e.articulo_id = c.fuente_articulo_id AND e.almacen_id = @alm
                   WHERE c.consumidor_articulo_id = @cons AND c.activo = true
                   ORDER BY c.orden_surtido, c.id"
        Using cmd As New NpgsqlCommand(sql, cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@cons", consumidorArticuloId)
            cmd.Parameters.AddWithValue("@alm", almacenId)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    Dim factorNominal = dr.GetDecimal(5)
                    ' A NULL average becomes Nothing so FactorAplicable falls back to the nominal
                    ' factor.
                    Dim realProm As Decimal? = If(dr.IsDBNull(8), Nothing, CType(dr.GetDecimal(8), Decimal?))
                    Dim existencia = dr.GetDecimal(7)
                    ' Example: existence 5 and reserved 5 give 0 available, so the source is
                    ' skipped when only stocked sources are wanted.
                    If Not soloConExistencia OrElse existencia > 0 Then
                        ' FactorAplicable treats an average of 0 or less as missing. Average 24.5
                        ' with nominal 25 gives 24.5; a NULL average gives 25. A non-positive
                        ' nominal is not replaced by 1 here; AsegurarExistenciaConvirtiendo does
                        ' that itself.
                        resultado.Add(New FuenteConversionDTO With {
                            .FuenteArticuloId = dr.GetInt32(0),
                            .FuenteCodigo = dr.GetString(1),
                            .FuenteDescripcion = dr.GetString(2),
                            .OrdenSurtido = dr.GetInt32(3),
                            .FactorExacto = CBool(dr.GetValue(4)),
                            .FactorNominal = factorNominal,
                            .FactorAplicable = If(realProm.HasValue AndAlso realProm.Value > 0, realProm.Value, factorNominal),
                            .ExistenciaBultos = existencia})
                    End If
                End While
            End Using
        End Using
        Return resultado
    End Function

    ''' <summary>
    ''' Convierte bultos de una fuente a su consumidor (bulto a bulto). Transaccional: salida bulto de
    ''' la fuente + entrada al consumidor al costo y factor conservados + documentos de movimiento.
    ''' Devuelve las unidades del consumidor generadas.
    ''' </summary>
    Public Function Convertir(ByVal fuenteArticuloId As Integer, ByVal almacenId As Integer,
                              ByVal cantidadBultos As Decimal, ByVal usuarioId As Integer,
                              Optional ByVal concepto As String = Nothing) As Decimal
        ' Checked before opening a connection; the inner overload repeats the check for callers
        ' that use it directly.
        If cantidadBultos <= 0 Then Throw New ArgumentException("La cantidad de bultos a convertir debe ser mayor a cero.")

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Every step, including folio reservation and inventory movements in the helpers, runs
            ' on this one transaction, so a failure in any of them leaves no partial conversion.
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Try
                    Dim uds = Convertir(cn, tx, fuenteArticuloId, almacenId, cantidadBultos, usuarioId, concepto)
                    tx.Commit()
                    ' Logged only after the commit, so a conversion that rolled back leaves no log
                    ' entry.
                    Bitacora.RegistrarBitacora("CONVERSION_PRESENTACION", "movimientos_inventario", fuenteArticuloId,
                        "Convertidos " & cantidadBultos.ToString("N2") & " bultos de articulo " & fuenteArticuloId &
                        " -> " & uds.ToString("N3") & " (consumidor) en almacen " & almacenId)
                    Return uds
                Catch
                    ' Any exception from the inner steps rolls back and is rethrown unchanged to
                    ' the caller.
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Variante reutilizable de Convertir. Asume cn/tx abiertos y NO hace commit: el caller decide.
    ''' </summary>
    ''' <param name="ventaOrigenId">Si se proporciona, marca las salidas y entradas originadas por
    ''' el cierre de esta venta (conversion_venta_origen_id) para poder reversarlas con el mismo
    ''' factor al cancelar.</param>
    Public Function Convertir(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction,
                              ByVal fuenteArticuloId As Integer, ByVal almacenId As Integer,
                              ByVal cantidadBultos As Decimal, ByVal usuarioId As Integer,
                              Optional ByVal concepto As String = Nothing,
                              Optional ByVal ventaOrigenId As Long? = Nothing) As Decimal
        ' Callers in a sale pass their own open connection and transaction. Nothing here commits,
        ' so every write becomes visible only when the caller commits.
        If cantidadBultos <= 0 Then Throw New ArgumentException("La cantidad de bultos a convertir debe ser mayor a cero.")

        ' Articulo consumidor y factor aplicable (el real promedio manda sobre el configurado).
        Dim consumidorArticuloId As Integer
        Dim factorNominal As Decimal
        Dim factorRealProm As Decimal? = Nothing
        ' The consumer is taken from the source's first active conversion by picking order and
        ' then id. If the source feeds several consumers, only that first one receives the units.
        ' The stock join supplies this warehouse's real average factor.
        Using cmd As New NpgsqlCommand(
            "SELECT c.consumidor_articulo_id, c.factor_nominal, e.factor_real_promedio
             FROM cat_articulos_conversion c
             LEFT JOIN cat_existencias_articulo e ON e.articulo_id = c.fuente_articulo_id AND e.almacen_id = @alm
             WHERE c.fuente_articulo_id = @f AND c.activo = true
             ORDER BY c.orden_surtido, c.id LIMIT 1", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@f", fuenteArticuloId)
            cmd.Parameters.AddWithValue("@alm", almacenId)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                ' A source without an active conversion row is rejected before any document or
                ' movement is written.
                If Not dr.Read() Then
                    Throw New InvalidOperationException(
                        "El articulo " & fuenteArticuloId & " no esta configurado como fuente de conversion (cat_articulos_conversion).")
                End If
                consumidorArticuloId = dr.GetInt32(0)
                factorNominal = dr.GetDecimal(1)
                factorRealProm = If(dr.IsDBNull(2), Nothing, CType(dr.GetDecimal(2), Decimal?))
            End Using
        End Using
        ' A positive real average wins, otherwise the nominal is used. A value still 0 or less
        ' becomes 1, so units equal bultos, and because cantidadBultos is positive the unit count
        ' is then never zero.
        Dim factorAplicable = If(factorRealProm.HasValue AndAlso factorRealProm.Value > 0,
                                 factorRealProm.Value, factorNominal)
        If factorAplicable <= 0 Then factorAplicable = 1D

        ' Worked example: 3 bultos with a real average of 24.5 give 73.5 consumer units; with no
        ' average and nominal 25 they would give 75.
        Dim unidades = cantidadBultos * factorAplicable
        Dim costoFuente As Decimal
        Using cmd As New NpgsqlCommand("SELECT costo_promedio FROM cat_articulos WHERE id=@a", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@a", fuenteArticuloId)
            Dim v = cmd.ExecuteScalar()
            ' A missing article or NULL cost counts as 0, and the consumer then enters at cost 0.
            ' Example: 3 bultos at 490 each over 73.5 units gives 1470 / 73.5 = 20.0000 per unit,
            ' so the value entering as consumer matches the value leaving as source, up to
            ' 4-decimal rounding.
            costoFuente = If(v Is Nothing OrElse IsDBNull(v), 0D, CDec(v))
        End Using
        ' Costo por unidad del consumidor: el dinero se conserva al convertir.
        Dim costoConsumido = If(unidades <> 0D, Math.Round(cantidadBultos * costoFuente / unidades, 4), 0D)

        ' Throws if the warehouse is missing or has no branch, before any folio is taken.
        Dim sucursalId = ObtenerSucursalDeAlmacen(cn, tx, almacenId)
        Dim monedaId = CajaPos.ObtenerMonedaPredeterminadaId(cn, tx)
        ' The outflow and inflow document types are resolved by code inside the transaction, and
        ' each draws its own folio for the branch and warehouse below.
        Dim tipoSalidaId = DocumentosPos.ObtenerTipoDocumentoId(cn, "IS0601", tx)
        Dim tipoEntradaId = DocumentosPos.ObtenerTipoDocumentoId(cn, "IE0601", tx)
        ' A blank concepto falls back to the default text, which goes into both documents and both
        ' movements.
        Dim texto = If(String.IsNullOrWhiteSpace(concepto), "Conversion de presentacion", concepto)

        ' 1) Salida de la fuente (cantidad exacta de bultos).
        Dim folioSal = DocumentosPos.ObtenerSiguienteFolioPorAlmacen(cn, tx, sucursalId, tipoSalidaId, almacenId)
        ' The folio tuple is split as Item2 for the number and Item1 for the series, matching the
        ' folio and serie parameters. No reference is passed because the inflow document does not
        ' exist yet.
        Dim docSalidaId = InsertarDocumentoConversion(cn, tx, tipoSalidaId, sucursalId, almacenId,
                        folioSal.Item2, folioSal.Item1, usuarioId, monedaId, texto, Nothing, ventaOrigenId)
        ' The source leaves in bultos, exactly the quantity requested, not in consumer units.
        InventarioPos.RegistrarSalida(cn, tx, fuenteArticuloId, almacenId, cantidadBultos,
                                      "SALIDA_CONVERSION", docSalidaId, Nothing, texto, usuarioId,
                                      Nothing, Nothing, False, Nothing, False)

        ' 2) Entrada al consumidor (unidades), ligada a la salida para la reversa.
        Dim folioEnt = DocumentosPos.ObtenerSiguienteFolioPorAlmacen(cn, tx, sucursalId, tipoEntradaId, almacenId)
        ' The inflow document references the outflow through documento_referencia_id. Both
        ' documents carry ventaOrigenId when a sale caused the conversion.
        Dim docEntradaId = InsertarDocumentoConversion(cn, tx, tipoEntradaId, sucursalId, almacenId,
                        folioEnt.Item2, folioEnt.Item1, usuarioId, monedaId, texto, docSalidaId, ventaOrigenId)
        ' The consumer enters in units at costoConsumido, keeping the converted value.
        InventarioPos.RegistrarEntrada(cn, tx, consumidorArticuloId, almacenId, unidades, costoConsumido,
                                       "ENTRADA_CONVERSION", docEntradaId, Nothing, texto, usuarioId,
                                       Nothing, Nothing, False, Nothing)
        ' Completes the two-way link by pointing the outflow document at the inflow.
        ' ReversarConversionesDeVenta joins from the outflow's documento_referencia_id to find the
        ' inflow movement, so without this update a sale-driven conversion could not be found for
        ' reversal.
        Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET documento_referencia_id=@ref WHERE id=@id", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@ref", docEntradaId)
            cmd.Parameters.AddWithValue("@id", docSalidaId)
            cmd.ExecuteNonQuery()
        End Using

        ' Returns units, not bultos, so a caller can subtract them from a shortfall expressed in
        ' consumer units.
        Return unidades
    End Function

    ''' <summary>
    ''' Auto-conversion al vender: si el consumidor no alcanza en el almacen, convierte bultos de las
    ''' fuentes disponibles (en orden de surtido) hasta cubrir lo requerido.
    ''' </summary>
    Public Sub AsegurarExistenciaConvirtiendo(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction,
                                              ByVal consumidorArticuloId As Integer, ByVal almacenId As Integer,
                                              ByVal cantidadRequeridaBase As Decimal, ByVal usuarioId As Integer,
                                              Optional ByVal ventaOrigenId As Long? = Nothing)
        ' Zero or negative requirements do nothing. The method never throws for lack of stock;
        ' when sources run out it returns and leaves any remaining shortfall uncovered.
        If cantidadRequeridaBase <= 0 Then Return

        ' Solo aplica si el articulo es consumidor en alguna conversion activa.
        Dim esConsumidor As Boolean
        ' An article that is not an active consumer returns here, without locking or reading
        ' stock.
        Using cmd As New NpgsqlCommand(
            "SELECT 1 FROM cat_articulos_conversion WHERE consumidor_articulo_id=@c AND activo=true LIMIT 1", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@c", consumidorArticuloId)
            esConsumidor = cmd.ExecuteScalar() IsNot Nothing
        End Using
        If Not esConsumidor Then Return

        Dim existencia As Decimal
        ' FOR UPDATE locks the consumer's stock row until the caller's transaction ends, so
        ' concurrent sales of the same article in this warehouse wait here instead of reading the
        ' same availability. With no stock row, nothing is locked and availability counts as 0.
        Using cmd As New NpgsqlCommand(
            "SELECT COALESCE(existencia,0) - COALESCE(apartado,0) FROM cat_existencias_articulo WHERE articulo_id=@a AND almacen_id=@alm FOR UPDATE", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@a", consumidorArticuloId)
            cmd.Parameters.AddWithValue("@alm", almacenId)
            Dim v = cmd.ExecuteScalar()
            existencia = If(v Is Nothing OrElse IsDBNull(v), 0D, CDec(v))
        End Using
        ' Example: 30 required, with existence 12 and reserved 7, gives 5 available, so faltante
        ' is 25.
        Dim faltante = cantidadRequeridaBase - existencia
        If faltante <= 0 Then Return

        ' Sources come in picking order, only those with positive available bultos, read in the
        ' same transaction.
        For Each fuente In ObtenerFuentesDisponibles(cn, tx, consumidorArticuloId, almacenId, soloConExistencia:=True)
            ' Once a source has covered the shortfall, no further sources are touched.
            If faltante <= 0 Then Exit For
            ' Abre bultos enteros (redondeando hacia arriba) para cubrir el faltante,
            ' sin pasar de los bultos disponibles de la fuente.
            Dim aplicable = If(fuente.FactorAplicable > 0, fuente.FactorAplicable, 1D)
            ' Worked example: faltante 25 and factor 10 give Ceiling(2.5) = 3 bultos, capped at
            ' the source's 2 available, so 2 are converted. Convertir recomputes the factor
            ' itself; with the same factor it returns 20 units, faltante drops to 5 and the next
            ' source is tried. Rounding up can leave faltante negative, which ends the loop.
            Dim bultos = Math.Min(Math.Ceiling(faltante / aplicable), fuente.ExistenciaBultos)
            If bultos > 0 Then
                ' The units Convertir actually returns are subtracted, not the planned ones.
                ' ventaOrigenId tags the documents so ReversarConversionesDeVenta can find them.
                Dim generadas = Convertir(cn, tx, fuente.FuenteArticuloId, almacenId, bultos, usuarioId,
                                          "Auto-conversion por venta", ventaOrigenId)
                faltante -= generadas
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reversa, al cancelar una venta, las conversiones originadas por su cierre: devuelve el
    ''' consumidor a las fuentes en bultos completos, sin pasar de lo disponible del consumidor.
    ''' </summary>
    Public Sub ReversarConversionesDeVenta(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction,
                                           ByVal ventaDocumentoId As Long, ByVal cancelacionDocumentoId As Long,
                                           ByVal usuarioId As Integer)
        ' Pares salida/entrada de conversion originados por el cierre de la venta, con cantidades completas.
        Dim pares As New List(Of (FuenteId As Integer, ConsumidorId As Integer, AlmacenId As Integer, CantFuente As Decimal, CantConsumidor As Decimal))
        ' Each row pairs one SALIDA_CONVERSION movement with the ENTRADA_CONVERSION movement of
        ' the document its outflow document references. Only outflow documents of type IS0601
        ' tagged with this sale are considered. The quantities are those stored at conversion
        ' time, so the factor used then can be recovered exactly.
        Using cmd As New NpgsqlCommand(
            "SELECT m_sal.articulo_id, m_sal.almacen_id, m_sal.cantidad,
                     m_ent.articulo_id, m_ent.cantidad
                   FROM ven_documentos d_sal
                   INNER JOIN inv_movimientos_inventario m_sal ON m_sal.documento_id = d_sal.id AND m_sal.tipo_movimiento='SALIDA_CONVERSION'
                   INNER JOIN ven_documentos d_ent ON d_ent.id = d_sal.documento_referencia_id
                   INNER JOIN inv_movimientos_inventario m_ent ON m_ent.documento_id = d_ent.id AND m_ent.tipo_movimiento='ENTRADA_CONVERSION'
                   WHERE d_sal.conversion_venta_origen_id = @venta AND d_sal.tipo_documento_id = (SELECT id FROM ven_tipos_documento WHERE codigo='IS0601')", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@venta", ventaDocumentoId)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    ' The tuple order differs from the column order: column 3 is the consumer and
                    ' column 1 the warehouse.
                    pares.Add((dr.GetInt32(0), dr.GetInt32(3), dr.GetInt32(1), dr.GetDecimal(2), dr.GetDecimal(4)))
                End While
            End Using
        End Using
        ' A sale that triggered no conversion returns without writing anything.
        If pares.Count = 0 Then Return

        Dim motivo = "Re-sellado por cancelacion de venta " & ventaDocumentoId
        For Each par In pares
            ' Pairs with zero or negative quantities are skipped, which also keeps the division
            ' below away from zero.
            If par.CantFuente <= 0 OrElse par.CantConsumidor <= 0 Then Continue For
            ' The factor comes from the stored pair, e.g. 73.5 units for 3 bultos gives 24.5. The
            ' reversal therefore uses the original conversion's factor even if the real average
            ' has changed since.
            Dim factor = par.CantConsumidor / par.CantFuente
            ' Lo que el consumidor pueda volver a ser fuente: bultos completos, sin ir bajo cero.
            Dim existConsumidor As Decimal
            ' Read inside the transaction, so an earlier pair in this loop that took from the same
            ' consumer is already reflected here.
            Using cmd As New NpgsqlCommand("SELECT COALESCE(existencia,0) - COALESCE(apartado,0) FROM cat_existencias_articulo WHERE articulo_id=@a AND almacen_id=@alm", cn)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@a", par.ConsumidorId)
                cmd.Parameters.AddWithValue("@alm", par.AlmacenId)
                Dim v = cmd.ExecuteScalar()
                existConsumidor = If(v Is Nothing OrElse IsDBNull(v), 0D, CDec(v))
            End Using
            ' Only whole bultos are restored. Example: 3 bultos converted at 24.5 with 50 units
            ' available: 50 / 24.5 = 2.04, Min(3, 2.04) = 2.04, and Floor gives 2. So 49 units
            ' leave and 2 bultos return; the remaining unit and the third bulto stay as they are.
            Dim bultos = Math.Floor(Math.Min(par.CantFuente, existConsumidor / factor))
            If bultos <= 0 Then Continue For

            Dim cantConsumido = bultos * factor
            Dim costoFuente As Decimal
            ' The source re-enters at its current average cost, not at the cost recorded in the
            ' original conversion.
            Using cmd As New NpgsqlCommand("SELECT costo_promedio FROM cat_articulos WHERE id=@a", cn)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@a", par.FuenteId)
                Dim v = cmd.ExecuteScalar()
                costoFuente = If(v Is Nothing OrElse IsDBNull(v), 0D, CDec(v))
            End Using

            ' De regreso: el consumidor sale y la fuente entra a su costo promedio actual.
            InventarioPos.RegistrarSalida(cn, tx, par.ConsumidorId, par.AlmacenId, cantConsumido,
                                          "SALIDA_REVERSO_CONVERSION", cancelacionDocumentoId, Nothing, motivo, usuarioId,
                                          Nothing, Nothing, False, Nothing, False)
            ' Both movements point at the cancellation document instead of new conversion
            ' documents and use their own reverse movement types. The shown code does not modify
            ' the original SALIDA_CONVERSION and ENTRADA_CONVERSION rows.
            InventarioPos.RegistrarEntrada(cn, tx, par.FuenteId, par.AlmacenId, bultos, costoFuente,
                                           "ENTRADA_REVERSO_CONVERSION", cancelacionDocumentoId, Nothing, motivo, usuarioId,
                                           Nothing, Nothing, False, Nothing)
        Next
    End Sub

    ''' <summary>
    ''' Writes one conversion document already in status LIQUIDADO and returns its id through
    ''' CompatibilidadPg.LastInsertedId. A missing reference or sale origin is stored as SQL NULL.
    ''' </summary>
    Private Function InsertarDocumentoConversion(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction,
                                                 ByVal tipoDocumentoId As Integer, ByVal sucursalId As Integer,
                                                 ByVal almacenId As Integer, ByVal folio As Long,
                                                 ByVal serie As String, ByVal usuarioId As Integer,
                                                 ByVal monedaId As Integer, ByVal concepto As String,
                                                 ByVal referenciaId As Long?,
                                                 ByVal ventaOrigenId As Long?) As Long
        Using cmd As New NpgsqlCommand(
            "INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, almacen_id, folio, serie, usuario_id, moneda_id, estatus, observaciones, documento_referencia_id, conversion_venta_origen_id) VALUES (@tipo, @suc, @alm, @folio, @serie, @usr, @mon, 'LIQUIDADO', @obs, @ref, @origen)", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@tipo", tipoDocumentoId)
            cmd.Parameters.AddWithValue("@suc", sucursalId)
            cmd.Parameters.AddWithValue("@alm", almacenId)
            cmd.Parameters.AddWithValue("@folio", folio)
            cmd.Parameters.AddWithValue("@serie", serie)
            cmd.Parameters.AddWithValue("@usr", usuarioId)
            cmd.Parameters.AddWithValue("@mon", monedaId)
            cmd.Parameters.AddWithValue("@obs", concepto)
            ' The nullable value is boxed to Object so both branches of If share a type;
            ' DBNull.Value is what the provider sends as NULL.
            cmd.Parameters.AddWithValue("@ref", If(referenciaId.HasValue, CType(referenciaId.Value, Object), DBNull.Value))
            cmd.Parameters.AddWithValue("@origen", If(ventaOrigenId.HasValue, CType(ventaOrigenId.Value, Object), DBNull.Value))
            cmd.ExecuteNonQuery()
            Return CompatibilidadPg.LastInsertedId(cmd)
        End Using
    End Function

    ''' <summary>
    ''' Captura del factor real del mercado: mantiene cat_existencias_articulo.factor_real_promedio
    ''' como promedio ponderado por bultos. Llamar al recibir una fuente por peso real.
    ''' Si el peso por bulto se sale de la tolerancia respecto al factor configurado y el usuario
    ''' NO lo autorizo, lanza ToleranciaFactorExcedidaException y no guarda la correccion.
    ''' La correccion solo aplica al factor real (las existencias); el nominal de
    ''' cat_articulos_conversion nunca cambia.
    ''' </summary>
    Public Sub ActualizarFactorRealPromedio(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction,
                                            ByVal fuenteArticuloId As Integer, ByVal almacenId As Integer,
                                            ByVal bultosRecibidos As Decimal, ByVal pesoRealKg As Decimal,
                                            Optional ByVal autorizadoFueraDeTolerancia As Boolean = False)
        ' Non-positive bultos or weight leave the average unchanged and raise nothing.
        If bultosRecibidos <= 0 OrElse pesoRealKg <= 0 Then Return
        Dim factorNominal As Decimal
        ' Takes the nominal factor of the source's first active conversion by picking order and
        ' then id; a source with no active conversion returns silently.
        Using cmd As New NpgsqlCommand("SELECT factor_nominal FROM cat_articulos_conversion WHERE fuente_articulo_id=@f AND activo=true ORDER BY orden_surtido, id LIMIT 1", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@f", fuenteArticuloId)
            Dim v = cmd.ExecuteScalar()
            If v Is Nothing OrElse IsDBNull(v) Then Return
            factorNominal = CDec(v)
        End Using
        ' Example: nominal 25, with 4 bultos weighing 92 kg, gives 23 kg per bulto; |23 - 25| / 25
        ' = 0.08, within 0.15, so it passes. With 80 kg the deviation is 0.20, and unless
        ' authorized the exception is thrown before anything is written.
        Dim factorEntrada = pesoRealKg / bultosRecibidos
        ' A nominal factor of 0 or less skips the tolerance check, which also avoids dividing by
        ' it.
        If factorNominal > 0 AndAlso Not autorizadoFueraDeTolerancia AndAlso
           Math.Abs(factorEntrada - factorNominal) / factorNominal > ToleranciaFactorDefault Then
            Throw New ToleranciaFactorExcedidaException(fuenteArticuloId, factorNominal, factorEntrada,
                                                        bultosRecibidos, pesoRealKg)
        End If
        Dim existencia As Decimal
        Dim factorReal As Decimal?
        ' With no stock row for the source in this warehouse there is nothing to update, and the
        ' method returns.
        Using cmd As New NpgsqlCommand("SELECT existencia, factor_real_promedio FROM cat_existencias_articulo WHERE articulo_id=@a AND almacen_id=@alm", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@a", fuenteArticuloId)
            cmd.Parameters.AddWithValue("@alm", almacenId)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                If Not dr.Read() Then Return
                existencia = dr.GetDecimal(0)
                factorReal = If(dr.IsDBNull(1), Nothing, CType(dr.GetDecimal(1), Decimal?))
            End Using
        End Using
        ' The existence read here is treated as already including the received bultos, so they are
        ' subtracted to get the stock held before. The receipt must therefore be registered before
        ' this call, or the old stock's weight in the average is overstated.
        Dim existenciaPrevia = existencia - bultosRecibidos
        Dim nuevoFactor As Decimal
        ' With no earlier stock or no usable average, the new receipt's factor replaces the
        ' average outright.
        If existenciaPrevia <= 0 OrElse Not factorReal.HasValue OrElse factorReal.Value <= 0 Then
            nuevoFactor = factorEntrada
        Else
            ' Weighted by bultos. Example: existence 14 after receiving 4 means 10 before, at
            ' average 24. The new average is (10 × 24 + 4 × 23) / 14 = 332 / 14 = 23.714286 after
            ' rounding to 6 decimals.
            nuevoFactor = (existenciaPrevia * factorReal.Value + bultosRecibidos * factorEntrada) / (existenciaPrevia + bultosRecibidos)
        End If
        ' Stored rounded to 6 decimals. Later conversions and source listings in this warehouse
        ' read it as the factor.
        Using cmd As New NpgsqlCommand("UPDATE cat_existencias_articulo SET factor_real_promedio=@fr WHERE articulo_id=@a AND almacen_id=@alm", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@fr", Math.Round(nuevoFactor, 6))
            cmd.Parameters.AddWithValue("@a", fuenteArticuloId)
            cmd.Parameters.AddWithValue("@alm", almacenId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Conversiones configuradas de un consumidor (incluye inactivas para reactivar).</summary>
    Public Function ObtenerConversionesDeConsumidor(ByVal consumidorArticuloId As Integer) As DataTable
        ' Rows come in picking order and then id, with each source's code and description joined
        ' from cat_articulos.
        Dim dt As New DataTable()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter(
                "SELECT c.id, c.fuente_articulo_id, a.codigo, a.descripcion,
                       c.factor_nominal, c.orden_surtido, c.factor_exacto, c.activo
                     FROM cat_articulos_conversion c
                     INNER JOIN cat_articulos a ON a.id = c.fuente_articulo_id
                     WHERE c.consumidor_articulo_id = @cons
                     ORDER BY c.orden_surtido, c.id", cn)
                da.SelectCommand.Parameters.AddWithValue("@cons", consumidorArticuloId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' De los articulos dados, devuelve los que son fuente activa de conversion, con su menor
    ''' factor nominal, en un DataTable articulo_id/factor_nominal.
    ''' </summary>
    Public Function FiltrarArticulosFuente(ByVal articuloIds As List(Of Integer)) As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("articulo_id", GetType(Integer))
        dt.Columns.Add("factor_nominal", GetType(Decimal))
        ' Null or empty input returns the empty two-column table without querying.
        If articuloIds Is Nothing OrElse articuloIds.Count = 0 Then Return dt
        ' Duplicate ids are removed before the IN list is built.
        Dim ids = String.Join(",", articuloIds.Distinct())
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' A source used by several consumers appears once, with its smallest nominal factor.
            ' Ids that are not active sources are absent from the result.
            Using da As New NpgsqlDataAdapter(
                "SELECT fuente_articulo_id articulo_id, MIN(factor_nominal) factor_nominal
                     FROM cat_articulos_conversion WHERE activo=true AND fuente_articulo_id IN (" & ids & ")
                     GROUP BY fuente_articulo_id", cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Modo inverso: consumidores en los que un articulo es fuente.</summary>
    Public Function ObtenerConsumidoresDeFuente(ByVal fuenteArticuloId As Integer) As DataTable
        Dim dt As New DataTable()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Ordered by consumer code; inactive conversions are included along with their activo
            ' flag.
            Using da As New NpgsqlDataAdapter(
                "SELECT c.id, c.consumidor_articulo_id, a.codigo, a.descripcion,
                       c.factor_nominal, c.orden_surtido, c.activo
                     FROM cat_articulos_conversion c
                     INNER JOIN cat_articulos a ON a.id = c.consumidor_articulo_id
                     WHERE c.fuente_articulo_id = @fue
                     ORDER BY a.codigo", cn)
                da.SelectCommand.Parameters.AddWithValue("@fue", fuenteArticuloId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Crea o actualiza una fuente de conversion para el consumidor.</summary>
    Public Function GuardarConversion(ByVal consumidorArticuloId As Integer, ByVal fuenteArticuloId As Integer,
                                      ByVal factorNominal As Decimal, ByVal ordenSurtido As Integer,
                                      ByVal factorExacto As Boolean, Optional ByVal activo As Boolean = True) As Integer
        ' Both checks run before connecting: an article cannot feed itself, and a non-positive
        ' factor is never stored as nominal.
        If consumidorArticuloId = fuenteArticuloId Then
            Throw New InvalidOperationException("El consumidor y la fuente no pueden ser el mismo articulo.")
        End If
        If factorNominal <= 0 Then Throw New InvalidOperationException("El factor nominal debe ser mayor a cero.")
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Upsert keyed on the consumer and source pair, which PostgreSQL requires to be backed
            ' by a unique constraint or index. Saving an existing pair overwrites its factor,
            ' order, exactness and active flag instead of adding a second row.
            Using cmd As New NpgsqlCommand(
                "INSERT INTO cat_articulos_conversion
                     (consumidor_articulo_id, fuente_articulo_id, factor_nominal, orden_surtido, factor_exacto, activo)
                     VALUES (@cons, @fue, @factor, @orden, @exacto, @activo)
                     ON CONFLICT (consumidor_articulo_id,fuente_articulo_id) DO UPDATE SET factor_nominal=@factor, orden_surtido=@orden, factor_exacto=@exacto, activo=@activo", cn)
                cmd.Parameters.AddWithValue("@cons", consumidorArticuloId)
                cmd.Parameters.AddWithValue("@fue", fuenteArticuloId)
                cmd.Parameters.AddWithValue("@factor", factorNominal)
                cmd.Parameters.AddWithValue("@orden", ordenSurtido)
                cmd.Parameters.AddWithValue("@exacto", factorExacto)
                cmd.Parameters.AddWithValue("@activo", activo)
                cmd.ExecuteNonQuery()
                Dim id As Long = CompatibilidadPg.LastInsertedId(cmd)
                ' If LastInsertedId reports 0, the id is read back by the pair, so the caller gets
                ' the row's id either way.
                If id = 0 Then
                    Using c2 As New NpgsqlCommand("SELECT id FROM cat_articulos_conversion WHERE consumidor_articulo_id=@cons AND fuente_articulo_id=@fue", cn)
                        c2.Parameters.AddWithValue("@cons", consumidorArticuloId)
                        c2.Parameters.AddWithValue("@fue", fuenteArticuloId)
                        id = Convert.ToInt64(c2.ExecuteScalar())
                    End Using
                End If
                ' Logged on every save, whether it inserted or updated.
                Bitacora.RegistrarBitacora("GUARDAR", "articulos_conversion", CInt(id),
                    "Consumidor " & consumidorArticuloId & " <- fuente " & fuenteArticuloId & " factor " & factorNominal.ToString("N4"))
                Return CInt(id)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Deletes the conversion row outright, so unlike setting activo to False it leaves nothing to
    ''' reactivate. The log entry is written after the connection is closed.
    ''' </summary>
    Public Sub EliminarConversion(ByVal id As Integer)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("DELETE FROM cat_articulos_conversion WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Bitacora.RegistrarBitacora("ELIMINAR", "articulos_conversion", id, "Fuente de conversion eliminada")
    End Sub

    ''' <summary>
    ''' Propaga la escalera de precios general del consumidor a sus fuentes activas: cada escalon con
    ''' los limites divididos entre el factor y el precio multiplicado por el. Antes borra los
    ''' renglones de sucursal_id NULL de cada fuente (los de sucursal no se tocan). Con soloVacias
    ''' omite las fuentes que ya tienen escalera general. Devuelve las propagaciones hechas
    ''' (0 = no aplicaba).
    ''' </summary>
    Public Function PropagarPreciosAPresentaciones(ByVal consumidorArticuloId As Integer, ByVal soloVacias As Boolean) As Integer
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                ' Without a general ladder on the consumer there is nothing to propagate. The
                ' transaction is left uncommitted, and nothing has been written yet.
                Dim escaleraGeneral = LeerEscaleraGeneral(cn, tx, consumidorArticuloId)
                If escaleraGeneral.Count = 0 Then
                    Return 0
                End If
                Dim propagadas = 0
                ' Sources with a factor of 0 or less are skipped and not counted.
                For Each pres In LeerPreciosDeFuentes(cn, consumidorArticuloId, tx)
                    If pres.Factor > 0 Then
                        ' With soloVacias, a source that already has an active general ladder is
                        ' left as it is.
                        If soloVacias AndAlso LeerEscaleraGeneral(cn, tx, pres.ArticuloId).Count > 0 Then
                            Continue For
                        End If
                        ' Removes all branch-less rows of the source, active or not, so the new
                        ' ladder replaces the old one entirely; rows with a branch are kept.
                        Using cmd As New NpgsqlCommand("DELETE FROM cat_articulo_precios_rango WHERE articulo_id=@a AND sucursal_id IS NULL", cn, tx)
                            cmd.Parameters.AddWithValue("@a", pres.ArticuloId)
                            cmd.ExecuteNonQuery()
                        End Using
                        ' Each rescaled step is inserted as active and branch-less, keeping the
                        ' consumer's price list id.
                        For Each b In EscaleraDePresentacion(escaleraGeneral, pres.Factor)
                            Using cmd As New NpgsqlCommand(
                                "INSERT INTO cat_articulo_precios_rango(articulo_id,sucursal_id,lista_precio_id,limite_inferior,limite_superior,precio,activo)
VALUES(@a, NULL, @l, @li, @ls, @p, true)", cn, tx)
                                cmd.Parameters.AddWithValue("@a", pres.ArticuloId)
                                cmd.Parameters.AddWithValue("@l", b.ListaId)
                                cmd.Parameters.AddWithValue("@li", b.Desde)
                                cmd.Parameters.AddWithValue("@ls", b.Hasta)
                                cmd.Parameters.AddWithValue("@p", b.Precio)
                                cmd.ExecuteNonQuery()
                            End Using
                        Next
                        propagadas += 1
                    End If
                Next
                ' One commit covers every source, so a failure part way through rolls them all
                ' back.
                tx.Commit()
                If propagadas > 0 Then
                    Bitacora.RegistrarBitacora("PRECIOS_PRESENTACION", "articulos", consumidorArticuloId,
                        "Escalera del granel propagada a " & propagadas & " presentacion(es), cada escalon por su factor")
                End If
                Return propagadas
            End Using
        End Using
    End Function

    ''' <summary>
    ''' One price-ladder row: list id, lower and upper quantity limits, and unit price.
    ''' </summary>
    Private Structure Escalon
        Public ListaId As Integer
        Public Desde As Decimal
        Public Hasta As Decimal
        Public Precio As Decimal
    End Structure

    ''' <summary>
    ''' Escalon reescalado: cada bulto de la presentacion se paga al precio del bloque en que
    ''' "cae", asi que desde/hasta se dividen entre el factor y el precio se multiplica.
    ''' </summary>
    Private Function EscaleraDePresentacion(ByVal escalera As List(Of Escalon), ByVal factor As Decimal) As List(Of Escalon)
        ' Builds a new list; the input ladder is not changed.
        Dim esc As New List(Of Escalon)
        For Each b In escalera
            ' Worked example with factor 25: a step from 10 to 49.99 at 20 becomes 0.4 to 1.9996
            ' at 500. The lower limit is rounded to 6 decimals, while the upper limit is truncated
            ' to 6 decimals so it never rises above the exact quotient.
            Dim desdeP = Math.Round(b.Desde / factor, 6)
            ' Upper limits at or above 999999 are copied without scaling.
            Dim hastaP = If(b.Hasta >= 999999D, b.Hasta, Math.Floor(b.Hasta / factor * 1000000D) / 1000000D)
            ' A step whose scaled upper limit ends below its scaled lower limit is dropped, unless
            ' its upper limit was copied unscaled.
            If hastaP >= desdeP OrElse b.Hasta >= 999999D Then
                esc.Add(New Escalon With {.ListaId = b.ListaId, .Desde = desdeP, .Hasta = hastaP, .Precio = Math.Round(b.Precio * factor, 6)})
            End If
        Next
        Return esc
    End Function

    ''' <summary>Escalera general vigente del granel (renglones sucursal_id NULL activos).</summary>
    Private Function LeerEscaleraGeneral(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction, ByVal articuloId As Integer) As List(Of Escalon)
        Dim esc As New List(Of Escalon)
        ' Sorted by lower limit, then list id. Used for the consumer's ladder and for each
        ' source's ladder in the soloVacias check and the validation.
        Using cmd As New NpgsqlCommand("SELECT lista_precio_id, limite_inferior, limite_superior, precio FROM cat_articulo_precios_rango
WHERE articulo_id=@a AND sucursal_id IS NULL AND activo=true ORDER BY limite_inferior, lista_precio_id", cn, tx)
            cmd.Parameters.AddWithValue("@a", articuloId)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    esc.Add(New Escalon With {.ListaId = dr.GetInt32(0), .Desde = dr.GetDecimal(1),
                                              .Hasta = dr.GetDecimal(2), .Precio = dr.GetDecimal(3)})
                End While
            End Using
        End Using
        Return esc
    End Function

    ''' <summary>
    ''' Validacion solo-lectura: para cada presentacion configurada, su escalera general debe ser la
    ''' del consumidor reescalada por el factor. Devuelve los escalones que no calzan.
    ''' </summary>
    Public Function ValidarPreciosPresentaciones(ByVal consumidorArticuloId As Integer) As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("articulo_id", GetType(Integer))
        dt.Columns.Add("codigo")
        dt.Columns.Add("descripcion")
        dt.Columns.Add("nivel")
        dt.Columns.Add("esperado")
        dt.Columns.Add("actual")
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Read-only, so it runs without a transaction.
            Dim escaleraGeneral = LeerEscaleraGeneral(cn, Nothing, consumidorArticuloId)
            If escaleraGeneral.Count = 0 Then Return dt
            For Each pres In LeerPreciosDeFuentes(cn, consumidorArticuloId)
                If pres.Factor > 0 Then
                    Dim escaleraPres = LeerEscaleraGeneral(cn, Nothing, pres.ArticuloId)
                    For Each bE In EscaleraDePresentacion(escaleraGeneral, pres.Factor)
                        Dim b As Escalon = bE
                        ' Expected and actual steps are matched by list id and a lower limit
                        ' within 0.001. Only the first match's price is compared, and upper limits
                        ' are not compared.
                        Dim filasN = escaleraPres.Where(Function(x) x.ListaId = b.ListaId AndAlso
                            Math.Abs(x.Desde - b.Desde) < 0.001D).ToList()
                        Dim precioActual = If(filasN.Count > 0, filasN(0).Precio, 0D)
                        ' Reported when no step matches or the price differs by 0.01 or more.
                        ' Example: expected 500.00 against actual 499.995 passes; actual 499.98 is
                        ' reported. Steps present only on the source are never reported.
                        If filasN.Count <= 0 OrElse Math.Abs(precioActual - b.Precio) >= 0.01D Then
                            Dim fr = dt.NewRow()
                            fr("articulo_id") = pres.ArticuloId
                            fr("codigo") = pres.Codigo
                            fr("descripcion") = pres.Descripcion
                            fr("nivel") = "Desde " & b.Desde.ToString("0.###") & " (lista " & b.ListaId & ")"
                            fr("esperado") = b.Precio.ToString("N2")
                            fr("actual") = If(filasN.Count > 0, precioActual.ToString("N2"), "(sin escalon)")
                            dt.Rows.Add(fr)
                        End If
                    Next
                End If
            Next
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' An active source of a consumer, with its nominal factor and the five sale prices from
    ''' cat_articulos.
    ''' </summary>
    Private Class FuenteConPrecios
        Public Property ArticuloId As Integer
        Public Property Codigo As String
        Public Property Descripcion As String
        Public Property Factor As Decimal
        Public Property Precios As Decimal()
    End Class

    ''' <summary>
    ''' Active sources in picking order. The optional transaction lets
    ''' PropagarPreciosAPresentaciones read within its own transaction while
    ''' ValidarPreciosPresentaciones reads without one.
    ''' </summary>
    Private Function LeerPreciosDeFuentes(ByVal cn As NpgsqlConnection, ByVal consumidorArticuloId As Integer, Optional ByVal tx As NpgsqlTransaction = Nothing) As List(Of FuenteConPrecios)
        Dim fuentes As New List(Of FuenteConPrecios)
        Using cmd As New NpgsqlCommand(
            "SELECT a.id, a.codigo, a.descripcion, c.factor_nominal,
                   a.precio_venta1, a.precio_venta2, a.precio_venta3, a.precio_venta4, a.precio_venta5
                 FROM cat_articulos_conversion c
                 INNER JOIN cat_articulos a ON a.id = c.fuente_articulo_id
                 WHERE c.consumidor_articulo_id = @cons AND c.activo = true
                 ORDER BY c.orden_surtido, c.id", cn, tx)
            cmd.Parameters.AddWithValue("@cons", consumidorArticuloId)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    ' precios(4) declares five slots, indexes 0 to 4, filled from columns 4 to 8.
                    Dim precios(4) As Decimal
                    For i = 0 To 4
                        precios(i) = dr.GetDecimal(4 + i)
                    Next
                    fuentes.Add(New FuenteConPrecios With {
                        .ArticuloId = dr.GetInt32(0), .Codigo = dr.GetString(1), .Descripcion = dr.GetString(2),
                        .Factor = dr.GetDecimal(3), .Precios = precios})
                End While
            End Using
        End Using
        Return fuentes
    End Function

    ''' <summary>
    ''' Red de seguridad del ALTA: comprueba que las unidades de medida del par tengan sentido. Avisa
    ''' si alguno trae unidad alterna con factor distinto de 1 o si ambos comparten la unidad base.
    ''' </summary>
    Public Function ValidarUnidadesPresentacion(ByVal consumidorArticuloId As Integer,
                                                ByVal fuenteArticuloId As Integer) As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("aviso")
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Both articles are read in one query.
            Dim u = LeerUnidad(cn, New Integer() {consumidorArticuloId, fuenteArticuloId})
            ' If either article is missing, no warnings are produced.
            If Not (u.ContainsKey(consumidorArticuloId) AndAlso u.ContainsKey(fuenteArticuloId)) Then
                Return dt
            End If
            Dim cons As UnidadDeArticulo = u(consumidorArticuloId), fuen As UnidadDeArticulo = u(fuenteArticuloId)
            For Each info In {cons, fuen}
                ' Each article is checked on its own, so this loop can add two warnings for one
                ' pair. An alternate unit with a factor of exactly 1 is not reported.
                If info.UnidadAlternaId.HasValue AndAlso info.Factor <> 1D Then
                    dt.Rows.Add("El articulo " & info.Codigo & " tiene ademas UNIDAD ALTERNA con factor " & info.Factor.ToString("N4") &
                        ". Es el mecanismo viejo para lo mismo: con presentaciones configuradas, las cantidades se convertirian dos veces. " &
                        "Conviene dejar el factor en 1 y quitar la unidad alterna.")
                End If
            Next
            ' Compared by unit id; a NULL on either side skips the warning.
            If cons.UnidadId.HasValue AndAlso fuen.UnidadId.HasValue AndAlso
               cons.UnidadId.Value = fuen.UnidadId.Value Then
                dt.Rows.Add("Los dos estan en la misma unidad base (" & cons.Unidad & "): " & cons.Codigo & " y " & fuen.Codigo &
                    ". Suele ser un descuido -- la presentacion normalmente va en Bu/Cj y el granel en Kg. " &
                    "Es valido si de verdad manejas dos tamaños de la misma unidad (Kg1 y Kg12.5), pero revisalo.")
            End If
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' The unit fields of one article read by LeerUnidad; UnidadId and UnidadAlternaId stay Nothing
    ''' when the column is NULL.
    ''' </summary>
    Private Class UnidadDeArticulo
        Public Property Codigo As String
        Public Property UnidadId As Integer?
        Public Property Unidad As String
        Public Property UnidadAlternaId As Integer?
        Public Property Factor As Decimal
    End Class

    ''' <summary>
    ''' Keyed by article id: ids with no row are absent, and a repeated id overwrites its entry. The
    ''' unit code becomes empty text when the unit row is missing.
    ''' </summary>
    Private Function LeerUnidad(ByVal cn As NpgsqlConnection, ByVal ids() As Integer) As Dictionary(Of Integer, UnidadDeArticulo)
        Dim salida As New Dictionary(Of Integer, UnidadDeArticulo)
        Using cmd As New NpgsqlCommand(
            "SELECT a.id, a.codigo, a.unidad_base_id, COALESCE(u.codigo,''), a.unidad_alterna_id, a.factor_conversion
                 FROM cat_articulos a LEFT JOIN cat_unidades_medida u ON u.id=a.unidad_base_id
                 WHERE a.id IN (" & String.Join(",", ids) & ")", cn)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    salida(dr.GetInt32(0)) = New UnidadDeArticulo With {
                        .Codigo = dr.GetString(1),
                        .UnidadId = If(dr.IsDBNull(2), Nothing, CType(dr.GetInt32(2), Integer?)),
                        .Unidad = dr.GetString(3),
                        .UnidadAlternaId = If(dr.IsDBNull(4), Nothing, CType(dr.GetInt32(4), Integer?)),
                        .Factor = dr.GetDecimal(5)}
                End While
            End Using
        End Using
        Return salida
    End Function

    ''' <summary>
    ''' Los articulos que por conversion activa comparten cadena con el articulo dado, incluido el
    ''' mismo: los consumidores relacionados con todas sus fuentes. Lista vacia si el articulo no
    ''' participa en ninguna conversion activa.
    ''' </summary>
    Public Function ObtenerMiembrosGrupo(ByVal articuloId As Integer) As List(Of Integer)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Return ObtenerMiembrosGrupoConConexion(cn, articuloId)
        End Using
    End Function

    ''' <summary>
    ''' The group is built in one hop. Example: A is a source of C1 and C2, and C1 also has source
    ''' B. The consumers are C1 and C2, then their sources A and B are added, giving C1, C2, A, B.
    ''' Other consumers of B are not followed.
    ''' </summary>
    Private Function ObtenerMiembrosGrupoConConexion(ByVal cn As NpgsqlConnection, ByVal articuloId As Integer) As List(Of Integer)
        Dim consumidores As New List(Of Integer)
        Using cmd As New NpgsqlCommand(
            "SELECT DISTINCT consumidor_articulo_id FROM cat_articulos_conversion WHERE fuente_articulo_id=@a AND activo=true", cn)
            cmd.Parameters.AddWithValue("@a", articuloId)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    consumidores.Add(dr.GetInt32(0))
                End While
            End Using
        End Using
        ' The article itself joins the consumers when it is also an active consumer, so a pure
        ' consumer gets its own sources.
        Using cmd As New NpgsqlCommand(
            "SELECT 1 FROM cat_articulos_conversion WHERE consumidor_articulo_id=@a AND activo=true LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@a", articuloId)
            If cmd.ExecuteScalar() IsNot Nothing AndAlso Not consumidores.Contains(articuloId) Then
                consumidores.Add(articuloId)
            End If
        End Using
        ' An article in no active conversion gets an empty list, which the fiscal methods treat as
        ' having no group.
        If consumidores.Count = 0 Then Return New List(Of Integer)
        Dim fuentes As New List(Of Integer)(consumidores)
        Using cmd As New NpgsqlCommand(
            "SELECT DISTINCT fuente_articulo_id FROM cat_articulos_conversion WHERE activo=true AND consumidor_articulo_id IN (" & String.Join(",", consumidores) & ")", cn)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    Dim fid = dr.GetInt32(0)
                    If Not fuentes.Contains(fid) Then fuentes.Add(fid)
                End While
            End Using
        End Using
        If Not fuentes.Contains(articuloId) Then fuentes.Add(articuloId)
        Return fuentes
    End Function

    ''' <summary>Campos del articulo que clasifican y liquidan; deben ser coherentes en el grupo.</summary>
    Public ReadOnly CamposFiscalesGrupo() As String = {"clave_prod_serv_sat", "impuesto_id", "impuesto2_id",
        "impuesto3_id", "impuesto4_id", "impuesto5_id", "objeto_impuesto", "iva_exento"}

    ''' <summary>
    ''' Los miembros del grupo que difieren en la fiscalidad del articulo de referencia, campo
    ''' por campo (solo lectura). El sistema no conoce cual es el valor "correcto" -- depende del
    ''' producto -- asi que muestra cada uno de los valores con su articulo y deja que el usuario
    ''' decida.
    ''' </summary>
    Public Function ValidarCoherenciaFiscalGrupo(ByVal referenciaArticuloId As Integer) As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("campo")
        dt.Columns.Add("etiqueta")
        dt.Columns.Add("valor_referencia")
        dt.Columns.Add("articulo_id", GetType(Integer))
        dt.Columns.Add("codigo")
        dt.Columns.Add("descripcion")
        dt.Columns.Add("valor_distinto")
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim miembros = ObtenerMiembrosGrupoConConexion(cn, referenciaArticuloId)
            ' A group of one has nothing to compare.
            If miembros.Count < 2 Then Return dt
            Dim fiscales = LeerFiscalDeMiembros(cn, miembros)
            ' If the reference article has no row, nothing is reported.
            If Not fiscales.ContainsKey(referenciaArticuloId) Then Return dt
            Dim ref = fiscales(referenciaArticuloId)
            For Each kv In fiscales
                If kv.Key = referenciaArticuloId Then Continue For
                For Each campo In CamposFiscalesGrupo
                    Dim valRef = ref.Valores(campo)
                    Dim valKv = kv.Value.Valores(campo)
                    ' Compares display text without regard to case: tax codes rather than ids, and
                    ' Si/No for the exemption flag. Each differing field of each member adds one
                    ' output row.
                    If Not String.Equals(valRef, valKv, StringComparison.OrdinalIgnoreCase) Then
                        Dim fr = dt.NewRow()
                        fr("campo") = campo
                        fr("etiqueta") = EtiquetaCampoFiscal(campo)
                        fr("valor_referencia") = MostrarValorFiscal(valRef)
                        fr("articulo_id") = kv.Key
                        fr("codigo") = kv.Value.Codigo
                        fr("descripcion") = kv.Value.Descripcion
                        fr("valor_distinto") = MostrarValorFiscal(valKv)
                        dt.Rows.Add(fr)
                    End If
                Next
            Next
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Copia la clave SAT y los impuestos del articulo de referencia a los demas miembros del grupo,
    ''' conservando el neto de cada uno. Antes exige que los impuestos de la referencia sean validos
    ''' para el SAT. Devuelve cuantos miembros actualizo; 0 si el grupo no tiene mas de un articulo.
    ''' No registra en bitacora.
    ''' </summary>
    Public Function PropagarFiscalAlGrupo(ByVal referenciaArticuloId As Integer) As Integer
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim miembros = ObtenerMiembrosGrupoConConexion(cn, referenciaArticuloId)
            ' Returns 0 without touching anything when there is no group.
            If miembros.Count < 2 Then Return 0
            Dim imps As New List(Of Integer?)
            ' Reads the reference's five tax ids. When the row exists, each NULL slot stays
            ' Nothing, so the list passed on holds all five positions.
            Using cmd As New NpgsqlCommand(
                "SELECT impuesto_id, impuesto2_id, impuesto3_id, impuesto4_id, impuesto5_id FROM cat_articulos WHERE id=@ref", cn)
                cmd.Parameters.AddWithValue("@ref", referenciaArticuloId)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                    If dr.Read() Then
                        For i = 0 To 4
                            imps.Add(If(dr.IsDBNull(i), Nothing, CType(dr.GetInt32(i), Integer?)))
                        Next
                    End If
                End Using
            End Using
            ' Runs before the update, so a reference rejected here leaves every member unchanged.
            PrecioNetoPos.ExigirImpuestosSat(cn, Nothing, imps, "El articulo de referencia")
            ' A self-join copies the eight CamposFiscalesGrupo fields from reference r onto every
            ' other member t; the reference row itself is excluded.
            Dim sql = "UPDATE cat_articulos t SET clave_prod_serv_sat=r.clave_prod_serv_sat, " &
                "impuesto_id=r.impuesto_id, impuesto2_id=r.impuesto2_id," &
                "impuesto3_id=r.impuesto3_id, impuesto4_id=r.impuesto4_id, impuesto5_id=r.impuesto5_id," &
                "objeto_impuesto=r.objeto_impuesto, iva_exento=r.iva_exento " &
                "FROM cat_articulos r WHERE r.id=@ref AND t.id IN (" & String.Join(",", miembros) & ") AND t.id<>@ref"
            Using cmd As New NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@ref", referenciaArticuloId)
                ' The update runs inside PreciosPos.ConservandoNeto, and that call's result is
                ' what is returned.
                Return PreciosPos.ConservandoNeto(cn, Nothing, Function() cmd.ExecuteNonQuery())
            End Using
        End Using
    End Function

    ''' <summary>Coherencia fiscal de TODOS los grupos, aplanada en un solo DataTable (solo lectura).</summary>
    Public Function ValidarCoherenciaFiscalTodosLosGrupos() As DataTable
        Dim salida As New DataTable()
        salida.Columns.Add("consumidor_codigo")
        salida.Columns.Add("consumidor_descripcion")
        salida.Columns.Add("etiqueta")
        salida.Columns.Add("valor_consumidor")
        salida.Columns.Add("codigo")
        salida.Columns.Add("descripcion")
        salida.Columns.Add("valor_distinto")
        ' Consumers are collected first and the connection is closed before the per-group checks,
        ' each of which opens its own connection.
        Dim consumidores As New List(Of Integer)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                    "SELECT DISTINCT consumidor_articulo_id FROM cat_articulos_conversion WHERE activo=true", cn)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                    While dr.Read()
                        consumidores.Add(dr.GetInt32(0))
                    End While
                End Using
            End Using
        End Using
        For Each cid In consumidores
            ' Each consumer is the reference of its own group, so an article belonging to several
            ' groups can appear once per group.
            Dim parcial = ValidarCoherenciaFiscalGrupo(cid)
            If parcial.Rows.Count = 0 Then Continue For
            ' The header is looked up only for groups that have differences.
            Dim cabecera = ObtenerCodigoDescripcion(cid)
            For Each r As DataRow In parcial.Rows
                Dim f = salida.NewRow()
                f("consumidor_codigo") = cabecera.Item1
                f("consumidor_descripcion") = cabecera.Item2
                f("etiqueta") = r("etiqueta")
                f("valor_consumidor") = r("valor_referencia")
                f("codigo") = r("codigo")
                f("descripcion") = r("descripcion")
                f("valor_distinto") = r("valor_distinto")
                salida.Rows.Add(f)
            Next
        Next
        Return salida
    End Function

    ''' <summary>
    ''' Display values of one member, keyed by the CamposFiscalesGrupo names without regard to case.
    ''' </summary>
    Private Class FiscalDeArticulo
        Public Property Codigo As String
        Public Property Descripcion As String
        Public Property Valores As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    End Class

    Private Function LeerFiscalDeMiembros(ByVal cn As NpgsqlConnection, ByVal miembros As List(Of Integer)) As Dictionary(Of Integer, FiscalDeArticulo)
        Dim salida As New Dictionary(Of Integer, FiscalDeArticulo)
        ' The column aliases must equal the CamposFiscalesGrupo entries, because the loop below
        ' reads the reader by those names. Tax fields become the tax code, NULLs become empty
        ' text, and iva_exento becomes Si/No, with NULL reading as No.
        Dim sql = "SELECT a.id, a.codigo, a.descripcion, " &
            "COALESCE(a.clave_prod_serv_sat,'') clave_prod_serv_sat, " &
            "COALESCE(i1.codigo,'') impuesto_id, COALESCE(i2.codigo,'') impuesto2_id, COALESCE(i3.codigo,'') impuesto3_id, " &
            "COALESCE(i4.codigo,'') impuesto4_id, COALESCE(i5.codigo,'') impuesto5_id, " &
            "COALESCE(a.objeto_impuesto,'') objeto_impuesto, " &
            "CASE WHEN a.iva_exento=true THEN 'Si' ELSE 'No' END iva_exento " &
            "FROM cat_articulos a " &
            "LEFT JOIN cat_impuestos i1 ON i1.id=a.impuesto_id LEFT JOIN cat_impuestos i2 ON i2.id=a.impuesto2_id " &
            "LEFT JOIN cat_impuestos i3 ON i3.id=a.impuesto3_id LEFT JOIN cat_impuestos i4 ON i4.id=a.impuesto4_id " &
            "LEFT JOIN cat_impuestos i5 ON i5.id=a.impuesto5_id WHERE a.id IN (" & String.Join(",", miembros) & ")"
        Using cmd As New NpgsqlCommand(sql, cn)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    Dim f As New FiscalDeArticulo With {.Codigo = dr.GetString(1), .Descripcion = dr.GetString(2)}
                    For Each campo In CamposFiscalesGrupo
                        f.Valores(campo) = Convert.ToString(dr(campo))
                    Next
                    salida(dr.GetInt32(0)) = f
                End While
            End Using
        End Using
        Return salida
    End Function

    ''' <summary>
    ''' Opens its own connection. When the article is missing, it falls back to the id as code and
    ''' an empty description.
    ''' </summary>
    Private Function ObtenerCodigoDescripcion(ByVal articuloId As Integer) As Tuple(Of String, String)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT codigo, descripcion FROM cat_articulos WHERE id=@a", cn)
                cmd.Parameters.AddWithValue("@a", articuloId)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                    If dr.Read() Then Return Tuple.Create(dr.GetString(0), dr.GetString(1))
                End Using
            End Using
        End Using
        Return Tuple.Create(articuloId.ToString(), "")
    End Function

    ''' <summary>
    ''' Unknown field names are returned unchanged.
    ''' </summary>
    Private Function EtiquetaCampoFiscal(ByVal campo As String) As String
        Select Case campo
            Case "clave_prod_serv_sat" : Return "Clave SAT producto/servicio"
            Case "impuesto_id" : Return "Impuesto 1 (IVA)"
            Case "impuesto2_id" : Return "Impuesto 2 (IEPS)"
            Case "impuesto3_id" : Return "Impuesto 3"
            Case "impuesto4_id" : Return "Impuesto 4"
            Case "impuesto5_id" : Return "Impuesto 5"
            Case "objeto_impuesto" : Return "Objeto de impuesto"
            Case "iva_exento" : Return "IVA exento"
            Case Else : Return campo
        End Select
    End Function

    Private Function MostrarValorFiscal(ByVal valor As String) As String
        ' A blank value is shown as (vacio) so an empty field is visible in the output.
        Return If(String.IsNullOrWhiteSpace(valor), "(vacio)", valor)
    End Function

    ''' <summary>
    ''' Throws if the warehouse does not exist or has no branch; the name column is read only for
    ''' that error message.
    ''' </summary>
    Private Function ObtenerSucursalDeAlmacen(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction, ByVal almacenId As Integer) As Integer
        Using cmd As New NpgsqlCommand("SELECT sucursal_id, nombre FROM cat_almacenes WHERE id=@id", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@id", almacenId)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                If Not dr.Read() Then Throw New InvalidOperationException("Almacen no encontrado.")
                If dr.IsDBNull(0) Then
                    Throw New InvalidOperationException("El almacen '" & dr.GetString(1) & "' no tiene sucursal asignada.")
                End If
                Return dr.GetInt32(0)
            End Using
        End Using
    End Function

End Module
