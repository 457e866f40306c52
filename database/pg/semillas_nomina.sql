-- Catalogos fiscales de Nomina que lee NominaFiscalPos / TablasFiscalesPos; escrito a partir del SQL del propio codigo. Cada fila se agrega solo si falta.
INSERT INTO nom_fiscal_uma_valores (vigente_desde, valor_diario, valor_mensual, valor_anual, activo)
SELECT v.d::date, v.a, v.m, v.y, TRUE FROM (VALUES ('2025-02-01', 113.14, 3439.46, 41273.52)) v(d, a, m, y)
WHERE NOT EXISTS (SELECT 1 FROM nom_fiscal_uma_valores u WHERE u.vigente_desde = v.d::date);

INSERT INTO nom_fiscal_salario_minimo (vigente_desde, valor_diario, activo)
SELECT v.d::date, v.a, TRUE FROM (VALUES ('2025-01-01', 278.80)) v(d, a)
WHERE NOT EXISTS (SELECT 1 FROM nom_fiscal_salario_minimo s WHERE s.vigente_desde = v.d::date);

INSERT INTO nom_fiscal_subsidio_config (vigente_desde, vigente_hasta, porcentaje_uma_mensual, limite_ingreso_mensual, nota, activo)
SELECT '2025-01-01'::date, NULL, 13.8, 10171.00, 'Subsidio para el empleo 2025: 13.8% de la UMA mensual hasta 10,171.00 de ingreso mensual', TRUE
WHERE NOT EXISTS (SELECT 1 FROM nom_fiscal_subsidio_config WHERE vigente_desde = '2025-01-01');

INSERT INTO nom_fiscal_isr_tablas (periodicidad, vigente_desde, limite_inferior, limite_superior, cuota_fija, porcentaje_excedente, activo)
SELECT v.p, '2025-01-01'::date, v.li, v.ls, v.cf, v.pe, TRUE FROM (VALUES
 ('SEMANAL', 0.01, 195.90, 0.00, 1.92), ('SEMANAL', 195.91, 1662.74, 3.78, 6.40), ('SEMANAL', 1662.75, 2922.16, 97.65, 10.88),
 ('SEMANAL', 2922.17, 3396.72, 234.64, 16.00), ('SEMANAL', 3396.73, 4066.74, 310.57, 17.92), ('SEMANAL', 4066.75, 8202.14, 430.65, 21.36),
 ('SEMANAL', 8202.15, 12927.95, 1314.01, 23.52), ('SEMANAL', 12927.96, 24681.09, 2425.49, 30.00), ('SEMANAL', 24681.10, 32908.11, 5951.44, 32.00),
 ('SEMANAL', 32908.12, 98724.32, 8584.08, 34.00), ('SEMANAL', 98724.33, 99999999.99, 30961.59, 35.00),
 ('QUINCENAL', 0.01, 419.79, 0.00, 1.92), ('QUINCENAL', 419.80, 3563.00, 8.10, 6.40), ('QUINCENAL', 3563.01, 6261.75, 209.25, 10.88),
 ('QUINCENAL', 6261.76, 7278.69, 502.80, 16.00), ('QUINCENAL', 7278.70, 8714.45, 665.55, 17.92), ('QUINCENAL', 8714.46, 17576.03, 922.80, 21.36),
 ('QUINCENAL', 17576.04, 27702.73, 2815.80, 23.52), ('QUINCENAL', 27702.74, 52888.05, 5197.50, 30.00), ('QUINCENAL', 52888.06, 70517.40, 12753.15, 32.00),
 ('QUINCENAL', 70517.41, 211552.13, 18394.50, 34.00), ('QUINCENAL', 211552.14, 99999999.99, 66346.20, 35.00)) v(p, li, ls, cf, pe)
WHERE NOT EXISTS (SELECT 1 FROM nom_fiscal_isr_tablas t WHERE t.periodicidad = v.p AND t.vigente_desde = '2025-01-01' AND t.limite_inferior = v.li);

INSERT INTO nom_fiscal_imss_tasas (concepto, descripcion, base_calculo, porcentaje, articulo_fundamento, vigente_desde, activo)
SELECT v.c, v.d, v.b, v.p, v.a, '2025-01-01'::date, TRUE FROM (VALUES
 ('EYM_EXCEDENTE', 'Enfermedades y maternidad, excedente de 3 UMA (obrero)', 'SBC_EXCEDENTE_3UMA', 0.40, 'LSS art. 106 fr. II'),
 ('EYM_DINERO', 'Enfermedades y maternidad, prestaciones en dinero (obrero)', 'SBC_COMPLETO', 0.25, 'LSS art. 107'),
 ('EYM_GASTOS_MEDICOS', 'Gastos medicos de pensionados (obrero)', 'SBC_COMPLETO', 0.375, 'LSS art. 25'),
 ('INVALIDEZ_VIDA', 'Invalidez y vida (obrero)', 'SBC_COMPLETO', 0.625, 'LSS art. 147'),
 ('CESANTIA_VEJEZ', 'Cesantia en edad avanzada y vejez (obrero)', 'SBC_COMPLETO', 1.125, 'LSS art. 168 fr. II')) v(c, d, b, p, a)
WHERE NOT EXISTS (SELECT 1 FROM nom_fiscal_imss_tasas t WHERE t.concepto = v.c AND t.vigente_desde = '2025-01-01');

