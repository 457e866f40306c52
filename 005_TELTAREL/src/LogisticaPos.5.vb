' Database helpers for the logistics and workshop area. The code saves vehicles, checking the
' Carta Porte data first and keeping a history of each insurance policy. It also serves lookups of
' branches, clients, spare-parts warehouses and articles, filtered by the session's company
' through Sesion.FragmentoFiltroEmpresa. It suggests restock quantities and moves workshop orders
' between configurable open statuses. Every public function here opens its own connection from
' Conexion.ObtenerConexion. The two private helpers instead take an already open connection and
' transaction from the caller, so their reads run inside that caller's transaction.
Imports Npgsql
Imports NpgsqlTypes

Partial Public Module LogisticaPos

    ''' <summary>Alta/edición de un vehículo. Devuelve el id del vehículo.</summary>
    Public Function GuardarVehiculo(id As Integer, placa As String, numeroEconomico As String,
                                    marca As String, modelo As String, anio As Integer?,
                                    sucursalId As Integer?, aseguradora As String,
                                    numeroPoliza As String, polizaDesde As Date, polizaHasta As Date,
                                    verificacionHasta As Date, kilometraje As Decimal,
                                    activo As Boolean,
                                    configVehicularClave As String, permisoSctTipo As String,
                                    permisoSctNumero As String, pesoBrutoVehicular As Decimal,
                                    Optional aplicaCartaPorte As Boolean = False,
                                    Optional numeroSerie As String = Nothing,
                                    Optional uso As String = Nothing,
                                    Optional propietario As String = Nothing,
                                    Optional sinPlaca As Boolean = False) As Integer
        ' Si la unidad se marca para Carta Porte, los datos de autotransporte, permiso SCT
        ' y póliza son obligatorios.
        If aplicaCartaPorte Then
            ' All missing Carta Porte fields are collected first, so a single exception names
            ' every gap at once. The model year must be present and positive, and the gross weight
            ' must be greater than zero.
            Dim faltantes As New List(Of String)
            If String.IsNullOrWhiteSpace(configVehicularClave) Then faltantes.Add("configuracion vehicular (c_ConfigAutotransporte)")
            If String.IsNullOrWhiteSpace(permisoSctTipo) Then faltantes.Add("tipo de permiso SCT (c_TipoPermiso)")
            If String.IsNullOrWhiteSpace(permisoSctNumero) Then faltantes.Add("numero de permiso SCT")
            If String.IsNullOrWhiteSpace(aseguradora) Then faltantes.Add("aseguradora de responsabilidad civil")
            If String.IsNullOrWhiteSpace(numeroPoliza) Then faltantes.Add("numero de poliza")
            If Not anio.HasValue OrElse anio.Value <= 0 Then faltantes.Add("anio del modelo")
            If pesoBrutoVehicular <= 0 Then faltantes.Add("peso bruto vehicular")
            If faltantes.Count > 0 Then
                ' This is thrown before any connection is opened, so a rejected Carta Porte unit
                ' leaves the database untouched.
                Throw New InvalidOperationException("Esta unidad esta marcada para Carta Porte y le falta: " & String.Join(", ", faltantes) & ". Captura esos datos o quita la marca de Carta Porte.")
            End If
        End If
        ' An id of 0 selects the INSERT. Any other id updates that row and is also the value
        ' returned.
        Dim esNuevo = (id = 0)
        ' Pólizas de responsabilidad civil van 1:N (pueden ser varias en fechas distintas).
        ' Las columnas planas del vehículo representan la póliza "actual".
        Dim sql = If(esNuevo,
            "INSERT INTO log_vehiculos(placa,numero_economico,marca,modelo,anio,sucursal_id,aseguradora,numero_poliza,poliza_vigencia_desde,poliza_vigencia_hasta,verificacion_vigencia_hasta,kilometraje_actual,activo,config_vehicular_clave,permiso_sct_tipo,permiso_sct_numero,peso_bruto_vehicular,aplica_carta_porte,numero_serie,uso,propietario,sin_placa) VALUES(@placa,@numEco,@marca,@modelo,@anio,@suc,@aseg,@poliza,@polDesde,@polHasta,@verifHasta,@km,@activo,@configVeh,@permisoTipo,@permisoNum,@pesoBruto,@aplicaCp,@serie,@uso,@propietario,@sinPlaca)",
            "UPDATE log_vehiculos SET placa=@placa,numero_economico=@numEco,marca=@marca,modelo=@modelo,anio=@anio,sucursal_id=@suc,aseguradora=@aseg,numero_poliza=@poliza,poliza_vigencia_desde=@polDesde,poliza_vigencia_hasta=@polHasta,verificacion_vigencia_hasta=@verifHasta,kilometraje_actual=@km,activo=@activo,config_vehicular_clave=@configVeh,permiso_sct_tipo=@permisoTipo,permiso_sct_numero=@permisoNum,peso_bruto_vehicular=@pesoBruto,aplica_carta_porte=@aplicaCp,numero_serie=@serie,uso=@uso,propietario=@propietario,sin_placa=@sinPlaca WHERE id=@id")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@aplicaCp", aplicaCartaPorte)
                ' @id is only bound for the UPDATE, because the INSERT text never references it.
                If Not esNuevo Then cmd.Parameters.AddWithValue("@id", id)
                ' The plate is trimmed and upper-cased without a blank check, so placa must not be
                ' Nothing; for example " abc123 " is stored as "ABC123".
                cmd.Parameters.AddWithValue("@placa", placa.Trim().ToUpperInvariant())
                ' Blank or whitespace-only optional texts are sent as NULL rather than as empty
                ' strings. The CType to Object gives both branches of If a common type.
                cmd.Parameters.AddWithValue("@numEco", If(Not String.IsNullOrWhiteSpace(numeroEconomico), numeroEconomico.Trim(), CType(DBNull.Value, Object)))
                cmd.Parameters.AddWithValue("@marca", If(Not String.IsNullOrWhiteSpace(marca), marca.Trim(), CType(DBNull.Value, Object)))
                cmd.Parameters.AddWithValue("@modelo", If(Not String.IsNullOrWhiteSpace(modelo), modelo.Trim(), CType(DBNull.Value, Object)))
                cmd.Parameters.AddWithValue("@anio", If(anio.HasValue, CType(anio.Value, Object), CType(DBNull.Value, Object)))
                cmd.Parameters.AddWithValue("@suc", If(sucursalId.HasValue, CType(sucursalId.Value, Object), CType(DBNull.Value, Object)))
                cmd.Parameters.AddWithValue("@aseg", If(Not String.IsNullOrWhiteSpace(aseguradora), aseguradora.Trim(), CType(DBNull.Value, Object)))
                cmd.Parameters.AddWithValue("@poliza", If(Not String.IsNullOrWhiteSpace(numeroPoliza), numeroPoliza.Trim(), CType(DBNull.Value, Object)))
                ' The date parameters are not nullable, so they are always written; .Date drops
                ' any time portion.
                cmd.Parameters.AddWithValue("@polDesde", polizaDesde.Date)
                cmd.Parameters.AddWithValue("@polHasta", polizaHasta.Date)
                cmd.Parameters.AddWithValue("@verifHasta", verificacionHasta.Date)
                cmd.Parameters.AddWithValue("@km", kilometraje)
                cmd.Parameters.AddWithValue("@activo", activo)
                ' The vehicle configuration key and the SCT permit type are stored as given,
                ' without trimming; only a blank value becomes NULL.
                cmd.Parameters.AddWithValue("@configVeh", If(Not String.IsNullOrWhiteSpace(configVehicularClave), configVehicularClave, CType(DBNull.Value, Object)))
                cmd.Parameters.AddWithValue("@permisoTipo", If(Not String.IsNullOrWhiteSpace(permisoSctTipo), permisoSctTipo, CType(DBNull.Value, Object)))
                cmd.Parameters.AddWithValue("@permisoNum", If(Not String.IsNullOrWhiteSpace(permisoSctNumero), permisoSctNumero.Trim(), CType(DBNull.Value, Object)))
                cmd.Parameters.AddWithValue("@pesoBruto", pesoBrutoVehicular)
                ' The serial number is normalised like the plate: trimmed and upper-cased.
                cmd.Parameters.AddWithValue("@serie", If(Not String.IsNullOrWhiteSpace(numeroSerie), numeroSerie.Trim().ToUpperInvariant(), CType(DBNull.Value, Object)))
                cmd.Parameters.AddWithValue("@uso", If(Not String.IsNullOrWhiteSpace(uso), uso.Trim(), CType(DBNull.Value, Object)))
                cmd.Parameters.AddWithValue("@propietario", If(Not String.IsNullOrWhiteSpace(propietario), propietario.Trim(), CType(DBNull.Value, Object)))
                cmd.Parameters.AddWithValue("@sinPlaca", sinPlaca)
                cmd.ExecuteNonQuery()
                ' A new row's id comes from CompatibilidadPg.LastInsertedId on the same command.
                ' An update keeps the id it was given.
                Dim vehiculoId = If(esNuevo, CInt(CompatibilidadPg.LastInsertedId(cmd)), id)
                ' Registrar/actualizar la póliza en el histórico (una fila por vehículo+póliza).
                If Not String.IsNullOrWhiteSpace(numeroPoliza) AndAlso Not String.IsNullOrWhiteSpace(aseguradora) Then
                    ' The key (vehiculo_id, numero_poliza) makes re-saving the same policy
                    ' overwrite its insurer, dates and vigente flag, while a new number adds a row
                    ' and older rows stay. vigente is computed when the row is saved; a
                    ' polizaHasta of yesterday stores false. contratante is only set on the first
                    ' insert, because the conflict branch does not update it. This statement runs
                    ' on the same connection without a transaction, so the vehicle row is already
                    ' written if this statement fails.
                    Using cmdPol As New NpgsqlCommand("INSERT INTO log_vehiculo_polizas(vehiculo_id,aseguradora,numero_poliza,vigencia_desde,vigencia_hasta,contratante,vigente) VALUES(@v,@aseg,@poliza,@d,@h,@prop,(@h >= CURRENT_DATE)) ON CONFLICT (vehiculo_id,numero_poliza) DO UPDATE SET aseguradora=EXCLUDED.aseguradora, vigencia_desde=EXCLUDED.vigencia_desde, vigencia_hasta=EXCLUDED.vigencia_hasta, vigente=EXCLUDED.vigente", cn)
                        cmdPol.Parameters.AddWithValue("@v", vehiculoId)
                        cmdPol.Parameters.AddWithValue("@aseg", aseguradora.Trim())
                        cmdPol.Parameters.AddWithValue("@poliza", numeroPoliza.Trim())
                        cmdPol.Parameters.AddWithValue("@d", polizaDesde.Date)
                        cmdPol.Parameters.AddWithValue("@h", polizaHasta.Date)
                        cmdPol.Parameters.AddWithValue("@prop", If(Not String.IsNullOrWhiteSpace(propietario), propietario.Trim(), CType(DBNull.Value, Object)))
                        cmdPol.ExecuteNonQuery()
                    End Using
                End If
                Return vehiculoId
            End Using
        End Using
    End Function

    ' ============================================================================
    '  Orden de Taller -> comprobante. Helpers para elegir sucursal/cliente/almacen
    '  y para capturar lineas de refacciones (Accesorios de pedido).
    ' ============================================================================

    Public Function ObtenerSucursalesParaEmbarque() As DataTable
        ' Returns the active branches, sorted by name. The company fragment is spliced between the
        ' WHERE condition and ORDER BY, so its text becomes part of the filter.
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter(
                "SELECT id, nombre, codigo_postal FROM sis_sucursales WHERE activo=true" & Sesion.FragmentoFiltroEmpresa("empresa_id", False) & " ORDER BY nombre", cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    Public Function ObtenerClientesParaEmbarque() As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter(
                "SELECT id, nombre, rfc, COALESCE(codigo_postal,'') codigo_postal FROM cat_clientes WHERE activo=true" & Sesion.FragmentoFiltroEmpresa("empresa_id", False) & " ORDER BY nombre", cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>El almacen de refacciones por defecto: el primero activo del tipo REFACCIONES de
    ''' la sucursal. 0 si no hay.</summary>
    Public Function ObtenerAlmacenRefaccionesPorDefecto(sucursalId As Integer) As Integer
        ' (a.sucursal_id = @s) DESC sorts the given branch's warehouses first, then ties are
        ' broken by lowest id. If that branch has none, the lowest-id REFACCIONES warehouse of
        ' another active branch is returned. For example, if branch 3 has warehouses 12 and 9, the
        ' result is 9. The result is 0 only when no active REFACCIONES warehouse exists in any
        ' active branch that passes the company filter.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT a.id FROM cat_almacenes a
