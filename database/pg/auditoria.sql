-- Capa de auditoria de TELTAREL escrita a partir del SQL del propio codigo (AuditoriaCatalogosPos, AuditoriaDineroPos, AuditoriaProductos).
CREATE TABLE IF NOT EXISTS sis_auditoria_catalogos (id BIGSERIAL PRIMARY KEY, fecha TIMESTAMP NOT NULL DEFAULT LOCALTIMESTAMP, tabla TEXT, registro_id TEXT, referencia TEXT, campo TEXT, valor_anterior TEXT, valor_nuevo TEXT, operacion TEXT, origen TEXT, usuario_id INTEGER, empresa_id INTEGER, db_usuario TEXT, db_login TEXT, host_cliente TEXT, so_usuario TEXT, programa TEXT, pid_cliente INTEGER, conexion_id TEXT);
CREATE TABLE IF NOT EXISTS sis_auditoria_dinero (id BIGSERIAL PRIMARY KEY, fecha TIMESTAMP NOT NULL DEFAULT LOCALTIMESTAMP, tabla TEXT, registro_id TEXT, referencia TEXT, campo TEXT, valor_anterior NUMERIC, valor_nuevo NUMERIC, operacion TEXT, origen TEXT, append_only BOOLEAN NOT NULL DEFAULT FALSE, usuario_id INTEGER, db_usuario TEXT, db_login TEXT, host_cliente TEXT, so_usuario TEXT, programa TEXT, pid_cliente INTEGER, conexion_id TEXT);
CREATE TABLE IF NOT EXISTS sis_auditoria_existencias (id BIGSERIAL PRIMARY KEY, fecha TIMESTAMP NOT NULL DEFAULT LOCALTIMESTAMP, articulo_id INTEGER, almacen_id INTEGER, operacion TEXT, origen TEXT, existencia_anterior NUMERIC, existencia_nueva NUMERIC, apartado_anterior NUMERIC, apartado_nuevo NUMERIC, usuario_id INTEGER, db_usuario TEXT, db_login TEXT, host_cliente TEXT, so_usuario TEXT, programa TEXT, pid_cliente INTEGER, conexion_id TEXT);
CREATE INDEX IF NOT EXISTS ix_auditoria_catalogos_fecha ON sis_auditoria_catalogos (fecha);
CREATE INDEX IF NOT EXISTS ix_auditoria_dinero_fecha ON sis_auditoria_dinero (fecha);
CREATE INDEX IF NOT EXISTS ix_auditoria_existencias_art ON sis_auditoria_existencias (articulo_id, almacen_id);

CREATE OR REPLACE FUNCTION fn_auditoria_origen() RETURNS text LANGUAGE sql STABLE AS $$
SELECT COALESCE(NULLIF(current_setting('teltarel.origen', true), ''),
       CASE WHEN COALESCE(current_setting('teltarel.usuario', true), '') <> '' THEN 'APLICACION'
            WHEN current_setting('application_name') ~* '^(psql|pgadmin|dbeaver|navicat|datagrip|heidisql)' THEN 'MANUAL'
            ELSE 'APLICACION' END) $$;

CREATE OR REPLACE FUNCTION fn_auditoria_usuario() RETURNS integer LANGUAGE sql STABLE AS $$
SELECT CASE WHEN COALESCE(current_setting('teltarel.usuario', true), '') ~ '^[0-9]+$' THEN current_setting('teltarel.usuario', true)::integer END $$;

CREATE OR REPLACE FUNCTION fn_auditoria_catalogo() RETURNS trigger LANGUAGE plpgsql AS $$
DECLARE
  v_old jsonb := CASE WHEN TG_OP <> 'INSERT' THEN to_jsonb(OLD) END;
  v_new jsonb := CASE WHEN TG_OP <> 'DELETE' THEN to_jsonb(NEW) END;
  r jsonb := COALESCE(v_new, v_old);
  k text;
BEGIN
  FOR k IN SELECT key FROM jsonb_each(r)
           WHERE TG_OP <> 'UPDATE' AND key = 'id'
              OR TG_OP = 'UPDATE' AND key NOT IN ('updated_at', 'created_at') AND (v_new -> key) IS DISTINCT FROM (v_old -> key) LOOP
    INSERT INTO sis_auditoria_catalogos (tabla, registro_id, referencia, campo, valor_anterior, valor_nuevo, operacion, origen, usuario_id, empresa_id,
                                         db_usuario, db_login, host_cliente, programa, pid_cliente, conexion_id)
    VALUES (TG_TABLE_NAME, r ->> 'id', COALESCE(r ->> 'codigo', r ->> 'usuario', r ->> 'nombre', r ->> 'descripcion'),
            CASE WHEN TG_OP = 'UPDATE' THEN k END,
            CASE WHEN TG_OP = 'UPDATE' THEN v_old ->> k WHEN TG_OP = 'DELETE' THEN v_old::text END,
            CASE WHEN TG_OP = 'UPDATE' THEN v_new ->> k WHEN TG_OP = 'INSERT' THEN v_new::text END,
            TG_OP, fn_auditoria_origen(), fn_auditoria_usuario(),
            CASE WHEN (r ->> 'empresa_id') ~ '^[0-9]+$' THEN (r ->> 'empresa_id')::integer END,
            session_user, current_user, inet_client_addr()::text, current_setting('application_name'), pg_backend_pid(), pg_backend_pid()::text);
  END LOOP;
  RETURN NULL;
END $$;

