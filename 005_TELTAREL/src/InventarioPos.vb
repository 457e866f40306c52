' Moves stock in and out of warehouses and keeps three things in step: per-warehouse quantities
' and reservations in cat_existencias_articulo, each article's average and last cost in
' cat_articulos, and one row per change in inv_movimientos_inventario. The low-level entry and
' exit routines take the caller's connection and transaction. Higher-level operations build on
' them: single and multi-line transfers, generic internal movements, cancellations and residue
' cleanup. Each of these opens one transaction, creates its ven_documentos header, calls the
' low-level routines per line, and then commits or rolls back everything together. Quantities
' captured in an alternate unit are converted to the base unit first, using the catalog factor or
' a factor frozen on an earlier document line. The rest are read-only queries and small setters
' for warehouse lists, kardex, document details, stock limits and locations, most of which open
' their own connection.
Imports System.Text
Imports Npgsql

''' <summary>
''' Members that take cn and tx run inside the caller's transaction and never commit. The operations
''' that open a transaction themselves commit only after every line has succeeded and roll back on
''' any exception, so a failure in one line of a multi-line operation undoes every stock, cost and
''' kardex write the operation made.
''' </summary>
Public Module InventarioPos

    ' Convierte una cantidad ingresada por el usuario en unidades base.
    Public Function ConvertirACantidadBase(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                           articuloId As Integer, cantidad As Decimal,
                                           unidadId As Integer?) As Decimal
        ' Multiplies by the factor only when unidadId is the article's alternate unit. No unit, an
        ' unknown article, a NULL alternate unit or any other unit (the base unit included)
        ' returns the quantity unchanged. Example: alternate unit 7 with factor_conversion 12,
        ' cantidad 3 and unidadId 7 gives 36; unidadId 5 gives 3.
        If Not unidadId.HasValue Then Return cantidad
        Using cmd As New NpgsqlCommand("SELECT unidad_alterna_id, factor_conversion FROM cat_articulos WHERE id=@a", cn)
            ' The command joins the caller's transaction, so it sees the article as that
            ' transaction sees it, including catalog changes the transaction has not yet
            ' committed.
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@a", articuloId)
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then Return cantidad
                If dr.IsDBNull(0) OrElse dr.GetInt32(0) <> unidadId.Value Then Return cantidad
                Dim factor As Decimal = If(dr.IsDBNull(1), 1D, dr.GetDecimal(1))
                ' A NULL, zero or negative factor is treated as 1, so the quantity is never zeroed
                ' or flipped in sign.
                If factor <= 0 Then factor = 1D
                Return cantidad * factor
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Inverse of ConvertirACantidadBase, with the same lookup and fallbacks: it divides by the
    ''' alternate unit's factor, so 36 base units with factor 12 become 3 in the alternate unit.
    ''' Forcing a non-positive factor to 1 also keeps the division from failing on zero.
    ''' </summary>
    Public Function ConvertirDesdeCantidadBase(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                               articuloId As Integer, cantidadBase As Decimal,
                                               unidadId As Integer?) As Decimal
        If Not unidadId.HasValue Then Return cantidadBase
        Using cmd As New NpgsqlCommand("SELECT unidad_alterna_id, factor_conversion FROM cat_articulos WHERE id=@a", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@a", articuloId)
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then Return cantidadBase
                If dr.IsDBNull(0) OrElse dr.GetInt32(0) <> unidadId.Value Then Return cantidadBase
                Dim factor As Decimal = If(dr.IsDBNull(1), 1D, dr.GetDecimal(1))
                If factor <= 0 Then factor = 1D
                Return cantidadBase / factor
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns the multiplier from the given unit to the base unit: the alternate unit's positive
    ''' factor, or 1 in every other case. Because 1 is also what an unknown or unrelated unit
    ''' yields, callers that must reject foreign units check the base unit separately, as the
    ''' transfer routine does.
    ''' </summary>
    Public Function ObtenerFactorConversionParaUnidad(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                                      articuloId As Integer, unidadId As Integer?) As Decimal
        If Not unidadId.HasValue Then Return 1D
        Using cmd As New NpgsqlCommand("SELECT unidad_alterna_id, factor_conversion FROM cat_articulos WHERE id=@a", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@a", articuloId)
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then Return 1D
                If dr.IsDBNull(0) OrElse dr.GetInt32(0) <> unidadId.Value Then Return 1D
                Dim factor As Decimal = If(dr.IsDBNull(1), 1D, dr.GetDecimal(1))
                Return If(factor <= 0, 1D, factor)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Converts a stored document line back to base units. A positive factor frozen on that line
    ''' wins over the catalog, so a later change to factor_conversion does not alter quantities
    ''' being reversed. Without one, it falls back to the current catalog factor. Example: 2 with
    ''' frozen factor 6 gives 12 even if the catalog now says 10.
    ''' </summary>
    Public Function ConvertirACantidadBaseHistorico(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                                     articuloId As Integer, cantidad As Decimal,
                                                     unidadId As Integer?, factorCongelado As Decimal?) As Decimal
        If factorCongelado.HasValue AndAlso factorCongelado.Value > 0 Then
            Return cantidad * factorCongelado.Value
        End If
        Return ConvertirACantidadBase(cn, tx, articuloId, cantidad, unidadId)
    End Function

    ''' <summary>
    ''' Mirror of ConvertirACantidadBaseHistorico for going from base units to a line's unit: 12
    ''' base units with a frozen factor of 6 give 2. A missing or non-positive frozen factor defers
    ''' to the current catalog factor.
    ''' </summary>
    Public Function ConvertirDesdeCantidadBaseHistorico(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                                         articuloId As Integer, cantidadBase As Decimal,
                                                         unidadId As Integer?, factorCongelado As Decimal?) As Decimal
        If factorCongelado.HasValue AndAlso factorCongelado.Value > 0 Then
            Return cantidadBase / factorCongelado.Value
        End If
        Return ConvertirDesdeCantidadBase(cn, tx, articuloId, cantidadBase, unidadId)
    End Function

    ''' <summary>
    ''' Throws when the warehouse has an open physical count flagged to block movements that either
    ''' covers the whole warehouse (TOTAL) or has a count tag for this article. One matching count
    ''' is enough, hence LIMIT 1. Entries and exits call this before touching stock unless the
    ''' caller passes omitirValidacionFisico.
    ''' </summary>
    Private Sub ValidarSinInventarioFisicoAbierto(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                                  almacenId As Integer, articuloId As Integer)
        Using cmd As New NpgsqlCommand("SELECT f.id, f.tipo FROM inv_inventarios_fisicos f
WHERE f.almacen_id=@a AND f.estatus='ABIERTO' AND f.bloquea_movimientos=true
  AND (f.tipo='TOTAL' OR EXISTS (SELECT 1 FROM inv_inventarios_fisicos_marbetes m WHERE m.inventario_fisico_id=f.id AND m.articulo_id=@art))
LIMIT 1", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@a", almacenId)
            cmd.Parameters.AddWithValue("@art", articuloId)
            Using dr = cmd.ExecuteReader()
                If dr.Read() Then
                    ' The count's id is read as a 64-bit value and shown to the user as its folio.
                    ' The message differs depending on whether the whole warehouse or only tagged
                    ' articles are blocked.
                    Dim folio As Long = dr.GetInt64(0)
                    If dr.GetString(1) = "TOTAL" Then
                        Throw New InvalidOperationException("Este almacen tiene un inventario fisico TOTAL en curso (folio " & folio & ") -- cierralo antes de mover existencia, o cancelalo si ya no aplica.")
                    Else
                        Throw New InvalidOperationException("Ese articulo se esta contando en el inventario fisico #" & folio & ", que se levanto apartando la mercancia. Habla con quien lo abrio: puede cerrarlo, o levantar los conteos sin apartar para que la bodega siga operando.")
                    End If
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Removes stock for one article in one warehouse, writes the kardex row and returns its id.
    ''' The order matters: the physical-count and own-warehouse checks run before any write, the
    ''' UPDATE both validates and discharges, and only then is the resulting quantity read for
    ''' existencia_posterior. The movement is valued at the article's average cost.
    ''' </summary>
    Public Function RegistrarSalida(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                    articuloId As Integer, almacenId As Integer, cantidad As Decimal,
                                    tipoMovimiento As String, documentoId As Long?,
                                    almacenContraparteId As Integer?, concepto As String,
                                    usuarioId As Integer, Optional unidadId As Integer? = Nothing,
                                    Optional cantidadUnidadOriginal As Decimal? = Nothing,
                                    Optional omitirValidacionFisico As Boolean = False,
                                    Optional fechaMovimiento As DateTime? = Nothing,
                                    Optional permitirNegativo As Boolean = False) As Long
        ' Zero or negative quantities are rejected; reversing a movement is done with an entry,
        ' not with a negative exit.
        If cantidad <= 0 Then Throw New ArgumentException("La cantidad debe ser mayor a cero.")
        If Not omitirValidacionFisico Then
            ValidarSinInventarioFisicoAbierto(cn, tx, almacenId, articuloId)
        End If
        ' Ningun movimiento directo de inventario se hace sobre un almacen de tercero.
        OrdenesRemotasPos.ExigirAlmacenPropio(cn, tx, almacenId)
        ' Services and non-inventory articles skip the stock update entirely, and their kardex row
        ' then records existencia_posterior as 0.
        Dim noInventariable = ArticuloSinExistencia(cn, tx, articuloId)
        Dim exp As Decimal = 0D
        If Not noInventariable Then
            ' Cada bloque que escribe cat_existencias_articulo se marca para la auditoria de existencias.
            Using AuditoriaExistenciasPos.Marcar(cn, tx, "APP", usuarioId)
                ' Negative stock is allowed in three cases: the caller forces it; the article
                ' allows it (services and non-inventory types count as allowing it); or, only for
                ' SALIDA_VENTA, the warehouse's company allows selling without stock.
                Dim permiteNeg As Boolean = permitirNegativo _
                    OrElse ArticuloPermiteExistenciaNegativa(cn, tx, articuloId) _
                    OrElse (tipoMovimiento = "SALIDA_VENTA" AndAlso EmpresaPermiteVenderSinExistencia(cn, tx, almacenId))
                ' Si se permite existencia negativa la fila puede no existir todavia: se crea en cero antes de descontar.
                If permiteNeg Then
                    ' ON CONFLICT DO NOTHING creates the row at zero only if it is missing, so the
                    ' UPDATE below always finds a row to drive negative. Without this, the
                    ' first-ever sale of an article allowed to go negative would match no row and
                    ' be refused as insufficient stock.
                    Using Aseg As New NpgsqlCommand("INSERT INTO cat_existencias_articulo (articulo_id, almacen_id, existencia) VALUES (@art,@alm,0) ON CONFLICT DO NOTHING", cn)
                        Aseg.Transaction = tx
                        Aseg.Parameters.AddWithValue("@art", articuloId)
                        Aseg.Parameters.AddWithValue("@alm", almacenId)
                        Aseg.ExecuteNonQuery()
                    End Using
                End If
                ' El disponible (existencia - apartado) no puede bajar de cero: el UPDATE atomico valida y
                ' descuenta en una sola sentencia. Si se permite negativo, se descuenta sin esa condicion.
                Dim stockParaDescontar As String = "UPDATE cat_existencias_articulo SET existencia = existencia - @cant WHERE articulo_id=@art AND almacen_id=@alm" & If(permiteNeg, "", " AND (existencia - apartado) >= @cant")
                Using cmd As New NpgsqlCommand(stockParaDescontar, cn)
                    cmd.Transaction = tx
                    cmd.Parameters.AddWithValue("@cant", cantidad)
                    cmd.Parameters.AddWithValue("@art", articuloId)
                    cmd.Parameters.AddWithValue("@alm", almacenId)
                    ' Exactly one row must change. A missing row counts the same as insufficient
                    ' free stock, because without the negative allowance nothing created it.
                    If cmd.ExecuteNonQuery() <> 1 Then
                        Throw New InvalidOperationException("Existencia insuficiente para el articulo " & articuloId & " en el almacen " & almacenId & ".")
                    End If
                End Using
                ' Read after the update inside the same transaction, so this is the quantity this
                ' exit left behind, and it goes into existencia_posterior.
                Using cmd As New NpgsqlCommand("SELECT existencia FROM cat_existencias_articulo WHERE articulo_id=@art AND almacen_id=@alm", cn)
                    cmd.Transaction = tx
                    cmd.Parameters.AddWithValue("@art", articuloId)
                    cmd.Parameters.AddWithValue("@alm", almacenId)
                    exp = Convert.ToDecimal(cmd.ExecuteScalar())
                End Using
            End Using
        End If
        Dim costoU As Decimal
        ' The article has one average cost for all warehouses. A missing article or NULL average
        ' values the exit at 0 instead of failing it.
        Using cmd As New NpgsqlCommand("SELECT costo_promedio FROM cat_articulos WHERE id=@art", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@art", articuloId)
            Dim o = cmd.ExecuteScalar()
            costoU = If(o Is Nothing OrElse IsDBNull(o), 0D, Convert.ToDecimal(o))
        End Using
        ' The kardex row gets the average cost read above and the post-exit stock, which is 0 for
        ' non-inventory articles.
        Return InsertarMovimiento(cn, tx, tipoMovimiento, "SALIDA", articuloId, almacenId,
                                  almacenContraparteId, cantidad, costoU, exp, documentoId, concepto,
                                  usuarioId, unidadId, cantidadUnidadOriginal, fechaMovimiento)
    End Function

    ''' <summary>
    ''' Adds stock for one article, updates its weighted average and last cost, writes the kardex
    ''' row and returns its id. Both the warehouse row and the article row are locked FOR UPDATE
    ''' before the average is computed, so concurrent entries for the same article wait for each
    ''' other instead of computing from stale values.
    ''' </summary>
    Public Function RegistrarEntrada(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                     articuloId As Integer, almacenId As Integer, cantidad As Decimal,
                                     costoUnitario As Decimal, tipoMovimiento As String, documentoId As Long?,
                                     almacenContraparteId As Integer?, concepto As String,
                                     usuarioId As Integer, Optional unidadId As Integer? = Nothing,
                                     Optional cantidadUnidadOriginal As Decimal? = Nothing,
                                     Optional omitirValidacionFisico As Boolean = False,
                                     Optional fechaMovimiento As DateTime? = Nothing) As Long
        If cantidad <= 0 Then Throw New ArgumentException("La cantidad debe ser mayor a cero.")
        If Not omitirValidacionFisico Then
            ValidarSinInventarioFisicoAbierto(cn, tx, almacenId, articuloId)
        End If
        OrdenesRemotasPos.ExigirAlmacenPropio(cn, tx, almacenId)
        ' Services and non-inventory articles only get a kardex row at the given cost with
        ' existencia_posterior 0; neither their stock nor their costs change.
        If ArticuloSinExistencia(cn, tx, articuloId) Then
            Return InsertarMovimiento(cn, tx, tipoMovimiento, "ENTRADA", articuloId, almacenId,
                                      almacenContraparteId, cantidad, costoUnitario, 0D, documentoId, concepto,
                                      usuarioId, unidadId, cantidadUnidadOriginal, fechaMovimiento)
        End If
        ' Costo promedio ponderado solo para articulos inventariables con existencia.
        ' La fila de existencia se bloquea primero: si la compra trae varias lineas del mismo articulo,
        ' la segunda vuelve a leer el costo ya ajustado por la primera.
        Dim actual As Decimal
        ' The audit mark covers only the writes to cat_existencias_articulo. The cost update on
        ' cat_articulos runs outside it, and the stock increment below opens a second mark.
        Using AuditoriaExistenciasPos.Marcar(cn, tx, "APP", usuarioId)
            ' Guarantees a row to lock and update; a first-ever entry into a warehouse starts from
            ' 0.
            Using Aseg As New NpgsqlCommand("INSERT INTO cat_existencias_articulo (articulo_id, almacen_id, existencia) VALUES (@art,@alm,0) ON CONFLICT DO NOTHING", cn)
                Aseg.Transaction = tx
                Aseg.Parameters.AddWithValue("@art", articuloId)
                Aseg.Parameters.AddWithValue("@alm", almacenId)
                Aseg.ExecuteNonQuery()
            End Using
        End Using
        Using cmd As New NpgsqlCommand("SELECT existencia FROM cat_existencias_articulo WHERE articulo_id=@art AND almacen_id=@alm FOR UPDATE", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@art", articuloId)
            cmd.Parameters.AddWithValue("@alm", almacenId)
            ' The quantity read is per warehouse, while the cost below is stored once per article.
            ' The average therefore weighs only this warehouse's quantity against the article's
            ' single cost.
            actual = Convert.ToDecimal(cmd.ExecuteScalar())
        End Using
        Dim costoPrev As Decimal
        Using cmd As New NpgsqlCommand("SELECT costo_promedio FROM cat_articulos WHERE id=@art FOR UPDATE", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@art", articuloId)
            Dim o = cmd.ExecuteScalar()
            ' A missing article fails here, before any cost or stock has changed.
            If o Is Nothing OrElse IsDBNull(o) Then Throw New InvalidOperationException("Articulo no encontrado: " & articuloId)
            costoPrev = Convert.ToDecimal(o)
        End Using
        ' exp is the quantity after this entry. Because the row is locked, it equals what the
        ' UPDATE below leaves, and it is stored as existencia_posterior.
        Dim exp = actual + cantidad
        Dim costoProm As Decimal
        ' Example: 10 on hand at an average of 5.00 and 5 arriving at 8.00 give (50 + 40) / 15 =
        ' 6.00. With zero or negative stock, for instance -2 after selling without stock, the old
        ' average carries no weight and the entry cost becomes the new average.
        If actual <= 0 OrElse exp <= 0 Then
            costoProm = costoUnitario
        Else
            costoProm = (actual * costoPrev + cantidad * costoUnitario) / exp
        End If
        ' costo_ultimo is set to this entry's cost on every inventoriable entry, whether or not
        ' the average moved.
        Using cmd As New NpgsqlCommand("UPDATE cat_articulos SET costo_promedio=@prom, costo_ultimo=@ult WHERE id=@art", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@prom", costoProm)
            cmd.Parameters.AddWithValue("@ult", costoUnitario)
            cmd.Parameters.AddWithValue("@art", articuloId)
            cmd.ExecuteNonQuery()
        End Using
        Using AuditoriaExistenciasPos.Marcar(cn, tx, "APP", usuarioId)
            Using cmd As New NpgsqlCommand("UPDATE cat_existencias_articulo SET existencia = existencia + @cant WHERE articulo_id=@art AND almacen_id=@alm", cn)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@cant", cantidad)
                cmd.Parameters.AddWithValue("@art", articuloId)
                cmd.Parameters.AddWithValue("@alm", almacenId)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' The kardex row carries the entry's own cost, not the new average; exits instead are
        ' valued at the average.
        Return InsertarMovimiento(cn, tx, tipoMovimiento, "ENTRADA", articuloId, almacenId,
                                  almacenContraparteId, cantidad, costoUnitario, exp, documentoId, concepto,
                                  usuarioId, unidadId, cantidadUnidadOriginal, fechaMovimiento)
    End Function

    ' Aparta existencia de un articulo en un almacen (sube la columna apartado).
    Public Sub RegistrarApartado(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                 articuloId As Integer, almacenId As Integer, cantidad As Decimal)
        ' Reserves stock by raising apartado without touching existencia, so the free amount
        ' (existencia - apartado) drops. It uses the same conditional UPDATE as RegistrarSalida.
        ' Example: existencia 10 and apartado 4 allow reserving 6 but not 7, unless the article
        ' may go negative. No user is passed to the audit mark.
        If cantidad <= 0 Then Throw New ArgumentException("La cantidad a apartar debe ser mayor a cero.")
        Using AuditoriaExistenciasPos.Marcar(cn, tx, "APP", Nothing)
            ' The row is created at zero first, so an article allowed to go negative can be
            ' reserved even in a warehouse that never held it.
            Using Aseg As New NpgsqlCommand("INSERT INTO cat_existencias_articulo (articulo_id, almacen_id, existencia) VALUES (@art,@alm,0) ON CONFLICT DO NOTHING", cn)
                Aseg.Transaction = tx
                Aseg.Parameters.AddWithValue("@art", articuloId)
                Aseg.Parameters.AddWithValue("@alm", almacenId)
                Aseg.ExecuteNonQuery()
            End Using
            ' El apartado exige que el disponible libre lo cubra, salvo articulos que permiten existencia negativa.
            Dim permiteNeg As Boolean = ArticuloPermiteExistenciaNegativa(cn, tx, articuloId)
            Dim stockParaApartar As String = "UPDATE cat_existencias_articulo SET apartado = apartado + @cant WHERE articulo_id=@art AND almacen_id=@alm" & If(permiteNeg, "", " AND (existencia - apartado) >= @cant")
            Using cmd As New NpgsqlCommand(stockParaApartar, cn)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@cant", cantidad)
                cmd.Parameters.AddWithValue("@art", articuloId)
                cmd.Parameters.AddWithValue("@alm", almacenId)
                If cmd.ExecuteNonQuery() <> 1 Then
                    Throw New InvalidOperationException("Existencia libre insuficiente para apartar el articulo " & articuloId & " en el almacen " & almacenId & ".")
                End If
            End Using
        End Using
    End Sub

    ' Respeta la configuracion de cada empresa sobre vender sin existencia.
    Private Function EmpresaPermiteVenderSinExistencia(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                                       almacenId As Integer) As Boolean
        ' Walks from warehouse to branch to company. If any link is missing, no row comes back and
        ' the result is False; a NULL flag is also read as False through the COALESCE.
        Using cmd As New NpgsqlCommand("SELECT COALESCE(e.permite_vender_sin_existencia, FALSE)
  FROM cat_almacenes a
  JOIN sis_sucursales s ON s.id = a.sucursal_id
  JOIN tes_empresas e ON e.id = s.empresa_id
 WHERE a.id = @alm", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@alm", almacenId)
            Dim o = cmd.ExecuteScalar()
            Return o IsNot Nothing AndAlso Not IsDBNull(o) AndAlso Convert.ToBoolean(o)
        End Using
    End Function

    ' Si el articulo declara que puede venderse sin existencia (p.ej. "plato del dia",
    ' "hecho a la medida"), el movimiento no lo frena aunque la existencia se quede en negativo.
    Private Function ArticuloPermiteExistenciaNegativa(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                                       articuloId As Integer) As Boolean
        ' A missing article returns False. Services and non-inventory types return True regardless
        ' of their flag. For other types, a NULL flag counts as False.
        Using cmd As New NpgsqlCommand("SELECT tipo_producto, permite_existencia_negativa FROM cat_articulos WHERE id=@art", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@art", articuloId)
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then Return False
                Dim tipoProducto As String = If(dr.IsDBNull(0), "", dr.GetString(0))
                ' Los servicios y articulos "no inventariables" no manejan existencia: no hay stock que cubrir.
                If tipoProducto = "SERVICIO" OrElse tipoProducto = "NO_INVENTARIABLE" Then Return True
                Return Not dr.IsDBNull(1) AndAlso Convert.ToBoolean(dr.GetValue(1))
            End Using
        End Using
    End Function

    ''' <summary>
    ''' True only for SERVICIO and NO_INVENTARIABLE. An unknown article or a NULL type yields False,
    ''' so such an article is handled as an inventoriable one by the entry and exit routines.
    ''' </summary>
    Private Function ArticuloSinExistencia(cn As NpgsqlConnection, tx As NpgsqlTransaction, articuloId As Integer) As Boolean
        Using cmd As New NpgsqlCommand("SELECT tipo_producto FROM cat_articulos WHERE id=@art", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@art", articuloId)
            Dim tip = cmd.ExecuteScalar()
            If tip Is Nothing OrElse IsDBNull(tip) Then Return False
            Dim t = tip.ToString()
            ' Los servicios y articulos "no inventariables" solo registran el movimiento en su kardex.
            Return t = "SERVICIO" OrElse t = "NO_INVENTARIABLE"
        End Using
    End Function

    ''' <summary>
    ''' Free quantity in one warehouse, read on its own connection outside any transaction, so it
    ''' never sees a caller's uncommitted changes. Only the warehouse's own row counts; stock
    ''' obtainable by converting other articles is added only by
    ''' ObtenerExistenciaDisponibleParaVenta.
    ''' </summary>
    Public Function ObtenerExistenciaDisponible(articuloId As Integer, almacenId As Integer) As Decimal
        Using cn = Conexion.ObtenerConexion()
            cn.Open()   ' fila faltante cuenta como disponible 0
            Using cmd As New NpgsqlCommand("SELECT existencia - apartado FROM cat_existencias_articulo WHERE articulo_id=@a AND almacen_id=@alm", cn)
                cmd.Parameters.AddWithValue("@a", articuloId)
                cmd.Parameters.AddWithValue("@alm", almacenId)
                Dim obj = cmd.ExecuteScalar()
                Return If(obj Is Nothing OrElse IsDBNull(obj), 0D, Convert.ToDecimal(obj))
            End Using
        End Using
    End Function

    ' Disponible para venta: lo propio del almacen mas lo que salga de convertir otros articulos hacia el
    ' (cat_articulos_conversion). Nothing = ilimitado (servicio o flag de existencia negativa activo).
    Public Function ObtenerExistenciaDisponibleParaVenta(cn As NpgsqlConnection,
                                                         articuloId As Integer, almacenId As Integer) As Decimal?
        ' Runs on the caller's connection without a transaction. The unlimited answer (Nothing) is
        ' decided first: services, non-inventory articles and articles flagged for negative stock
        ' need no quantity. An unknown article falls through to the quantity query.
        Using cmdI As New NpgsqlCommand("SELECT tipo_producto, permite_existencia_negativa FROM cat_articulos WHERE id=@art", cn)
            cmdI.Parameters.AddWithValue("@art", articuloId)
            Using dr = cmdI.ExecuteReader()
                If dr.Read() Then
                    Dim tipoProducto = If(dr.IsDBNull(0), "", dr.GetString(0))
                    Dim permiteNeg = Not dr.IsDBNull(1) AndAlso Convert.ToBoolean(dr.GetValue(1))
                    If tipoProducto = "SERVICIO" OrElse tipoProducto = "NO_INVENTARIABLE" OrElse permiteNeg Then Return Nothing
                End If
            End Using
        End Using
        ' Own free stock, which may be negative, plus the free stock of each active source article
        ' multiplied by factor_nominal, with negative source stock clipped to 0 first. Example:
        ' own free 2 and one source with 3 free and factor 4 give 2 + 12 = 14; a source at -5 adds
        ' 0. A missing own row counts as 0.
        Using cmd As New NpgsqlCommand("SELECT COALESCE((SELECT existencia - apartado FROM cat_existencias_articulo WHERE articulo_id=@art AND almacen_id=@alm),0)
     + COALESCE((SELECT SUM(GREATEST(e.existencia - e.apartado, 0) * c.factor_nominal)
                 FROM cat_articulos_conversion c
                 JOIN cat_existencias_articulo e ON e.articulo_id = c.fuente_articulo_id AND e.almacen_id = @alm
                 WHERE c.consumidor_articulo_id = @art AND c.activo = true),0)", cn)
            cmd.Parameters.AddWithValue("@art", articuloId)
            cmd.Parameters.AddWithValue("@alm", almacenId)
            Dim obj = cmd.ExecuteScalar()
            Return If(obj Is Nothing OrElse IsDBNull(obj), 0D, Convert.ToDecimal(obj))
        End Using
    End Function

    ''' <summary>
    ''' Lowers apartado by the amount, clipped at 0, so releasing more than is reserved cannot leave
    ''' a negative reservation: apartado 3 minus 5 gives 0. Zero or negative amounts do nothing, and
    ''' a missing row simply updates nothing, without error.
    ''' </summary>
    Public Sub LiberarApartado(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                               articuloId As Integer, almacenId As Integer, cantidad As Decimal)
        If cantidad > 0 Then
            Using AuditoriaExistenciasPos.Marcar(cn, tx, "APP", Nothing)
                Using cmd As New NpgsqlCommand("UPDATE cat_existencias_articulo SET apartado = GREATEST(0, apartado - @cant) WHERE articulo_id=@art AND almacen_id=@alm", cn)
                    cmd.Transaction = tx
                    cmd.Parameters.AddWithValue("@cant", cantidad)
                    cmd.Parameters.AddWithValue("@art", articuloId)
                    cmd.Parameters.AddWithValue("@alm", almacenId)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Writes the kardex row shared by entries and exits and returns its new id through
    ''' CompatibilidadPg.LastInsertedId. naturaleza is ENTRADA or SALIDA as passed by those two
    ''' callers. existenciaPosterior is the stock after the movement, from which ObtenerKardex
    ''' rebuilds the stock before it.
    ''' </summary>
    Private Function InsertarMovimiento(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                        tipoMovimiento As String, naturaleza As String, articuloId As Integer,
                                        almacenId As Integer, almacenContraparteId As Integer?,
                                        cantidad As Decimal, costoUnitario As Decimal, existenciaPosterior As Decimal,
                                        documentoId As Long?, concepto As String, usuarioId As Integer,
                                        Optional unidadId As Integer? = Nothing,
                                        Optional cantidadUnidadOriginal As Decimal? = Nothing,
                                        Optional fechaMovimiento As DateTime? = Nothing) As Long
        ' When no date is given, the fecha column and its parameter are both left out of the
        ' INSERT and the database decides the value; a given date is written as is. The column
        ' list and the VALUES list must stay in the same order.
        Dim confFecha As Boolean = fechaMovimiento.HasValue
        Using cmd As New NpgsqlCommand("INSERT INTO inv_movimientos_inventario (tipo_movimiento, naturaleza, articulo_id, almacen_id, almacen_contraparte_id, cantidad, unidad_id, cantidad_unidad_original, costo_unitario, existencia_posterior, documento_id, concepto, usuario_id" & If(confFecha, ", fecha", "") & ") VALUES (@tipo,@nat,@art,@alm,@almc,@cant,@uni,@cantOrig,@costo,@exp,@doc,@con,@usr" & If(confFecha, ", @fecha", "") & ")", cn)
            cmd.Transaction = tx
            If confFecha Then cmd.Parameters.AddWithValue("@fecha", fechaMovimiento.Value)
            cmd.Parameters.AddWithValue("@tipo", tipoMovimiento)
            cmd.Parameters.AddWithValue("@nat", naturaleza)
            cmd.Parameters.AddWithValue("@art", articuloId)
            cmd.Parameters.AddWithValue("@alm", almacenId)
            ' Optional values map to NULL: no counterpart warehouse, no unit, no original
            ' quantity, no document, and a blank or whitespace-only concept.
            cmd.Parameters.AddWithValue("@almc", If(almacenContraparteId.HasValue, CObj(almacenContraparteId.Value), DBNull.Value))
            cmd.Parameters.AddWithValue("@cant", cantidad)
            cmd.Parameters.AddWithValue("@uni", If(unidadId.HasValue, CObj(unidadId.Value), DBNull.Value))
            cmd.Parameters.AddWithValue("@cantOrig", If(cantidadUnidadOriginal.HasValue, CObj(cantidadUnidadOriginal.Value), DBNull.Value))
            cmd.Parameters.AddWithValue("@costo", costoUnitario)
            cmd.Parameters.AddWithValue("@exp", existenciaPosterior)
            cmd.Parameters.AddWithValue("@doc", If(documentoId.HasValue, CObj(documentoId.Value), DBNull.Value))
            cmd.Parameters.AddWithValue("@con", If(Not String.IsNullOrWhiteSpace(concepto), CObj(concepto), DBNull.Value))
            cmd.Parameters.AddWithValue("@usr", usuarioId)
            cmd.ExecuteNonQuery()
            Return CompatibilidadPg.LastInsertedId(cmd)
        End Using
    End Function

    ''' <summary>
    ''' Returns the warehouse's branch. It throws when the warehouse does not exist, naming its role
    ''' (origin or destination), or when it has no branch, naming the warehouse. Transfers need both
    ''' branches to draw folios and to tell local destinations from remote ones.
    ''' </summary>
    Private Function ObtenerSucursalAlmacen(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                            almacenId As Integer, etiqueta As String) As Integer
        Using cmd As New NpgsqlCommand("SELECT sucursal_id, nombre FROM cat_almacenes WHERE id=@id", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@id", almacenId)
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then Throw New InvalidOperationException("Almacen de " & etiqueta & " no encontrado.")
                If dr.IsDBNull(0) Then Throw New InvalidOperationException("El almacen '" & dr.GetString(1) & "' no tiene sucursal asignada. Configurala en Catalogos -> Almacenes antes de hacer traspasos.")
                Return dr.GetInt32(0)
            End Using
        End Using
    End Function

    ' Almacenes destino para un traspaso: solo los activos que tienen sucursal. El primero de cada
    ' sucursal aparece hasta arriba.
    Public Function AlmacenesDestinoTraspaso(Optional sucursalId As Integer = 0) As DataTable
        ' Lists active warehouses that have a branch; sucursalId 0 lists every branch. Within
        ' equal orden, the boolean sort puts false first, so the lowest-id active warehouse of
        ' each branch comes before its siblings, which then follow by name.
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter("
SELECT a.id, a.nombre, a.codigo FROM cat_almacenes a
 WHERE a.activo = true
   AND (@s = 0 OR a.sucursal_id = @s)
   AND a.sucursal_id IS NOT NULL
 ORDER BY a.orden, (a.id <> (SELECT MIN(p.id) FROM cat_almacenes p WHERE p.activo = true AND p.sucursal_id = a.sucursal_id)), a.nombre", cn)
                da.SelectCommand.Parameters.AddWithValue("@s", sucursalId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ' Traspaso de UN articulo entre almacenes cualesquiera, dentro o entre sucursales.
    ' Es una baja normal (SALIDA_TRASPASO) mas una alta normal (ENTRADA_TRASPASO): cada pata entra
    ' al kardex valuada a su costo, ligadas por sus documentos.
    Public Function RegistrarTraspasoAlmacen(articuloId As Integer, almacenOrigenId As Integer,
                                             almacenDestinoId As Integer, cantidad As Decimal,
                                             usuarioId As Integer, concepto As String,
                                             Optional enKg As Boolean = False,
                                             Optional unidadId As Integer? = Nothing) As Long
        ' Wraps one article in a one-line list and delegates, so a single-article transfer gets
        ' the same validation, documents and kardex rows as a multi-line one. It returns the exit
        ' document's id.
        Return RegistrarTraspasoAlmacenLineas(almacenOrigenId, almacenDestinoId, usuarioId, concepto,
            New List(Of LineaTraspasoAlmacenDTO) From {New LineaTraspasoAlmacenDTO With {
                .ArticuloId = articuloId, .Cantidad = cantidad, .EnKg = enKg, .UnidadId = unidadId}})
    End Function

    ' Traspaso de VARIOS articulos en un solo par de documentos (IS0501 sale, IE0501 entra).
    Public Function RegistrarTraspasoAlmacenLineas(almacenOrigenId As Integer, almacenDestinoId As Integer,
                                                   usuarioId As Integer, concepto As String,
                                                   lineas As List(Of LineaTraspasoAlmacenDTO)) As Long
        ' These input checks run before a connection is opened: a transfer from a warehouse to
        ' itself, an empty list and any non-positive quantity are refused without touching the
        ' database.
        If almacenOrigenId = almacenDestinoId Then Throw New ArgumentException("El almacen de origen y destino no pueden ser el mismo.")
        If lineas Is Nothing OrElse lineas.Count = 0 Then Throw New InvalidOperationException("El traspaso no tiene renglones.")
        For Each ln In lineas
            If ln.Cantidad <= 0 Then Throw New ArgumentException("La cantidad debe ser mayor a cero.")
        Next
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    ' La cantidad de cada renglon se lleva a unidad base: se captura en kg, en su unidad alterna o en la base.
                    Dim baseUnids As New List(Of Decimal)
                    ' Every line is converted to base units in a first pass, before any document
                    ' or stock is written. baseUnids is kept in the same order as lineas and is
                    ' read back by index in the second pass.
                    For Each ln As LineaTraspasoAlmacenDTO In lineas
                        If ln.EnKg Then
                            Dim factorKg = PresentacionesPos.ObtenerFactor(cn, tx, ln.ArticuloId)
                            ' Capturing in kg needs a declared weight per unit. A missing factor
                            ' or a factor of 1 is refused; otherwise the kg amount is converted
                            ' through PresentacionesPos.DeCantidadPeso.
                            If Not factorKg.HasValue OrElse factorKg.Value = 1D Then
                                Throw New InvalidOperationException("Este articulo no declara su peso por unidad: capturalo en su unidad.")
                            End If
                            baseUnids.Add(PresentacionesPos.DeCantidadPeso(cn, tx, ln.ArticuloId, ln.Cantidad))
                        ElseIf ln.UnidadId.HasValue Then
                            Dim factor = ObtenerFactorConversionParaUnidad(cn, tx, ln.ArticuloId, ln.UnidadId)
                            ' El factor 1 se devuelve para cualquier unidad: solo la base o la alterna son validas.
                            If factor = 1D Then
                                Dim base As Boolean
                                Using cmdUB As New NpgsqlCommand("SELECT unidad_base_id = @u FROM cat_articulos WHERE id=@a", cn)
                                    cmdUB.Transaction = tx
                                    cmdUB.Parameters.AddWithValue("@u", ln.UnidadId.Value)
                                    cmdUB.Parameters.AddWithValue("@a", ln.ArticuloId)
                                    Dim obj = cmdUB.ExecuteScalar()
                                    base = obj IsNot Nothing AndAlso Not IsDBNull(obj) AndAlso Convert.ToBoolean(obj)
                                End Using
                                If Not base Then Throw New InvalidOperationException("Ese articulo no se maneja en esa unidad: capturalo en su unidad base o en su unidad alterna.")
                            End If
                            baseUnids.Add(ln.Cantidad * factor)
                        Else
                            ' A line with no unit that is not in kg is already in base units.
                            baseUnids.Add(ln.Cantidad)
                        End If
                    Next

                    ' Both branch lookups fail fast on a missing warehouse or one without a
                    ' branch, before any folio is drawn.
                    Dim sucOrigen = ObtenerSucursalAlmacen(cn, tx, almacenOrigenId, "origen")
                    Dim sucDestino = ObtenerSucursalAlmacen(cn, tx, almacenDestinoId, "destino")

                    ' Si el destino pertenece a un sitio remoto, la entrada no se hace aqui: viaja como orden
                    ' de traslado y se da de alta del otro lado. La salida del origen se queda aqui.
                    Dim sitioRemoto As OrdenesRemotasPos.SitioDueno = If(sucOrigen <> sucDestino,
                        OrdenesRemotasPos.SitioRemotoDeAlmacen(cn, tx, almacenDestinoId), Nothing)
                    ' The remote order is built for every transfer but is only filled and queued
                    ' when sitioRemoto is set. A remote site is looked up only when the two
                    ' branches differ, so a transfer within one branch is always local.
                    Dim orden As New OrdenInventarioRemotaDTO With {
                        .Tipo = "TRASPASO", .AlmacenId = almacenDestinoId,
                        .Observaciones = "Envio directo" & If(String.IsNullOrWhiteSpace(concepto), "", ". " & concepto)}

                    ' The default currency is stored on both documents.
                    Dim monedaId = CajaPos.ObtenerMonedaPredeterminadaId(cn, tx)
                    ' Exit and entry documents use the fixed transfer types IS0501 and IE0501,
                    ' which CancelarMovimiento and ObtenerMisMovimientos also recognize by code.
                    Dim tipoSal As Integer = DocumentosPos.ObtenerTipoDocumentoId(cn, "IS0501", tx)
                    Dim tipoEnt As Integer = DocumentosPos.ObtenerTipoDocumentoId(cn, "IE0501", tx)

                    ' Each document takes the next folio for its own branch, type and warehouse.
                    ' The entry folio is drawn only for a local destination; otherwise folioEnt
                    ' stays empty.
                    Dim folioSal = DocumentosPos.ObtenerSiguienteFolioPorAlmacen(cn, tx, sucOrigen, tipoSal, almacenOrigenId)
                    ' A sitio remoto el documento entrante no nace: viaja como orden de traslado.
                    Dim folioEnt As (String, Long) = If(sitioRemoto IsNot Nothing, Nothing,
                        DocumentosPos.ObtenerSiguienteFolioPorAlmacen(cn, tx, sucDestino, tipoEnt, almacenDestinoId))

                    Dim docSalId As Long
                    ' The exit document is created already LIQUIDADO and without totals. Its id
                    ' links the kardex rows, the entry document and any remote order.
                    Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, almacen_id, folio, serie, usuario_id, moneda_id, estatus, observaciones) VALUES (@tipo, @suc, @alm, @folio, @serie, @usr, @mon, 'LIQUIDADO', @obs)", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@tipo", tipoSal)
                        cmd.Parameters.AddWithValue("@suc", sucOrigen)
                        cmd.Parameters.AddWithValue("@alm", almacenOrigenId)
                        cmd.Parameters.AddWithValue("@folio", folioSal.Item2)
                        cmd.Parameters.AddWithValue("@serie", folioSal.Item1)
                        cmd.Parameters.AddWithValue("@usr", usuarioId)
                        cmd.Parameters.AddWithValue("@mon", monedaId)
                        cmd.Parameters.AddWithValue("@obs", If(Not String.IsNullOrWhiteSpace(concepto), CObj(concepto), DBNull.Value))
                        cmd.ExecuteNonQuery()
                        docSalId = CompatibilidadPg.LastInsertedId(cmd)
                    End Using

                    Dim docEntId As Long
                    If sitioRemoto Is Nothing Then
                        ' The entry document points at the exit through documento_referencia_id,
                        ' and the UPDATE after it points the exit back at the entry, so either leg
                        ' finds the other. CancelarTraspasoAlmacen relies on this link to load
                        ' both legs.
                        Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, almacen_id, folio, serie, usuario_id, moneda_id, estatus, observaciones, documento_referencia_id) VALUES (@tipo, @suc, @alm, @folio, @serie, @usr, @mon, 'LIQUIDADO', @obs, @ref)", cn)
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@tipo", tipoEnt)
                            cmd.Parameters.AddWithValue("@suc", sucDestino)
                            cmd.Parameters.AddWithValue("@alm", almacenDestinoId)
                            cmd.Parameters.AddWithValue("@folio", folioEnt.Item2)
                            cmd.Parameters.AddWithValue("@serie", folioEnt.Item1)
                            cmd.Parameters.AddWithValue("@usr", usuarioId)
                            cmd.Parameters.AddWithValue("@mon", monedaId)
                            cmd.Parameters.AddWithValue("@obs", If(Not String.IsNullOrWhiteSpace(concepto), CObj(concepto), DBNull.Value))
                            cmd.Parameters.AddWithValue("@ref", docSalId)
                            cmd.ExecuteNonQuery()
                            docEntId = CompatibilidadPg.LastInsertedId(cmd)
                        End Using
                        Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET documento_referencia_id=@ref WHERE id=@id", cn)
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@ref", docEntId)
                            cmd.Parameters.AddWithValue("@id", docSalId)
                            cmd.ExecuteNonQuery()
                        End Using
                    End If

                    ' Lines are processed in list order; the index i pairs each line with its base
                    ' quantity from the first pass.
                    For i = 0 To lineas.Count - 1
                        Dim ln As LineaTraspasoAlmacenDTO = lineas(i)
                        Dim unidadBase = baseUnids(i)

                        ' Kg lines are stored without a unit or an original quantity, because kg
                        ' is not one of the article's units. Unit lines keep the captured quantity
                        ' for the kardex.
                        Dim uid = If(ln.EnKg, CType(Nothing, Integer?), ln.UnidadId)
                        Dim cantOrig = If(uid.HasValue, CType(ln.Cantidad, Decimal?), Nothing)
                        ' The exit always runs in the origin with the physical-count check on and
                        ' negatives not forced. Insufficient stock throws and rolls back the whole
                        ' transfer.
                        RegistrarSalida(cn, tx, ln.ArticuloId, almacenOrigenId, unidadBase, "SALIDA_TRASPASO",
                                        docSalId, almacenDestinoId, concepto, usuarioId, uid, cantOrig,
                                        False, Nothing, False)
                        Dim costoU As Decimal
                        ' The exit does not change costs, so this is the article's last cost
                        ' before the transfer, and it values the destination entry or the remote
                        ' order line. A local entry then re-averages the article's single
                        ' costo_promedio with this cost and sets costo_ultimo to the same value.
                        Using cmd As New NpgsqlCommand("SELECT costo_ultimo FROM cat_articulos WHERE id=@art", cn)
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@art", ln.ArticuloId)
                            costoU = Convert.ToDecimal(cmd.ExecuteScalar())
                        End Using
                        ' A local destination gets a normal entry tied to the entry document, with
                        ' the origin as counterpart. A remote one only gets a line on the order.
                        If sitioRemoto Is Nothing Then
                            RegistrarEntrada(cn, tx, ln.ArticuloId, almacenDestinoId, unidadBase, costoU,
                                             "ENTRADA_TRASPASO", docEntId, almacenOrigenId, concepto, usuarioId, uid,
                                             cantOrig, False, Nothing)
                        Else
                            ' Lo que salio del origen es lo que viaja: una linea por articulo, cantidad
                            ' en unidad base y costo = el ultimo costo del articulo.
                            Dim codArt As String
                            ' The command receives the transaction through its constructor. The
                            ' article code goes onto the order line next to its id, with the
                            ' quantity already in base units.
                            Using cmd As New NpgsqlCommand("SELECT codigo FROM cat_articulos WHERE id=@art", cn, tx)
                                cmd.Parameters.AddWithValue("@art", ln.ArticuloId)
                                codArt = Convert.ToString(cmd.ExecuteScalar())
                            End Using
                            orden.Lineas.Add(New LineaOrdenRemotaDTO With {
                                .ArticuloId = ln.ArticuloId, .Codigo = codArt, .Cantidad = unidadBase, .CostoUnitario = costoU})
                        End If
                    Next

                    ' The order is queued inside the same transaction and tied to the exit
                    ' document, so it exists only if the exit commits.
                    If sitioRemoto IsNot Nothing Then
                        OrdenesRemotasPos.Encolar(cn, tx, sitioRemoto, orden,
                            "Envio directo: " & orden.Lineas.Count & " renglon(es) para " & sitioRemoto.Almacen,
                            usuarioId, docSalId)
                    End If

                    tx.Commit()
                    ' The remote site is woken only after the commit, so the signal never precedes
                    ' the data it announces.
                    If sitioRemoto IsNot Nothing Then SincronizacionPos.DespertarSitio(sitioRemoto.Id)

                    ' The log entry is written after the commit, outside the transaction, keyed by
                    ' the exit document.
                    Bitacora.RegistrarBitacora("TRASPASO_ALMACEN", "movimientos_inventario", CObj(docSalId),
                        lineas.Count & " renglon(es) almacen " & almacenOrigenId & " -> " & almacenDestinoId)
                    Return docSalId
                Catch
                    ' Any failure, including one raised inside a nested RegistrarSalida or
                    ' RegistrarEntrada, rolls back every document, stock change, kardex row and
                    ' queued order, then rethrows the original exception.
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ' Motor generico de movimiento interno de inventario: genera UN documento liquidado y por cada
    ' renglon hace el alta o la baja segun la naturaleza del tipo elegido (CARGO alta, ABONO baja).
    ' La cantidad de cada renglon llega a su unidad base antes de registrar el movimiento.
    Public Function RegistrarMovimiento(tipoDocumentoCodigo As String, sucursalId As Integer, almacenId As Integer,
                                        usuarioId As Integer, lineas As List(Of LineaMovimientoInventarioDTO),
                                        observaciones As String, Optional costoYaNeto As Boolean = False,
                                        Optional ordenRemotaUid As String = Nothing,
                                        Optional intentoId As String = Nothing) As Long
        ' An empty movement is refused before any connection is opened.
        If lineas Is Nothing OrElse lineas.Count = 0 Then Throw New InvalidOperationException("El movimiento no tiene renglones.")

        ' intento_id: si el mismo envio se reintenta, el segundo intento no crea un documento nuevo:
        ' reencuentra el mismo.
        Dim intentoGuid As String = Nothing
        Dim gIntento As Guid
        ' The attempt id is used only when it parses as a GUID. Formatting the parsed value again
        ' gives one canonical text, so the same GUID written with different case or braces still
        ' matches the stored value. Anything else, Nothing included, disables the retry lookup.
        If Guid.TryParse(If(intentoId, ""), gIntento) Then intentoGuid = gIntento.ToString()

        Using cn = Conexion.ObtenerConexion()
            cn.Open()

            ' This lookup runs before the transaction. If a document was already saved with this
            ' attempt id, its id is returned and nothing else is written.
            If intentoGuid IsNot Nothing Then
                Using cmdReenc As New NpgsqlCommand("SELECT id FROM ven_documentos WHERE intento_id=@i", cn)
                    cmdReenc.Parameters.AddWithValue("@i", intentoGuid)
                    Dim objReenc = cmdReenc.ExecuteScalar()
                    If objReenc IsNot Nothing AndAlso Not IsDBNull(objReenc) Then
                        Return Convert.ToInt64(objReenc)
                    End If
                End Using
            End If

            ' Everything from drawing the folio to writing the final totals happens in this
            ' transaction.
            Using tx = cn.BeginTransaction()
                Try
                    Dim tipoId As Integer = DocumentosPos.ObtenerTipoDocumentoId(cn, tipoDocumentoCodigo, tx)
                    Dim naturaleza As String
                    ' The document type's naturaleza decides the whole path: CARGO lines are
                    ' entries, and anything else is handled as an exit.
                    Using cmd As New NpgsqlCommand("SELECT naturaleza FROM ven_tipos_documento WHERE id=@id", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", tipoId)
                        naturaleza = cmd.ExecuteScalar().ToString()
                    End Using
                    ' esCargo is fixed for the whole document, so all of its lines move stock in
                    ' the same direction.
                    Dim esCargo As Boolean = (naturaleza = "CARGO")

                    Dim folio = DocumentosPos.ObtenerSiguienteFolioPorAlmacen(cn, tx, sucursalId, tipoId, almacenId)
                    Dim monedaId As Integer = CajaPos.ObtenerMonedaPredeterminadaId(cn, tx)
                    ' This first total is the raw sum of quantity times captured cost; at the end
                    ' it is overwritten with the net and taxed totals accumulated per line.
                    ' Example: 2 at 10 and 1 at 5 store 25 until then.
                    Dim total As Decimal = lineas.Sum(Function(l) l.Cantidad * l.CostoUnitario)
                    Dim subtotalDoc As Decimal = 0D, totalDoc As Decimal = 0D

                    Dim docId As Long
                    ' The header is inserted already LIQUIDADO with saldo 0, carries the retry id
                    ' and the remote order uid when present, and starts with subtotal and total
                    ' both equal to the provisional figure.
                    Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, almacen_id, folio, serie, usuario_id, moneda_id, subtotal, total, saldo, estatus, observaciones, orden_remota_uid, intento_id) VALUES (@tipo, @suc, @alm, @folio, @serie, @usr, @mon, @tot, @tot, 0, 'LIQUIDADO', @obs, @orden, @intento)", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.Add(New NpgsqlParameter("@intento", NpgsqlTypes.NpgsqlDbType.Char) With {.Value = If(intentoGuid IsNot Nothing, CObj(intentoGuid), DBNull.Value)})
                        cmd.Parameters.Add(New NpgsqlParameter("@orden", NpgsqlTypes.NpgsqlDbType.Varchar) With {.Value = If(Not String.IsNullOrWhiteSpace(ordenRemotaUid), CObj(ordenRemotaUid), DBNull.Value)})
                        cmd.Parameters.AddWithValue("@tipo", tipoId)
                        cmd.Parameters.AddWithValue("@suc", sucursalId)
                        cmd.Parameters.AddWithValue("@alm", almacenId)
                        cmd.Parameters.AddWithValue("@folio", folio.Item2)
                        cmd.Parameters.AddWithValue("@serie", folio.Item1)
                        cmd.Parameters.AddWithValue("@usr", usuarioId)
                        cmd.Parameters.AddWithValue("@mon", monedaId)
                        cmd.Parameters.AddWithValue("@tot", total)
                        cmd.Parameters.AddWithValue("@obs", If(Not String.IsNullOrWhiteSpace(observaciones), CObj(observaciones), DBNull.Value))
                        cmd.ExecuteNonQuery()
                        docId = CompatibilidadPg.LastInsertedId(cmd)
                    End Using

                    Dim ren As Integer = 0
                    For Each l In lineas
                        ' renglon numbers the lines from 1 in list order.
                        ren += 1

                        Dim codigoArt As String, descripcionArt As String
                        ' Los ids de impuesto del articulo, uno por casilla.
                        Dim impuestoIds(4) As Integer?
                        ' A missing article stops the movement. The five tax ids fill impuestoIds
                        ' in slot order, with NULL becoming Nothing.
                        Using cmd As New NpgsqlCommand("SELECT codigo, descripcion, impuesto_id, impuesto2_id, impuesto3_id, impuesto4_id, impuesto5_id FROM cat_articulos WHERE id=@a", cn)
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@a", l.ArticuloId)
                            Using dr = cmd.ExecuteReader()
                                If Not dr.Read() Then Throw New InvalidOperationException("Articulo no encontrado: " & l.ArticuloId)
                                codigoArt = dr.GetString(0)
                                descripcionArt = dr.GetString(1)
                                impuestoIds(0) = If(dr.IsDBNull(2), CType(Nothing, Integer?), dr.GetInt32(2))
                                impuestoIds(1) = If(dr.IsDBNull(3), CType(Nothing, Integer?), dr.GetInt32(3))
                                impuestoIds(2) = If(dr.IsDBNull(4), CType(Nothing, Integer?), dr.GetInt32(4))
                                impuestoIds(3) = If(dr.IsDBNull(5), CType(Nothing, Integer?), dr.GetInt32(5))
                                impuestoIds(4) = If(dr.IsDBNull(6), CType(Nothing, Integer?), dr.GetInt32(6))
                            End Using
                        End Using

                        ' costoYaNeto: el costo capturado ya es neto y el renglon no calcula impuestos.
                        ' En otro CARGO se calculan los impuestos de la linea y el total lleva el neto mas impuestos.
                        Dim costoU As Decimal = l.CostoUnitario
                        Dim netoLinea As Decimal
                        Dim casillasImp As ImpuestosPos.ImpuestoCasillaDTO() = Nothing
                        Dim totalLinea As Decimal
                        ' There are three ways to value a line. CARGO with costoYaNeto: the net is
                        ' quantity times cost, with no taxes. Other CARGO: taxes are computed on
                        ' quantity times cost, the branch takes netoLinea as it stands after that
                        ' call, the unit cost becomes net divided by quantity, and the line total
                        ' adds the taxes. Not CARGO: the line is valued at the article's current
                        ' average cost instead of the captured one.
                        If esCargo AndAlso costoYaNeto Then
                            netoLinea = l.Cantidad * l.CostoUnitario
                            totalLinea = netoLinea
                        ElseIf esCargo Then
                            Dim subtotalLinea As Decimal = l.Cantidad * l.CostoUnitario
                            casillasImp = ImpuestosPos.CalcularImpuestosLinea(cn, tx, impuestoIds, subtotalLinea, netoLinea, False, 1D)
                            ' A zero quantity would divide by zero, so it gives a unit cost of 0.
                            costoU = If(l.Cantidad = 0D, 0D, netoLinea / l.Cantidad)
                            totalLinea = netoLinea + ImpuestosPos.SumaImpuestos(casillasImp)
                        Else
                            ' Abono: el costo unitario es el costo promedio del articulo.
                            Using cmd As New NpgsqlCommand("SELECT costo_promedio FROM cat_articulos WHERE id=@a", cn)
                                cmd.Transaction = tx
                                cmd.Parameters.AddWithValue("@a", l.ArticuloId)
                                costoU = Convert.ToDecimal(cmd.ExecuteScalar())
                            End Using
                            netoLinea = l.Cantidad * costoU
                            totalLinea = netoLinea
                        End If

                        ' Running sums for the header: the subtotal collects the nets, and the
                        ' total collects the nets plus taxes.
                        subtotalDoc += netoLinea
                        totalDoc += totalLinea
                        ' The factor from the line's unit to the base unit is stored on the detail
                        ' row, and CancelarMovimiento later converts back with that frozen value.
                        ' Example: 2 boxes of 12 store factor 12 and cantidad_equivalente_real 24.
                        Dim factorUnidad As Decimal = ObtenerFactorConversionParaUnidad(cn, tx, l.ArticuloId, l.UnidadId)
                        Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos_detalle (documento_id, renglon, articulo_id, codigo_articulo, descripcion_articulo, almacen_id, cantidad, unidad_id, factor_conversion, cantidad_equivalente_real, precio_unitario, importe_neto, total_linea, costo_unitario, impuesto_id, impuesto_importe, impuesto_tasa, impuesto2_id, impuesto2_importe, impuesto2_tasa, impuesto3_id, impuesto3_importe, impuesto3_tasa, impuesto4_id, impuesto4_importe, impuesto4_tasa, impuesto5_id, impuesto5_importe, impuesto5_tasa)
VALUES (@doc,@ren,@art,@cod,@desc,@alm,@cant,@uni,@fac,@cbase,@precio,@neto,@total,@costo,@iid,@iimp,@itasa,@i2id,@i2imp,@i2tasa,@i3id,@i3imp,@i3tasa,@i4id,@i4imp,@i4tasa,@i5id,@i5imp,@i5tasa)", cn)
                            cmd.Transaction = tx
                            ' A non-positive unit id is stored as NULL, the same as a missing one.
                            cmd.Parameters.Add(New NpgsqlParameter("@uni", NpgsqlTypes.NpgsqlDbType.Integer) With {.Value = If(l.UnidadId.HasValue AndAlso l.UnidadId.Value > 0, CObj(l.UnidadId.Value), DBNull.Value)})
                            cmd.Parameters.AddWithValue("@fac", factorUnidad)
                            cmd.Parameters.AddWithValue("@cbase", l.Cantidad * factorUnidad)
                            cmd.Parameters.AddWithValue("@doc", docId)
                            cmd.Parameters.AddWithValue("@ren", ren)
                            cmd.Parameters.AddWithValue("@art", l.ArticuloId)
                            cmd.Parameters.AddWithValue("@cod", codigoArt)
                            ' A description captured on the line overrides the catalog
                            ' description.
                            cmd.Parameters.AddWithValue("@desc", If(Not String.IsNullOrWhiteSpace(l.Descripcion), l.Descripcion, descripcionArt))
                            cmd.Parameters.AddWithValue("@alm", almacenId)
                            cmd.Parameters.AddWithValue("@cant", l.Cantidad)
                            cmd.Parameters.AddWithValue("@precio", costoU)
                            cmd.Parameters.AddWithValue("@neto", netoLinea)
                            cmd.Parameters.AddWithValue("@total", totalLinea)
                            cmd.Parameters.AddWithValue("@costo", costoU)
                            ' Fills the five tax slots. The first slot's parameter names have no
                            ' suffix; the others use 2 to 5. Slots stay empty on non-CARGO lines
                            ' and on net-cost CARGO lines: a NULL id, a 0 amount and a NULL rate.
                            For idx = 0 To 4
                                Dim suf = If(idx = 0, "", (idx + 1).ToString())
                                Dim cas = If(esCargo AndAlso casillasImp IsNot Nothing, casillasImp(idx), Nothing)
                                cmd.Parameters.AddWithValue("@i" & suf & "id", If(cas IsNot Nothing AndAlso cas.ImpuestoId.HasValue, CObj(cas.ImpuestoId.Value), DBNull.Value))
                                cmd.Parameters.AddWithValue("@i" & suf & "imp", If(cas IsNot Nothing, cas.Importe, 0D))
                                cmd.Parameters.AddWithValue("@i" & suf & "tasa", If(cas Is Nothing OrElse Not cas.Tasa.HasValue, CObj(DBNull.Value), cas.Tasa.Value))
                            Next
                            cmd.ExecuteNonQuery()
                        End Using

                        If esCargo Then
                            ' Al kardex entra el costo neto, por unidad base.
                            Dim factorEnt As Decimal = ObtenerFactorConversionParaUnidad(cn, tx, l.ArticuloId, l.UnidadId)
                            ' The kardex receives the base quantity and a cost per base unit: 2
                            ' boxes of 12 with a net unit cost of 120 enter as 24 units at 10
                            ' each. The captured unit and quantity are kept alongside, and the
                            ' line description becomes the concept.
                            RegistrarEntrada(cn, tx, l.ArticuloId, almacenId, l.Cantidad * factorEnt,
                                             If(factorEnt > 0, costoU / factorEnt, costoU), tipoDocumentoCodigo,
                                             docId, Nothing, l.Descripcion, usuarioId, l.UnidadId, l.Cantidad,
                                             False, Nothing)
                        Else
                            ' Un articulo con receta se produce antes de dar la salida.
                            Dim factorSalida As Decimal = ObtenerFactorConversionParaUnidad(cn, tx, l.ArticuloId, l.UnidadId)
                            ' Production is asked to cover the base quantity before the exit.
                            ' RegistrarSalida then discharges it as usual and refuses if stock is
                            ' still short.
                            ProduccionPos.AsegurarExistenciaProduciendo(cn, tx, l.ArticuloId, almacenId, l.Cantidad * factorSalida, usuarioId, docId)
                            RegistrarSalida(cn, tx, l.ArticuloId, almacenId, l.Cantidad * factorSalida, tipoDocumentoCodigo,
                                            docId, Nothing, l.Descripcion, usuarioId, l.UnidadId, l.Cantidad,
                                            False, Nothing, False)
                        End If
                    Next

                    ' The final header totals replace the provisional ones, using the per-line
                    ' values computed above.
                    Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET subtotal=@sub, total=@tot WHERE id=@id", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@sub", subtotalDoc)
                        cmd.Parameters.AddWithValue("@tot", totalDoc)
                        cmd.Parameters.AddWithValue("@id", docId)
                        cmd.ExecuteNonQuery()
                    End Using
                    tx.Commit()
                    Bitacora.RegistrarBitacora("MOVIMIENTO_INVENTARIO", "documentos", CObj(docId), tipoDocumentoCodigo & " " & lineas.Count & " renglones")
                    Return docId
                Catch
                    ' Rolls back the header, detail lines, stock and kardex writes, then rethrows.
                    tx.Rollback() : Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Clears tiny leftover quantities for articles whose base unit is KG, GR, LT or L. Any
    ''' non-zero stock whose absolute value is below umbral is cleared, with an exit when positive
    ''' or an entry when negative, each in its own transaction. Returns how many articles were
    ''' adjusted and how many failed and were skipped.
    ''' </summary>
    Public Function LimpiarResiduosInsignificantes(umbral As Decimal, usuarioId As Integer) As (Ajustados As Integer, Omitidos As Integer)
        Dim candidatos As New List(Of (Articulo As Integer, Almacen As Integer, Existencia As Decimal, Codigo As String))
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' All candidates are read and the connection closed before any adjustment, so each
            ' adjustment can open its own connection and transaction.
            Using cmd As New NpgsqlCommand("
                SELECT e.articulo_id, e.almacen_id, e.existencia, a.codigo
                FROM cat_existencias_articulo e
                INNER JOIN cat_articulos a ON a.id = e.articulo_id
                INNER JOIN cat_unidades_medida u ON u.id = a.unidad_base_id
                WHERE u.codigo IN ('KG','GR','LT','L') AND ABS(e.existencia) > 0 AND ABS(e.existencia) < @umbral", cn)
                cmd.Parameters.AddWithValue("@umbral", umbral)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        candidatos.Add((dr.GetInt32(0), dr.GetInt32(1), dr.GetDecimal(2), dr.GetString(3)))
                    End While
                End Using
            End Using
        End Using

        ' Every kardex row of the run stores the same concept text, with the threshold formatted
        ' to at most four decimals.
        Dim concepto As String = "Limpieza administrativa unica: residuo de importacion menor a " & umbral.ToString("0.####") & " (sin movimientos previos en kardex, ver auditoria 2026-07-21)"
        Dim ajustados As Integer = 0
        Dim omitidos As Integer = 0

        ' Cada articulo se ajusta en su propia transaccion: si falla (p.ej. el almacen tiene un
        ' inventario fisico abierto que bloquea movimientos) se omite y se sigue con el resto.
        For Each c In candidatos
            ' A fresh connection and transaction per article means a failure on one article does
            ' not affect the next.
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                Using tx = cn.BeginTransaction()
                    Try
                        ' Positive residue: an exit of exactly the residue brings the stock to 0
                        ' at average cost. Example: 0.0004 with umbral 0.001 leaves 0.
                        If c.Existencia > 0 Then
                            RegistrarSalida(cn, tx, c.Articulo, c.Almacen, c.Existencia, "AJUSTE_LIMPIEZA_RESIDUO",
                                            Nothing, Nothing, concepto, usuarioId, Nothing, Nothing, False, Nothing, False)
                        Else
                            ' Negative residue: an entry of its absolute value brings the stock
                            ' back to 0. Since the stock before the entry is negative,
                            ' RegistrarEntrada sets the average to the entry cost, so passing the
                            ' current average keeps it unchanged. costo_ultimo would become that
                            ' average too, so its old value is read here and written back
                            ' afterwards.
                            Dim costoPromRes As Decimal = 0D
                            Dim costoUltRes As Object = DBNull.Value
                            Using cmdC As New NpgsqlCommand("SELECT costo_promedio, costo_ultimo FROM cat_articulos WHERE id=@a", cn, tx)
                                cmdC.Parameters.AddWithValue("@a", c.Articulo)
                                Using dr = cmdC.ExecuteReader()
                                    If dr.Read() Then
                                        costoPromRes = If(dr.IsDBNull(0), 0D, dr.GetDecimal(0))
                                        costoUltRes = dr.GetValue(1)
                                    End If
                                End Using
                            End Using
                            RegistrarEntrada(cn, tx, c.Articulo, c.Almacen, Math.Abs(c.Existencia), costoPromRes,
                                             "AJUSTE_LIMPIEZA_RESIDUO", Nothing, Nothing, concepto, usuarioId, Nothing, Nothing, False, Nothing)
                            Using cmdU As New NpgsqlCommand("UPDATE cat_articulos SET costo_ultimo=@ult WHERE id=@a", cn, tx)
                                cmdU.Parameters.AddWithValue("@ult", costoUltRes)
                                cmdU.Parameters.AddWithValue("@a", c.Articulo)
                                cmdU.ExecuteNonQuery()
                            End Using
                        End If
                        tx.Commit()
                        ajustados += 1
                    Catch
                        tx.Rollback()
                        omitidos += 1
                    End Try
                End Using
            End Using
        Next

        ' A summary is logged only when at least one article was adjusted.
        If ajustados > 0 Then
            Bitacora.RegistrarBitacora("LIMPIEZA_RESIDUOS_INVENTARIO", "cat_existencias_articulo", Nothing,
                                       CStr(ajustados) & " articulo(s) ajustados a 0 (residuo < " & umbral.ToString("0.####") & ", sin historial previo en kardex)" & If(omitidos > 0, "; " & omitidos & " omitidos (ej. inventario fisico abierto en su almacen)", ""))
        End If
        Return (ajustados, omitidos)
    End Function

    ' Cancela un movimiento APLICADO: registra su contraparte exacta (lo que entro, sale; lo que salio,
    ' entra) y conserva ambos documentos -original y cancelacion- vinculados con documento_referencia_id.
    Public Function CancelarMovimiento(documentoId As Long, usuarioId As Integer, motivo As String) As Long
        ' Returns the id of the new cancellation document. Everything below runs in one
        ' transaction: the original is validated and locked, a mirror document is created, each
        ' detail line is reversed in stock and in the line it referenced, linked reservations are
        ' released, and the original is marked CANCELADO.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    Dim tipoId As Integer, sucursalId As Integer, almacenId As Integer, total As Decimal
                    Dim estatus As String, naturaleza As String, afectaInventario As Boolean, serieOriginal As String, codigoTipo As String
                    ' FOR UPDATE OF d locks only the document row, so two cancellations of the
                    ' same document run one after the other and the second one sees CANCELADO. A
                    ' NULL warehouse is read as 0.
                    Using cmd As New NpgsqlCommand("SELECT d.tipo_documento_id, d.sucursal_id, COALESCE(d.almacen_id,0), d.total, d.estatus, t.naturaleza, t.afecta_inventario, d.serie, t.codigo FROM ven_documentos d INNER JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id WHERE d.id=@id FOR UPDATE OF d", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", documentoId)
                        Using dr = cmd.ExecuteReader()
                            If Not dr.Read() Then Throw New InvalidOperationException("Documento no encontrado.")
                            tipoId = dr.GetInt32(0) : sucursalId = dr.GetInt32(1) : almacenId = dr.GetInt32(2) : total = dr.GetDecimal(3)
                            estatus = dr.GetString(4) : naturaleza = dr.GetString(5) : afectaInventario = Convert.ToBoolean(dr.GetValue(6))
                            serieOriginal = dr.GetString(7) : codigoTipo = dr.GetString(8)
                        End Using
                    End Using
                    If estatus = "CANCELADO" Then Throw New InvalidOperationException("El movimiento ya estaba cancelado.")
                    ' Un traspaso no se cancela por aqui: se revierte entero, las dos patas juntas.
                    If codigoTipo = "IS0501" OrElse codigoTipo = "IE0501" Then
                        ' Rolling back here releases the row lock before delegating.
                        ' CancelarTraspasoAlmacen works through its own connection and transaction
                        ' and locks the same row, so holding the lock here would leave that call
                        ' waiting on this one.
                        tx.Rollback()
                        Return CancelarTraspasoAlmacen(documentoId, usuarioId, motivo)
                    End If
                    ' Una merma registrada es perdida consumada: se compensa con una entrada, no se cancela.
                    If MovimientosPorOmisionPos.CodigosMerma(cn).Contains(codigoTipo, StringComparer.OrdinalIgnoreCase) Then
                        Throw New InvalidOperationException("Una salida por merma no se puede cancelar: queda como registro de la perdida. Si se capturo de mas, registra una entrada de inventario que la compense, indicando el motivo.")
                    End If
                    ' The checks run in this order: already cancelled, transfer, shrinkage type,
                    ' then types that do not affect inventory. Only after all of them are
                    ' dependent documents looked for.
                    If Not afectaInventario Then Throw New InvalidOperationException("Este tipo de documento no afecta inventario, no hay nada que cancelar aqui.")
                    Dim esCargo As Boolean = (naturaleza = "CARGO")
                    ' No se cancela un documento del que dependen otros documentos vivos.
                    MotorDocumentosPos.ExigirSinDependientesVivos(cn, tx, documentoId)
                    ' Any quantity already referenced by later documents blocks the cancellation,
                    ' even a partial amount.
                    Using cmd As New NpgsqlCommand("SELECT COALESCE(SUM(cantidad_referenciada),0) FROM ven_documentos_detalle WHERE documento_id=@id", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", documentoId)
                        If Convert.ToDecimal(cmd.ExecuteScalar()) > 0 Then Throw New InvalidOperationException("Este documento ya fue consumido (parcial o totalmente) por un documento posterior -- cancela primero ese documento.")
                    End Using
                    Dim monedaId As Integer = CajaPos.ObtenerMonedaPredeterminadaId(cn, tx)
                    ' The cancellation reuses the original's type, branch, warehouse and series,
                    ' takes the next folio in that series, stores the negated total and points
                    ' back at the original.
                    Dim folio = DocumentosPos.ObtenerSiguienteFolio(cn, tx, sucursalId, tipoId, serieOriginal)
                    Dim docCancId As Long
                    Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, almacen_id, folio, serie, usuario_id, moneda_id, total, saldo, estatus, observaciones, documento_referencia_id) VALUES (@tipo, @suc, @alm, @folio, @serie, @usr, @mon, @tot, 0, 'LIQUIDADO', @obs, @ref)", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@tipo", tipoId)
                        cmd.Parameters.AddWithValue("@suc", sucursalId)
                        cmd.Parameters.AddWithValue("@alm", almacenId)
                        cmd.Parameters.AddWithValue("@serie", serieOriginal)
                        cmd.Parameters.AddWithValue("@folio", folio)
                        cmd.Parameters.AddWithValue("@usr", usuarioId)
                        cmd.Parameters.AddWithValue("@mon", monedaId)
                        cmd.Parameters.AddWithValue("@tot", -total)
                        cmd.Parameters.AddWithValue("@obs", TextoPos.RecortarConPrefijo("Cancelacion. Motivo: ", motivo, 200))
                        cmd.Parameters.AddWithValue("@ref", documentoId)
                        cmd.ExecuteNonQuery()
                        docCancId = CompatibilidadPg.LastInsertedId(cmd)
                    End Using
                    ' The detail lines are collected into a list and the reader is closed before
                    ' reversing them, because the same connection must run further commands for
                    ' each line. A line with no warehouse inherits the document's.
                    Using cmd As New NpgsqlCommand("SELECT articulo_id, almacen_id, cantidad, detalle_referencia_id, unidad_id, factor_conversion FROM ven_documentos_detalle WHERE documento_id=@id", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", documentoId)
                        Dim detalles As New List(Of (articuloId As Integer, almacenId As Integer, cantidad As Decimal, detalleReferenciaId As Long?, unidadId As Integer?, factorConversion As Decimal?))
                        Using dr = cmd.ExecuteReader()
                            While dr.Read()
                                detalles.Add((dr.GetInt32(0), If(dr.IsDBNull(1), almacenId, dr.GetInt32(1)), dr.GetDecimal(2), If(dr.IsDBNull(3), CType(Nothing, Long?), dr.GetInt64(3)), If(dr.IsDBNull(4), CType(Nothing, Integer?), dr.GetInt32(4)), If(dr.IsDBNull(5), CType(Nothing, Decimal?), dr.GetDecimal(5))))
                            End While
                        End Using
                        For Each d In detalles
                            ' Each line is converted with its own frozen factor when it has one: 2
                            ' boxes frozen at 12 reverse 24 units even if the catalog factor has
                            ' changed since.
                            Dim cantBase As Decimal = ConvertirACantidadBaseHistorico(cn, tx, d.articuloId, d.cantidad, d.unidadId, d.factorConversion)
                            ' Lo que entro con el CARGO sale; lo que salio con el ABONO vuelve a entrar al ultimo costo.
                            If esCargo Then
                                ' A CARGO added stock, so its reversal is an exit, which fails if
                                ' that stock was already used. An ABONO removed stock, so its
                                ' reversal is an entry at the article's last cost. Reversal rows
                                ' carry no unit because their quantities are already in base
                                ' units.
                                RegistrarSalida(cn, tx, d.articuloId, d.almacenId, cantBase, "CANCELACION",
                                                docCancId, Nothing, TextoPos.RecortarConPrefijo("Cancelacion: ", motivo, 200), usuarioId,
                                                Nothing, Nothing, False, Nothing, False)
                            Else
                                Dim costoU As Decimal
                                Using cmd2 As New NpgsqlCommand("SELECT costo_ultimo FROM cat_articulos WHERE id=@a", cn)
                                    cmd2.Transaction = tx
                                    cmd2.Parameters.AddWithValue("@a", d.articuloId)
                                    costoU = Convert.ToDecimal(cmd2.ExecuteScalar())
                                End Using
                                RegistrarEntrada(cn, tx, d.articuloId, d.almacenId, cantBase, costoU,
                                                "CANCELACION", docCancId, Nothing, TextoPos.RecortarConPrefijo("Cancelacion: ", motivo, 200), usuarioId,
                                                Nothing, Nothing, False, Nothing)
                            End If
                            ' When the line had consumed quantity from an earlier document's line,
                            ' that consumption is given back in the earlier line's own unit: 24
                            ' base units against a referenced line frozen at 6 return 4.
                            If d.detalleReferenciaId.HasValue Then
                                Dim unidId As Integer?
                                Dim factId As Decimal? = Nothing
                                Using cmd2 As New NpgsqlCommand("SELECT unidad_id, factor_conversion FROM ven_documentos_detalle WHERE id=@id", cn)
                                    cmd2.Transaction = tx
                                    cmd2.Parameters.AddWithValue("@id", d.detalleReferenciaId.Value)
                                    Using dr2 = cmd2.ExecuteReader()
                                        If dr2.Read() Then
                                            unidId = If(dr2.IsDBNull(0), CType(Nothing, Integer?), dr2.GetInt32(0))
                                            factId = If(dr2.IsDBNull(1), CType(Nothing, Decimal?), dr2.GetDecimal(1))
                                        End If
                                    End Using
                                End Using
                                Dim cantRef As Decimal = ConvertirDesdeCantidadBaseHistorico(cn, tx, d.articuloId, cantBase, unidId, factId)
                                MotorDocumentosPos.ReversarReferenciaLinea(cn, tx, d.detalleReferenciaId.Value, cantRef)
                            End If
                        Next
                    End Using
                    ' Si el documento cancelado traia apartados ligados, se liberan.
                    MotorDocumentosPos.LiberarApartadosDeDocumento(cn, tx, documentoId)
                    ' The original is marked CANCELADO only after every reversal has succeeded;
                    ' the cancellation document itself stays LIQUIDADO.
                    Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET estatus='CANCELADO' WHERE id=@id", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", documentoId)
                        cmd.ExecuteNonQuery()
                    End Using
                    tx.Commit()
                    ' Logged after the commit with the raw reason, while the stored observations
                    ' go through TextoPos.RecortarConPrefijo.
                    Bitacora.RegistrarBitacora("CANCELAR_MOVIMIENTO", "documentos", CObj(documentoId), "Motivo: " & motivo)
                    Return docCancId
                Catch
                    tx.Rollback() : Throw
                End Try
            End Using
        End Using
    End Function

    ' Tipos de documento de la naturaleza dada (CARGO o ABONO) entre los del genero INVENTARIO,
    ' limitados a los modulos disponibles.
    Public Function ObtenerTiposMovimientoInventario(naturaleza As String) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The available module codes are sent as an array. A type with no module is always
            ' listed; otherwise its module must be among them.
            Dim modulos = LicenciaPos.ModulosDisponibles(cn).ToArray()
            Using da As New NpgsqlDataAdapter("
SELECT t.id, t.codigo, t.nombre
  FROM ven_tipos_documento t
 WHERE t.genero='INVENTARIO' AND t.naturaleza=@nat AND t.activo=true
   AND (t.modulo_codigo IS NULL OR t.modulo_codigo = ANY(@mods))
 ORDER BY t.nombre", cn)
                da.SelectCommand.Parameters.AddWithValue("@nat", naturaleza)
                da.SelectCommand.Parameters.AddWithValue("@mods", modulos)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ' Documentos de inventario: tipo/folio/almacen + usuario y total.
    Public Function ObtenerDocumentosInventario(almacenId As Integer?, desde As Date, hasta As Date, Optional estatus As String = Nothing) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Only INVENTARIO-genre documents are listed. The range covers whole days, from desde
            ' at midnight through hasta at 23:59:59, so a document at 18:00 on the hasta day is
            ' included.
            Dim sql = "SELECT d.id, t.nombre tipo, d.folio, d.fecha, a.nombre almacen, COALESCE(ud.nombre,'') usuario, d.total, d.estatus, d.observaciones FROM ven_documentos d INNER JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id LEFT JOIN sis_usuarios ud ON ud.id=d.usuario_id LEFT JOIN cat_almacenes a ON a.id=d.almacen_id LEFT JOIN sis_sucursales sa ON sa.id=a.sucursal_id WHERE t.genero='INVENTARIO' AND d.fecha BETWEEN @d1 AND @d2"
            ' Each optional filter adds its condition here and its parameter further down, in
            ' matching pairs.
            If almacenId.HasValue Then sql &= " AND d.almacen_id=@alm"
            If Not String.IsNullOrWhiteSpace(estatus) Then sql &= " AND d.estatus=@est"
            ' The session's warehouse and company filters are appended as SQL fragments. The
            ' company filter reads the branch of the document's warehouse, which is joined only
            ' for that purpose.
            sql &= Sesion.FragmentoFiltroAlmacenes("d.almacen_id")
            sql &= Sesion.FragmentoFiltroEmpresa("sa.empresa_id", True)
            sql &= " ORDER BY d.fecha DESC, d.id DESC"
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@d1", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@d2", hasta.Date.AddDays(1).AddSeconds(-1))
                If almacenId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@alm", almacenId.Value)
                If Not String.IsNullOrWhiteSpace(estatus) Then da.SelectCommand.Parameters.AddWithValue("@est", estatus)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    Public Function ObtenerDetalleDocumentoInventario(documentoId As Long) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' cantidad_base multiplies by the stored factor, treating NULL or 0 as 1, and rounds
            ' to 4 decimals. neto_por_unidad_base divides the net, or the line total when the net
            ' is NULL, by that base quantity, and is NULL when the quantity is 0. Example: 2 boxes
            ' at factor 12 with a net of 240 give 24 and 10. The unit shown falls back to the
            ' article's base unit.
            Using da As New NpgsqlDataAdapter("SELECT dd.renglon, dd.codigo_articulo, dd.descripcion_articulo, dd.cantidad, COALESCE(u.codigo,'') unidad, dd.costo_unitario, dd.total_linea, " &
                                              "       round(dd.cantidad * COALESCE(NULLIF(dd.factor_conversion,0),1), 4) cantidad_base, COALESCE(ub.codigo,'') unidad_base, " &
                                              "       round(COALESCE(dd.importe_neto, dd.total_linea) / NULLIF(dd.cantidad * COALESCE(NULLIF(dd.factor_conversion,0),1), 0), 4) neto_por_unidad_base " &
                                              "FROM ven_documentos_detalle dd " &
                                              "LEFT JOIN cat_articulos a ON a.id = dd.articulo_id " &
                                              "LEFT JOIN cat_unidades_medida u ON u.id = COALESCE(dd.unidad_id, a.unidad_base_id) " &
                                              "LEFT JOIN cat_unidades_medida ub ON ub.id = a.unidad_base_id " &
                                              "WHERE dd.documento_id=@id ORDER BY dd.renglon", cn)
                da.SelectCommand.Parameters.AddWithValue("@id", documentoId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ' Lo que el usuario registro -compras, producciones e inventario- en un rango. No aparecen las
    ' ventas. Un traspaso propio aparece una sola vez, como salida con su destino.
    Public Function ObtenerMisMovimientos(usuarioId As Integer, desde As Date, hasta As Date) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Lists purchase, production and inventory documents created by the user. A transfer
            ' exit is relabelled and shows 'origin -> destination' by following its reference to
            ' the entry document. The entry row is dropped when the exit it references belongs to
            ' the same user, so the transfer appears once; an entry whose exit someone else made
            ' still appears.
            Dim sql = "SELECT d.id, CASE WHEN t.codigo=@sal THEN 'Traspaso entre almacenes' ELSE t.nombre END tipo, d.folio, d.fecha,        CASE WHEN t.codigo=@sal AND ad.nombre IS NOT NULL THEN a.nombre || ' -> ' || ad.nombre ELSE a.nombre END almacen, d.total, d.estatus, d.observaciones FROM ven_documentos d INNER JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id LEFT JOIN cat_almacenes a ON a.id=d.almacen_id LEFT JOIN ven_documentos de ON de.id=d.documento_referencia_id AND t.codigo=@sal LEFT JOIN cat_almacenes ad ON ad.id=de.almacen_id WHERE t.genero IN ('INVENTARIO','COMPRA','PRODUCCION') AND d.usuario_id=@u AND d.fecha BETWEEN @d1 AND @d2 AND NOT (t.codigo=@ent AND EXISTS (SELECT 1 FROM ven_documentos s INNER JOIN ven_tipos_documento ts ON ts.id=s.tipo_documento_id                                    WHERE s.id=d.documento_referencia_id AND ts.codigo=@sal AND s.usuario_id=d.usuario_id)) ORDER BY d.fecha DESC, d.id DESC"
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@u", usuarioId)
                da.SelectCommand.Parameters.AddWithValue("@sal", "IS0501")
                da.SelectCommand.Parameters.AddWithValue("@ent", "IE0501")
                da.SelectCommand.Parameters.AddWithValue("@d1", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@d2", hasta.Date.AddDays(1).AddSeconds(-1))
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ' Un movimiento propio se cancela dando motivo; las compras van por su propia cancelacion.
    Public Function CancelarMiMovimiento(usuarioId As Integer, documentoId As Long, motivo As String) As Long
        ' The reason must have at least five characters after trimming, and the trimmed text is
        ' what both cancellation routes receive.
        If String.IsNullOrWhiteSpace(motivo) OrElse motivo.Trim().Length < 5 Then
            Throw New InvalidOperationException("Escribe el motivo de la cancelacion (al menos 5 letras).")
        End If
        Dim genero As String
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Filtering by usuario_id makes someone else's document indistinguishable from a
            ' missing one.
            Using cmd As New NpgsqlCommand("SELECT t.genero FROM ven_documentos d INNER JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id WHERE d.id=@id AND d.usuario_id=@u", cn)
                cmd.Parameters.AddWithValue("@id", documentoId)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                Dim obj = cmd.ExecuteScalar()
                If obj Is Nothing OrElse IsDBNull(obj) Then Throw New InvalidOperationException("Ese movimiento no es tuyo o no existe.")
                genero = Convert.ToString(obj)
            End Using
            ' Purchases skip the permission check here; any other genre needs at least one of the
            ' three inventory permissions.
            If genero <> "COMPRA" AndAlso
               Not Sesion.UsuarioTienePermiso(cn, usuarioId, "invMovimiento") AndAlso
               Not Sesion.UsuarioTienePermiso(cn, usuarioId, "invTraspasoAlmacen") AndAlso
               Not Sesion.UsuarioTienePermiso(cn, usuarioId, "invMermaInversa") Then
                Throw New InvalidOperationException("No tienes permiso para cancelar movimientos de inventario.")
            End If
        End Using
        ' Las compras van por CancelarCompra, que tambien revierte sus costos.
        If genero = "COMPRA" Then Return ComprasPos.CancelarCompra(documentoId, usuarioId, motivo.Trim())
        Return CancelarMovimiento(documentoId, usuarioId, motivo.Trim())
    End Function

    ' Revierte un traspaso entero atendiendo las DOS patas en una sola transaccion.
    Public Function CancelarTraspasoAlmacen(documentoId As Long, usuarioId As Integer, motivo As String) As Long
        ' Cancels whichever leg is given; both transfer documents are reached because each
        ' references the other. Returns the exit document's id, or the first id found when no exit
        ' is among them.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    Dim ids As New List(Of Long)
                    Dim idSalida As Long
                    ' Loads the given document and the one it references, ordered by id and
                    ' locked. A transfer to a remote site has only its exit document, with no
                    ' reference, so a single row comes back. Any leg already cancelled aborts the
                    ' whole cancellation.
                    Using cmd As New NpgsqlCommand("SELECT d.id, d.estatus, t.codigo, d.documento_referencia_id FROM ven_documentos d INNER JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id WHERE d.id=@id OR d.id=(SELECT documento_referencia_id FROM ven_documentos WHERE id=@id) ORDER BY d.id FOR UPDATE OF d", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", documentoId)
                        Using dr = cmd.ExecuteReader()
                            While dr.Read()
                                If dr.GetString(1) = "CANCELADO" Then Throw New InvalidOperationException("El traspaso ya estaba cancelado.")
                                ids.Add(dr.GetInt64(0))
                                If dr.GetString(2) = "IS0501" Then idSalida = dr.GetInt64(0)
                            End While
                        End Using
                    End Using
                    ' No rows means the given id does not exist.
                    If ids.Count = 0 Then Throw New InvalidOperationException("Documento no encontrado.")
                    ' Dependientes del traspaso COMPLETO, no solo del documento seleccionado.
                    For Each idDoc In ids
                        ' Every leg is checked for live dependents, not only the one the user
                        ' picked.
                        MotorDocumentosPos.ExigirSinDependientesVivos(cn, tx, idDoc)
                    Next

                    Dim movs As New List(Of (Doc As Long, Articulo As Integer, Almacen As Integer,
                                             Cantidad As Decimal, Naturaleza As String, ContraparteId As Integer?, Codigo As String))
                    ' Only the transfer movements of these documents are reversed, in kardex
                    ' order, and the article code is kept for error messages.
                    Using cmd As New NpgsqlCommand("SELECT m.documento_id, m.articulo_id, m.almacen_id, m.cantidad, m.naturaleza, m.almacen_contraparte_id, a.codigo FROM inv_movimientos_inventario m INNER JOIN cat_articulos a ON a.id=m.articulo_id WHERE m.documento_id = ANY(@ids) AND m.tipo_movimiento IN ('SALIDA_TRASPASO','ENTRADA_TRASPASO') ORDER BY m.id", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@ids", ids.ToArray())
                        Using dr = cmd.ExecuteReader()
                            While dr.Read()
                                movs.Add((dr.GetInt64(0), dr.GetInt32(1), dr.GetInt32(2), dr.GetDecimal(3),
                                          dr.GetString(4), If(dr.IsDBNull(5), CType(Nothing, Integer?), dr.GetInt32(5)),
                                          dr.GetString(6)))
                            End While
                        End Using
                    End Using
                    ' A transfer whose documents have no transfer movements cannot be reversed and
                    ' is refused.
                    If movs.Count = 0 Then Throw New InvalidOperationException("Este traspaso no tiene movimientos de existencia que revertir.")

                    Dim motivoTxt = TextoPos.RecortarConPrefijo("Cancelacion de traspaso: ", motivo, 200)

                    ' Destino: lo que entro vuelve a salir; si ya no esta, el traspaso no se puede cancelar.
                    For Each m In movs.Where(Function(x) x.Naturaleza = "ENTRADA")
                        ' Destination entries are reversed first. An exit that fails for lack of
                        ' stock is rethrown with the article code and a hint, and the outer
                        ' handler then rolls back everything.
                        Try
                            RegistrarSalida(cn, tx, m.Articulo, m.Almacen, m.Cantidad, "CANCELACION", m.Doc, m.ContraparteId, motivoTxt, usuarioId,
                                            Nothing, Nothing, False, Nothing, False)
                        Catch ex As InvalidOperationException
                            Throw New InvalidOperationException("No se puede cancelar el traspaso: " & ex.Message & " (articulo " & m.Codigo & ", ya salio del almacen destino; regresalo o cancela primero lo que lo uso).")
                        End Try
                    Next
                    ' Origen: lo que salio vuelve a entrar al ultimo costo del articulo.
                    For Each m In movs.Where(Function(x) x.Naturaleza <> "ENTRADA")
                        ' Origin exits come back as entries valued at the article's current last
                        ' cost. Each reversal row stays tied to the original leg's document and
                        ' counterpart warehouse.
                        Dim costoU As Decimal
                        Using cmd As New NpgsqlCommand("SELECT costo_ultimo FROM cat_articulos WHERE id=@a", cn)
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@a", m.Articulo)
                            costoU = Convert.ToDecimal(cmd.ExecuteScalar())
                        End Using
                        RegistrarEntrada(cn, tx, m.Articulo, m.Almacen, m.Cantidad, costoU,
                                         "CANCELACION", m.Doc, m.ContraparteId, motivoTxt, usuarioId,
                                         Nothing, Nothing, False, Nothing)
                    Next

                    ' Both legs become CANCELADO. The reason is appended to the existing
                    ' observations after ' | ', or stands alone when they are NULL, and the whole
                    ' text is cut to 250 characters.
                    Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET estatus='CANCELADO', observaciones=LEFT(COALESCE(observaciones || ' | ', '') || @obs, 250) WHERE id = ANY(@ids)", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@ids", ids.ToArray())
                        cmd.Parameters.AddWithValue("@obs", TextoPos.RecortarConPrefijo("CANCELADO: ", motivo, 200))
                        cmd.ExecuteNonQuery()
                    End Using
                    tx.Commit()
                    Bitacora.RegistrarBitacora("CANCELAR_TRASPASO_ALMACEN", "documentos",
                        CObj(If(idSalida <> 0, idSalida, ids(0))), "Motivo: " & motivo)
                    Return If(idSalida <> 0, idSalida, ids(0))
                Catch
                    tx.Rollback() : Throw
                End Try
            End Using
        End Using
    End Function

    ' Detalle de un movimiento propio: si el documento tiene renglones se usan esos; si no, se arma
    ' desde los movimientos del kardex con la cantidad capturada y su igual en base.
    Public Function ObtenerDetalleMiMovimiento(usuarioId As Integer, documentoId As Long) As DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Someone else's document or a missing one returns an empty table with no columns
            ' rather than an error.
            Using cmd As New NpgsqlCommand("SELECT count(*) FROM ven_documentos WHERE id=@id AND usuario_id=@u", cn)
                cmd.Parameters.AddWithValue("@id", documentoId)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                If Convert.ToInt64(cmd.ExecuteScalar()) = 0 Then Return New DataTable
            End Using
        End Using
        ' Document lines are preferred. Transfer documents get no detail lines, so for them the
        ' second query rebuilds rows from inv_movimientos_inventario.
        Dim det = ObtenerDetalleDocumentoInventario(documentoId)
        If det.Rows.Count > 0 Then Return det
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Rows are numbered in kardex order. The captured quantity and unit are shown when
            ' stored, otherwise the base ones. equivale_kg is filled, rounded to 2 decimals, only
            ' when the article's presentacion_factor is not 1, with NULL counting as 1.
            Using da As New NpgsqlDataAdapter("SELECT row_number() OVER (ORDER BY m.id) renglon, a.codigo codigo_articulo, a.descripcion descripcion_articulo,        COALESCE(m.cantidad_unidad_original, m.cantidad) cantidad, COALESCE(uc.codigo, ub.codigo, '') unidad, m.cantidad cantidad_base, COALESCE(ub.codigo,'') unidad_base,        CASE WHEN COALESCE(a.presentacion_factor,1) <> 1 THEN round(m.cantidad * a.presentacion_factor, 2) END equivale_kg, m.naturaleza, m.concepto FROM inv_movimientos_inventario m JOIN cat_articulos a ON a.id = m.articulo_id LEFT JOIN cat_unidades_medida ub ON ub.id = a.unidad_base_id LEFT JOIN cat_unidades_medida uc ON uc.id = m.unidad_id WHERE m.documento_id=@id ORDER BY m.id", cn)
                da.SelectCommand.Parameters.AddWithValue("@id", documentoId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Movements of one article in a date range, optionally in one warehouse, restricted by the
    ''' session's warehouse and company filters and sorted oldest first.
    ''' </summary>
    Public Function ObtenerKardex(articuloId As Integer, almacenId As Integer?, desde As Date, hasta As Date) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' existencia_anterior is rebuilt from the stored posterior: an ENTRADA of 5 leaving 15
            ' had 10 before, and a SALIDA of 3 leaving 7 also had 10. unidad_capturada joins the
            ' original quantity and unit code, and is blank when none was stored.
            Dim sql = "SELECT m.id, m.fecha, m.tipo_movimiento, m.naturaleza, a.nombre almacen, COALESCE(ac.nombre,'') almacen_contraparte, m.cantidad, CASE WHEN m.cantidad_unidad_original IS NOT NULL THEN CONCAT(m.cantidad_unidad_original,' ',COALESCE(u.codigo,'')) ELSE '' END unidad_capturada, m.costo_unitario, CASE WHEN m.naturaleza='ENTRADA' THEN m.existencia_posterior - m.cantidad ELSE m.existencia_posterior + m.cantidad END existencia_anterior, m.existencia_posterior, m.concepto, COALESCE(um.nombre,'') usuario FROM inv_movimientos_inventario m INNER JOIN cat_almacenes a ON a.id=m.almacen_id LEFT JOIN sis_usuarios um ON um.id=m.usuario_id LEFT JOIN sis_sucursales sa ON sa.id=a.sucursal_id LEFT JOIN cat_almacenes ac ON ac.id=m.almacen_contraparte_id LEFT JOIN cat_unidades_medida u ON u.id=m.unidad_id WHERE m.articulo_id=@art AND m.fecha BETWEEN @d1 AND @d2"
            If almacenId.HasValue Then sql &= " AND m.almacen_id=@alm"
            sql &= Sesion.FragmentoFiltroAlmacenes("m.almacen_id")
            sql &= Sesion.FragmentoFiltroEmpresa("sa.empresa_id", True)
            sql &= " ORDER BY m.fecha, m.id"
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@art", articuloId)
                da.SelectCommand.Parameters.AddWithValue("@d1", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@d2", hasta.Date.AddDays(1).AddSeconds(-1))
                If almacenId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@alm", almacenId.Value)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ' Diagnostico en consola -solo lectura- del estado de las existencias: por almacen, cuantas filas
    ' tienen stock, que articulos no tienen ninguna fila, y los almacenes y usuarios con su sucursal.
    Public Sub ImprimirExistenciasStatus()
        ' Console-only diagnostic that only reads counts and lists, collects them in a
        ' StringBuilder and prints them in one write at the end.
        Dim sb As New StringBuilder
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            sb.AppendLine("cat_articulos activos: " & Convert.ToInt32(New NpgsqlCommand("SELECT COUNT(*) FROM cat_articulos WHERE activo=true", cn).ExecuteScalar()))
            sb.AppendLine("cat_existencias_articulo (filas totales): " & Convert.ToInt32(New NpgsqlCommand("SELECT COUNT(*) FROM cat_existencias_articulo", cn).ExecuteScalar()))
            sb.AppendLine()

            ' Todos los almacenes activos aparecen aunque no tengan una sola fila de existencias.
            Dim sqlPorAlm As String = "SELECT a.id almacen_id, a.nombre, a.codigo,
       COUNT(e.articulo_id) filas_existencia,
       SUM(CASE WHEN (e.existencia - e.apartado) > 0 THEN 1 ELSE 0 END) con_stock,
       COALESCE(SUM(e.existencia),0) suma_existencia
FROM cat_almacenes a
LEFT JOIN cat_existencias_articulo e ON e.almacen_id = a.id
WHERE a.activo=true
GROUP BY a.id, a.nombre, a.codigo
ORDER BY a.orden, a.nombre"
            ' COUNT(e.articulo_id) counts only matched rows, so a warehouse with none shows 0. Its
            ' con_stock SUM is NULL in that case, which the reader prints as 0.
            Using cmd As New NpgsqlCommand(sqlPorAlm, cn)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        sb.AppendLine("Almacen " & dr.GetInt32(0) & " (" & dr.GetString(2) & ") " & dr.GetString(1).PadRight(20) & " filas=" & dr.GetInt32(3) & " con_stock>0=" & If(dr.IsDBNull(4), 0, dr.GetInt32(4)) & " suma_existencia=" & dr.GetDecimal(5).ToString("N2"))
                    End While
                End Using
            End Using
            sb.AppendLine()

            sb.AppendLine("Articulos activos SIN ninguna fila de existencia en ningun almacen (nunca se les cargo inventario):")
            ' Services, non-inventory articles and kits are left out of this count.
            Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM cat_articulos a WHERE a.activo=true AND a.tipo_producto NOT IN ('SERVICIO','NO_INVENTARIABLE','KIT') AND NOT EXISTS (SELECT 1 FROM cat_existencias_articulo e WHERE e.articulo_id=a.id)", cn)
                sb.AppendLine("  " & Convert.ToInt32(cmd.ExecuteScalar()))
            End Using
            sb.AppendLine()

            sb.AppendLine("cat_almacenes activos (sucursal_id NULL = generico, gana ultimo en el fallback de VentaForm.vb.CargarAlmacenPredeterminado):")
            Using cmd As New NpgsqlCommand("SELECT id, nombre, codigo, sucursal_id FROM cat_almacenes WHERE activo=true ORDER BY orden, id", cn)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        sb.AppendLine("  Almacen " & dr.GetInt32(0) & " '" & dr.GetString(1) & "' (" & dr.GetString(2) & ") sucursal_id=" & If(dr.IsDBNull(3), "NULL", dr.GetInt32(3).ToString))
                    End While
                End Using
            End Using
            sb.AppendLine()

            sb.AppendLine("sis_usuarios y su sucursal asignada (VentaForm.vb elige el almacen por Sesion.SucursalPrincipalID = esta columna):")
            Using cmd As New NpgsqlCommand("SELECT u.usuario, u.sucursal_id, s.nombre, u.acceso_todas_sucursales FROM sis_usuarios u LEFT JOIN sis_sucursales s ON s.id=u.sucursal_id WHERE u.activo=true ORDER BY u.usuario", cn)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        ' A NULL branch id prints as NULL, and the all-branches flag adds a note.
                        sb.AppendLine("  " & dr.GetString(0).PadRight(20) & " sucursal_id=" & If(dr.IsDBNull(1), "NULL", dr.GetInt32(1).ToString).PadRight(6) & If(dr.IsDBNull(2), "", dr.GetString(2)) & If(Convert.ToBoolean(dr.GetValue(3)), " (acceso a todas)", ""))
                    End While
                End Using
            End Using
        End Using
        Console.Write(sb.ToString())
    End Sub


    ''' <summary>
    ''' Active warehouses of one branch, labelled 'name (code)'. soloAsignados appends the session's
    ''' warehouse filter on the id column.
    ''' </summary>
    Public Function ObtenerAlmacenesDeSucursalParaCombo(sucursalId As Integer, Optional soloAsignados As Boolean = False) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim sqlAsig = If(soloAsignados, Sesion.FragmentoFiltroAlmacenes("id"), "")
            Using da As New NpgsqlDataAdapter(New NpgsqlCommand("SELECT id, CONCAT(nombre,' (',codigo,')') etiqueta FROM cat_almacenes WHERE activo=true AND sucursal_id=@s" & sqlAsig & " ORDER BY orden, nombre", cn))
                da.SelectCommand.Parameters.AddWithValue("@s", sucursalId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Reads the last cost on its own connection; a missing article or a NULL cost gives 0.
    ''' </summary>
    Public Function ObtenerCostoUltimoArticulo(articuloId As Integer) As Decimal
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT costo_ultimo FROM cat_articulos WHERE id=@a", cn)
                cmd.Parameters.AddWithValue("@a", articuloId)
                Dim obj = cmd.ExecuteScalar()
                Return If(obj Is Nothing OrElse IsDBNull(obj), 0D, Convert.ToDecimal(obj))
            End Using
        End Using
    End Function

    ' Existencia del articulo en cada almacen activo. El LEFT JOIN trae los almacenes aunque aun no
    ' tengan registro del articulo, para que siempre veas donde NO hay nada. Se agrupan por sucursal.
    Public Function ObtenerExistenciaPorAlmacen(articuloId As Integer) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Every column from the stock row is coalesced, so warehouses with no row show zeros
            ' and an empty location; disponible is existencia minus apartado. The session's
            ' warehouse filter is appended to the WHERE.
            Dim sql As String =
                "SELECT COALESCE(s.nombre,'(sin sucursal)') sucursal, al.codigo clave, al.nombre almacen," & vbLf &
                "       COALESCE(e.existencia,0) existencia, COALESCE(e.apartado,0) apartado," & vbLf &
                "       COALESCE(e.existencia,0) - COALESCE(e.apartado,0) disponible," & vbLf &
                "       COALESCE(e.minimo,0) minimo, COALESCE(e.punto_reorden,0) punto_reorden, COALESCE(e.maximo,0) maximo," & vbLf &
                "       COALESCE(e.ubicacion,'') ubicacion" & vbLf &
                "FROM cat_almacenes al" & vbLf &
                "LEFT JOIN sis_sucursales s ON s.id = al.sucursal_id" & vbLf &
                "LEFT JOIN cat_existencias_articulo e ON e.almacen_id = al.id AND e.articulo_id = @art" & vbLf &
                "WHERE al.activo = true" & Sesion.FragmentoFiltroAlmacenes("al.id") & vbLf &
                "ORDER BY sucursal, al.orden, al.nombre"
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@art", articuloId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ' Limites de stock del articulo: una fila por almacen de la sucursal.
    Public Function ObtenerLimitesInventario(articuloId As Integer, sucursalId As Integer) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Only active warehouses of the branch are listed; missing limits show as 0.
            Dim sql = "SELECT a.id almacen_id, a.nombre almacen, COALESCE(e.minimo,0) minimo, COALESCE(e.punto_reorden,0) punto_reorden, COALESCE(e.maximo,0) maximo FROM cat_almacenes a LEFT JOIN cat_existencias_articulo e ON e.almacen_id=a.id AND e.articulo_id=@art WHERE a.sucursal_id=@suc AND a.activo=true ORDER BY a.orden, a.nombre"
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@art", articuloId)
                da.SelectCommand.Parameters.AddWithValue("@suc", sucursalId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Upserts the minimum, reorder point and maximum per warehouse. A new row starts with
    ''' existencia and apartado at 0; an existing row keeps its quantities because the conflict
    ''' branch updates only the limits. Lines are written one by one without a transaction, so an
    ''' error leaves the earlier lines saved.
    ''' </summary>
    Public Sub GuardarLimitesInventario(articuloId As Integer, lineas As List(Of LineaLimiteInventarioInfo))
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using AuditoriaExistenciasPos.Marcar(cn, Nothing, "APP", Nothing)
                For Each ln In lineas
                    Using cmd As New NpgsqlCommand("INSERT INTO cat_existencias_articulo(articulo_id,almacen_id,existencia,apartado,minimo,punto_reorden,maximo) VALUES(@a,@al,0,0,@min,@reo,@max) ON CONFLICT (articulo_id,almacen_id) DO UPDATE SET minimo=@min,punto_reorden=@reo,maximo=@max", cn)
                        cmd.Parameters.AddWithValue("@a", articuloId) : cmd.Parameters.AddWithValue("@al", ln.AlmacenId)
                        cmd.Parameters.AddWithValue("@min", ln.Minimo) : cmd.Parameters.AddWithValue("@reo", ln.PuntoReorden) : cmd.Parameters.AddWithValue("@max", ln.Maximo)
                        cmd.ExecuteNonQuery()
                    End Using
                Next
            End Using
        End Using
    End Sub

    ' Ubicacion fisica del articulo en cada almacen de la sucursal.
    Public Function ObtenerUbicacionesPorSucursal(articuloId As Integer, sucursalId As Integer) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Active warehouses of the branch with their location, blank when there is no row or
            ' no location.
            Dim sql = "SELECT a.id almacen_id, a.nombre almacen, COALESCE(e.ubicacion,'') ubicacion FROM cat_almacenes a LEFT JOIN cat_existencias_articulo e ON e.almacen_id=a.id AND e.articulo_id=@art WHERE a.sucursal_id=@suc AND a.activo=true ORDER BY a.orden, a.nombre"
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@art", articuloId)
                da.SelectCommand.Parameters.AddWithValue("@suc", sucursalId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Upserts only the location, keeping the quantities and limits of existing rows. A blank
    ''' location is stored as NULL and any other is trimmed. As with the limits, each line is saved
    ''' on its own, without a transaction.
    ''' </summary>
    Public Sub GuardarUbicaciones(articuloId As Integer, lineas As List(Of LineaUbicacionInfo))
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using AuditoriaExistenciasPos.Marcar(cn, Nothing, "APP", Nothing)
                For Each ln In lineas
                    Using cmd As New NpgsqlCommand("INSERT INTO cat_existencias_articulo(articulo_id,almacen_id,existencia,apartado,ubicacion) VALUES(@a,@al,0,0,@ubi) ON CONFLICT (articulo_id,almacen_id) DO UPDATE SET ubicacion=@ubi", cn)
                        cmd.Parameters.AddWithValue("@a", articuloId) : cmd.Parameters.AddWithValue("@al", ln.AlmacenId)
                        cmd.Parameters.AddWithValue("@ubi", If(Not String.IsNullOrWhiteSpace(ln.Ubicacion), CObj(ln.Ubicacion.Trim()), CObj(DBNull.Value)))
                        cmd.ExecuteNonQuery()
                    End Using
                Next
            End Using
        End Using
    End Sub

    ' Unidades que acepta el articulo: la base y, si la tiene, la alterna con su factor_conversion.
    Public Function ObtenerUnidadesDeArticulo(articuloId As Integer) As UnidadesArticuloInfo
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The INNER JOIN on the base unit means an article whose base unit is missing returns
            ' no row, and therefore an empty UnidadesArticuloInfo. A missing factor comes back as
            ' 1.
            Using cmd As New NpgsqlCommand("SELECT a.unidad_base_id, ub.codigo, a.unidad_alterna_id, ua.codigo, COALESCE(a.factor_conversion, 1) FROM cat_articulos a
INNER JOIN cat_unidades_medida ub ON ub.id = a.unidad_base_id
LEFT JOIN cat_unidades_medida ua ON ua.id = a.unidad_alterna_id
WHERE a.id=@a", cn)
                cmd.Parameters.AddWithValue("@a", articuloId)
                Using dr = cmd.ExecuteReader()
                    If Not dr.Read() Then Return New UnidadesArticuloInfo
                    Return New UnidadesArticuloInfo With {
                        .UnidadBaseId = dr.GetInt32(0), .UnidadBaseCodigo = dr.GetString(1),
                        .UnidadAlternaId = If(dr.IsDBNull(2), CType(Nothing, Integer?), dr.GetInt32(2)),
                        .UnidadAlternaCodigo = If(dr.IsDBNull(3), Nothing, dr.GetString(3)), .FactorConversion = dr.GetDecimal(4)}
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Picks the lowest-id active warehouse of the branch. Only when the branch has none does it
    ''' fall back to the lowest-id active warehouse without a branch, because false sorts before
    ''' true. Returns Nothing when neither exists.
    ''' </summary>
    Public Function ObtenerAlmacenPredeterminadoDeSucursal(sucursalId As Integer) As Integer?
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT id FROM cat_almacenes WHERE activo=true AND (sucursal_id=@s OR sucursal_id IS NULL) ORDER BY (sucursal_id IS NULL), id LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Dim obj = cmd.ExecuteScalar()
                If obj Is Nothing OrElse IsDBNull(obj) Then Return Nothing
                Return Convert.ToInt32(obj)
            End Using
        End Using
    End Function

End Module
