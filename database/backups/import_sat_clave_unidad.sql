INSERT INTO cat_sat_clave_unidad (clave, nombre, descripcion, activo) VALUES ('H87', 'Pieza', 'Número de objetos individuales', true) ON CONFLICT (clave) DO NOTHING;
INSERT INTO cat_sat_clave_unidad (clave, nombre, descripcion, activo) VALUES ('KGM', 'Kilogramo', 'Una unidad de masa igual a mil gramos', true) ON CONFLICT (clave) DO NOTHING;
INSERT INTO cat_sat_clave_unidad (clave, nombre, descripcion, activo) VALUES ('LTR', 'Litro', 'Unidad de volumen igual a un decímetro cúbico', true) ON CONFLICT (clave) DO NOTHING;
INSERT INTO cat_sat_clave_unidad (clave, nombre, descripcion, activo) VALUES ('XBX', 'Caja', 'Caja', true) ON CONFLICT (clave) DO NOTHING;
INSERT INTO cat_sat_clave_unidad (clave, nombre, descripcion, activo) VALUES ('E48', 'Unidad de servicio', 'Unidad de medida para servicios', true) ON CONFLICT (clave) DO NOTHING;
INSERT INTO cat_sat_clave_unidad (clave, nombre, descripcion, activo) VALUES ('ACT', 'Actividad', 'Unidad de conteo para una actividad', true) ON CONFLICT (clave) DO NOTHING;
INSERT INTO cat_sat_clave_unidad (clave, nombre, descripcion, activo) VALUES ('LBR', 'Libra', 'Unidad de masa igual a 0.45359237 kilogramos', true) ON CONFLICT (clave) DO NOTHING;
