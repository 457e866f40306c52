' Finds purchases that brought stock in and lists what can still be returned from each, then
' records or cancels a supplier return against one of them. The read-only queries go through
' Tabla, which opens its own connection for each call. RegistrarDevolucionCompra does all its work
' in one transaction: it locks the purchase row, writes a return document with negative amounts,
' raises cantidad_devuelta on each purchase line, takes the stock out and links the return to the
' purchase through cxp_documentos_aplicaciones. CancelarDevolucionCompra undoes the same steps and
' reads that link back to know how much of the balance to restore.
Imports Npgsql

''' <summary>
''' Devoluciones de compra al proveedor: un documento CS0201 aparte, con folio propio, que apunta a
''' la compra (documento_referencia_id), sus renglones en negativo, la salida de inventario de lo
''' devuelto y el abono al saldo que aun se le debe al proveedor por esa compra. Lo que no cabe en
''' el saldo queda "sin resolver" (el proveedor lo debe reponer).
''' </summary>
Public Module DevolucionesComprasPos

    Public Const TipoDevolucionCompra As String = "CS0201"

    ''' <summary>Renglones de la compra con lo que aun se puede devolver de cada uno.</summary>
    Public Function ObtenerCompraParaDevolucion(documentoId As Long) As DataTable
        ' The disponible column is worked out in SQL as bought minus already returned, so a line
        ' bought at 8 with 2 returned shows 6.
        Return Tabla("SELECT id, articulo_id, codigo_articulo, descripcion_articulo, cantidad, cantidad_devuelta, " &
                     "(cantidad - cantidad_devuelta) disponible, precio_unitario, costo_unitario, total_linea " &
                     "FROM ven_documentos_detalle WHERE documento_id=@id ORDER BY renglon",
                     Sub(c) c.Parameters.AddWithValue("@id", documentoId))
    End Function

    ''' <summary>Devoluciones (vivas o canceladas) que ya tiene una compra.</summary>
    Public Function ObtenerDevolucionesDeCompra(documentoId As Long) As DataTable
        ' Returns are stored with a negative total, so the query negates it to show 290 rather
        ' than -290; the d.total < 0 filter together with the CS0201 code keeps every other
        ' document that points at the purchase out of the list.
        Return Tabla("SELECT d.id, d.folio, COALESCE(d.serie,'') serie, d.fecha, -d.total total, d.estatus, COALESCE(d.observaciones,'') observaciones " &
                     "FROM ven_documentos d INNER JOIN ven_tipos_documento td ON td.id=d.tipo_documento_id " &
                     "WHERE d.documento_referencia_id=@id AND td.codigo=@tipo AND d.total < 0 ORDER BY d.fecha, d.id",
                     Sub(c)
                         c.Parameters.AddWithValue("@id", documentoId)
                         c.Parameters.AddWithValue("@tipo", TipoDevolucionCompra)
                     End Sub)
    End Function

    ''' <summary>
    ''' The base query ends on an open WHERE followed by a trailing space, so each caller adds its
    ''' own "AND ..." filter and ORDER BY. It only keeps positive-total documents that have a
    ''' supplier and whose type is a COMPRA that affects inventory.
    ''' </summary>
    Private Const SqlCompras As String =
        "SELECT d.id, d.folio, COALESCE(d.serie,'') serie, d.fecha, COALESCE(p.nombre,'') proveedor, d.total, d.saldo, d.estatus, " &
        "d.sucursal_id, COALESCE(s.nombre,'') sucursal, td.codigo tipo " &
        "FROM ven_documentos d INNER JOIN ven_tipos_documento td ON td.id=d.tipo_documento_id " &
        "LEFT JOIN cat_proveedores p ON p.id=d.proveedor_id LEFT JOIN sis_sucursales s ON s.id=d.sucursal_id " &
        "WHERE d.proveedor_id IS NOT NULL AND d.total > 0 AND td.genero = 'COMPRA' AND td.afecta_inventario "

    ''' <summary>Compras que metieron mercancia (orden de entrada, compra directa) con ese folio.</summary>
    Public Function ObtenerComprasPorFolio(folio As Long) As DataTable
        Return Tabla(SqlCompras & "AND d.folio=@f ORDER BY d.fecha DESC",
                     Sub(c)
                         c.Parameters.AddWithValue("@f", folio)
                     End Sub)
    End Function

    ''' <summary>Compras entre dos fechas (inclusive), de una sucursal o de todas.</summary>
    Public Function ObtenerComprasPorFecha(sucursalId As Integer?, desde As DateTime, hasta As DateTime) As DataTable
        ' The range is half-open on whole days: @h is the day after hasta, so any time of day on
        ' hasta is included. Asking for day 1 to day 3 gives fecha >= day 1 00:00 and fecha < day
        ' 4 00:00.
        Return Tabla(SqlCompras & "AND d.fecha >= @d AND d.fecha < @h AND (@s::int IS NULL OR d.sucursal_id=@s) ORDER BY d.fecha DESC",
                     Sub(c)
                         c.Parameters.AddWithValue("@d", desde.Date)
                         c.Parameters.AddWithValue("@h", hasta.Date.AddDays(1))
                         ' @s is given an explicit Integer type because a bare DBNull has no type,
                         ' and the @s::int IS NULL test then drops the branch filter when no
                         ' branch is chosen.
                         c.Parameters.Add("@s", NpgsqlTypes.NpgsqlDbType.Integer).Value = If(sucursalId.HasValue, CType(sucursalId.Value, Object), DBNull.Value)
                     End Sub)
    End Function

    ''' <summary>
    ''' The callback adds the parameters to the command before the adapter runs it; the connection,
    ''' command and adapter are all disposed before the filled table is returned.
    ''' </summary>
    Private Function Tabla(sql As String, parametros As Action(Of NpgsqlCommand)) As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                parametros(cmd)
                Using da As New NpgsqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Importe devuelto de un renglon: la parte proporcional de su total (con impuestos) a la
    ''' cantidad devuelta, a cuatro decimales. 2 de 8 piezas de un renglon de 1160 dan 290.
    ''' </summary>
    Public Function ImporteDevuelto(totalLinea As Decimal, cantidadComprada As Decimal, cantidadDevuelta As Decimal) As Decimal
        ' A zero or negative bought quantity would mean dividing by zero or flipping the sign, so
        ' it yields 0 instead.
        If cantidadComprada <= 0D Then Return 0D
        ' Math.Round on a Decimal with no mode rounds half to even. A line of 100 with 1 of 3
        ' returned gives 33.3333.
        Return Math.Round(totalLinea * cantidadDevuelta / cantidadComprada, 4)
    End Function

    ''' <summary>
    ''' Registra la devolucion de los renglones elegidos de la compra. Todo en una transaccion.
    ''' </summary>
    Public Function RegistrarDevolucionCompra(documentoOriginalId As Long, lineas As List(Of LineaDevolucionCompraDTO),
                                              usuarioId As Integer, motivo As String) As ResultadoDevolucionCompraDTO
        ' Both checks run before any connection is opened, so empty input never starts a
        ' transaction.
        If lineas Is Nothing OrElse lineas.Count = 0 Then Throw New InvalidOperationException("No hay renglones a devolver.")
        If String.IsNullOrWhiteSpace(motivo) Then Throw New InvalidOperationException("Captura el motivo de la devolucion.")

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    Dim sucursalId, almacenId As Integer, totalCompra, saldoCompra As Decimal
                    Dim estatus, codigoCompra, serieCompra As String, folioCompra As Long
                    ' FOR UPDATE OF d locks only the purchase row and not the type row. Two
                    ' returns against the same purchase therefore wait for each other, and the
                    ' saldo read here stays valid until commit.
                    Using cmd As New NpgsqlCommand("SELECT d.sucursal_id, COALESCE(d.almacen_id,0), d.total, COALESCE(d.saldo,0), d.estatus, td.codigo, d.folio, COALESCE(d.serie,''), d.proveedor_id " &
                                                   "FROM ven_documentos d INNER JOIN ven_tipos_documento td ON td.id=d.tipo_documento_id WHERE d.id=@id FOR UPDATE OF d", cn, tx)
                        cmd.Parameters.AddWithValue("@id", documentoOriginalId)
                        Using dr = cmd.ExecuteReader()
                            If Not dr.Read() Then Throw New InvalidOperationException("Compra no encontrada.")
                            ' Column 8 (proveedor_id) is read only to test for null; a document
                            ' with no supplier is rejected before any other field is used.
                            If dr.IsDBNull(8) Then Throw New InvalidOperationException("El documento no es una compra a proveedor.")
                            sucursalId = dr.GetInt32(0) : almacenId = dr.GetInt32(1) : totalCompra = dr.GetDecimal(2)
                            saldoCompra = dr.GetDecimal(3) : estatus = dr.GetString(4) : codigoCompra = dr.GetString(5)
                            folioCompra = dr.GetInt64(6) : serieCompra = dr.GetString(7)
                        End Using
                    End Using
                    If estatus = "CANCELADO" Then Throw New InvalidOperationException("La compra esta cancelada, no se puede devolver.")
                    If totalCompra <= 0D Then Throw New InvalidOperationException("La compra no tiene un importe valido para devolver.")
                    ' The formatted purchase folio is reused in the observations, the inventory
                    ' movement text and the log.
                    Dim folioCompraTexto = FolioDocumento.Formatear(serieCompra, folioCompra)

                    Dim clase = MotorDocumentosPos.ObtenerTipoDocumento(cn, codigoCompra, tx)
                    Dim tipoDev = MotorDocumentosPos.ObtenerTipoDocumento(cn, TipoDevolucionCompra, tx)
                    ' The return type's inventory effect is checked only when the purchase itself
                    ' moved stock, because only then does the return take stock out.
                    If clase.AfectaInventario Then MotorDocumentosPos.ValidarEfectoInventario(tipoDev)

                    ' Renglones: cantidad disponible, importes proporcionales.
                    Dim renglones As New List(Of (DetalleId As Long, ArticuloId As Integer, AlmacenId As Integer, Codigo As String, Descripcion As String,
                                                  Cantidad As Decimal, Precio As Decimal, Costo As Decimal, ImpuestoId As Object, Impuesto As Decimal,
                                                  Total As Decimal, UnidadId As Integer?, Factor As Decimal?))
                    For Each l In lineas
                        ' A zero or negative quantity is rejected before the line is read, so a
                        ' negative quantity can never add stock back through this path.
                        If l.Cantidad <= 0D Then Throw New InvalidOperationException("La cantidad a devolver debe ser mayor a cero.")
                        ' The documento_id filter makes a line that belongs to another document
                        ' read as not found, and FOR UPDATE holds it until commit.
                        Using cmd As New NpgsqlCommand("SELECT articulo_id, almacen_id, codigo_articulo, descripcion_articulo, cantidad, cantidad_devuelta, precio_unitario, " &
                                                       "costo_unitario, impuesto_id, COALESCE(impuesto_importe,0)+COALESCE(impuesto2_importe,0)+COALESCE(impuesto3_importe,0)+COALESCE(impuesto4_importe,0)+COALESCE(impuesto5_importe,0), " &
                                                       "total_linea, unidad_id, factor_conversion FROM ven_documentos_detalle WHERE id=@id AND documento_id=@doc FOR UPDATE", cn, tx)
                            cmd.Parameters.AddWithValue("@id", l.DetalleId)
                            cmd.Parameters.AddWithValue("@doc", documentoOriginalId)
                            Using dr = cmd.ExecuteReader()
                                If Not dr.Read() Then Throw New InvalidOperationException($"El renglon {l.DetalleId} no pertenece a esta compra.")
                                Dim comprada = dr.GetDecimal(4), ya = dr.GetDecimal(5), desc = dr.GetString(3)
                                ' The limit is what was bought minus what earlier returns already
                                ' took. With 8 bought and 6 returned, asking for 3 fails and
                                ' asking for 2 passes.
                                If l.Cantidad > comprada - ya Then
                                    Throw New InvalidOperationException($"'{desc}' solo tiene {(comprada - ya).ToString("N3")} disponible para devolver (ya se devolvio {ya.ToString("N3")} de {comprada.ToString("N3")}).")
                                End If
                                ' A line with no warehouse of its own falls back to the purchase
                                ' header's warehouse. The summed taxes and the line total are both
                                ' prorated through ImporteDevuelto, and a missing tax id is kept
                                ' as DBNull so it can go straight into the insert parameter.
                                renglones.Add((l.DetalleId, dr.GetInt32(0), If(dr.IsDBNull(1), almacenId, dr.GetInt32(1)), dr.GetString(2), desc, l.Cantidad,
                                               dr.GetDecimal(6), dr.GetDecimal(7), If(dr.IsDBNull(8), DBNull.Value, dr.GetValue(8)),
                                               ImporteDevuelto(dr.GetDecimal(9), comprada, l.Cantidad), ImporteDevuelto(dr.GetDecimal(10), comprada, l.Cantidad),
                                               If(dr.IsDBNull(11), CType(Nothing, Integer?), dr.GetInt32(11)),
                                               If(dr.IsDBNull(12), CType(Nothing, Decimal?), dr.GetDecimal(12))))
                            End Using
                        End Using
                    Next
                    ' total includes taxes; the subtotal written to the header is later derived as
                    ' total minus impuestos rather than summed on its own.
                    Dim total = renglones.Sum(Function(r) r.Total)
                    Dim impuestos = renglones.Sum(Function(r) r.Impuesto)

                    ' Lo devuelto se abona primero a lo que se le debe al proveedor por esta compra.
                    Dim aplicado = Math.Min(total, Math.Max(0D, saldoCompra))
                    Dim sinResolver = total - aplicado

                    ' The folio comes from the return type's own sequence for this branch and
                    ' warehouse, inside the same transaction.
                    Dim folio = DocumentosPos.ObtenerSiguienteFolioPorAlmacen(cn, tx, sucursalId, tipoDev.Id, almacenId)
                    Dim dev As Long
                    ' INSERT ... SELECT copies branch, warehouse, supplier and currency from the
                    ' purchase row and stores the purchase id as documento_referencia_id. That
                    ' link is what ObtenerDevolucionesDeCompra and the cancellation later rely on.
                    Using cmd As New NpgsqlCommand(
                        "INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, almacen_id, folio, serie, proveedor_id, usuario_id, moneda_id, documento_referencia_id, subtotal, impuesto_total, total, saldo, estatus, observaciones) " &
                        "SELECT @tipo, sucursal_id, almacen_id, @folio, @serie, proveedor_id, @usr, moneda_id, id, @sub, @imp, @tot, 0, 'LIQUIDADO', @obs FROM ven_documentos WHERE id=@orig", cn, tx)
                        cmd.Parameters.AddWithValue("@tipo", tipoDev.Id)
                        cmd.Parameters.AddWithValue("@folio", folio.Folio)
                        cmd.Parameters.AddWithValue("@serie", folio.Serie)
                        cmd.Parameters.AddWithValue("@usr", usuarioId)
                        ' The header amounts are negated so the return offsets the purchase; the
                        ' document itself is saved with saldo 0 and LIQUIDADO.
                        cmd.Parameters.AddWithValue("@sub", -(total - impuestos))
                        cmd.Parameters.AddWithValue("@imp", -impuestos)
                        cmd.Parameters.AddWithValue("@tot", -total)
                        cmd.Parameters.AddWithValue("@obs", "Devolucion de compra " & folioCompraTexto & ". Motivo: " & motivo)
                        cmd.Parameters.AddWithValue("@orig", documentoOriginalId)
                        cmd.ExecuteNonQuery()
                        dev = CompatibilidadPg.LastInsertedId(cmd)
                    End Using

                    ' Return lines are numbered again from 1, in the order the caller passed them,
                    ' not by their line number on the purchase.
                    Dim n = 0
                    For Each r In renglones
                        n += 1
                        ' Quantity, price and cost stay positive while the tax, net and total are
                        ' negative, in line with the header.
                        Using cmd As New NpgsqlCommand(
                            "INSERT INTO ven_documentos_detalle (documento_id, renglon, articulo_id, codigo_articulo, descripcion_articulo, almacen_id, unidad_id, factor_conversion, cantidad, precio_unitario, descuento_pct, descuento_importe, impuesto_id, impuesto_importe, importe_neto, total_linea, costo_unitario) " &
                            "VALUES (@doc,@ren,@art,@cod,@desc,@alm,@uni,@fac,@cant,@precio,0,0,@impid,@imp,@neto,@total,@costo)", cn, tx)
                            cmd.Parameters.AddWithValue("@doc", dev) : cmd.Parameters.AddWithValue("@ren", n)
                            cmd.Parameters.AddWithValue("@art", r.ArticuloId) : cmd.Parameters.AddWithValue("@cod", r.Codigo)
                            cmd.Parameters.AddWithValue("@desc", r.Descripcion) : cmd.Parameters.AddWithValue("@alm", r.AlmacenId)
                            cmd.Parameters.AddWithValue("@uni", If(r.UnidadId.HasValue, CType(r.UnidadId.Value, Object), DBNull.Value))
                            cmd.Parameters.AddWithValue("@fac", If(r.Factor.HasValue, CType(r.Factor.Value, Object), DBNull.Value))
                            cmd.Parameters.AddWithValue("@cant", r.Cantidad) : cmd.Parameters.AddWithValue("@precio", r.Precio)
                            cmd.Parameters.AddWithValue("@impid", r.ImpuestoId) : cmd.Parameters.AddWithValue("@imp", -r.Impuesto)
                            cmd.Parameters.AddWithValue("@neto", -(r.Total - r.Impuesto)) : cmd.Parameters.AddWithValue("@total", -r.Total)
                            cmd.Parameters.AddWithValue("@costo", r.Costo)
                            cmd.ExecuteNonQuery()
                        End Using
                        ' Raising cantidad_devuelta shrinks disponible for later lookups and makes
                        ' the quantity check count this return; CancelarDevolucionCompra takes it
                        ' back off through RestarDevueltoDelOriginal.
                        Using cmd As New NpgsqlCommand("UPDATE ven_documentos_detalle SET cantidad_devuelta = cantidad_devuelta + @c WHERE id=@id", cn, tx)
                            cmd.Parameters.AddWithValue("@c", r.Cantidad) : cmd.Parameters.AddWithValue("@id", r.DetalleId)
                            cmd.ExecuteNonQuery()
                        End Using
                        ' Sale del almacen lo devuelto, en unidad base.
                        If clase.AfectaInventario Then
                            ' The quantity is converted to the base unit using the unit and factor
                            ' stored on the purchase line, so stock leaves in the same measure it
                            ' came in.
                            Dim qb = InventarioPos.ConvertirACantidadBaseHistorico(cn, tx, r.ArticuloId, r.Cantidad, r.UnidadId, r.Factor)
                            InventarioPos.RegistrarSalida(cn, tx, r.ArticuloId, r.AlmacenId, qb, "SALIDA_DEVOLUCION_COMPRA", dev, Nothing,
                                                          "Devolucion compra " & folioCompraTexto & " - " & r.Codigo, usuarioId, r.UnidadId, r.Cantidad)
                        End If
                    Next

                    ' The application row records the return as the payment and the purchase as
                    ' the charge. CancelarDevolucionCompra deletes it by that exact pair to learn
                    ' how much to give back to the balance.
                    If aplicado > 0D Then
                        Using cmd As New NpgsqlCommand("INSERT INTO cxp_documentos_aplicaciones (documento_pago_id, documento_cargo_id, importe_aplicado, usuario_id) VALUES (@pago,@cargo,@imp,@usr)", cn, tx)
                            cmd.Parameters.AddWithValue("@pago", dev) : cmd.Parameters.AddWithValue("@cargo", documentoOriginalId)
                            cmd.Parameters.AddWithValue("@imp", aplicado) : cmd.Parameters.AddWithValue("@usr", usuarioId)
                            cmd.ExecuteNonQuery()
                        End Using
                        Dim saldoNuevo = saldoCompra - aplicado
                        Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET saldo=@s, estatus=@e WHERE id=@id", cn, tx)
                            cmd.Parameters.AddWithValue("@s", Math.Max(0D, saldoNuevo))
                            ' A remainder of 0.005 or less counts as paid. A saldo of 200 minus
                            ' 200 applied closes the purchase as LIQUIDADO; 200 minus 150 leaves
                            ' it ABIERTO with 50.
                            cmd.Parameters.AddWithValue("@e", If(saldoNuevo <= 0.005D, "LIQUIDADO", "ABIERTO"))
                            cmd.Parameters.AddWithValue("@id", documentoOriginalId)
                            cmd.ExecuteNonQuery()
                        End Using
                    End If
                    ' These two calls run on the same transaction before commit, so if either one
                    ' throws, the whole return is rolled back.
                    LedgerCobranzaPos.ReconstruirPorDocumento(cn, tx, documentoOriginalId)
                    HermanasCrucesPos.AlDevolver(cn, tx, dev, documentoOriginalId, True)
                    tx.Commit()

                    ' The log entry is written only after commit, and sinResolver is mentioned
                    ' only when it is above 0.005.
                    Dim folioTexto = FolioDocumento.Formatear(folio.Serie, folio.Folio)
                    Bitacora.RegistrarBitacora("DEVOLUCION_COMPRA", "documentos", dev,
                        "Devolucion de compra " & folioCompraTexto & " (" & folioTexto & "). Motivo: " & motivo & ". Total " & total.ToString("N2") &
                        ", abonado al saldo " & aplicado.ToString("N2") & If(sinResolver > 0.005D, ", sin resolver " & sinResolver.ToString("N2"), ""))
                    Return New ResultadoDevolucionCompraDTO With {.DocumentoDevolucionId = dev, .FolioTexto = folioTexto, .TotalDevuelto = total,
                                                                  .MontoAplicadoASaldo = aplicado, .MontoSinResolver = sinResolver}
                Catch
                    ' The bare Throw rethrows the original exception with its stack after the
                    ' rollback.
                    tx.Rollback() : Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Cancela una devolucion de compra: regresa al almacen lo que habia salido, regresa las
    ''' cantidades devueltas a la compra, revierte el abono a su saldo y marca la devolucion
    ''' CANCELADO. Regresa el id de la devolucion cancelada.
    ''' </summary>
    Public Function CancelarDevolucionCompra(documentoDevolucionId As Long, usuarioId As Integer, motivo As String) As Long
        ' The reason is checked before any connection is opened.
        If String.IsNullOrWhiteSpace(motivo) Then Throw New InvalidOperationException("Captura el motivo de la cancelacion.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    Dim compraId As Long, almacenId As Integer, estatus, codigo, folioTexto As String
                    Using cmd As New NpgsqlCommand("SELECT d.documento_referencia_id, COALESCE(d.almacen_id,0), d.estatus, td.codigo, d.folio, COALESCE(d.serie,'') " &
                                                   "FROM ven_documentos d INNER JOIN ven_tipos_documento td ON td.id=d.tipo_documento_id WHERE d.id=@id FOR UPDATE OF d", cn, tx)
                        cmd.Parameters.AddWithValue("@id", documentoDevolucionId)
                        Using dr = cmd.ExecuteReader()
                            If Not dr.Read() Then Throw New InvalidOperationException("Devolucion no encontrada.")
                            codigo = dr.GetString(3)
                            ' Both the type code and a non-null reference are required, so only
                            ' documents created as purchase returns can be cancelled here.
                            If codigo <> TipoDevolucionCompra OrElse dr.IsDBNull(0) Then Throw New InvalidOperationException("El documento no es una devolucion de compra.")
                            compraId = dr.GetInt64(0) : almacenId = dr.GetInt32(1) : estatus = dr.GetString(2)
                            folioTexto = FolioDocumento.Formatear(dr.GetString(5), dr.GetInt64(4))
                        End Using
                    End Using
                    If estatus = "CANCELADO" Then Throw New InvalidOperationException($"La devolucion {folioTexto} ya estaba cancelada.")

                    Dim clase As TipoDocumentoInfo
                    ' The purchase row is also locked, and its type decides whether stock goes
                    ' back in, the same test the registration used to decide whether stock went
                    ' out.
                    Using cmd As New NpgsqlCommand("SELECT td.codigo FROM ven_documentos d INNER JOIN ven_tipos_documento td ON td.id=d.tipo_documento_id WHERE d.id=@c FOR UPDATE OF d", cn, tx)
                        cmd.Parameters.AddWithValue("@c", compraId)
                        clase = MotorDocumentosPos.ObtenerTipoDocumento(cn, CStr(cmd.ExecuteScalar()), tx)
                    End Using

                    ' The return's header warehouse is passed in as the fallback for lines that
                    ' have none.
                    For Each r In DevolucionesPos.RenglonesDeDevolucion(cn, tx, documentoDevolucionId, almacenId)
                        If clase.AfectaInventario Then
                            Dim qb = InventarioPos.ConvertirACantidadBaseHistorico(cn, tx, r.ArticuloId, r.Cantidad, r.UnidadId, r.Factor)
                            ' The entry cost is per base unit: a line cost of 120 with factor 12
                            ' goes in at 10. A missing or zero factor leaves the cost as it
                            ' stands.
                            Dim costoBase = If(r.Factor.GetValueOrDefault() > 0D, Math.Round(r.CostoUnitario / r.Factor.Value, 4, MidpointRounding.AwayFromZero), r.CostoUnitario)
                            InventarioPos.RegistrarEntrada(cn, tx, r.ArticuloId, r.AlmacenId, qb, costoBase, "ENTRADA_CANCELACION_DEVOLUCION_COMPRA", documentoDevolucionId, Nothing,
                                                           "Cancelacion devolucion compra " & folioTexto & " - " & r.Codigo, usuarioId, r.UnidadId, r.Cantidad)
                        End If
                        ' This runs whether or not stock moved, because cantidad_devuelta was
                        ' raised for every line when the return was registered.
                        DevolucionesPos.RestarDevueltoDelOriginal(cn, tx, compraId, r)
                    Next

                    Dim aplicado As Decimal = 0D
                    ' DELETE ... RETURNING adds up every application between this return and its
                    ' purchase; if none were written (saldo was 0 at the time), aplicado stays 0
                    ' and the balance is left as it is.
                    Using cmd As New NpgsqlCommand("DELETE FROM cxp_documentos_aplicaciones WHERE documento_pago_id=@dev AND documento_cargo_id=@c RETURNING importe_aplicado", cn, tx)
                        cmd.Parameters.AddWithValue("@dev", documentoDevolucionId) : cmd.Parameters.AddWithValue("@c", compraId)
                        Using dr = cmd.ExecuteReader()
                            While dr.Read() : aplicado += dr.GetDecimal(0) : End While
                        End Using
                    End Using
                    If aplicado > 0D Then
                        ' The balance grows by exactly what had been applied, and the purchase is
                        ' reopened even if it had been LIQUIDADO. A purchase that was cancelled
                        ' meanwhile is not touched.
                        Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET saldo = saldo + @imp, estatus='ABIERTO' WHERE id=@c AND estatus<>'CANCELADO'", cn, tx)
                            cmd.Parameters.AddWithValue("@imp", aplicado) : cmd.Parameters.AddWithValue("@c", compraId)
                            cmd.ExecuteNonQuery()
                        End Using
                    End If
                    ' In PostgreSQL, concatenating a null with || gives null, so COALESCE keeps
                    ' the earlier observations when the reason is appended.
                    Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET estatus='CANCELADO', observaciones = COALESCE(observaciones,'') || @obs WHERE id=@id", cn, tx)
                        cmd.Parameters.AddWithValue("@obs", " | Cancelada: " & motivo)
                        cmd.Parameters.AddWithValue("@id", documentoDevolucionId)
                        cmd.ExecuteNonQuery()
                    End Using
                    ' The ledger is rebuilt for the purchase, not for the return, since the
                    ' purchase's balance is what changed.
                    LedgerCobranzaPos.ReconstruirPorDocumento(cn, tx, compraId)
                    tx.Commit()
                    Bitacora.RegistrarBitacora("CANCELAR_DEVOLUCION_COMPRA", "documentos", documentoDevolucionId,
                        "Devolucion de compra " & folioTexto & " cancelada. Abono revertido " & aplicado.ToString("N2") & ". Motivo: " & motivo)
                    Return documentoDevolucionId
                Catch
                    tx.Rollback() : Throw
                End Try
            End Using
        End Using
    End Function

End Module