INNER JOIN sis_sucursales s ON s.id=a.sucursal_id
WHERE a.tipo='REFACCIONES' AND a.activo=true AND s.activo=true" & Sesion.FragmentoFiltroEmpresa("s.empresa_id", False) & "
ORDER BY (a.sucursal_id = @s) DESC, a.id LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Dim res = cmd.ExecuteScalar()
                ' ExecuteScalar yields Nothing when no row matches, which maps to 0.
                Return If(res Is Nothing OrElse IsDBNull(res), 0, Convert.ToInt32(res))
            End Using
        End Using
    End Function

    ''' <summary>Almacenes de refacciones de las sucursales de la empresa (para que el tecnico
    ''' elija de donde tomar las refacciones de una orden de taller).</summary>
    Public Function ObtenerAlmacenesRefacciones(sucursalId As Integer) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The list uses the same branch-first ordering, then the warehouse's orden column,
            ' then id. The description reads "code - name (branch name)".
            Using da As New NpgsqlDataAdapter("SELECT a.id, CONCAT(a.codigo,' - ',a.nombre,' (',s.nombre,')') descripcion
FROM cat_almacenes a
INNER JOIN sis_sucursales s ON s.id=a.sucursal_id
WHERE a.tipo='REFACCIONES' AND a.activo=true AND s.activo=true" & Sesion.FragmentoFiltroEmpresa("s.empresa_id", False) & "
ORDER BY (a.sucursal_id = @s) DESC, a.orden, a.id", cn)
                da.SelectCommand.Parameters.AddWithValue("@s", sucursalId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' This runs inside the caller's transaction. It throws if the warehouse does not exist or has
    ''' no branch, so callers always get a real branch id.
    ''' </summary>
    Private Function SucursalDelAlmacen(cn As NpgsqlConnection, tx As NpgsqlTransaction, almacenId As Integer) As Integer
        Using cmd As New NpgsqlCommand("SELECT sucursal_id FROM cat_almacenes WHERE id=@id", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@id", almacenId)
            Dim res = cmd.ExecuteScalar()
            If res Is Nothing OrElse IsDBNull(res) Then Throw New InvalidOperationException("Almacen no encontrado.")
            Return Convert.ToInt32(res)
        End Using
    End Function

    ''' <summary>Busca articulos para el grid de refacciones del pedido. Incluye articulos con
    ''' tipo <c>REFACCION</c> y articulos que ya tienen renglon en el almacen (existencias previas).</summary>
    Public Function ObtenerArticulosRefaccion(filtro As String, almacenId As Integer) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' An article appears if it is active and either typed REFACCION or already has a stock
            ' row in the chosen warehouse; stock shows 0 when there is no row. The code match uses
            ' case-sensitive LIKE. The description match passes both sides through sin_acentos and
            ' uses ILIKE. At most 200 rows are returned.
            Using da As New NpgsqlDataAdapter("
SELECT a.id, a.codigo, a.descripcion, COALESCE(e.existencia,0) existencia, a.costo_promedio, a.tipo_producto
FROM cat_articulos a
LEFT JOIN cat_existencias_articulo e ON e.articulo_id=a.id AND e.almacen_id=@alm
WHERE a.activo=true
  AND (a.tipo_producto='REFACCION' OR e.articulo_id IS NOT NULL)
  AND (a.codigo LIKE @f OR sin_acentos(a.descripcion::text) ILIKE sin_acentos(@f))
ORDER BY a.descripcion
LIMIT 200", cn)
                da.SelectCommand.Parameters.AddWithValue("@alm", almacenId)
                ' The filter is wrapped in % on both sides, so Nothing or an empty string gives
                ' "%%" and matches every candidate. A % or _ typed by the user acts as a wildcard.
                da.SelectCommand.Parameters.AddWithValue("@f", "%" & If(filtro, "").Trim & "%")
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' When the order has no spare parts this returns at once without touching the database.
    ''' Otherwise the warehouse must exist and have the exact type REFACCIONES, checked inside the
    ''' caller's transaction.
    ''' </summary>
    Private Sub ValidarAlmacenRefacciones(cn As NpgsqlConnection, tx As NpgsqlTransaction, almacenId As Integer, hayRefacciones As Boolean)
        If Not hayRefacciones Then Return
        Using cmd As New NpgsqlCommand("SELECT tipo, nombre FROM cat_almacenes WHERE id=@id", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@id", almacenId)
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then Throw New InvalidOperationException("Almacen de refacciones no encontrado.")
                If dr.GetString(0) <> "REFACCIONES" Then
                    Throw New InvalidOperationException("El almacen '" & dr.GetString(1) & "' no es de tipo REFACCIONES. Marca el almacen de refacciones en Catalogos > Almacenes antes de surtir una orden de taller.")
                End If
            End Using
        End Using
    End Sub

    ''' <summary>Refacciones que requieren reabastecimiento en un almacen dado: articulos marcados
    ''' como <c>tipo_producto='REFACCION'</c> cuya existencia actual no pasa del
    ''' <c>punto_reorden</c> ni del <c>minimo</c>.</summary>
    Public Function ObtenerRefaccionesParaPedido(almacenId As Integer, Optional soloBajoMinimo As Boolean = True) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' sugerido refills to maximo when that is set, otherwise to punto_reorden, otherwise
            ' it is 0, and it never goes below 0. For example, maximo 10 with stock 4 suggests 6.
            ' maximo 0, reorden 5 and stock 7 gives -2, which GREATEST lifts to 0.
            Dim sql = "
SELECT a.id, a.codigo, a.descripcion,
       COALESCE(e.existencia,0) existencia,
       COALESCE(e.minimo,0) minimo, COALESCE(e.punto_reorden,0) punto_reorden, COALESCE(e.maximo,0) maximo,
       GREATEST(0, CASE WHEN COALESCE(e.maximo,0) > 0 THEN COALESCE(e.maximo,0) - COALESCE(e.existencia,0)
                        WHEN COALESCE(e.punto_reorden,0) > 0 THEN COALESCE(e.punto_reorden,0) - COALESCE(e.existencia,0)
                        ELSE 0 END) sugerido,
       a.costo_ultimo
FROM cat_articulos a
LEFT JOIN cat_existencias_articulo e ON e.articulo_id=a.id AND e.almacen_id=@alm
WHERE a.activo=true AND (a.tipo_producto='REFACCION' OR e.articulo_id IS NOT NULL)"
            If soloBajoMinimo Then
                ' A row is kept when stock is at or below the larger of minimo and punto_reorden.
                ' For example, minimo 2, reorden 5 and stock 5 is listed, but stock 6 is not. The
                ' second condition drops articles with neither limit set; without it, 0 <= 0 would
                ' list all of them.
                sql &= " AND COALESCE(e.existencia,0) <= GREATEST(COALESCE(e.minimo,0), COALESCE(e.punto_reorden,0))
                         AND (COALESCE(e.minimo,0) > 0 OR COALESCE(e.punto_reorden,0) > 0)"
            End If
            ' Results are sorted by description and capped at 500 rows in both modes.
            sql &= " ORDER BY a.descripcion LIMIT 500"
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@alm", almacenId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ' ----- Estados de la orden de taller (catalogo configurable) ------------------------
    ''' <summary>Lista de codigos de estatus abiertos (no finales) para los combos manuales.
    ''' Las transiciones finales (aplicar/cancelar) se hacen con sus botones.</summary>
    Public Function EstatusOrdenTallerAbiertos() As List(Of String)
        ' The open statuses keep the catalog's orden column, with id as the tie-breaker, so combos
        ' show them in the configured sequence.
        Dim lista As New List(Of String)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT codigo FROM log_estatus_orden_taller WHERE activo=true AND es_final=false ORDER BY orden, id", cn)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        lista.Add(rd.GetString(0))
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>Mueve la orden a un estatus abierto configurable (ej: PIEZAS, CITA_CLIENTE).
    ''' Valida que el estatus exista en el catalogo y no sea final. La aplicacion sigue siendo
    ''' <see cref="AplicarOrdenTaller"/> y la cancelacion <see cref="CancelarOrdenTaller"/>.</summary>
    Public Sub CambiarEstatusOrdenTaller(ordenId As Integer, nuevoEstatus As String, usuarioId As Integer, Optional motivo As String = "")
        ' Nothing becomes "", and the code is trimmed and upper-cased before the lookup and before
        ' being stored in the order.
        nuevoEstatus = (If(nuevoEstatus, "")).Trim().ToUpperInvariant()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim esFinal As Boolean
            Dim precedente As String = ""
            ' The ::citext cast makes the catalog match case-insensitive. The self-join returns
            ' the predecessor status code, or "" when no predecessor is configured.
            Using cmd As New NpgsqlCommand(
                "SELECT e.es_final, COALESCE(p.codigo,'') FROM log_estatus_orden_taller e LEFT JOIN log_estatus_orden_taller p ON p.id=e.estatus_precedente_id WHERE e.codigo=@c::citext AND e.activo=true", cn)
                cmd.Parameters.AddWithValue("@c", nuevoEstatus)
                Using rd = cmd.ExecuteReader()
                    If Not rd.Read() Then
                        Throw New ArgumentException("El estatus '" & nuevoEstatus & "' no existe en el catalogo de estados del taller, o esta inactivo.")
                    End If
                    esFinal = Convert.ToBoolean(rd.GetValue(0))
                    precedente = rd.GetString(1)
                End Using
            End Using
            ' Final states are rejected here, so this method never applies or cancels an order.
            If esFinal Then
                Throw New ArgumentException("'" & nuevoEstatus & "' es un estado final: no se pone a mano. Para aplicar usa 'Aplicar orden' y para cancelar 'Cancelar orden' -- esos mueven inventario y dinero.")
            End If
            Dim estatusActual As String
            ' This reads on the same connection but outside any transaction. A missing order makes
            ' ExecuteScalar return Nothing.
            Using cmd As New NpgsqlCommand("SELECT estatus FROM log_ordenes_taller WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", ordenId)
                Dim res = cmd.ExecuteScalar()
                If res Is Nothing Then Throw New InvalidOperationException("Orden de taller no encontrada.")
                estatusActual = res.ToString()
            End Using
            ' APLICADA and CANCELADA block every change regardless of how the catalog is
            ' configured.
            If estatusActual = "APLICADA" Then Throw New InvalidOperationException("La orden ya esta aplicada: sus refacciones ya salieron del almacen. Cancelala si hay que deshacerla.")
            If estatusActual = "CANCELADA" Then Throw New InvalidOperationException("La orden esta cancelada.")
            ' Respeta la secuencia configurable: si hay estatus precedente definido, la orden tiene
            ' que estar ahi (o ya en el destino, repetir es idempotente).
            If precedente <> "" AndAlso estatusActual <> precedente AndAlso estatusActual <> nuevoEstatus Then
                Dim nombrePrec = precedente
                ' This only makes the error message friendlier by showing the predecessor's
                ' display name; it falls back to the code if no name row is found.
                Using cmd As New NpgsqlCommand("SELECT nombre FROM log_estatus_orden_taller WHERE codigo=@c::citext", cn)
                    cmd.Parameters.AddWithValue("@c", precedente)
                    Dim res = cmd.ExecuteScalar()
                    If res IsNot Nothing Then nombrePrec = res.ToString()
                End Using
                Throw New InvalidOperationException("Para pasar a '" & nuevoEstatus & "' la orden tiene que venir de '" & nombrePrec & "' (asi esta configurado en Catalogos > Estados de orden de taller). Ahora esta en '" & estatusActual & "'.")
            End If
            ' The order's existence was confirmed above, so this update is expected to touch one
            ' row.
            Using cmd As New NpgsqlCommand("UPDATE log_ordenes_taller SET estatus=@est WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@est", nuevoEstatus)
                cmd.Parameters.AddWithValue("@id", ordenId)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' The log entry is written after the connection is closed, and only when the update did
        ' not throw. The text is the status plus the reason, for example "PIEZAS. Falta balata",
        ' or just the status when no reason is given.
        Bitacora.RegistrarBitacora("ESTATUS_ORDEN_TALLER", "ordenes_taller", ordenId, nuevoEstatus & If(String.IsNullOrWhiteSpace(motivo), "", ". " & motivo))
    End Sub

End Module
