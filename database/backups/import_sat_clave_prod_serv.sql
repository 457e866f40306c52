INSERT INTO cat_sat_clave_prod_serv (clave, descripcion, incluye_iva, incluye_ieps, activo) VALUES ('01010101', 'No existe en el catálogo', false, false, true) ON CONFLICT (clave) DO NOTHING;
INSERT INTO cat_sat_clave_prod_serv (clave, descripcion, incluye_iva, incluye_ieps, activo) VALUES ('50202306', 'Refrescos', true, true, true) ON CONFLICT (clave) DO NOTHING;
INSERT INTO cat_sat_clave_prod_serv (clave, descripcion, incluye_iva, incluye_ieps, activo) VALUES ('50192100', 'Botanas', true, true, true) ON CONFLICT (clave) DO NOTHING;
INSERT INTO cat_sat_clave_prod_serv (clave, descripcion, incluye_iva, incluye_ieps, activo) VALUES ('78101802', 'Servicios transporte de carga por carretera (en camión) a nivel regional y nacional', true, false, true) ON CONFLICT (clave) DO NOTHING;
INSERT INTO cat_sat_clave_prod_serv (clave, descripcion, incluye_iva, incluye_ieps, activo) VALUES ('84111506', 'Servicios de facturación', true, false, true) ON CONFLICT (clave) DO NOTHING;
