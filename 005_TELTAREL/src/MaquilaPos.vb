' Runs contract manufacturing ("maquila") against PostgreSQL through Npgsql. A maquilador is a
' supplier tied to its own warehouse of type MAQUILA. Stock moves through that warehouse in four
' ways: envios send materials to it, recepciones consume the declared materials there and enter
' finished product into a store warehouse with costing and an optional supplier payable,
' devoluciones return leftovers, and cancelling a recepcion reverses it. Each write opens one
' connection, reads the maquilador, and then works inside one transaction. There it creates a
' cross-referenced pair of inventory documents, writes header and detail rows, and calls
' InventarioPos, rolling everything back on any exception. The proposal functions and
' ObtenerEnviosPendientes rebuild recipe and shipment balances to pre-fill the consumption grid
' that RegistrarRecepcion later validates.
Imports Npgsql

''' <summary>
''' Every public member opens and disposes its own connection from Conexion.ObtenerConexion. The
''' private helpers instead take the caller's connection and transaction, so their statements join
''' the caller's unit of work.
''' </summary>
Public Module MaquilaPos

#Region "Maquiladores"

    ''' <summary>
    ''' Lista los maquiladores registrados con su proveedor, almacen de maquila y sucursal.
    ''' </summary>
    Public Function ObtenerMaquiladores(Optional incluirInactivos As Boolean = False) As DataTable
        ' The rows come from one SELECT. The inner joins drop any maquilador whose supplier,
        ' warehouse or branch row is missing, while the unit join is LEFT so a missing unit
        ' becomes an empty code. The activo flag comes back as the text 'Si' or 'No', not as a
        ' boolean, so consumers that filter on it must compare strings.
        Dim dt As New DataTable()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim sql As String = "SELECT m.id, m.proveedor_id, p.codigo codigo_proveedor, p.nombre proveedor, " &
                "m.almacen_id, a.codigo codigo_almacen, a.nombre almacen, m.sucursal_id, s.nombre sucursal, " &
                "m.costo_maquila_default, m.unidad_cobro_id, COALESCE(u.codigo,'') unidad_cobro, " &
                "m.aplica_iva, m.impuesto_id, m.tolerancia_variacion_pct, m.observaciones, " &
                "CASE WHEN m.activo=true THEN 'Si' ELSE 'No' END activo " &
                "FROM maq_maquiladores m " &
                "INNER JOIN cat_proveedores p ON p.id = m.proveedor_id " &
                "INNER JOIN cat_almacenes a ON a.id = m.almacen_id " &
                "INNER JOIN sis_sucursales s ON s.id = m.sucursal_id " &
                "LEFT JOIN cat_unidades_medida u ON u.id = m.unidad_cobro_id"
            ' WHERE is the only filter clause, so it is appended without AND and must come before
            ' the ORDER BY added next. With incluirInactivos = True no WHERE is added and every
            ' registered maquilador is listed.
            If Not incluirInactivos Then sql &= " WHERE m.activo=true"
            sql &= " ORDER BY p.nombre"
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Maquiladores activos para poblar combos (valor = id del maquilador).
    ''' </summary>
    Public Function ObtenerMaquiladoresParaCombo() As DataTable
        ' Only active maquiladores are returned, with the id as value and a text built as supplier
        ' name followed by the warehouse name in parentheses. For example, supplier "Norte" with
        ' warehouse "MAQ1" shows as "Norte (MAQ1)".
        Dim dt As New DataTable()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter(
                "SELECT m.id, CONCAT(p.nombre,' (',a.nombre,')') descripcion " &
                "FROM maq_maquiladores m " &
                "INNER JOIN cat_proveedores p ON p.id = m.proveedor_id " &
                "INNER JOIN cat_almacenes a ON a.id = m.almacen_id " &
                "WHERE m.activo=true ORDER BY p.nombre", cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Datos de un maquilador (proveedor, almacen, sucursal, costeo y fiscal) para el envio, la recepcion y la devolucion.
    ''' </summary>
    Public Function ObtenerMaquilador(maquiladorId As Integer) As MaquiladorInfoDTO
        ' This overload opens its own connection and passes a Nothing transaction to the private
        ' overload. The write operations call the private overload directly on their own
        ' connection.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Return ObtenerMaquilador(cn, Nothing, maquiladorId)
        End Using
    End Function

    ''' <summary>
    ''' Reads one maquilador on the given connection and transaction. It throws
    ''' InvalidOperationException when there is no row. Because the supplier and warehouse joins are
    ''' inner, a missing supplier or warehouse row also ends in the "not found" error. TasaIva comes
    ''' from a LEFT JOIN with ABS and COALESCE: a negative stored rate is turned positive, and no
    ''' tax row gives 0.
    ''' </summary>
    Private Function ObtenerMaquilador(cn As NpgsqlConnection, tx As NpgsqlTransaction, maquiladorId As Integer) As MaquiladorInfoDTO
        Using cmd As New NpgsqlCommand(
            "SELECT m.id, m.proveedor_id, p.nombre, m.almacen_id, a.nombre, m.sucursal_id, " &
            "m.costo_maquila_default, m.unidad_cobro_id, m.aplica_iva, m.impuesto_id, m.tolerancia_variacion_pct, " &
            "COALESCE(ABS(i.tasa), 0) tasa " &
            "FROM maq_maquiladores m " &
            "INNER JOIN cat_proveedores p ON p.id = m.proveedor_id " &
            "INNER JOIN cat_almacenes a ON a.id = m.almacen_id " &
            "LEFT JOIN cat_impuestos i ON i.id = m.impuesto_id " &
            "WHERE m.id=@id", cn)
            ' The transaction may be Nothing (public overload or the pre-transaction reads). When
            ' a transaction is present, the command must be enlisted in it or Npgsql rejects the
            ' command.
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@id", maquiladorId)
            Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                If Not rd.Read() Then Throw New InvalidOperationException("Maquilador no encontrado: " & maquiladorId)
                ' Only unidad_cobro_id and impuesto_id are read as nullable Integer? values; every
                ' other column is read as non-null. The reader indexes follow the SELECT column
                ' order, so adding or reordering columns means renumbering them here.
                Return New MaquiladorInfoDTO With {
                    .Id = rd.GetInt32(0),
                    .ProveedorId = rd.GetInt32(1),
                    .ProveedorNombre = rd.GetString(2),
                    .AlmacenId = rd.GetInt32(3),
                    .AlmacenNombre = rd.GetString(4),
                    .SucursalId = rd.GetInt32(5),
                    .CostoMaquilaDefault = rd.GetDecimal(6),
                    .UnidadCobroId = If(rd.IsDBNull(7), CType(Nothing, Integer?), CType(rd.GetInt32(7), Integer?)),
                    .AplicaIva = rd.GetBoolean(8),
                    .ImpuestoId = If(rd.IsDBNull(9), CType(Nothing, Integer?), CType(rd.GetInt32(9), Integer?)),
                    .ToleranciaVariacionPct = rd.GetDecimal(10),
                    .TasaIva = rd.GetDecimal(11)
                }
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Crea o actualiza un maquilador. El almacen de maquila es propio del maquilador:
    ''' debe ser de tipo MAQUILA, sin otro maquilador asignado y, si tiene sucursal,
    ''' prevalece esa sucursal sobre la que capture el usuario.
    ''' Marca el proveedor como maquilador para que salga en la consulta de proveedores.
    ''' </summary>
    Public Function GuardarMaquilador(id As Integer, proveedorId As Integer, almacenId As Integer, sucursalId As Integer,
                                      costoMaquilaDefault As Decimal, unidadCobroId As Integer?, aplicaIva As Boolean,
                                      impuestoId As Integer?, toleranciaVariacionPct As Decimal,
                                      observaciones As String, activo As Boolean) As Integer
        ' The input checks run before any connection is opened. A cost of exactly 0 is accepted.
        ' sucursalId is not checked here because the warehouse may supply it further down.
        If proveedorId <= 0 Then Throw New ArgumentException("Selecciona el proveedor que hace la maquila.")
        If almacenId <= 0 Then Throw New ArgumentException("Selecciona el almacen de maquila del maquilador.")
        If costoMaquilaDefault < 0 Then Throw New ArgumentException("El costo de maquila no puede ser negativo.")

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()

            ' Validacion del almacen de maquila: debe ser de tipo MAQUILA
            Dim tipoAlmacen As String
            Dim almacenSucursal As Integer = 0
            ' COALESCE turns a warehouse with no branch into 0. The branch rule below treats 0 as
            ' "no branch".
            Using cmd As New NpgsqlCommand("SELECT tipo, COALESCE(sucursal_id,0) FROM cat_almacenes WHERE id=@a", cn)
                cmd.Parameters.AddWithValue("@a", almacenId)
                Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                    ' A warehouse id that does not exist stops the save before any duplicate
                    ' checks or writes.
                    If Not rd.Read() Then Throw New InvalidOperationException("Almacen no encontrado: " & almacenId)
                    tipoAlmacen = rd.GetString(0)
                    almacenSucursal = rd.GetInt32(1)
                End Using
            End Using
            ' The comparison is exact and case-sensitive, so only the stored text "MAQUILA"
            ' passes.
            If tipoAlmacen <> "MAQUILA" Then
                Throw New InvalidOperationException("El almacen seleccionado es de tipo " & tipoAlmacen & ". El almacen de un maquilador debe ser de tipo MAQUILA (cambialo en Almacenes).")
            End If
            ' El almacen manda su sucursal; si no tiene ninguna, la del formulario
            If almacenSucursal > 0 Then
                ' The warehouse's branch overrides whatever the form sent. For example, a
                ' warehouse in branch 3 and a form branch of 5 saves 3. A warehouse with branch 0
                ' keeps the form's value, and if that value is also 0 or less the save is refused.
                sucursalId = almacenSucursal
            ElseIf sucursalId <= 0 Then
                Throw New InvalidOperationException("El almacen de maquila no tiene sucursal asignada. Asignasela en Almacenes antes de registrar al maquilador.")
            End If

            ' Validacion: el almacen de maquila no puede estar ligado a otro maquilador
            Using dup As New NpgsqlCommand(
                "SELECT p.nombre FROM maq_maquiladores m INNER JOIN cat_proveedores p ON p.id=m.proveedor_id " &
                "WHERE m.almacen_id=@a AND m.id<>@id", cn)
                ' id<>@id leaves out the maquilador's own row, so an edit can keep its current
                ' warehouse. On an insert id is 0, so every existing row counts as a conflict.
                ' ExecuteScalar returns the first matching supplier name, or Nothing when no row
                ' matches.
                dup.Parameters.AddWithValue("@a", almacenId)
                dup.Parameters.AddWithValue("@id", id)
                Dim dueno = dup.ExecuteScalar()
                If dueno IsNot Nothing AndAlso Not IsDBNull(dueno) Then
                    Throw New InvalidOperationException("Ese almacen de maquila ya es de " & dueno.ToString() & ". Cada maquilador necesita su propio almacen.")
                End If
            End Using

            ' Un proveedor solo puede ser un maquilador
            Using dupProv As New NpgsqlCommand("SELECT id FROM maq_maquiladores WHERE proveedor_id=@p AND id<>@id", cn)
                ' The same self-exclusion applies here: a supplier may appear in only one
                ' maquilador row, and editing that row is still allowed.
                dupProv.Parameters.AddWithValue("@p", proveedorId)
                dupProv.Parameters.AddWithValue("@id", id)
                Dim existe = dupProv.ExecuteScalar()
                If existe IsNot Nothing AndAlso Not IsDBNull(existe) Then
                    Throw New InvalidOperationException("Ese proveedor ya esta registrado como maquilador.")
                End If
            End Using

            ' An id of 0 means insert; any other value updates the row with that id.
            Dim esAlta As Boolean = (id = 0)
            Dim proveedorAnterior As Integer = 0
            Dim sql As String
            If esAlta Then
                sql = "INSERT INTO maq_maquiladores (proveedor_id, almacen_id, sucursal_id, costo_maquila_default, " &
                      "unidad_cobro_id, aplica_iva, impuesto_id, tolerancia_variacion_pct, observaciones, activo) " &
                      "VALUES (@prov,@alm,@suc,@costo,@uni,@iva,@imp,@tol,@obs,@act)"
            Else
                ' The current supplier is read before the UPDATE overwrites it. This lets the old
                ' supplier lose its es_maquilador flag if the maquilador moves to another
                ' supplier.
                Using ant As New NpgsqlCommand("SELECT proveedor_id FROM maq_maquiladores WHERE id=@id", cn)
                    ant.Parameters.AddWithValue("@id", id)
                    Dim v = ant.ExecuteScalar()
                    ' If the id has no row, proveedorAnterior stays 0. In that case the UPDATE
                    ' below affects nothing and no previous supplier is unflagged.
                    If v IsNot Nothing AndAlso Not IsDBNull(v) Then proveedorAnterior = Convert.ToInt32(v)
                End Using
                sql = "UPDATE maq_maquiladores SET proveedor_id=@prov, almacen_id=@alm, sucursal_id=@suc, " &
                      "costo_maquila_default=@costo, unidad_cobro_id=@uni, aplica_iva=@iva, impuesto_id=@imp, " &
                      "tolerancia_variacion_pct=@tol, observaciones=@obs, activo=@act WHERE id=@id"
            End If

            ' One command object serves both statements. @id is added only for updates because the
            ' INSERT text has no @id placeholder.
            Using cmd As New NpgsqlCommand(sql, cn)
                If Not esAlta Then cmd.Parameters.AddWithValue("@id", id)
                cmd.Parameters.AddWithValue("@prov", proveedorId)
                cmd.Parameters.AddWithValue("@alm", almacenId)
                cmd.Parameters.AddWithValue("@suc", sucursalId)
                cmd.Parameters.AddWithValue("@costo", costoMaquilaDefault)
                ' Ids of 0 or below are treated as "not chosen" and stored as NULL. The same rule
                ' applies to the tax id two lines down.
                cmd.Parameters.AddWithValue("@uni", If(unidadCobroId.HasValue AndAlso unidadCobroId.Value > 0, CType(unidadCobroId.Value, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@iva", aplicaIva)
                cmd.Parameters.AddWithValue("@imp", If(impuestoId.HasValue AndAlso impuestoId.Value > 0, CType(impuestoId.Value, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@tol", toleranciaVariacionPct)
                ' Blank observations are stored as NULL; anything else is trimmed first.
                cmd.Parameters.AddWithValue("@obs", If(String.IsNullOrWhiteSpace(observaciones), CType(DBNull.Value, Object), CType(observaciones.Trim(), Object)))
                cmd.Parameters.AddWithValue("@act", activo)
                cmd.ExecuteNonQuery()
                ' For an insert, LastInsertedId reads the key just generated through the same
                ' command. For an update, the caller's id is returned unchanged.
                Dim maquiladorId As Integer = If(esAlta, CInt(CompatibilidadPg.LastInsertedId(cmd)), id)
                ' These statements run on the open connection without a transaction, so each one
                ' takes effect as soon as it executes.
                Bitacora.RegistrarBitacora(If(esAlta, "ALTA_MAQUILADOR", "EDITAR_MAQUILADOR"), "maquiladores", maquiladorId,
                                           "Proveedor " & proveedorId & " almacen " & almacenId)
                ' The supplier's flag follows the activo value just saved. Deactivating a
                ' maquilador therefore also clears es_maquilador on its supplier.
                MarcarProveedorComoMaquilador(cn, proveedorId, activo)
                ' When the supplier changes, for example from 7 to 9, supplier 9 is flagged per
                ' activo and supplier 7 is cleared. Saving without a supplier change leaves only
                ' the first call.
                If proveedorAnterior > 0 AndAlso proveedorAnterior <> proveedorId Then MarcarProveedorComoMaquilador(cn, proveedorAnterior, False)
                Return maquiladorId
            End Using
        End Using
    End Function

    ' Alinea cat_proveedores.es_maquilador con si el proveedor esta registrado como maquilador.
    Private Sub MarcarProveedorComoMaquilador(cn As NpgsqlConnection, proveedorId As Integer, activo As Boolean)
        ' There is no affected-row check, so an unknown supplier id changes nothing and raises no
        ' error.
        Using cmd As New NpgsqlCommand("UPDATE cat_proveedores SET es_maquilador=@v WHERE id=@p", cn)
            cmd.Parameters.AddWithValue("@v", activo)
            cmd.Parameters.AddWithValue("@p", proveedorId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Almacenes tipo MAQUILA activos con su sucursal, para poblar el combo del formulario de maquiladores.
    ''' </summary>
    Public Function ObtenerAlmacenesMaquilaParaCombo() As DataTable
        ' Only active warehouses of type MAQUILA are listed, ordered by their orden column and
        ' then by name. sucursal_id is returned too; it is the branch that GuardarMaquilador
        ' forces when it is above 0.
        Dim dt As New DataTable()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter(
                "SELECT a.id, CONCAT(a.nombre,' (',a.codigo,')') descripcion, a.sucursal_id " &
                "FROM cat_almacenes a WHERE a.tipo='MAQUILA' AND a.activo=true " &
                "ORDER BY a.orden, a.nombre", cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

#End Region

#Region "Propuesta de consumo teorico"

    ''' <summary>
    ''' Propone los insumos que debio consumir la maquila, escalando la receta del
    ''' articulo al total recibido, con lo disponible de cada insumo en el almacen
    ''' de maquila. El usuario ajusta despues lo que el maquilador declare
    ''' realmente (CantidadDeclarada).
    ''' </summary>
    Public Function ProponerConsumo(articuloId As Integer, cantidadRecibida As Decimal, almacenMaquilaId As Integer) As List(Of LineaConsumoMaquilaDTO)
        ' A received quantity of 0 or less returns an empty list without touching the database.
        Dim lista As New List(Of LineaConsumoMaquilaDTO)
        If cantidadRecibida <= 0 Then Return lista
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' When the database has no pro_recetas table in the current schema, there is nothing
            ' to propose and the list comes back empty.
            If Not ExisteTablaRecetas(cn) Then Return lista

            ' Receta activa del articulo
            Dim recetaId As Integer = 0
            Dim rendimiento As Decimal = 0
            ' This takes the first active recipe row returned for the article.
            ' cantidad_rendimiento is the quantity one batch of the recipe yields.
            Using cmd As New NpgsqlCommand("SELECT id, cantidad_rendimiento FROM pro_recetas WHERE articulo_id=@a AND activo=true", cn)
                cmd.Parameters.AddWithValue("@a", articuloId)
                Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                    If rd.Read() Then
                        recetaId = rd.GetInt32(0)
                        rendimiento = rd.GetDecimal(1)
                    End If
                End Using
            End Using
            ' With no active recipe, or a yield of 0 or less, the result is empty; the yield check
            ' also prevents the division below from failing.
            If recetaId = 0 OrElse rendimiento <= 0 Then Return lista
            ' The factor scales one batch to the amount received. For example, a yield of 10 and
            ' 25 received gives a factor of 2.5.
            Dim factor As Decimal = cantidadRecibida / rendimiento

            ' Each recipe quantity is converted to the ingredient's base unit in SQL. The same
            ' unit multiplies by 1, and the alternate unit multiplies by factor_conversion when
            ' that factor is above 0. A recipe unit coded 'Kg' over a non-Kg base with
            ' presentacion_factor other than 1 divides by that factor, and anything else
            ' multiplies by 1. For example, 2 in an alternate unit with factor 12 becomes 24.
            ' Available stock is existencia minus apartado in the maquila warehouse, or 0 when
            ' there is no stock row.
            Using cmd As New NpgsqlCommand(
                "SELECT d.insumo_articulo_id, a.codigo, a.descripcion, COALESCE(a.unidad_base_id, d.unidad_id), " &
                "d.cantidad * (CASE WHEN d.unidad_id = a.unidad_base_id THEN 1::numeric " &
                "WHEN d.unidad_id = a.unidad_alterna_id AND COALESCE(a.factor_conversion,0) > 0 THEN a.factor_conversion " &
                "WHEN u.codigo = 'Kg' AND COALESCE(ub.codigo,'') <> 'Kg' AND COALESCE(a.presentacion_factor,1) <> 1 THEN 1::numeric / a.presentacion_factor " &
                "ELSE 1::numeric END), " &
                "COALESCE(e.existencia,0) - COALESCE(e.apartado,0) disponible, a.costo_promedio " &
                "FROM pro_recetas_detalle d " &
                "INNER JOIN cat_articulos a ON a.id = d.insumo_articulo_id " &
                "LEFT JOIN cat_unidades_medida ub ON ub.id = a.unidad_base_id " &
                "LEFT JOIN cat_unidades_medida u ON u.id = d.unidad_id " &
                "LEFT JOIN cat_existencias_articulo e ON e.articulo_id = d.insumo_articulo_id AND e.almacen_id = @alm " &
                "WHERE d.receta_id = @r ORDER BY d.renglon", cn)
                cmd.Parameters.AddWithValue("@alm", almacenMaquilaId)
                cmd.Parameters.AddWithValue("@r", recetaId)
                Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                    While rd.Read()
                        ' Theoretical consumption is the converted quantity times the factor. For
                        ' example, 24 base units per batch with a factor of 2.5 gives 60.
                        Dim teorica As Decimal = rd.GetDecimal(4) * factor
                        ' Lines keep recipe order (renglon). The unit is the ingredient's base
                        ' unit, falling back to the recipe line's unit when the base is null.
                        lista.Add(New LineaConsumoMaquilaDTO With {
                            .InsumoArticuloId = rd.GetInt32(0),
                            .CodigoInsumo = rd.GetString(1),
                            .DescripcionInsumo = rd.GetString(2),
                            .UnidadId = If(rd.IsDBNull(3), CType(Nothing, Integer?), CType(rd.GetInt32(3), Integer?)),
                            .CantidadTeorica = teorica,
                            .CantidadDeclarada = teorica, ' default: lo que debio ser; el usuario ajusta
                            .CantidadDisponible = rd.GetDecimal(5),
                            .CostoUnitario = rd.GetDecimal(6)
                        })
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>
    ''' Pre-llena el grid de consumo de una recepcion con material que la maquila si
    ''' recibio en envios: por cada renglon enviado de insumos para fabricar
    ''' <paramref name="productoArticuloId"/>, ofrece lo enviado y aun no liquidado.
    ''' Cada renglon se liga al envio (EnvioId/EnvioDetalleId) y al producto
    ''' (ProductoArticuloId) de donde salio el material.
    ''' </summary>
    Public Function ProponerConsumoDeEnvios(maquiladorId As Integer, productoArticuloId As Integer, almacenMaquilaId As Integer) As List(Of LineaConsumoMaquilaDTO)
        Dim lista As New List(Of LineaConsumoMaquilaDTO)
        ' Only pending envio rows whose destination product equals productoArticuloId are offered.
        ' Rows sent without a destination come back as 0 from ObtenerEnviosPendientes, so they
        ' match only when 0 is passed.
        For Each ep In ObtenerEnviosPendientes(maquiladorId, almacenMaquilaId).Where(
            Function(x) x.ArticuloDestinoId = productoArticuloId)
            ' Both quantities start at the pending amount. The envio link fields set here are what
            ' RegistrarRecepcion checks against the envio. Once saved, they make
            ' ObtenerEnviosPendientes count the line against that exact envio row.
            lista.Add(New LineaConsumoMaquilaDTO With {
                .InsumoArticuloId = ep.InsumoArticuloId,
                .CodigoInsumo = ep.CodigoInsumo,
                .DescripcionInsumo = ep.DescripcionInsumo,
                .UnidadId = ep.UnidadId,
                .CantidadTeorica = ep.Pendiente,
                .CantidadDeclarada = ep.Pendiente, ' default: lo que se envio aun no recibido
                .CantidadDisponible = ep.CantidadDisponible,
                .CostoUnitario = ep.CostoUnitario,
                .ProductoArticuloId = productoArticuloId,
                .EnvioDetalleId = ep.EnvioDetalleId,
                .EnvioId = ep.EnvioId
            })
        Next
        Return lista
    End Function

    ''' <summary>
    ''' Material que la maquila recibio en envios de un maquilador y aun no liquida
    ''' contra recepciones ni devoluciones. Por cada renglon de un envio se calcula:
    ''' Enviado = la cantidad enviada; Consumido = lo declarado en recepciones ligadas
    ''' a ese renglon, mas lo recibido sin liga o devuelto, aplicado del envio mas
    ''' viejo al mas nuevo; Pendiente = lo que falta por consumir o devolver.
    ''' </summary>
    Public Function ObtenerEnviosPendientes(maquiladorId As Integer, almacenMaquilaId As Integer) As List(Of EnvioPendienteMaquilaDTO)
        ' Rows are returned only for envio lines that still have something pending, in the same
        ' oldest-first order in which they were liquidated.
        Dim lista As New List(Of EnvioPendienteMaquilaDTO)
        ' This is the pool of consumption that has no envio link, keyed by insumo article. It is
        ' drained from the oldest envio row forward as rows are read.
        Dim yaRecibido As New Dictionary(Of Integer, Decimal) ' insumo -> cantidad ya consumida o devuelta
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Lo recibido sin liga a un envio y lo devuelto, para descontarlo en orden de llegada
            Using cmd As New NpgsqlCommand(
                "SELECT x.insumo, SUM(x.cant) FROM (" &
                "SELECT d.insumo_articulo_id insumo, d.cantidad_declarada cant FROM maq_recepciones_detalle d " &
                "INNER JOIN maq_recepciones r ON r.id = d.recepcion_id " &
                "  WHERE r.maquilador_id = @m AND r.estatus <> 'CANCELADA' AND d.envio_detalle_id IS NULL " &
                "UNION ALL " &
                "SELECT dd.articulo_id, dd.cantidad FROM maq_devoluciones_detalle dd " &
                "INNER JOIN maq_devoluciones dv ON dv.id = dd.devolucion_id " &
                "  WHERE dv.maquilador_id = @m AND dv.estatus <> 'CANCELADA'" &
                ") x GROUP BY x.insumo", cn)
                ' Two kinds of quantity are summed per insumo: declared quantities of
                ' non-cancelled recepcion lines with no envio link, and quantities of
                ' non-cancelled devoluciones. Both count as material that already left the maquila
                ' warehouse. Recepciones and devoluciones are excluded with the text 'CANCELADA'.
                cmd.Parameters.AddWithValue("@m", maquiladorId)
                Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                    While rd.Read()
                        ' GROUP BY yields one row per insumo, so a plain assignment fills the
                        ' dictionary.
                        yaRecibido(rd.GetInt32(0)) = rd.GetDecimal(1)
                    End While
                End Using
            End Using
            ' Renglones de los envios, el mas viejo primero
            Using cmd As New NpgsqlCommand(
                "SELECT ed.id, ed.envio_id, en.fecha, ed.articulo_id, a.codigo, a.descripcion, ed.unidad_id, COALESCE(u.codigo,''), " &
                "ed.cantidad, COALESCE((SELECT SUM(d.cantidad_declarada) FROM maq_recepciones_detalle d INNER JOIN maq_recepciones r ON r.id = d.recepcion_id " &
                "                       WHERE d.envio_detalle_id = ed.id AND r.estatus <> 'CANCELADA'), 0) consumido, " &
                "COALESCE(e.existencia,0) - COALESCE(e.apartado,0) disponible, a.costo_promedio, COALESCE(ed.articulo_destino_id,0), COALESCE(ad.descripcion,'') " &
                "FROM maq_envios_detalle ed " &
                "INNER JOIN maq_envios en ON en.id = ed.envio_id " &
                "INNER JOIN cat_articulos a ON a.id = ed.articulo_id " &
                "LEFT JOIN cat_articulos ad ON ad.id = ed.articulo_destino_id " &
                "LEFT JOIN cat_unidades_medida u ON u.id = ed.unidad_id " &
                "LEFT JOIN cat_existencias_articulo e ON e.articulo_id = ed.articulo_id AND e.almacen_id = @alm " &
                "WHERE en.maquilador_id = @m AND en.estatus <> 'CANCELADO' " &
                "ORDER BY en.fecha, ed.id", cn)
                ' Each envio row carries as "consumido" the declarations of non-cancelled
                ' recepciones linked to that exact row. Envios are excluded with the text
                ' 'CANCELADO'. The order by fecha and then id is what makes the pool allocation
                ' below oldest-first.
                cmd.Parameters.AddWithValue("@m", maquiladorId)
                cmd.Parameters.AddWithValue("@alm", almacenMaquilaId)
                Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                    While rd.Read()
                        Dim artId As Integer = rd.GetInt32(3)
                        Dim enviado As Decimal = rd.GetDecimal(8)
                        Dim consumido As Decimal = rd.GetDecimal(9)
                        ' Lo enviado se va liquidando contra lo recibido anteriormente
                        Dim pendiente As Decimal = enviado - consumido
                        Dim prev As Decimal = 0
                        ' The unlinked pool is applied oldest-first. For example, take two envio
                        ' rows of the same insumo, 10 then 8, with 12 in the pool. The first row
                        ' absorbs 10 and leaves pending 0, and the pool drops to 2. The second row
                        ' absorbs 2, leaving pending 6 and consumido 2.
                        If pendiente > 0 AndAlso yaRecibido.TryGetValue(artId, prev) AndAlso prev > 0 Then
                            Dim aplica As Decimal = Math.Min(pendiente, prev)
                            pendiente -= aplica
                            yaRecibido(artId) = prev - aplica
                            consumido += aplica
                        End If
                        ' Rows with nothing left are omitted, but the pool has already been
                        ' reduced by what they absorbed.
                        If pendiente > 0 Then
                            ' Unit and cost data come from the current catalog and stock rows, not
                            ' from the values stored on the envio line. ArticuloDestinoId is 0
                            ' when the envio line had no destination product.
                            lista.Add(New EnvioPendienteMaquilaDTO With {
                                .EnvioDetalleId = rd.GetInt32(0),
                                .EnvioId = rd.GetInt32(1),
                                .Fecha = rd.GetDateTime(2),
                                .InsumoArticuloId = artId,
                                .CodigoInsumo = rd.GetString(4),
                                .DescripcionInsumo = rd.GetString(5),
                                .UnidadId = If(rd.IsDBNull(6), CType(Nothing, Integer?), CType(rd.GetInt32(6), Integer?)),
                                .UnidadCodigo = rd.GetString(7),
                                .Enviado = enviado,
                                .Consumido = consumido,
                                .Pendiente = pendiente,
                                .CantidadDisponible = rd.GetDecimal(10),
                                .CostoUnitario = rd.GetDecimal(11),
                                .ArticuloDestinoId = rd.GetInt32(12),
                                .DestinoDescripcion = rd.GetString(13)
                            })
                        End If
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>
    ''' Existencia del almacen de maquila: material vivo, para el reporte y la
    ''' referencia del envio.
    ''' </summary>
    Public Function ObtenerExistenciaAlmacenMaquila(almacenMaquilaId As Integer) As DataTable
        ' Lists every article whose existence in the warehouse is not zero, negative balances
        ' included. Each row is valued at the current costo_promedio (existencia ×
        ' costo_promedio).
        Dim dt As New DataTable()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter(
                "SELECT e.articulo_id, a.codigo, a.descripcion, e.existencia, a.costo_promedio, " &
                "(e.existencia * a.costo_promedio) importe, a.unidad_base_id " &
                "FROM cat_existencias_articulo e " &
                "INNER JOIN cat_articulos a ON a.id = e.articulo_id " &
                "WHERE e.almacen_id = @alm AND e.existencia <> 0 " &
                "ORDER BY a.descripcion", cn)
                da.SelectCommand.Parameters.AddWithValue("@alm", almacenMaquilaId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

#End Region

#Region "Envios a maquila"

    ''' <summary>
    ''' Registra la salida de materiales hacia el almacen de maquila. Crea el par de
    ''' documentos de inventario (MS0101 salida + ME0101 entrada), registra los
    ''' movimientos y guarda el envio. Todo atomico.
    ''' </summary>
    Public Function RegistrarEnvio(maquiladorId As Integer, almacenOrigenId As Integer, lineas As List(Of LineaMaterialMaquilaDTO),
                                   usuarioId As Integer, observaciones As String, Optional ordenId As Integer? = Nothing) As Integer
        ' Both input checks run before any database work. A single line with quantity 0 or less
        ' rejects the whole envio.
        If lineas Is Nothing OrElse lineas.Count = 0 Then Throw New InvalidOperationException("El envio no tiene renglones de material.")
        If lineas.Any(Function(l) l.Cantidad <= 0) Then Throw New ArgumentException("Todas las cantidades del envio deben ser mayores a cero.")

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' The maquilador is read before the transaction starts and throws if it is not found.
            ' Its warehouse, branch and supplier name drive every step below.
            Dim mq As MaquiladorInfoDTO = ObtenerMaquilador(cn, Nothing, maquiladorId)
            ' Sending from the maquila warehouse to itself would create a salida and an entrada on
            ' the same warehouse, so it is refused.
            If almacenOrigenId = mq.AlmacenId Then Throw New ArgumentException("El almacen de origen no puede ser el propio almacen de maquila.")

            ' Everything up to Commit shares this transaction. Any exception rolls back the
            ' documents, the inventory movements and the envio rows together, then rethrows.
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Try
                    ' The same concepto text labels both documents and every movement of this
                    ' envio.
                    Dim concepto As String = "Envio a maquila - " & mq.ProveedorNombre

                    ' 1) Documentos de inventario cruzados
                    Dim tipoSalidaId As Integer = DocumentosPos.ObtenerTipoDocumentoId(cn, "MS0101", tx)
                    ' Document type ids are resolved inside the transaction. An unknown type code
                    ' stops the envio before anything is written.
                    Dim tipoEntradaId As Integer = DocumentosPos.ObtenerTipoDocumentoId(cn, "ME0101", tx)
                    ' The salida document belongs to the origin warehouse and the entrada document
                    ' to the maquila warehouse, both under the maquilador's branch. The entrada is
                    ' created already referencing the salida. CruzarDocumentos then points the
                    ' salida back at the entrada, a step that must come after the entrada exists
                    ' because only then is its id known.
                    Dim salidaDocId As Long = CrearDocumentoInventario(cn, tx, tipoSalidaId, mq.SucursalId, almacenOrigenId, usuarioId, concepto, Nothing)
                    Dim entradaDocId As Long = CrearDocumentoInventario(cn, tx, tipoEntradaId, mq.SucursalId, mq.AlmacenId, usuarioId, concepto, salidaDocId)
                    CruzarDocumentos(cn, tx, salidaDocId, entradaDocId)

                    ' 2) Cabecera del envio
                    Dim envioId As Integer
                    ' The header stores both document ids so the envio can be traced to its
                    ' inventory documents. An ordenId of 0 or less is stored as NULL.
                    Using cmd As New NpgsqlCommand(
                        "INSERT INTO maq_envios (orden_id, maquilador_id, sucursal_id, almacen_origen_id, " &
                        "almacen_maquila_id, documento_salida_id, documento_entrada_id, usuario_id, observaciones) " &
                        "VALUES (@orden,@maq,@suc,@org,@alm,@sal,@ent,@usr,@obs)", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@orden", If(ordenId.HasValue AndAlso ordenId.Value > 0, CType(ordenId.Value, Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@maq", maquiladorId)
                        cmd.Parameters.AddWithValue("@suc", mq.SucursalId)
                        cmd.Parameters.AddWithValue("@org", almacenOrigenId)
                        cmd.Parameters.AddWithValue("@alm", mq.AlmacenId)
                        cmd.Parameters.AddWithValue("@sal", salidaDocId)
                        cmd.Parameters.AddWithValue("@ent", entradaDocId)
                        cmd.Parameters.AddWithValue("@usr", usuarioId)
                        cmd.Parameters.AddWithValue("@obs", If(String.IsNullOrWhiteSpace(observaciones), CType(DBNull.Value, Object), CType(observaciones.Trim(), Object)))
                        cmd.ExecuteNonQuery()
                        ' envioId is needed before the detail rows, which reference it.
                        envioId = CInt(CompatibilidadPg.LastInsertedId(cmd))
                    End Using

                    ' 3) Renglones y movimientos
                    Dim renglon As Integer = 0
                    For Each l In lineas
                        ' Lines are numbered from 1 in list order.
                        renglon += 1
                        ' This is a snapshot of code, description and average cost taken at send
                        ' time. Detail rows and report amounts use it later even if the catalog
                        ' changes afterwards.
                        Dim datos = ObtenerDatosArticulo(cn, tx, l.ArticuloId)
                        ' Each line produces a salida from the origin warehouse, with the maquila
                        ' warehouse as counterpart. It also produces an entrada into the maquila
                        ' warehouse at the snapshot cost, with the origin as counterpart. Both
                        ' movements use the same quantity and unit.
                        InventarioPos.RegistrarSalida(cn, tx, l.ArticuloId, almacenOrigenId, l.Cantidad, "MS0101", salidaDocId, mq.AlmacenId, concepto, usuarioId, l.UnidadId, Nothing, False, Nothing, False)
                        InventarioPos.RegistrarEntrada(cn, tx, l.ArticuloId, mq.AlmacenId, l.Cantidad, datos.Item3, "ME0101", entradaDocId, almacenOrigenId, concepto, usuarioId, l.UnidadId, Nothing, False, Nothing)
                        Using cmd As New NpgsqlCommand(
                            "INSERT INTO maq_envios_detalle (envio_id, renglon, articulo_id, codigo_articulo, " &
                            "descripcion_articulo, cantidad, unidad_id, costo_unitario, articulo_destino_id) " &
                            "VALUES (@e,@r,@a,@cod,@desc,@cant,@uni,@costo,@dest)", cn)
                            cmd.Transaction = tx
                            ' A destination product of 0 or less is stored as NULL.
                            ' ObtenerEnviosPendientes reads that back as 0, which
                            ' ProponerConsumoDeEnvios matches only when asked for product 0.
                            cmd.Parameters.AddWithValue("@dest", If(l.ArticuloDestinoId > 0, CType(l.ArticuloDestinoId, Object), DBNull.Value))
                            cmd.Parameters.AddWithValue("@e", envioId)
                            cmd.Parameters.AddWithValue("@r", renglon)
                            cmd.Parameters.AddWithValue("@a", l.ArticuloId)
                            cmd.Parameters.AddWithValue("@cod", datos.Item1)
                            cmd.Parameters.AddWithValue("@desc", datos.Item2)
                            cmd.Parameters.AddWithValue("@cant", l.Cantidad)
                            cmd.Parameters.AddWithValue("@uni", If(l.UnidadId.HasValue AndAlso l.UnidadId.Value > 0, CType(l.UnidadId.Value, Object), DBNull.Value))
                            cmd.Parameters.AddWithValue("@costo", datos.Item3)
                            cmd.ExecuteNonQuery()
                        End Using
                    Next

                    ' The log entry is written only after Commit, so only committed envios get
                    ' one.
                    tx.Commit()
                    Bitacora.RegistrarBitacora("ENVIO_MAQUILA", "maq_envios", envioId, mq.ProveedorNombre & ": " & lineas.Count & " renglon(es), documentos " & salidaDocId & "/" & entradaDocId)
                    Return envioId
                Catch
                    ' Rolls back the documents, movements and rows written so far, then rethrows
                    ' the original exception to the caller.
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

#End Region

#Region "Recepcion de maquila"

    ''' <summary>
    ''' Compatibilidad de una recepcion de un solo producto (pantallas previas al
    ''' multiproducto).
    ''' </summary>
    Public Function RegistrarRecepcion(maquiladorId As Integer, articuloId As Integer, cantidadRecibida As Decimal, almacenPtId As Integer,
                                       costoMaquilaUnitario As Decimal, consumo As List(Of LineaConsumoMaquilaDTO),
                                       usuarioId As Integer, observaciones As String,
                                       Optional unidadId As Integer? = Nothing, Optional ordenId As Integer? = Nothing,
                                       Optional presentacion As String = "") As ResultadoRecepcionMaquilaDTO
        ' Wraps the single product in a one-item list. Consumption lines without
        ' ProductoArticuloId are then attached to this product by the multi-product overload.
        Dim productos As New List(Of ProductoRecepcionMaquilaDTO) From {
            New ProductoRecepcionMaquilaDTO With {.ArticuloId = articuloId, .Cantidad = cantidadRecibida,
                                                  .UnidadId = unidadId, .CostoMaquilaUnitario = costoMaquilaUnitario,
                                                  .Presentacion = presentacion}
        }
        ' The unit and presentation go inside the product DTO, not to the header arguments.
        Return RegistrarRecepcion(maquiladorId, almacenPtId, productos, consumo, usuarioId, observaciones, ordenId)
    End Function

    ''' <summary>
    ''' Registra la entrada de producto terminado desde la maquila a la tienda. Puede
    ''' traer varios productos a la vez: cada uno con su cantidad y su costo de
    ''' maquila por unidad, y el consumo de materiales se asigna a los productos
    ''' por renglon. Crea el par de documentos de inventario (MS0102 consumo de
    ''' materiales en maquila + ME0103 entrada de producto terminado) y, si hay
    ''' maquila o IVA por pagar, un cargo al proveedor en CxP. Todo atomico.
    ''' Los totales se concentran en maq_recepciones (un renglon por recepcion);
    ''' el desglose por producto queda en maq_recepciones_productos y sus insumos
    ''' en maq_recepciones_detalle.
    ''' </summary>
    Public Function RegistrarRecepcion(maquiladorId As Integer, almacenPtId As Integer, productos As List(Of ProductoRecepcionMaquilaDTO),
                                       consumo As List(Of LineaConsumoMaquilaDTO), usuarioId As Integer,
                                       observaciones As String, Optional ordenId As Integer? = Nothing) As ResultadoRecepcionMaquilaDTO
        ' The product checks run before any connection is opened. A quantity of 0 would also make
        ' the unit cost division further down fail.
        If productos Is Nothing OrElse productos.Count = 0 Then Throw New InvalidOperationException("Captura al menos un producto recibido.")
        If productos.Any(Function(p) p.Cantidad <= 0) Then Throw New ArgumentException("La cantidad recibida debe ser mayor a cero.")
        If productos.Any(Function(p) p.CostoMaquilaUnitario < 0) Then Throw New ArgumentException("El costo de maquila no puede ser negativo.")
        ' Un mismo producto se captura una sola vez por recepcion, con o sin
        ' la misma presentacion.
        If productos.GroupBy(Function(p) p.ArticuloId & "|" & If(p.Presentacion, "").Trim().ToUpperInvariant()).Any(Function(g) g.Count() > 1) Then
            ' Both the duplicate check here and the one below run on the product list. The key
            ' trims and upper-cases the presentation, so "A| caja " and "A|CAJA" count as the same
            ' product.
            Throw New InvalidOperationException("Un producto esta capturado en dos renglones. Sumalo en uno solo.")
        End If
        ' This check on the article alone also catches the same product captured with different
        ' presentations. Every product therefore appears exactly once, which the dictionaries
        ' keyed by ArticuloId below rely on.
        If productos.GroupBy(Function(p) p.ArticuloId).Any(Function(g) g.Count() > 1) Then
            Throw New InvalidOperationException("Un producto esta capturado en dos renglones con distinta presentacion; captura cada producto una sola vez por recepcion.")
        End If
        ' Lines with a declared quantity of 0 or less must be removed, not sent. Each remaining
        ' line becomes an inventory salida.
        If consumo Is Nothing OrElse consumo.Count = 0 Then Throw New InvalidOperationException("Captura lo que el maquilador declaro haber consumido.")
        If consumo.Any(Function(c) c.CantidadDeclarada <= 0) Then Throw New ArgumentException("Todas las cantidades declaradas deben ser mayores a cero. Quita los renglones que no se consumieron.")

        ' Cada insumo se amarra al producto terminado que fabrico. Con un solo
        ' producto en la recepcion la asignacion es opcional y sin ella se
        ' amarra al unico producto. Con varios productos cada renglon debe indicar
        ' a cual corresponde.
        For Each l In consumo
            ' This mutates the caller's DTOs. With one product, a line with product 0 is set to
            ' that product's article; with several products, an unassigned line is an error.
            If l.ProductoArticuloId <= 0 Then
                If productos.Count = 1 Then
                    l.ProductoArticuloId = productos(0).ArticuloId
                Else
                    Throw New InvalidOperationException("Asigna a que producto terminado corresponde cada insumo (insumo " & l.InsumoArticuloId & ").")
                End If
            ElseIf Not productos.Any(Function(p) p.ArticuloId = l.ProductoArticuloId) Then
                ' A line may only point to a product present in this recepcion, so every line has
                ' a costing bucket.
                Throw New InvalidOperationException("Un insumo esta asignado a un producto que no viene en la recepcion.")
            End If
        Next

        ' Cada combinacion producto-insumo-envio debe venir sumada en un solo
        ' renglon; se valida aqui para dar un mensaje entendible.
        Dim primero = consumo.GroupBy(Function(l) l.ProductoArticuloId & "|" & l.InsumoArticuloId & "|" & l.EnvioDetalleId).FirstOrDefault(Function(g) g.Count() > 1)
        ' The key includes EnvioDetalleId. The same insumo for the same product may therefore
        ' appear twice when each line comes from a different envio row (for example 5|12|40 and
        ' 5|12|41), but not twice from the same row.
        If primero IsNot Nothing Then
            Throw New InvalidOperationException("El insumo " & primero.First().CodigoInsumo & " esta capturado en dos renglones del mismo producto. Sumalo en uno solo.")
        End If

        ' Todo producto debe tener al menos un insumo asignado.
        For Each prod In productos
            ' A product without any material would get a materials cost of 0. It is refused rather
            ' than costed with maquila alone.
            If Not consumo.Any(Function(l) l.ProductoArticuloId = prod.ArticuloId) Then
                Throw New InvalidOperationException("Al producto " & prod.ArticuloId & " no se le asigno ningun insumo.")
            End If
        Next

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' The maquilador is read before the transaction starts and fixes the maquila
            ' warehouse, branch, supplier and tax data used for costing.
            Dim mq As MaquiladorInfoDTO = ObtenerMaquilador(cn, Nothing, maquiladorId)
            ' Finished product may not enter the warehouse its materials are consumed from.
            If almacenPtId = mq.AlmacenId Then Throw New ArgumentException("El almacen de producto terminado no puede ser el almacen de maquila.")

            ' All steps below commit together or not at all.
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Try
                    ' 1) Datos de cada producto y validacion de los insumos ligados a envios:
                    ' el envio debe existir, ser del mismo maquilador y del mismo articulo.
                    Dim datosProd As New Dictionary(Of Integer, Tuple(Of String, String, Decimal))
                    For Each prod In productos
                        ' Reading each product also fails the whole recepcion if an article id
                        ' does not exist.
                        datosProd(prod.ArticuloId) = ObtenerDatosArticulo(cn, tx, prod.ArticuloId)
                    Next
                    ' The product codes are joined with ", " and used in the concepto, the payable
                    ' text and the log.
                    Dim resumenProductos As String = String.Join(", ", productos.Select(Function(p) datosProd(p.ArticuloId).Item1))
                    Dim concepto As String = "Recepcion de maquila - " & mq.ProveedorNombre & " - " & resumenProductos

                    For Each l In consumo
                        ' Only lines linked to an envio row are checked. The row must exist and
                        ' belong to this maquilador and to the same insumo article; lines without
                        ' a link skip this check.
                        If l.EnvioDetalleId > 0 Then
                            Using cmd As New NpgsqlCommand(
                                "SELECT en.maquilador_id, ed.articulo_id FROM maq_envios_detalle ed " &
                                "INNER JOIN maq_envios en ON en.id = ed.envio_id WHERE ed.id=@id", cn)
                                cmd.Transaction = tx
                                cmd.Parameters.AddWithValue("@id", l.EnvioDetalleId)
                                Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                                    ' A missing row means the envio line was deleted; the
                                    ' recepcion is stopped before any document exists.
                                    If Not rd.Read() Then Throw New InvalidOperationException("El envio del que sale el insumo " & l.InsumoArticuloId & " ya no existe.")
                                    If rd.GetInt32(0) <> maquiladorId OrElse rd.GetInt32(1) <> l.InsumoArticuloId Then
                                        Throw New InvalidOperationException("El insumo " & l.InsumoArticuloId & " no corresponde al envio que se le amarro (otro maquilador u otro articulo).")
                                    End If
                                End Using
                            End Using
                        End If
                    Next

                    ' 2) Documentos de inventario cruzados
                    Dim tipoConsumoId As Integer = DocumentosPos.ObtenerTipoDocumentoId(cn, "MS0102", tx)
                    ' MS0102 is the consumption document in the maquila warehouse. ME0103 is the
                    ' finished-product entrada in almacenPtId, created referencing the consumption
                    ' document and then cross-linked back as in the envio.
                    Dim tipoEntradaId As Integer = DocumentosPos.ObtenerTipoDocumentoId(cn, "ME0103", tx)
                    Dim consumoDocId As Long = CrearDocumentoInventario(cn, tx, tipoConsumoId, mq.SucursalId, mq.AlmacenId, usuarioId, concepto, Nothing)
                    Dim entradaDocId As Long = CrearDocumentoInventario(cn, tx, tipoEntradaId, mq.SucursalId, almacenPtId, usuarioId, concepto, consumoDocId)
                    CruzarDocumentos(cn, tx, consumoDocId, entradaDocId)

                    ' 3) Costeo. Cada insumo toma codigo, descripcion y costo promedio
                    ' del catalogo; cada producto acumula sus materiales y su maquila.
                    For Each l In consumo
                        ' The catalog overwrites the code, description and cost the caller sent.
                        ' Costing therefore always uses the current average cost, and the caller's
                        ' DTOs come back updated.
                        Dim datos = ObtenerDatosArticulo(cn, tx, l.InsumoArticuloId)
                        l.CodigoInsumo = datos.Item1
                        l.DescripcionInsumo = datos.Item2
                        l.CostoUnitario = datos.Item3
                    Next
                    Dim importeCosto As Decimal = 0          ' total de materiales
                    Dim importeMaquila As Decimal = 0        ' maquila cobrada por el maquilador
                    Dim importeIva As Decimal = 0
                    Dim costoPorProducto As New Dictionary(Of Integer, Tuple(Of Decimal, Decimal, Decimal, Decimal)) ' materiales, maquila, iva, cu_pt
                    For Each prod In productos
                        ' Materials per product are the sum of declared quantity times cost over
                        ' the lines assigned to that product.
                        Dim materiales As Decimal = consumo.Where(Function(c) c.ProductoArticuloId = prod.ArticuloId).Sum(Function(c) c.CantidadDeclarada * c.CostoUnitario)
                        ' Maquila is the quantity times the per-unit fee. IVA applies only to the
                        ' maquila fee, uses the rate as stored, and is rounded to 4 decimals.
                        Dim maquila As Decimal = prod.Cantidad * prod.CostoMaquilaUnitario
                        Dim iva As Decimal = If(mq.AplicaIva, Math.Round(maquila * mq.TasaIva, 4), 0) ' tasa traida de cat_impuestos
                        ' The unit cost of the finished product excludes IVA. For example, 100
                        ' units with 400 of materials and a fee of 2.50 gives maquila 250 and a
                        ' unit cost of (400 + 250) / 100 = 6.50.
                        costoPorProducto(prod.ArticuloId) = Tuple.Create(materiales, maquila, iva, (materiales + maquila) / prod.Cantidad)
                        importeCosto += materiales
                        importeMaquila += maquila
                        importeIva += iva
                    Next
                    ' Con un solo producto la cabecera conserva el costo unitario, la
                    ' unidad y la presentacion de ese producto. Con varios productos
                    ' quedan en blanco y se consulta el desglose.
                    Dim prim As ProductoRecepcionMaquilaDTO = productos(0)
                    Dim unicoProducto As Boolean = (productos.Count = 1)
                    Dim recetaId As Integer = ObtenerRecetaIdOpcional(cn, tx, prim.ArticuloId)

                    ' 4) Cabecera de la recepcion, con la suma de todos los productos.
                    Dim recepcionId As Integer
                    ' One header row per recepcion holds the summed amounts and both document ids.
                    ' documento_cxp_id is filled in later, only if a payable is created.
                    Using cmd As New NpgsqlCommand(
                        "INSERT INTO maq_recepciones (orden_id, maquilador_id, sucursal_id, articulo_id, receta_id, " &
                        "cantidad_recibida, unidad_id, almacen_maquila_id, almacen_pt_id, costo_maquila_unitario, " &
                        "importe_maquila, importe_iva, costo_materiales, costo_unitario_pt, documento_consumo_id, " &
                        "documento_entrada_id, usuario_id, observaciones, presentacion) " &
                        "VALUES (@orden,@maq,@suc,@art,@rec,@cant,@uni,@almq,@almpt,@cu,@imp,@iva,@cmat,@cupt,@dcon,@dent,@usr,@obs,@pres)", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@orden", If(ordenId.HasValue AndAlso ordenId.Value > 0, CType(ordenId.Value, Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@maq", maquiladorId)
                        cmd.Parameters.AddWithValue("@suc", mq.SucursalId)
                        cmd.Parameters.AddWithValue("@art", prim.ArticuloId)
                        cmd.Parameters.AddWithValue("@rec", If(recetaId > 0, CType(recetaId, Object), DBNull.Value))
                        ' The header quantity is the plain sum of all product quantities, even
                        ' when the products use different units.
                        cmd.Parameters.AddWithValue("@cant", productos.Sum(Function(p) p.Cantidad))
                        cmd.Parameters.AddWithValue("@uni", If(unicoProducto AndAlso prim.UnidadId.HasValue AndAlso prim.UnidadId.Value > 0, CType(prim.UnidadId.Value, Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@almq", mq.AlmacenId)
                        cmd.Parameters.AddWithValue("@almpt", almacenPtId)
                        ' With several products, the per-unit fee and PT unit cost on the header
                        ' are stored as 0 and the real values live in maq_recepciones_productos.
                        cmd.Parameters.AddWithValue("@cu", If(unicoProducto, prim.CostoMaquilaUnitario, CType(0, Decimal)))
                        cmd.Parameters.AddWithValue("@imp", importeMaquila)
                        cmd.Parameters.AddWithValue("@iva", importeIva)
                        cmd.Parameters.AddWithValue("@cmat", importeCosto)
                        cmd.Parameters.AddWithValue("@cupt", If(unicoProducto, costoPorProducto(prim.ArticuloId).Item4, CType(0, Decimal)))
                        cmd.Parameters.AddWithValue("@dcon", consumoDocId)
                        cmd.Parameters.AddWithValue("@dent", entradaDocId)
                        cmd.Parameters.AddWithValue("@usr", usuarioId)
                        cmd.Parameters.AddWithValue("@pres", If(unicoProducto, If(prim.Presentacion, "").Trim(), ""))
                        cmd.Parameters.AddWithValue("@obs", If(String.IsNullOrWhiteSpace(observaciones), CType(DBNull.Value, Object), CType(observaciones.Trim(), Object)))
                        cmd.ExecuteNonQuery()
                        ' recepcionId is needed by the product and consumption rows and by the
                        ' payable text.
                        recepcionId = CInt(CompatibilidadPg.LastInsertedId(cmd))
                    End Using

                    ' 5) Desglose por producto.
                    Dim renglon As Integer = 0
                    ' One row per product, numbered from 1, with its own active recipe (NULL when
                    ' none) and its own cost tuple.
                    For Each prod In productos
                        renglon += 1
                        Dim costos = costoPorProducto(prod.ArticuloId)
                        Dim recetaProd As Integer = ObtenerRecetaIdOpcional(cn, tx, prod.ArticuloId)
                        Using cmd As New NpgsqlCommand(
                            "INSERT INTO maq_recepciones_productos (recepcion_id, renglon, articulo_id, receta_id, " &
                            "cantidad, unidad_id, presentacion, costo_maquila_unitario, importe_maquila, importe_iva, " &
                            "costo_materiales, costo_unitario_pt) " &
                            "VALUES (@rc,@r,@art,@rec,@cant,@uni,@pres,@cu,@imp,@iva,@cmat,@cupt)", cn)
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@rc", recepcionId)
                            cmd.Parameters.AddWithValue("@r", renglon)
                            cmd.Parameters.AddWithValue("@art", prod.ArticuloId)
                            cmd.Parameters.AddWithValue("@rec", If(recetaProd > 0, CType(recetaProd, Object), DBNull.Value))
                            cmd.Parameters.AddWithValue("@cant", prod.Cantidad)
                            cmd.Parameters.AddWithValue("@uni", If(prod.UnidadId.HasValue AndAlso prod.UnidadId.Value > 0, CType(prod.UnidadId.Value, Object), DBNull.Value))
                            cmd.Parameters.AddWithValue("@pres", If(prod.Presentacion, "").Trim())
                            cmd.Parameters.AddWithValue("@cu", prod.CostoMaquilaUnitario)
                            cmd.Parameters.AddWithValue("@imp", costos.Item2)
                            cmd.Parameters.AddWithValue("@iva", costos.Item3)
                            cmd.Parameters.AddWithValue("@cmat", costos.Item1)
                            cmd.Parameters.AddWithValue("@cupt", costos.Item4)
                            cmd.ExecuteNonQuery()
                        End Using
                    Next

                    ' 6) Renglones de consumo y salidas del almacen de maquila.
                    Dim cons As Integer = 0
                    ' Each consumption line is a salida of the declared quantity from the maquila
                    ' warehouse on the MS0102 document, with the PT warehouse as counterpart.
                    ' Lines are numbered from 1.
                    For Each l In consumo
                        cons += 1
                        InventarioPos.RegistrarSalida(cn, tx, l.InsumoArticuloId, mq.AlmacenId, l.CantidadDeclarada, "MS0102", consumoDocId, almacenPtId, concepto, usuarioId, l.UnidadId, Nothing, False, Nothing, False)
                        Using cmd As New NpgsqlCommand(
                            "INSERT INTO maq_recepciones_detalle (recepcion_id, renglon, insumo_articulo_id, " &
                            "codigo_insumo, descripcion_insumo, cantidad_teorica, cantidad_declarada, unidad_id, " &
                            "costo_unitario, importe, producto_articulo_id, envio_detalle_id) " &
                            "VALUES (@rc,@r,@ins,@cod,@desc,@teo,@dec,@uni,@costo,@imp,@prod,@env)", cn)
                            ' Lines without an envio link are stored with NULL.
                            ' ObtenerEnviosPendientes then takes them from its unlinked pool,
                            ' oldest envio first.
                            cmd.Parameters.AddWithValue("@env", If(l.EnvioDetalleId > 0, CType(l.EnvioDetalleId, Object), DBNull.Value))
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@rc", recepcionId)
                            cmd.Parameters.AddWithValue("@r", cons)
                            cmd.Parameters.AddWithValue("@ins", l.InsumoArticuloId)
                            cmd.Parameters.AddWithValue("@cod", l.CodigoInsumo)
                            cmd.Parameters.AddWithValue("@desc", l.DescripcionInsumo)
                            cmd.Parameters.AddWithValue("@teo", l.CantidadTeorica)
                            cmd.Parameters.AddWithValue("@dec", l.CantidadDeclarada)
                            cmd.Parameters.AddWithValue("@uni", If(l.UnidadId.HasValue AndAlso l.UnidadId.Value > 0, CType(l.UnidadId.Value, Object), DBNull.Value))
                            cmd.Parameters.AddWithValue("@costo", l.CostoUnitario)
                            ' The stored amount uses the same declared × cost figure that fed the
                            ' product's materials total.
                            cmd.Parameters.AddWithValue("@imp", l.CantidadDeclarada * l.CostoUnitario)
                            cmd.Parameters.AddWithValue("@prod", l.ProductoArticuloId)
                            cmd.ExecuteNonQuery()
                        End Using
                    Next

                    ' 7) Entrada del producto terminado a la tienda
                    For Each prod In productos
                        ' Each product enters the store warehouse at its own unit cost (materials
                        ' plus maquila per unit, without IVA), with the maquila warehouse as
                        ' counterpart.
                        InventarioPos.RegistrarEntrada(cn, tx, prod.ArticuloId, almacenPtId, prod.Cantidad, costoPorProducto(prod.ArticuloId).Item4, "ME0103", entradaDocId, mq.AlmacenId, concepto, usuarioId, prod.UnidadId, Nothing, False, Nothing)
                    Next

                    ' 8) Cuenta por pagar al proveedor maquilador
                    Dim docCxpId As Long = 0
                    Dim totalPagar As Decimal = importeMaquila + importeIva
                    ' No payable is created when fee plus IVA is 0, for example when every product
                    ' has a per-unit fee of 0. documento_cxp_id then stays empty.
                    If totalPagar > 0 Then
                        ' For a single product the text is the code with the quantity, such as
                        ' "ABC x25.00"; for several it is the product count followed by the code
                        ' list.
                        Dim conceptoCargo As String = If(unicoProducto, resumenProductos & " x" & prim.Cantidad.ToString("N2"), productos.Count & " productos: " & resumenProductos)
                        ' The payable is created inside the same transaction, so a failure here
                        ' also undoes the inventory and recepcion rows.
                        docCxpId = CxPPos.RegistrarCargoProveedor(cn, tx, mq.ProveedorId, mq.SucursalId, usuarioId, totalPagar,
                            "Maquila #" & recepcionId & " - " & conceptoCargo, Nothing, Nothing, Nothing)
                        ' The header was inserted before the payable because the payable text
                        ' includes "#recepcionId". This UPDATE then records the payable's id.
                        Using cmd As New NpgsqlCommand("UPDATE maq_recepciones SET documento_cxp_id=@doc WHERE id=@id", cn)
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@doc", docCxpId)
                            cmd.Parameters.AddWithValue("@id", recepcionId)
                            cmd.ExecuteNonQuery()
                        End Using
                    End If

                    tx.Commit()
                    Bitacora.RegistrarBitacora("RECEPCION_MAQUILA", "maq_recepciones", recepcionId, mq.ProveedorNombre & ": " & productos.Count & " producto(s) (" & resumenProductos & "), materiales " & importeCosto.ToString("N2") & " + maquila " & importeMaquila.ToString("N2") & If(docCxpId > 0, ", CxP " & docCxpId, ""))
                    ' CostoUnitarioPt is 0 when several products were received; the per-product
                    ' values remain in the database rows.
                    Return New ResultadoRecepcionMaquilaDTO With {
                        .RecepcionId = recepcionId,
                        .DocumentoConsumoId = consumoDocId,
                        .DocumentoEntradaId = entradaDocId,
                        .DocumentoCxpId = docCxpId,
                        .CostoMateriales = importeCosto,
                        .ImporteMaquila = importeMaquila,
                        .ImporteIva = importeIva,
                        .CostoUnitarioPt = If(unicoProducto, costoPorProducto(prim.ArticuloId).Item4, 0)
                    }
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Cancela una recepcion de maquila: revierte el producto terminado (sale del
    ''' almacen de tienda), regresa los materiales al almacen de maquila y cancela la
    ''' cuenta por pagar. Todo atomico. Los productos a revertir salen de
    ''' maq_recepciones_productos; sin desglose se usa el producto de la cabecera.
    ''' </summary>
    Public Sub CancelarRecepcion(recepcionId As Integer, usuarioId As Integer, motivo As String)
        ' A motive is required because it is appended to the header observations and the log.
        If String.IsNullOrWhiteSpace(motivo) Then Throw New ArgumentException("Captura el motivo de la cancelacion.")
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Reading, reversing and marking as cancelled all happen in one transaction.
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Try
                    ' Bloquea la recepcion y obtiene almacenes/sucursal y docs
                    Dim sucursalId, articuloId, almMaquila, almPt As Integer
                    Dim cantidad As Decimal
                    Dim estatus As String
                    Dim documentoConsumoId, documentoEntradaId As Long?
                    Dim documentoCxpId As Long?
                    ' FOR UPDATE locks the header row until commit or rollback. A concurrent
                    ' cancellation of the same recepcion waits here and then sees 'CANCELADA'.
                    Using cmd As New NpgsqlCommand("SELECT sucursal_id, articulo_id, cantidad_recibida, almacen_maquila_id, almacen_pt_id, estatus, documento_consumo_id, documento_entrada_id, documento_cxp_id FROM maq_recepciones WHERE id=@id FOR UPDATE", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", recepcionId)
                        Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                            If Not rd.Read() Then Throw New InvalidOperationException("Recepcion de maquila no encontrada.")
                            sucursalId = rd.GetInt32(0)
                            articuloId = rd.GetInt32(1)
                            cantidad = rd.GetDecimal(2)
                            almMaquila = rd.GetInt32(3)
                            almPt = rd.GetInt32(4)
                            estatus = rd.GetString(5)
                            ' Document ids may be NULL on the header, so they are read as nullable
                            ' and each later step checks whether one is present.
                            documentoConsumoId = If(rd.IsDBNull(6), CType(Nothing, Long?), CType(rd.GetInt64(6), Long?))
                            documentoEntradaId = If(rd.IsDBNull(7), CType(Nothing, Long?), CType(rd.GetInt64(7), Long?))
                            documentoCxpId = If(rd.IsDBNull(8), CType(Nothing, Long?), CType(rd.GetInt64(8), Long?))
                        End Using
                    End Using
                    ' A second cancellation is refused, so nothing is reversed twice.
                    If estatus = "CANCELADA" Then Throw New InvalidOperationException("La recepcion ya estaba cancelada.")

                    ' Rechaza la cancelacion si algun documento dependiente sigue vivo.
                    If documentoConsumoId.HasValue Then MotorDocumentosPos.ExigirSinDependientesVivos(cn, tx, documentoConsumoId.Value)
                    ' MotorDocumentosPos is asked to refuse the cancellation when another live
                    ' document hangs from either original document. It is called before any
                    ' reversal is written.
                    If documentoEntradaId.HasValue Then MotorDocumentosPos.ExigirSinDependientesVivos(cn, tx, documentoEntradaId.Value)

                    ' Materiales con su costo (para regresarlos al almacen de maquila)
                    Dim materiales As New List(Of Tuple(Of Integer, Decimal, Decimal)) ' articulo, cantidad, costo
                    ' Materials come back at the cost stored on each consumption line, the cost at
                    ' which they left, not the current average.
                    Using cmd As New NpgsqlCommand("SELECT insumo_articulo_id, cantidad_declarada, costo_unitario FROM maq_recepciones_detalle WHERE recepcion_id=@id ORDER BY renglon", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", recepcionId)
                        Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                            While rd.Read()
                                materiales.Add(Tuple.Create(rd.GetInt32(0), rd.GetDecimal(1), rd.GetDecimal(2)))
                            End While
                        End Using
                    End Using

                    ' The concepto carries the recepcion number and the trimmed motive. It labels
                    ' both reversal documents and the payable cancellation.
                    Dim concepto As String = "Cancelacion recepcion de maquila #" & recepcionId & ". Motivo: " & motivo.Trim()
                    Dim tipoConsumoId As Integer = DocumentosPos.ObtenerTipoDocumentoId(cn, "MS0102", tx)
                    Dim tipoEntradaPtId As Integer = DocumentosPos.ObtenerTipoDocumentoId(cn, "ME0103", tx)

                    ' a) Sale el producto terminado del almacen de tienda
                    Dim salidaPtDocId As Long = CrearDocumentoInventario(cn, tx, tipoEntradaPtId, sucursalId, almPt, usuarioId, concepto, documentoEntradaId)
                    ' Un producto por renglon de maq_recepciones_productos; sin desglose
                    ' se asume el producto y cantidad de la cabecera.
                    Dim productosCanc As New List(Of Tuple(Of Integer, Decimal, Integer?))
                    ' The finished-product reversal document is created in the PT warehouse with
                    ' the ME0103 type and references the original entrada. Products to remove are
                    ' read from the per-product rows in their original order.
                    Using cmd As New NpgsqlCommand("SELECT articulo_id, cantidad, unidad_id FROM maq_recepciones_productos WHERE recepcion_id=@id ORDER BY renglon", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", recepcionId)
                        Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                            While rd.Read()
                                productosCanc.Add(Tuple.Create(rd.GetInt32(0), rd.GetDecimal(1),
                                    If(rd.IsDBNull(2), CType(Nothing, Integer?), CType(rd.GetInt32(2), Integer?))))
                            End While
                        End Using
                    End Using
                    ' Recepciones without product rows fall back to the header article and total
                    ' quantity with no unit.
                    If productosCanc.Count = 0 Then productosCanc.Add(Tuple.Create(articuloId, cantidad, CType(Nothing, Integer?)))
                    For Each pc In productosCanc
                        ' Each product leaves the store warehouse on the reversal document, with
                        ' the maquila warehouse as counterpart.
                        InventarioPos.RegistrarSalida(cn, tx, pc.Item1, almPt, pc.Item2, "MAQ_RECEPCION_CANC", salidaPtDocId, almMaquila, concepto, usuarioId, pc.Item3, Nothing, False, Nothing, False)
                    Next

                    ' b) Regresan los materiales al almacen de maquila
                    Dim entradaMatDocId As Long = CrearDocumentoInventario(cn, tx, tipoConsumoId, sucursalId, almMaquila, usuarioId, concepto, documentoConsumoId)
                    ' A second reversal document, in the maquila warehouse, references the
                    ' original consumption document. Every material re-enters there with no unit
                    ' id and the store warehouse as counterpart.
                    For Each m In materiales
                        InventarioPos.RegistrarEntrada(cn, tx, m.Item1, almMaquila, m.Item2, m.Item3, "MAQ_CONSUMO_CANC", entradaMatDocId, almPt, concepto, usuarioId, Nothing, Nothing, False, Nothing)
                    Next

                    ' c) Cancela la CxP
                    If documentoCxpId.HasValue Then CxPPos.CancelarCargoProveedor(cn, tx, documentoCxpId.Value, usuarioId, concepto)

                    ' d) Anula los documentos originales y la cabecera
                    Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET estatus='CANCELADO' WHERE id IN (@con,@ent)", cn)
                        ' The payable, when there is one, has already been cancelled just above. A
                        ' NULL id matches nothing in the IN list, so only the documents actually
                        ' present are marked 'CANCELADO'.
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@con", If(documentoConsumoId.HasValue, CType(documentoConsumoId.Value, Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@ent", If(documentoEntradaId.HasValue, CType(documentoEntradaId.Value, Object), DBNull.Value))
                        cmd.ExecuteNonQuery()
                    End Using
                    ' The motive is appended to the existing observations after " | Cancelada: ",
                    ' keeping the earlier text. The time and the cancelling user are recorded too.
                    Using cmd As New NpgsqlCommand("UPDATE maq_recepciones SET estatus='CANCELADA', fecha_cancelacion=NOW(), usuario_cancela_id=@usr, observaciones=CONCAT(COALESCE(observaciones,''),' | Cancelada: ',@motivo) WHERE id=@id", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@usr", usuarioId)
                        cmd.Parameters.AddWithValue("@motivo", motivo.Trim())
                        cmd.Parameters.AddWithValue("@id", recepcionId)
                        cmd.ExecuteNonQuery()
                    End Using

                    tx.Commit()
                    ' As with the other writes, the log entry comes only after Commit.
                    Bitacora.RegistrarBitacora("CANCELAR_RECEPCION_MAQUILA", "maq_recepciones", recepcionId, "Motivo: " & motivo.Trim())
                    Return
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Sub

#End Region

#Region "Devolucion de materiales"

    ''' <summary>
    ''' Regresa materiales sobrantes del almacen de maquila a almacenes locales. Crea
    ''' el par de documentos (MS0104 salida + ME0104 entrada), registra los
    ''' movimientos y guarda la devolucion. Todo atomico.
    ''' </summary>
    Public Function RegistrarDevolucion(maquiladorId As Integer, almacenDestinoId As Integer, lineas As List(Of LineaMaterialMaquilaDTO),
                                        usuarioId As Integer, observaciones As String, Optional ordenId As Integer? = Nothing) As Integer
        ' Both checks run before the connection opens; a single non-positive line rejects the
        ' devolucion.
        If lineas Is Nothing OrElse lineas.Count = 0 Then Throw New InvalidOperationException("La devolucion no tiene renglones de material.")
        If lineas.Any(Function(l) l.Cantidad <= 0) Then Throw New ArgumentException("Todas las cantidades de la devolucion deben ser mayores a cero.")

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Like envios, the maquilador is read outside the transaction and fixes the maquila
            ' warehouse and branch.
            Dim mq As MaquiladorInfoDTO = ObtenerMaquilador(cn, Nothing, maquiladorId)
            ' Returning into the maquila warehouse itself is refused.
            If almacenDestinoId = mq.AlmacenId Then Throw New ArgumentException("El almacen destino no puede ser el propio almacen de maquila.")

            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Try
                    Dim concepto As String = "Devolucion de maquila - " & mq.ProveedorNombre

                    ' MS0104 is the salida from the maquila warehouse and ME0104 the entrada into
                    ' almacenDestinoId. The entrada is created referencing the salida, then the
                    ' two are cross-linked.
                    Dim tipoSalidaId As Integer = DocumentosPos.ObtenerTipoDocumentoId(cn, "MS0104", tx)
                    Dim tipoEntradaId As Integer = DocumentosPos.ObtenerTipoDocumentoId(cn, "ME0104", tx)
                    Dim salidaDocId As Long = CrearDocumentoInventario(cn, tx, tipoSalidaId, mq.SucursalId, mq.AlmacenId, usuarioId, concepto, Nothing)
                    Dim entradaDocId As Long = CrearDocumentoInventario(cn, tx, tipoEntradaId, mq.SucursalId, almacenDestinoId, usuarioId, concepto, salidaDocId)
                    CruzarDocumentos(cn, tx, salidaDocId, entradaDocId)

                    Dim devolucionId As Integer
                    ' An ordenId of 0 or less is stored as NULL. The header keeps both document
                    ' ids.
                    Using cmd As New NpgsqlCommand(
                        "INSERT INTO maq_devoluciones (orden_id, maquilador_id, sucursal_id, almacen_maquila_id, " &
                        "almacen_destino_id, documento_salida_id, documento_entrada_id, usuario_id, observaciones) " &
                        "VALUES (@orden,@maq,@suc,@almq,@almd,@sal,@ent,@usr,@obs)", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@orden", If(ordenId.HasValue AndAlso ordenId.Value > 0, CType(ordenId.Value, Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@maq", maquiladorId)
                        cmd.Parameters.AddWithValue("@suc", mq.SucursalId)
                        cmd.Parameters.AddWithValue("@almq", mq.AlmacenId)
                        cmd.Parameters.AddWithValue("@almd", almacenDestinoId)
                        cmd.Parameters.AddWithValue("@sal", salidaDocId)
                        cmd.Parameters.AddWithValue("@ent", entradaDocId)
                        cmd.Parameters.AddWithValue("@usr", usuarioId)
                        cmd.Parameters.AddWithValue("@obs", If(String.IsNullOrWhiteSpace(observaciones), CType(DBNull.Value, Object), CType(observaciones.Trim(), Object)))
                        cmd.ExecuteNonQuery()
                        devolucionId = CInt(CompatibilidadPg.LastInsertedId(cmd))
                    End Using

                    Dim renglon As Integer = 0
                    For Each l In lineas
                        renglon += 1
                        ' Returned material enters the destination at the current catalog average
                        ' cost, which is also stored on the detail row.
                        Dim datos = ObtenerDatosArticulo(cn, tx, l.ArticuloId)
                        ' Each line leaves the maquila warehouse and enters the destination with
                        ' the same quantity and unit. The detail rows saved here feed the unlinked
                        ' pool that ObtenerEnviosPendientes drains.
                        InventarioPos.RegistrarSalida(cn, tx, l.ArticuloId, mq.AlmacenId, l.Cantidad, "MS0104", salidaDocId, almacenDestinoId, concepto, usuarioId, l.UnidadId, Nothing, False, Nothing, False)
                        InventarioPos.RegistrarEntrada(cn, tx, l.ArticuloId, almacenDestinoId, l.Cantidad, datos.Item3, "ME0104", entradaDocId, mq.AlmacenId, concepto, usuarioId, l.UnidadId, Nothing, False, Nothing)
                        Using cmd As New NpgsqlCommand(
                            "INSERT INTO maq_devoluciones_detalle (devolucion_id, renglon, articulo_id, codigo_articulo, " &
                            "descripcion_articulo, cantidad, unidad_id, costo_unitario) " &
                            "VALUES (@d,@r,@a,@cod,@desc,@cant,@uni,@costo)", cn)
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@d", devolucionId)
                            cmd.Parameters.AddWithValue("@r", renglon)
                            cmd.Parameters.AddWithValue("@a", l.ArticuloId)
                            cmd.Parameters.AddWithValue("@cod", datos.Item1)
                            cmd.Parameters.AddWithValue("@desc", datos.Item2)
                            cmd.Parameters.AddWithValue("@cant", l.Cantidad)
                            cmd.Parameters.AddWithValue("@uni", If(l.UnidadId.HasValue AndAlso l.UnidadId.Value > 0, CType(l.UnidadId.Value, Object), DBNull.Value))
                            cmd.Parameters.AddWithValue("@costo", datos.Item3)
                            cmd.ExecuteNonQuery()
                        End Using
                    Next

                    tx.Commit()
                    ' The log entry is written only after the devolucion commits.
                    Bitacora.RegistrarBitacora("DEVOLUCION_MAQUILA", "maq_devoluciones", devolucionId, mq.ProveedorNombre & ": " & lineas.Count & " renglon(es), documentos " & salidaDocId & "/" & entradaDocId)
                    Return devolucionId
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

#End Region

#Region "Consultas de reportes"

    ''' <summary>
    ''' Recepciones de maquila por rango de fechas, estatus y maquilador. Los
    ''' productos de cada recepcion salen concatenados en codigo_articulo y articulo.
    ''' </summary>
    Public Function ObtenerRecepciones(maquiladorId As Integer?, estatus As String, desde As Date, hasta As Date) As DataTable
        ' The product code and name columns are built with STRING_AGG over the per-product rows,
        ' ordered by renglon and joined with " + ". A recepcion with no product rows shows NULL in
        ' both. The names prefer nombre_corto and append the quantity without trailing zeros.
        Dim dt As New DataTable()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim sql As String =
                "SELECT r.id, r.fecha, p.nombre maquilador, " &
                "(SELECT STRING_AGG(a2.codigo, ' + ' ORDER BY rp.renglon) FROM maq_recepciones_productos rp INNER JOIN cat_articulos a2 ON a2.id = rp.articulo_id WHERE rp.recepcion_id = r.id) codigo_articulo, " &
                "(SELECT STRING_AGG(COALESCE(NULLIF(a2.nombre_corto,''), a2.descripcion) || ' ' || TRIM(TO_CHAR(rp.cantidad, 'FM999,999,990.######')), ' + ' ORDER BY rp.renglon) FROM maq_recepciones_productos rp INNER JOIN cat_articulos a2 ON a2.id = rp.articulo_id WHERE rp.recepcion_id = r.id) articulo, " &
                "r.cantidad_recibida, r.costo_materiales, r.importe_maquila, r.importe_iva, " &
                "(r.costo_materiales + r.importe_maquila) costo_total, r.costo_unitario_pt, " &
                "almq.nombre almacen_maquila, almpt.nombre almacen_producto_terminado, " &
                "r.documento_cxp_id, r.estatus, COALESCE(r.observaciones,'') observaciones " &
                "FROM maq_recepciones r " &
                "INNER JOIN maq_maquiladores m ON m.id = r.maquilador_id " &
                "INNER JOIN cat_proveedores p ON p.id = m.proveedor_id " &
                "INNER JOIN cat_almacenes almq ON almq.id = r.almacen_maquila_id " &
                "INNER JOIN cat_almacenes almpt ON almpt.id = r.almacen_pt_id " &
                "WHERE r.fecha >= @desde AND r.fecha < (@hasta + INTERVAL '1 DAY')"
            ' Both filters are optional. A blank estatus means all statuses; otherwise it must
            ' match the stored text exactly.
            If maquiladorId.HasValue Then sql &= " AND r.maquilador_id=@maq"
            If Not String.IsNullOrWhiteSpace(estatus) Then sql &= " AND r.estatus=@est"
            ' Filtro de seguridad por almacen sobre el almacen de maquila y el de
            ' producto terminado.
            sql &= Sesion.FragmentoFiltroAlmacenes("almq.id", "almpt.id")
            ' Sesion.FragmentoFiltroAlmacenes is appended after the optional filters and before
            ' the ORDER BY, limiting rows by both the maquila and the PT warehouse.
            sql &= " ORDER BY r.fecha DESC, r.id DESC"
            Using da As New NpgsqlDataAdapter(sql, cn)
                ' Only the date part is used. Rows run from desde at 00:00 up to, but not
                ' including, the day after hasta, so hasta's whole day is included and desde =
                ' hasta returns that one day.
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                If maquiladorId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@maq", maquiladorId.Value)
                If Not String.IsNullOrWhiteSpace(estatus) Then da.SelectCommand.Parameters.AddWithValue("@est", estatus)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Returns the consumption lines of one recepcion in renglon order. diferencia is declared
    ''' minus theoretical, so 12 declared against 10 theoretical gives 2. The product name prefers
    ''' nombre_corto, then the description, then an empty string.
    ''' </summary>
    Public Function ObtenerDetalleRecepcion(recepcionId As Integer) As DataTable
        Dim dt As New DataTable()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter(
                "SELECT d.renglon, d.codigo_insumo, d.descripcion_insumo, d.cantidad_teorica, " &
                "d.cantidad_declarada, (d.cantidad_declarada - d.cantidad_teorica) diferencia, " &
                "COALESCE(u.codigo,'') unidad, d.costo_unitario, d.importe, " &
                "COALESCE(NULLIF(ap.nombre_corto,''), ap.descripcion, '') para_producto " &
                "FROM maq_recepciones_detalle d " &
                "LEFT JOIN cat_unidades_medida u ON u.id = d.unidad_id " &
                "LEFT JOIN cat_articulos ap ON ap.id = d.producto_articulo_id " &
                "WHERE d.recepcion_id=@id ORDER BY d.renglon", cn)
                da.SelectCommand.Parameters.AddWithValue("@id", recepcionId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Lists envios in the same inclusive date range as ObtenerRecepciones. The line count and
    ''' amount come from subqueries on the detail rows, using the cost captured at send time; an
    ''' envio without lines shows 0 and 0.
    ''' </summary>
    Public Function ObtenerEnvios(maquiladorId As Integer?, desde As Date, hasta As Date) As DataTable
        Dim dt As New DataTable()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim sql As String =
                "SELECT e.id, e.fecha, p.nombre maquilador, alo.nombre almacen_origen, almq.nombre almacen_maquila, " &
                "(SELECT COUNT(*) FROM maq_envios_detalle d WHERE d.envio_id = e.id) renglones, " &
                "(SELECT COALESCE(SUM(d.cantidad * d.costo_unitario),0) FROM maq_envios_detalle d WHERE d.envio_id = e.id) importe, " &
                "e.documento_salida_id, e.documento_entrada_id, COALESCE(e.observaciones,'') observaciones " &
                "FROM maq_envios e " &
                "INNER JOIN maq_maquiladores m ON m.id = e.maquilador_id " &
                "INNER JOIN cat_proveedores p ON p.id = m.proveedor_id " &
                "INNER JOIN cat_almacenes alo ON alo.id = e.almacen_origen_id " &
                "INNER JOIN cat_almacenes almq ON almq.id = e.almacen_maquila_id " &
                "WHERE e.fecha >= @desde AND e.fecha < (@hasta + INTERVAL '1 DAY')"
            If maquiladorId.HasValue Then sql &= " AND e.maquilador_id=@maq"
            ' Filtro de seguridad por almacen sobre el origen y el almacen de maquila.
            sql &= Sesion.FragmentoFiltroAlmacenes("alo.id", "almq.id")
            ' The warehouse filter covers both the origin and the maquila warehouse before
            ' ordering newest first.
            sql &= " ORDER BY e.fecha DESC, e.id DESC"
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                If maquiladorId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@maq", maquiladorId.Value)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Lines of one envio with their amount (quantity × cost captured at send time) and the
    ''' destination product. The destination prefers nombre_corto, and an empty string means the
    ''' line had none.
    ''' </summary>
    Public Function ObtenerDetalleEnvio(envioId As Integer) As DataTable
        Dim dt As New DataTable()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter(
                "SELECT d.renglon, d.codigo_articulo, d.descripcion_articulo, d.cantidad, " &
                "COALESCE(u.codigo,'') unidad, d.costo_unitario, (d.cantidad * d.costo_unitario) importe, " &
                "COALESCE(NULLIF(ad.nombre_corto,''), ad.descripcion, '') para_producto " &
                "FROM maq_envios_detalle d " &
                "LEFT JOIN cat_unidades_medida u ON u.id = d.unidad_id " &
                "LEFT JOIN cat_articulos ad ON ad.id = d.articulo_destino_id " &
                "WHERE d.envio_id=@id ORDER BY d.renglon", cn)
                da.SelectCommand.Parameters.AddWithValue("@id", envioId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Material que cada maquilador activo aun tiene en su almacen de maquila: la
    ''' existencia viva del almacen, valuada al costo_promedio actual, con el
    ''' filtro de seguridad por almacen.
    ''' </summary>
    Public Function ObtenerSaldosMaquiladores(maquiladorId As Integer?) As DataTable
        ' Only active maquiladores and non-zero stock are listed. Amounts use the current average
        ' cost, so the same stock is valued differently after the cost changes. The unit shown is
        ' the article's base unit.
        Dim dt As New DataTable()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim sql As String =
                "SELECT m.id maquilador_id, p.codigo codigo_proveedor, p.nombre maquilador, " &
                "alm.codigo codigo_almacen, alm.nombre almacen, " &
                "a.codigo codigo_articulo, a.descripcion articulo, " &
                "e.existencia, COALESCE(u.codigo,'') unidad, a.costo_promedio, " &
                "(e.existencia * a.costo_promedio) importe " &
                "FROM maq_maquiladores m " &
                "INNER JOIN cat_proveedores p ON p.id = m.proveedor_id " &
                "INNER JOIN cat_almacenes alm ON alm.id = m.almacen_id " &
                "INNER JOIN cat_existencias_articulo e ON e.almacen_id = m.almacen_id " &
                "INNER JOIN cat_articulos a ON a.id = e.articulo_id " &
                "LEFT JOIN cat_unidades_medida u ON u.id = a.unidad_base_id " &
                "WHERE m.activo=true AND e.existencia <> 0"
            If maquiladorId.HasValue Then sql &= " AND m.id=@maq"
            ' The warehouse filter applies to the maquila warehouse only.
            sql &= Sesion.FragmentoFiltroAlmacenes("alm.id")
            sql &= " ORDER BY p.nombre, a.descripcion"
            Using da As New NpgsqlDataAdapter(sql, cn)
                If maquiladorId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@maq", maquiladorId.Value)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Reporte de rendimiento: lo declarado contra lo teorico, renglon a renglon,
    ''' de las recepciones aplicadas. Desviacion_pct positivo significa que la
    ''' maquila declaro consumir de mas sobre lo teorico.
    ''' </summary>
    Public Function ObtenerReporteRendimiento(maquiladorId As Integer?, articuloId As Integer?, desde As Date, hasta As Date) As DataTable
        ' Only 'APLICADA' recepciones in the inclusive date range are included. Each line joins to
        ' its product row through producto_articulo_id, falling back to the header article. The
        ' inner join drops recepciones without product rows. desviacion_pct is (declared −
        ' theoretical) / theoretical × 100, so 12 against 10 gives 20.00, and a theoretical value
        ' of 0 gives NULL.
        Dim dt As New DataTable()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim sql As String =
                "SELECT p.nombre maquilador, a.codigo codigo_producto, a.descripcion producto, " &
                "r.id recepcion_id, r.fecha, rp.cantidad cantidad_recibida, " &
                "d.codigo_insumo, d.descripcion_insumo, d.cantidad_teorica, d.cantidad_declarada, " &
                "(d.cantidad_declarada - d.cantidad_teorica) diferencia, " &
                "CASE WHEN d.cantidad_teorica > 0 " &
                "     THEN ROUND((d.cantidad_declarada - d.cantidad_teorica) / d.cantidad_teorica * 100, 2) " &
                "     ELSE NULL END desviacion_pct, " &
                "d.costo_unitario, d.importe, rp.costo_unitario_pt " &
                "FROM maq_recepciones_detalle d " &
                "INNER JOIN maq_recepciones r ON r.id = d.recepcion_id " &
                "INNER JOIN maq_recepciones_productos rp ON rp.recepcion_id = r.id AND rp.articulo_id = COALESCE(d.producto_articulo_id, r.articulo_id) " &
                "INNER JOIN maq_maquiladores m ON m.id = r.maquilador_id " &
                "INNER JOIN cat_proveedores p ON p.id = m.proveedor_id " &
                "INNER JOIN cat_articulos a ON a.id = rp.articulo_id " &
                "WHERE r.estatus = 'APLICADA' AND r.fecha >= @desde AND r.fecha < (@hasta + INTERVAL '1 DAY')"
            ' Both filters are optional. The article filter works on the product row, so in a
            ' multi-product recepcion it keeps only that product's lines.
            If maquiladorId.HasValue Then sql &= " AND r.maquilador_id=@maq"
            If articuloId.HasValue Then sql &= " AND rp.articulo_id=@art"
            sql &= " ORDER BY p.nombre, r.fecha DESC, r.id DESC, d.renglon"
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                If maquiladorId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@maq", maquiladorId.Value)
                If articuloId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@art", articuloId.Value)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

#End Region

#Region "Helpers privados"

    ' Crea el documento de inventario (cabecera) de un movimiento de maquila: folio
    ' y serie por almacen y tipo, moneda predeterminada y estatus LIQUIDADO.
    ' Devuelve el id del documento.
    Private Function CrearDocumentoInventario(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                              tipoDocumentoId As Integer, sucursalId As Integer,
                                              almacenId As Integer, usuarioId As Integer,
                                              concepto As String, documentoReferenciaId As Long?) As Long
        ' Every maquila document is stamped with the default currency and the next serie and folio
        ' for its branch, type and warehouse. All of this runs inside the caller's transaction.
        Dim monedaId As Integer = CajaPos.ObtenerMonedaPredeterminadaId(cn, tx)
        Dim folio = DocumentosPos.ObtenerSiguienteFolioPorAlmacen(cn, tx, sucursalId, tipoDocumentoId, almacenId)
        ' Documents are inserted with estatus 'LIQUIDADO'. A reference of Nothing is stored as
        ' NULL, which is the case for the first document of each pair until CruzarDocumentos fills
        ' it in.
        Using cmd As New NpgsqlCommand(
            "INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, almacen_id, folio, serie, usuario_id, " &
            "moneda_id, estatus, observaciones, documento_referencia_id) " &
            "VALUES (@tipo, @suc, @alm, @folio, @serie, @usr, @mon, 'LIQUIDADO', @obs, @ref)", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@tipo", tipoDocumentoId)
            cmd.Parameters.AddWithValue("@suc", sucursalId)
            cmd.Parameters.AddWithValue("@alm", almacenId)
            cmd.Parameters.AddWithValue("@folio", folio.Item2)
            cmd.Parameters.AddWithValue("@serie", folio.Item1)
            cmd.Parameters.AddWithValue("@usr", usuarioId)
            cmd.Parameters.AddWithValue("@mon", monedaId)
            cmd.Parameters.AddWithValue("@obs", concepto)
            cmd.Parameters.AddWithValue("@ref", If(documentoReferenciaId.HasValue, CType(documentoReferenciaId.Value, Object), DBNull.Value))
            cmd.ExecuteNonQuery()
            ' The new id is returned as Long and is later stored on the envio, recepcion or
            ' devolucion header.
            Return CompatibilidadPg.LastInsertedId(cmd)
        End Using
    End Function

    ' Cruza los dos documentos de la transferencia (cada uno apunta al otro).
    Private Sub CruzarDocumentos(cn As NpgsqlConnection, tx As NpgsqlTransaction, documentoId As Long, contraparteId As Long)
        ' Only documentoId is updated. The counterpart already references it because it was
        ' created with that reference, so together the two become mutually linked.
        Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET documento_referencia_id=@ref WHERE id=@id", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@ref", contraparteId)
            cmd.Parameters.AddWithValue("@id", documentoId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Returns (codigo, descripcion, costo_promedio), with a NULL average cost read as 0. An
    ''' unknown article throws, which aborts the caller's transaction.
    ''' </summary>
    Private Function ObtenerDatosArticulo(cn As NpgsqlConnection, tx As NpgsqlTransaction, articuloId As Integer) As Tuple(Of String, String, Decimal)
        Using cmd As New NpgsqlCommand("SELECT codigo, descripcion, COALESCE(costo_promedio,0) FROM cat_articulos WHERE id=@a", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@a", articuloId)
            Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                If Not rd.Read() Then Throw New InvalidOperationException("Articulo no encontrado: " & articuloId)
                Return Tuple.Create(rd.GetString(0), rd.GetString(1), rd.GetDecimal(2))
            End Using
        End Using
    End Function

    Private Function ExisteTablaRecetas(cn As NpgsqlConnection, Optional tx As NpgsqlTransaction = Nothing) As Boolean
        ' The check looks only in the current schema for a table named pro_recetas. A COUNT above
        ' 0 means recipes can be queried.
        Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM information_schema.tables WHERE table_schema = current_schema() AND table_name = 'pro_recetas'", cn)
            cmd.Transaction = tx
            Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    Private Function ObtenerRecetaIdOpcional(cn As NpgsqlConnection, tx As NpgsqlTransaction, articuloId As Integer) As Integer
        ' Returns 0 when the recipe table is absent or the article has no active recipe; callers
        ' store 0 as NULL. With several active recipes, ExecuteScalar takes the first row
        ' returned.
        If Not ExisteTablaRecetas(cn, tx) Then Return 0
        Using cmd As New NpgsqlCommand("SELECT id FROM pro_recetas WHERE articulo_id=@a AND activo=true", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@a", articuloId)
            Dim resultado = cmd.ExecuteScalar()
            Return If(resultado Is Nothing OrElse IsDBNull(resultado), 0, Convert.ToInt32(resultado))
        End Using
    End Function

#End Region

End Module
