-- Esquema de TELTAREL escrito a partir del SQL del propio codigo (lo que sus consultas leen y escriben).

CREATE TABLE IF NOT EXISTS agr_ajustes_inventario (
id SERIAL PRIMARY KEY,
cantidad NUMERIC(18,6) DEFAULT 0,
comentarios TEXT,
concepto TEXT,
empresa_id INTEGER,
inventario_folio TEXT,
lote_id INTEGER,
origen TEXT,
registrado TIMESTAMP,
usuario TEXT
);
CREATE TABLE IF NOT EXISTS agr_areas_laborales (
id SERIAL PRIMARY KEY,
empresa_id INTEGER
);
CREATE TABLE IF NOT EXISTS agr_asistencias (
id SERIAL PRIMARY KEY,
area TEXT,
empleado_id INTEGER,
empresa_id INTEGER,
fecha TIMESTAMP,
hora TEXT,
numero TEXT,
origen TEXT,
puesto TEXT,
rancho TEXT,
renglon INTEGER DEFAULT 0,
trabajador TEXT,
usuario TEXT
);
CREATE TABLE IF NOT EXISTS agr_ciclos_cultivo (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
articulo_id INTEGER,
codigo TEXT,
comentarios TEXT,
empresa_id INTEGER,
fecha_cierre TIMESTAMP,
fecha_pronosticada TIMESTAMP,
fecha_siembra TIMESTAMP,
origen TEXT,
presupuesto TEXT,
superficie_ha NUMERIC(18,6) DEFAULT 0,
unidad_productiva_id INTEGER
);
CREATE TABLE IF NOT EXISTS agr_conceptos_gasto (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
empresa_id INTEGER,
nombre TEXT
);
CREATE TABLE IF NOT EXISTS agr_configuracion (
id SERIAL PRIMARY KEY,
actualizado TIMESTAMP,
corte_agronline TEXT,
costo_arriba NUMERIC(18,6) DEFAULT 0,
empresa_id INTEGER,
usuario TEXT
);
CREATE TABLE IF NOT EXISTS agr_destajos (
id SERIAL PRIMARY KEY,
area TEXT,
atipico BOOLEAN DEFAULT FALSE,
cantidad NUMERIC(18,6) DEFAULT 0,
empleado_id INTEGER,
empresa_id INTEGER,
fecha TIMESTAMP,
importe NUMERIC(18,6) DEFAULT 0,
labor TEXT,
numero TEXT,
origen TEXT,
puesto TEXT,
rancho TEXT,
renglon INTEGER DEFAULT 0,
trabajador TEXT,
usuario TEXT
);
CREATE TABLE IF NOT EXISTS agr_gastos_ciclo (
id SERIAL PRIMARY KEY,
acumulado NUMERIC(18,6) DEFAULT 0,
ciclo_id INTEGER,
concepto TEXT,
empresa_id INTEGER,
fecha DATE,
origen TEXT,
presupuesto NUMERIC(18,6) DEFAULT 0,
unidad_productiva TEXT,
usuario TEXT
);
CREATE TABLE IF NOT EXISTS agr_liquidaciones (
id SERIAL PRIMARY KEY,
aduana_nacional INTEGER,
aduana_nacional_factura TEXT,
aduana_nacional_moneda TEXT,
ajuste INTEGER,
comentarios TEXT,
estatus TEXT,
flete_nacional INTEGER,
flete_nacional_factura TEXT,
flete_nacional_moneda TEXT,
freight INTEGER,
liquidada TEXT,
origen TEXT,
remision_id INTEGER,
tipo_cambio NUMERIC(18,6) DEFAULT 0,
usuario TEXT,
venta_reportada NUMERIC(18,6) DEFAULT 0
);
CREATE TABLE IF NOT EXISTS agr_liquidaciones_det (
id SERIAL PRIMARY KEY,
articulo_id INTEGER,
cajas NUMERIC(18,6) DEFAULT 0,
liquidacion_id INTEGER,
merma BOOLEAN DEFAULT FALSE,
merma_motivo TEXT,
precio_venta NUMERIC(18,6) DEFAULT 0,
remision_det_id INTEGER,
remision_id INTEGER,
renglon INTEGER DEFAULT 0,
tarimas NUMERIC(18,6) DEFAULT 0,
total NUMERIC(18,6) DEFAULT 0,
unidad TEXT
);
CREATE TABLE IF NOT EXISTS agr_lote_pesadas (
id SERIAL PRIMARY KEY,
comentarios TEXT,
lote_id INTEGER,
peso_bruto NUMERIC(18,6) DEFAULT 0,
peso_neto NUMERIC(18,6) DEFAULT 0,
peso_tara NUMERIC(18,6) DEFAULT 0,
renglon INTEGER DEFAULT 0
);
CREATE TABLE IF NOT EXISTS agr_lotes (
id SERIAL PRIMARY KEY,
articulo_id INTEGER,
cajas NUMERIC(18,6) DEFAULT 0,
ciclo_id INTEGER,
comentarios TEXT,
empresa_id INTEGER,
estatus TEXT,
fecha DATE,
folio TEXT,
origen TEXT,
peso_neto NUMERIC(18,6) DEFAULT 0,
proveedor_id INTEGER,
registrado TIMESTAMP,
tipo TEXT,
unidad TEXT,
unidad_productiva_id INTEGER,
usuario TEXT
);
CREATE TABLE IF NOT EXISTS agr_remisiones (
id SERIAL PRIMARY KEY,
adicional TEXT,
cliente_id INTEGER,
comentarios TEXT,
empresa_id INTEGER,
estatus TEXT,
factura TEXT,
fecha TIMESTAMP,
folio TEXT,
moneda TEXT,
origen TEXT,
responsable TEXT,
tipo_cambio NUMERIC(18,6) DEFAULT 0,
total NUMERIC(18,6) DEFAULT 0
);
CREATE TABLE IF NOT EXISTS agr_remisiones_det (
id SERIAL PRIMARY KEY,
articulo_id INTEGER,
cajas NUMERIC(18,6) DEFAULT 0,
lote_codigo TEXT,
lote_folio TEXT,
lote_id INTEGER,
precio NUMERIC(18,6) DEFAULT 0,
remision_id INTEGER,
renglon INTEGER DEFAULT 0,
tarimas NUMERIC(18,6) DEFAULT 0,
total NUMERIC(18,6) DEFAULT 0,
unidad TEXT
);
CREATE TABLE IF NOT EXISTS agr_unidades_productivas (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
codigo TEXT,
comentarios TEXT,
empresa_id INTEGER,
encargado TEXT,
nombre TEXT,
origen TEXT,
padre_id INTEGER,
superficie_disponible_ha TEXT,
superficie_ha NUMERIC(18,6) DEFAULT 0,
tipo TEXT
);
CREATE TABLE IF NOT EXISTS cat_almacenes (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
codigo CITEXT,
descripcion TEXT,
etiqueta TEXT,
nombre TEXT,
orden integer DEFAULT 0,
responsable_usuario_id INTEGER,
sucursal_id INTEGER,
tipo TEXT
);
CREATE TABLE IF NOT EXISTS cat_arqueos (
id SERIAL PRIMARY KEY,
fecha_apertura TIMESTAMP,
fecha_cierre TIMESTAMP,
folio TEXT,
sucursal_id INTEGER,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS cat_articulo_codigos_barras (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
articulo_id INTEGER,
cantidad_unidad_base NUMERIC(18,6) DEFAULT 0,
codigo_barras CITEXT,
principal BOOLEAN DEFAULT FALSE,
unidad_id INTEGER
);
CREATE TABLE IF NOT EXISTS cat_articulo_kit_detalle (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
cantidad NUMERIC(18,6) DEFAULT 0,
componente_articulo_id INTEGER,
kit_articulo_id INTEGER,
renglon INTEGER DEFAULT 0,
unidad_id INTEGER,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP
);
CREATE TABLE IF NOT EXISTS cat_articulo_precios (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
articulo_id INTEGER,
lista_precio_id INTEGER,
moneda_id INTEGER,
precio NUMERIC(18,6) DEFAULT 0
);
CREATE TABLE IF NOT EXISTS cat_articulo_precios_rango (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
articulo_id INTEGER,
created_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
limite_inferior NUMERIC(18,6) DEFAULT 0,
limite_superior NUMERIC(18,6) DEFAULT 0,
lista_precio_id INTEGER,
precio NUMERIC(18,6) DEFAULT 0,
suc TEXT,
sucursal_id INTEGER,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP
);
CREATE TABLE IF NOT EXISTS cat_articulo_precios_sucursal (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
articulo_id INTEGER,
lista_precio_id INTEGER,
precio NUMERIC(18,6) DEFAULT 0,
sucursal_id INTEGER
);
CREATE TABLE IF NOT EXISTS cat_articulo_proveedores (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
articulo_id INTEGER,
asignado_en timestamp,
clave_proveedor TEXT,
compras int DEFAULT 0,
costo_pactado NUMERIC(18,6) DEFAULT 0,
documento_id bigint,
es_principal BOOLEAN DEFAULT FALSE,
notas TEXT,
origen varchar(30) DEFAULT 'manual',
par TEXT,
primer_doc TEXT,
primera_compra date,
proveedor_id INTEGER,
replace TEXT,
ultima_compra date,
ultimo_costo numeric(18,6)
);
CREATE TABLE IF NOT EXISTS cat_articulos (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
agrupador_id INT,
alto_cm NUMERIC(18,6) DEFAULT 0,
ancho_cm NUMERIC(18,6) DEFAULT 0,
articulos TEXT,
clasificacion_inventario VARCHAR(20) DEFAULT 'NORMAL',
clave_prod_serv_sat TEXT,
clave_unidad_sat TEXT,
clave_unidad_sat_secundaria TEXT,
codigo CITEXT,
codigo_barras CITEXT,
comentarios TEXT,
controla_lote BOOLEAN DEFAULT FALSE,
controla_serie BOOLEAN DEFAULT FALSE,
controla_talla_modelo_color BOOLEAN DEFAULT FALSE,
controla_ubicacion BOOLEAN DEFAULT FALSE,
costo_promedio NUMERIC(18,6) DEFAULT 0,
costo_ultimo NUMERIC(18,6) DEFAULT 0,
created_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
desactivado_por_impuestos BOOLEAN DEFAULT false,
descripcion TEXT,
descripcion_pais_origen TEXT,
empresa_id INTEGER,
es_importado BOOLEAN DEFAULT FALSE,
es_principal BOOLEAN DEFAULT FALSE,
factor_conversion NUMERIC(18,6) DEFAULT 0,
fondo_cm NUMERIC(18,6) DEFAULT 0,
fraccion_arancelaria TEXT,
grupo_id INTEGER,
imagen_contenido BYTEA,
imagen_hash TEXT,
impuesto TEXT,
impuesto2_id INTEGER,
impuesto3_id INTEGER,
impuesto4_id INTEGER,
impuesto5_id INTEGER,
impuesto_id INTEGER,
inventario_maximo NUMERIC(18,6) DEFAULT 0,
inventario_minimo NUMERIC(18,6) DEFAULT 0,
inventario_reorden NUMERIC(18,6) DEFAULT 0,
iva_exento BOOLEAN DEFAULT FALSE,
linea_id INTEGER,
marca_id INTEGER,
material_peligroso boolean DEFAULT false,
moneda_compra_id INTEGER,
moneda_venta_id INTEGER,
nombre_corto TEXT,
objeto_impuesto TEXT,
orden_pos int DEFAULT 0,
pais_origen TEXT,
permite_existencia_negativa BOOLEAN DEFAULT FALSE,
permite_fraccion boolean DEFAULT TRUE,
peso NUMERIC(18,6) DEFAULT 0,
porcentaje_dta NUMERIC(18,6) DEFAULT 0,
precio_compra_lista NUMERIC(18,6) DEFAULT 0,
precio_venta1 NUMERIC(18,6) DEFAULT 0,
precio_venta2 NUMERIC(18,6) DEFAULT 0,
precio_venta3 NUMERIC(18,6) DEFAULT 0,
precio_venta4 NUMERIC(18,6) DEFAULT 0,
precio_venta5 NUMERIC(18,6) DEFAULT 0,
presentacion_codigo TEXT,
presentacion_factor NUMERIC(18,6) DEFAULT 0,
presentacion_origen TEXT,
producir_al_vender BOOLEAN DEFAULT FALSE,
producto_base_id INTEGER,
producto_equivalente_id INTEGER,
productos_base TEXT,
proveedor_principal_id INTEGER,
proveedor_secundario_id INTEGER,
situacion TEXT,
tiene_vida_util BOOLEAN DEFAULT FALSE,
tipo_producto TEXT,
ubicacion_almacen TEXT,
unidad_alterna_id INTEGER,
unidad_base_id INTEGER,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
usa_bascula BOOLEAN DEFAULT FALSE,
v_art TEXT,
venta_minima numeric(18,6) DEFAULT 0,
venta_minima_importe numeric(18,2) DEFAULT 0,
vida_util_unidad TEXT,
vida_util_valor NUMERIC(18,6) DEFAULT 0
);
CREATE TABLE IF NOT EXISTS cat_articulos_conversion (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
articulo_id INTEGER,
consumidor_articulo_id INTEGER,
factor_exacto NUMERIC(18,6) DEFAULT 0,
factor_nominal NUMERIC(18,6) DEFAULT 0,
fuente_articulo_id INTEGER,
orden_surtido INTEGER DEFAULT 0
);
CREATE TABLE IF NOT EXISTS cat_bancos (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
clave_sat CITEXT,
nombre TEXT,
razon_social TEXT
);
CREATE TABLE IF NOT EXISTS cat_cajas (
id SERIAL PRIMARY KEY,
acepta_cobranza_cxc BOOLEAN DEFAULT FALSE,
acepta_compras boolean DEFAULT FALSE,
acepta_credito_clientes boolean DEFAULT FALSE,
acepta_devoluciones BOOLEAN DEFAULT FALSE,
acepta_devoluciones_otro_dia boolean DEFAULT FALSE,
acepta_existencias_grupo boolean DEFAULT FALSE,
acepta_facturar boolean DEFAULT FALSE,
acepta_gastos boolean DEFAULT false,
acepta_merma_inversa boolean DEFAULT FALSE,
acepta_mermas boolean DEFAULT FALSE,
acepta_movimientos boolean DEFAULT TRUE,
acepta_pago_proveedores boolean DEFAULT false,
acepta_pedido_hermana boolean DEFAULT FALSE,
acepta_precio_margen boolean DEFAULT FALSE,
acepta_precios boolean DEFAULT FALSE,
acepta_remisiones boolean DEFAULT false,
acepta_traspasos boolean DEFAULT FALSE,
activo BOOLEAN DEFAULT TRUE,
almacen_id INTEGER,
ancho_ticket int DEFAULT 40,
arqueo_otro_equipo boolean DEFAULT TRUE,
auto_apertura boolean DEFAULT FALSE,
auto_cierre boolean DEFAULT FALSE,
aviso_fondo_minutos int DEFAULT 60,
cajeros_permitidos text DEFAULT '',
cobra BOOLEAN DEFAULT FALSE,
codigo CITEXT,
compra_tipo varchar(10) DEFAULT 'CE0104',
corte_automatico boolean DEFAULT FALSE,
descripcion TEXT,
efectivo_minimo NUMERIC(18,6) DEFAULT 0,
efectivo_permitido NUMERIC(18,6) DEFAULT 0,
entrega_a_repositorio_id INTEGER,
equipo_turno varchar(12) DEFAULT 'SOLO_EQUIPO',
exige_autorizacion_cambio_precio BOOLEAN DEFAULT FALSE,
exige_autorizacion_cancelar_movimiento boolean DEFAULT FALSE,
fondo_fijo numeric(18,2) DEFAULT 0,
formato_factura varchar(10) DEFAULT 'CARTA',
foto_ticket BOOLEAN DEFAULT FALSE,
grupo varchar(20) DEFAULT 'MOSTRADOR',
hora_auto_cierre time,
horario_apertura time,
horario_cierre time,
impresora_tickets varchar(200) DEFAULT '',
modo_captura varchar(10) DEFAULT 'AMBOS',
modo_compacto boolean DEFAULT FALSE,
modo_detalle boolean DEFAULT FALSE,
modo_kiosco boolean DEFAULT FALSE,
modo_rapido boolean DEFAULT FALSE,
modo_renglones varchar(10) DEFAULT 'AGRUPADO',
modo_tickets varchar(10) DEFAULT 'SERVIDOR',
modulo varchar(30) DEFAULT '',
moneda_id INTEGER,
muestra_esperado_cierre boolean DEFAULT FALSE,
muestra_existencia boolean DEFAULT TRUE,
pagare_beneficiario TEXT,
pantalla_tactil BOOLEAN DEFAULT FALSE,
pide_surtidor boolean DEFAULT FALSE,
pos_mostrar_reorden boolean DEFAULT TRUE,
protocolo_impresora varchar(20) DEFAULT 'servidor',
recordatorio_retiro_activo boolean DEFAULT false,
recordatorio_retiro_monto DECIMAL(14,2) DEFAULT 0,
recordatorio_retiro_restrictivo BOOLEAN DEFAULT FALSE,
segundos_ventana_cambio integer DEFAULT 10,
solicitudes_al_central boolean DEFAULT FALSE,
solo_efectivo boolean DEFAULT FALSE,
sucursal_id INTEGER,
ticket_logo boolean DEFAULT FALSE,
ticket_qr boolean DEFAULT FALSE,
tickets_por_default integer,
tipo_merma_codigo TEXT,
tipo_sobrante_codigo TEXT,
turno_cruza_dia BOOLEAN DEFAULT FALSE,
turno_horas_maximas NUMERIC(18,6) DEFAULT 0,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
usa_bascula BOOLEAN DEFAULT FALSE,
ve_clientes_otras_sucursales boolean DEFAULT TRUE,
vende_a_credito BOOLEAN DEFAULT FALSE,
vende_sin_servidor boolean DEFAULT FALSE
);
CREATE TABLE IF NOT EXISTS cat_cajas_camaras (
id SERIAL PRIMARY KEY,
caja_id INTEGER,
canal TEXT,
grabador_id INTEGER,
nombre TEXT,
orden INTEGER DEFAULT 0,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP
);
CREATE TABLE IF NOT EXISTS cat_cajas_copias_ticket (
id SERIAL PRIMARY KEY,
caja_id INTEGER,
leyenda TEXT,
orden INTEGER DEFAULT 0
);
CREATE TABLE IF NOT EXISTS cat_catalogo_cp (
id SERIAL PRIMARY KEY,
ciudad TEXT,
codigo_postal TEXT,
colonia TEXT,
estado TEXT,
municipio TEXT
);
CREATE TABLE IF NOT EXISTS cat_clientes (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
bloquear TEXT,
bloquear_venta BOOLEAN DEFAULT FALSE,
calle_numero TEXT,
codigo CITEXT,
codigo_postal TEXT,
colonia TEXT,
cp TEXT,
cp_fiscal TEXT,
created_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
cuenta_pago_default TEXT,
curp TEXT,
descuento1 NUMERIC(18,6) DEFAULT 0,
descuento2 NUMERIC(18,6) DEFAULT 0,
descuento3 NUMERIC(18,6) DEFAULT 0,
direccion TEXT,
email TEXT,
empresa_hermana_esquema TEXT,
empresa_id INTEGER,
es_extranjero BOOLEAN DEFAULT FALSE,
estado TEXT,
facturar_tickets BOOLEAN DEFAULT FALSE,
forma_pago_default TEXT,
formato_factura varchar(10),
grupo_cliente_id INTEGER,
hermana_costo_base varchar(10) DEFAULT 'PROMEDIO',
hermana_pagos_automatico BOOLEAN DEFAULT FALSE,
hermana_pagos_banco_id int,
hermana_pagos_desde date,
hermana_pagos_repositorio_id int,
hermana_solo_credito boolean DEFAULT FALSE,
hermana_surtido_parcial boolean DEFAULT TRUE,
hermana_vende_al_costo boolean DEFAULT FALSE,
limite_credito NUMERIC(18,6) DEFAULT 0,
limite_pago_efectivo NUMERIC(18,6) DEFAULT 0,
lista_precio_id INTEGER,
lugar_entrega TEXT,
moroso_desde timestamp,
moroso_motivo varchar(300),
moroso_perdon date,
nombre TEXT,
pais_residencia TEXT,
plazo_credito_dias INTEGER DEFAULT 0,
poblacion TEXT,
razon_social TEXT,
reg TEXT,
regimen_fiscal TEXT,
rfc CITEXT,
sat_validacion_resultado varchar(300),
sat_validado TEXT,
sat_validado_datos varchar(400),
sat_validado_en timestamp,
telefono TEXT,
telefono2 TEXT,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
uso TEXT,
uso_cfdi_default VARCHAR(4),
vendedor_id INTEGER,
zona_id INTEGER
);
CREATE TABLE IF NOT EXISTS cat_conceptos_cobranza (
id SERIAL PRIMARY KEY,
codigo TEXT,
familia TEXT,
nombre TEXT
);
CREATE TABLE IF NOT EXISTS cat_conceptos_gasto (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
codigo CITEXT,
cuenta_contable_id INTEGER,
empresa_id int DEFAULT '1',
familia_id int,
monto_maximo_sin_autorizacion NUMERIC(18,6) DEFAULT 0,
nom_concepto_id INTEGER,
nom_modalidad TEXT,
nombre TEXT,
requiere_autorizacion BOOLEAN DEFAULT FALSE,
sin_empleado boolean DEFAULT FALSE
);
CREATE TABLE IF NOT EXISTS cat_empresas_suscripciones (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
anyos TEXT,
categoria_id INTEGER,
descuento_pct_insumo NUMERIC(18,6) DEFAULT 0,
descuento_pct_suscripcion NUMERIC(18,6) DEFAULT 0,
dias NUMERIC(18,6) DEFAULT 0,
duracion TEXT,
meses TEXT,
moneda_id INTEGER,
multiplicador_insumo TEXT,
precio NUMERIC(18,6) DEFAULT 0
);
CREATE TABLE IF NOT EXISTS cat_existencias_articulo (
id SERIAL PRIMARY KEY,
almacen_id INTEGER,
apartado NUMERIC(18,6) DEFAULT 0,
articulo_id INTEGER,
existencia NUMERIC(18,6) DEFAULT 0,
factor_real_promedio DECIMAL(18,6),
maximo NUMERIC(18,6) DEFAULT 0,
minimo NUMERIC(18,6) DEFAULT 0,
punto_reorden NUMERIC(18,6) DEFAULT 0,
ubicacion TEXT,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP
);
CREATE TABLE IF NOT EXISTS cat_formas_pago (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
causa_comision_terminal boolean DEFAULT false,
clave_sat TEXT,
codigo CITEXT,
empresa_id INTEGER NOT NULL DEFAULT 1,
es_credito BOOLEAN DEFAULT FALSE,
nombre TEXT,
requiere_referencia BOOLEAN DEFAULT FALSE
);
CREATE TABLE IF NOT EXISTS cat_grupos_articulo (
id SERIAL PRIMARY KEY,
codigo TEXT,
descripcion TEXT,
empresa_id INTEGER NOT NULL DEFAULT 1
);
CREATE TABLE IF NOT EXISTS cat_impuestos (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
clave_sat varchar(3),
codigo CITEXT,
empresa_id INTEGER NOT NULL DEFAULT 1,
incluido_en_precio NUMERIC(18,6) DEFAULT 0,
nombre TEXT,
slot smallint DEFAULT 1,
solo_frontera boolean DEFAULT false,
tasa NUMERIC(18,6) DEFAULT 0,
tipo TEXT,
tipo_factor varchar(6) DEFAULT 'Tasa'
);
CREATE TABLE IF NOT EXISTS cat_lineas_articulo (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
almacen_default_id INTEGER,
almacen_id INTEGER,
ambitos TEXT DEFAULT 'VENTA',
articulo_id INTEGER,
cantidad NUMERIC(18,6) DEFAULT 0,
codigo CITEXT,
descripcion TEXT,
empresa_id INTEGER NOT NULL DEFAULT 1,
imagen_contenido BYTEA,
imagen_hash TEXT,
imagen_url TEXT,
impuesto2_id INTEGER,
impuesto_id INTEGER,
impuestos_por_articulo BOOLEAN DEFAULT FALSE,
orden integer DEFAULT 0,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
visible_pos TEXT
);
CREATE TABLE IF NOT EXISTS cat_listas_precios (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
codigo CITEXT,
empresa_id INTEGER NOT NULL DEFAULT 1,
es_default BOOLEAN DEFAULT FALSE,
nombre TEXT,
orden INTEGER DEFAULT 0
);
CREATE TABLE IF NOT EXISTS cat_marcas (
id SERIAL PRIMARY KEY,
empresa_id INTEGER NOT NULL DEFAULT 1,
nombre TEXT
);
CREATE TABLE IF NOT EXISTS cat_productos_base (
id SERIAL PRIMARY KEY,
codigo TEXT,
descripcion TEXT,
unidad_peso_id INTEGER
);
CREATE TABLE IF NOT EXISTS cat_proveedores (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
agente TEXT,
bloquear_compra BOOLEAN DEFAULT FALSE,
capturar_sin_impuestos boolean DEFAULT false,
codigo CITEXT,
codigo_postal TEXT,
cp_fiscal TEXT,
created_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
curp TEXT,
descripcion TEXT,
descuento1 NUMERIC(18,6) DEFAULT 0,
descuento2 NUMERIC(18,6) DEFAULT 0,
descuento3 NUMERIC(18,6) DEFAULT 0,
direccion1 TEXT,
direccion2 TEXT,
email TEXT,
empresa_hermana_esquema TEXT,
empresa_id INTEGER,
es_maquilador boolean DEFAULT false,
es_transportista boolean DEFAULT false,
estado TEXT,
grupo_proveedor_id INTEGER,
limite_credito NUMERIC(18,6) DEFAULT 0,
lugar_entrega TEXT,
moneda_id INTEGER,
nacionalidad TEXT,
nombre TEXT,
numero_registro_id_trib TEXT,
plazo_credito_dias INTEGER DEFAULT 0,
poblacion TEXT,
razon_social TEXT,
rfc CITEXT,
telefono TEXT,
telefono2 TEXT,
telefono3 TEXT,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
zona_id INTEGER
);
CREATE TABLE IF NOT EXISTS cat_puestos (
id SERIAL PRIMARY KEY,
codigo TEXT,
nombre TEXT
);
CREATE TABLE IF NOT EXISTS cat_sat_clave_prod_serv (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
actualizado_desde_sat TEXT,
clave CITEXT,
descripcion TEXT,
incluye_ieps BOOLEAN DEFAULT FALSE,
incluye_iva BOOLEAN DEFAULT FALSE,
palabras_similares TEXT,
vigencia_fin DATE,
vigencia_inicio DATE
);
CREATE TABLE IF NOT EXISTS cat_sat_clave_unidad (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
clave TEXT,
descripcion TEXT,
nombre TEXT
);
CREATE TABLE IF NOT EXISTS cat_sat_clave_unidad_peso (
id SERIAL PRIMARY KEY,
clave TEXT,
descripcion TEXT
);
CREATE TABLE IF NOT EXISTS cat_sat_codigo_postal (
id SERIAL PRIMARY KEY,
codigo_postal TEXT,
estado TEXT,
localidad TEXT,
municipio TEXT
);
CREATE TABLE IF NOT EXISTS cat_sat_config_vehicular (
id SERIAL PRIMARY KEY,
clave TEXT,
descripcion TEXT
);
CREATE TABLE IF NOT EXISTS cat_sat_embalaje (
id SERIAL PRIMARY KEY,
clave TEXT,
descripcion TEXT
);
CREATE TABLE IF NOT EXISTS cat_sat_estado (
id SERIAL PRIMARY KEY,
clave TEXT,
descripcion TEXT,
pais TEXT
);
CREATE TABLE IF NOT EXISTS cat_sat_figura_transporte (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
clave TEXT,
descripcion TEXT
);
CREATE TABLE IF NOT EXISTS cat_sat_forma_pago (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
clave TEXT,
descripcion TEXT
);
CREATE TABLE IF NOT EXISTS cat_sat_localidad (
id SERIAL PRIMARY KEY,
clave TEXT,
descripcion TEXT,
estado TEXT
);
CREATE TABLE IF NOT EXISTS cat_sat_material_peligroso (
id SERIAL PRIMARY KEY,
clase TEXT,
clave TEXT,
descripcion TEXT
);
CREATE TABLE IF NOT EXISTS cat_sat_municipio (
id SERIAL PRIMARY KEY,
clave TEXT,
descripcion TEXT,
estado TEXT
);
CREATE TABLE IF NOT EXISTS cat_sat_objeto_impuesto (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
clave TEXT,
descripcion TEXT
);
CREATE TABLE IF NOT EXISTS cat_sat_pais (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
clave TEXT,
nombre TEXT
);
CREATE TABLE IF NOT EXISTS cat_sat_regimen_fiscal (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
aplica_fisica BOOLEAN DEFAULT FALSE,
aplica_moral BOOLEAN DEFAULT FALSE,
clave TEXT,
descripcion TEXT
);
CREATE TABLE IF NOT EXISTS cat_sat_subtipo_remolque (
id SERIAL PRIMARY KEY,
clave TEXT,
descripcion TEXT
);
CREATE TABLE IF NOT EXISTS cat_sat_tipo_permiso (
id SERIAL PRIMARY KEY,
clave TEXT,
descripcion TEXT
);
CREATE TABLE IF NOT EXISTS cat_sat_uso_cfdi (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
aplica_fisica BOOLEAN DEFAULT FALSE,
aplica_moral BOOLEAN DEFAULT FALSE,
clave TEXT,
del_cliente TEXT,
descripcion TEXT
);
CREATE TABLE IF NOT EXISTS cat_surtidores (
id SERIAL PRIMARY KEY,
acceso_todas_sucursales BOOLEAN DEFAULT FALSE,
activo BOOLEAN DEFAULT TRUE,
codigo TEXT,
empresa_id INTEGER,
nombre TEXT,
sucursal_id INTEGER
);
CREATE TABLE IF NOT EXISTS cat_terminales_bancarias (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
afiliacion TEXT,
caja_id INTEGER,
comision_fija NUMERIC(18,6) DEFAULT 0,
comision_iva_tasa NUMERIC(18,6) DEFAULT 0,
comision_porcentaje NUMERIC(18,6) DEFAULT 0,
es_default boolean DEFAULT FALSE,
forma_pago_id INTEGER,
proveedor TEXT,
repositorio_id INTEGER,
serial_pos TEXT
);
CREATE TABLE IF NOT EXISTS cat_tipos_documento_polizas (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
concepto TEXT,
cuenta_contable_id INTEGER,
naturaleza TEXT,
orden INTEGER DEFAULT 0,
origen_monto NUMERIC(18,6) DEFAULT 0,
tipo_documento_id INTEGER
);
CREATE TABLE IF NOT EXISTS cat_tipos_producto (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
codigo CITEXT,
descripcion TEXT,
empresa_id INTEGER,
requiere_precio_venta BOOLEAN DEFAULT FALSE
);
CREATE TABLE IF NOT EXISTS cat_unidades_medida (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
codigo TEXT,
descripcion TEXT,
empresa_id INTEGER NOT NULL DEFAULT 1,
permite_decimales BOOLEAN DEFAULT FALSE,
requiere_bascula BOOLEAN DEFAULT FALSE
);
CREATE TABLE IF NOT EXISTS cat_vendedores (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
codigo TEXT,
comision_porcentaje_cobranza numeric(9,4) DEFAULT 0,
comision_porcentaje_venta numeric(9,4) DEFAULT 0,
empresa_id INTEGER NOT NULL DEFAULT 1,
nombre TEXT
);
CREATE TABLE IF NOT EXISTS cat_video_grabadores (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
host TEXT,
marca TEXT,
modelo TEXT,
nombre TEXT,
password_cifrado TEXT,
puerto_http TEXT,
puerto_rtsp TEXT,
serie TEXT,
sucursal_id INTEGER,
tipo TEXT,
ultima_revision TIMESTAMP,
ultimo_desfase_segundos INTEGER DEFAULT 0,
ultimo_estado TEXT,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
usuario TEXT
);
CREATE TABLE IF NOT EXISTS chk_adms_dispositivos (
id SERIAL PRIMARY KEY,
ip_origen TEXT,
reloj_id INTEGER,
sn CITEXT,
total_registros NUMERIC(18,6) DEFAULT 0,
ultima_checada TIMESTAMP,
ultima_conexion TIMESTAMP,
ultimo_heartbeat TIMESTAMP
);
CREATE TABLE IF NOT EXISTS chk_aperturas_diarias (
id SERIAL PRIMARY KEY,
empleado_id INTEGER,
fecha DATE,
hora_apertura TIME,
sucursal_id INTEGER,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP
);
CREATE TABLE IF NOT EXISTS chk_checadas (
id BIGSERIAL PRIMARY KEY,
empleado_id INTEGER,
es_excepcion BOOLEAN DEFAULT FALSE,
fecha_descarga TIMESTAMP,
fecha_hora TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
motivo TEXT,
numero_checada INTEGER,
origen_registro TEXT,
reloj_id INTEGER,
sucursal_reloj_id INTEGER,
tipo_marca INTEGER DEFAULT 0,
usuario TEXT,
verify_mode INTEGER DEFAULT 0,
work_code INTEGER DEFAULT 0
);
CREATE TABLE IF NOT EXISTS chk_checadas_adms (
id SERIAL PRIMARY KEY,
fecha_hora TIMESTAMP,
pin TEXT,
recibido_at TIMESTAMP,
sn CITEXT,
tipo TEXT,
tipo_marca TEXT,
tipo_verificacion TEXT,
ver TEXT
);
CREATE TABLE IF NOT EXISTS chk_empleados_reloj (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
empleado_id INTEGER,
existe_en_varios_checadores TEXT,
nombre TEXT,
numero_checada INTEGER,
reloj_origen_id INTEGER,
sucursal_id INTEGER
);
CREATE TABLE IF NOT EXISTS chk_encargados_apertura (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
empleado_id INTEGER,
sucursal_id INTEGER
);
CREATE TABLE IF NOT EXISTS chk_relojes (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
ip TEXT,
machine_number INTEGER DEFAULT 1,
nombre TEXT,
puerto INTEGER DEFAULT 0,
serial TEXT,
sucursal_id INTEGER,
tipo_checador TEXT DEFAULT 'RED',
ultima_descarga TIMESTAMP,
usa_adms BOOLEAN DEFAULT FALSE
);
CREATE TABLE IF NOT EXISTS chk_descargas_bitacora (
id SERIAL PRIMARY KEY,
fecha TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
fecha_fin TIMESTAMP,
fecha_inicio TIMESTAMP,
mensaje TEXT,
registros_leidos INTEGER DEFAULT 0,
registros_nuevos INTEGER DEFAULT 0,
reloj_id INTEGER,
resultado TEXT,
usuario TEXT
);
CREATE TABLE IF NOT EXISTS chk_tipos_empleado (
id SERIAL PRIMARY KEY,
nombre TEXT
);
INSERT INTO chk_tipos_empleado (id, nombre) VALUES (1, 'No checa'), (2, 'Checa en reloj') ON CONFLICT (id) DO NOTHING;
CREATE TABLE IF NOT EXISTS conf_instalacion (
id SERIAL PRIMARY KEY,
sucursal_id INTEGER
);
CREATE TABLE IF NOT EXISTS costo_promedio_posterior (
id SERIAL PRIMARY KEY,
replace TEXT
);
CREATE TABLE IF NOT EXISTS cxc_documentos_aplicaciones (
id SERIAL PRIMARY KEY,
documento_cargo_id INTEGER,
documento_pago_id INTEGER,
fecha TIMESTAMP,
importe_aplicado NUMERIC(18,6) DEFAULT 0,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS cxc_movimientos (
id SERIAL PRIMARY KEY,
abono NUMERIC(18,6) DEFAULT 0,
cargo NUMERIC(18,6) DEFAULT 0,
cliente_id INTEGER,
concepto TEXT,
documento_folio TEXT,
documento_id INTEGER,
fecha TIMESTAMP,
saldo NUMERIC(18,6) DEFAULT 0,
sucursal_id INTEGER,
tipo_codigo TEXT,
tipo_nombre TEXT,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS cxp_documentos_aplicaciones (
id SERIAL PRIMARY KEY,
aplicado BOOLEAN DEFAULT FALSE,
destino_doc TEXT,
destino_familia TEXT,
destino_fecha TIMESTAMP,
destino_folio TEXT,
destino_importe NUMERIC(18,6) DEFAULT 0,
destino_llave TEXT,
dias NUMERIC(18,6) DEFAULT 0,
docs TEXT,
documento_cargo_id INTEGER,
documento_pago_id INTEGER,
fecha TIMESTAMP,
importe_aplicado NUMERIC(18,6) DEFAULT 0,
linea INTEGER DEFAULT 0,
pago_doc TEXT,
pago_fecha TIMESTAMP,
pago_folio TEXT,
pago_importe NUMERIC(18,6) DEFAULT 0,
pago_llave TEXT,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS cxp_movimientos (
id SERIAL PRIMARY KEY,
abono NUMERIC(18,6) DEFAULT 0,
cargo NUMERIC(18,6) DEFAULT 0,
concepto TEXT,
documento_folio TEXT,
documento_id INTEGER,
fecha TIMESTAMP,
proveedor_id INTEGER,
saldo NUMERIC(18,6) DEFAULT 0,
sucursal_id INTEGER,
tipo_codigo TEXT,
tipo_nombre TEXT,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS fin_pagos_programados_documentos (
id SERIAL PRIMARY KEY,
documento_id INTEGER,
programado_id INTEGER,
saldo_al_ligar NUMERIC(18,6) DEFAULT 0
);
CREATE TABLE IF NOT EXISTS fin_pagos_programados_parcialidades (
id SERIAL PRIMARY KEY,
fecha TIMESTAMP,
monto NUMERIC(18,6) DEFAULT 0,
programado_id INTEGER
);
CREATE TABLE IF NOT EXISTS fin_promesas_pago (
id SERIAL PRIMARY KEY,
descartado BOOLEAN DEFAULT FALSE,
documento_id INTEGER,
fecha_promesa TIMESTAMP,
nota TEXT,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS fin_promesas_pago_historial (
id SERIAL PRIMARY KEY,
created_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
documento_id INTEGER,
fecha_anterior TIMESTAMP,
fecha_nueva TIMESTAMP,
nota TEXT,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS fis_cfdi_conceptos (
id SERIAL PRIMARY KEY,
cantidad NUMERIC(18,6) DEFAULT 0,
cfdi_id INTEGER,
clave_prod_serv TEXT,
clave_unidad TEXT,
descripcion TEXT,
descuento NUMERIC(18,6) DEFAULT 0,
importe NUMERIC(18,6) DEFAULT 0,
no_identificacion TEXT,
objeto_impuesto TEXT,
tasa_iva NUMERIC(18,6) DEFAULT 0,
unidad TEXT,
valor_unitario NUMERIC(18,6) DEFAULT 0
);
CREATE TABLE IF NOT EXISTS fis_cfdi_descargados (
id SERIAL PRIMARY KEY,
descuento NUMERIC(18,6) DEFAULT 0,
empresa_id INTEGER,
en_sistema BOOLEAN DEFAULT FALSE,
estatus TEXT,
fecha TIMESTAMP,
fecha_descarga TIMESTAMP,
fecha_estatus TIMESTAMP,
folio TEXT,
forma_pago TEXT,
impuestos_retenidos TEXT,
impuestos_trasladados NUMERIC(18,6) DEFAULT 0,
metodo_pago TEXT,
moneda TEXT,
nombre_emisor TEXT,
nombre_receptor TEXT,
rfc_emisor TEXT,
rfc_receptor TEXT,
serie TEXT,
subtotal NUMERIC(18,6) DEFAULT 0,
tipo TEXT,
tipo_cambio NUMERIC(18,6) DEFAULT 0,
tipo_comprobante TEXT,
total NUMERIC(18,6) DEFAULT 0,
uso_cfdi TEXT,
uuid TEXT,
version TEXT,
xml TEXT
);
CREATE TABLE IF NOT EXISTS fis_efirma (
id SERIAL PRIMARY KEY,
cer TEXT,
contrasena_cifrada TEXT,
empresa_id INTEGER,
fecha_registro TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
key_cifrada TEXT,
llave_fecha TIMESTAMP,
llave_guardada_por TEXT,
numero_serie TEXT,
rfc TEXT,
ruta_key TEXT,
titular TEXT,
vigencia_desde DATE,
vigencia_hasta DATE
);
CREATE TABLE IF NOT EXISTS fis_movimientos_cfdi (
id SERIAL PRIMARY KEY,
cfdi_facturama_id TEXT,
cfdi_uuid TEXT,
cfdi_xml TEXT,
documento_id INTEGER,
estatus_resultante TEXT,
evento TEXT,
fecha TIMESTAMP,
motivo TEXT,
tipo_comprobante TEXT,
total NUMERIC(18,6) DEFAULT 0,
usuario_id INTEGER,
uuid_sustitucion TEXT
);
CREATE TABLE IF NOT EXISTS fis_sat_rangos (
id SERIAL PRIMARY KEY,
comprobantes TEXT,
desde TEXT,
empresa_id INTEGER,
estado TEXT,
fecha_solicitud TIMESTAMP,
fecha_terminada TIMESTAMP,
hasta TEXT,
id_solicitud TEXT,
mensaje TEXT,
tipo TEXT,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS fis_timbres_cache (
id SERIAL PRIMARY KEY,
actualizado TIMESTAMP,
alerta TEXT,
comprados TEXT,
consumidos TEXT,
control_activo BOOLEAN DEFAULT FALSE,
disponibles TEXT,
nivel TEXT,
rfc TEXT,
vence TIMESTAMP,
vencidos TEXT,
vigentes TEXT
);
CREATE TABLE IF NOT EXISTS fis_timbres_consumo (
id SERIAL PRIMARY KEY,
cantidad NUMERIC(18,6) DEFAULT 0,
documento_id INTEGER,
empresa_id INTEGER,
fecha TIMESTAMP,
http_status NUMERIC(18,6) DEFAULT 0,
intento_id INTEGER,
mensaje TEXT,
operacion TEXT,
reportado BOOLEAN DEFAULT FALSE,
resultado TEXT,
rfc TEXT,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS inv_contadores (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
codigo TEXT,
es_temporal BOOLEAN DEFAULT FALSE,
identificacion TEXT,
nombre TEXT,
observaciones TEXT,
telefono TEXT,
usuario_id INTEGER,
vigencia_desde DATE,
vigencia_hasta DATE
);
CREATE TABLE IF NOT EXISTS inv_existencia_auxiliar (
id SERIAL PRIMARY KEY,
almacen_id INTEGER,
articulo_id INTEGER,
cantidad NUMERIC(18,6) DEFAULT 0,
color TEXT,
lote TEXT,
modelo TEXT,
pedimento TEXT,
serie CITEXT,
talla TEXT,
ubicacion TEXT
);
CREATE TABLE IF NOT EXISTS inv_inventarios_fisicos (
id SERIAL PRIMARY KEY,
almacen_id INTEGER,
bloquea_movimientos BOOLEAN DEFAULT FALSE,
conteos_requeridos INTEGER DEFAULT 2,
estatus TEXT,
fecha_cierre TIMESTAMP,
fecha_inicio TIMESTAMP,
filtro_descripcion TEXT,
observaciones TEXT,
politica TEXT,
sucursal_id INTEGER,
tipo TEXT,
usuario_cierre_id INTEGER,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS inv_inventarios_fisicos_marbetes (
id SERIAL PRIMARY KEY,
articulo_id INTEGER,
cantidad_contada NUMERIC(18,6) DEFAULT 0,
cantidad_final NUMERIC(18,6) DEFAULT 0,
estatus TEXT,
existencia_teorica NUMERIC(18,6) DEFAULT 0,
fecha_captura TIMESTAMP,
inventario_fisico_id INTEGER,
motivo_resolucion TEXT,
numero_marbete TEXT,
ubicacion TEXT,
usuario_captura_id INTEGER,
usuario_resolucion_id INTEGER
);
CREATE TABLE IF NOT EXISTS inv_marbetes_conteos (
id SERIAL PRIMARY KEY,
cantidad NUMERIC(18,6) DEFAULT 0,
capturado_en_peso BOOLEAN DEFAULT FALSE,
contador_id INTEGER,
fecha TIMESTAMP,
marbete_id INTEGER,
numero_conteo INTEGER,
observaciones TEXT,
partida INTEGER DEFAULT 0,
ubicacion TEXT,
usuario_captura_id INTEGER
);
CREATE TABLE IF NOT EXISTS inv_movimientos_inventario (
id SERIAL PRIMARY KEY,
almacen_contraparte_id INTEGER,
almacen_id INTEGER,
articulo_id INTEGER,
cant TEXT,
cantidad NUMERIC(18,6) DEFAULT 0,
cantidad_unidad_original NUMERIC(18,6) DEFAULT 0,
concepto TEXT,
costo NUMERIC(18,6) DEFAULT 0,
costo_promedio_posterior numeric(18,4),
costo_unitario NUMERIC(18,6) DEFAULT 0,
documento_id INTEGER,
exis TEXT,
existencia_posterior NUMERIC(18,6) DEFAULT 0,
fecha TIMESTAMP,
naturaleza TEXT,
post TEXT,
tipo_movimiento TEXT,
unidad_id INTEGER,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS inv_preinventarios (
id SERIAL PRIMARY KEY,
almacen_id INTEGER,
estatus TEXT,
fecha TIMESTAMP,
fecha_cierre TIMESTAMP,
inventario_generado_id INTEGER,
observaciones TEXT,
sucursal_id INTEGER,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS inv_preinventarios_renglones (
id SERIAL PRIMARY KEY,
articulo_id INTEGER,
cantidad NUMERIC(18,6) DEFAULT 0,
contador_id INTEGER,
fecha TIMESTAMP,
preinventario_id INTEGER,
ubicacion TEXT,
usuario_captura_id INTEGER
);
CREATE TABLE IF NOT EXISTS inv_recalculos_costo (
id SERIAL PRIMARY KEY,
articulos TEXT,
cambio_utilidad TEXT,
desde TEXT,
fecha TIMESTAMP,
motivo TEXT,
movimientos TEXT,
origen TEXT,
renglones_venta TEXT,
usuario_id INTEGER,
valor_antes NUMERIC(18,6) DEFAULT 0,
valor_despues NUMERIC(18,6) DEFAULT 0
);
CREATE TABLE IF NOT EXISTS inv_recalculos_costo_cambios (
id SERIAL PRIMARY KEY,
antes TEXT,
articulo_id INTEGER,
campo TEXT,
despues TEXT,
fila_id INTEGER,
recalculo_id INTEGER,
tabla TEXT
);
CREATE TABLE IF NOT EXISTS kep_configuracion (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
datasource TEXT,
nombre TEXT,
pagina_cancelacion TEXT,
pagina_documentos TEXT,
timeout_segundos INTEGER DEFAULT 0,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
url_base TEXT
);
CREATE TABLE IF NOT EXISTS kep_envios (
id SERIAL PRIMARY KEY,
almacen_kepler TEXT,
created_at DATE,
empresa_id INTEGER,
enviado_at TIMESTAMP,
error_mensaje TEXT,
estado TEXT,
fecha_documento TIMESTAMP,
importe NUMERIC(18,6) DEFAULT 0,
intentos INTEGER DEFAULT 0,
kep_tipo_id INTEGER,
kepler_doc TEXT,
kepler_folio TEXT,
kepler_genero TEXT,
kepler_grupo TEXT,
kepler_naturaleza TEXT,
kepler_tipo TEXT,
motivo TEXT,
operacion TEXT,
origen_id INTEGER,
origen_tabla TEXT,
payload JSONB,
respondido_at TIMESTAMP,
sucursal_kepler TEXT,
uid TEXT,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS kep_envios_intentos (
id SERIAL PRIMARY KEY,
created_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
envio_id INTEGER,
http_status TEXT,
intento INTEGER DEFAULT 0,
milisegundos TEXT,
ok TEXT,
peticion TEXT,
respuesta TEXT
);
CREATE TABLE IF NOT EXISTS kep_equivalencias (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
clave_kepler TEXT,
descripcion TEXT,
empresa_id INTEGER,
entidad TEXT,
teltarel_codigo TEXT,
teltarel_id INTEGER
);
CREATE TABLE IF NOT EXISTS kep_tipos_documento (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
afecta_cartera BOOLEAN DEFAULT FALSE,
afecta_inventario BOOLEAN DEFAULT FALSE,
codigo TEXT,
detalle TEXT,
genera_poliza BOOLEAN DEFAULT FALSE,
kepler_genero TEXT,
kepler_grupo TEXT,
kepler_naturaleza TEXT,
kepler_nombre TEXT,
kepler_tipo TEXT,
nombre TEXT,
params_extra TEXT,
probado_at TIMESTAMP,
repone_monto NUMERIC(18,6) DEFAULT 0,
requiere_costo BOOLEAN DEFAULT FALSE,
requiere_tercero BOOLEAN DEFAULT FALSE
);
CREATE TABLE IF NOT EXISTS log_articulo_mercancia_cp (
id SERIAL PRIMARY KEY,
articulo_clave TEXT,
mercancia_id INTEGER,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS log_cartas_porte (
id SERIAL PRIMARY KEY,
chofer TEXT,
clase TEXT,
created_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
destinos TEXT,
detalle JSONB,
embarque_id INTEGER,
embarque_origen TEXT,
emisor_rfc TEXT,
error TEXT,
estatus TEXT,
facturama_id TEXT,
fecha TIMESTAMP,
folio TEXT,
km NUMERIC(18,6) DEFAULT 0,
mercancia TEXT,
origen_dato TEXT,
peso_kg NUMERIC(18,6) DEFAULT 0,
placa TEXT,
receptor_nombre TEXT,
receptor_rfc TEXT,
remolques TEXT,
serie TEXT,
tipo_cfdi TEXT,
total NUMERIC(18,6) DEFAULT 0,
tramo_id INTEGER,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
usuario_id INTEGER,
uuid TEXT,
xml TEXT
);
CREATE TABLE IF NOT EXISTS log_checkins_vehiculo (
id SERIAL PRIMARY KEY,
chofer_id INTEGER,
estatus TEXT,
fecha_cierre TIMESTAMP,
fecha_inicio TIMESTAMP,
kilometraje NUMERIC(18,6) DEFAULT 0,
observaciones TEXT,
sucursal_id INTEGER,
usuario_id INTEGER,
vehiculo_id INTEGER
);
CREATE TABLE IF NOT EXISTS log_checkins_vehiculo_detalle (
id SERIAL PRIMARY KEY,
checkin_id INTEGER,
concepto TEXT,
estatus TEXT,
fecha_captura TIMESTAMP,
observaciones TEXT,
punto_revision_id INTEGER,
resultado TEXT,
usuario_captura_id INTEGER
);
CREATE TABLE IF NOT EXISTS log_choferes (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
calle TEXT,
carta_porte TEXT,
cod TEXT,
codigo CITEXT,
col TEXT,
cp TEXT,
cve TEXT,
dias_licencia INTEGER DEFAULT 0,
dom_calle TEXT,
dom_codigo_postal TEXT,
dom_colonia TEXT,
dom_numero_exterior TEXT,
dom_pais TEXT,
lic TEXT,
licencia_numero TEXT,
licencia_vigencia_hasta TEXT,
nom TEXT,
nombre TEXT,
num TEXT,
pais TEXT,
rfc CITEXT,
telefono TEXT,
tipo_figura_clave TEXT,
ultimo_uso_cp date,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP
);
CREATE TABLE IF NOT EXISTS log_embarques (
id SERIAL PRIMARY KEY,
chofer_id INTEGER,
costo_flete_tercero NUMERIC(18,6) DEFAULT 0,
documento_cxp_id INTEGER,
documento_destino_id INTEGER,
documento_origen_id INTEGER,
documento_venta_id INTEGER,
enlace_id INTEGER,
estado TEXT,
estatus TEXT,
fecha TIMESTAMP,
importe_flete NUMERIC(18,6) DEFAULT 0,
observaciones TEXT,
proveedor_id INTEGER,
sucursal_id INTEGER,
tipo_viaje TEXT,
transportista_tipo TEXT,
usuario_id INTEGER,
vehiculo_id INTEGER
);
CREATE TABLE IF NOT EXISTS log_embarques_documentos (
id SERIAL PRIMARY KEY,
documento_id INTEGER,
embarque_id INTEGER,
es_flete BOOLEAN DEFAULT FALSE,
tramo_id INTEGER
);
CREATE TABLE IF NOT EXISTS log_embarques_gastos (
id SERIAL PRIMARY KEY,
concepto TEXT,
documento_cxp_id INTEGER,
embarque_id INTEGER,
estatus TEXT,
fecha TIMESTAMP,
importe NUMERIC(18,6) DEFAULT 0,
observaciones TEXT,
proveedor_id INTEGER,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS log_embarques_tramos (
id SERIAL PRIMARY KEY,
embarque_id INTEGER
);
CREATE TABLE IF NOT EXISTS log_embarques_ubicaciones (
id SERIAL PRIMARY KEY,
cliente_id INTEGER,
codigo_postal TEXT,
distancia_recorrida TEXT,
embarque_id INTEGER,
nombre TEXT,
orden INTEGER DEFAULT 0,
rfc TEXT,
sucursal_id INTEGER,
tipo_ubicacion TEXT
);
CREATE TABLE IF NOT EXISTS log_estatus_orden_taller (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
codigo CITEXT,
es_final BOOLEAN DEFAULT FALSE,
es_sistema BOOLEAN DEFAULT FALSE,
estatus_precedente_id INTEGER,
nombre TEXT,
orden INTEGER DEFAULT 0,
precedente TEXT,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP
);
CREATE TABLE IF NOT EXISTS log_mercancias_cp (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
clave_material_peligroso TEXT,
clave_sat TEXT,
clave_unidad TEXT,
descripcion TEXT,
embalaje TEXT,
material_peligroso BOOLEAN DEFAULT FALSE,
ultimo_uso TIMESTAMP,
usos INTEGER
);
CREATE TABLE IF NOT EXISTS log_ordenes_taller (
id SERIAL PRIMARY KEY,
almacen_refacciones_id INTEGER,
chofer_id INTEGER,
costo_servicio_externo NUMERIC(18,6) DEFAULT 0,
descripcion_servicio TEXT,
documento_cxp_id INTEGER,
documento_pedido_id INTEGER,
documento_salida_id INTEGER,
embarque_id INTEGER,
estatus TEXT,
fecha TIMESTAMP,
fecha_aplicacion TIMESTAMP,
kilometraje NUMERIC(18,6) DEFAULT 0,
observaciones TEXT,
proveedor_id INTEGER,
sucursal_id INTEGER,
taller_externo_id INTEGER,
usuario_id INTEGER,
vehiculo_id INTEGER
);
CREATE TABLE IF NOT EXISTS log_ordenes_taller_detalle (
id SERIAL PRIMARY KEY,
articulo_id INTEGER,
cantidad NUMERIC(18,6) DEFAULT 0,
codigo_articulo TEXT,
costo_unitario NUMERIC(18,6) DEFAULT 0,
descripcion_articulo TEXT,
es_vida_util BOOLEAN DEFAULT FALSE,
fecha_instalacion TIMESTAMP,
kilometraje_instalacion NUMERIC(18,6) DEFAULT 0,
orden_id INTEGER DEFAULT 0,
posicion_vehiculo TEXT,
renglon INTEGER DEFAULT 0,
vida_util TEXT
);
CREATE TABLE IF NOT EXISTS log_ordenes_taller_documentos (
id SERIAL PRIMARY KEY,
created_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
documento_id INTEGER,
estatus_al_generar TEXT,
observaciones TEXT,
orden_id INTEGER DEFAULT 0,
rol TEXT,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS log_puntos_revision (
id SERIAL PRIMARY KEY,
codigo TEXT,
concepto TEXT
);
CREATE TABLE IF NOT EXISTS log_receptores_cp (
id SERIAL PRIMARY KEY,
cp TEXT,
cp_fiscal TEXT,
nombre TEXT,
reg TEXT,
regimen_fiscal TEXT,
rfc TEXT,
ultimo_uso TIMESTAMP,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
uso TEXT,
uso_cfdi TEXT,
usos INTEGER
);
CREATE TABLE IF NOT EXISTS log_remolques (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
placa TEXT,
sub TEXT,
subtipo_clave TEXT,
ultimo_uso TIMESTAMP,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP
);
CREATE TABLE IF NOT EXISTS log_rutas_cp (
id SERIAL PRIMARY KEY,
destino_id INTEGER,
km NUMERIC(18,6) DEFAULT 0,
origen_id INTEGER,
ultimo_uso DATE,
usos INTEGER
);
CREATE TABLE IF NOT EXISTS log_talleres_externos (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
atiende_en_carretera BOOLEAN DEFAULT FALSE,
carretera_km TEXT,
ciudad TEXT,
codigo CITEXT,
contacto TEXT,
direccion TEXT,
empresa_id INTEGER,
especialidad TEXT,
estado TEXT,
horario TEXT,
nombre TEXT,
observaciones TEXT,
proveedor_id INTEGER,
telefono TEXT,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP
);
CREATE TABLE IF NOT EXISTS log_ubicaciones_cp (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
calle TEXT,
cliente_origen TEXT,
codigo_postal TEXT,
colonia TEXT,
estado TEXT,
localidad TEXT,
municipio TEXT,
nombre TEXT,
numero_exterior TEXT,
rfc TEXT,
ultimo_uso TIMESTAMP,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
usos INTEGER
);
CREATE TABLE IF NOT EXISTS log_vehiculos (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
anio INTEGER,
aplica_carta_porte boolean DEFAULT false,
aseguradora TEXT,
config_vehicular_clave TEXT,
descripcion TEXT,
dias_poliza INTEGER DEFAULT 0,
dias_verificacion INTEGER DEFAULT 0,
eco TEXT,
kilometraje_actual NUMERIC(18,6) DEFAULT 0,
marca TEXT,
modelo TEXT,
numero_economico TEXT,
numero_poliza TEXT,
numero_serie TEXT,
permiso_sct_numero TEXT,
permiso_sct_tipo TEXT,
peso_bruto_vehicular NUMERIC(18,6) DEFAULT 0,
placa TEXT,
poliza_vigencia_desde TEXT,
poliza_vigencia_hasta TEXT,
propietario TEXT,
remolque_id int,
sin_placa boolean DEFAULT false,
sucursal_id INTEGER,
ultimo_uso_cp date,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
uso TEXT,
verificacion_vigencia_hasta TEXT
);
CREATE TABLE IF NOT EXISTS maq_devoluciones (
id SERIAL PRIMARY KEY,
almacen_destino_id INTEGER,
almacen_maquila_id INTEGER,
documento_entrada_id INTEGER,
documento_salida_id INTEGER,
estatus TEXT,
maquilador_id INTEGER,
observaciones TEXT,
orden_id INTEGER DEFAULT 0,
sucursal_id INTEGER,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS maq_devoluciones_detalle (
id SERIAL PRIMARY KEY,
articulo_id INTEGER,
cantidad NUMERIC(18,6) DEFAULT 0,
codigo_articulo TEXT,
costo_unitario NUMERIC(18,6) DEFAULT 0,
descripcion_articulo TEXT,
devolucion_id INTEGER,
renglon INTEGER DEFAULT 0,
unidad_id INTEGER
);
CREATE TABLE IF NOT EXISTS maq_envios (
id SERIAL PRIMARY KEY,
almacen_maquila_id INTEGER,
almacen_origen_id INTEGER,
documento_entrada_id INTEGER,
documento_salida_id INTEGER,
estatus TEXT,
fecha TIMESTAMP,
maquilador_id INTEGER,
observaciones TEXT,
orden_id INTEGER DEFAULT 0,
sucursal_id INTEGER,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS maq_envios_detalle (
id SERIAL PRIMARY KEY,
articulo_destino_id INTEGER,
articulo_id INTEGER,
cantidad NUMERIC(18,6) DEFAULT 0,
codigo_articulo TEXT,
costo_unitario NUMERIC(18,6) DEFAULT 0,
descripcion_articulo TEXT,
envio_id INTEGER,
renglon INTEGER DEFAULT 0,
unidad_id INTEGER
);
CREATE TABLE IF NOT EXISTS maq_maquiladores (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
almacen_id INTEGER,
aplica_iva BOOLEAN DEFAULT FALSE,
costo_maquila_default NUMERIC(18,6) DEFAULT 0,
impuesto_id INTEGER,
observaciones TEXT,
proveedor_id INTEGER,
sucursal_id INTEGER,
tolerancia_variacion_pct INTEGER DEFAULT 0,
unidad_cobro_id INTEGER
);
CREATE TABLE IF NOT EXISTS maq_ordenes (
id SERIAL PRIMARY KEY
);
CREATE TABLE IF NOT EXISTS maq_precios (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
articulo_id INTEGER,
maquilador_id INTEGER,
observaciones TEXT,
precio NUMERIC(18,6) DEFAULT 0,
presentacion TEXT
);
CREATE TABLE IF NOT EXISTS maq_recepciones (
id SERIAL PRIMARY KEY,
almacen_maquila_id INTEGER,
almacen_pt_id INTEGER,
articulo_id INTEGER,
cantidad_recibida NUMERIC(18,6) DEFAULT 0,
costo_maquila_unitario NUMERIC(18,6) DEFAULT 0,
costo_materiales NUMERIC(18,6) DEFAULT 0,
costo_unitario_pt NUMERIC(18,6) DEFAULT 0,
documento_consumo_id INTEGER,
documento_cxp_id INTEGER,
documento_entrada_id INTEGER,
estatus TEXT,
fecha TIMESTAMP,
fecha_cancelacion TIMESTAMP,
importe_iva NUMERIC(18,6) DEFAULT 0,
importe_maquila NUMERIC(18,6) DEFAULT 0,
maquilador_id INTEGER,
observaciones TEXT,
orden_id INTEGER DEFAULT 0,
presentacion TEXT,
receta_id INTEGER,
sucursal_id INTEGER,
unidad_id INTEGER,
usuario_cancela_id INTEGER,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS maq_recepciones_detalle (
id SERIAL PRIMARY KEY,
cantidad_declarada NUMERIC(18,6) DEFAULT 0,
cantidad_teorica NUMERIC(18,6) DEFAULT 0,
codigo_insumo TEXT,
costo_unitario NUMERIC(18,6) DEFAULT 0,
descripcion_insumo TEXT,
envio_detalle_id INTEGER,
importe NUMERIC(18,6) DEFAULT 0,
insumo_articulo_id INTEGER,
producto_articulo_id INTEGER,
recepcion_id INTEGER,
renglon INTEGER DEFAULT 0,
unidad_id INTEGER
);
CREATE TABLE IF NOT EXISTS maq_recepciones_productos (
id SERIAL PRIMARY KEY,
articulo_id INTEGER,
cantidad NUMERIC(18,6) DEFAULT 0,
costo_maquila_unitario NUMERIC(18,6) DEFAULT 0,
costo_materiales NUMERIC(18,6) DEFAULT 0,
costo_unitario_pt NUMERIC(18,6) DEFAULT 0,
importe_iva NUMERIC(18,6) DEFAULT 0,
importe_maquila NUMERIC(18,6) DEFAULT 0,
presentacion TEXT,
recepcion_id INTEGER,
receta_id INTEGER,
renglon INTEGER DEFAULT 0,
unidad_id INTEGER
);
CREATE TABLE IF NOT EXISTS nom_adelantos (
id SERIAL PRIMARY KEY,
aplicado BOOLEAN DEFAULT FALSE,
aplicado_at TIMESTAMP,
caja_movimiento_id INTEGER,
caja_sesion_id INTEGER,
cantidad NUMERIC(18,6) DEFAULT 0,
empleado_id INTEGER,
estado TEXT,
fecha DATE,
fecha_nomina_fin TIMESTAMP,
fecha_nomina_inicio TIMESTAMP,
observaciones TEXT,
origen TEXT,
postergado BOOLEAN DEFAULT FALSE,
sucursal_id INTEGER,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP
);
CREATE TABLE IF NOT EXISTS nom_adelantos_movimientos (
id SERIAL PRIMARY KEY,
adelanto_id INTEGER,
created_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
fecha_movimiento DATE,
importe NUMERIC(18,6) DEFAULT 0,
observaciones TEXT,
referencia TEXT,
tipo TEXT
);
CREATE TABLE IF NOT EXISTS nom_conceptos (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
descripcion varchar(255) DEFAULT '',
editable_prenomina BOOLEAN DEFAULT FALSE,
factor NUMERIC(18,6) DEFAULT 0,
nombre TEXT,
periodicidad TEXT,
periodo_id INTEGER,
regla_codigo TEXT,
regla_id INTEGER,
removible BOOLEAN DEFAULT FALSE,
requiere_aprobacion BOOLEAN DEFAULT FALSE,
tipo TEXT,
tipo_aplicacion TEXT,
tipo_calculo TEXT,
tipo_valor TEXT,
valor NUMERIC(18,6) DEFAULT 0
);
CREATE TABLE IF NOT EXISTS nom_dias_festivos (
id SERIAL PRIMARY KEY,
descripcion TEXT,
fecha DATE
);
CREATE TABLE IF NOT EXISTS nom_empleado_conceptos (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
concepto_id INTEGER,
empleado_id INTEGER,
fecha_fin TIMESTAMP,
fecha_inicio TIMESTAMP,
valor_override NUMERIC(18,6) DEFAULT 0
);
CREATE TABLE IF NOT EXISTS nom_empleados (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
apellido TEXT,
banco TEXT,
beneficiario_seguro TEXT,
calcula_horas_extras TEXT,
calcula_turnos_incompletos TEXT,
checa BOOLEAN DEFAULT TRUE,
checa_en_varios_checadores TEXT,
checa_movil BOOLEAN DEFAULT FALSE,
cuenta_bancaria TEXT,
curp TEXT,
datos_familiares TEXT,
dia_descanso INTEGER,
dias_trabajados_periodo INTEGER DEFAULT 0,
direccion TEXT,
email TEXT,
empresa_id INTEGER,
fecha_alta TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
fecha_baja TIMESTAMP,
fecha_ingreso TIMESTAMP,
fecha_nacimiento TIMESTAMP,
fecha_reingreso TIMESTAMP,
fecha_salida_laboral TIMESTAMP,
foto BYTEA,
genero TEXT,
hora_entrada TIME,
hora_salida TIME,
jefe_id INTEGER,
nom TEXT,
nombre TEXT,
nss TEXT,
num TEXT,
numero_empleado TEXT,
periodo_id INTEGER,
puesto TEXT,
puesto_id INTEGER,
rfc TEXT,
solo_dias_trabajados BOOLEAN DEFAULT FALSE,
sucursal_id INTEGER,
sueldo NUMERIC(18,6) DEFAULT 0,
telefono TEXT,
telefono_emergencia TEXT,
tipo_contrato TEXT,
tipo_empleado_checada_id INTEGER,
tipo_pago TEXT,
tolerancia_min INTEGER DEFAULT 0
);
CREATE TABLE IF NOT EXISTS nom_fiscal_catalogos (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
catalogo TEXT,
codigo TEXT,
descripcion TEXT
);
CREATE TABLE IF NOT EXISTS nom_fiscal_conceptos_mapeo (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
catalogo_sat TEXT,
codigo_sat TEXT,
concepto_especial TEXT,
concepto_id INTEGER,
descripcion_sat TEXT,
nombre_referencia TEXT,
origen_especial TEXT,
otorgado_forma_general TEXT,
tratamiento TEXT,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP
);
CREATE TABLE IF NOT EXISTS nom_fiscal_config (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
codigo_postal_expedicion TEXT,
csd_cargado_fecha TIMESTAMP,
curp_emisor TEXT,
es_default BOOLEAN DEFAULT FALSE,
facturama_password TEXT,
facturama_sandbox BOOLEAN DEFAULT FALSE,
facturama_usuario TEXT,
forma_pago NUMERIC(18,6) DEFAULT 0,
nombre_emisor TEXT,
regimen_fiscal_emisor TEXT,
registro_patronal TEXT,
rfc_emisor TEXT,
serie TEXT,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
updated_by TEXT
);
CREATE TABLE IF NOT EXISTS nom_fiscal_emisor_sucursal (
id SERIAL PRIMARY KEY,
config_id INTEGER,
sucursal_id INTEGER,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP
);
CREATE TABLE IF NOT EXISTS nom_fiscal_empleados (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
cfdi_use TEXT,
codigo_postal TEXT,
contrato_tipo_sat TEXT,
empleado_id INTEGER,
entidad_federativa TEXT,
regime_type TEXT,
regimen_fiscal_receptor TEXT,
riesgo_puesto TEXT,
tipo_jornada TEXT,
unionizado TEXT,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP
);
CREATE TABLE IF NOT EXISTS nom_fiscal_exencion_consumo (
id SERIAL PRIMARY KEY,
clave_sat TEXT,
ejercicio INTEGER DEFAULT 0,
empleado_id INTEGER,
fecha_pago TIMESTAMP,
monto_exento NUMERIC(18,6) DEFAULT 0,
timbre_id INTEGER
);
CREATE TABLE IF NOT EXISTS nom_fiscal_exenciones (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
clave_sat TEXT,
descripcion TEXT,
fundamento TEXT,
nota TEXT,
periodo_tope TEXT,
porcentaje_exento NUMERIC(18,6),
requiere_forma_general BOOLEAN DEFAULT FALSE,
tipo_regla TEXT,
veces_uma_diaria NUMERIC(18,6),
vigente_desde DATE,
vigente_hasta DATE
);
CREATE TABLE IF NOT EXISTS nom_fiscal_imss_tasas (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
articulo_fundamento TEXT,
base_calculo TEXT,
concepto TEXT,
descripcion TEXT,
porcentaje NUMERIC(18,6) DEFAULT 0,
vigente_desde DATE
);
CREATE TABLE IF NOT EXISTS nom_fiscal_isr_tablas (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
cuota_fija NUMERIC(18,6) DEFAULT 0,
limite_inferior NUMERIC(18,6) DEFAULT 0,
limite_superior NUMERIC(18,6) DEFAULT 0,
periodicidad TEXT,
porcentaje_excedente NUMERIC(18,6) DEFAULT 0,
vigente_desde DATE
);
CREATE TABLE IF NOT EXISTS nom_fiscal_salario_minimo (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
valor_diario NUMERIC(18,6) DEFAULT 0,
vigente_desde DATE
);
CREATE TABLE IF NOT EXISTS nom_fiscal_sbc_historico (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
created_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
empleado_id INTEGER,
sbc NUMERIC(18,6) DEFAULT 0,
usuario TEXT,
vigente_desde DATE
);
CREATE TABLE IF NOT EXISTS nom_fiscal_subsidio_config (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
limite_ingreso_mensual NUMERIC(18,6) DEFAULT 0,
nota TEXT,
porcentaje_uma_mensual NUMERIC(18,6) DEFAULT 0,
vigente_desde DATE,
vigente_hasta DATE
);
CREATE TABLE IF NOT EXISTS nom_fiscal_timbres (
id SERIAL PRIMARY KEY,
config_id INTEGER,
empleado_id INTEGER,
error_detalle TEXT,
estado TEXT,
facturama_id TEXT,
fecha_timbrado TIMESTAMP,
folio TEXT,
pdf TEXT,
prenomina_id INTEGER,
request_json JSONB,
serie TEXT,
total_deducciones NUMERIC(18,6) DEFAULT 0,
total_percepciones NUMERIC(18,6) DEFAULT 0,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
usuario TEXT,
uuid TEXT,
xml TEXT
);
CREATE TABLE IF NOT EXISTS nom_fiscal_uma_valores (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
valor_anual NUMERIC(18,6) DEFAULT 0,
valor_diario NUMERIC(18,6) DEFAULT 0,
valor_mensual NUMERIC(18,6) DEFAULT 0,
vigente_desde DATE
);
CREATE TABLE IF NOT EXISTS nom_jefes (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
empleado_id INTEGER,
sucursal_id INTEGER
);
CREATE TABLE IF NOT EXISTS nom_periodos (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
descripcion TEXT,
dias NUMERIC(18,6) DEFAULT 0
);
CREATE TABLE IF NOT EXISTS nom_permisos_empleados (
id SERIAL PRIMARY KEY,
con_goce_sueldo BOOLEAN DEFAULT FALSE,
dias NUMERIC(18,6) DEFAULT 0,
empleado_id INTEGER,
estado TEXT,
fecha_fin TIMESTAMP,
fecha_inicio TIMESTAMP,
motivo_cancelacion TEXT,
observaciones TEXT,
sucursal_id INTEGER,
tipo TEXT,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
usuario TEXT,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS nom_politica_caja (
id SERIAL PRIMARY KEY,
bono_lo_tumba_el_faltante TEXT,
bono_monto NUMERIC(18,6) DEFAULT 0,
bono_tickets_dia TEXT,
faltante_concepto_id INTEGER,
faltante_minimo_descuento NUMERIC(18,6) DEFAULT 0,
faltante_solo_excedente NUMERIC(18,6) DEFAULT 0,
faltante_umbral_acumulado NUMERIC(18,6) DEFAULT 0,
faltante_umbral_prestamo NUMERIC(18,6) DEFAULT 0,
prestamo_periodicidad TEXT,
prestamo_periodos TEXT,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP
);
CREATE TABLE IF NOT EXISTS nom_prenomina_capturas (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
aprobado_regla BOOLEAN DEFAULT FALSE,
autorizo_nota TEXT,
autorizo_usuario TEXT,
cancelado BOOLEAN DEFAULT FALSE,
cancelado_nota TEXT,
cancelado_usuario TEXT,
concepto_id INTEGER,
empleado_id INTEGER,
factor NUMERIC(18,6) DEFAULT 0,
fecha_fin TIMESTAMP,
fecha_inicio TIMESTAMP,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
valor NUMERIC(18,6) DEFAULT 0
);
CREATE TABLE IF NOT EXISTS nom_prenomina_detalle (
id SERIAL PRIMARY KEY,
adelantos TEXT,
bonos NUMERIC(18,6) DEFAULT 0,
deducciones NUMERIC(18,6) DEFAULT 0,
descuento_faltas NUMERIC(18,6) DEFAULT 0,
dias_trabajados INTEGER DEFAULT 0,
empleado TEXT,
empleado_id INTEGER,
faltas TEXT,
justificadas TEXT,
neto NUMERIC(18,6) DEFAULT 0,
numero INTEGER,
prenomina_id INTEGER,
prestamos TEXT,
retardos TEXT,
sucursal TEXT,
sucursal_id INTEGER,
sueldo_base NUMERIC(18,6) DEFAULT 0,
tipo_pago TEXT,
viajes numeric(12,2) DEFAULT 0
);
CREATE TABLE IF NOT EXISTS nom_prenomina_detalle_conceptos (
id SERIAL PRIMARY KEY,
aprobado TEXT,
captura_factor NUMERIC(18,6) DEFAULT 0,
captura_valor TEXT,
concepto TEXT,
concepto_id INTEGER,
dias_horas_extra INTEGER DEFAULT 0,
editable_prenomina TEXT,
empleado_id INTEGER,
factor_base NUMERIC(18,6) DEFAULT 0,
horas_extra NUMERIC(18,6) DEFAULT 0,
importe NUMERIC(18,6) DEFAULT 0,
observacion TEXT,
origen TEXT,
prenomina_id INTEGER,
regla TEXT,
tipo TEXT,
tipo_calculo TEXT,
tipo_horas_sat TEXT
);
CREATE TABLE IF NOT EXISTS nom_prenomina_justificaciones (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
empleado_id INTEGER,
fecha TIMESTAMP,
observaciones TEXT,
tipo TEXT,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
usuario TEXT,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS nom_prenomina_pagos (
id SERIAL PRIMARY KEY,
caja_movimiento_id INTEGER,
cancelado BOOLEAN DEFAULT FALSE,
cancelado_at TIMESTAMP,
created_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
documento_id INTEGER,
importe NUMERIC(18,6) DEFAULT 0,
prenomina_id INTEGER,
repositorio_id INTEGER,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS nom_prenomina_prestamos_diferidos (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
created_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
empleado_id INTEGER,
fecha_fin TIMESTAMP,
fecha_inicio TIMESTAMP,
motivo TEXT,
periodo_id INTEGER,
usuario TEXT,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS nom_prenominas (
id SERIAL PRIMARY KEY,
cerrada_por_pagar BOOLEAN DEFAULT FALSE,
cerrado_at TIMESTAMP,
cerrado_usuario TEXT,
cerrado_usuario_id INTEGER,
empleados NUMERIC(18,6) DEFAULT 0,
estado TEXT,
fecha_fin TIMESTAMP,
fecha_inicio TIMESTAMP,
periodo_id INTEGER,
sucursal_id INTEGER,
total_bonos NUMERIC(18,6) DEFAULT 0,
total_deducciones NUMERIC(18,6) DEFAULT 0,
total_neto NUMERIC(18,6) DEFAULT 0,
total_sueldo_base NUMERIC(18,6) DEFAULT 0,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
usuario TEXT,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS nom_prestamos (
id SERIAL PRIMARY KEY,
ajustado_en TIMESTAMP,
ajustado_por TEXT,
ajuste_pendiente BOOLEAN DEFAULT FALSE,
caja_movimiento_id INTEGER,
caja_sesion_id INTEGER,
capturado_por TEXT,
concepto_id INTEGER,
empleado_id INTEGER,
entrega TEXT,
estado TEXT,
fecha_prestamo DATE,
monto_descuento NUMERIC(18,6) DEFAULT 0,
monto_total NUMERIC(18,6) DEFAULT 0,
observaciones TEXT,
origen TEXT,
periodicidad TEXT,
periodo_id INTEGER,
saldo_pendiente NUMERIC(18,6) DEFAULT 0,
sucursal_entrega_id INTEGER,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP
);
CREATE TABLE IF NOT EXISTS nom_prestamos_movimientos (
id SERIAL PRIMARY KEY,
created_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
fecha_movimiento DATE,
importe NUMERIC(18,6) DEFAULT 0,
observaciones TEXT,
prestamo_id INTEGER,
referencia TEXT,
saldo_despues NUMERIC(18,6) DEFAULT 0,
tipo TEXT
);
CREATE TABLE IF NOT EXISTS nom_puestos (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
descripcion TEXT
);
CREATE TABLE IF NOT EXISTS nom_reglas (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
descripcion TEXT,
nombre TEXT
);
CREATE TABLE IF NOT EXISTS nom_reglas_acciones (
id SERIAL PRIMARY KEY,
accion TEXT,
activo BOOLEAN DEFAULT TRUE,
orden INTEGER DEFAULT 0,
regla_id INTEGER,
valor NUMERIC(18,6) DEFAULT 0
);
CREATE TABLE IF NOT EXISTS nom_reglas_condiciones (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
campo TEXT,
operador TEXT,
orden INTEGER DEFAULT 0,
regla_id INTEGER,
valor TEXT
);
CREATE TABLE IF NOT EXISTS nom_sucursal_config (
id SERIAL PRIMARY KEY,
abre_domingo BOOLEAN DEFAULT FALSE,
apertura_tolerancia_min INTEGER,
comida_minutos INTEGER DEFAULT 0,
comida_tolerancia_min TEXT,
decimales_nomina INTEGER DEFAULT 0,
dia_descanso INTEGER,
dia_inicio_semana INTEGER DEFAULT 0,
dias_minimos_asistidos_pct INTEGER DEFAULT 0,
dias_trabajados_periodo INTEGER DEFAULT 0,
entrada_valida_min NUMERIC(18,6) DEFAULT 0,
festivo_pago_doble BOOLEAN DEFAULT FALSE,
hora_entrada TIME,
hora_salida TIME,
modo_dias_nomina TEXT,
modo_redondeo_nomina TEXT,
orden_importancia INTEGER DEFAULT 0,
periodo_default_id INTEGER,
retardo2 TEXT,
salida_tolerancia_min TEXT,
sucursal_id INTEGER,
tiempo_retardo INTEGER,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
valida_comida TEXT,
valida_salida TEXT
);
CREATE TABLE IF NOT EXISTS nom_tipos_contrato (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
descripcion TEXT
);
CREATE TABLE IF NOT EXISTS nom_vacaciones (
id SERIAL PRIMARY KEY,
_at TEXT,
dias NUMERIC(18,6) DEFAULT 0,
empleado_id INTEGER,
estado TEXT,
fecha_fin TIMESTAMP,
fecha_inicio TIMESTAMP,
monto NUMERIC(18,6) DEFAULT 0,
motivo_cancelacion TEXT,
observaciones TEXT,
pagada BOOLEAN DEFAULT FALSE,
pagada_at TIMESTAMP,
sucursal_id INTEGER,
tipo TEXT,
tomada BOOLEAN DEFAULT FALSE,
tomada_at TIMESTAMP,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
usuario TEXT,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS nom_variables (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
descripcion TEXT,
nombre TEXT,
origen TEXT,
tipo_dato TEXT
);
CREATE TABLE IF NOT EXISTS pn_factor (
id SERIAL PRIMARY KEY,
cuota NUMERIC(18,6) DEFAULT 0,
iva NUMERIC(18,6) DEFAULT 0,
otros TEXT
);
CREATE TABLE IF NOT EXISTS pn_mapa (
id SERIAL PRIMARY KEY,
nuevo TEXT,
viejo TEXT
);
CREATE TABLE IF NOT EXISTS pn_modo (
id SERIAL PRIMARY KEY,
modo TEXT
);
CREATE TABLE IF NOT EXISTS pro_centros_trabajo (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
codigo CITEXT,
costo_hora TIME,
descripcion TEXT,
nombre TEXT,
tipo TEXT
);
CREATE TABLE IF NOT EXISTS pro_ordenes_produccion (
id SERIAL PRIMARY KEY,
almacen_materia_prima_id INTEGER,
almacen_producto_terminado_id INTEGER,
articulo_id INTEGER,
cantidad_planeada NUMERIC(18,6) DEFAULT 0,
documento_entrada_id INTEGER,
documento_salida_id INTEGER,
estatus TEXT,
fecha TIMESTAMP,
fecha_terminada TIMESTAMP,
merma_kg numeric(18,6) DEFAULT 0,
observaciones TEXT,
receta_id INTEGER,
sucursal_id INTEGER,
usuario_captura_id INTEGER,
usuario_termino_id INTEGER
);
CREATE TABLE IF NOT EXISTS pro_ordenes_produccion_detalle (
id SERIAL PRIMARY KEY,
cantidad_consumida NUMERIC(18,6) DEFAULT 0,
cantidad_requerida NUMERIC(18,6) DEFAULT 0,
codigo_insumo TEXT,
costo_unitario NUMERIC(18,6) DEFAULT 0,
descripcion_insumo TEXT,
insumo_articulo_id INTEGER,
orden_id INTEGER DEFAULT 0,
renglon INTEGER DEFAULT 0,
unidad_id INTEGER
);
CREATE TABLE IF NOT EXISTS pro_recetas (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
articulo_id INTEGER,
cantidad_rendimiento NUMERIC(18,6) DEFAULT 0,
notas TEXT,
unidad_id INTEGER,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
version int DEFAULT 1,
vigente_desde DATE,
vigente_hasta DATE
);
CREATE TABLE IF NOT EXISTS pro_recetas_centros_trabajo (
id SERIAL PRIMARY KEY,
centro_trabajo_id INTEGER,
notas TEXT,
receta_id INTEGER,
tiempo_horas NUMERIC(18,6) DEFAULT 0
);
CREATE TABLE IF NOT EXISTS pro_recetas_detalle (
id SERIAL PRIMARY KEY,
cantidad NUMERIC(18,6) DEFAULT 0,
insumo_articulo_id INTEGER,
notas TEXT,
receta_id INTEGER,
renglon INTEGER DEFAULT 0,
unidad_id INTEGER
);
CREATE TABLE IF NOT EXISTS rh_adscripciones (
id SERIAL PRIMARY KEY,
empleado_id INTEGER,
jefe_id INTEGER,
motivo TEXT,
puesto_id INTEGER,
sucursal_id INTEGER,
tipo_contrato TEXT,
usuario TEXT,
vigencia_desde DATE,
vigencia_hasta DATE
);
CREATE TABLE IF NOT EXISTS rh_credito_movimientos (
id SERIAL PRIMARY KEY,
created_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
credito_id INTEGER,
fecha TIMESTAMP,
importe NUMERIC(18,6) DEFAULT 0,
observaciones TEXT,
prenomina_id INTEGER,
saldo_despues NUMERIC(18,6) DEFAULT 0,
usuario TEXT
);
CREATE TABLE IF NOT EXISTS rh_creditos (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
empleado_id INTEGER,
fecha_fin TIMESTAMP,
fecha_inicio TIMESTAMP,
numero_credito TEXT,
observaciones TEXT,
saldo_actual NUMERIC(18,6) DEFAULT 0,
saldo_inicial NUMERIC(18,6) DEFAULT 0,
tipo TEXT,
tipo_descuento NUMERIC(18,6) DEFAULT 0,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
valor_descuento NUMERIC(18,6) DEFAULT 0
);
CREATE TABLE IF NOT EXISTS rh_documento_tipos (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
clave TEXT,
dias_alerta INTEGER DEFAULT 0,
nombre TEXT,
obligatorio BOOLEAN DEFAULT FALSE,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
vence BOOLEAN DEFAULT FALSE
);
CREATE TABLE IF NOT EXISTS rh_empleado_documentos (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
archivo_blob BYTEA,
archivo_bytes BYTEA,
archivo_nombre TEXT,
archivo_ruta TEXT,
baja_at TIMESTAMP,
baja_motivo TEXT,
baja_usuario TEXT,
documento_tipo_id INTEGER,
empleado_id INTEGER,
estado TEXT,
fecha_emision TIMESTAMP,
fecha_vencimiento TIMESTAMP,
hash_sha256 TEXT,
observaciones TEXT,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
usuario TEXT,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS rh_empleado_turnos (
id SERIAL PRIMARY KEY,
desde TIMESTAMP,
empleado_id INTEGER,
turno_id INTEGER,
vigencia_desde DATE,
vigencia_hasta DATE
);
CREATE TABLE IF NOT EXISTS rh_entrevistadores (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
cargo TEXT,
nombre TEXT
);
CREATE TABLE IF NOT EXISTS rh_entrevistas (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
archivo_blob BYTEA,
archivo_bytes INTEGER DEFAULT 0,
archivo_nombre TEXT,
candidato TEXT,
empleado_id INTEGER,
entrevistador TEXT,
escolaridad TEXT,
estado TEXT,
expectativa_salarial TEXT,
fecha TIMESTAMP,
hash_sha256 TEXT,
observaciones TEXT,
puesto_id INTEGER,
recomendacion TEXT,
residencia TEXT,
sucursal_id INTEGER,
telefono TEXT,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
usuario TEXT,
usuario_id INTEGER,
vacante_id INTEGER
);
CREATE TABLE IF NOT EXISTS rh_imss_movimientos (
id SERIAL PRIMARY KEY,
created_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
empleado_id INTEGER,
estado TEXT,
fecha_movimiento TIMESTAMP,
lote_idse TEXT,
sbc NUMERIC(18,6) DEFAULT 0,
tipo TEXT,
tipo_salario NUMERIC(18,6) DEFAULT 0
);
CREATE TABLE IF NOT EXISTS rh_incidencia_tipos (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
afecta_asistencia BOOLEAN DEFAULT FALSE,
afecta_imss BOOLEAN DEFAULT FALSE,
clave TEXT,
con_goce_sueldo BOOLEAN DEFAULT FALSE,
concepto_id INTEGER,
cuenta_como_dia_laborado TEXT,
descuenta_septimo_dia BOOLEAN DEFAULT FALSE,
nombre TEXT,
requiere_autorizacion BOOLEAN DEFAULT FALSE,
requiere_documento BOOLEAN DEFAULT FALSE,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP
);
CREATE TABLE IF NOT EXISTS rh_jornadas (
id SERIAL PRIMARY KEY,
cerrada BOOLEAN DEFAULT FALSE,
empleado_id INTEGER,
entrada_real TEXT,
estado TEXT,
fecha TIMESTAMP,
minutos_extra NUMERIC(18,6) DEFAULT 0,
minutos_retardo NUMERIC(18,6) DEFAULT 0,
minutos_trabajados INTEGER DEFAULT 0,
observaciones TEXT,
recalculada_at TIMESTAMP,
salida_real TEXT,
turno_id INTEGER
);
CREATE TABLE IF NOT EXISTS rh_minutas (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
acuerdos TEXT,
antecedentes TEXT,
archivo_blob BYTEA,
archivo_bytes BYTEA,
archivo_nombre TEXT,
asistentes TEXT,
asunto TEXT,
baja_at TIMESTAMP,
baja_motivo TEXT,
baja_usuario TEXT,
compromiso_fecha TIMESTAMP,
desarrollo TEXT,
empleado_id INTEGER,
fecha TIMESTAMP,
firmada BOOLEAN DEFAULT FALSE,
hash_sha256 TEXT,
hora TIME,
lugar TEXT,
tipo TEXT,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
usuario TEXT,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS rh_preguntas (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
categoria TEXT,
general BOOLEAN DEFAULT FALSE,
orden INTEGER DEFAULT 0,
renglones INTEGER DEFAULT 0,
skill_id INTEGER,
texto TEXT,
tipo TEXT,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP
);
CREATE TABLE IF NOT EXISTS rh_prestacion_esquemas (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
clave TEXT,
dias_aguinaldo INTEGER DEFAULT 0,
nombre TEXT,
prima_vacacional_pct NUMERIC(18,6) DEFAULT 0
);
CREATE TABLE IF NOT EXISTS rh_puesto_documento_requisito (
id SERIAL PRIMARY KEY,
documento_tipo_id INTEGER,
puesto_id INTEGER
);
CREATE TABLE IF NOT EXISTS rh_puesto_perfil (
id SERIAL PRIMARY KEY,
edad_maxima TEXT,
edad_minima TEXT,
escolaridad_min TEXT,
experiencia_meses TEXT,
funciones TEXT,
mision TEXT,
puesto_id INTEGER,
riesgo TEXT,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP
);
CREATE TABLE IF NOT EXISTS rh_puesto_pregunta (
id SERIAL PRIMARY KEY,
orden INTEGER DEFAULT 0,
pregunta_id INTEGER,
puesto_id INTEGER
);
CREATE TABLE IF NOT EXISTS rh_puesto_skill (
id SERIAL PRIMARY KEY,
indispensable TEXT,
nivel_requerido TEXT,
orden INTEGER DEFAULT 0,
puesto_id INTEGER,
skill_id INTEGER
);
CREATE TABLE IF NOT EXISTS rh_salarios (
id SERIAL PRIMARY KEY,
empleado_id INTEGER,
factor_integracion NUMERIC(18,6) DEFAULT 0,
motivo TEXT,
salario_diario NUMERIC(18,6) DEFAULT 0,
salario_diario_integrado NUMERIC(18,6) DEFAULT 0,
usuario TEXT,
vigencia_desde DATE,
vigencia_hasta DATE
);
CREATE TABLE IF NOT EXISTS rh_skills (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
clave TEXT,
documento_tipo_id INTEGER,
nombre TEXT,
tipo TEXT,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP
);
CREATE TABLE IF NOT EXISTS rh_turno_detalle (
id SERIAL PRIMARY KEY,
cruza_medianoche BOOLEAN DEFAULT FALSE,
dia INTEGER,
dia_semana INTEGER DEFAULT 0,
es_descanso BOOLEAN DEFAULT FALSE,
hora_entrada TIME,
hora_salida TIME,
minutos_comida INTEGER DEFAULT 0,
turno_id INTEGER
);
CREATE TABLE IF NOT EXISTS rh_turnos (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
clave TEXT,
descuenta_comida TEXT,
minutos_falta INTEGER DEFAULT 0,
nombre TEXT,
tolerancia_retardo_min INTEGER DEFAULT 0,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP
);
CREATE TABLE IF NOT EXISTS rh_vacacion_movimientos (
id SERIAL PRIMARY KEY,
created_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
dias NUMERIC(18,6) DEFAULT 0,
fecha TIMESTAMP,
observaciones TEXT,
tipo TEXT,
usuario TEXT,
vacacion_empleado_id INTEGER,
vacacion_periodo_id INTEGER
);
CREATE TABLE IF NOT EXISTS rh_vacacion_periodos (
id SERIAL PRIMARY KEY,
anio_servicio INTEGER DEFAULT 0,
cerrado BOOLEAN DEFAULT FALSE,
dias_derecho NUMERIC(18,6) DEFAULT 0,
dias_gozados NUMERIC(18,6) DEFAULT 0,
dias_pagados NUMERIC(18,6) DEFAULT 0,
dias_saldo NUMERIC(18,6) GENERATED ALWAYS AS (dias_derecho - dias_gozados - dias_pagados) STORED,
empleado_id INTEGER,
fecha_fin TIMESTAMP,
fecha_inicio TIMESTAMP,
fecha_prescripcion TIMESTAMP
);
CREATE TABLE IF NOT EXISTS rh_vacacion_tabla (
id SERIAL PRIMARY KEY,
anio_servicio INTEGER DEFAULT 0,
anio_servicio_hasta INTEGER DEFAULT 0,
dias NUMERIC(18,6) DEFAULT 0,
prestacion_esquema_id INTEGER
);
CREATE TABLE IF NOT EXISTS rh_vacantes (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
estado TEXT,
fecha_apertura DATE,
fecha_cierre TIMESTAMP,
motivo TEXT,
observaciones TEXT,
plazas TEXT,
puesto_id INTEGER,
solicita TEXT,
sucursal_id INTEGER,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
usuario TEXT,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS sis_autorizaciones (
id SERIAL PRIMARY KEY,
autoautorizado boolean DEFAULT FALSE,
caja_id INTEGER,
detalle TEXT,
documento_id INTEGER,
entidad TEXT,
entidad_id INTEGER,
fecha TIMESTAMP,
ficha char(32),
motivo TEXT,
tipo_documento_codigo TEXT,
tipo_documento_id INTEGER,
usuario_autorizo_id INTEGER,
usuario_solicito_id INTEGER,
valor_nuevo NUMERIC(18,6) DEFAULT 0,
valor_original NUMERIC(18,6) DEFAULT 0
);
CREATE TABLE IF NOT EXISTS sis_bitacora_sistema (
id SERIAL PRIMARY KEY,
accion TEXT,
days TEXT,
detalle TEXT,
entidad TEXT,
entidad_id INTEGER,
fecha TIMESTAMP,
formulario VARCHAR(80),
hasta TIMESTAMP,
modulo TEXT,
proceso TEXT,
usuario TEXT,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS sis_casillas_iniciales (
id SERIAL PRIMARY KEY,
actualizado_en TIMESTAMP,
clave TEXT,
usuario_id INTEGER,
valor NUMERIC(18,6) DEFAULT 0
);
CREATE TABLE IF NOT EXISTS sis_claves_autorizacion (
id SERIAL PRIMARY KEY,
clave CITEXT,
fecha_generacion TIMESTAMP,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS sis_conexiones_importacion (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
base_datos TEXT,
codigo CITEXT,
nombre TEXT,
password TEXT,
puerto INTEGER DEFAULT 0,
ruta_archivo TEXT,
server TEXT,
tipo TEXT,
usuario CITEXT
);
CREATE TABLE IF NOT EXISTS sis_config_respaldo (
id SERIAL PRIMARY KEY,
respaldo_bases_extra TEXT,
respaldo_local_carpeta TEXT,
respaldo_local_conservar INTEGER DEFAULT 7,
respaldo_nube_activo BOOLEAN,
respaldo_nube_clave TEXT,
respaldo_nube_estado_consultado TIMESTAMP,
respaldo_nube_estado_mensaje TEXT,
respaldo_nube_habilitado BOOLEAN DEFAULT FALSE,
respaldo_nube_horarios TEXT,
respaldo_nube_vence DATE
);
CREATE TABLE IF NOT EXISTS sis_config_video (
id SERIAL PRIMARY KEY,
avisar_sin_grabar_minutos INTEGER DEFAULT 0,
foto_ticket BOOLEAN DEFAULT FALSE,
retencion_dias NUMERIC(18,6) DEFAULT 0,
servidor_ntp TEXT,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
video_antes_segundos INTEGER DEFAULT 0,
video_despues_segundos INTEGER DEFAULT 0,
zona_horaria TEXT
);
CREATE TABLE IF NOT EXISTS sis_documentos_borrador (
id SERIAL PRIMARY KEY,
actualizado_en TIMESTAMP,
cabecera TEXT,
documento_id INTEGER,
empresa_id INTEGER,
renglones INTEGER DEFAULT 0,
renglones_cuenta TEXT,
sucursal_id INTEGER,
tipo_documento_codigo TEXT,
titulo TEXT,
total NUMERIC(18,6) DEFAULT 0,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS sis_empresa_configuracion (
id SERIAL PRIMARY KEY,
buscar_solo_con_saldo BOOLEAN DEFAULT FALSE,
carta_porte_art_iva_clave TEXT,
carta_porte_art_iva_desc TEXT,
carta_porte_art_iva_sat TEXT,
carta_porte_art_ret_clave TEXT,
carta_porte_art_ret_desc TEXT,
carta_porte_art_ret_sat TEXT,
carta_porte_candado_impuestos varchar(10) DEFAULT 'AVISAR',
carta_porte_flete_modo varchar(10) DEFAULT 'NOMINAL',
carta_porte_flete_nominal numeric(10,2) DEFAULT 0.89,
carta_porte_propia_tipo varchar(1) DEFAULT 'T',
carta_porte_retencion_a varchar(10) DEFAULT 'FISICA',
carta_porte_serie varchar(10) DEFAULT 'CP',
carta_porte_simbolico_impuestos boolean DEFAULT true,
decimales_fiscal INTEGER DEFAULT 0,
decimales_general INTEGER DEFAULT 0,
demo_otorgada date,
dias_elegibilidad_prestamo INTEGER DEFAULT 0,
dias_vencida INTEGER DEFAULT 0,
direccion TEXT,
duracion_dias_licencia INTEGER DEFAULT 0,
estado_licencia TEXT,
facturama_api_key TEXT,
facturama_modo TEXT,
facturama_usuario TEXT,
fecha_inicio_licencia DATE,
fecha_vencimiento_licencia TIMESTAMP,
formato_fecha TIMESTAMP,
licencia_equipo TEXT,
licencia_firma TEXT,
licencia_formato int DEFAULT 1,
licencia_modulos text DEFAULT '',
limite_efectivo_factura NUMERIC(18,6) DEFAULT 0,
limite_empleados NUMERIC(18,6) DEFAULT 0,
limite_usuarios NUMERIC(18,6) DEFAULT 0,
logo BYTEA,
margen_modo varchar(10) DEFAULT 'VENTA',
mas_vendidos_dias NUMERIC(18,6) DEFAULT 0,
mas_vendidos_tope NUMERIC(18,6) DEFAULT 0,
nombre TEXT,
permite_fiscal BOOLEAN DEFAULT FALSE,
permite_movil BOOLEAN DEFAULT FALSE,
permite_nomina_fiscal BOOLEAN DEFAULT FALSE,
permite_rh BOOLEAN DEFAULT FALSE,
reorden_auto_hora int DEFAULT 19,
reorden_calculado_en timestamp,
reorden_dias_cobertura int DEFAULT 7,
reorden_dias_historia int DEFAULT 180,
reporte_fuente TEXT,
reporte_tamano_celda TEXT,
reporte_tamano_encabezado TEXT,
reporte_tamano_titulo TEXT,
rfc CITEXT,
serie_licencia TEXT,
sustituir_con_folio_nuevo BOOLEAN DEFAULT TRUE,
sync_cuarentena_dias NUMERIC(18,6) DEFAULT 0,
telefono TEXT,
tiene_credenciales BOOLEAN DEFAULT FALSE,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
version_licencia TEXT,
version_sistema TEXT
);
CREATE TABLE IF NOT EXISTS sis_fichas_autorizacion (
id SERIAL PRIMARY KEY,
entidad TEXT,
entidad_id TEXT,
estado TEXT,
fecha_consumo TIMESTAMP,
fecha_emision TIMESTAMP,
ficha TEXT,
operacion TEXT,
usuario_autorizo_id INTEGER,
usuario_solicito_id INTEGER,
via TEXT
);
CREATE TABLE IF NOT EXISTS sis_formularios (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
categoria TEXT,
descripcion TEXT,
nombre_formulario CITEXT,
opt_1024x768 TEXT,
opt_1024x768_en TIMESTAMP,
opt_1024x768_version TEXT,
opt_1366x768 TEXT,
opt_1366x768_en TIMESTAMP,
opt_1366x768_version TEXT,
opt_1920x1080 TEXT,
opt_1920x1080_en TIMESTAMP,
opt_1920x1080_version TEXT,
opt_pantalla TEXT,
opt_por_revisar TEXT,
tiene_api BOOLEAN DEFAULT FALSE,
tiene_gui BOOLEAN DEFAULT FALSE,
tiene_web BOOLEAN DEFAULT FALSE
);
CREATE TABLE IF NOT EXISTS sis_funciones_menu (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE
);
CREATE TABLE IF NOT EXISTS sis_hermanas_bandeja (
id SERIAL PRIMARY KEY,
almacen_id INTEGER,
clase TEXT,
cliente_id INTEGER,
created_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
documento_generado_id INTEGER,
estado TEXT,
medio varchar(14) DEFAULT 'EFECTIVO',
monto_recibido NUMERIC(18,6) DEFAULT 0,
motivo TEXT,
origen_documento_id INTEGER,
origen_empresa TEXT,
origen_enlace_id INTEGER,
origen_esquema TEXT,
origen_folio TEXT,
origen_repositorio varchar(120) DEFAULT '',
origen_tipo TEXT,
proveedor_id INTEGER,
referencia_documento_id INTEGER,
renglones JSONB,
resuelto_en TIMESTAMP,
resuelto_por_usuario_id INTEGER,
sucursal_id INTEGER,
surtidos jsonb DEFAULT '[]'::jsonb,
tipo_documento_destino_id INTEGER,
total NUMERIC(18,6) DEFAULT 0
);
CREATE TABLE IF NOT EXISTS sis_intentos_operacion (
id SERIAL PRIMARY KEY,
content_type TEXT,
creado_en TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
cuerpo TEXT,
estado TEXT,
llave TEXT,
ruta TEXT,
status TEXT,
terminado_en TIMESTAMP
);
CREATE TABLE IF NOT EXISTS sis_invitaciones_empresa (
id SERIAL PRIMARY KEY,
months_offset TEXT,
months_offset_2 TEXT
);
CREATE TABLE IF NOT EXISTS sis_migraciones (
id SERIAL PRIMARY KEY,
descripcion TEXT,
error TEXT,
exitosa BOOLEAN DEFAULT FALSE,
fecha_aplicada TIMESTAMP,
modulo TEXT,
version INTEGER DEFAULT 0
);
CREATE TABLE IF NOT EXISTS sis_modulos (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
codigo CITEXT,
contratacion varchar(10) DEFAULT 'ADDON',
depende_de_codigo TEXT,
kardex TEXT,
nombre TEXT,
paquete varchar(20) DEFAULT 'RP',
prueba_inicio date,
prueba_vence date,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP
);
CREATE TABLE IF NOT EXISTS sis_monedas (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
codigo TEXT,
empresa_id INTEGER NOT NULL DEFAULT 1,
es_base BOOLEAN DEFAULT FALSE,
nombre TEXT,
simbolo TEXT,
tipo_cambio NUMERIC(18,6) DEFAULT 0
);
CREATE TABLE IF NOT EXISTS sis_perfil_permisos (
id SERIAL PRIMARY KEY,
formulario_id INTEGER,
perfil_id INTEGER,
puede_abrir BOOLEAN DEFAULT FALSE
);
CREATE TABLE IF NOT EXISTS sis_perfiles (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
codigo CITEXT,
descripcion TEXT,
es_administrador BOOLEAN DEFAULT FALSE,
es_sistema boolean DEFAULT false,
pantalla_inicio TEXT,
tipo_merma_codigo TEXT,
tipo_sobrante_codigo TEXT
);
CREATE TABLE IF NOT EXISTS sis_permisos (
id SERIAL PRIMARY KEY,
formulario_id INTEGER,
puede_abrir BOOLEAN DEFAULT FALSE,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS sis_presentaciones_articulo (
id SERIAL PRIMARY KEY,
articulo_destino_id INTEGER,
articulo_origen_id INTEGER,
clave_sat TEXT,
codigo TEXT,
descripcion TEXT,
factor_conversion NUMERIC(18,6) DEFAULT 0
);
CREATE TABLE IF NOT EXISTS sis_respaldo_bitacora (
id SERIAL PRIMARY KEY,
archivo TEXT,
base_datos TEXT,
bytes BIGINT DEFAULT 0,
disparador TEXT DEFAULT 'HORARIO',
equipo TEXT,
fin TIMESTAMP,
horario TEXT,
inicio TIMESTAMP DEFAULT NOW(),
mensaje TEXT,
objeto TEXT,
resultado TEXT DEFAULT 'ERROR'
);
CREATE TABLE IF NOT EXISTS sis_solicitudes_autorizacion (
id SERIAL PRIMARY KEY,
clave CITEXT,
detalle TEXT,
entidad TEXT,
entidad_id INTEGER,
estado TEXT,
fecha_resolucion TIMESTAMP,
fecha_solicitud TIMESTAMP,
motivo TEXT,
sitio_origen_id int,
subida_en timestamp,
subida_intentos integer DEFAULT 0,
subida_proximo timestamp,
sucursal_id INTEGER,
tipo_operacion_codigo TEXT,
uid TEXT,
usuario_resolvio_id INTEGER,
usuario_solicito_id INTEGER,
usuario_solicito_nombre varchar(120),
valor_nuevo NUMERIC(18,6) DEFAULT 0,
valor_original NUMERIC(18,6) DEFAULT 0
);
CREATE TABLE IF NOT EXISTS sis_soporte_equipos (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
clave_vnc TEXT,
host TEXT,
nombre TEXT,
puerto INTEGER DEFAULT 0,
reportado_en TIMESTAMP
);
CREATE TABLE IF NOT EXISTS sis_soporte_remoto (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
modo_inicial TEXT
);
CREATE TABLE IF NOT EXISTS sis_sucursales (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
bloquear_venta_bajo_costo boolean DEFAULT FALSE,
catalogo_solo_con_existencia boolean DEFAULT false,
codigo CITEXT,
codigo_postal VARCHAR(10),
consultas_todas_las_cajas boolean DEFAULT TRUE,
credito_siempre_pide_clave boolean DEFAULT FALSE,
credito_sin_autoautorizar boolean DEFAULT FALSE,
cruce_repositorio_pide_autorizacion boolean DEFAULT FALSE,
csd_cer TEXT,
csd_key TEXT,
csd_password_cifrado TEXT,
csd_vigencia_desde TEXT,
csd_vigencia_hasta TEXT,
devolucion_de_caja_venta boolean DEFAULT TRUE,
direccion TEXT,
domicilio TEXT,
efectivo_solo_con_repositorio boolean DEFAULT FALSE,
empresa_id INTEGER,
facturar_solo_cliente_validado_sat boolean DEFAULT FALSE,
faltante_permitido numeric(12,2) DEFAULT 50,
faltante_permitido_activo boolean DEFAULT TRUE,
fiel_cer TEXT,
fiel_key TEXT,
fiel_vigencia_desde TEXT,
fiel_vigencia_hasta TEXT,
hexagono_sat TEXT,
horario TEXT,
kiosco_pide_precio_costo boolean DEFAULT FALSE,
latitud NUMERIC(18,6) DEFAULT 0,
logotipo_public_id INTEGER,
logotipo_secure_url TEXT,
logotipo_url TEXT,
longitud NUMERIC(18,6) DEFAULT 0,
mail_password_cifrado TEXT,
moroso_automatico boolean DEFAULT FALSE,
moroso_gracia_dias int DEFAULT 0,
nombre TEXT,
pos_ocultar_sin_existencia boolean,
redondear_total BOOLEAN DEFAULT FALSE,
redondeo_paso NUMERIC(18,6) DEFAULT 0,
regimen_fiscal_clave TEXT,
repositorio_banco_id INTEGER,
repositorio_caja_id INTEGER,
saldo_negativo_permitido boolean DEFAULT TRUE,
telefono TEXT,
telefono_dos TEXT,
telefono_tres TEXT,
turnos_activo BOOLEAN DEFAULT FALSE,
turnos_imprime_ticket TEXT,
turnos_un_solo_activo_por_puesto BOOLEAN DEFAULT FALSE,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
vale_devolucion_dias NUMERIC(18,6) DEFAULT 0,
venta_contado_default BOOLEAN DEFAULT FALSE
);
CREATE TABLE IF NOT EXISTS sis_sucursales_grupos (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
grupo_id INTEGER
);
CREATE TABLE IF NOT EXISTS sis_temas_visuales (
id SERIAL PRIMARY KEY,
acento TEXT,
borde TEXT,
es_predeterminado BOOLEAN DEFAULT FALSE,
fila_alterna TEXT,
fondo_claro TEXT,
fondo_mdi TEXT,
nombre TEXT,
peligro TEXT,
primario TEXT,
secundario TEXT,
texto_principal TEXT
);
CREATE TABLE IF NOT EXISTS sis_terminales (
id SERIAL PRIMARY KEY,
cambio_version_en TIMESTAMP,
equipo TEXT,
ip TEXT,
primera_vez TEXT,
terminal TEXT,
ultima_vez TIMESTAMP,
usuario TEXT,
usuario_id INTEGER,
version INTEGER DEFAULT 0,
version_anterior TEXT
);
CREATE TABLE IF NOT EXISTS sis_tipos_operacion_autorizacion (
id SERIAL PRIMARY KEY,
codigo TEXT,
descripcion TEXT,
nivel_minimo TEXT
);
CREATE TABLE IF NOT EXISTS sis_usuario_accesos (
id SERIAL PRIMARY KEY,
actualizado TEXT,
agregados TEXT,
escritorio TEXT,
orden INTEGER DEFAULT 0,
quitados TEXT,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS sis_usuario_almacenes (
id SERIAL PRIMARY KEY,
almacen_id INTEGER,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS sis_usuario_sucursales (
id SERIAL PRIMARY KEY,
es_cajero BOOLEAN DEFAULT FALSE,
es_gerente boolean DEFAULT false,
es_supervisor_caja BOOLEAN DEFAULT FALSE,
sucursal_id INTEGER,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS sis_usuarios (
id SERIAL PRIMARY KEY,
acceso_todas BOOLEAN DEFAULT FALSE,
acceso_todas_sucursales BOOLEAN DEFAULT FALSE,
activo BOOLEAN DEFAULT TRUE,
empleado_id int,
es_prueba BOOLEAN DEFAULT FALSE,
materno TEXT,
nombre TEXT,
password_hash TEXT,
paterno TEXT,
perfil_id INTEGER,
puesto_id INTEGER,
status BOOLEAN DEFAULT FALSE,
sucursal_id INTEGER,
username TEXT,
usuario CITEXT,
v_autorizaciones_pos TEXT
);
CREATE TABLE IF NOT EXISTS sis_usuarios_permisos (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
funcion_id INTEGER,
grupo_id INTEGER,
permiso TEXT,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS sis_usuarios_permisos_clave (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
clave TEXT,
grupo_id INTEGER,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS sis_videos (
id SERIAL PRIMARY KEY,
clave TEXT,
grabado TEXT,
modulo TEXT,
orden INTEGER DEFAULT 0,
permiso TEXT,
proceso TEXT,
tambien TEXT,
url_celular TEXT,
url_pc TEXT,
version TEXT
);
CREATE TABLE IF NOT EXISTS stg_saldos_iniciales_cxc (
id SERIAL PRIMARY KEY,
codigo_cliente TEXT,
fecha TIMESTAMP,
monto NUMERIC(18,6) DEFAULT 0,
referencia TEXT
);
CREATE TABLE IF NOT EXISTS stg_saldos_iniciales_cxp (
id SERIAL PRIMARY KEY,
codigo_proveedor TEXT,
fecha TIMESTAMP,
monto NUMERIC(18,6) DEFAULT 0,
referencia TEXT
);
CREATE TABLE IF NOT EXISTS sync_binarios (
id SERIAL PRIMARY KEY,
enviado_en TIMESTAMP,
fila_id INTEGER,
sync_version BIGINT,
tabla TEXT
);
CREATE TABLE IF NOT EXISTS sync_bitacora (
id SERIAL PRIMARY KEY,
detalle TEXT,
estado TEXT,
fecha_fin TIMESTAMP,
fecha_inicio TIMESTAMP,
operacion TEXT,
registros NUMERIC(18,6) DEFAULT 0,
sitio_id INTEGER
);
CREATE TABLE IF NOT EXISTS sync_borrados (
id SERIAL PRIMARY KEY,
borrado_en TIMESTAMP
);
CREATE TABLE IF NOT EXISTS sync_cuarentena (
id SERIAL PRIMARY KEY,
days TEXT,
filas_aplicadas TEXT,
huella TEXT,
intentos INTEGER DEFAULT 0,
motivo TEXT,
operacion TEXT,
paquete TEXT,
primer_intento TEXT,
resuelto_en TIMESTAMP,
sitio_id INTEGER,
total_filas NUMERIC(18,6) DEFAULT 0,
ultimo_intento TIMESTAMP
);
CREATE TABLE IF NOT EXISTS sync_inmediatos (
id SERIAL PRIMARY KEY,
grupo TEXT,
inmediato TEXT,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP
);
CREATE TABLE IF NOT EXISTS sync_marcas (
id SERIAL PRIMARY KEY,
actualizado_en TIMESTAMP,
direccion TEXT,
sitio_id INTEGER,
tabla TEXT,
total NUMERIC(18,6) DEFAULT 0,
ultima_fecha TIMESTAMP,
ultimo_id INTEGER
);
CREATE TABLE IF NOT EXISTS sync_ordenes_remotas (
id SERIAL PRIMARY KEY,
almacen_id INTEGER,
aplicado_en TIMESTAMP,
creado_en TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
creado_por TEXT,
documento_origen_id INTEGER,
documento_remoto_id INTEGER,
error TEXT,
estado TEXT,
resumen TEXT,
sitio_id INTEGER,
tipo TEXT,
uid TEXT
);
CREATE TABLE IF NOT EXISTS sync_push_pendientes (
id SERIAL PRIMARY KEY,
confirmado_en TIMESTAMP,
creado_en TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
destino_sitio_id INTEGER,
estado TEXT,
intentos INTEGER DEFAULT 0,
payload JSONB,
proximo_intento TIMESTAMP,
respuesta text,
tipo TEXT,
uid_doc TEXT,
ultimo_error TEXT
);
CREATE TABLE IF NOT EXISTS sync_sitio_sucursales (
id SERIAL PRIMARY KEY,
sitio_id INTEGER,
sucursal_id INTEGER
);
CREATE TABLE IF NOT EXISTS sync_sitios (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
ambitos TEXT,
bloque_id INTEGER,
codigo CITEXT,
empresa_id INTEGER,
es_central BOOLEAN DEFAULT FALSE,
es_local BOOLEAN DEFAULT FALSE,
intervalo_segundos INTEGER DEFAULT 0,
lineas TEXT,
nombre TEXT,
token TEXT,
token_hash TEXT,
ultima_bajada TIMESTAMP,
ultima_conexion TIMESTAMP,
ultima_ip TEXT,
ultima_subida TIMESTAMP,
ultimo_error TEXT,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
url_central TEXT,
url_sitio TEXT,
verificacion TEXT,
verificacion_ok TEXT,
verificado_en TIMESTAMP,
within TEXT
);
CREATE TABLE IF NOT EXISTS sync_traslados (
id SERIAL PRIMARY KEY,
_sync_mapa TEXT,
id_nuevo INTEGER,
id_viejo INTEGER,
nuevo TEXT,
tabla TEXT,
viejo TEXT
);
CREATE TABLE IF NOT EXISTS tes_arqueos (
id SERIAL PRIMARY KEY,
diferencia NUMERIC(18,6) DEFAULT 0,
empresa_id INTEGER,
fecha TIMESTAMP,
fecha_ajuste TIMESTAMP,
ip_local TEXT,
maquina TEXT,
movimiento_ajuste_id INTEGER,
observaciones TEXT,
repositorio_id INTEGER,
saldo_contado NUMERIC(18,6) DEFAULT 0,
saldo_sistema NUMERIC(18,6) DEFAULT 0,
sucursal_id INTEGER,
usuario_ajuste_id INTEGER,
usuario_autorizo_id INTEGER,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS tes_arqueos_denominaciones (
id SERIAL PRIMARY KEY,
cantidad NUMERIC(18,6) DEFAULT 0,
denominacion TEXT,
subtotal NUMERIC(18,6) DEFAULT 0,
tes_arqueo_id INTEGER,
tipo TEXT
);
CREATE TABLE IF NOT EXISTS tes_conciliaciones (
id SERIAL PRIMARY KEY,
diferencia NUMERIC(18,6) DEFAULT 0,
fecha TIMESTAMP,
fecha_grupo TIMESTAMP,
importe_banco NUMERIC(18,6) DEFAULT 0,
importe_sistema NUMERIC(18,6) DEFAULT 0,
movimientos TEXT,
referencia_banco TEXT,
repositorio_id INTEGER,
tipo_grupo TEXT,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS tes_credenciales_terminal (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT FALSE,
proveedor TEXT,
token TEXT,
webhook_url TEXT
);
CREATE TABLE IF NOT EXISTS tes_cuentas_contables (
id SERIAL PRIMARY KEY,
acepta_movimientos BOOLEAN DEFAULT FALSE,
activo BOOLEAN DEFAULT TRUE,
codigo TEXT,
codigo_agrupador_sat TEXT,
etiqueta TEXT,
naturaleza TEXT,
nombre TEXT,
parent_id INTEGER,
tipo_cuenta TEXT
);
CREATE TABLE IF NOT EXISTS tes_empresas (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
celular TEXT,
ciudad TEXT,
codigo CITEXT,
codigo_postal TEXT,
correo TEXT,
corte_secciones_ocultas varchar(200) DEFAULT 'AUTORIZACIONES',
csd_cargado_fecha TIMESTAMP,
direccion TEXT,
estado TEXT,
exigir_insumo_para_producir boolean DEFAULT TRUE,
limite_diferencia_caja NUMERIC(18,6) DEFAULT 0,
logo BYTEA,
nombre TEXT,
nombre_fiscal varchar(254),
pagina_web TEXT,
permite_vender_sin_existencia boolean DEFAULT false,
regimen_fiscal TEXT,
representante_legal TEXT,
rfc CITEXT,
telefono TEXT,
telefono2 TEXT,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP
);
CREATE TABLE IF NOT EXISTS tes_empresas_impuestos (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
empresa_id INTEGER,
nombre TEXT,
slot INTEGER DEFAULT 0
);
CREATE TABLE IF NOT EXISTS tes_movimientos_tesoreria (
id SERIAL PRIMARY KEY,
caja_sesion_id INTEGER,
concepto TEXT,
conciliacion_id INTEGER,
conciliado BOOLEAN DEFAULT FALSE,
dia INTEGER,
documento_id INTEGER,
fecha TIMESTAMP,
fecha_conciliacion TIMESTAMP,
importe NUMERIC(18,6) DEFAULT 0,
naturaleza TEXT,
repositorio_contraparte_id INTEGER,
repositorio_id INTEGER,
reversa_de_uid TEXT,
tipo_movimiento TEXT,
uid TEXT,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS tes_polizas (
id SERIAL PRIMARY KEY,
concepto TEXT,
estatus TEXT,
fecha TIMESTAMP,
origen_id INTEGER,
origen_modulo TEXT,
origen_tipo TEXT,
tipo TEXT,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS tes_polizas_detalle (
id SERIAL PRIMARY KEY,
abono NUMERIC(18,6) DEFAULT 0,
cargo NUMERIC(18,6) DEFAULT 0,
concepto TEXT,
cuenta_contable_id INTEGER,
poliza_id INTEGER
);
CREATE TABLE IF NOT EXISTS tes_repositorio_comisiones (
id SERIAL PRIMARY KEY,
comision_fija NUMERIC(18,6) DEFAULT 0,
comision_iva_tasa NUMERIC(18,6) DEFAULT 0,
comision_porcentaje NUMERIC(18,6) DEFAULT 0,
forma_pago_id INTEGER,
repositorio_id INTEGER
);
CREATE TABLE IF NOT EXISTS tes_repositorios_financieros (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
banco_id INTEGER,
clabe TEXT,
codigo TEXT,
cuenta_contable_id INTEGER,
empresa_id INTEGER,
entrega_a_proveedor_id int,
entrega_a_repositorio_id INTEGER,
etiqueta TEXT,
faltante_recepcion_a_nomina boolean DEFAULT FALSE,
moneda_id INTEGER,
nombre TEXT,
numero_cuenta TEXT,
recibe_con_validacion boolean DEFAULT TRUE,
responsable_usuario_id INTEGER,
saldo_actual NUMERIC(18,6) DEFAULT 0,
solo_responsable_saca boolean DEFAULT FALSE,
sucursal_id INTEGER,
tipo TEXT
);
CREATE TABLE IF NOT EXISTS tes_sucursales (
id SERIAL PRIMARY KEY
);
CREATE TABLE IF NOT EXISTS tmp_vi (
id SERIAL PRIMARY KEY,
alt TEXT,
costo NUMERIC(18,6) DEFAULT 0,
det TEXT,
fa TEXT,
mc TEXT,
nuevo TEXT,
relabel BOOLEAN DEFAULT FALSE
);
CREATE TABLE IF NOT EXISTS tur_botones (
id SERIAL PRIMARY KEY,
accion TEXT,
activo BOOLEAN DEFAULT TRUE,
codigo TEXT,
nombre TEXT,
puesto_id INTEGER,
servicio_id INTEGER,
sucursal_id INTEGER,
ultimo_uso TIMESTAMP
);
CREATE TABLE IF NOT EXISTS tur_contadores (
id SERIAL PRIMARY KEY,
fecha DATE,
servicio_id INTEGER,
sucursal_id INTEGER,
ultimo INTEGER
);
CREATE TABLE IF NOT EXISTS tur_publicidad (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
archivo TEXT,
orden INTEGER DEFAULT 0,
segundos INTEGER DEFAULT 0,
sucursal_id INTEGER,
tipo TEXT,
titulo TEXT
);
CREATE TABLE IF NOT EXISTS tur_puestos (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
nombre TEXT,
servicios TEXT,
sucursal_id INTEGER,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS tur_servicios (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
nombre TEXT,
prefijo TEXT,
prioridad INTEGER DEFAULT 0,
sucursal_id INTEGER,
tipo TEXT
);
CREATE TABLE IF NOT EXISTS tur_turnos (
id SERIAL PRIMARY KEY,
codigo TEXT,
creado TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
estado TEXT,
fecha DATE,
fin TIMESTAMP,
inicio TIMESTAMP,
llamado TIMESTAMP,
mins TEXT,
motivo TEXT,
nota TEXT,
numero INTEGER,
origen TEXT,
puesto_id INTEGER,
servicio_id INTEGER,
sucursal_id INTEGER
);
CREATE TABLE IF NOT EXISTS ven_caja_arqueos (
id SERIAL PRIMARY KEY,
a_ciegas BOOLEAN DEFAULT FALSE,
arqueos NUMERIC(18,6) DEFAULT 0,
caja_id INTEGER,
caja_sesion_id INTEGER,
diferencia NUMERIC(18,6) DEFAULT 0,
efectivo_contado NUMERIC(18,6) DEFAULT 0,
efectivo_esperado NUMERIC(18,6) DEFAULT 0,
faltante_arqueos NUMERIC(18,6) DEFAULT 0,
fecha TIMESTAMP,
ip_local TEXT,
maquina TEXT,
observaciones TEXT,
peor_arqueo NUMERIC(18,6) DEFAULT 0,
sobrante_arqueos NUMERIC(18,6) DEFAULT 0,
sucursal_id INTEGER,
ultimo_arqueo TEXT,
usuario_autorizo_id INTEGER,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS ven_caja_arqueos_denominaciones (
id SERIAL PRIMARY KEY,
caja_arqueo_id INTEGER,
cantidad NUMERIC(18,6) DEFAULT 0,
denominacion TEXT,
subtotal NUMERIC(18,6) DEFAULT 0,
tipo TEXT
);
CREATE TABLE IF NOT EXISTS ven_caja_movimientos (
id SERIAL PRIMARY KEY,
caja_sesion_id INTEGER,
cancelado_en timestamp,
cancelado_por_usuario_id int,
concepto TEXT,
concepto_gasto_id INT,
documento_id INTEGER,
empleado_id int,
estatus varchar(12) DEFAULT 'VIGENTE',
fecha TIMESTAMP,
importe NUMERIC(18,6) DEFAULT 0,
motivo_cancelacion varchar(200),
movimiento_cancelado_id bigint,
naturaleza TEXT,
proyecto_id int,
recibe_nombre varchar(120),
tipo_movimiento TEXT,
usuario_autorizo_id INT,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS ven_caja_sesiones (
id SERIAL PRIMARY KEY,
apertura_automatica boolean DEFAULT FALSE,
auditado_por_usuario_id int,
caja_id INTEGER,
candado_turno BOOLEAN DEFAULT FALSE,
cierre_automatico boolean DEFAULT FALSE,
diferencia NUMERIC(18,6) DEFAULT 0,
diferencia_auditada numeric(18,4),
documento_apertura_id INTEGER,
documento_cierre_id INTEGER,
efectivo_auditado numeric(18,4),
efectivo_contado NUMERIC(18,6) DEFAULT 0,
efectivo_esperado NUMERIC(18,6) DEFAULT 0,
estatus TEXT,
fecha_apertura TIMESTAMP,
fecha_auditoria timestamp,
fecha_cierre TIMESTAMP,
fondo_inicial NUMERIC(18,6) DEFAULT 0,
ip_local TEXT,
maquina TEXT,
observaciones_auditoria text,
observaciones_cierre TEXT,
reabierta_en TIMESTAMP,
reabierta_motivo TEXT,
reabierta_mov_id INTEGER,
reabierta_por_usuario_id INTEGER,
sucursal_id INTEGER,
terminal_id varchar(64),
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
usuario_apertura_id INTEGER,
usuario_cierre_id INTEGER
);
CREATE TABLE IF NOT EXISTS ven_caja_sesiones_denominaciones (
id SERIAL PRIMARY KEY,
caja_sesion_id INTEGER,
cantidad NUMERIC(18,6) DEFAULT 0,
denominacion TEXT,
subtotal NUMERIC(18,6) DEFAULT 0,
tipo TEXT
);
CREATE TABLE IF NOT EXISTS ven_cobros_terminal (
id SERIAL PRIMARY KEY,
actualizado_en TIMESTAMP,
autorizacion TEXT,
caja_sesion_id BIGINT,
documento_id BIGINT,
estado TEXT DEFAULT 'PENDIENTE',
fecha TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
importe NUMERIC(18,2) DEFAULT 0,
mensaje TEXT,
propina NUMERIC(18,2) DEFAULT 0,
proveedor TEXT,
referencia TEXT,
solicitud_id TEXT,
terminal_id INTEGER,
usuario_id INTEGER
);
CREATE TABLE IF NOT EXISTS ven_documentos (
id SERIAL PRIMARY KEY,
almacen_id INTEGER,
aparta BOOLEAN DEFAULT FALSE,
autorizado BOOLEAN DEFAULT FALSE,
beneficiario varchar(150),
caja_sesion_id INTEGER,
cfdi_error_fecha timestamp,
cfdi_estatus TEXT,
cfdi_facturama_id TEXT,
cfdi_fecha_timbrado TIMESTAMP,
cfdi_forma_pago TEXT,
cfdi_intentos int DEFAULT 0,
cfdi_metodo_pago TEXT,
cfdi_pdf TEXT,
cfdi_ultimo_error text,
cfdi_uuid TEXT,
cfdi_xml TEXT,
cliente_id INTEGER,
concepto_gasto_id INT,
conversion_venta_origen_id BIGINT,
created_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
descuento_total NUMERIC(18,6) DEFAULT 0,
direccion_entrega VARCHAR(255),
documento_referencia_id INTEGER,
enlace_origen_documento_id INTEGER,
enlace_origen_esquema TEXT,
enlace_origen_folio TEXT,
envia_domicilio boolean DEFAULT false,
estatus TEXT,
fecha TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
fecha_envio DATE,
fecha_vencimiento DATE,
flete_importe NUMERIC(18,6) DEFAULT 0,
folio INTEGER,
forma_devolucion TEXT,
impuesto_total NUMERIC(18,6) DEFAULT 0,
indirectos_importe NUMERIC(18,6) DEFAULT 0,
intento_id TEXT,
maniobras_importe NUMERIC(18,6) DEFAULT 0,
moneda_id INTEGER,
motivo_incidencia TEXT,
nota_ticket varchar(300),
observaciones TEXT,
orden_remota_uid TEXT,
peso_total DECIMAL(18,4) DEFAULT 0.0000,
proveedor_id INTEGER,
proyecto_id int,
redondeo NUMERIC(18,6) DEFAULT 0,
retencion_incluida_en_total BOOLEAN DEFAULT FALSE,
retencion_total NUMERIC(18,6) DEFAULT 0,
saldo NUMERIC(18,6) DEFAULT 0,
serie VARCHAR(20) DEFAULT '',
sin_afectar_repositorios boolean DEFAULT false,
subtotal NUMERIC(18,6) DEFAULT 0,
sucursal_id INTEGER,
surtidor_id int,
sustituido_por_id INTEGER,
sustituye_a_id INTEGER,
tipo_cambio NUMERIC(18,6) DEFAULT 0,
tipo_documento_id INTEGER,
total NUMERIC(18,6) DEFAULT 0,
traspaso_rama citext,
uid TEXT,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
uso_cfdi TEXT,
usuario_id INTEGER,
vale_importe NUMERIC(18,6) DEFAULT 0,
vale_vence TIMESTAMP,
veces_impreso INTEGER DEFAULT 0
);
CREATE TABLE IF NOT EXISTS ven_documentos_detalle (
id SERIAL PRIMARY KEY,
almacen_id INTEGER,
antes TEXT,
articulo_id INTEGER,
cantidad NUMERIC(18,6) DEFAULT 0,
cantidad_devuelta DECIMAL(18,6) DEFAULT 0.000000,
cantidad_equivalente_real DECIMAL(18,6),
cantidad_referenciada DECIMAL(18,6) DEFAULT 0.000000,
codigo_articulo TEXT,
costo NUMERIC(18,6) DEFAULT 0,
costo_unitario NUMERIC(18,6) DEFAULT 0,
descripcion_articulo TEXT,
descuento_importe NUMERIC(18,6) DEFAULT 0,
descuento_pct NUMERIC(18,6) DEFAULT 0,
detalle_referencia_id INTEGER,
disponible TEXT,
documento_id INTEGER,
factor_conversion DECIMAL(18,6),
importe_neto NUMERIC(18,6) DEFAULT 0,
impuesto TEXT,
impuesto2_id INTEGER,
impuesto2_importe NUMERIC(18,6) DEFAULT 0,
impuesto2_tasa NUMERIC(18,6) DEFAULT 0,
impuesto3_id INTEGER,
impuesto3_importe NUMERIC(18,6) DEFAULT 0,
impuesto3_tasa NUMERIC(18,6) DEFAULT 0,
impuesto4_id INTEGER,
impuesto4_importe NUMERIC(18,6) DEFAULT 0,
impuesto4_tasa NUMERIC(18,6) DEFAULT 0,
impuesto5_id INTEGER,
impuesto5_importe NUMERIC(18,6) DEFAULT 0,
impuesto5_tasa NUMERIC(18,6) DEFAULT 0,
impuesto_id INTEGER,
impuesto_importe NUMERIC(18,6) DEFAULT 0,
impuesto_tasa NUMERIC(18,6) DEFAULT 0,
kit_articulo_id INT,
kit_grupo INT,
observaciones text,
precio_lista_base NUMERIC(18,6) DEFAULT 0,
precio_origen varchar(20),
precio_unitario NUMERIC(18,6) DEFAULT 0,
promocion_id INT,
promocion_tomado NUMERIC(18,6) DEFAULT 0,
redondeo NUMERIC(18,6) DEFAULT 0,
renglon INTEGER DEFAULT 0,
total_linea NUMERIC(18,6) DEFAULT 0,
uid TEXT,
unidad_id INTEGER
);
CREATE TABLE IF NOT EXISTS ven_documentos_detalle_auxiliar (
id SERIAL PRIMARY KEY,
cantidad NUMERIC(18,6) DEFAULT 0,
color TEXT,
documento_detalle_id INTEGER,
lote TEXT,
modelo TEXT,
pedimento TEXT,
serie TEXT,
talla TEXT,
ubicacion TEXT
);
CREATE TABLE IF NOT EXISTS ven_documentos_folios (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
caja_id INTEGER,
serie VARCHAR(20) DEFAULT '',
sucursal_id INTEGER,
tipo_documento_id INTEGER,
ultimo_folio INTEGER DEFAULT 0
);
CREATE TABLE IF NOT EXISTS ven_documentos_fotos (
id SERIAL PRIMARY KEY,
caja_id INTEGER,
camara TEXT,
canal TEXT,
days TEXT,
detalle TEXT,
documento_id INTEGER,
estado TEXT,
grabador_id INTEGER,
jpg TEXT,
tomada_en TIMESTAMP
);
CREATE TABLE IF NOT EXISTS ven_documentos_global_detalle (
id SERIAL PRIMARY KEY,
documento_global_id INTEGER,
documento_id INTEGER
);
CREATE TABLE IF NOT EXISTS ven_documentos_pagos (
id SERIAL PRIMARY KEY,
banco TEXT,
banco_id INTEGER,
comision_importe NUMERIC(18,6) DEFAULT 0,
comision_iva NUMERIC(18,6) DEFAULT 0,
documento_id INTEGER,
documento_vale_id INTEGER,
forma_pago_id INTEGER,
importe NUMERIC(18,6) DEFAULT 0,
recibido numeric(18,4) DEFAULT 0,
referencia TEXT,
repositorio_id INTEGER,
terminal TEXT,
terminal_id int
);
CREATE TABLE IF NOT EXISTS ven_factura_ticket_partes (
id SERIAL PRIMARY KEY,
cantidad NUMERIC(18,6) DEFAULT 0,
descuento_importe NUMERIC(18,6) DEFAULT 0,
detalle_id INTEGER,
factura_id INTEGER,
importe_neto NUMERIC(18,6) DEFAULT 0,
impuesto2_importe NUMERIC(18,6) DEFAULT 0,
impuesto3_importe NUMERIC(18,6) DEFAULT 0,
impuesto4_importe NUMERIC(18,6) DEFAULT 0,
impuesto5_importe NUMERIC(18,6) DEFAULT 0,
impuesto_importe NUMERIC(18,6) DEFAULT 0,
ticket_id INTEGER,
total_linea NUMERIC(18,6) DEFAULT 0
);
CREATE TABLE IF NOT EXISTS ven_mas_vendidos (
id SERIAL PRIMARY KEY,
almacen_id INTEGER,
articulo_id INTEGER,
calculado_en TIMESTAMP,
cantidad NUMERIC(18,6) DEFAULT 0,
hours TEXT,
origen varchar(12) DEFAULT 'LOCAL',
posicion INTEGER DEFAULT 0,
ultima_venta TIMESTAMP,
veces INTEGER
);
CREATE TABLE IF NOT EXISTS ven_promociones (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
acumulable TEXT,
base_condicion TEXT,
cliente_id INTEGER,
codigo TEXT,
dias_semana INTEGER DEFAULT 0,
empresa_id INTEGER,
hora_desde TIME,
hora_hasta TIME,
lista_precio_id INTEGER,
max_aplicaciones_ticket TEXT,
nombre TEXT,
prioridad INTEGER DEFAULT 0,
sucursal_id INTEGER,
tope_usos TEXT,
updated_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP,
usos TEXT,
vigencia_indefinida BOOLEAN DEFAULT FALSE,
vigente_desde DATE,
vigente_hasta DATE
);
CREATE TABLE IF NOT EXISTS ven_promociones_condicion (
id SERIAL PRIMARY KEY,
alcance TEXT,
articulo_id INTEGER,
cantidad_minima NUMERIC(18,6) DEFAULT 0,
importe_minimo NUMERIC(18,6) DEFAULT 0,
linea_id INTEGER,
marca_id INTEGER,
promocion_id INTEGER,
renglon INTEGER DEFAULT 0
);
CREATE TABLE IF NOT EXISTS ven_promociones_premio (
id SERIAL PRIMARY KEY,
articulo_id INTEGER,
cantidad NUMERIC(18,6) DEFAULT 0,
promocion_id INTEGER,
renglon INTEGER DEFAULT 0,
sale_de_lo_llevado BOOLEAN DEFAULT FALSE,
tipo_premio TEXT,
valor NUMERIC(18,6) DEFAULT 0
);
CREATE TABLE IF NOT EXISTS ven_tipos_documento (
id SERIAL PRIMARY KEY,
activo BOOLEAN DEFAULT TRUE,
afecta_apartados BOOLEAN DEFAULT FALSE,
afecta_caja BOOLEAN DEFAULT FALSE,
afecta_contabilidad BOOLEAN DEFAULT FALSE,
afecta_cxc_cxp BOOLEAN DEFAULT FALSE,
afecta_inventario BOOLEAN DEFAULT FALSE,
codigo CITEXT,
etiqueta TEXT,
genero TEXT,
modulo_codigo TEXT,
naturaleza TEXT,
nombre TEXT,
orden_proceso INTEGER DEFAULT 0,
proceso_negocio CITEXT,
requiere_autorizacion BOOLEAN DEFAULT FALSE,
requiere_confirmacion_para_referenciar BOOLEAN DEFAULT FALSE,
requiere_documento_referencia BOOLEAN DEFAULT FALSE,
tipo_relacion_sat VARCHAR(2)
);
CREATE TABLE IF NOT EXISTS vid_estado_canales (
id SERIAL PRIMARY KEY,
canal TEXT,
conectado TEXT,
grabador_id INTEGER,
grabando BOOLEAN DEFAULT FALSE,
nombre TEXT,
revisado_en TIMESTAMP,
ultima_grabacion TIMESTAMP
);
CREATE UNIQUE INDEX IF NOT EXISTS ux_agr_configuracion_1 ON agr_configuracion (empresa_id);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_almacenes_1 ON cat_almacenes (codigo);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_articulo_codigos_barras_1 ON cat_articulo_codigos_barras (codigo_barras);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_articulo_kit_detalle_1 ON cat_articulo_kit_detalle (kit_articulo_id, componente_articulo_id);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_articulo_precios_1 ON cat_articulo_precios (articulo_id, lista_precio_id);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_articulo_precios_sucursal_1 ON cat_articulo_precios_sucursal (articulo_id, sucursal_id, lista_precio_id);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_articulo_proveedores_1 ON cat_articulo_proveedores (articulo_id, proveedor_id);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_articulos_1 ON cat_articulos (empresa_id, codigo);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_articulos_conversion_1 ON cat_articulos_conversion (consumidor_articulo_id, fuente_articulo_id);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_bancos_1 ON cat_bancos (nombre);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_catalogo_cp_1 ON cat_catalogo_cp (codigo_postal, colonia);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_clientes_1 ON cat_clientes (empresa_id, codigo);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_conceptos_gasto_1 ON cat_conceptos_gasto (codigo);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_existencias_articulo_1 ON cat_existencias_articulo (articulo_id, almacen_id);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_formas_pago_1 ON cat_formas_pago (empresa_id, codigo);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_impuestos_1 ON cat_impuestos (empresa_id, codigo);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_lineas_articulo_1 ON cat_lineas_articulo (empresa_id, codigo);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_listas_precios_1 ON cat_listas_precios (empresa_id, codigo);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_sat_clave_prod_serv_1 ON cat_sat_clave_prod_serv (clave);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_sat_clave_unidad_1 ON cat_sat_clave_unidad (clave);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_sat_clave_unidad_peso_1 ON cat_sat_clave_unidad_peso (clave);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_sat_codigo_postal_1 ON cat_sat_codigo_postal (codigo_postal);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_sat_config_vehicular_1 ON cat_sat_config_vehicular (clave);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_sat_embalaje_1 ON cat_sat_embalaje (clave);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_sat_estado_1 ON cat_sat_estado (clave);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_sat_figura_transporte_1 ON cat_sat_figura_transporte (clave);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_sat_forma_pago_1 ON cat_sat_forma_pago (clave);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_sat_localidad_1 ON cat_sat_localidad (estado, clave);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_sat_material_peligroso_1 ON cat_sat_material_peligroso (clave);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_sat_municipio_1 ON cat_sat_municipio (estado, clave);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_sat_objeto_impuesto_1 ON cat_sat_objeto_impuesto (clave);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_sat_pais_1 ON cat_sat_pais (clave);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_sat_regimen_fiscal_1 ON cat_sat_regimen_fiscal (clave);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_sat_subtipo_remolque_1 ON cat_sat_subtipo_remolque (clave);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_sat_tipo_permiso_1 ON cat_sat_tipo_permiso (clave);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_sat_uso_cfdi_1 ON cat_sat_uso_cfdi (clave);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_tipos_producto_1 ON cat_tipos_producto (empresa_id, codigo);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_unidades_medida_1 ON cat_unidades_medida (empresa_id, codigo);
CREATE UNIQUE INDEX IF NOT EXISTS ux_cat_vendedores_1 ON cat_vendedores (empresa_id, codigo);
CREATE UNIQUE INDEX IF NOT EXISTS ux_chk_adms_dispositivos_1 ON chk_adms_dispositivos (sn);
CREATE UNIQUE INDEX IF NOT EXISTS ux_chk_aperturas_diarias_1 ON chk_aperturas_diarias (sucursal_id, fecha);
CREATE UNIQUE INDEX IF NOT EXISTS ux_chk_checadas_adms_1 ON chk_checadas_adms (sn, pin, fecha_hora);
CREATE UNIQUE INDEX IF NOT EXISTS ux_fin_promesas_pago_1 ON fin_promesas_pago (documento_id);
CREATE UNIQUE INDEX IF NOT EXISTS ux_fis_cfdi_descargados_1 ON fis_cfdi_descargados (empresa_id, uuid);
CREATE UNIQUE INDEX IF NOT EXISTS ux_fis_efirma_1 ON fis_efirma (empresa_id, rfc);
CREATE UNIQUE INDEX IF NOT EXISTS ux_fis_timbres_cache_1 ON fis_timbres_cache (rfc);
CREATE UNIQUE INDEX IF NOT EXISTS ux_inv_existencia_auxiliar_1 ON inv_existencia_auxiliar (articulo_id, almacen_id, serie, lote, pedimento, ubicacion, talla, modelo, color);
CREATE UNIQUE INDEX IF NOT EXISTS ux_kep_configuracion_1 ON kep_configuracion (nombre);
CREATE UNIQUE INDEX IF NOT EXISTS ux_kep_tipos_documento_1 ON kep_tipos_documento (codigo);
CREATE UNIQUE INDEX IF NOT EXISTS ux_log_articulo_mercancia_cp_1 ON log_articulo_mercancia_cp (articulo_clave);
CREATE UNIQUE INDEX IF NOT EXISTS ux_log_estatus_orden_taller_1 ON log_estatus_orden_taller (codigo);
CREATE UNIQUE INDEX IF NOT EXISTS ux_log_mercancias_cp_1 ON log_mercancias_cp (clave_sat, descripcion);
CREATE UNIQUE INDEX IF NOT EXISTS ux_log_receptores_cp_1 ON log_receptores_cp (rfc);
CREATE UNIQUE INDEX IF NOT EXISTS ux_log_remolques_1 ON log_remolques (placa);
CREATE UNIQUE INDEX IF NOT EXISTS ux_log_rutas_cp_1 ON log_rutas_cp (origen_id, destino_id);
CREATE UNIQUE INDEX IF NOT EXISTS ux_log_ubicaciones_cp_1 ON log_ubicaciones_cp (rfc, codigo_postal);
CREATE UNIQUE INDEX IF NOT EXISTS ux_log_vehiculos_1 ON log_vehiculos (placa);
CREATE UNIQUE INDEX IF NOT EXISTS ux_maq_precios_1 ON maq_precios (maquilador_id, articulo_id, presentacion);
CREATE UNIQUE INDEX IF NOT EXISTS ux_nom_dias_festivos_1 ON nom_dias_festivos (fecha);
CREATE UNIQUE INDEX IF NOT EXISTS ux_nom_empleado_conceptos_1 ON nom_empleado_conceptos (empleado_id, concepto_id);
CREATE UNIQUE INDEX IF NOT EXISTS ux_nom_fiscal_emisor_sucursal_1 ON nom_fiscal_emisor_sucursal (sucursal_id);
CREATE UNIQUE INDEX IF NOT EXISTS ux_nom_fiscal_empleados_1 ON nom_fiscal_empleados (empleado_id);
CREATE UNIQUE INDEX IF NOT EXISTS ux_nom_fiscal_exencion_consumo_1 ON nom_fiscal_exencion_consumo (timbre_id, clave_sat);
CREATE UNIQUE INDEX IF NOT EXISTS ux_nom_fiscal_salario_minimo_1 ON nom_fiscal_salario_minimo (vigente_desde);
CREATE UNIQUE INDEX IF NOT EXISTS ux_nom_fiscal_uma_valores_1 ON nom_fiscal_uma_valores (vigente_desde);
CREATE UNIQUE INDEX IF NOT EXISTS ux_nom_jefes_1 ON nom_jefes (empleado_id, sucursal_id);
CREATE UNIQUE INDEX IF NOT EXISTS ux_nom_prenomina_capturas_1 ON nom_prenomina_capturas (empleado_id, concepto_id, fecha_inicio, fecha_fin);
CREATE UNIQUE INDEX IF NOT EXISTS ux_nom_prenomina_justificaciones_1 ON nom_prenomina_justificaciones (empleado_id, fecha);
CREATE UNIQUE INDEX IF NOT EXISTS ux_nom_prenomina_prestamos_diferidos_1 ON nom_prenomina_prestamos_diferidos (empleado_id, periodo_id, fecha_inicio, fecha_fin);
CREATE UNIQUE INDEX IF NOT EXISTS ux_nom_prenominas_1 ON nom_prenominas (periodo_id, sucursal_id, fecha_inicio, fecha_fin);
CREATE UNIQUE INDEX IF NOT EXISTS ux_nom_sucursal_config_1 ON nom_sucursal_config (sucursal_id);
CREATE UNIQUE INDEX IF NOT EXISTS ux_nom_variables_1 ON nom_variables (nombre);
CREATE UNIQUE INDEX IF NOT EXISTS ux_rh_documento_tipos_1 ON rh_documento_tipos (clave);
CREATE UNIQUE INDEX IF NOT EXISTS ux_rh_incidencia_tipos_1 ON rh_incidencia_tipos (clave);
CREATE UNIQUE INDEX IF NOT EXISTS ux_rh_jornadas_1 ON rh_jornadas (empleado_id, fecha);
CREATE UNIQUE INDEX IF NOT EXISTS ux_rh_prestacion_esquemas_1 ON rh_prestacion_esquemas (clave);
CREATE UNIQUE INDEX IF NOT EXISTS ux_rh_puesto_documento_requisito_1 ON rh_puesto_documento_requisito (puesto_id, documento_tipo_id);
CREATE UNIQUE INDEX IF NOT EXISTS ux_rh_puesto_perfil_1 ON rh_puesto_perfil (puesto_id);
CREATE UNIQUE INDEX IF NOT EXISTS ux_rh_puesto_pregunta_1 ON rh_puesto_pregunta (puesto_id, pregunta_id);
CREATE UNIQUE INDEX IF NOT EXISTS ux_rh_puesto_skill_1 ON rh_puesto_skill (puesto_id, skill_id);
CREATE UNIQUE INDEX IF NOT EXISTS ux_rh_turno_detalle_1 ON rh_turno_detalle (turno_id, dia_semana);
CREATE UNIQUE INDEX IF NOT EXISTS ux_rh_vacacion_periodos_1 ON rh_vacacion_periodos (empleado_id, anio_servicio);
CREATE UNIQUE INDEX IF NOT EXISTS ux_rh_vacacion_tabla_1 ON rh_vacacion_tabla (prestacion_esquema_id, anio_servicio);
CREATE UNIQUE INDEX IF NOT EXISTS ux_sis_casillas_iniciales_1 ON sis_casillas_iniciales (clave);
CREATE UNIQUE INDEX IF NOT EXISTS ux_sis_conexiones_importacion_1 ON sis_conexiones_importacion (codigo);
CREATE UNIQUE INDEX IF NOT EXISTS ux_sis_fichas_autorizacion_1 ON sis_fichas_autorizacion (ficha);
CREATE UNIQUE INDEX IF NOT EXISTS ux_sis_formularios_1 ON sis_formularios (nombre_formulario);
CREATE UNIQUE INDEX IF NOT EXISTS ux_sis_hermanas_bandeja_1 ON sis_hermanas_bandeja (origen_esquema, origen_documento_id, clase);
CREATE UNIQUE INDEX IF NOT EXISTS ux_sis_intentos_operacion_1 ON sis_intentos_operacion (llave);
CREATE UNIQUE INDEX IF NOT EXISTS ux_sis_invitaciones_empresa_1 ON sis_invitaciones_empresa (months_offset);
CREATE UNIQUE INDEX IF NOT EXISTS ux_sis_migraciones_1 ON sis_migraciones (version);
CREATE UNIQUE INDEX IF NOT EXISTS ux_sis_perfil_permisos_1 ON sis_perfil_permisos (perfil_id, formulario_id);
CREATE UNIQUE INDEX IF NOT EXISTS ux_sis_permisos_1 ON sis_permisos (usuario_id, formulario_id);
CREATE UNIQUE INDEX IF NOT EXISTS ux_sis_solicitudes_autorizacion_1 ON sis_solicitudes_autorizacion (uid);
CREATE UNIQUE INDEX IF NOT EXISTS ux_sis_sucursales_1 ON sis_sucursales (empresa_id, codigo);
CREATE UNIQUE INDEX IF NOT EXISTS ux_sis_usuario_accesos_1 ON sis_usuario_accesos (usuario_id, escritorio);
CREATE UNIQUE INDEX IF NOT EXISTS ux_sis_usuario_sucursales_1 ON sis_usuario_sucursales (usuario_id, sucursal_id);
CREATE UNIQUE INDEX IF NOT EXISTS ux_sis_usuarios_2 ON sis_usuarios (usuario);
CREATE UNIQUE INDEX IF NOT EXISTS ux_sis_videos_1 ON sis_videos (clave);
CREATE UNIQUE INDEX IF NOT EXISTS ux_sync_binarios_1 ON sync_binarios (tabla, fila_id);
CREATE UNIQUE INDEX IF NOT EXISTS ux_sync_cuarentena_1 ON sync_cuarentena (sitio_id, huella);
CREATE UNIQUE INDEX IF NOT EXISTS ux_sync_inmediatos_1 ON sync_inmediatos (grupo);
CREATE UNIQUE INDEX IF NOT EXISTS ux_sync_marcas_1 ON sync_marcas (sitio_id, tabla, direccion);
CREATE UNIQUE INDEX IF NOT EXISTS ux_sync_push_pendientes_1 ON sync_push_pendientes (destino_sitio_id, tipo, uid_doc);
CREATE UNIQUE INDEX IF NOT EXISTS ux_sync_sitio_sucursales_1 ON sync_sitio_sucursales (sucursal_id);
CREATE UNIQUE INDEX IF NOT EXISTS ux_sync_sitios_1 ON sync_sitios (codigo);
CREATE UNIQUE INDEX IF NOT EXISTS ux_tes_cuentas_contables_1 ON tes_cuentas_contables (codigo);
CREATE UNIQUE INDEX IF NOT EXISTS ux_tes_empresas_impuestos_1 ON tes_empresas_impuestos (empresa_id, slot);
CREATE UNIQUE INDEX IF NOT EXISTS ux_tes_repositorio_comisiones_1 ON tes_repositorio_comisiones (repositorio_id, forma_pago_id);
CREATE UNIQUE INDEX IF NOT EXISTS ux_tur_contadores_1 ON tur_contadores (sucursal_id, servicio_id, fecha);
CREATE UNIQUE INDEX IF NOT EXISTS ux_tur_servicios_1 ON tur_servicios (sucursal_id, prefijo);
CREATE UNIQUE INDEX IF NOT EXISTS ux_ven_mas_vendidos_1 ON ven_mas_vendidos (almacen_id, articulo_id);
CREATE UNIQUE INDEX IF NOT EXISTS ux_ven_promociones_1 ON ven_promociones (empresa_id, codigo);
CREATE UNIQUE INDEX IF NOT EXISTS ux_ven_tipos_documento_1 ON ven_tipos_documento (codigo);
CREATE UNIQUE INDEX IF NOT EXISTS ux_vid_estado_canales_1 ON vid_estado_canales (grabador_id, canal);
CREATE OR REPLACE FUNCTION sin_acentos(texto text) RETURNS text LANGUAGE sql STABLE AS $$ SELECT public.unaccent(texto) $$;
CREATE OR REPLACE FUNCTION agr_kilos(peso numeric, unidad text) RETURNS numeric LANGUAGE sql IMMUTABLE AS $$ SELECT CASE WHEN upper(trim(COALESCE(unidad,''))) IN ('KILOS','KG') THEN round(peso, 2) ELSE round(peso * 0.45359237, 2) END $$;
CREATE OR REPLACE FUNCTION agr_libras(peso numeric, unidad text) RETURNS numeric LANGUAGE sql IMMUTABLE AS $$ SELECT CASE WHEN upper(trim(COALESCE(unidad,''))) IN ('KILOS','KG') THEN round(peso / 0.45359237, 2) ELSE round(peso, 2) END $$;
CREATE UNIQUE INDEX IF NOT EXISTS uq_documentos_intento ON ven_documentos (intento_id);
CREATE UNIQUE INDEX IF NOT EXISTS uq_marbete_conteo_partida ON inv_marbetes_conteos (marbete_id, numero_conteo, partida);
CREATE INDEX IF NOT EXISTS ix_documentos_aplicaciones_fecha ON cxp_documentos_aplicaciones (fecha);
CREATE INDEX IF NOT EXISTS ix_caja_movimientos_fecha ON ven_caja_movimientos (fecha);
CREATE INDEX IF NOT EXISTS fk_clientes_vendedor ON cat_clientes (vendedor_id);
CREATE TABLE IF NOT EXISTS fin_pagos_programados (
id int GENERATED BY DEFAULT AS IDENTITY PRIMARY KEY, sucursal_id int NOT NULL, concepto varchar(120) NOT NULL, origen varchar(12) NOT NULL DEFAULT 'PROGRAMADO',
proveedor_id int DEFAULT NULL, monto_aproximado numeric(18,2) NOT NULL, frecuencia varchar(10) NOT NULL, dia_semana int DEFAULT NULL, dia_mes int DEFAULT NULL,
fecha_unica date DEFAULT NULL, concepto_gasto_id int DEFAULT NULL, junta_en_caja boolean NOT NULL DEFAULT TRUE, activo boolean NOT NULL DEFAULT TRUE,
usuario_id int NOT NULL DEFAULT 0, created_at timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP, updated_at timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP
);
CREATE TABLE IF NOT EXISTS sis_enlaces_empresa (
id int GENERATED BY DEFAULT AS IDENTITY PRIMARY KEY, uid uuid NOT NULL DEFAULT gen_random_uuid(), nombre varchar(120) NOT NULL DEFAULT '',
empresa_origen_id int NOT NULL, tipo_documento_origen_id int NOT NULL, contraparte_origen_id int DEFAULT NULL, empresa_destino_id int NOT NULL,
tipo_documento_destino_id int NOT NULL, contraparte_destino_id int NOT NULL, modo varchar(10) NOT NULL DEFAULT 'BORRADOR', almacen_destino_id int DEFAULT NULL,
observaciones varchar(255) DEFAULT NULL, activo boolean NOT NULL DEFAULT TRUE, esquema_destino varchar(63) DEFAULT NULL, destino_por_confirmar boolean NOT NULL DEFAULT FALSE,
created_at timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP, updated_at timestamp DEFAULT NULL,
CONSTRAINT ck_enlaces_empresa_modo CHECK (modo IN ('BORRADOR', 'APLICADO', 'AVISO')),
CONSTRAINT uq_enlaces_origen UNIQUE (empresa_origen_id, tipo_documento_origen_id, contraparte_origen_id)
);
CREATE TABLE IF NOT EXISTS sis_enlaces_pendientes (
id bigint GENERATED BY DEFAULT AS IDENTITY PRIMARY KEY, uid uuid NOT NULL DEFAULT gen_random_uuid(), enlace_id int NOT NULL, documento_origen_id bigint NOT NULL,
documento_destino_id bigint DEFAULT NULL, bandeja_destino_id bigint DEFAULT NULL, estado varchar(12) NOT NULL DEFAULT 'PENDIENTE', mensaje varchar(500) DEFAULT NULL,
renglones_sin_resolver int NOT NULL DEFAULT 0, usuario_procesa_id int DEFAULT NULL, procesado_en timestamp DEFAULT NULL, created_at timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP,
CONSTRAINT ck_enlaces_pendientes_estado CHECK (estado IN ('PENDIENTE', 'GENERADO', 'ERROR', 'DESCARTADO')),
CONSTRAINT uq_enlaces_pendientes_origen UNIQUE (enlace_id, documento_origen_id)
);
