Imports Npgsql
Imports Serilog

Partial Public Module SistemaBootstrap

    '================================================================================================
    ' LOGISTICA
    ' Inspeccion de llegada, contadores del vehiculo y taller correctivo.
    '================================================================================================

    Private Sub AsegurarEstructuraLogistica(cn As NpgsqlConnection)
        If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "log_puntos_revision") Then
            Dim puntos = {
                Tuple.Create("LUCES", "Luces (altas, bajas, direccionales, freno)"),
                Tuple.Create("FRENOS", "Frenos"),
                Tuple.Create("LLANTAS", "Llantas (presion y desgaste)"),
                Tuple.Create("NIVELES", "Niveles (aceite, agua, liquido de frenos)"),
                Tuple.Create("ESPEJOS", "Espejos"),
                Tuple.Create("CINTURONES", "Cinturones de seguridad"),
                Tuple.Create("EXTINTOR", "Extintor"),
                Tuple.Create("DOCUMENTOS", "Documentos del vehiculo")}
            ' ON CONFLICT DO NOTHING leaves existing points unchanged, including any edited
            ' concepto.
            For Each pnto In puntos
                Using cmd As New NpgsqlCommand(
                    "INSERT INTO log_puntos_revision (codigo, concepto) VALUES (@cod, @con) ON CONFLICT DO NOTHING", cn)
                    cmd.Parameters.AddWithValue("@cod", pnto.Item1)
                    cmd.Parameters.AddWithValue("@con", pnto.Item2)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End If
        ' This runs even when log_puntos_revision is missing. Each step inside checks its own
        ' tables.
        AsegurarLogisticaOperativa(cn)
    End Sub

    '--------------------------------------------------------------------------------------------------
    ' Flujo operativo de logistica: catalogos para operar sin borrar y reglas estrictas de carta porte.
    '--------------------------------------------------------------------------------------------------
    Private Sub AsegurarLogisticaOperativa(cn As NpgsqlConnection)
        If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_tipos_producto") Then
            ' One REFACCION type is added per company, and only where that company lacks it, so
            ' reruns add nothing.
            Ejecutar(cn, "INSERT INTO cat_tipos_producto (empresa_id, codigo, descripcion, requiere_precio_venta, activo)
SELECT e.id, 'REFACCION', 'Refaccion de flotilla: se compra y se consume en taller', false, true FROM tes_empresas e
WHERE NOT EXISTS (SELECT 1 FROM cat_tipos_producto t WHERE t.empresa_id=e.id AND t.codigo='REFACCION')")
        End If

        ' Un linea del catalogo puede tener varios usos (multi-uso). Se conserva el dato anterior de visible_pos.
        If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_lineas_articulo") Then
            If Not Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "cat_lineas_articulo", "ambitos") Then
                Ejecutar(cn, "ALTER TABLE cat_lineas_articulo ADD COLUMN ambitos text NOT NULL DEFAULT 'VENTA'")
                ' The backfill from visible_pos happens only in the pass that adds ambitos. A
                ' value of 1 maps to VENTA, 0 maps to TALLER, and any other value keeps the
                ' default VENTA.
                If Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "cat_lineas_articulo", "visible_pos") Then
                    Ejecutar(cn, "UPDATE cat_lineas_articulo SET ambitos='VENTA' WHERE visible_pos=1")
                    Ejecutar(cn, "UPDATE cat_lineas_articulo SET ambitos='TALLER' WHERE visible_pos=0")
                End If
            End If
            ' The drop must follow the copy above. It runs on any start where the column still
            ' exists, including when ambitos was already there.
            If Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "cat_lineas_articulo", "visible_pos") Then
                Ejecutar(cn, "ALTER TABLE cat_lineas_articulo DROP COLUMN visible_pos")
            End If
            AsegurarFamiliaPorDefecto(cn)
        End If

        If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "log_ordenes_taller") Then
            ' Only applied orders with no fecha_aplicacion are filled, taking the order's fecha.
            ' Existing values stay.
            Ejecutar(cn, "UPDATE log_ordenes_taller SET fecha_aplicacion=fecha WHERE estatus='APLICADA' AND fecha_aplicacion IS NULL")
        End If

        If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "log_vehiculos") Then
            If Not Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "log_vehiculos", "aplica_carta_porte") Then
                Ejecutar(cn, "ALTER TABLE log_vehiculos ADD COLUMN aplica_carta_porte boolean NOT NULL DEFAULT false")
                ' This runs only in the pass that adds the column. Vehicles with both a
                ' permiso_sct_numero and a config_vehicular_clave start with aplica_carta_porte
                ' on, and later changes are never overwritten.
                Ejecutar(cn, "UPDATE log_vehiculos SET aplica_carta_porte=true WHERE COALESCE(permiso_sct_numero,'')<>'' AND COALESCE(config_vehicular_clave,'')<>''")
            End If

            '-------------------------------------------------------------------------------
            ' Documentos de la poliza del vehiculo: columnas adicionales en log_vehiculos.
            ' Cada columna se crea solo si falta, para no perder los vehiculos ya capturados.
            '-------------------------------------------------------------------------------
            Dim colsVehiculo() As String = {
                "numero_serie varchar(30)",
                "uso varchar(40)",
                "propietario varchar(120)"}
            For Each colDef In colsVehiculo
                ' The column name is the text before the first space: "numero_serie varchar(30)"
                ' gives "numero_serie". Every entry needs a space, or Substring throws.
                Dim nombre = colDef.Substring(0, colDef.IndexOf(" "c))
                If Not Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "log_vehiculos", nombre) Then
                    Ejecutar(cn, "ALTER TABLE log_vehiculos ADD COLUMN " & colDef & " NULL")
                End If
            Next
            If Not Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "log_vehiculos", "sin_placa") Then
                Ejecutar(cn, "ALTER TABLE log_vehiculos ADD COLUMN sin_placa boolean NOT NULL DEFAULT false")
            End If

            '-------------------------------------------------------------------------------
            ' Polizas de seguro del vehiculo (varias por vehiculo). Cada fila es una poliza con
            ' sus fechas de vigencia y pago.
            '-------------------------------------------------------------------------------
            If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "log_vehiculo_polizas") Then
                ' The unique key is per vehicle, so one policy number can appear on several
                ' vehicles but only once on each.
                Ejecutar(cn, "CREATE TABLE log_vehiculo_polizas (" &
"id int GENERATED BY DEFAULT AS IDENTITY PRIMARY KEY, " &
"vehiculo_id int NOT NULL REFERENCES log_vehiculos(id), " &
"aseguradora varchar(40) NOT NULL, " &
"numero_poliza varchar(40) NOT NULL, " &
"vigencia_desde date NULL, vigencia_hasta date NULL, " &
"prima numeric(18,2) NULL, forma_pago varchar(30) NULL, " &
"proximo_pago date NULL, pago_realizado date NULL, " &
"estatus varchar(30) NULL, " &
"contratante varchar(120) NULL, cobertura varchar(60) NULL, " &
"vigente boolean NOT NULL DEFAULT true, " &
"created_at timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP, " &
"CONSTRAINT uq_vehiculo_poliza UNIQUE (vehiculo_id, numero_poliza))")
            End If

            '--------------------------------------------------------------------------
            ' Logistica estricta: el embarque exige vehiculo y chofer.
            ' (Antes estas columnas aceptaban nulos; un embarque sin estos datos no
            ' tiene sentido operativo.)
            '--------------------------------------------------------------------------
            If Not ColumnaEsNullable(cn, "log_embarques", "vehiculo_id") Then
                QuitarLlaveForanea(cn, "log_embarques", "vehiculo_id")
                Ejecutar(cn, "ALTER TABLE log_embarques ADD CONSTRAINT fk_log_emb_vehiculo FOREIGN KEY (vehiculo_id) REFERENCES log_vehiculos(id)")
            End If
            If Not ColumnaEsNullable(cn, "log_embarques", "chofer_id") Then
                QuitarLlaveForanea(cn, "log_embarques", "chofer_id")
                Ejecutar(cn, "ALTER TABLE log_embarques ADD CONSTRAINT fk_log_emb_chofer FOREIGN KEY (chofer_id) REFERENCES log_choferes(id)")
            End If

        End If

        ' These run whether or not log_vehiculos exists.
        AsegurarEstatusOrdenTaller(cn)
        SembrarCajasBase(cn)

    End Sub

    '--------------------------------------------------------------------------------------------------
    ' `log_estatus_orden_taller` es la API de estatus operativos del taller. Estos codigos permiten
    ' que programadores externos administren el flujo desde el sistema sin cambiar el executable. Las
    ' transiciones, validaciones criticas y accesos del SP siguen ligados a codigos de sistema
    ' (es_sistema=true) por simplicidad didactica.
    '--------------------------------------------------------------------------------------------------
    Private Sub AsegurarEstatusOrdenTaller(cn As NpgsqlConnection)
        ' Orden values are spaced by ten, and the final statuses use 90 and 99, so they sort after
        ' the open ones.
        Dim catalogoEstatus() As (Codigo As String, Nombre As String, Orden As Integer, EsFinal As Boolean) = {
            ("ABIERTA", "Abierta", 10, False),
            ("ESPERANDO_REFACCIONES", "Esperando refacciones", 20, False),
            ("EN_PROCESO", "En proceso", 30, False),
            ("EN_TALLER_EXTERNO", "En taller externo", 40, False),
            ("APLICADA", "Aplicada", 90, True),
            ("CANCELADA", "Cancelada", 99, True)
        }
        For Each estatus In catalogoEstatus
            ' On conflict only es_sistema, es_final and activo are reset. nombre and orden keep
            ' any edits, and a deactivated system status is switched back on.
            Using cmd As New NpgsqlCommand(
                "INSERT INTO log_estatus_orden_taller (codigo, nombre, orden, es_sistema, es_final, activo) VALUES (@c, @n, @o, true, @f, true)
ON CONFLICT (codigo) DO UPDATE SET es_sistema=true, es_final=EXCLUDED.es_final, activo=true", cn)
                cmd.Parameters.AddWithValue("@c", estatus.Codigo)
                cmd.Parameters.AddWithValue("@n", estatus.Nombre)
                cmd.Parameters.AddWithValue("@o", estatus.Orden)
                cmd.Parameters.AddWithValue("@f", estatus.EsFinal)
                cmd.ExecuteNonQuery()
            End Using
        Next

        '-------------------------------------------------------------------------------
        ' Backfill para bases existentes: las columnas documento_*_id fueron fuente antes de compartir
        ' log_ordenes_taller_documentos. ON CONFLICT hace idempotente la migracion y solo llena
        ' documentos aun no relacionados. Las columnas viejas solo se dejan de actualizar; no se borran.
        '-------------------------------------------------------------------------------
        If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "log_ordenes_taller") AndAlso Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "log_ordenes_taller_documentos") Then
            If Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "log_ordenes_taller", "documento_pedido_id") Then
                Ejecutar(cn, "INSERT INTO log_ordenes_taller_documentos (orden_id, documento_id, rol, observaciones)
SELECT id, documento_pedido_id, 'PEDIDO', 'Backfill 2026-07-26' FROM log_ordenes_taller WHERE documento_pedido_id IS NOT NULL ON CONFLICT DO NOTHING")
            End If
            If Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "log_ordenes_taller", "documento_salida_id") Then
                Ejecutar(cn, "INSERT INTO log_ordenes_taller_documentos (orden_id, documento_id, rol, observaciones)
SELECT id, documento_salida_id, 'SALIDA_REFACCIONES', 'Backfill 2026-07-26' FROM log_ordenes_taller WHERE documento_salida_id IS NOT NULL ON CONFLICT DO NOTHING")
            End If
            If Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "log_ordenes_taller", "documento_cxp_id") Then
                Ejecutar(cn, "INSERT INTO log_ordenes_taller_documentos (orden_id, documento_id, rol, observaciones)
SELECT id, documento_cxp_id, 'CXP_SERVICIO_EXTERNO', 'Backfill 2026-07-26' FROM log_ordenes_taller WHERE documento_cxp_id IS NOT NULL ON CONFLICT DO NOTHING")
            End If
        End If
    End Sub

    '--------------------------------------------------------------------------------------------------
    ' CATALOGO DE CAJAS (idempotente): Cada sucursal con almacen activo necesita al menos una caja para
    ' vender. El almacen de la caja se toma directo de la sucursal (el primero activo).
    '--------------------------------------------------------------------------------------------------
    Private Sub SembrarCajasBase(cn As NpgsqlConnection)
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_cajas") OrElse Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "sis_sucursales") Then Exit Sub

        ' Dos cajas por sucursal activa que tenga un almacen: CAJA1 (la caja principal de mostrador, con
        ' bascula y recordatorio de retiro) y CAJATAB, el punto de venta movil en tableta, que no cobra
        ' ni vende a credito.
        Dim catalogoCajas() As (Codigo As String, Descripcion As String, EfectivoPermitido As Decimal,
            Cobra As Boolean, CobraCredito As Boolean, Grupo As String, Modulo As String,
            UsaBascula As Boolean, RetiroMonto As Decimal) = {
            ("CAJA1", "Caja principal", 5000D, True, True, "MOSTRADOR", "", True, 10000D),
            ("CAJATAB", "Punto de venta movil (tableta)", 5000D, False, False, "WEB", "MOVIL", False, 0D)
        }
        For Each caja In catalogoCajas
            ' Each caja has its own Try, so a failure is logged and the next caja is still
            ' attempted.
            Try
                ' One statement covers every active branch. The NOT EXISTS on branch and code
                ' keeps reruns from duplicating a caja. The EXISTS on an active warehouse keeps
                ' the almacen subquery from yielding null. The currency is the lowest sis_monedas
                ' id.
                Dim sql = "INSERT INTO cat_cajas (sucursal_id, almacen_id, codigo, descripcion, moneda_id, " &
"efectivo_permitido, efectivo_minimo, activo, acepta_cobranza_cxc, acepta_devoluciones, " &
"acepta_gastos, acepta_pago_proveedores, acepta_remisiones, usa_bascula, cobra, " &
"vende_a_credito, exige_autorizacion_cambio_precio, grupo, modulo, modo_rapido, " &
"recordatorio_retiro_activo, recordatorio_retiro_monto) " &
"SELECT s.id, (SELECT a.id FROM cat_almacenes a WHERE a.sucursal_id=s.id AND a.activo=true ORDER BY a.id LIMIT 1), " &
"@cod, @desc, (SELECT MIN(id) FROM sis_monedas), @efec, 0, true, @dev, @dev, @dev, @dev, false, @basc, @dev, @cred, false, @grp, @modu, @basc, @retiro > 0, @retiro " &
"FROM sis_sucursales s WHERE s.activo=true " &
"  AND EXISTS (SELECT 1 FROM cat_almacenes a WHERE a.sucursal_id=s.id AND a.activo=true) " &
"  AND NOT EXISTS (SELECT 1 FROM cat_cajas c WHERE c.sucursal_id=s.id AND c.codigo=@cod)"
                Using cmd As New NpgsqlCommand(sql, cn)
                    cmd.Parameters.AddWithValue("@cod", caja.Codigo)
                    cmd.Parameters.AddWithValue("@desc", caja.Descripcion)
                    cmd.Parameters.AddWithValue("@efec", caja.EfectivoPermitido)
                    ' Cobra fills acepta_cobranza_cxc, acepta_devoluciones, acepta_gastos and
                    ' acepta_pago_proveedores, so CAJATAB gets all four off.
                    cmd.Parameters.AddWithValue("@dev", caja.Cobra)
                    cmd.Parameters.AddWithValue("@cred", caja.CobraCredito)
                    cmd.Parameters.AddWithValue("@grp", caja.Grupo)
                    cmd.Parameters.AddWithValue("@modu", caja.Modulo)
                    ' UsaBascula also sets modo_rapido.
                    cmd.Parameters.AddWithValue("@basc", caja.UsaBascula)
                    ' recordatorio_retiro_activo is derived as @retiro > 0. CAJA1, with 10000,
                    ' gets the reminder; CAJATAB, with 0, does not.
                    cmd.Parameters.AddWithValue("@retiro", caja.RetiroMonto)
                    cmd.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                EscribirLogImportacion("SembrarCajasBase " & caja.Codigo & " - ERROR: " & ex.Message)
            End Try
        Next
    End Sub


    '================================================================================================
    ' FORMATOS: COPIAS DE FACTURA CON LAS OBSERVACIONES DE LA PARTIDA
    ' En el subrenglon de cada partida los formatos solo mostraban los impuestos del concepto; las
    ' nuevas condiciones del artículo que viajan en la factura solo ("COMPATIBLE CON:", "NO COMPATIBLE
    ' CON:", "NO VENDER A:") aparecian en el ticket pero no en las copias. Ahora el subrenglon muestra
    ' tambien las observaciones: «impuestos partida» y debajo, en un renglon propio, las condiciones.
    ' Es idempotente, no toca el renglon GENERAL, y respeta los formatos que cada empresa haya editado:
    ' añade las observaciones sólo a las plantillas originales y deja intactas las modificadas por el
    ' instalador; y respeta tambien las personalizaciones que cada empresa hizo en sus copias antes,
    ' reemplazando la expresion real y no cuerpos supuestos (el formato GENERAL vive por separado en
    ' sis_configuracion_control).
    '================================================================================================
    Private Sub ObservacionesPartidaEnCopiasDeFactura(cn As NpgsqlConnection)
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "sis_migraciones") OrElse Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "sis_plantillas_formato") Then Exit Sub

        ' Once this version is recorded as successful the update never repeats, even if a template
        ' later goes back to an empty subrenglon.
        Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM sis_migraciones WHERE version=@v AND exitosa=true", cn)
            cmd.Parameters.AddWithValue("@v", "T20261119P")
            If CLng(cmd.ExecuteScalar()) > 0 Then Exit Sub
        End Using

        Dim afectadas As Integer
        ' The inner replacement turns an empty subrenglon into "{observaciones_partida}". The
        ' outer one adds it on a new line below "{impuestos_concepto}". The inner result never
        ' matches the outer pattern, so a template is changed only once. Any other subrenglon,
        ' such as one a company edited, fails the WHERE and stays intact. empresa_id IS NOT NULL
        ' limits the change to company copies. The "\\n" stores a backslash followed by n, the
        ' JSON escape for a line break.
        Using cmd As New NpgsqlCommand(
            "UPDATE sis_plantillas_formato
SET definicion = regexp_replace(regexp_replace(definicion, '""subrenglon""\s*:\s*""""', '""subrenglon"": ""{observaciones_partida}""'),
                                 '""subrenglon""\s*:\s*""\{impuestos_concepto\}""', '""subrenglon"": ""{impuestos_concepto}\\n{observaciones_partida}""'), updated_at = CURRENT_TIMESTAMP
WHERE familia = 'FACTURA' AND empresa_id IS NOT NULL AND definicion ~ '""subrenglon""\s*:\s*""(\{impuestos_concepto\})?""'", cn)
            afectadas = cmd.ExecuteNonQuery()
        End Using
        ' The marker is written even when no template matched, so this pass runs only once per
        ' database.
        Using cmd As New NpgsqlCommand("INSERT INTO sis_migraciones (version, descripcion, modulo, fecha_aplicada, exitosa, error)
VALUES (@v, @d, 'Sistema', NOW(), true, NULL) ON CONFLICT DO NOTHING", cn)
            cmd.Parameters.AddWithValue("@v", "T20261119P")
            cmd.Parameters.AddWithValue("@d", "Observaciones de la partida en el subrenglon de las copias de factura de la empresa: " & afectadas & " plantilla(s)")
            cmd.ExecuteNonQuery()
        End Using
        If afectadas > 0 Then Log.Information("Formatos: {N} copia(s) de factura ya muestran las observaciones de la partida", afectadas)
    End Sub

    '================================================================================================
    ' ASISTENTE DE INSTALACION: EL SISTEMA ARRANCA MINIMO
    ' El instalador APAGA produccion y taller (recetas, ordenes de produccion, vehiculos, ordenes de
    ' taller, embarques y checkins) y los prende desde el asistente, unicamente a quien si usara esos
    ' modulos. En las bases existentes solo se apagan los modulos que no traen datos: apagar un modulo
    ' ya operado desactivaria el sistema a mitad de la captura. Quien quiera usar un modulo apagado lo
    ' prende desde el asistente.
    '================================================================================================
    Private Sub ApagarProduccionYTallerSinUso(cn As NpgsqlConnection)
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "sis_migraciones") Then Exit Sub
        ' The marker is checked first, so modules are switched off at most once. After that, a
        ' module that ends up with no data stays as the user left it.
        Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM sis_migraciones WHERE version=@v AND exitosa=true", cn)
            cmd.Parameters.AddWithValue("@v", "T20260913")
            If CLng(cmd.ExecuteScalar()) > 0 Then Exit Sub
        End Using
        Dim tablasModulo As New Dictionary(Of String, String()) From {
            {"PRODUCCION", {"pro_recetas", "pro_ordenes_produccion"}},
            {"LOGISTICA", {"log_vehiculos", "log_ordenes_taller", "log_embarques", "log_checkins_vehiculo"}}
        }
        Dim apagados As New List(Of String)
        For Each entrada In tablasModulo
            Dim hayDatos As Boolean = False
            ' A missing table counts as empty. The scan stops at the first table with rows, and
            ' one such table keeps the whole module on.
            For Each tabla In entrada.Value
                If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, tabla) Then
                    Using cmd As New NpgsqlCommand("SELECT EXISTS (SELECT 1 FROM " & tabla & ")", cn)
                        hayDatos = CBool(cmd.ExecuteScalar())
                    End Using
                    If hayDatos Then Exit For
                End If
            Next
            If hayDatos Then Continue For
            ' The activo=true filter makes the update touch only modules still on, so apagados
            ' lists just the ones this pass switched off. The citext cast compares the code
            ' without regard to case.
            Using cmd As New NpgsqlCommand("UPDATE sis_modulos SET activo=false, updated_at=CURRENT_TIMESTAMP WHERE codigo=@c::citext AND activo=true", cn)
                cmd.Parameters.AddWithValue("@c", entrada.Key)
                If cmd.ExecuteNonQuery() > 0 Then apagados.Add(entrada.Key)
            End Using
        Next
        ' The marker is stored even if nothing was switched off.
        Using cmd As New NpgsqlCommand("INSERT INTO sis_migraciones (version, descripcion, modulo, fecha_aplicada, exitosa, error)
VALUES (@v, @d, 'Sistema', NOW(), true, NULL) ON CONFLICT DO NOTHING", cn)
            cmd.Parameters.AddWithValue("@v", "T20260913")
            cmd.Parameters.AddWithValue("@d", "Produccion y taller nacen apagados; apagados por no tener uso: " & If(apagados.Count = 0, "ninguno", String.Join(", ", apagados)))
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    '================================================================================================
    ' PRECIOS A BASE (sin impuestos)
    ' Los precios de los artículos se capturan y se venden sin impuestos:
    '  - Los precios de los artículos que se capturaban con los impuestos incluidos (escalas, listas
    '    de precio, precios por sucursal, precio fijo de promociones y los cinco precios legacy del
    '    artículo) se convierten a la base: se les retiran los impuestos del artículo.
    '  - Los impuestos incluidos (tasa negativa) se reemplazan por el impuesto equivalente con tasa
    '    positiva; si no existe, se le invierte la tasa.
    '================================================================================================
    Private Sub MigrarPreciosABase(cn As NpgsqlConnection)
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "sis_migraciones") OrElse Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_articulos") OrElse
           Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_impuestos") OrElse Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_articulo_precios_rango") Then Exit Sub
        Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM sis_migraciones WHERE version=@v AND exitosa=true", cn)
            cmd.Parameters.AddWithValue("@v", "PN20260927")
            If CLng(cmd.ExecuteScalar()) > 0 Then Exit Sub
        End Using
        Dim haySalidas = Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "ven_documentos_detalle")
        Dim hayArticuloPrecios = Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_articulo_precios")
        Dim haySucursal = Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_articulo_precios_sucursal")
        Dim hayPremios = Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "ven_promociones_premio")
        Dim hayMaquila = Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "maq_maquiladores")
        Dim resumen As String

        ' Everything up to the migration row runs in one transaction. Either all prices, taxes and
        ' the marker are saved, or none are and the migration runs again on the next start. The
        ' temp tables are dropped on commit or rollback.
        Using trx As NpgsqlTransaction = cn.BeginTransaction()
            Try
                ' Se quita el trigger de auditoria de las tablas donde cambia el precio para que la
                ' migracion no falle al correr fuera de una sesion.
                Dim limpiar As New Action(Of String)(Sub(textoSql) Ejecutar(cn, textoSql, trx))
                Dim afectadas As New Func(Of String, Long)(Function(textoSql) CLng(Escalar(cn, textoSql, trx)))
                Dim nombreTabla As String
                For Each nombreTabla In {"cat_articulo_precios_rango", "cat_articulos",
                                         "cat_articulo_precios", "cat_articulo_precios_sucursal",
                                         "ven_promociones_premio"}
                    If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, nombreTabla) Then limpiar("DROP TRIGGER IF EXISTS tr_catalogo_auditoria ON " & nombreTabla)
                Next
                limpiar("ALTER TABLE cat_articulo_precios_rango ALTER COLUMN precio TYPE numeric(18,6)")
                limpiar("ALTER TABLE cat_articulos ALTER COLUMN precio_venta1 TYPE numeric(18,6), ALTER COLUMN precio_venta2 TYPE numeric(18,6), ALTER COLUMN precio_venta3 TYPE numeric(18,6), ALTER COLUMN precio_venta4 TYPE numeric(18,6), ALTER COLUMN precio_venta5 TYPE numeric(18,6), ALTER COLUMN costo_ultimo TYPE numeric(18,6), ALTER COLUMN costo_promedio TYPE numeric(18,6)")
                If hayArticuloPrecios Then limpiar("ALTER TABLE cat_articulo_precios ALTER COLUMN precio TYPE numeric(18,6)")
                If haySucursal Then limpiar("ALTER TABLE cat_articulo_precios_sucursal ALTER COLUMN precio TYPE numeric(18,6)")
                If hayPremios Then limpiar("ALTER TABLE ven_promociones_premio ALTER COLUMN valor TYPE numeric(18,6)")

                ' Modo de captura heredado por articulo: NETO (lleva un impuesto incluido, o impuesto
                ' agregado sin ventas con impuesto), BASE (con impuesto agregado ya vendido; no se toca)
                ' o SIN (sin impuestos).
                limpiar("CREATE TEMP TABLE pn_modo ON COMMIT DROP AS SELECT a.id, " &
                    "CASE   WHEN EXISTS (SELECT 1 FROM cat_impuestos i WHERE i.id IN (a.impuesto_id,a.impuesto2_id,a.impuesto3_id,a.impuesto4_id,a.impuesto5_id) AND i.tasa < 0) THEN 'NETO' " &
                    "  WHEN EXISTS (SELECT 1 FROM cat_impuestos i WHERE i.id IN (a.impuesto_id,a.impuesto2_id,a.impuesto3_id,a.impuesto4_id,a.impuesto5_id) AND i.tasa > 0) THEN " &
                    If(haySalidas, "CASE WHEN EXISTS (SELECT 1 FROM ven_documentos_detalle dd WHERE dd.articulo_id = a.id AND (dd.impuesto_tasa > 0 OR dd.impuesto2_tasa > 0 OR dd.impuesto3_tasa > 0 OR dd.impuesto4_tasa > 0 OR dd.impuesto5_tasa > 0)) THEN 'BASE' ELSE 'NETO' END ", "'NETO' ") &
                    "  ELSE 'SIN' END AS modo FROM cat_articulos a")
                ' Impuestos incluidos (tasa negativa): cada uno se cambia por el impuesto de la misma
                ' empresa y tipo con la tasa opuesta. Si no hay ninguno, se le invierte la tasa; no se borra.
                limpiar("CREATE TEMP TABLE pn_mapa ON COMMIT DROP AS SELECT n.id AS viejo, " &
                    "(SELECT p.id FROM cat_impuestos p WHERE p.empresa_id = n.empresa_id AND p.tipo = n.tipo  " &
                    " AND p.tasa = -n.tasa AND p.id <> n.id ORDER BY p.activo DESC, p.id LIMIT 1) AS nuevo " &
                    "FROM cat_impuestos n WHERE n.tasa < 0")
                ' pn_modo was filled before this sign flip, so an article whose included tax is
                ' inverted here is still classed NETO and still gets its prices reduced below.
                limpiar("UPDATE cat_impuestos SET tasa = -tasa WHERE id IN (SELECT viejo FROM pn_mapa WHERE nuevo IS NULL)")
                ' pn_mapa prefers an active replacement but accepts an inactive one, so the
                ' replacement is switched on before anything points to it.
                limpiar("UPDATE cat_impuestos SET activo = true WHERE id IN (SELECT nuevo FROM pn_mapa WHERE nuevo IS NOT NULL)")
                For Each columnaImp In {"impuesto_id", "impuesto2_id", "impuesto3_id", "impuesto4_id", "impuesto5_id"}
                    limpiar("UPDATE cat_articulos x SET " & columnaImp & " = m.nuevo FROM pn_mapa m WHERE x." & columnaImp & " = m.viejo AND m.nuevo IS NOT NULL")
                Next
                ' El impuesto predeterminado de producto en la linea: referencia de captura que el
                ' instalador no puede dejar apuntando al impuesto que acaba de apagar.
                For Each columnaLinea In {"impuesto_id", "impuesto2_id"}
                    limpiar("UPDATE cat_lineas_articulo x SET " & columnaLinea & " = m.nuevo FROM pn_mapa m WHERE x." & columnaLinea & " = m.viejo AND m.nuevo IS NOT NULL")
                Next
                ' El impuesto de la maquiladora: mismo trato.
                If hayMaquila Then limpiar("UPDATE maq_maquiladores x SET impuesto_id = m.nuevo FROM pn_mapa m WHERE x.impuesto_id = m.viejo AND m.nuevo IS NOT NULL")
                ' The old included taxes are switched off only after articles, lines and
                ' maquiladores point to the replacement, so no reference is left on an inactive
                ' tax.
                limpiar("UPDATE cat_impuestos SET activo = false WHERE id IN (SELECT viejo FROM pn_mapa WHERE nuevo IS NOT NULL)")
                ' Factor inverso por articulo: precio_base = (precio_completo / (1 + iva) - cuota) entre
                ' (1 + suma de las tasas de los impuestos no-IVA y no-retencion). Lo no-IVA y no-
                ' retencion que se pague por cuota fija sale del precio como cuota plana; las retenciones
                ' no se restan.
                Dim sumaImp As New Func(Of String, String)(Function(condicion As String) "COALESCE((SELECT SUM(ABS(i.tasa)) FROM cat_impuestos i WHERE i.id IN (a.impuesto_id,a.impuesto2_id,a.impuesto3_id,a.impuesto4_id,a.impuesto5_id) AND " & condicion & "),0)")
                ' Only NETO articles get a factor, so BASE and SIN articles never join the price
                ' updates. IVA, fixed-amount and other rate taxes are summed apart because each
                ' enters the formula at a different step. Retentions are left out.
                limpiar("CREATE TEMP TABLE pn_factor ON COMMIT DROP AS SELECT a.id, " &
                    sumaImp("i.tipo NOT IN ('IVA','RETENCION') AND i.tipo_factor='Tasa'") & " AS otros, " &
                    sumaImp("i.tipo NOT IN ('IVA','RETENCION') AND i.tipo_factor='Cuota'") & " AS cuota, " &
                    sumaImp("i.tipo='IVA' AND i.tipo_factor='Tasa'") & " AS iva " &
                    "FROM cat_articulos a JOIN pn_modo m ON m.id = a.id WHERE m.modo = 'NETO'")
                ' Sin impuestos de ningun tipo no hay nada que reducir: el precio ya es neto.
                limpiar("DELETE FROM pn_factor WHERE otros = 0 AND cuota = 0 AND iva = 0")
                ' With IVA 0.16 and another rate tax of 0.08, 125.28 / 1.16 = 108, minus a cuota
                ' of 0, then / 1.08 = 100. With IVA 0.16 and a cuota of 1, 117.16 / 1.16 - 1 =
                ' 100. Rounding to 6 places matches the numeric(18,6) columns, so the widening
                ' above must run first or the base prices would lose decimals.
                Dim precioNeto As New Func(Of String, String)(Function(expr As String) "ROUND((" & expr & " / (1 + f.iva) - f.cuota) / (1 + f.otros), 6)")
                ' The CTE turns the updated rows into one count, because Escalar returns a single
                ' value. Prices of zero or less are left as they are.
                Dim escalasTocadas = afectadas("WITH u AS (UPDATE cat_articulo_precios_rango r SET precio = " & precioNeto("r.precio") &
                    " FROM pn_factor f WHERE f.id = r.articulo_id AND r.precio > 0 RETURNING 1) SELECT COUNT(*) FROM u")
                If hayArticuloPrecios Then
                    limpiar("UPDATE cat_articulo_precios p SET precio = " & precioNeto("p.precio") &
                        " FROM pn_factor f WHERE f.id = p.articulo_id AND p.precio > 0")
                End If
                If haySucursal Then
                    limpiar("UPDATE cat_articulo_precios_sucursal p SET precio = " & precioNeto("p.precio") &
                        " FROM pn_factor f WHERE f.id = p.articulo_id AND p.precio > 0")
                End If
                limpiar("UPDATE cat_articulos a SET " & String.Join(", ", Enumerable.Range(1, 5).Select(Function(n) "precio_venta" & n & " = " & precioNeto("a.precio_venta" & n))) &
                    " FROM pn_factor f WHERE f.id = a.id")
                If hayPremios Then
                    limpiar("UPDATE ven_promociones_premio p SET valor = " & precioNeto("p.valor") &
                        " FROM pn_factor f WHERE f.id = p.articulo_id AND p.tipo_premio = 'PRECIO_FIJO' AND p.valor > 0")
                End If
                ' Rows with no taxes were already deleted from pn_factor, so this counts only
                ' articles with at least one tax.
                Dim arts As Long = afectadas("SELECT COUNT(*) FROM pn_factor")
                Dim pasos As Long = afectadas("SELECT COUNT(*) FROM pn_modo WHERE modo = 'BASE'")
                Dim cambiosImp As Long = afectadas("SELECT COUNT(*) FROM pn_mapa")
                resumen = $"Precios sin impuestos (docs/91): {arts} articulo(s) de neto a base ({escalasTocadas} escalas), {pasos} con impuesto agregado ya vendido conservan su base, {cambiosImp} impuesto(s) incluido(s) pasados al del SAT"
                ' The marker is written inside the same transaction, so it exists only if the
                ' price changes were committed.
                Using cmd As New NpgsqlCommand("INSERT INTO sis_migraciones (version, descripcion, modulo, fecha_aplicada, exitosa, error) VALUES (@v, @d, 'Impuestos', NOW(), true, NULL) ON CONFLICT DO NOTHING", cn, trx)
                    cmd.Parameters.AddWithValue("@v", "PN20260927")
                    ' The description is cut to 250 characters.
                    cmd.Parameters.AddWithValue("@d", Left(resumen, 250))
                    cmd.ExecuteNonQuery()
                End Using
                trx.Commit()
            Catch ex As Exception
                ' A failing rollback is ignored so that the original error is the one recorded.
                Try : trx.Rollback() : Catch : End Try
                ' Exit skips the bitacora entry, because resumen is only set when the transaction
                ' committed.
                RegistrarErrorArranque("MigrarPreciosABase", ex) : Exit Sub
            End Try
        End Using
        ' This runs after the commit. A failure writing the bitacora is ignored and does not undo
        ' the migration.
        Try
            Bitacora.RegistrarBitacora("MIGRAR", "cat_articulo_precios_rango", "precios-base", resumen)
        Catch
        End Try
    End Sub

    ' Dentro de una transaccion el error sube, para que quien la abrio la deshaga entera.
    Private Sub Ejecutar(cn As NpgsqlConnection, sql As String, trx As NpgsqlTransaction)
        Using cmd As New NpgsqlCommand(sql, cn, trx)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function Escalar(cn As NpgsqlConnection, sql As String, trx As NpgsqlTransaction) As Object
        Using cmd As New NpgsqlCommand(sql, cn, trx)
            Dim v = cmd.ExecuteScalar()
            Return If(v Is DBNull.Value, Nothing, v)
        End Using
    End Function
End Module
