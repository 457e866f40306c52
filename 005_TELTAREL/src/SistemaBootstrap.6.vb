Imports Npgsql

Partial Public Module SistemaBootstrap

  ''' <summary>
  ''' Brings an existing or new database up to date and seeds it, at every startup. Each step has to
  ''' be repeatable without harm: columns and tables use IF NOT EXISTS, seed rows use ON CONFLICT DO
  ''' NOTHING or NOT EXISTS, and one-time data moves are guarded by a check made before the schema
  ''' change. A new step should follow the same pattern, or it will fail or repeat its effect on the
  ''' second startup.
  ''' </summary>
  Private Sub SembrarDatosIniciales(cn As NpgsqlConnection)
    ' Licencia inicial segun si es instalacion nueva o una actualizacion: una base
    ' nueva (sin modulos) arranca sin licencia; una base existente queda en evaluacion.
    Dim sinLicencia As Boolean
    ' This must run before the module catalogue is inserted further down. Once that insert runs,
    ' the table is never empty again, and every later startup takes the existing-base path.
    Using selLic As New NpgsqlCommand("SELECT NOT EXISTS (SELECT 1 FROM sis_modulos)", cn)
      ' The query always returns a single boolean row, either true or false.
      sinLicencia = CBool(selLic.ExecuteScalar())
    End Using
    ' For example, a base with modules but no signed licence starts in EVALUACION here. The
    ' licence updates further down may still move it to SIN_LICENCIA.
    Dim estadoInicial As String = If(sinLicencia, "SIN_LICENCIA", "EVALUACION")

    ' ON CONFLICT DO NOTHING keeps an existing configuration row as it is. estadoInicial and the
    ' starting date are applied only when row 1 is created.
    Ejecutar(cn, "INSERT INTO sis_empresa_configuracion (id,nombre,version_sistema,estado_licencia,version_licencia,fecha_inicio_licencia,fecha_vencimiento_licencia) VALUES (1,'Mi empresa','1.00','" & estadoInicial & "','ESCRITORIO',CURRENT_DATE,NULL) ON CONFLICT DO NOTHING")
    ' NOT EXISTS looks at the whole table, not at id 1. A base with any branch at all gets no
    ' 'Matriz', even when it has no branch with id 1.
    Ejecutar(cn, "INSERT INTO sis_sucursales (id,nombre,domicilio,activo) SELECT 1, 'Matriz', '', true WHERE NOT EXISTS (SELECT 1 FROM sis_sucursales)")
    Ejecutar(cn, "INSERT INTO nom_politica_caja (id) VALUES (1) ON CONFLICT DO NOTHING")
    ' The ids are fixed: 1 is the base currency with a rate of 1, and 2 is the dollar. On bases
    ' that already have these ids, the rows and their exchange rates stay as they are, and a rate
    ' of 18 is only a first value.
    Ejecutar(cn, "INSERT INTO sis_monedas (id,codigo,nombre,simbolo,tipo_cambio,es_base) VALUES (1, 'MXN', 'Peso mexicano', '$', 1.000000, true),(2,'USD','Dolar estadounidense','USD',18.000000,false) ON CONFLICT DO NOTHING")

    ' Alinear moneda_id con su codigo ISO: la secuencia de identidad de sis_monedas
    ' puede estar detras de los IDs explicitos y plantar otra moneda en el id que ocupa
    ' el USD sembrado, dejando al dolar apuntando a la moneda equivocada.
    AsegurarIdsDeMoneda(cn)

    ' Resembrar de paso las formas de pago para cerrar huecos de bases viejas.
    SembrarFormasDePagoBase(cn)

    ' Toda sucursal tiene un almacen propio.
    AsegurarAlmacenPorSucursal(cn)

    ' Paquetes y modalidad: cada modulo lleva su paquete y su modalidad
    ' (PAQUETE / ADDON / INTERNO). Las bases viejas reciben el default (RP / ADDON);
    ' el UPDATE de mas abajo los alinea sin borrar licencias ni demos.
    Ejecutar(cn, "ALTER TABLE sis_modulos ADD COLUMN IF NOT EXISTS paquete varchar(20) NOT NULL DEFAULT 'RP'")
    ' Older rows take RP and ADDON from these defaults. The UPDATE after the module insert then
    ' sets the real values code by code.
    Ejecutar(cn, "ALTER TABLE sis_modulos ADD COLUMN IF NOT EXISTS contratacion varchar(10) NOT NULL DEFAULT 'ADDON'")
    ' Enlace usuario-empleado.
    Ejecutar(cn, "ALTER TABLE sis_usuarios ADD COLUMN IF NOT EXISTS empleado_id int DEFAULT NULL")
    ' Comision por porcentaje del vendedor, de venta y de cobranza.
    Ejecutar(cn, "ALTER TABLE cat_vendedores ADD COLUMN IF NOT EXISTS comision_porcentaje_venta numeric(9,4) NOT NULL DEFAULT 0")
    Ejecutar(cn, "ALTER TABLE cat_vendedores ADD COLUMN IF NOT EXISTS comision_porcentaje_cobranza numeric(9,4) NOT NULL DEFAULT 0")
    ' A CHECK cannot be altered in place, so it is dropped and recreated with the full list. ADD
    ' CONSTRAINT checks every existing row, so a stored value missing from the list makes it fail.
    ' Any value the application writes must be in this list.
    Ejecutar(cn, "ALTER TABLE tes_cuentas_contables DROP CONSTRAINT IF EXISTS ck_tes_cuentas_contables_tipo_cuenta")
    Ejecutar(cn, "ALTER TABLE tes_cuentas_contables ADD CONSTRAINT ck_tes_cuentas_contables_tipo_cuenta CHECK (tipo_cuenta IN ('ACTIVO','PASIVO','CAPITAL','INGRESOS','COSTOS','GASTOS','ORDEN'))")
    ' As with the other rebuilt CHECKs, existing equivalences whose entidad is not listed make the
    ' ADD fail.
    Ejecutar(cn, "ALTER TABLE kep_equivalencias DROP CONSTRAINT IF EXISTS ck_kep_equiv_entidad")
    Ejecutar(cn, "ALTER TABLE kep_equivalencias ADD CONSTRAINT ck_kep_equiv_entidad CHECK (entidad IN ('EMPRESA','SUCURSAL','ALMACEN','ARTICULO','CLIENTE','PROVEEDOR','UNIDAD','MONEDA','CUENTA'))")

    ' Prueba por modulo: cada modulo en demo corre su propio reloj (inicio y vencimiento).
    Ejecutar(cn, "ALTER TABLE sis_modulos ADD COLUMN IF NOT EXISTS prueba_inicio date DEFAULT NULL")
    ' Both stay NULL until a trial starts, and the demo update further down fills them only for
    ' active modules that have none.
    Ejecutar(cn, "ALTER TABLE sis_modulos ADD COLUMN IF NOT EXISTS prueba_vence date DEFAULT NULL")

    ' Marca de origen del ranking por sucursal: LOCAL (generico) o uno curado a mano.
    Ejecutar(cn, "ALTER TABLE ven_mas_vendidos ADD COLUMN IF NOT EXISTS origen varchar(12) NOT NULL DEFAULT 'LOCAL'")

    ' Viajes del empleado en la prenomina: en esa columna se guarda el importe que se le paga.
    Ejecutar(cn, "ALTER TABLE nom_prenomina_detalle ADD COLUMN IF NOT EXISTS viajes numeric(12,2) NOT NULL DEFAULT 0")

    ' El concepto "Viaje" paga importe (como el bono), y cada concepto puede llevar
    ' su descripcion. El CHECK de tipo se reemplaza porque un CHECK no se puede
    ' alterar: se baja y se vuelve a crear con VIAJE.
    Ejecutar(cn, "ALTER TABLE nom_conceptos DROP CONSTRAINT IF EXISTS ck_nom_conceptos_tipo")
    ' VIAJE was added to the list. As with every CHECK rebuilt here, an existing row whose tipo is
    ' outside the list makes the ADD fail.
    Ejecutar(cn, "ALTER TABLE nom_conceptos ADD CONSTRAINT ck_nom_conceptos_tipo CHECK (tipo IN ('BONO','DEDUCCION','PERCEPCION','OTRO_PAGO','VIAJE'))")
    Ejecutar(cn, "ALTER TABLE nom_conceptos ADD COLUMN IF NOT EXISTS descripcion varchar(255) NOT NULL DEFAULT ''")

    ' Venta por fraccion: si el articulo permite fraccion y la venta minima en
    ' cantidad y en importe.
    Ejecutar(cn, "ALTER TABLE cat_articulos ADD COLUMN IF NOT EXISTS permite_fraccion boolean NOT NULL DEFAULT TRUE")
    ' A value of 0 means no minimum, both for the quantity and for the amount.
    Ejecutar(cn, "ALTER TABLE cat_articulos ADD COLUMN IF NOT EXISTS venta_minima numeric(18,6) NOT NULL DEFAULT 0")
    Ejecutar(cn, "ALTER TABLE cat_articulos ADD COLUMN IF NOT EXISTS venta_minima_importe numeric(18,2) NOT NULL DEFAULT 0")
    ' Orden de renglon en el punto de venta (0 = sin orden, va al final).
    Ejecutar(cn, "ALTER TABLE cat_articulos ADD COLUMN IF NOT EXISTS orden_pos int NOT NULL DEFAULT 0")

    ' Parametros del calculador de puntos de reorden (servidor).
    ' Default 19 en la hora: proceso de cierre, fuera de la operacion del dia.
    Ejecutar(cn, "ALTER TABLE sis_empresa_configuracion ADD COLUMN IF NOT EXISTS reorden_dias_cobertura int NOT NULL DEFAULT 7")
    Ejecutar(cn, "ALTER TABLE sis_empresa_configuracion ADD COLUMN IF NOT EXISTS reorden_dias_historia int NOT NULL DEFAULT 180")
    ' 19 is an hour of the day, after the day's trading. The calculation covers 7 days of stock
    ' using 180 days of sales history by default.
    Ejecutar(cn, "ALTER TABLE sis_empresa_configuracion ADD COLUMN IF NOT EXISTS reorden_auto_hora int NOT NULL DEFAULT 19")
    Ejecutar(cn, "ALTER TABLE sis_empresa_configuracion ADD COLUMN IF NOT EXISTS reorden_calculado_en timestamp NULL")
    ' Base de reorden por articulo-almacen; la llena el servidor al calcular.
    Ejecutar(cn, "CREATE TABLE IF NOT EXISTS inv_venta_importada (almacen_id int NOT NULL, articulo_id int NOT NULL, cantidad numeric(18,6) NOT NULL DEFAULT 0, dias int NOT NULL, origen varchar(12) NOT NULL, calculado_en timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP, PRIMARY KEY (almacen_id, articulo_id))")

    ' Cliente tactil por sucursal: NULL = usa el global que elige el equipo.
    Ejecutar(cn, "ALTER TABLE sis_sucursales ADD COLUMN IF NOT EXISTS pos_ocultar_sin_existencia boolean DEFAULT NULL")

    ' Politica de la sucursal: no vender abajo del costo, moroso automatico con sus
    ' dias de gracia y efectivo que solo entra si hay repositorio.
    Ejecutar(cn, "ALTER TABLE sis_sucursales ADD COLUMN IF NOT EXISTS bloquear_venta_bajo_costo boolean NOT NULL DEFAULT FALSE")
    Ejecutar(cn, "ALTER TABLE sis_sucursales ADD COLUMN IF NOT EXISTS moroso_automatico boolean NOT NULL DEFAULT FALSE")
    Ejecutar(cn, "ALTER TABLE sis_sucursales ADD COLUMN IF NOT EXISTS moroso_gracia_dias int NOT NULL DEFAULT 0")
    Ejecutar(cn, "ALTER TABLE sis_sucursales ADD COLUMN IF NOT EXISTS efectivo_solo_con_repositorio boolean NOT NULL DEFAULT FALSE")
    ' Si se prende, el cruce con el repositorio pide la clave de un supervisor.
    Ejecutar(cn, "ALTER TABLE sis_sucursales ADD COLUMN IF NOT EXISTS cruce_repositorio_pide_autorizacion boolean NOT NULL DEFAULT FALSE")
    ' Interruptor por sucursal de si se permite que un saldo quede en negativo.
    Ejecutar(cn, "ALTER TABLE sis_sucursales ADD COLUMN IF NOT EXISTS saldo_negativo_permitido boolean NOT NULL DEFAULT TRUE")
    ' ADD COLUMN IF NOT EXISTS leaves the default of an existing column unchanged. These
    ' statements realign the defaults on bases where the columns were created earlier with another
    ' default. Existing rows keep their values.
    Ejecutar(cn, "ALTER TABLE sis_sucursales ALTER COLUMN bloquear_venta_bajo_costo SET DEFAULT FALSE")
    Ejecutar(cn, "ALTER TABLE sis_sucursales ALTER COLUMN efectivo_solo_con_repositorio SET DEFAULT FALSE")
    Ejecutar(cn, "ALTER TABLE sis_sucursales ALTER COLUMN cruce_repositorio_pide_autorizacion SET DEFAULT FALSE")
    Ejecutar(cn, "ALTER TABLE sis_sucursales ALTER COLUMN saldo_negativo_permitido SET DEFAULT TRUE")
    ' Only the default changes here. Existing repositories keep their current value.
    Ejecutar(cn, "ALTER TABLE tes_repositorios_financieros ALTER COLUMN solo_responsable_saca SET DEFAULT FALSE")
    ' Facturar solo a clientes validados en el SAT (por sucursal).
    Ejecutar(cn, "ALTER TABLE sis_sucursales ADD COLUMN IF NOT EXISTS facturar_solo_cliente_validado_sat boolean NOT NULL DEFAULT FALSE")
    ' Interruptor por sucursal: si sus consultas abarcan las cajas de todas las sucursales.
    Ejecutar(cn, "ALTER TABLE sis_sucursales ADD COLUMN IF NOT EXISTS consultas_todas_las_cajas boolean NOT NULL DEFAULT TRUE")

    ' Por caja: si sus solicitudes se suben al central.
    Ejecutar(cn, "ALTER TABLE cat_cajas ADD COLUMN IF NOT EXISTS solicitudes_al_central boolean NOT NULL DEFAULT FALSE")

    ' Orden de los almacenes dentro de un grupo (los de maquila al fondo).
    Dim almaOrdenNueva As Boolean =
        Not Escalar(cn, "SELECT EXISTS(SELECT 1 FROM information_schema.columns WHERE table_schema=current_schema() AND table_name='cat_almacenes' AND column_name='orden')")
    ' Whether the column existed was read just before this ADD. The MAQUILA rows get orden 100
    ' only on the startup that creates the column, so any order set by hand later survives every
    ' following startup.
    Ejecutar(cn, "ALTER TABLE cat_almacenes ADD COLUMN IF NOT EXISTS orden integer NOT NULL DEFAULT 0")
    If almaOrdenNueva Then Ejecutar(cn, "UPDATE cat_almacenes SET orden=100 WHERE tipo='MAQUILA'")

    ' Candados de credito del cliente (sucursal) y del kiosco (precio de costo).
    Ejecutar(cn, "ALTER TABLE sis_sucursales ADD COLUMN IF NOT EXISTS credito_siempre_pide_clave boolean NOT NULL DEFAULT FALSE")
    Ejecutar(cn, "ALTER TABLE sis_sucursales ADD COLUMN IF NOT EXISTS credito_sin_autoautorizar boolean NOT NULL DEFAULT FALSE")
    Ejecutar(cn, "ALTER TABLE sis_sucursales ADD COLUMN IF NOT EXISTS kiosco_pide_precio_costo boolean NOT NULL DEFAULT FALSE")
    ' Devolucion que resta del saldo de caja al entregar el efectivo.
    Ejecutar(cn, "ALTER TABLE sis_sucursales ADD COLUMN IF NOT EXISTS devolucion_de_caja_venta boolean NOT NULL DEFAULT TRUE")

    ' El tipo_movimiento de caja rebasa 30 caracteres ("CONCILIACION_COMISION_TERMINAL").
    ' varchar tiene tope y el INSERT truena, asi que se amplia.
    Ejecutar(cn, "DO $$ BEGIN IF EXISTS (SELECT 1 FROM information_schema.columns WHERE table_schema = current_schema() AND table_name='ven_caja_movimientos' AND column_name='tipo_movimiento' AND character_maximum_length < 35) THEN ALTER TABLE ven_caja_movimientos ALTER COLUMN tipo_movimiento TYPE varchar(35); END IF; END $$")
    ' Identidad de la solicitud para enviarla a la central sin duplicados ni perdidas,
    ' y del lado del central guarda de donde llego.
    Ejecutar(cn, "ALTER TABLE sis_solicitudes_autorizacion ADD COLUMN IF NOT EXISTS uid varchar(40)")
    Ejecutar(cn, "ALTER TABLE sis_solicitudes_autorizacion ADD COLUMN IF NOT EXISTS sitio_origen_id int")
    Ejecutar(cn, "ALTER TABLE sis_solicitudes_autorizacion ADD COLUMN IF NOT EXISTS usuario_solicito_nombre varchar(120)")
    Ejecutar(cn, "ALTER TABLE sis_solicitudes_autorizacion ADD COLUMN IF NOT EXISTS subida_en timestamp")
    Ejecutar(cn, "ALTER TABLE sis_solicitudes_autorizacion ADD COLUMN IF NOT EXISTS subida_intentos integer NOT NULL DEFAULT 0")
    Ejecutar(cn, "ALTER TABLE sis_solicitudes_autorizacion ADD COLUMN IF NOT EXISTS subida_proximo timestamp")
    ' Rows without a uid are left out of the index. Once a uid is set, a second row with the same
    ' uid is refused, so an upload retried after a lost reply cannot create a duplicate request.
    Ejecutar(cn, "CREATE UNIQUE INDEX IF NOT EXISTS ux_sol_aut_uid ON sis_solicitudes_autorizacion (uid) WHERE uid IS NOT NULL")

    ' El tipo de la cola de subida al central crecio mas alla del varchar(30) original.
    Ejecutar(cn, "DO $$ BEGIN IF EXISTS (SELECT 1 FROM information_schema.columns WHERE table_schema = current_schema() AND table_name='sync_push_pendientes' AND column_name='tipo' AND character_maximum_length < 40) THEN ALTER TABLE sync_push_pendientes ALTER COLUMN tipo TYPE varchar(40); END IF; END $$")
    ' Ordenes que se aplican sobre un documento de una sucursal autonoma, como
    ' cancelar o devolver un ticket desde una caja remota, con su estado y el
    ' mensaje de en que quedo el dinero.
    Ejecutar(cn, "CREATE TABLE IF NOT EXISTS sync_ordenes_documento (id bigint GENERATED BY DEFAULT AS IDENTITY NOT NULL, uid varchar(40) NOT NULL, sitio_id int NOT NULL, tipo varchar(24) NOT NULL, documento_id bigint NOT NULL, resumen varchar(300) NOT NULL DEFAULT '', motivo varchar(300) NOT NULL DEFAULT '', estado varchar(12) NOT NULL DEFAULT 'ENVIADA', error varchar(500) DEFAULT NULL, mensaje_dinero varchar(600) DEFAULT NULL, documento_resultado_id bigint DEFAULT NULL, creado_por int DEFAULT NULL, creado_en timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP, aplicado_en timestamp DEFAULT NULL, PRIMARY KEY (id), CONSTRAINT uq_ordenes_documento_uid UNIQUE (uid), CONSTRAINT ck_ordenes_documento_estado CHECK (estado IN ('ENVIADA','APLICADA','ERROR')))")
    ' Looks up the orders aimed at one document, since an order is tied to documento_id and not to
    ' uid.
    Ejecutar(cn, "CREATE INDEX IF NOT EXISTS ix_ordenes_documento_doc ON sync_ordenes_documento (documento_id)")
    ' Estado de MOROSO del cliente: desde cuando, por que motivo y hasta cuando se le perdona.
    Ejecutar(cn, "ALTER TABLE cat_clientes ADD COLUMN IF NOT EXISTS moroso_desde timestamp DEFAULT NULL")
    Ejecutar(cn, "ALTER TABLE cat_clientes ADD COLUMN IF NOT EXISTS moroso_motivo varchar(300) DEFAULT NULL")
    Ejecutar(cn, "ALTER TABLE cat_clientes ADD COLUMN IF NOT EXISTS moroso_perdon date DEFAULT NULL")

    ' Casilla del punto de reorden en el POS, prendida por default.
    Ejecutar(cn, "ALTER TABLE cat_cajas ADD COLUMN IF NOT EXISTS pos_mostrar_reorden boolean NOT NULL DEFAULT TRUE")
    ' This resets the default for bases where the column already existed, for the same reason as
    ' the sis_sucursales defaults above.
    Ejecutar(cn, "ALTER TABLE cat_cajas ALTER COLUMN pos_mostrar_reorden SET DEFAULT TRUE")

    ' Costo promedio POSTERIOR de cada movimiento de inventario: este trigger fija
    ' el costo promedio del momento al registrar el movimiento.
    Ejecutar(cn, "ALTER TABLE inv_movimientos_inventario ADD COLUMN IF NOT EXISTS costo_promedio_posterior numeric(18,4) DEFAULT NULL")
    ' The value is filled only when the insert leaves it NULL, so a caller may store its own.
    ' Otherwise it copies the article's costo_promedio as it stands at the moment of the insert.
    ' That includes any cost update made earlier in the same transaction and none made after it.
    ' An articulo_id with no matching article leaves the column NULL.
    Ejecutar(cn, "CREATE OR REPLACE FUNCTION fn_inv_mov_costo_posterior() RETURNS trigger LANGUAGE plpgsql AS $$ BEGIN IF NEW.costo_promedio_posterior IS NULL THEN SELECT a.costo_promedio INTO NEW.costo_promedio_posterior FROM cat_articulos a WHERE a.id = NEW.articulo_id; END IF; RETURN NEW; END $$")
    ' CREATE TRIGGER fails if the trigger already exists, so it is dropped first to let this run
    ' at every startup. The function above is replaced in place and always holds the current body.
    Ejecutar(cn, "DROP TRIGGER IF EXISTS trg_inv_mov_costo_posterior ON inv_movimientos_inventario")
    Ejecutar(cn, "CREATE TRIGGER trg_inv_mov_costo_posterior BEFORE INSERT ON inv_movimientos_inventario FOR EACH ROW EXECUTE FUNCTION fn_inv_mov_costo_posterior()")

    ' Trazabilidad por ficha (uid del candado / solicitud).
    Ejecutar(cn, "ALTER TABLE sis_autorizaciones ADD COLUMN IF NOT EXISTS ficha char(32) DEFAULT NULL")
    ' Only rows with a ficha are indexed, so the many authorizations without one add nothing to
    ' it.
    Ejecutar(cn, "CREATE INDEX IF NOT EXISTS ix_sis_autorizaciones_ficha ON sis_autorizaciones (ficha) WHERE ficha IS NOT NULL")

    Ejecutar(cn, "CREATE OR REPLACE VIEW v_autorizaciones_pos AS
SELECT x.fecha, x.resultado, x.operacion, x.solicito_id, x.autorizo_id, x.documento_id,
       x.valor_original, x.valor_nuevo, x.detalle, x.caja_id,
       COALESCE(x.turno_directo,
         (SELECT cs.id FROM ven_caja_sesiones cs
           WHERE cs.usuario_apertura_id = x.solicito_id
             AND x.fecha >= cs.fecha_apertura - INTERVAL '15 minutes'
             AND x.fecha <= COALESCE(cs.fecha_cierre, 'infinity'::timestamp) + INTERVAL '1 minute'
           ORDER BY cs.fecha_apertura DESC LIMIT 1)) AS turno_id
FROM (
  SELECT a.fecha,
         CASE WHEN a.autoautorizado THEN 'SIN SUPERVISOR' ELSE 'CONCEDIDA' END AS resultado,
         COALESCE(NULLIF(a.tipo_documento_codigo, ''), a.motivo)::text AS operacion,
         a.usuario_solicito_id AS solicito_id, a.usuario_autorizo_id AS autorizo_id, a.documento_id,
         a.valor_original::text AS valor_original, a.valor_nuevo::text AS valor_nuevo, a.detalle::text AS detalle, a.caja_id,
         COALESCE(
           CASE WHEN a.entidad = 'ven_caja_sesiones' AND a.entidad_id ~ '^[0-9]+$' THEN a.entidad_id::bigint END,
           (SELECT mv.caja_sesion_id FROM ven_caja_movimientos mv
             WHERE a.entidad = 'ven_caja_movimientos'
               AND mv.id = CASE WHEN a.entidad_id ~ '^[0-9]+$' THEN a.entidad_id::bigint END),
           (SELECT d.caja_sesion_id FROM ven_documentos d WHERE d.id = a.documento_id)) AS turno_directo
  FROM sis_autorizaciones a
  UNION ALL
  SELECT b.fecha, 'NEGADA', b.accion::text, b.usuario_id, NULL::int, NULL::bigint,
         NULL::text, NULL::text, b.detalle::text, NULL::int,
         CASE WHEN b.entidad = 'ven_caja_sesiones' AND b.entidad_id ~ '^[0-9]+$' THEN b.entidad_id::bigint END
  FROM sis_bitacora_sistema b
  WHERE b.accion LIKE 'INTENTO%'
  UNION ALL
  SELECT COALESCE(s.fecha_resolucion, s.fecha_solicitud), 'NEGADA', ('SOLICITUD RECHAZADA: ' || s.tipo_operacion_codigo)::text,
         s.usuario_solicito_id, s.usuario_resolvio_id, NULL::bigint,
         s.valor_original::text, s.valor_nuevo::text, s.detalle::text, NULL::int,
         CASE WHEN s.entidad = 'ven_caja_sesiones' AND s.entidad_id ~ '^[0-9]+$' THEN s.entidad_id::bigint END
  FROM sis_solicitudes_autorizacion s
  WHERE s.estado = 'RECHAZADA'
) x")

    ' Historial de ejecuciones de importacion: una fila por cada corrida, exitosa
    ' o no, con el archivo, el resumen y los totales de origen.
    Ejecutar(cn, "CREATE TABLE IF NOT EXISTS sis_importaciones_ejecuciones (
  id bigint GENERATED BY DEFAULT AS IDENTITY NOT NULL,
  fecha timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP,
  empresa_id int NOT NULL,
  origen varchar(20) NOT NULL,
  archivo varchar(300) NOT NULL DEFAULT '',
  exitosa boolean NOT NULL DEFAULT FALSE,
  resumen text,
  totales_origen jsonb DEFAULT NULL,
  usuario_id int DEFAULT NULL,
  PRIMARY KEY (id))")

    ' Autorizar cancelar movimientos de una caja. Es por caja (cat_cajas), no por sucursal.
    Ejecutar(cn, "ALTER TABLE cat_cajas ADD COLUMN IF NOT EXISTS exige_autorizacion_cancelar_movimiento boolean NOT NULL DEFAULT FALSE")

    ' Validacion del cliente contra el SAT: que datos se validaron, cuando y con que resultado.
    Ejecutar(cn, "ALTER TABLE cat_clientes ADD COLUMN IF NOT EXISTS sat_validado_datos varchar(400) DEFAULT NULL")
    Ejecutar(cn, "ALTER TABLE cat_clientes ADD COLUMN IF NOT EXISTS sat_validado_en timestamp DEFAULT NULL")
    Ejecutar(cn, "ALTER TABLE cat_clientes ADD COLUMN IF NOT EXISTS sat_validacion_resultado varchar(300) DEFAULT NULL")

    ' Razon Social (nombre fiscal del CFDI).
    Ejecutar(cn, "ALTER TABLE tes_empresas ADD COLUMN IF NOT EXISTS nombre_fiscal varchar(254) DEFAULT NULL")

    ' Obliga que el insumo de una fabricacion tenga existencia. Por default SI;
    ' quienes producen sin meter insumo apagan el interruptor.
    Ejecutar(cn, "ALTER TABLE tes_empresas ADD COLUMN IF NOT EXISTS exigir_insumo_para_producir boolean NOT NULL DEFAULT TRUE")
    Ejecutar(cn, "ALTER TABLE sis_sucursales ADD COLUMN IF NOT EXISTS faltante_permitido_activo boolean NOT NULL DEFAULT TRUE")
    ' The default allowance is 50. It applies together with faltante_permitido_activo, which
    ' starts on.
    Ejecutar(cn, "ALTER TABLE sis_sucursales ADD COLUMN IF NOT EXISTS faltante_permitido numeric(12,2) NOT NULL DEFAULT 50")
    ' Secciones que se ocultan en el corte. La edita el supervisor (empresa).
    Ejecutar(cn, "ALTER TABLE tes_empresas ADD COLUMN IF NOT EXISTS corte_secciones_ocultas varchar(200) NOT NULL DEFAULT 'AUTORIZACIONES'")

    ' Catalogos chicos del SAT (regimen fiscal, uso CFDI, forma y metodo de pago,
    ' tipos de comprobante, impuesto, tipo de factor, objeto de impuesto, etc.).
    SembrarCatalogosSatGrandes(cn)

    ' Cancelar un movimiento de caja no borra el renglon: queda CANCELADO con su
    ' traza (por que motivo, quien y cuando) y los calculos filtran por estatus VIGENTE.
    Ejecutar(cn, "ALTER TABLE ven_caja_movimientos ADD COLUMN IF NOT EXISTS estatus varchar(12) NOT NULL DEFAULT 'VIGENTE'")
    Ejecutar(cn, "ALTER TABLE ven_caja_movimientos ADD COLUMN IF NOT EXISTS movimiento_cancelado_id bigint DEFAULT NULL")
    Ejecutar(cn, "ALTER TABLE ven_caja_movimientos ADD COLUMN IF NOT EXISTS cancelado_por_usuario_id int DEFAULT NULL")
    Ejecutar(cn, "ALTER TABLE ven_caja_movimientos ADD COLUMN IF NOT EXISTS cancelado_en timestamp DEFAULT NULL")
    Ejecutar(cn, "ALTER TABLE ven_caja_movimientos ADD COLUMN IF NOT EXISTS motivo_cancelacion varchar(200) DEFAULT NULL")
    ' Orden de las lineas de articulo.
    Ejecutar(cn, "ALTER TABLE cat_lineas_articulo ADD COLUMN IF NOT EXISTS orden integer NOT NULL DEFAULT 0")

    ' Grupos de cajas: cada grupo abre en su pantalla (mostrador, tactil, web...).
    Dim grupoNuevo As Boolean = Not Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "cat_cajas", "grupo")
    Ejecutar(cn, "ALTER TABLE cat_cajas ADD COLUMN IF NOT EXISTS grupo varchar(20) NOT NULL DEFAULT 'MOSTRADOR'")
    ' Impresora de tickets de la caja y modo rapido propio: ligada a la caja, no
    ' a quien opere en ella.
    Ejecutar(cn, "ALTER TABLE cat_cajas ADD COLUMN IF NOT EXISTS impresora_tickets varchar(200) NOT NULL DEFAULT ''")
    Ejecutar(cn, "ALTER TABLE cat_cajas ADD COLUMN IF NOT EXISTS modo_rapido boolean NOT NULL DEFAULT FALSE")
    ' Ventana tras el cambio en que se aceptan correcciones de pago.
    Ejecutar(cn, "ALTER TABLE cat_cajas ADD COLUMN IF NOT EXISTS segundos_ventana_cambio integer NOT NULL DEFAULT 10")
    ' Cantidad de tickets que imprime al finalizar una venta (NULL lo pregunta).
    Ejecutar(cn, "ALTER TABLE cat_cajas ADD COLUMN IF NOT EXISTS tickets_por_default integer DEFAULT NULL")
    ' Interruptor por caja: vender solo en efectivo.
    Ejecutar(cn, "ALTER TABLE cat_cajas ADD COLUMN IF NOT EXISTS solo_efectivo boolean NOT NULL DEFAULT FALSE")
    ' Apertura automatica del turno al prender el equipo.
    Ejecutar(cn, "ALTER TABLE cat_cajas ADD COLUMN IF NOT EXISTS auto_apertura boolean NOT NULL DEFAULT FALSE")
    ' Cierre automatico del turno a la hora indicada (hora_auto_cierre).
    Ejecutar(cn, "ALTER TABLE cat_cajas ADD COLUMN IF NOT EXISTS auto_cierre boolean NOT NULL DEFAULT FALSE")
    ' NULL means no closing hour is set, and auto_cierre decides whether it is used at all.
    Ejecutar(cn, "ALTER TABLE cat_cajas ADD COLUMN IF NOT EXISTS hora_auto_cierre time DEFAULT NULL")
    ' Fondo fijo de la caja.
    Ejecutar(cn, "ALTER TABLE cat_cajas ADD COLUMN IF NOT EXISTS fondo_fijo numeric(18,2) NOT NULL DEFAULT 0")
    ' Ancho del ticket por caja.
    Ejecutar(cn, "ALTER TABLE cat_cajas ADD COLUMN IF NOT EXISTS ancho_ticket int NOT NULL DEFAULT 40")
    ' Modo kiosco, horario de la caja y aviso anticipado del fondo.
    Ejecutar(cn, "ALTER TABLE cat_cajas ADD COLUMN IF NOT EXISTS modo_kiosco boolean NOT NULL DEFAULT FALSE")
    ' Both ends are NULL when the caja has no schedule.
    Ejecutar(cn, "ALTER TABLE cat_cajas ADD COLUMN IF NOT EXISTS horario_apertura time DEFAULT NULL")
    Ejecutar(cn, "ALTER TABLE cat_cajas ADD COLUMN IF NOT EXISTS horario_cierre time DEFAULT NULL")
    Ejecutar(cn, "ALTER TABLE cat_cajas ADD COLUMN IF NOT EXISTS aviso_fondo_minutos int NOT NULL DEFAULT 60")
    ' Autorizacion concedida sin supervisor.
    Ejecutar(cn, "ALTER TABLE sis_autorizaciones ADD COLUMN IF NOT EXISTS autoautorizado boolean NOT NULL DEFAULT FALSE")
    ' Si el turno se abrio o se cerro automaticamente.
    Ejecutar(cn, "ALTER TABLE ven_caja_sesiones ADD COLUMN IF NOT EXISTS apertura_automatica boolean NOT NULL DEFAULT FALSE")
    Ejecutar(cn, "ALTER TABLE ven_caja_sesiones ADD COLUMN IF NOT EXISTS cierre_automatico boolean NOT NULL DEFAULT FALSE")

    ' Auditoria formal de cierre: el supervisor registra su arqueo contra el que
    ' hizo el cajero, con la diferencia, quien, cuando y sus observaciones.
    Ejecutar(cn, "ALTER TABLE ven_caja_sesiones ADD COLUMN IF NOT EXISTS efectivo_auditado numeric(18,4) DEFAULT NULL")
    Ejecutar(cn, "ALTER TABLE ven_caja_sesiones ADD COLUMN IF NOT EXISTS diferencia_auditada numeric(18,4) DEFAULT NULL")
    Ejecutar(cn, "ALTER TABLE ven_caja_sesiones ADD COLUMN IF NOT EXISTS auditado_por_usuario_id int DEFAULT NULL")
    Ejecutar(cn, "ALTER TABLE ven_caja_sesiones ADD COLUMN IF NOT EXISTS fecha_auditoria timestamp DEFAULT NULL")
    Ejecutar(cn, "ALTER TABLE ven_caja_sesiones ADD COLUMN IF NOT EXISTS observaciones_auditoria text")

    ' Correccion auditada del arqueo de un corte de caja: el supervisor cambia el
    ' efectivo contado sin perder el original. Cada cambio queda en esta tabla con
    ' quien, cuando, de donde, el motivo y el desglose.
    Ejecutar(cn, "CREATE TABLE IF NOT EXISTS ven_caja_correcciones_corte (id bigint GENERATED BY DEFAULT AS IDENTITY NOT NULL, caja_sesion_id bigint NOT NULL, sucursal_id int NOT NULL, caja_id int DEFAULT NULL, usuario_id int NOT NULL, fecha timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP, efectivo_esperado numeric(18,4) NOT NULL, contado_anterior numeric(18,4) NOT NULL, contado_nuevo numeric(18,4) NOT NULL, diferencia_anterior numeric(18,4) NOT NULL, diferencia_nueva numeric(18,4) NOT NULL, motivo varchar(400) NOT NULL, desglose text, faltante varchar(400) DEFAULT NULL, tesoreria_movimiento_id bigint DEFAULT NULL, maquina varchar(100) DEFAULT NULL, ip_local varchar(45) DEFAULT NULL, created_at timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP, PRIMARY KEY (id))")
    ' A correction row is stored per change, so one session can have several. They are found by
    ' session through this index.
    Ejecutar(cn, "CREATE INDEX IF NOT EXISTS ix_ven_caja_correcciones_corte_sesion ON ven_caja_correcciones_corte (caja_sesion_id)")

    ' Ventas de contingencia (terminales sin servidor): por equipo, su serie y
    ' llave, el ultimo folio declarado, las ventas en cola, el ultimo contacto y
    ' el diagnostico.
    Ejecutar(cn, "CREATE TABLE IF NOT EXISTS ven_terminales_contingencia (terminal varchar(64) NOT NULL, caja_id int DEFAULT NULL, serie varchar(20) NOT NULL, llave bytea NOT NULL, creado timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP, PRIMARY KEY (terminal))")
    ' Starts at 0 for terminals that have not declared any folio. en_cola starts as an empty JSON
    ' array, not NULL.
    Ejecutar(cn, "ALTER TABLE ven_terminales_contingencia ADD COLUMN IF NOT EXISTS ultimo_folio_declarado bigint NOT NULL DEFAULT 0")
    ' The queue is stored as JSON and defaults to an empty array.
    Ejecutar(cn, "ALTER TABLE ven_terminales_contingencia ADD COLUMN IF NOT EXISTS en_cola jsonb NOT NULL DEFAULT '[]'")
    Ejecutar(cn, "ALTER TABLE ven_terminales_contingencia ADD COLUMN IF NOT EXISTS ultimo_contacto timestamp DEFAULT NULL")
    Ejecutar(cn, "ALTER TABLE ven_terminales_contingencia ADD COLUMN IF NOT EXISTS diagnostico jsonb DEFAULT NULL")
    Ejecutar(cn, "ALTER TABLE ven_terminales_contingencia ADD COLUMN IF NOT EXISTS diagnostico_en timestamp DEFAULT NULL")
    Ejecutar(cn, "ALTER TABLE ven_terminales_contingencia ADD COLUMN IF NOT EXISTS diagnostico_usuario_id int DEFAULT NULL")
    ' La serie identifica al equipo; el indice unico por serie es a prueba de carreras.
    Ejecutar(cn, "CREATE UNIQUE INDEX IF NOT EXISTS ux_ven_terminales_contingencia_serie ON ven_terminales_contingencia (serie)")
    ' The key is serie plus folio, so each contingency folio can hold only one note. Attending the
    ' same folio a second time conflicts instead of adding a row.
    Ejecutar(cn, "CREATE TABLE IF NOT EXISTS ven_folios_contingencia_atendidos (serie varchar(20) NOT NULL, folio bigint NOT NULL, nota text NOT NULL, usuario_id int DEFAULT NULL, fecha timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP, PRIMARY KEY (serie, folio))")

    ' Buzon de revision de ventas hechas sin servidor que el servidor rechazo.
    ' El cuerpo guarda el renglon tal como llego del equipo.
    Ejecutar(cn, "CREATE TABLE IF NOT EXISTS ven_documentos_revision (id bigint GENERATED BY DEFAULT AS IDENTITY NOT NULL, documento_id bigint DEFAULT NULL, terminal varchar(64) DEFAULT NULL, serie varchar(20) DEFAULT NULL, folio bigint DEFAULT NULL, intento_id char(36) DEFAULT NULL, motivo varchar(30) NOT NULL, detalle text, cuerpo text, creado timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP, revisado_por int DEFAULT NULL, revisado_en timestamp DEFAULT NULL, PRIMARY KEY (id))")
    ' Only pending rows, those not yet reviewed, are indexed. The index stays small while the
    ' pending list is looked up.
    Ejecutar(cn, "CREATE INDEX IF NOT EXISTS ix_ven_documentos_revision_pendiente ON ven_documentos_revision (id) WHERE revisado_en IS NULL")

    ' Modulo de la caja (por ejemplo MOVIL).
    Ejecutar(cn, "ALTER TABLE cat_cajas ADD COLUMN IF NOT EXISTS modulo varchar(30) NOT NULL DEFAULT ''")
    ' Lo recibido en cada pago, aparte del importe.
    Ejecutar(cn, "ALTER TABLE ven_documentos_pagos ADD COLUMN IF NOT EXISTS recibido numeric(18,4) NOT NULL DEFAULT 0")
    ' Tickets: con logo de la empresa arriba y con codigo QR.
    Ejecutar(cn, "ALTER TABLE cat_cajas ADD COLUMN IF NOT EXISTS ticket_logo boolean NOT NULL DEFAULT FALSE")
    Ejecutar(cn, "ALTER TABLE cat_cajas ADD COLUMN IF NOT EXISTS ticket_qr boolean NOT NULL DEFAULT FALSE")
    ' Corte automatico de la caja.
    Ejecutar(cn, "ALTER TABLE cat_cajas ADD COLUMN IF NOT EXISTS corte_automatico boolean NOT NULL DEFAULT FALSE")
    ' Tokens de sesion compartida, de un solo uso.
    Ejecutar(cn, "CREATE TABLE IF NOT EXISTS sis_sesiones_token (token varchar(64) NOT NULL, usuario_id int NOT NULL, creado_en timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP, usado_en timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP, PRIMARY KEY (token))")
    ' In SQL, '''' is a string holding a single apostrophe, so this clears modulo values that
    ' consist only of that character. It runs before the MOVIL assignment below, which only fills
    ' empty values, so the cleaned rows can take part in it.
    Ejecutar(cn, "UPDATE cat_cajas SET modulo='' WHERE modulo = ''''")
    Ejecutar(cn, "ALTER TABLE cat_cajas ALTER COLUMN modulo SET DEFAULT ''")
    ' Only cajas whose modulo is still empty are set to MOVIL, so a value chosen by hand is never
    ' overwritten.
    Ejecutar(cn, "UPDATE cat_cajas SET modulo='MOVIL' WHERE codigo::text ILIKE 'CAJATAB%' AND COALESCE(modulo,'')=''")

    ' Puente de grupos: a las cajas existentes se les asigna su grupo por sus banderas
    ' (la caja nueva debe capturar el grupo al crearla).
    If grupoNuevo Then Ejecutar(cn, "UPDATE cat_cajas SET grupo='WEB' WHERE grupo='MOSTRADOR' AND (codigo::text ILIKE 'CAJATAB%' OR descripcion ILIKE '%tableta%' OR descripcion ILIKE '%movil%')")
    ' Each rule only touches cajas still in MOSTRADOR, so the first rule that matches wins. The
    ' order is WEB, then REMISIONES, then TESORERIA, then TACTIL. The first three rules run only
    ' on the startup that creates the grupo column, so a grupo chosen later is kept on every
    ' following startup.
    If grupoNuevo Then Ejecutar(cn, "UPDATE cat_cajas SET grupo='REMISIONES' WHERE grupo='MOSTRADOR' AND acepta_remisiones=true")
    If grupoNuevo Then Ejecutar(cn, "UPDATE cat_cajas SET grupo='TESORERIA' WHERE grupo='MOSTRADOR' AND cobra=false AND vende_a_credito=false")
    ' This copy has to run before pantalla_tactil is dropped just below. Once the column is gone,
    ' the check is false and the branch is skipped on every later startup.
    If Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "cat_cajas", "pantalla_tactil") Then
      Ejecutar(cn, "UPDATE cat_cajas SET grupo='TACTIL' WHERE pantalla_tactil=true AND grupo='MOSTRADOR'")
    End If
    ' pantalla_tactil queda subsumida por el grupo.
    Ejecutar(cn, "ALTER TABLE cat_cajas DROP COLUMN IF EXISTS pantalla_tactil")
    ' Columna vieja sin uso.
    Ejecutar(cn, "ALTER TABLE cat_cajas DROP COLUMN IF EXISTS es_punto_venta")

    ' Tope de grupos (CHECK), recreado a prueba de fallo: si una caja existente
    ' trae un grupo fuera del CHECK, el fallo se anota y el arranque sigue.
    Try
      ' A caja with a grupo outside this list, for example one set by hand, makes the ADD fail.
      ' The failure is only logged and startup goes on. In that case the base may be left without
      ' ck_cajas_grupo, because the DROP already ran.
      Ejecutar(cn, "ALTER TABLE cat_cajas DROP CONSTRAINT IF EXISTS ck_cajas_grupo")
      Ejecutar(cn, "ALTER TABLE cat_cajas ADD CONSTRAINT ck_cajas_grupo CHECK (grupo IN ('MOSTRADOR','TACTIL','WEB','REMISIONES','TESORERIA'))")
    Catch ex As Exception
      ' The message is written with the constraint name, so it can be told apart from other
      ' startup errors in the same log.
      EscribirLogImportacion("ck_cajas_grupo - " & ex.Message)
    End Try

    ' Catalogo vigente de modulos. No borra los existentes; los paquetes nacen
    ' activos salvo en una base sin licencia, y los addons nacen apagados.
    Using cnMods As New NpgsqlCommand("INSERT INTO sis_modulos (codigo,nombre,depende_de_codigo,activo,paquete,contratacion) VALUES " &
        "('SISTEMA','Sistema (base)',NULL,true,'SISTEMA','INTERNO')," &
        "('IMPORTACIONES','Importaciones (migrar datos de otro sistema)',NULL,true,'SISTEMA','INTERNO')," &
        "('VENTAS','Punto de venta (caja, cortes, devoluciones)','INV_BASICO',@nace,'PUNTO_VENTA','PAQUETE')," &
        "('INV_BASICO','Inventario basico (catalogo, entradas, salidas, levantamiento fisico)',NULL,@nace,'RP','PAQUETE')," &
        "('VENTAS_DOC','Ventas mostrador (cotizacion, pedido, remision)','INV_BASICO',@nace,'RP','PAQUETE')," &
        "('CXC','Cuentas por cobrar',NULL,@nace,'RP','PAQUETE')," &
        "('CXP','Cuentas por pagar',NULL,@nace,'RP','PAQUETE')," &
        "('TESORERIA','Tesoreria / Bancos',NULL,@nace,'RP','PAQUETE')," &
        "('FACT_ELECTRONICA','Facturacion electronica (CFDI de venta)',NULL,@nace,'RP','PAQUETE')," &
        "('ENLACES','Enlaces entre empresas (lo que en una es remision, en la otra es CxP)',NULL,@nace,'RP','PAQUETE')," &
        "('INV_FISICO','Inventario fisico: el PROCESO (recorrido previo, contadores, ciclos)','INV_BASICO',false,'RP','ADDON')," &
        "('MULTIALMACEN','Multialmacen (varios almacenes por sucursal y traspasos entre ellos)','INV_BASICO',false,'RP','ADDON')," &
        "('TRASPASOS','Traspasos multisucursal',NULL,false,'RP','ADDON')," &
        "('PRODUCCION','Produccion (control de fabrica)','INV_BASICO',false,'RP','ADDON')," &
        "('MAQUILA','Maquila (produccion externa)','INV_BASICO',false,'RP','ADDON')," &
        "('LOGISTICA','Logistica (embarques y taller)',NULL,false,'RP','ADDON')," &
        "('MULTISITIO','Sucursales autonomas que sincronizan con el central',NULL,false,'MULTISITIO','ADDON')," &
        "('INVENTARIOS','Inventarios (kardex) -- legado, reemplazado por INV_BASICO','INV_BASICO',@nace,'RP','INTERNO')," &
        "('CHECADORES','Checadores (relojes y asistencia)',NULL,false,'PERSONAL','PAQUETE')," &
        "('NOMINA','Nomina',NULL,false,'PERSONAL','PAQUETE')," &
        "('MOVIL','App movil de campo (checadas con GPS y foto, prealtas)','CHECADORES',false,'PERSONAL','ADDON')," &
        "('RECURSOS_HUMANOS','Recursos Humanos','NOMINA',false,'PERSONAL','ADDON')," &
        "('NOMINA_FISCAL','Timbrado del CFDI de nomina','NOMINA',false,'PERSONAL','ADDON')," &
        "('WHATSAPP','WhatsApp (avisos, cobranza y autofacturacion desde el ticket)',NULL,false,'RP','ADDON')," &
        "('CAMARAS','Camaras por caja (foto y grabacion del ticket, grabadores HIKVISION)',NULL,false,'RP','ADDON') " &
        "ON CONFLICT DO NOTHING", cn)
      ' A new base (sinLicencia true) gets its packages switched off, and an upgraded base gets
      ' them switched on. Addons always start off, and SISTEMA and IMPORTACIONES always start on.
      ' ON CONFLICT DO NOTHING leaves the activo flag of modules that already exist as it is, so
      ' this choice only affects newly added codes.
      cnMods.Parameters.AddWithValue("@nace", Not sinLicencia)
      cnMods.ExecuteNonQuery()
    End Using

    ' Alinear paquete y modalidad con la tabla de modulos (idempotente, no toca
    ' licencias ni reloj de prueba).
    Ejecutar(cn, "UPDATE sis_modulos SET paquete=v.paquete, contratacion=v.contratacion FROM (VALUES
  ('SISTEMA','SISTEMA','INTERNO'),('IMPORTACIONES','SISTEMA','INTERNO'),('INVENTARIOS','RP','INTERNO'),
  ('VENTAS','PUNTO_VENTA','PAQUETE'),
  ('INV_BASICO','RP','PAQUETE'),('VENTAS_DOC','RP','PAQUETE'),('CXC','RP','PAQUETE'),('CXP','RP','PAQUETE'),
  ('TESORERIA','RP','PAQUETE'),('FACT_ELECTRONICA','RP','PAQUETE'),('ENLACES','RP','PAQUETE'),
  ('INV_FISICO','RP','ADDON'),('MULTIALMACEN','RP','ADDON'),('TRASPASOS','RP','ADDON'),
  ('PRODUCCION','RP','ADDON'),('MAQUILA','RP','ADDON'),('LOGISTICA','RP','ADDON'),
  ('MULTISITIO','MULTISITIO','ADDON'),
  ('CHECADORES','PERSONAL','PAQUETE'),('NOMINA','PERSONAL','PAQUETE'),
  ('MOVIL','PERSONAL','ADDON'),('RECURSOS_HUMANOS','PERSONAL','ADDON'),('NOMINA_FISCAL','PERSONAL','ADDON'),
  ('WHATSAPP','RP','ADDON'),('CAMARAS','RP','ADDON')
) AS v(codigo,paquete,contratacion) WHERE sis_modulos.codigo = v.codigo::citext
  AND (sis_modulos.paquete IS DISTINCT FROM v.paquete OR sis_modulos.contratacion IS DISTINCT FROM v.contratacion)")

    ' Dependencias reales: fabricar y maquilar dependen de INV_BASICO. Corrige
    ' valores sembrados antes (cuando dependian de INVENTARIOS).
    Ejecutar(cn, "UPDATE sis_modulos SET depende_de_codigo='INV_BASICO', updated_at=CURRENT_TIMESTAMP WHERE codigo IN ('PRODUCCION','MAQUILA') AND depende_de_codigo='INVENTARIOS'")

    ' Apaga produccion y taller cuando no se usan.
    ApagarProduccionYTallerSinUso(cn)

    ' Observaciones por partida en las copias de factura.
    ObservacionesPartidaEnCopiasDeFactura(cn)

    ' Quita las refacciones cuando no hay taller.
    QuitarRefaccionesSinTaller(cn)

    ' Punto de reorden: prender y apagar solo con saldo.
    PrenderReordenYApagarSoloConSaldo(cn)

    ' El costo de un renglon de venta se ata a la unidad que se captura.
    CostoRenglonVentaPorUnidadCapturada(cn)

    ' Ventas_doc, inventarios, CxC y CxP ya no dependen del modulo VENTAS.
    Ejecutar(cn, "UPDATE sis_modulos SET depende_de_codigo='INV_BASICO', updated_at=CURRENT_TIMESTAMP WHERE codigo IN ('VENTAS_DOC','INVENTARIOS') AND depende_de_codigo='VENTAS'")
    ' Unlike VENTAS_DOC and INVENTARIOS, CXC and CXP end with no dependency at all. Each statement
    ' only touches rows still pointing at VENTAS, so it does nothing after the first run.
    Ejecutar(cn, "UPDATE sis_modulos SET depende_de_codigo=NULL, updated_at=CURRENT_TIMESTAMP WHERE codigo IN ('CXC','CXP') AND depende_de_codigo='VENTAS'")

    ' Cajas abiertas a nombre de usuarios sin perfil de cajero: se cierran en
    ' silencio, sin arqueo, con una nota en las observaciones.
    Ejecutar(cn, "UPDATE ven_caja_sesiones s SET estatus='CERRADA', fecha_cierre=NOW(), " &
        "observaciones_cierre=COALESCE(observaciones_cierre,'') || '[Cerrada por el sistema el ' || " &
        "to_char(NOW(),'DD/MM/YYYY HH24:MI') || ': la caja estaba a nombre de un usuario sin perfil de cajero. " &
        "No se hizo arqueo.]', updated_at=CURRENT_TIMESTAMP " &
        "FROM sis_usuarios u LEFT JOIN sis_perfiles p ON p.id = u.perfil_id " &
        "WHERE s.usuario_apertura_id = u.id AND s.estatus='ABIERTA' " &
        "  AND COALESCE(p.pantalla_inicio,'') NOT IN ('PUNTO_VENTA','SUPERVISOR_TOUCH')")

    ' VENTAS sin dependencia: restaura el enlace a INV_BASICO.
    Ejecutar(cn, "UPDATE sis_modulos SET depende_de_codigo='INV_BASICO', updated_at=CURRENT_TIMESTAMP WHERE codigo='VENTAS' AND COALESCE(depende_de_codigo,'')=''")

    ' Con una demo otorgada, a todo modulo activo sin prueba se le pone su reloj:
    ' desde la fecha de la demo hasta el vencimiento de la licencia (o 30 dias).
    Ejecutar(cn, "UPDATE sis_modulos m SET prueba_inicio=c.demo_otorgada, prueba_vence=COALESCE(c.fecha_vencimiento_licencia::date, c.demo_otorgada + 30), updated_at=CURRENT_TIMESTAMP FROM sis_empresa_configuracion c WHERE c.id=1 AND c.demo_otorgada IS NOT NULL AND c.estado_licencia='DEMO' " &
      "  AND m.activo AND m.codigo <> 'SISTEMA' AND m.prueba_inicio IS NULL")

    ' Registrar como marca los modulos que ya tienen prueba (no se vuelven a otorgar).
    Try
      ' Collects the codes of modules that already have a trial clock, so their trial is not
      ' granted again. The empty Catch swallows any failure while reading or registering, and
      ' startup continues without the mark. MarcaPruebas is called only when at least one code
      ' exists.
      Dim conEspInicial As New List(Of String)
      Using cnEsp As New NpgsqlCommand("SELECT codigo FROM sis_modulos WHERE prueba_inicio IS NOT NULL", cn)
        Using rd = cnEsp.ExecuteReader()
          While rd.Read() : conEspInicial.Add(rd.GetString(0)) : End While
        End Using
      End Using
      ' Nothing is registered when no module has a trial yet.
      If conEspInicial.Count > 0 Then MarcaPruebas.Registrar(conEspInicial)
    Catch
    End Try

    ' Licencia: una DEMO sin firma queda SIN_LICENCIA; con licencia firmada, el
    ' estado y las fechas los carga el archivo.
    Ejecutar(cn, "UPDATE sis_empresa_configuracion SET estado_licencia='SIN_LICENCIA', fecha_vencimiento_licencia=NULL, duracion_dias_licencia=0, updated_at=CURRENT_TIMESTAMP WHERE id=1 AND estado_licencia='DEMO' AND COALESCE(licencia_firma,'')=''")
    ' Lo mismo con la EVALUACION sin firma de los formatos de licencia anteriores al 3.
    Ejecutar(cn, "UPDATE sis_empresa_configuracion SET estado_licencia='SIN_LICENCIA', fecha_vencimiento_licencia=NULL, duracion_dias_licencia=0, updated_at=CURRENT_TIMESTAMP WHERE id=1 AND estado_licencia='EVALUACION' AND COALESCE(licencia_firma,'')='' AND COALESCE(licencia_formato,1) < 3")

    ' Admin de fabrica: clave inicial del sistema.
    Using cmdAdm As New NpgsqlCommand("INSERT INTO sis_usuarios (id,nombre,usuario,password_hash,activo,sucursal_id,acceso_todas_sucursales) VALUES (1, 'Administrador', 'admin', @pwd, true, 1, true) ON CONFLICT DO NOTHING", cn)
      ' The hash is computed at every startup, but it is used only when no row conflicts. An
      ' existing admin, or any row clashing on the inserted keys, keeps its current password.
      cmdAdm.Parameters.AddWithValue("@pwd", PasswordPos.Hashear("TeltaRel2026"))
      cmdAdm.ExecuteNonQuery()
    End Using

    ' Claves de autorizacion del admin y del supervisor.
    ClaveAdminPos.Asegurar(cn)
    ' The supervisor key is ensured after the admin one, once the admin user inserted above
    ' exists.
    ClaveAdminPos.AsegurarSupervisor(cn)

    ' Realinea los contadores de identidad contra los datos reales (tablas
    ' sembradas de fabrica con ids propios).
    SincronizarSecuencias(cn)

    '--- catalogo de formularios ---
    Dim catalogo As Tuple(Of String, String, String)() = {
     Tuple.Create("venHistorialCliente", "Historial de ventas por cliente (documentos y sus partidas)", "Ventas"),
     Tuple.Create("venUltimosPreciosArticulo", "Ultimos precios de un articulo por cliente", "Ventas"),
     Tuple.Create("configuracionEmpresa", "Datos generales de la empresa", "Sistema"),
     Tuple.Create("posRevisionContingencia", "Ventas hechas sin servidor por revisar (tableta)", "Ventas"),
     Tuple.Create("sisCasillasIniciales", "Casillas iniciales (con que estado nace cada casilla del sistema)", "Sistema"),
     Tuple.Create("sisPlantillasTicket", "Editor de tickets", "Sistema"),
     Tuple.Create("sisFormatosImpresos", "Disenar formatos impresos (cotizacion, pedido, remision, venta y compras en hoja carta)", "Sistema"),
     Tuple.Create("sisSoporteRemoto", "Soporte remoto (ver y controlar la pantalla de un equipo)", "Sistema"),
     Tuple.Create("sisSoporteVerClave", "Ver la clave VNC de una caja (soporte remoto)", "Sistema"),
     Tuple.Create("crudSucursales", "Sucursales", "Sistema"),
     Tuple.Create("frmUsuarios", "Usuarios", "Sistema"),
     Tuple.Create("permisos", "Permisos", "Sistema"),
     Tuple.Create("temaVisualConfig", "Apariencia del sistema", "Sistema"),
     Tuple.Create("bdConfig", "Configuracion de base de datos", "Sistema"),
     Tuple.Create("sisTablero", "Tablero (indicadores del dia, por kiosco)", "Sistema"),
     Tuple.Create("sisModulos", "Modulos y licencias", "Sistema"),
     Tuple.Create("sisApiTokens", "Llaves de automatizacion (API)", "Sistema"),
     Tuple.Create("autorizaSupervisor", "Autorizar operaciones con candado de seguridad (supervisor)", "Sistema"),
     Tuple.Create("autorizaGerencial", "Autorizar solicitudes remotas de cualquier sucursal sin ser gerente local (bypass total, direccion)", "Sistema"),
     Tuple.Create("autorizaCXC", "Autorizar solicitudes de cobro a clientes (CxC), rol global sin importar sucursal", "Sistema"),
     Tuple.Create("autorizaCXP", "Autorizar solicitudes relacionadas con proveedores (CxP), rol global sin importar sucursal", "Sistema"),
     Tuple.Create("sisAutorizaciones", "Bitacora de autorizaciones (candados de seguridad)", "Sistema"),
     Tuple.Create("sisPoliticaCaja", "Politica de caja y nomina (faltantes y bono)", "Sistema"),
     Tuple.Create("sisProcesosEjecutados", "Reporte: procesos ejecutados y quien los ejecuto", "Sistema"),
     Tuple.Create("sisBitacoraGeneral", "Bitacora general del sistema", "Sistema"),
     Tuple.Create("sisAuditoriaCatalogos", "Auditoria de catalogos (quien cambio que campo, y como estaba antes)", "Sistema"),
     Tuple.Create("whaConfig", "WhatsApp: conexion con Meta (numero, token y horarios)", "WhatsApp"),
     Tuple.Create("telConfig", "Avisos por Telegram (bot interno: cortes y alertas)", "Sistema"),
     Tuple.Create("sisCorreoSalida", "Correo de salida (cuenta SMTP para mandar facturas por correo)", "Sistema"),
     Tuple.Create("whaEventos", "WhatsApp: que avisa el sistema, modulo por modulo", "WhatsApp"),
     Tuple.Create("whaPlantillas", "WhatsApp: plantillas de mensaje", "WhatsApp"),
     Tuple.Create("whaBandeja", "WhatsApp: bandeja de envios, errores y costo", "WhatsApp"),
     Tuple.Create("whaConversaciones", "WhatsApp: conversaciones, comprobantes recibidos y atencion humana", "WhatsApp"),
     Tuple.Create("whaCanales", "WhatsApp: alta de numeros por departamento y quien atiende cada uno", "WhatsApp"),
     Tuple.Create("whaCanalesTodos", "WhatsApp: ver las conversaciones de TODOS los canales, no solo los asignados", "WhatsApp"),
     Tuple.Create("whaConsentimiento", "WhatsApp: padron de consentimiento (opt-in)", "WhatsApp"),
     Tuple.Create("sisPerfiles", "Perfiles de usuario", "Sistema"),
     Tuple.Create("posClientes", "Clientes", "Ventas"),
     Tuple.Create("posCatalogoClientes", "Catalogo general de clientes", "Ventas"),
     Tuple.Create("posProveedores", "Proveedores", "Compras"),
     Tuple.Create("posCatalogoProveedores", "Catalogo general de proveedores", "Compras"),
     Tuple.Create("posArticulos", "Articulos", "Inventarios"),
     Tuple.Create("posCatalogoGeneral", "Catalogo general de articulos", "Inventarios"),
     Tuple.Create("posUnidades", "Unidades de medida", "Inventarios"),
     Tuple.Create("posLineas", "Lineas de articulos", "Inventarios"),
     Tuple.Create("posImportarImagenes", "Importacion de imagenes", "Inventarios"),
     Tuple.Create("posGruposArticulos", "Grupos de articulos", "Inventarios"),
     Tuple.Create("posMarcas", "Marcas", "Inventarios"),
     Tuple.Create("invConvertir", "Convertir presentacion (bulto a kilo)", "Inventarios"),
     Tuple.Create("invAuditoriaExistencias", "Auditoria de existencias (descuadres contra el kardex y evidencia de manipulacion)", "Inventarios"),
     Tuple.Create("invAuditoriaRecomponer", "Recomponer un saldo de existencia descuadrado generando el ajuste que lo justifica", "Inventarios"),
     Tuple.Create("sisCatalogoSat", "Actualizar catalogo SAT (CFDI)", "Fiscal"),
     Tuple.Create("posImpuestos", "Impuestos", "Sistema"),
     Tuple.Create("posMonedas", "Monedas", "Sistema"),
     Tuple.Create("posListasPrecios", "Listas de precios", "Ventas"),
     Tuple.Create("posClienteListaPrecio", "Asignar la lista de precios a un cliente (alta y ficha, tambien desde caja)", "Ventas"),
     Tuple.Create("posClienteValidarSat", "Validar un cliente en el SAT (ficha y caja), sin el catalogo de clientes", "Ventas"),
     Tuple.Create("posVerCosto", "Ver el costo y el margen de utilidad en las pantallas de venta", "Ventas"),
     Tuple.Create("posAbrirCajon", "Abrir el cajon de dinero sin una venta de por medio", "Ventas"),
     Tuple.Create("posPrecioMargen", "Fijar el precio de venta por % de utilidad (F6)", "Ventas"),
     Tuple.Create("posPromociones", "Promociones (2x1, 3x2, mercancia de regalo)", "Ventas"),
     Tuple.Create("posZonas", "Zonas", "Ventas"),
     Tuple.Create("posGruposClientes", "Grupos de clientes", "Ventas"),
     Tuple.Create("posGruposProveedores", "Grupos de proveedores", "Compras"),
     Tuple.Create("posVendedores", "Vendedores", "Ventas"),
     Tuple.Create("posAlmacenes", "Almacenes", "Sistema"),
     Tuple.Create("posCajas", "Cajas", "Punto de venta"),
     Tuple.Create("sisVideoGrabadores", "Grabadores de video (camaras por caja)", "Camaras"),
     Tuple.Create("posVerVideoTicket", "Ver la foto y el video de un ticket", "Camaras"),
     Tuple.Create("posAcomodarMatriz", "Acomodar la matriz del punto de venta (familias y productos)", "Punto de venta"),
     Tuple.Create("posFormasPago", "Formas de pago", "Punto de venta"),
     Tuple.Create("basculaConfig", "Configuracion de bascula", "Sistema"),
     Tuple.Create("keplerEnviar", "Mandar documentos a Kepler", "Sistema"),
     Tuple.Create("keplerConfig", "Enlace con Kepler (configuracion y libro de envios)", "Sistema"),
     Tuple.Create("impresoraConfig", "Configuracion de impresora", "Sistema"),
     Tuple.Create("conexionServidor", "Direccion del servidor de esta terminal", "Sistema"),
     Tuple.Create("posTiposDocumento", "Tipos de documento", "Sistema"),
     Tuple.Create("posVenta", "Punto de venta", "Punto de venta"),
     Tuple.Create("turOperar", "Turnos: sacar, llamar y atender", "Punto de venta"),
     Tuple.Create("turConsultar", "Turnos: pantalla de llamado y lista del dia", "Punto de venta"),
     Tuple.Create("turConfigurar", "Turnos: filas, puestos, botones y encender por sucursal", "Punto de venta"),
     Tuple.Create("posVentaCancelar", "Cancelar venta", "Punto de venta"),
     Tuple.Create("posCaja", "Apertura y cierre de caja", "Punto de venta"),
     Tuple.Create("posCajaCobros", "Cobros CxC en caja", "Punto de venta"),
     Tuple.Create("posCajaPagoProveedores", "Pago a proveedores en caja", "Punto de venta"),
     Tuple.Create("posHistorialCancelaciones", "Historial de cancelaciones", "Punto de venta"),
     Tuple.Create("posGestorDocumentos", "Gestor de documentos", "Punto de venta"),
     Tuple.Create("posCajaMovimiento", "Depositos y retiros de caja", "Punto de venta"),
     Tuple.Create("posCajaMovimientosConsulta", "Consulta de movimientos de caja", "Punto de venta"),
     Tuple.Create("posTurnosAbiertos", "Turnos de caja abiertos", "Punto de venta"),
     Tuple.Create("posSurtidores", "Surtidores", "Punto de venta"),
     Tuple.Create("posCandados", "Candados de venta", "Punto de venta"),
     Tuple.Create("posCerrarTurnoSupervision", "Cerrar un turno desde otro equipo (supervision)", "Punto de venta"),
     Tuple.Create("posAbrirTurnoSinClave", "Abrir su turno sin la clave de un supervisor (queda registrado)", "Operar sin clave de supervisor"),
     Tuple.Create("posCerrarTurnoSinClave", "Cerrar su turno sin la clave de un supervisor (queda registrado)", "Operar sin clave de supervisor"),
     Tuple.Create("posCreditoSinClave", "Fiar fuera de limite o a un cliente restringido sin la clave de un supervisor (queda registrado)", "Operar sin clave de supervisor"),
     Tuple.Create("invCostoSinClave", "Corregir el costo de un articulo y recalcular costos sin la clave de un supervisor (queda registrado)", "Operar sin clave de supervisor"),
     Tuple.Create("posCajaMovimientoCancelar", "Cancelar depositos, retiros y gastos del turno de caja", "Punto de venta"),
     Tuple.Create("posCortesCaja", "Cortes de caja", "Punto de venta"),
     Tuple.Create("posCorregirCorte", "Corregir el efectivo contado de un corte de caja cerrado", "Punto de venta"),
     Tuple.Create("posReabrirCorte", "Reabrir un corte de caja cerrado para capturar lo que falto (cobros, movimientos, correcciones) y cerrarlo de nuevo", "Punto de venta"),
     Tuple.Create("posCajaGeneral", "Caja general de la sucursal (solo consulta)", "Punto de venta"),
     Tuple.Create("posArqueoCaja", "Arqueo de caja (conteo sin cerrar el turno)", "Punto de venta"),
     Tuple.Create("posArqueosConsulta", "Arqueos y diferencias (auditoria de cajas y cajeros)", "Punto de venta"),
     Tuple.Create("posDevoluciones", "Gestor de devoluciones", "Punto de venta"),
     Tuple.Create("posCancelarDevolucion", "Cancelar devolucion", "Punto de venta"),
     Tuple.Create("posOrdenesSitio", "Ordenes al sitio: cancelar y devolver tickets de una caja remota", "Punto de venta"),
     Tuple.Create("posDocCotizacion", "Cotizacion", "Ventas"),
     Tuple.Create("posDocPedido", "Pedido (ventas)", "Ventas"),
     Tuple.Create("posDocRemision", "Remision", "Ventas"),
     Tuple.Create("posFolios", "Folios de documentos", "Sistema"),
     Tuple.Create("posReporteFolios", "Reporte de folios", "Sistema"),
     Tuple.Create("posEmpresas", "Empresas", "Sistema"),
     Tuple.Create("sisEnlacesEmpresa", "Enlaces entre empresas (que documento de una empresa genera cual en otra)", "Sistema"),
     Tuple.Create("sisEnlacesPendientes", "Pendientes de enlace entre empresas", "Sistema"),
     Tuple.Create("hermanasMovimientos", "Movimientos con empresas del grupo (recibir, confirmar, lo enviado y su auditoria)", "Sistema"),
     Tuple.Create("sisHermanas", "Empresas hermanas (a cual se le vende al costo)", "Sistema"),
     Tuple.Create("cxpPedidoHermana", "Pedido a empresa hermana (carrito; la caja tambien lo concede)", "Compras"),
     Tuple.Create("sisSitiosSincronizacion", "Sitios de sincronizacion (sucursales autonomas)", "Sistema"),
     Tuple.Create("sisEstadoSincronizacion", "Estado de la sincronizacion con el central", "Sistema"),
     Tuple.Create("posCuentasContables", "Cuentas contables", "Tesoreria"),
     Tuple.Create("tesRepositorios", "Repositorios financieros", "Tesoreria"),
     Tuple.Create("tesRepositoriosAjenos", "Mover dinero de repositorios ajenos (con autorizacion)", "Tesoreria"),
     Tuple.Create("tesPagosProgramados", "Configurar los pagos programados (nomina, pagos por programa)", "Tesoreria"),
     Tuple.Create("tesPagosDelDia", "Ver, confirmar y reprogramar los pagos del dia", "Tesoreria"),
     Tuple.Create("tesMetasPago", "Metas de pago a proveedor: facturas en uno o varios dias", "Tesoreria"),
     Tuple.Create("respAvisoDiario", "Recibe el aviso diario del respaldo en la nube (funciono o fallo)", "Sistema"),
     Tuple.Create("tesProyectos", "Proyectos con presupuesto (alta, presupuesto y avance)", "Tesoreria"),
     Tuple.Create("tesBancos", "Bancos", "Tesoreria"),
     Tuple.Create("tesComisionesTerminal", "Comisiones de terminal", "Tesoreria"),
     Tuple.Create("tesCobrosTerminal", "Cobros de terminal sin venta (dinero cobrado que no tiene documento)", "Tesoreria"),
     Tuple.Create("tesComisionesTerminalEditar", "Modificar comisiones de terminal", "Tesoreria"),
     Tuple.Create("tesReasignarCuentaPago", "Mover un cobro con tarjeta a otra cuenta o terminal", "Tesoreria"),
     Tuple.Create("tesConciliacion", "Conciliacion bancaria", "Tesoreria"),
     Tuple.Create("tesMovimientos", "Movimientos y traspasos", "Tesoreria"),
     Tuple.Create("tesAuditoriaDinero", "Auditoria del motor de dinero (saldos contra ledger y escrituras fuera de la app)", "Tesoreria"),
     Tuple.Create("tesArqueo", "Arqueo de repositorio (contar boveda, caja general o cuadrar banco)", "Tesoreria"),
     Tuple.Create("tesArqueoAjuste", "Ajustar el saldo de un repositorio segun su arqueo", "Tesoreria"),
     Tuple.Create("tesPolizas", "Polizas", "Tesoreria"),
     Tuple.Create("gtoConceptos", "Conceptos de gasto", "Tesoreria"),
     Tuple.Create("gtoFamilias", "Familias de gasto (solo oficina)", "Tesoreria"),
     Tuple.Create("gtoAlta", "Gastos", "Tesoreria"),
     Tuple.Create("gtoConsulta", "Consulta de gastos", "Tesoreria"),
     Tuple.Create("gtoCancelar", "Cancelar un gasto de tesoreria", "Tesoreria"),
     Tuple.Create("invMovimiento", "Movimiento de inventario", "Inventarios"),
     Tuple.Create("consReimprimir", "Consultas: reimprimir", "Sistema"),
     Tuple.Create("consExportar", "Consultas: exportar a Excel y PDF", "Sistema"),
     Tuple.Create("consSumas", "Consultas: ver sumas", "Sistema"),
     Tuple.Create("invMerma", "Mermas (salida directa por merma)", "Inventarios"),
     Tuple.Create("invMermaInversa", "Ajuste sobrantes (entrada por ajuste)", "Inventarios"),
     Tuple.Create("invConsultaMovimientos", "Consulta de movimientos", "Inventarios"),
     Tuple.Create("invMisMovimientos", "Mis movimientos de almacen (lo que yo capture)", "Inventarios"),
     Tuple.Create("invInventarioFisico", "Levantamiento completo (marbetes y recuento)", "Inventarios"),
     Tuple.Create("invAjusteExistencia", "Ajuste de existencia (levantamiento simple)", "Inventarios"),
     Tuple.Create("invTraspasoAlmacen", "Traspaso entre almacenes", "Inventarios"),
     Tuple.Create("invKardex", "Kardex", "Inventarios"),
     Tuple.Create("invRepExistenciaCostoSucursal", "Reporte: existencia a costo promedio por sucursal", "Inventarios"),
     Tuple.Create("invRepExistenciaCostoAlmacen", "Reporte: existencia a costo promedio por almacen", "Inventarios"),
     Tuple.Create("invRepMultiUnidad", "Reporte: articulos con mas de una unidad de medida", "Inventarios"),
     Tuple.Create("invRepFaltantes", "Reporte: faltantes por punto de reorden", "Inventarios"),
     Tuple.Create("posVentaContado", "Remisionar/facturar de CONTADO (cobra en caja, exige apertura)", "Ventas"),
     Tuple.Create("posVentaCredito", "Remisionar/facturar a CREDITO (abre saldo del cliente, sin caja)", "Ventas"),
     Tuple.Create("posConsultaVentas", "Consulta de ventas", "Ventas"),
     Tuple.Create("posConsultaCotizaciones", "Consulta de cotizaciones", "Ventas"),
     Tuple.Create("posConsultaPedidosVenta", "Consulta de pedidos (ventas)", "Ventas"),
     Tuple.Create("posConsultaRemisiones", "Consulta de remisiones", "Ventas"),
     Tuple.Create("posConsultaFacturas", "Consulta de facturas", "Ventas"),
     Tuple.Create("posConsultaTodosMovimientosVenta", "Consulta de todos los movimientos de venta", "Ventas"),
     Tuple.Create("posRepPorCliente", "Reporte: ventas por cliente", "Ventas"),
     Tuple.Create("posRepVentasPorArticulo", "Reporte: ventas por articulo", "Ventas"),
     Tuple.Create("posRepAntiguedadSaldosCliente", "Reporte: antiguedad de saldos de clientes", "Ventas"),
     Tuple.Create("posRepPendientesVenta", "Reporte: pendientes de remisionar y de facturar", "Ventas"),
     Tuple.Create("cxcCobranza", "Cobranza", "CxC-CxP"),
     Tuple.Create("cxcCancelarCobro", "Cancelar cobro", "CxC-CxP"),
     Tuple.Create("cxcCambiarFormaPago", "Cambiar la forma de pago de un cobro (efectivo a transferencia o tarjeta)", "CxC-CxP"),
     Tuple.Create("cxcReprogramar", "Reprogramar fecha de cobro (cronograma)", "CxC-CxP"),
     Tuple.Create("cxcEstadoCuenta", "Estado de cuenta (clientes)", "CxC-CxP"),
     Tuple.Create("cxcConceptos", "Conceptos de cobranza (catalogo)", "CxC-CxP"),
     Tuple.Create("cxcCargo", "Cargo a cliente", "CxC-CxP"),
     Tuple.Create("cxcAnticipo", "Anticipos de cliente", "CxC-CxP"),
     Tuple.Create("cxcBonificacion", "Bonificacion a cliente", "CxC-CxP"),
     Tuple.Create("cxcAjusteSaldo", "Ajuste de saldo a cliente (sin dinero)", "CxC-CxP"),
     Tuple.Create("cxcCobroFuera", "Cobro recibido fuera del sistema (aplica al documento, no entra a caja ni banco)", "CxC-CxP"),
     Tuple.Create("cxcCancelarCargo", "Cancelar cargo a cliente", "CxC-CxP"),
     Tuple.Create("cxcChequeDevuelto", "Cheque devuelto de cliente", "CxC-CxP"),
     Tuple.Create("cxcRepPorCliente", "Reporte: cobros por cliente", "CxC-CxP"),
     Tuple.Create("cxcRepConsecutivo", "Reporte: consecutivo de cobros", "CxC-CxP"),
     Tuple.Create("cxcRepMovimientos", "Reporte: movimientos de CxC", "CxC-CxP"),
     Tuple.Create("cxcRepAnticipos", "Reporte: aplicacion de anticipos de clientes", "CxC-CxP"),
     Tuple.Create("cxpAnticipo", "Anticipos a proveedor", "CxC-CxP"),
     Tuple.Create("cxpBonificacion", "Bonificacion de proveedor", "CxC-CxP"),
     Tuple.Create("cxpAjusteSaldo", "Ajuste de saldo a proveedor (sin dinero)", "CxC-CxP"),
     Tuple.Create("cxpPagoFuera", "Pago hecho fuera del sistema (aplica al documento, no sale de caja ni banco)", "CxC-CxP"),
     Tuple.Create("cxpChequeDevuelto", "Cheque propio devuelto a proveedor", "CxC-CxP"),
     Tuple.Create("cxpRepPagosPorProveedor", "Reporte: pagos por proveedor", "CxC-CxP"),
     Tuple.Create("cxpRepConsecutivo", "Reporte: consecutivo de pagos", "CxC-CxP"),
     Tuple.Create("cxpRepMovimientos", "Reporte: movimientos de CxP", "CxC-CxP"),
     Tuple.Create("cxpRepAnticipos", "Reporte: aplicacion de anticipos a proveedores", "CxC-CxP"),
     Tuple.Create("cxpCompra", "Compra directa", "Compras"),
     Tuple.Create("cxpConsultaCompras", "Consulta de compras directas", "Compras"),
     Tuple.Create("cxpDocPedido", "Pedido (compras)", "Compras"),
     Tuple.Create("cxpDocOrdenEntrada", "Orden de entrada", "Compras"),
     Tuple.Create("cxpDocAplicacionOrden", "Aplicacion de orden de entrada", "Compras"),
     Tuple.Create("cxpConsultaPedidos", "Consulta de pedidos", "Compras"),
     Tuple.Create("cxpPedidosBajoStock", "Pedidos con bajo stock", "Compras"),
     Tuple.Create("cxpRegenerarProveedores", "Proceso: regenerar proveedores por articulo desde las compras", "Compras"),
     Tuple.Create("cxpConsultaOrdenesEntrada", "Consulta de ordenes de entrada", "Compras"),
     Tuple.Create("cxpConsultaAplicaciones", "Consulta de aplicaciones de orden", "Compras"),
     Tuple.Create("cxpConsultaTodosMovimientos", "Consulta de todos los movimientos de compra", "Compras"),
     Tuple.Create("cxpCancelarCompra", "Cancelar documentos de compra", "Compras"),
     Tuple.Create("cxpSeguimiento", "Seguimiento de la cadena de compra", "Compras"),
     Tuple.Create("cxpSaldarPedido", "Saldar pedidos (cerrar lo que ya no va a llegar)", "Compras"),
     Tuple.Create("cxpRepPorProveedor", "Reporte: compras por proveedor", "Compras"),
     Tuple.Create("cxpRepPorArticulo", "Reporte: compras por articulo", "Compras"),
     Tuple.Create("cxpJuntaProveedor", "Analisis de proveedor (compras ano contra ano, plazos de pago, ventas de sus productos con margen, inventario y cobertura)", "Compras"),
     Tuple.Create("cxpRepAntiguedadSaldos", "Reporte: antiguedad de saldos a proveedor", "Compras"),
     Tuple.Create("cxpRepPendientes", "Reporte: pendientes de surtir y de facturar", "Compras"),
     Tuple.Create("cxpDevoluciones", "Gestor de devoluciones a proveedor", "Compras"),
     Tuple.Create("cxpCancelarDevolucionCompra", "Cancelar devolucion a proveedor", "Compras"),
     Tuple.Create("cxpCargo", "Cargo a proveedor", "CxC-CxP"),
     Tuple.Create("cxpCancelarCargo", "Cancelar cargo a proveedor", "CxC-CxP"),
     Tuple.Create("cxpPago", "Pago a proveedor", "CxC-CxP"),
     Tuple.Create("cxpCancelarPago", "Cancelar pago a proveedor", "CxC-CxP"),
     Tuple.Create("cxpReprogramar", "Reprogramar fecha de pago (cronograma)", "CxC-CxP"),
     Tuple.Create("cxpEstadoCuenta", "Estado de cuenta (proveedores)", "CxC-CxP"),
     Tuple.Create("proCentrosTrabajo", "Centros de trabajo (procesos)", "Produccion"),
     Tuple.Create("proRecetas", "Recetas (BOM)", "Produccion"),
     Tuple.Create("proOrdenAlta", "Ordenes de produccion", "Produccion"),
     Tuple.Create("proOrdenConsulta", "Consulta de ordenes de produccion", "Produccion"),
     Tuple.Create("proProducirTactil", "Produccion tactil (producir con la receta en un paso)", "Produccion"),
     Tuple.Create("maqMaquiladores", "Maquiladores (catalogo)", "Maquila"),
     Tuple.Create("maqEnvio", "Envio de materia prima a maquila", "Maquila"),
     Tuple.Create("maqRecepcion", "Recepcion de maquila (genera CxP y costea el producto)", "Maquila"),
     Tuple.Create("maqDevolucion", "Devolucion de sobrante de maquila", "Maquila"),
     Tuple.Create("maqCancelarRecepcion", "Cancelar recepcion de maquila", "Maquila"),
     Tuple.Create("maqConsulta", "Consulta de maquila (envios y recepciones)", "Maquila"),
     Tuple.Create("maqRepSaldos", "Reporte: material en poder de cada maquilador", "Maquila"),
     Tuple.Create("maqRepRendimiento", "Reporte: rendimiento real vs receta", "Maquila"),
     Tuple.Create("maqPrecios", "Lista de precios de maquila por maquilador", "Maquila"),
     Tuple.Create("logVehiculos", "Vehiculos", "Logistica"),
     Tuple.Create("logChoferes", "Choferes", "Logistica"),
     Tuple.Create("logPuntosRevision", "Puntos de revision (checklist)", "Logistica"),
     Tuple.Create("logCheckIn", "Check-in de vehiculo", "Logistica"),
     Tuple.Create("logOrdenTaller", "Orden de taller", "Logistica"),
     Tuple.Create("logEmbarqueAlta", "Embarques", "Logistica"),
     Tuple.Create("logEmbarqueConsulta", "Consulta de embarques", "Logistica"),
     Tuple.Create("logVencimientos", "Vencimientos (seguros/verificacion/licencias)", "Logistica"),
     Tuple.Create("logOrdenTallerCancelar", "Cancelar orden de taller", "Logistica"),
     Tuple.Create("logTallerServicioExterno", "Taller: servicio externo (genera CxP)", "Logistica"),
     Tuple.Create("logTallerPedido", "Taller: pedir refacciones a proveedor", "Logistica"),
     Tuple.Create("logEstatusOrdenTaller", "Estados de orden de taller (catalogo)", "Logistica"),
     Tuple.Create("invContadores", "Contadores de inventario fisico", "Inventarios"),
     Tuple.Create("invFisicoConteo", "Capturar conteos de inventario fisico", "Inventarios"),
     Tuple.Create("invFisicoResolver", "Resolver discrepancias de conteo", "Inventarios"),
     Tuple.Create("invCiclosConteo", "Ciclo de conteos por familia", "Inventarios"),
     Tuple.Create("invRepFisico", "Reportes: resultados del inventario fisico", "Inventarios"),
     Tuple.Create("invAyudantesConteo", "Dar de alta ayudantes de conteo (usuarios temporales)", "Inventarios"),
     Tuple.Create("invPreinventario", "Preinventario (recorrido previo al conteo)", "Inventarios"),
     Tuple.Create("logTalleresExternos", "Talleres externos (catalogo)", "Logistica"),
     Tuple.Create("logEmbarqueCancelar", "Cancelar embarque", "Logistica"),
     Tuple.Create("logEmbarqueTercero", "Derivar embarque a un tercero (genera CxP)", "Logistica"),
     Tuple.Create("logEmbarqueGasto", "Gastos de embarque (generan CxP)", "Logistica"),
     Tuple.Create("logEmbarqueFacturar", "Remisionar / facturar el flete", "Logistica"),
     Tuple.Create("logCartaPorte", "Carta Porte: armar desde el embarque, catalogos e historial", "Logistica"),
     Tuple.Create("logCartaPorteTimbrar", "Carta Porte: timbrar", "Logistica"),
     Tuple.Create("traEaSolicitud", "Solicitud de traspaso (entre almacenes)", "Traspasos"),
     Tuple.Create("traEaSurtir", "Surtir traspaso (entre almacenes)", "Traspasos"),
     Tuple.Create("traEaRecepcion", "Recepcion de traspaso (entre almacenes)", "Traspasos"),
     Tuple.Create("traEaDevolucion", "Devolucion de traspaso (entre almacenes)", "Traspasos"),
     Tuple.Create("traEaConsulta", "Consulta de traspasos (entre almacenes)", "Traspasos"),
     Tuple.Create("traMsSolicitud", "Solicitud de traspaso (multisucursal)", "Traspasos"),
     Tuple.Create("traMsSurtir", "Surtir traspasos de otra sucursal (multisucursal)", "Traspasos"),
     Tuple.Create("traMsRecepcion", "Recepcion de traspaso (multisucursal)", "Traspasos"),
     Tuple.Create("traMsDevolucion", "Devolucion de traspaso (multisucursal)", "Traspasos"),
     Tuple.Create("traMsConsulta", "Consulta de traspasos (multisucursal)", "Traspasos"),
     Tuple.Create("traTransito", "Mercancia en transito (visor)", "Traspasos"),
     Tuple.Create("traRepTrazabilidad", "Reporte: trazabilidad de solicitudes", "Traspasos"),
     Tuple.Create("traRepIncidencias", "Reporte: incidencias (faltantes y dañadas)", "Traspasos"),
     Tuple.Create("fisFacturaDirecta", "Factura directa (CFDI)", "Fiscal"),
     Tuple.Create("fisFacturaReferenciada", "Factura referenciada (de una Remision, CFDI)", "Fiscal"),
     Tuple.Create("fisFacturarCapturados", "Facturar documentos capturados (CFDI)", "Fiscal"),
     Tuple.Create("fisComplementosPago", "Complementos de pago pendientes (CFDI)", "Fiscal"),
     Tuple.Create("fisConsultaCfdi", "Consulta de CFDI", "Fiscal"),
     Tuple.Create("fisEnviarCfdiCorreo", "Enviar la factura (PDF y XML) por correo al cliente", "Fiscal"),
     Tuple.Create("fisCancelarCfdi", "Cancelar un CFDI ante el SAT", "Fiscal"),
     Tuple.Create("fisFacturaGlobal", "Factura global (ventas al publico en general)", "Fiscal"),
     Tuple.Create("fisAnticipoCfdi", "CFDI de anticipo y su egreso", "Fiscal"),
     Tuple.Create("fisCertificadoSello", "Cargar el certificado de sello digital (CSD)", "Fiscal"),
     Tuple.Create("fisDescargaSat", "Descarga masiva del SAT (sembrar clientes, proveedores y articulos)", "Fiscal"),
     Tuple.Create("fisEfirmaGuardar", "Guardar u olvidar la llave de la e.firma (cifrada en el servidor)", "Fiscal"),
     Tuple.Create("fisTimbres", "Control de timbres (compras, saldo y consumo del PAC)", "Fiscal"),
     Tuple.Create("fisAnexoFiscal", "Anexo fiscal (guia de impuestos)", "Fiscal"),
     Tuple.Create("fisImpuestosPorLinea", "Impuestos por linea (asignacion masiva de IVA)", "Fiscal"),
     Tuple.Create("fisDiagnosticoImpuestos", "Articulos con impuestos mal configurados", "Fiscal"),
     Tuple.Create("fisReglasRetencion", "Reglas de retencion de IVA e ISR (flete, RESICO, honorarios, renta, desperdicios)", "Fiscal"),
     Tuple.Create("invProcImpuestosFamilia", "Proceso: actualizar impuestos segun familia", "Inventarios"),
     Tuple.Create("invProcNombresCortos", "Proceso: generar nombres cortos", "Inventarios"),
     Tuple.Create("invProcPuntosReorden", "Proceso: calcular puntos de reorden (venta de 6 meses)", "Inventarios"),
     Tuple.Create("invProcSinVenta", "Proceso: articulos sin venta (sugerir desactivar)", "Inventarios"),
     Tuple.Create("invRevisarUnidades", "Proceso: revisar unidades (alterna, presentacion y unidad del producto)", "Inventarios"),
     Tuple.Create("invAjusteCosto", "Corregir costo de un articulo (sacar y volver a meter la existencia)", "Inventarios"),
     Tuple.Create("invRecalcularCosto", "Recalcular costos desde una fecha (kardex y costo de lo vendido)", "Inventarios"),
     Tuple.Create("invExistenciasGrupo", "Ver existencias de otras sucursales y empresas hermanas (solo cantidades)", "Inventarios"),
     Tuple.Create("invAuditoriaHermanas", "Auditoria e igualacion de articulos entre empresas hermanas", "Inventarios"),
     Tuple.Create("invCorregirUnidadCompra", "Compras en la unidad equivocada (corregir la unidad del renglon)", "Inventarios"),
     Tuple.Create("posTiposProducto", "Tipos de producto (excepciones de validacion)", "Inventarios"),
     Tuple.Create("rhTiposIncidencia", "Tipos de incidencia (comportamiento por banderas)", "Recursos Humanos"),
     Tuple.Create("rhDocumentoTipos", "Tipos de documento del expediente", "Recursos Humanos"),
     Tuple.Create("rhExpediente", "Expediente digital del empleado", "Recursos Humanos"),
     Tuple.Create("rhDocumentosPorVencer", "Documentos vencidos, por vencer y faltantes", "Recursos Humanos"),
     Tuple.Create("rhRequisitosPuesto", "Requisitos de documentos por puesto", "Recursos Humanos"),
     Tuple.Create("rhMinutas", "Minutas y actas administrativas", "Recursos Humanos"),
     Tuple.Create("rhTurnos", "Turnos y horarios (y su asignacion)", "Recursos Humanos"),
     Tuple.Create("rhJornadas", "Calculo de jornadas (checadas a dias con estado)", "Recursos Humanos"),
     Tuple.Create("rhVacacionesLey", "Vacaciones de ley: derecho, saldo y prescripcion (art. 76 LFT)", "Recursos Humanos"),
     Tuple.Create("rhCreditos", "Creditos y retenciones (INFONAVIT / FONACOT)", "Recursos Humanos"),
     Tuple.Create("rhHistorialLaboral", "Historial laboral: sueldos, puestos y movimientos IMSS", "Recursos Humanos"),
     Tuple.Create("rhAutorizaciones", "Autorizaciones de incidencias de RH", "Recursos Humanos"),
     Tuple.Create("rhVacantes", "Vacantes: plazas por cubrir", "Recursos Humanos"),
     Tuple.Create("rhEntrevista", "Entrevistas de seleccion (con su archivo firmado)", "Recursos Humanos"),
     Tuple.Create("rhEntrevistadores", "Entrevistadores (catalogo)", "Recursos Humanos"),
     Tuple.Create("rhBancoPreguntas", "Banco de preguntas de entrevista", "Recursos Humanos"),
     Tuple.Create("rhPerfilPuesto", "Perfil del puesto: competencias y preguntas", "Recursos Humanos"),
     Tuple.Create("nomEmpleados", "Empleados", "Nomina"),
     Tuple.Create("nomVerSueldos", "Ver sueldos y datos bancarios de los empleados", "Nomina"),
     Tuple.Create("nomPrenomina", "Prenomina: calcular, ajustar y cerrar la nomina", "Nomina"),
     Tuple.Create("nomCerrarNomina", "Cerrar la nomina (aplica los descuentos de prestamos y adelantos)", "Nomina"),
     Tuple.Create("nomReabrirNomina", "Reabrir una nomina cerrada (revierte los descuentos ya aplicados)", "Nomina"),
     Tuple.Create("nomConceptos", "Conceptos de nomina y sus reglas", "Nomina"),
     Tuple.Create("nomCatalogos", "Catalogos de nomina (periodos, puestos, contratos, festivos, variables, jefes)", "Nomina"),
     Tuple.Create("nomConfigSucursal", "Configuracion de nomina por sucursal", "Nomina"),
     Tuple.Create("nomPrestamos", "Prestamos a empleados", "Nomina"),
     Tuple.Create("nomFaltantesCaja", "Faltantes de caja (a quien se le descuentan y con que concepto)", "Nomina"),
     Tuple.Create("nomAdelantos", "Adelantos de sueldo", "Nomina"),
     Tuple.Create("nomVacacionesPermisos", "Vacaciones, permisos e incapacidades", "Nomina"),
     Tuple.Create("nomRecibos", "Recibos de nomina", "Nomina"),
     Tuple.Create("nomReportes", "Reportes de nomina y asistencia", "Nomina"),
     Tuple.Create("nomFiscal", "Nomina fiscal: emisor, datos del empleado, SBC, mapeo y timbrado (CFDI)", "Nomina"),
     Tuple.Create("chkRelojes", "Checadores (alta y configuracion de los relojes)", "Checadores"),
     Tuple.Create("chkDescargar", "Descargar checadas de los relojes", "Checadores"),
     Tuple.Create("chkHomologar", "Homologar los usuarios del reloj con el catalogo de empleados", "Checadores"),
     Tuple.Create("chkConsulta", "Consulta de checadas, captura manual y apertura de sucursal", "Checadores"),
     Tuple.Create("chkReportes", "Reportes de checadores", "Checadores"),
     Tuple.Create("AboutBox1", "Acerca de", "Ayuda")
    }

    ' Renames run before the catalogue insert below. The old row then keeps its id under the new
    ' name, together with anything that points to that id, and the insert skips it as already
    ' present. If the insert ran first, the new name would already exist, and the old row would
    ' only be deleted.
    Dim renames As New List(Of Tuple(Of String, String))() From {
        Tuple.Create("traSolicitud", "traEaSolicitud"),
        Tuple.Create("traSurtir", "traEaSurtir"),
        Tuple.Create("traSurtirMultisucursal", "traMsSurtir"),
        Tuple.Create("traRecepcion", "traEaRecepcion"),
        Tuple.Create("traDevolucion", "traEaDevolucion"),
        Tuple.Create("traConsulta", "traEaConsulta")
    }
    For Each par In renames
      ' Renames only when no row with the new name exists yet. Two rows with the same name must
      ' never result, since names are compared as citext, ignoring case.
      Using renOne As New NpgsqlCommand("UPDATE sis_formularios SET nombre_formulario=@nuevo::citext WHERE nombre_formulario=@viejo::citext AND NOT EXISTS (SELECT 1 FROM sis_formularios f2 WHERE f2.nombre_formulario=@nuevo::citext)", cn)
        renOne.Parameters.AddWithValue("@nuevo", par.Item2)
        renOne.Parameters.AddWithValue("@viejo", par.Item1)
        renOne.ExecuteNonQuery()
      End Using
      ' Always runs. After a rename, no row with the old name is left and this deletes nothing.
      ' When the new name already existed, the old row is removed here instead of being merged.
      Using renDel As New NpgsqlCommand("DELETE FROM sis_formularios WHERE nombre_formulario=@viejo::citext", cn)
        renDel.Parameters.AddWithValue("@viejo", par.Item1)
        renDel.ExecuteNonQuery()
      End Using
    Next

    ' Alta de los formularios del catalogo (los que ya existen no se tocan).
    Dim nombresCat() As String = catalogo.Select(Function(f) f.Item1).ToArray()
    ' These arrays are the same length as nombresCat.
    Dim descripcionesCat() As String = catalogo.Select(Function(f) f.Item2).ToArray()
    Dim categoriasCat() As String = catalogo.Select(Function(f) f.Item3).ToArray()
    ' Existing forms keep their description. Only the category is reconciled in the next
    ' statement, so a changed description in the catalogue reaches new bases only.
    Using ins As New NpgsqlCommand("INSERT INTO sis_formularios (nombre_formulario,descripcion,categoria)
SELECT n, d, c FROM unnest(@n::text[], @d::text[], @c::text[]) AS v(n, d, c)
ON CONFLICT DO NOTHING", cn)
      ' The three arrays are filled from the same catalogue in the same order, and unnest pairs
      ' them by position. A name, description and category only line up because they share an
      ' index.
      ins.Parameters.AddWithValue("@n", nombresCat)
      ins.Parameters.AddWithValue("@d", descripcionesCat)
      ins.Parameters.AddWithValue("@c", categoriasCat)
      ins.ExecuteNonQuery()
    End Using
    ' Reconciliar la categoria de los formularios que ya existen.
    Using upCat As New NpgsqlCommand("UPDATE sis_formularios f SET categoria = v.c
FROM unnest(@n::text[], @c::text[]) AS v(n, c)
WHERE f.nombre_formulario = v.n::citext AND f.categoria <> v.c", cn)
      ' Only rows whose category differs are updated. Names match ignoring case through citext,
      ' and catalogue names missing from the table are simply skipped.
      upCat.Parameters.AddWithValue("@n", nombresCat)
      upCat.Parameters.AddWithValue("@c", categoriasCat)
      upCat.ExecuteNonQuery()
    End Using

    ' Bandera tiene_web: los permisos de los catalogos simples y algunas pantallas
    ' que tambien se sirven desde la web. Solo si la columna ya existe.
    If Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "sis_formularios", "tiene_web") Then
      ' The flag is only ever set to true and never cleared, and only forms still false are
      ' touched. The list is every simple-catalogue permission plus the two named screens.
      Using upWeb As New NpgsqlCommand("UPDATE sis_formularios SET tiene_web=true WHERE nombre_formulario = ANY(@p::citext[]) AND NOT tiene_web", cn)
        upWeb.Parameters.AddWithValue("@p", CatalogosSimplesDefinicion.Todos.Select(Function(c) c.Permiso).Concat({"sisCasillasIniciales", "hermanasMovimientos"}).ToArray())
        upWeb.ExecuteNonQuery()
      End Using
    End If

    ' Empresas hermanas: sus clientes y proveedores en cada empresa, y los conceptos
    ' del puente caja-tesoreria-nomina. Un fallo queda como aviso y el arranque sigue.
    Try
      EmpresasHermanasPos.Asegurar(cn)
      ' The warning key is per schema. A successful run removes a warning left by an earlier
      ' failed run, so the warning always reflects the last attempt.
      AvisosSistemaPos.ErroresOtrasEmpresas.TryRemove("HERMANAS:" & Conexion.EsquemaEfectivo, Nothing)
    Catch ex As Exception
      ' Any failure is stored as a warning under the same key, and startup goes on with the next
      ' step.
      AvisosSistemaPos.ErroresOtrasEmpresas("HERMANAS:" & Conexion.EsquemaEfectivo) = "No se pudieron dar de alta los clientes/proveedores de las empresas hermanas en '" & Conexion.EsquemaEfectivo & "': " & ex.Message
    End Try
    Try
      PuenteOperativoPos.AsegurarConceptos(cn)
      ' The same pattern applies: this warning is kept separately from the sister-company one, and
      ' it is cleared when seeding succeeds.
      AvisosSistemaPos.ErroresOtrasEmpresas.TryRemove("CAJA-NOMINA:" & Conexion.EsquemaEfectivo, Nothing)
    Catch ex As Exception
      AvisosSistemaPos.ErroresOtrasEmpresas("CAJA-NOMINA:" & Conexion.EsquemaEfectivo) = "No se pudieron sembrar los conceptos de caja y nomina en '" & Conexion.EsquemaEfectivo & "': " & ex.Message
    End Try

    ' Formularios retirados del sistema.
    Ejecutar(cn, "UPDATE sis_formularios SET activo=false WHERE nombre_formulario IN ('impRpPgAdmin','impChecador','impAsistenteAccess','impAccess') AND activo=true")

    ' Admin ve todo lo que el arranque acaba de sembrar.
    Ejecutar(cn, "INSERT INTO sis_permisos (usuario_id, formulario_id, puede_abrir) SELECT 1, id, true FROM sis_formularios WHERE activo=true ON CONFLICT DO NOTHING")

    ' Perfiles de usuario: columna es_sistema para bases viejas.
    If Not Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "sis_perfiles", "es_sistema") Then
      ' Only the run that adds the column marks CAJERO as a system profile. Later startups skip
      ' this block, and flags changed after that are kept.
      Ejecutar(cn, "ALTER TABLE sis_perfiles ADD COLUMN es_sistema boolean NOT NULL DEFAULT false")
      Ejecutar(cn, "UPDATE sis_perfiles SET es_sistema=true WHERE codigo='CAJERO'")
    End If
    MovimientosPorOmisionPos.AsegurarColumnas(cn)
    PerfilesDeFabrica.Asegurar(cn)
    AsegurarUsuariosOperativosBase(cn)
    AsegurarGerenteGeneral(cn)
    AsegurarDueñoDelEfectivo(cn)
    AsegurarCadenaDelEfectivo(cn)
    AsegurarFinDeLaRuta(cn)

    ' Tema visual sembrado de fabrica (idempotente por el nombre unico).
    Ejecutar(cn, "INSERT INTO sis_temas_visuales (nombre,primario,secundario,acento,fondo_claro,texto_principal,borde,fila_alterna,peligro,fondo_mdi,es_predeterminado) VALUES ('Claro profesional', '#172A4A', '#2C7BE5', '#00B98C', '#EEF4FB', '#1F2937', '#CBD5E1', '#F1F5FE', '#B91C1C', '#DCE6F1', true) ON CONFLICT DO NOTHING")

  End Sub

End Module