INSERT INTO nom_fiscal_exenciones (clave_sat, descripcion, tipo_regla, porcentaje_exento, veces_uma_diaria, periodo_tope, requiere_forma_general, fundamento, vigente_desde, activo)
SELECT v.c, v.d, v.t, v.p, v.u, v.pt, v.fg, v.f, '2025-01-01'::date, TRUE FROM (VALUES
 ('001', 'Sueldos, salarios, rayas y jornales', 'SIN_EXENCION', NULL::numeric, NULL::numeric, NULL, FALSE, 'LISR art. 94'),
 ('002', 'Gratificacion anual (aguinaldo)', 'TOPE_UMA', NULL, 30, 'ANUAL', FALSE, 'LISR art. 93 fr. XIV'),
 ('019', 'Horas extra', 'PORCENTAJE_TOPE_UMA', 50, 5, 'SEMANAL', FALSE, 'LISR art. 93 fr. I'),
 ('021', 'Prima vacacional', 'TOPE_UMA', NULL, 15, 'ANUAL', FALSE, 'LISR art. 93 fr. XIV'),
 ('005', 'Fondo de ahorro', 'REQUIERE_REVISION', NULL, NULL, NULL, TRUE, 'LISR art. 93 fr. XI'),
 ('029', 'Vales de despensa', 'REQUIERE_REVISION', NULL, NULL, NULL, TRUE, 'LISR art. 93 fr. XXVIII')) v(c, d, t, p, u, pt, fg, f)
WHERE NOT EXISTS (SELECT 1 FROM nom_fiscal_exenciones e WHERE e.clave_sat = v.c AND e.vigente_desde = '2025-01-01');

INSERT INTO nom_fiscal_catalogos (catalogo, codigo, descripcion, activo)
SELECT v.c, v.k, v.d, TRUE FROM (VALUES
 ('c_TipoPercepcion', '001', 'Sueldos, Salarios Rayas y Jornales'), ('c_TipoPercepcion', '002', 'Gratificacion Anual (Aguinaldo)'),
 ('c_TipoPercepcion', '005', 'Fondo de Ahorro'), ('c_TipoPercepcion', '019', 'Horas extra'), ('c_TipoPercepcion', '021', 'Prima vacacional'),
 ('c_TipoPercepcion', '029', 'Vales de despensa'), ('c_TipoPercepcion', '038', 'Otros ingresos por salarios'),
 ('c_TipoDeduccion', '001', 'Seguridad social'), ('c_TipoDeduccion', '002', 'ISR'), ('c_TipoDeduccion', '004', 'Otros'),
 ('c_TipoDeduccion', '006', 'Descuento por incapacidad'), ('c_TipoDeduccion', '010', 'Pago por credito de vivienda'),
 ('c_TipoDeduccion', '011', 'Pago de abonos INFONACOT'), ('c_TipoDeduccion', '012', 'Anticipo de salarios'),
 ('c_TipoOtroPago', '002', 'Subsidio para el empleo (efectivamente entregado al trabajador)'), ('c_TipoOtroPago', '999', 'Pagos distintos a los listados'),
 ('c_TipoContrato', '01', 'Contrato de trabajo por tiempo indeterminado'), ('c_TipoContrato', '03', 'Contrato de trabajo por tiempo determinado'),
 ('c_TipoContrato', '09', 'Modalidades de contratacion donde no existe relacion de trabajo'),
 ('c_TipoJornada', '01', 'Diurna'), ('c_TipoJornada', '02', 'Nocturna'), ('c_TipoJornada', '03', 'Mixta'), ('c_TipoJornada', '99', 'Otra Jornada'),
 ('c_TipoRegimen', '02', 'Sueldos'), ('c_TipoRegimen', '09', 'Asimilados Honorarios'), ('c_TipoRegimen', '13', 'Indemnizacion o Separacion'),
 ('c_RiesgoPuesto', '1', 'Clase I'), ('c_RiesgoPuesto', '2', 'Clase II'), ('c_RiesgoPuesto', '3', 'Clase III'), ('c_RiesgoPuesto', '4', 'Clase IV'), ('c_RiesgoPuesto', '5', 'Clase V'),
 ('c_PeriodicidadPago', '02', 'Semanal'), ('c_PeriodicidadPago', '04', 'Quincenal'), ('c_PeriodicidadPago', '05', 'Mensual'), ('c_PeriodicidadPago', '99', 'Otra Periodicidad'),
 ('c_TipoHoras', '01', 'Dobles'), ('c_TipoHoras', '02', 'Triples'),
 ('c_RegimenFiscal', '605', 'Sueldos y Salarios e Ingresos Asimilados a Salarios'), ('c_RegimenFiscal', '601', 'General de Ley Personas Morales'),
 ('c_RegimenFiscal', '612', 'Personas Fisicas con Actividades Empresariales y Profesionales'), ('c_RegimenFiscal', '626', 'Regimen Simplificado de Confianza'),
 ('c_Estado', 'BCN', 'Baja California'), ('c_Estado', 'SON', 'Sonora'), ('c_Estado', 'SIN', 'Sinaloa'), ('c_Estado', 'JAL', 'Jalisco'),
 ('c_Estado', 'NLE', 'Nuevo Leon'), ('c_Estado', 'CMX', 'Ciudad de Mexico'), ('c_Estado', 'MEX', 'Estado de Mexico')) v(c, k, d)
WHERE NOT EXISTS (SELECT 1 FROM nom_fiscal_catalogos n WHERE n.catalogo = v.c AND n.codigo = v.k);