CREATE OR REPLACE FUNCTION fn_auditoria_dinero() RETURNS trigger LANGUAGE plpgsql AS $$
DECLARE
  v_old jsonb := CASE WHEN TG_OP <> 'INSERT' THEN to_jsonb(OLD) END;
  v_new jsonb := CASE WHEN TG_OP <> 'DELETE' THEN to_jsonb(NEW) END;
  r jsonb := COALESCE(v_new, v_old);
  libro boolean := TG_TABLE_NAME IN ('tes_movimientos_tesoreria', 'ven_caja_movimientos', 'cxc_movimientos', 'cxp_movimientos');
  k text;
BEGIN
  IF TG_OP = 'INSERT' AND fn_auditoria_origen() <> 'MANUAL' THEN RETURN NULL; END IF;
  FOR k IN SELECT key FROM jsonb_each(r)
           WHERE jsonb_typeof(r -> key) = 'number' AND key <> 'id' AND key NOT LIKE '%\_id' ESCAPE '\'
             AND (TG_OP <> 'UPDATE' OR (v_new -> key) IS DISTINCT FROM (v_old -> key)) LOOP
    INSERT INTO sis_auditoria_dinero (tabla, registro_id, referencia, campo, valor_anterior, valor_nuevo, operacion, origen, append_only, usuario_id,
                                      db_usuario, db_login, host_cliente, programa, pid_cliente, conexion_id)
    VALUES (TG_TABLE_NAME, r ->> 'id', COALESCE(r ->> 'codigo', r ->> 'folio', r ->> 'referencia'), k,
            (v_old ->> k)::numeric, (v_new ->> k)::numeric, TG_OP, fn_auditoria_origen(), libro AND TG_OP <> 'INSERT', fn_auditoria_usuario(),
            session_user, current_user, inet_client_addr()::text, current_setting('application_name'), pg_backend_pid(), pg_backend_pid()::text);
  END LOOP;
  RETURN NULL;
END $$;

CREATE OR REPLACE FUNCTION fn_auditoria_existencias() RETURNS trigger LANGUAGE plpgsql AS $$
BEGIN
  IF TG_OP = 'UPDATE' AND NEW.existencia IS NOT DISTINCT FROM OLD.existencia AND NEW.apartado IS NOT DISTINCT FROM OLD.apartado THEN RETURN NULL; END IF;
  INSERT INTO sis_auditoria_existencias (articulo_id, almacen_id, operacion, origen, existencia_anterior, existencia_nueva, apartado_anterior, apartado_nuevo, usuario_id,
                                         db_usuario, db_login, host_cliente, programa, pid_cliente, conexion_id)
  VALUES (CASE WHEN TG_OP = 'DELETE' THEN OLD.articulo_id ELSE NEW.articulo_id END, CASE WHEN TG_OP = 'DELETE' THEN OLD.almacen_id ELSE NEW.almacen_id END,
          TG_OP, fn_auditoria_origen(),
          CASE WHEN TG_OP <> 'INSERT' THEN OLD.existencia END, CASE WHEN TG_OP <> 'DELETE' THEN NEW.existencia END,
          CASE WHEN TG_OP <> 'INSERT' THEN OLD.apartado END, CASE WHEN TG_OP <> 'DELETE' THEN NEW.apartado END, fn_auditoria_usuario(),
          session_user, current_user, inet_client_addr()::text, current_setting('application_name'), pg_backend_pid(), pg_backend_pid()::text);
  RETURN NULL;
END $$;

DO $$
DECLARE t text;
BEGIN
  FOREACH t IN ARRAY ARRAY['cat_articulos', 'cat_articulo_precios', 'cat_articulo_precios_rango', 'cat_articulo_precios_sucursal', 'ven_promociones_premio',
                           'cat_clientes', 'cat_proveedores', 'cat_formas_pago', 'cat_impuestos', 'cat_listas_precios', 'cat_cajas',
                           'sis_usuarios', 'sis_sucursales', 'sis_empresa_configuracion'] LOOP
    IF to_regclass(t) IS NOT NULL AND (SELECT relnamespace FROM pg_class WHERE oid = to_regclass(t)) = current_schema()::regnamespace THEN
      EXECUTE format('DROP TRIGGER IF EXISTS tr_catalogo_auditoria ON %I', t);
      EXECUTE format('CREATE TRIGGER tr_catalogo_auditoria AFTER INSERT OR UPDATE OR DELETE ON %I FOR EACH ROW EXECUTE FUNCTION fn_auditoria_catalogo()', t);
    END IF;
  END LOOP;
  FOREACH t IN ARRAY ARRAY['tes_repositorios_financieros', 'ven_documentos', 'ven_caja_sesiones', 'tes_movimientos_tesoreria', 'ven_caja_movimientos',
                           'cxc_movimientos', 'cxp_movimientos', 'ven_caja_arqueos', 'tes_arqueos'] LOOP
    IF to_regclass(t) IS NOT NULL AND (SELECT relnamespace FROM pg_class WHERE oid = to_regclass(t)) = current_schema()::regnamespace THEN
      EXECUTE format('DROP TRIGGER IF EXISTS tr_dinero_auditoria ON %I', t);
      EXECUTE format('CREATE TRIGGER tr_dinero_auditoria AFTER INSERT OR UPDATE OR DELETE ON %I FOR EACH ROW EXECUTE FUNCTION fn_auditoria_dinero()', t);
    END IF;
  END LOOP;
  IF to_regclass('cat_existencias_articulo') IS NOT NULL THEN
    DROP TRIGGER IF EXISTS tr_existencias_auditoria ON cat_existencias_articulo;
    CREATE TRIGGER tr_existencias_auditoria AFTER INSERT OR UPDATE OR DELETE ON cat_existencias_articulo FOR EACH ROW EXECUTE FUNCTION fn_auditoria_existencias();
  END IF;
END $$;
