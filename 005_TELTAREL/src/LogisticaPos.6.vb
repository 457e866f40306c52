Imports Npgsql

Partial Public Module LogisticaPos

    ' ============================================================================
    ' CATALOGO DE REFACCIONES (seed BASE, con datos SAT para que el XML de la
    ' Carta Porte salga completo) + PEDIDO A PROVEEDOR DE REFACCIONES + GASTOS
    ' DE EMBARQUE
    '
    ' Modulo Taller y Mantenimiento. El problema clasico de cualquier taller: el
    ' mecanico pide "la bujia" y nadie sabe si comprar del especifico (marca,
    ' medida, numero de parte) o uno generico. Y para la Carta Porte hay que dar
    ' la clave del SAT con la clave de unidad y el PESO de la refaccion.
    '
    ' NO se empuja basura al inventario. El seed crea las "cajas" (categorias)
    ' y unas refacciones BASE con codigo, clave SAT, clave de unidad y peso --
    ' y EXENTAS de stock. Las refacciones reales (con su marca y medida) las da
    ' de alta el taller clonando una base, que se guarda la info del SAT --
    ' misma entrada unica.
    ' ============================================================================

    ''' <summary>
    ''' Siembra el catalogo BASE de refacciones: las categorias (carpetas SAT) y
    ''' un articulo representativo por familia de refaccion, con su clave del SAT,
    ''' clave de unidad y peso -- que es justo lo que exige el XML de Carta Porte,
    ''' y por eso se mete una sola vez. ON CONFLICT actualiza por codigo, asi que
    ''' re-correrlo no duplica y no truena. NO crea existencia ni mov_inventario:
    ''' son articulos base; las refacciones reales (con su marca y medida) las da
    ''' de alta el taller clonando una de estas.
    ''' </summary>
    Public Function SembrarCatalogoRefacciones(empresaId As Integer, almacenRefaccionesId As Integer?,
                                      usuarioId As Integer) As String
        ' --- categorias (carpetas SAT) ---
        Dim cats() As (Codigo As String, Nombre As String) = {
            ("REF-LUB", "Refacciones - Lubricantes y aceites"),
            ("REF-FIL", "Refacciones - Filtros"),
            ("REF-FRE", "Refacciones - Sistema de frenos"),
            ("REF-SUS", "Refacciones - Suspension y direccion"),
            ("REF-LLA", "Refacciones - Llantas y neumaticos"),
            ("REF-ELE", "Refacciones - Electrico y baterias"),
            ("REF-MOT", "Refacciones - Motor y encendido"),
            ("REF-ENF", "Refacciones - Enfriamiento y mangueras"),
            ("REF-BAN", "Refacciones - Bandas y correas"),
            ("REF-CON", "Refacciones - Consumibles y ferreteria")}

        ' --- refacciones BASE: (codigo-guia, nombre-guia, categoria,
        '     clave SAT, clave de unidad SAT, unidad, PESO) ---
        Dim refs() As (Codigo As String, Nombre As String, Cat As String,
                       Sat As String, Satu As String, Unidad As String, Peso As Decimal) = {
            ("REF-LUB-001", "Aceite de motor 15W-40 (litro)", "REF-LUB", "15121501", "LTR", "Lt", 0.87D),
            ("REF-LUB-002", "Aceite de motor 20W-50 (litro)", "REF-LUB", "15121501", "LTR", "Lt", 0.88D),
            ("REF-LUB-003", "Aceite hidraulico (litro)", "REF-LUB", "15121504", "LTR", "Lt", 0.87D),
            ("REF-LUB-004", "Aceite de transmision (litro)", "REF-LUB", "15121501", "LTR", "Lt", 0.9D),
            ("REF-LUB-005", "Grasa multiproposito (kg)", "REF-LUB", "15121902", "KGM", "Kg", 1D),
            ("REF-LUB-006", "Lubricante en spray multiuso", "REF-LUB", "15121514", "H87", "Pz", 0.4D),
            ("REF-LUB-007", "Anticongelante / refrigerante (litro)", "REF-LUB", "15121807", "LTR", "Lt", 1.07D),
            ("REF-FIL-001", "Filtro de aceite", "REF-FIL", "40161500", "H87", "Pz", 0.5D),
            ("REF-FIL-002", "Filtro de aire", "REF-FIL", "40161505", "H87", "Pz", 0.8D),
            ("REF-FIL-003", "Filtro de combustible / diesel", "REF-FIL", "40161500", "H87", "Pz", 0.45D),
            ("REF-FIL-004", "Filtro separador de agua", "REF-FIL", "40161500", "H87", "Pz", 0.6D),
            ("REF-FIL-005", "Filtro de cabina", "REF-FIL", "40161505", "H87", "Pz", 0.3D),
            ("REF-FIL-006", "Filtro hidraulico", "REF-FIL", "40161500", "H87", "Pz", 0.7D),
            ("REF-FRE-001", "Balatas / almohadillas de disco (juego)", "REF-FRE", "25171713", "H87", "Pz", 3.5D),
            ("REF-FRE-002", "Zapatas de freno de tambor (juego)", "REF-FRE", "25171712", "H87", "Pz", 6.0D),
            ("REF-FRE-003", "Disco / rotor de freno", "REF-FRE", "25171715", "H87", "Pz", 8.0D),
            ("REF-FRE-004", "Tambor de freno", "REF-FRE", "25171714", "H87", "Pz", 15.0D),
            ("REF-FRE-005", "Liquido de frenos (litro)", "REF-FRE", "15121501", "LTR", "Lt", 1.04D),
            ("REF-FRE-006", "Kit de reparacion de frenos", "REF-FRE", "25171718", "H87", "Pz", 1.2D),
            ("REF-FRE-007", "Manguera / linea de freno", "REF-FRE", "25171716", "H87", "Pz", 0.4D),
            ("REF-SUS-001", "Amortiguador para camion", "REF-SUS", "25172003", "H87", "Pz", 5.0D),
            ("REF-SUS-002", "Amortiguador para automovil", "REF-SUS", "25172004", "H87", "Pz", 3.0D),
            ("REF-SUS-003", "Buje de suspension", "REF-SUS", "25172009", "H87", "Pz", 0.5D),
            ("REF-SUS-004", "Componente de suspension (generico)", "REF-SUS", "25172000", "H87", "Pz", 2.0D),
            ("REF-LLA-001", "Llanta para camion pesado", "REF-LLA", "25172503", "H87", "Pz", 60.0D),
            ("REF-LLA-002", "Llanta para automovil / camioneta", "REF-LLA", "25172504", "H87", "Pz", 10.0D),
            ("REF-LLA-003", "Neumatico (camara) para camion", "REF-LLA", "25172509", "H87", "Pz", 5.0D),
            ("REF-LLA-004", "Kit de reparacion de llantas", "REF-LLA", "25172511", "H87", "Pz", 0.5D),
            ("REF-ELE-001", "Bateria automotriz", "REF-ELE", "26111702", "H87", "Pz", 20.0D),
            ("REF-ELE-002", "Cable electrico automotriz (metro)", "REF-ELE", "26121600", "MTR", "Pz", 0.05D),
            ("REF-ELE-003", "Foco / lampara interior", "REF-ELE", "25173000", "H87", "Pz", 0.1D),
            ("REF-ELE-004", "Fusible automotriz", "REF-ELE", "26121600", "H87", "Pz", 0.01D),
            ("REF-MOT-001", "Bujia de encendido", "REF-MOT", "26101732", "H87", "Pz", 0.06D),
            ("REF-MOT-002", "Junta / empaque de motor", "REF-MOT", "31162800", "H87", "Pz", 0.2D),
            ("REF-MOT-003", "Preparacion contra oxido", "REF-MOT", "15121804", "H87", "Pz", 0.5D),
            ("REF-ENF-001", "Manguera de radiador", "REF-ENF", "25174006", "H87", "Pz", 0.6D),
            ("REF-ENF-002", "Refrigerante de motor (litro)", "REF-ENF", "25174004", "LTR", "Lt", 1.07D),
            ("REF-ENF-003", "Abrazadera de manguera", "REF-ENF", "31162906", "H87", "Pz", 0.05D),
            ("REF-ENF-004", "Componente de sistema de enfriamiento", "REF-ENF", "25174000", "H87", "Pz", 2.0D),
            ("REF-BAN-001", "Banda / correa en V", "REF-BAN", "26111801", "H87", "Pz", 0.4D),
            ("REF-BAN-002", "Banda de distribucion", "REF-BAN", "26111802", "H87", "Pz", 0.5D),
            ("REF-BAN-003", "Banda de transmision", "REF-BAN", "26111504", "H87", "Pz", 0.6D),
            ("REF-BAN-004", "Tensor de banda", "REF-BAN", "26111805", "H87", "Pz", 0.8D),
            ("REF-CON-001", "Tornilleria y ferreteria en general", "REF-CON", "31162800", "H87", "Pz", 0.05D),
            ("REF-CON-002", "Equipo para mantenimiento de vehiculo", "REF-CON", "25191700", "H87", "Pz", 1.0D),
            ("REF-CON-003", "Estopa / trapo de limpieza (kg)", "REF-CON", "31162800", "KGM", "Kg", 1.0D)}

        Dim nLineas = 0, nArts = 0, nAct = 0
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            Using tx = cn.BeginTransaction
                Try
                    ' Impuesto (IVA16) para las refacciones. Si no existe
                    ' (empresa sin catalogo sembrado), las deja sin impuesto.
                    Dim impId As Integer? = Nothing
                    ' Requires a positive rate and an active row. With no match, impId stays
                    ' Nothing and every category and article is written with a NULL tax.
                    Using ci As New NpgsqlCommand(
                        "SELECT id FROM cat_impuestos WHERE empresa_id=@e AND codigo='IVA16' AND tasa > 0 AND activo=true LIMIT 1", cn)
                        ci.Transaction = tx : ci.Parameters.AddWithValue("@e", empresaId)
                        Dim oIv = ci.ExecuteScalar()
                        If oIv IsNot Nothing AndAlso Not IsDBNull(oIv) Then impId = Convert.ToInt32(oIv)
                    End Using

                    ' --- 1) categorias ---
                    Dim lineaIds As New Dictionary(Of String, Integer)
                    For Each c In cats
                        ' New categories go in inactive and scoped to TALLER. On conflict only the
                        ' description changes, and the default warehouse changes only when one is
                        ' passed. An existing category keeps its impuesto_id and activo.
                        Using cin As New NpgsqlCommand(
                            "INSERT INTO cat_lineas_articulo (empresa_id, codigo, descripcion, impuesto_id, almacen_default_id, activo, ambitos) VALUES (@e, @c, @d, @imp, @alm, false, 'TALLER')
ON CONFLICT (empresa_id,codigo) DO UPDATE SET descripcion=EXCLUDED.descripcion, almacen_default_id=COALESCE(EXCLUDED.almacen_default_id, cat_lineas_articulo.almacen_default_id) RETURNING (xmax = 0)", cn)
                            cin.Transaction = tx
                            cin.Parameters.AddWithValue("@e", empresaId)
                            cin.Parameters.AddWithValue("@c", c.Codigo)
                            cin.Parameters.AddWithValue("@d", c.Nombre)
                            cin.Parameters.AddWithValue("@imp", If(impId.HasValue, CObj(impId.Value), DBNull.Value))
                            cin.Parameters.AddWithValue("@alm", If(almacenRefaccionesId.HasValue, CObj(almacenRefaccionesId.Value), DBNull.Value))
                            If CBool(cin.ExecuteScalar()) Then nLineas += 1
                        End Using
                        ' Re-reads the id after the upsert, so this works whether the row was
                        ' inserted or updated. The citext cast matches the code without regard to
                        ' case.
                        Using csel As New NpgsqlCommand(
                            "SELECT id FROM cat_lineas_articulo WHERE empresa_id=@e AND codigo=@c::citext", cn)
                            csel.Transaction = tx : csel.Parameters.AddWithValue("@e", empresaId)
                            csel.Parameters.AddWithValue("@c", c.Codigo)
                            lineaIds(c.Codigo) = Convert.ToInt32(csel.ExecuteScalar())
                        End Using
                    Next

                    ' --- 2) mapeo clave de unidad -> cat_unidades_medida.id ---
                    Dim unidadIds As New Dictionary(Of String, Integer)
                    ' Reads every unit in the table, with no company filter. If a code repeats,
                    ' the last row read wins.
                    Using cu As New NpgsqlCommand("SELECT codigo, id FROM cat_unidades_medida", cn)
                        cu.Transaction = tx
                        Using rdU = cu.ExecuteReader()
                            While rdU.Read() : unidadIds(rdU.GetString(0)) = rdU.GetInt32(1) : End While
                        End Using
                    End Using

                    ' --- 3) las refacciones BASE ---
                    For Each r In refs
                        ' A missing unit aborts the whole seed, and the Catch also rolls back the
                        ' categories already written. Units are matched by exact, case-sensitive
                        ' code ("Lt", "Kg", "Pz").
                        If Not unidadIds.ContainsKey(r.Unidad) Then
                            Throw New InvalidOperationException(
                                "No existe la unidad de medida '" & r.Unidad & "' en el catalogo. Creala antes de sembrar refacciones.")
                        End If
                        ' Sin stock, sin min/max y sin costo: es una base que el
                        ' taller clona, no lo que esta en la estanteria. El peso
                        ' y las claves SAT si van -- son los datos del SAT, y
                        ' para eso se mete el catalogo.
                        Using ca As New NpgsqlCommand(
                            "INSERT INTO cat_articulos
(empresa_id, codigo, descripcion, linea_id, unidad_base_id, tipo_producto, clave_prod_serv_sat, clave_unidad_sat, peso, impuesto_id, objeto_impuesto, activo)
VALUES (@e, @cod, @desc, @lin, @uni, 'REFACCION', @sat, @satu, @peso, @imp, '02', false)
ON CONFLICT (empresa_id,codigo) DO UPDATE SET descripcion=EXCLUDED.descripcion, linea_id=EXCLUDED.linea_id, tipo_producto='REFACCION',
  clave_prod_serv_sat=EXCLUDED.clave_prod_serv_sat, clave_unidad_sat=EXCLUDED.clave_unidad_sat, peso=EXCLUDED.peso RETURNING (xmax = 0)", cn)
                            ' New articles go in inactive. On conflict, impuesto_id,
                            ' unidad_base_id, objeto_impuesto and activo are left as stored, so a
                            ' re-run never changes those on an existing article.
                            ca.Transaction = tx
                            ca.Parameters.AddWithValue("@e", empresaId)
                            ca.Parameters.AddWithValue("@cod", r.Codigo)
                            ca.Parameters.AddWithValue("@desc", r.Nombre)
                            ca.Parameters.AddWithValue("@lin", lineaIds(r.Cat))
                            ca.Parameters.AddWithValue("@uni", unidadIds(r.Unidad))
                            ca.Parameters.AddWithValue("@sat", r.Sat)
                            ca.Parameters.AddWithValue("@satu", r.Satu)
                            ' The weight is for one base unit of the article, e.g. 0.87 for one
                            ' litre of 15W-40 oil.
                            ca.Parameters.AddWithValue("@peso", r.Peso)
                            ca.Parameters.AddWithValue("@imp", If(impId.HasValue, CObj(impId.Value), DBNull.Value))
                            If CBool(ca.ExecuteScalar()) Then nArts += 1 Else nAct += 1
                        End Using
                    Next
                    tx.Commit()
                Catch
                    tx.Rollback() : Throw
                End Try
            End Using
        End Using

        Dim resumen = nLineas & " categoria(s) nueva(s) de " & cats.Length &
            ", " & nArts & " refaccion(es) nueva(s) y " & nAct & " actualizada(s). " &
            "Todas con su clave del SAT, clave de unidad y peso -- que es justo lo que exige Carta Porte. " &
            "Son articulos BASE: clona el especifico (marca, medida, numero de parte) a partir del que le corresponda."
        ' Logged after the commit. A failure here cannot undo the seed, but the caller gets the
        ' exception instead of the summary.
        Bitacora.RegistrarBitacora("SEMBRAR_CATALOGO_REFACCIONES", "cat_articulos", "REFACCIONES", resumen)
        Return resumen
    End Function

    ''' <summary>
    ''' Places a supplier order into a parts warehouse and, when ordenTallerId is given, links it to
    ''' that workshop order. Returns the id of the registered document.
    ''' </summary>
    Public Function GenerarPedidoRefacciones(sucursalId As Integer, almacenRefaccionesId As Integer,
                                       proveedorId As Integer,
                                       lineas As List(Of LineaCompraDTO),
                                       observaciones As String,
                                       usuarioId As Integer,
                                       Optional ordenTallerId As Integer? = Nothing) As Long
        ' Null and empty lists are rejected before any connection is opened.
        If lineas Is Nothing OrElse lineas.Count = 0 Then
            Throw New InvalidOperationException("El pedido no tiene refacciones.")
        End If

        ' El pedido a proveedor de refacciones: trae a la bodega de refacciones
        ' lo que el mecanico pide. La sucursal del pedido sale del almacen de
        ' refacciones.
        Dim docId As Long
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            If Not Sesion.UsuarioTienePermiso(cn, usuarioId, "logTallerPedido") Then
                Throw New InvalidOperationException("No tienes permiso para lanzar pedidos de refacciones.")
            End If
            ' El almacen destino debe ser un almacen de refacciones; la sucursal
            ' del pedido se toma de ahi -- si llega una distinta, manda el almacen.
            ValidarAlmacenRefacciones(cn, Nothing, almacenRefaccionesId, True)
            ' The caller's sucursalId is discarded here. The branch always comes from the
            ' warehouse, so the document can never carry a branch other than the warehouse's.
            sucursalId = SucursalDelAlmacen(cn, Nothing, almacenRefaccionesId)
        End Using

        Dim obs = "Pedido de refacciones del taller"
        ' Example: ordenTallerId 15 and observaciones " urgente " give "Pedido de refacciones del
        ' taller (orden #15) - urgente".
        If ordenTallerId.HasValue Then obs &= " (orden #" & ordenTallerId.Value & ")"
        If Not String.IsNullOrWhiteSpace(observaciones) Then obs &= " - " & observaciones.Trim()

        ' Registra el documento con los renglones del pedido.
        docId = ComprasPos.RegistrarCompra("CN0101", proveedorId, sucursalId, almacenRefaccionesId, usuarioId,
            Nothing, lineas, obs, Nothing, Nothing, 0D, Nothing, 0D, 0D, False, Nothing)

        ' Ligar el documento a la orden de taller: si la orden esta en un
        ' estatus activo y no final, pasa a ESPERANDO_REFACCIONES.
        If ordenTallerId.HasValue Then
            ' The link runs on a new connection with no transaction, after RegistrarCompra has
            ' already returned. If anything below fails, the purchase document stays registered
            ' without its order link. The status read and the UPDATE are also not atomic.
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                ' Lee el estatus actual antes del cambio.
                Dim estatusViejo As String = ""
                ' Stays "" when the order does not exist or has no status, so the link below
                ' records an empty previous status.
                Using cmdOld As New NpgsqlCommand(
                    "SELECT estatus FROM log_ordenes_taller WHERE id=@id", cn)
                    cmdOld.Parameters.AddWithValue("@id", ordenTallerId.Value)
                    Dim o = cmdOld.ExecuteScalar()
                    If o IsNot Nothing Then estatusViejo = o.ToString()
                End Using
                ' Only moves the order when its current status is an active, non-final one in
                ' log_estatus_orden_taller. Otherwise nothing changes, not even
                ' documento_pedido_id, and no error is raised. The link below is written either
                ' way.
                Using cmd As New NpgsqlCommand(
                    "UPDATE log_ordenes_taller SET documento_pedido_id=@doc, estatus='ESPERANDO_REFACCIONES' WHERE id=@id AND estatus IN (SELECT codigo FROM log_estatus_orden_taller WHERE activo=true AND es_final=false)", cn)
                    cmd.Parameters.AddWithValue("@doc", docId)
                    cmd.Parameters.AddWithValue("@id", ordenTallerId.Value)
                    cmd.ExecuteNonQuery()
                End Using
                ' Deja la liga del pedido en la orden, con el estatus anterior.
                LigarDocumentoOrden(cn, Nothing, ordenTallerId.Value, docId, "PEDIDO", estatusViejo, usuarioId)
            End Using
        End If
        ' lineas.Count is the number of rows ordered, not the total quantity.
        Bitacora.RegistrarBitacora("PEDIDO_REFACCIONES", "documentos", docId,
            lineas.Count & " refaccion(es) a proveedor " & proveedorId &
            If(ordenTallerId.HasValue, " (orden de taller #" & ordenTallerId.Value & ")", ""))
        Return docId
    End Function

    ''' <summary>
    ''' Captura un gasto de embarque (caseta, flete o maniobra). Si trae
    ''' proveedor, genera CxP (cargo al proveedor) tambien. Si no trae proveedor
    ''' (pagado en el momento), solo queda listado en el embarque.
    ''' </summary>
    Public Function AgregarGastoEmbarque(embarqueId As Integer, gasto As GastoEmbarqueDTO,
                                  usuarioId As Integer) As Integer
        ' A missing DTO or a blank concept raises InvalidOperationException, but a non-positive
        ' amount raises ArgumentException. A caller catching one type will not catch the other.
        If gasto Is Nothing OrElse String.IsNullOrWhiteSpace(gasto.Concepto) Then
            Throw New InvalidOperationException("El gasto necesita un concepto.")
        End If
        If gasto.Importe <= 0 Then
            Throw New ArgumentException("El importe del gasto debe ser mayor a cero.")
        End If

        Dim gastoId As Integer
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Try
                    If Not Sesion.UsuarioTienePermiso(cn, usuarioId, "logEmbarqueGasto") Then
                        Throw New InvalidOperationException("No tienes permiso para capturar gastos de embarque.")
                    End If

                    ' The shipment's branch becomes the branch of the supplier charge.
                    Dim sucursalId As Integer, estatusEmb As String
                    Using cmd As New NpgsqlCommand(
                        "SELECT sucursal_id, estatus FROM log_embarques WHERE id=@id", cn)
                        cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", embarqueId)
                        Using rd = cmd.ExecuteReader()
                            If Not rd.Read Then Throw New InvalidOperationException("Embarque no encontrado.")
                            sucursalId = rd.GetInt32(0) : estatusEmb = rd.GetString(1)
                        End Using
                    End Using
                    ' Only CANCELADO blocks new expenses; a shipment in any other status accepts
                    ' them.
                    If estatusEmb = "CANCELADO" Then
                        Throw New InvalidOperationException("No se pueden capturar gastos en un embarque cancelado.")
                    End If

                    Using cmd As New NpgsqlCommand(
                        "INSERT INTO log_embarques_gastos (embarque_id, concepto, proveedor_id, importe, observaciones, usuario_id) VALUES (@emb,@con,@prov,@imp,@obs,@usr)", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@emb", embarqueId)
                        cmd.Parameters.AddWithValue("@con", gasto.Concepto.Trim())
                        cmd.Parameters.AddWithValue("@prov", If(gasto.ProveedorId.HasValue, CObj(gasto.ProveedorId.Value), DBNull.Value))
                        cmd.Parameters.AddWithValue("@imp", gasto.Importe)
                        ' Blank notes are stored as NULL, not as an empty string. The listing
                        ' turns them back into ''.
                        cmd.Parameters.AddWithValue("@obs", If(Not String.IsNullOrWhiteSpace(gasto.Observaciones), CObj(gasto.Observaciones.Trim()), DBNull.Value))
                        cmd.Parameters.AddWithValue("@usr", usuarioId)
                        cmd.ExecuteNonQuery()
                        gastoId = CInt(CompatibilidadPg.LastInsertedId(cmd))
                    End Using

                    ' Si hay proveedor, el gasto es a credito: generamos la CxP.
                    If gasto.ProveedorId.HasValue Then
                        Dim cxp = CxPPos.RegistrarCargoProveedor(cn, tx, gasto.ProveedorId.Value, sucursalId,
                            usuarioId, gasto.Importe,
                            "Embarque #" & embarqueId & " - " & gasto.Concepto.Trim(),
                            Nothing, Nothing, Nothing)
                        ' CancelarGastoEmbarqueInterno only voids a payable whose id is stored
                        ' here.
                        Using cmd As New NpgsqlCommand("UPDATE log_embarques_gastos SET documento_cxp_id=@doc WHERE id=@id", cn)
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@doc", cxp)
                            cmd.Parameters.AddWithValue("@id", gastoId)
                            cmd.ExecuteNonQuery()
                        End Using
                    End If

                    tx.Commit()
                    ' N2 uses the current culture, e.g. 1234.5 is logged as 1,234.50 under en-US.
                    Bitacora.RegistrarBitacora("GASTO_EMBARQUE", "embarques", embarqueId,
                        gasto.Concepto.Trim() & " " & gasto.Importe.ToString("N2"))
                Catch
                    tx.Rollback() : Throw
                End Try
            End Using
        End Using
        Return gastoId
    End Function

    ''' <summary>
    ''' Cancela un gasto de embarque y, si genero CxP (cargo al proveedor), la
    ''' cancela tambien. Un gasto ya cancelado no se intenta cancelar otra vez.
    ''' </summary>
    Public Sub CancelarGastoEmbarque(gastoId As Integer, usuarioId As Integer, motivo As String)
        ' The permission is checked inside the transaction, before the expense is read.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Try
                    If Not Sesion.UsuarioTienePermiso(cn, usuarioId, "logEmbarqueGasto") Then
                        Throw New InvalidOperationException("No tienes permiso para cancelar gastos de embarque.")
                    End If
                    CancelarGastoEmbarqueInterno(cn, tx, gastoId, usuarioId, motivo)
                    tx.Commit()
                Catch
                    tx.Rollback() : Throw
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Works on the caller's connection and transaction and never commits. The caller owns both and
    ''' must roll back on failure.
    ''' </summary>
    Private Sub CancelarGastoEmbarqueInterno(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                              gastoId As Integer, usuarioId As Integer, motivo As String)
        Dim estatus As String, embId As Integer, docCxpId As Long?
        Using c As New NpgsqlCommand("SELECT estatus, embarque_id, documento_cxp_id FROM log_embarques_gastos WHERE id=@id", cn)
            c.Transaction = tx : c.Parameters.AddWithValue("@id", gastoId)
            Using r = c.ExecuteReader()
                If Not r.Read Then Throw New InvalidOperationException("Gasto no encontrado.")
                estatus = r.GetString(0) : embId = r.GetInt32(1)
                docCxpId = If(r.IsDBNull(2), CType(Nothing, Long?), r.GetInt64(2))
            End Using
        End Using
        ' Returns without touching the payable or logging anything, so a repeated cancel does
        ' nothing instead of raising an error.
        If estatus = "CANCELADO" Then Return

        ' The payable is voided first, inside the same transaction. If that fails, the rollback
        ' leaves the expense active as well.
        If docCxpId.HasValue Then
            CxPPos.CancelarCargoProveedor(cn, tx, docCxpId.Value, usuarioId,
                "Cancelacion de gasto de embarque #" & embId & ". " & motivo)
        End If

        Using c As New NpgsqlCommand("UPDATE log_embarques_gastos SET estatus='CANCELADO' WHERE id=@id", cn)
            c.Transaction = tx : c.Parameters.AddWithValue("@id", gastoId) : c.ExecuteNonQuery()
        End Using
        Bitacora.RegistrarBitacora("CANCELAR_GASTO_EMBARQUE", "embarques", embId,
            "Gasto " & gastoId & ". Motivo: " & motivo)
    End Sub

    ''' <summary>Gastos capturados en un embarque -- para el resumen y listado.</summary>
    Public Function ObtenerGastosEmbarque(embarqueId As Integer) As DataTable
        ' Lists cancelled expenses too, so callers that total amounts must filter on estatus. An
        ' unknown shipment returns an empty table.
        Dim dt As New DataTable()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' documento_cxp_id comes back as 0 when there is no payable. proveedor comes back as
            ' '(pagado en el momento)' when there is no supplier or the id matches no row.
            Using da As New NpgsqlDataAdapter(
                "SELECT g.id, g.concepto, COALESCE(p.nombre,'(pagado en el momento)') proveedor, g.importe, g.fecha, g.estatus, COALESCE(g.documento_cxp_id,0) documento_cxp_id, COALESCE(g.observaciones,'') observaciones
FROM log_embarques_gastos g
LEFT JOIN cat_proveedores p ON p.id=g.proveedor_id
WHERE g.embarque_id=@id ORDER BY g.id", cn)
                da.SelectCommand.Parameters.AddWithValue("@id", embarqueId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

End Module
