' Brings a PostgreSQL schema up to date through Npgsql and seeds its catalogs, and also produces a
' text status report. Each step asks ExisteTabla or ExisteColumna first and sends DDL or inserts
' through Ejecutar only when something is missing, so the whole routine can be run again on every
' start. The private Asegurar routines receive an already opened connection and check against the
' shared BaseDatos name. The public entry points open their own connection with ObtenerConexion
' and dispose it when done. Order matters inside each routine: a table must be created before the
' columns that are later added to it.
Imports Npgsql

Partial Public Module SistemaBootstrap

    ''' <summary>
    ''' Adds the carta porte columns to branches, articles, vehicles, drivers and company
    ''' configuration, and seeds the SAT catalogs. Tables that are absent are skipped, except the
    ''' catalogs, which are inserted without any existence check.
    ''' </summary>
    Private Sub AsegurarEstructuraCartaPorte(cn As NpgsqlConnection)

        ' Sucursal: codigo postal de expedicion
        If ExisteTabla(cn, BaseDatos, "sis_sucursales") AndAlso Not ExisteColumna(cn, BaseDatos, "sis_sucursales", "codigo_postal") Then
            ' The existence check makes the ALTER run once; on later runs the column already
            ' exists and nothing is sent.
            Ejecutar(cn, "ALTER TABLE sis_sucursales ADD COLUMN codigo_postal VARCHAR(10) NULL")
        End If

        ' Articulo: material peligroso
        If ExisteTabla(cn, BaseDatos, "cat_articulos") AndAlso Not ExisteColumna(cn, BaseDatos, "cat_articulos", "material_peligroso") Then
            ' NOT NULL with DEFAULT false fills every existing article row with false, so the
            ' constraint holds right away.
            Ejecutar(cn, "ALTER TABLE cat_articulos ADD COLUMN material_peligroso boolean NOT NULL DEFAULT false")
        End If

        ExisteTabla(cn, BaseDatos, "log_choferes")

        ' Catalogos SAT (configuracion vehicular, permisos, figuras, unidades de peso)
        Dim configs = {
            New With {.Clave = "VL", .Desc = "Vehiculo ligero de carga (2 llantas en el eje trasero)"},
            New With {.Clave = "C2", .Desc = "Camion Unitario (2 llantas delanteras y 4 traseras)"},
            New With {.Clave = "C3", .Desc = "Camion Unitario (2 llantas delanteras y 6 o mas traseras)"},
            New With {.Clave = "C2R2", .Desc = "Camion-Remolque (6 llantas montadas en el camion, 4 llantas en remolque)"},
            New With {.Clave = "T2S1", .Desc = "Tractocamion Articulado (2 llantas delanteras y 4 traseras, semirremolque de 2 llantas)"},
            New With {.Clave = "T2S2", .Desc = "Tractocamion Articulado (2 llantas delanteras y 4 traseras, semirremolque de 4 llantas)"},
            New With {.Clave = "T3S2", .Desc = "Tractocamion Articulado (2 llantas delanteras y 6 traseras, semirremolque de 4 llantas)"},
            New With {.Clave = "T3S3", .Desc = "Tractocamion Articulado (2 llantas delanteras y 6 traseras, semirremolque de 6 llantas)"},
            New With {.Clave = "OTROEVGP", .Desc = "Otro vehiculo con GPS"}
        }
        For Each c In configs
            ' Doubling single quotes keeps each description a valid SQL literal. ON CONFLICT DO
            ' NOTHING skips any row that would break a unique or primary key, so reseeding does
            ' not fail.
            Ejecutar(cn, "INSERT INTO cat_sat_config_vehicular (clave, descripcion) VALUES ('" & c.Clave & "', '" & c.Desc.Replace("'", "''") & "') ON CONFLICT DO NOTHING")
        Next

        Dim permisos = {
            New With {.Clave = "TPAF01", .Desc = "Autotransporte Federal de carga general"},
            New With {.Clave = "TPAF02", .Desc = "Transporte privado de carga"},
            New With {.Clave = "TPAF03", .Desc = "Transporte de carga de materiales y residuos peligrosos"},
            New With {.Clave = "TPAF04", .Desc = "Transporte de gas natural o licuado de petroleo"},
            New With {.Clave = "TPAF05", .Desc = "Transporte de carga especializada de gran peso y/o volumen"},
            New With {.Clave = "TPAF06", .Desc = "Transporte de fondos y valores"}
        }
        For Each c In permisos
            ' Same seeding pattern as the vehicle configurations: quotes are escaped and keys that
            ' already exist are left as they are.
            Ejecutar(cn, "INSERT INTO cat_sat_tipo_permiso (clave, descripcion) VALUES ('" & c.Clave & "', '" & c.Desc.Replace("'", "''") & "') ON CONFLICT DO NOTHING")
        Next

        ' All four rows go in a single statement. Any row that would conflict is skipped on its
        ' own, and the rest are still inserted.
        Ejecutar(cn, "INSERT INTO cat_sat_figura_transporte (clave, descripcion) VALUES ('01', 'Operador'),('02','Propietario'),('03','Arrendador'),('04','Notificado') ON CONFLICT DO NOTHING")
        Ejecutar(cn, "INSERT INTO cat_sat_clave_unidad_peso (clave, descripcion) VALUES ('KGM', 'Kilogramo'),('TNE','Tonelada'),('GRM','Gramo'),('LBR','Libra'),('ONZ','Onza') ON CONFLICT DO NOTHING")

        ' Vehiculos: remolque asignado y ultimo uso en carta porte
        '   remolque_id -> log_remolques
        If ExisteTabla(cn, BaseDatos, "log_vehiculos") Then
            ' Every column step for vehicles sits inside the log_vehiculos check, so a database
            ' without that table gets none of these changes.
            If Not ExisteColumna(cn, BaseDatos, "log_vehiculos", "remolque_id") Then
                Ejecutar(cn, "ALTER TABLE log_vehiculos ADD COLUMN remolque_id int NULL")
            End If
            If Not ExisteColumna(cn, BaseDatos, "log_vehiculos", "ultimo_uso_cp") Then
                ' ultimo_uso_cp starts as NULL for every vehicle, because no default is given.
                Ejecutar(cn, "ALTER TABLE log_vehiculos ADD COLUMN ultimo_uso_cp date NULL")
            End If
            ' Datos de la flota vehicular: todos NULL opcionales.
            Dim botonesVeh() As String = {
                "descripcion varchar(150)", "numero_motor varchar(40)",
                "servicio_fecha date", "servicio_descripcion varchar(200)",
                "clave_llantas varchar(30)", "capacidad_peso numeric(12,2)",
                "capacidad_volumen numeric(12,2)", "fisicomecanica_vigencia_hasta date"}
            For Each b In botonesVeh
                ' The column name is the text before the first space. For "numero_motor
                ' varchar(40)" that gives "numero_motor". Each entry must contain a space, because
                ' IndexOf returning -1 makes Substring throw.
                Dim c As String = b.Substring(0, b.IndexOf(" "c))
                If Not ExisteColumna(cn, BaseDatos, "log_vehiculos", c) Then
                    ' The full entry, name plus type, is appended as the column definition,
                    ' followed by NULL. "capacidad_peso numeric(12,2)" becomes ADD COLUMN
                    ' capacidad_peso numeric(12,2) NULL.
                    Ejecutar(cn, "ALTER TABLE log_vehiculos ADD COLUMN " & b & " NULL")
                End If
            Next
            ' Valores alternos de los datos de flota, por origen
            If Not ExisteTabla(cn, BaseDatos, "log_vehiculo_alternos") Then
                ' ON DELETE CASCADE removes a vehicle's alternate values when the vehicle is
                ' deleted. The unique constraint allows the same value for the same field only
                ' once per origen.
                Ejecutar(cn, "CREATE TABLE log_vehiculo_alternos (" &
                    "id int GENERATED BY DEFAULT AS IDENTITY PRIMARY KEY, " &
                    "vehiculo_id int NOT NULL REFERENCES log_vehiculos(id) ON DELETE CASCADE, " &
                    "campo varchar(40) NOT NULL, valor varchar(250) NOT NULL, " &
                    "origen varchar(20) NOT NULL, " &
                    "created_at timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP, " &
                    "CONSTRAINT uq_vehiculo_alterno UNIQUE (vehiculo_id, campo, valor, origen))")
            End If

            ' Seguros de medio ambiente y de carga
            Dim botonesSeg() As String = {
                "aseguradora_medio_ambiente varchar(120)", "poliza_medio_ambiente varchar(60)",
                "aseguradora_carga varchar(120)", "poliza_carga varchar(60)",
                "prima_seguro numeric(12,2)"}
            For Each b In botonesSeg
                ' Same name extraction as the fleet list: everything before the first space is the
                ' column name to check.
                Dim c As String = b.Substring(0, b.IndexOf(" "c))
                If Not ExisteColumna(cn, BaseDatos, "log_vehiculos", c) Then
                    Ejecutar(cn, "ALTER TABLE log_vehiculos ADD COLUMN " & b & " NULL")
                End If
            Next

            ' Constancia: numero de serie, uso y propietario.
            Dim botonesConstancia() As String = {"numero_serie varchar(30)", "uso varchar(40)",
                                                 "propietario varchar(120)"}
            For Each b In botonesConstancia
                ' Same split as the other vehicle lists. "uso varchar(40)" is checked as "uso".
                Dim c As String = b.Substring(0, b.IndexOf(" "c))
                If Not ExisteColumna(cn, BaseDatos, "log_vehiculos", c) Then
                    Ejecutar(cn, "ALTER TABLE log_vehiculos ADD COLUMN " & b & " NULL")
                End If
            Next

            ' Vehiculo sin placa
            If Not ExisteColumna(cn, BaseDatos, "log_vehiculos", "sin_placa") Then
                ' The default false backfills existing vehicles, so the NOT NULL constraint does
                ' not fail on rows that are already there.
                Ejecutar(cn, "ALTER TABLE log_vehiculos ADD COLUMN sin_placa boolean NOT NULL DEFAULT false")
            End If

            ' Polizas de seguros del vehiculo (numero_poliza unico por vehiculo).
            If Not ExisteTabla(cn, BaseDatos, "log_vehiculo_polizas") Then
                ' vehiculo_id has no ON DELETE clause, so PostgreSQL rejects deleting a vehicle
                ' that still has policy rows. This differs from the alternos tables, which
                ' cascade.
                Ejecutar(cn, "CREATE TABLE log_vehiculo_polizas (" &
                    "id int GENERATED BY DEFAULT AS IDENTITY PRIMARY KEY, " &
                    "vehiculo_id int NOT NULL REFERENCES log_vehiculos(id), " &
                    "aseguradora varchar(40) NOT NULL, numero_poliza varchar(40) NOT NULL, " &
                    "vigencia_desde date NULL, vigencia_hasta date NULL, prima numeric(18,2) NULL, " &
                    "forma_pago varchar(30) NULL, proximo_pago date NULL, pago_realizado date NULL, " &
                    "estatus varchar(30) NULL, contratante varchar(120) NULL, cobertura varchar(60) NULL, " &
                    "vigente boolean NOT NULL DEFAULT true, " &
                    "created_at timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP, " &
                    "CONSTRAINT uq_vehiculo_poliza UNIQUE (vehiculo_id, numero_poliza))")
            End If

            ' Alternos de flota: marca de revisado.
            If Not ExisteColumna(cn, BaseDatos, "log_vehiculo_alternos", "revisado") Then
                ' This depends on log_vehiculo_alternos having been created a few steps above in
                ' the same branch. If the creation were moved after this point, the ALTER would
                ' run against a missing table.
                Ejecutar(cn, "ALTER TABLE log_vehiculo_alternos ADD COLUMN revisado boolean NOT NULL DEFAULT false")
            End If
            If Not ExisteColumna(cn, BaseDatos, "log_vehiculo_alternos", "revisado_por") Then
                ' revisado_por and revisado_at are nullable, so rows that have not been reviewed
                ' carry no reviewer and no timestamp.
                Ejecutar(cn, "ALTER TABLE log_vehiculo_alternos ADD COLUMN revisado_por varchar(60) NULL")
            End If
            If Not ExisteColumna(cn, BaseDatos, "log_vehiculo_alternos", "revisado_at") Then
                Ejecutar(cn, "ALTER TABLE log_vehiculo_alternos ADD COLUMN revisado_at timestamp NULL")
            End If

            ' Remolques asociados a cada vehiculo.
            If ExisteTabla(cn, BaseDatos, "log_remolques") AndAlso
               Not ExisteTabla(cn, BaseDatos, "log_vehiculo_remolques") Then
                ' This is only created when log_remolques exists, because its foreign key points
                ' there. The composite primary key allows each vehicle–trailer pair only once.
                Ejecutar(cn, "CREATE TABLE log_vehiculo_remolques (" &
                    "vehiculo_id int NOT NULL REFERENCES log_vehiculos(id) ON DELETE CASCADE, " &
                    "remolque_id int NOT NULL REFERENCES log_remolques(id) ON DELETE CASCADE, " &
                    "origen varchar(20) DEFAULT NULL, " &
                    "PRIMARY KEY (vehiculo_id, remolque_id))")
            End If
        End If

        ' Choferes CP: datos adicionales del chofer + ficha de alternos. Todos NULL.
        If ExisteTabla(cn, BaseDatos, "log_choferes") Then
            ' Entries use the form name|type, split on the pipe rather than on a space.
            Dim botonesChofer() As String = {
                "curp|varchar(20)", "imss|varchar(20)", "fecha_contratacion|date",
                "direccion|varchar(200)", "celular|varchar(30)",
                "contacto_nombre|varchar(80)", "contacto_telefono|varchar(30)"}
            For Each b In botonesChofer
                ' p(0) is the column name and p(1) the type. For "fecha_contratacion|date" the
                ' result is ADD COLUMN fecha_contratacion date NULL.
                Dim p() As String = b.Split("|"c)
                If Not ExisteColumna(cn, BaseDatos, "log_choferes", p(0)) Then
                    Ejecutar(cn, "ALTER TABLE log_choferes ADD COLUMN " & p(0) & " " & p(1) & " NULL")
                End If
            Next
            ' Same layout as the vehicle alternos table, keyed by chofer_id and cascading when the
            ' driver is deleted.
            If Not ExisteTabla(cn, BaseDatos, "log_chofer_alternos") Then
                Ejecutar(cn, "CREATE TABLE log_chofer_alternos (" &
                    "id int GENERATED BY DEFAULT AS IDENTITY PRIMARY KEY, " &
                    "chofer_id int NOT NULL REFERENCES log_choferes(id) ON DELETE CASCADE, " &
                    "campo varchar(40) NOT NULL, valor varchar(250) NOT NULL, " &
                    "origen varchar(20) NOT NULL, " &
                    "created_at timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP, " &
                    "CONSTRAINT uq_chofer_alterno UNIQUE (chofer_id, campo, valor, origen))")
            End If

            ' Domicilio del chofer para la Carta Porte; todo NULL opcional.
            Dim domChofer() As String = {
                "dom_calle|varchar(100)", "dom_numero_exterior|varchar(30)",
                "dom_numero_interior|varchar(30)", "dom_colonia|varchar(10)",
                "dom_localidad|varchar(10)", "dom_referencia|varchar(120)",
                "dom_municipio|varchar(10)", "dom_estado|varchar(5)",
                "dom_pais|varchar(5)", "dom_codigo_postal|varchar(5)",
                "num_reg_id_trib|varchar(40)", "residencia_fiscal|varchar(5)"}
            For Each b In domChofer
                Dim p() As String = b.Split("|"c)
                If Not ExisteColumna(cn, BaseDatos, "log_choferes", p(0)) Then
                    ' Same name|type expansion as above. Every address column is nullable, so
                    ' existing drivers are unaffected.
                    Ejecutar(cn, "ALTER TABLE log_choferes ADD COLUMN " & p(0) & " " & p(1) & " NULL")
                End If
            Next

            ' Ficha de alternos: marca de revisado.
            If Not ExisteColumna(cn, BaseDatos, "log_chofer_alternos", "revisado") Then
                ' Runs after log_chofer_alternos is guaranteed to exist in this same branch.
                Ejecutar(cn, "ALTER TABLE log_chofer_alternos ADD COLUMN revisado boolean NOT NULL DEFAULT false")
            End If
            If Not ExisteColumna(cn, BaseDatos, "log_chofer_alternos", "revisado_por") Then
                Ejecutar(cn, "ALTER TABLE log_chofer_alternos ADD COLUMN revisado_por varchar(60) NULL")
            End If
            If Not ExisteColumna(cn, BaseDatos, "log_chofer_alternos", "revisado_at") Then
                Ejecutar(cn, "ALTER TABLE log_chofer_alternos ADD COLUMN revisado_at timestamp NULL")
            End If
        End If

        ' Ultimo uso del chofer en una carta porte
        If ExisteTabla(cn, BaseDatos, "log_choferes") AndAlso
           Not ExisteColumna(cn, BaseDatos, "log_choferes", "ultimo_uso_cp") Then
            ' This has its own table check, so it also runs when the driver branch above is
            ' skipped for a missing table.
            Ejecutar(cn, "ALTER TABLE log_choferes ADD COLUMN ultimo_uso_cp date NULL")
        End If

        ' Configuracion CartaPorte de la empresa (tipo propio, serie, flete,
        ' impuestos simbolicos y articulos ficticios del flete).
        If ExisteTabla(cn, BaseDatos, "sis_empresa_configuracion") Then
            ' Each setting is NOT NULL with a default, so the existing configuration row is filled
            ' with the default value the moment the column is added.
            If Not ExisteColumna(cn, BaseDatos, "sis_empresa_configuracion", "carta_porte_propia_tipo") Then
                Ejecutar(cn, "ALTER TABLE sis_empresa_configuracion ADD COLUMN carta_porte_propia_tipo varchar(1) NOT NULL DEFAULT 'T'")
            End If
            If Not ExisteColumna(cn, BaseDatos, "sis_empresa_configuracion", "carta_porte_serie") Then
                Ejecutar(cn, "ALTER TABLE sis_empresa_configuracion ADD COLUMN carta_porte_serie varchar(10) NOT NULL DEFAULT 'CP'")
            End If
            If Not ExisteColumna(cn, BaseDatos, "sis_empresa_configuracion", "carta_porte_flete_modo") Then
                Ejecutar(cn, "ALTER TABLE sis_empresa_configuracion ADD COLUMN carta_porte_flete_modo varchar(10) NOT NULL DEFAULT 'NOMINAL'")
            End If
            If Not ExisteColumna(cn, BaseDatos, "sis_empresa_configuracion", "carta_porte_flete_nominal") Then
                Ejecutar(cn, "ALTER TABLE sis_empresa_configuracion ADD COLUMN carta_porte_flete_nominal numeric(10,2) NOT NULL DEFAULT 0.89")
            End If
            If Not ExisteColumna(cn, BaseDatos, "sis_empresa_configuracion", "carta_porte_simbolico_impuestos") Then
                Ejecutar(cn, "ALTER TABLE sis_empresa_configuracion ADD COLUMN carta_porte_simbolico_impuestos boolean NOT NULL DEFAULT true")
            End If
            Dim artFicticios() As String = {
                "carta_porte_art_ret_clave|varchar(100)|FLETE",
                "carta_porte_art_ret_sat|varchar(8)|78101801",
                "carta_porte_art_ret_desc|varchar(1000)|FLETE",
                "carta_porte_art_iva_clave|varchar(100)|FLETE INTERN",
                "carta_porte_art_iva_sat|varchar(8)|78101800",
                "carta_porte_art_iva_desc|varchar(1000)|FLETE"}
            For Each b In artFicticios
                Dim p() As String = b.Split("|"c)
                If Not ExisteColumna(cn, BaseDatos, "sis_empresa_configuracion", p(0)) Then
                    ' Entries use the form name|type|default, and the default is written as a
                    ' quoted literal. "carta_porte_serie"-style text defaults and numeric-looking
                    ' codes such as the SAT fields are both stored as text in varchar columns.
                    Ejecutar(cn, "ALTER TABLE sis_empresa_configuracion ADD COLUMN " & p(0) & " " & p(1) & " NOT NULL DEFAULT '" & p(2) & "'")
                End If
            Next
            ' Regimen de retencion del articulo FLETE (por defecto persona fisica).
            If Not ExisteColumna(cn, BaseDatos, "sis_empresa_configuracion", "carta_porte_retencion_a") Then
                Ejecutar(cn, "ALTER TABLE sis_empresa_configuracion ADD COLUMN carta_porte_retencion_a varchar(10) NOT NULL DEFAULT 'FISICA'")
            End If
            ' Candado de impuestos de la CartaPorte (por defecto AVISAR).
            If Not ExisteColumna(cn, BaseDatos, "sis_empresa_configuracion", "carta_porte_candado_impuestos") Then
                ' Like the other configuration columns, this takes its default only when added.
                ' Changing the default text later does not touch rows that already exist.
                Ejecutar(cn, "ALTER TABLE sis_empresa_configuracion ADD COLUMN carta_porte_candado_impuestos varchar(10) NOT NULL DEFAULT 'AVISAR'")
            End If

            ' Indice de la bitacora para el panel Carta Porte. Sin columna entidad_id
            ' (bases viejas) el indice se posterga.
            If ExisteColumna(cn, BaseDatos, "sis_bitacora_sistema", "entidad_id") Then
                ' This is a partial index covering only rows whose entidad is 'log_cartas_porte'.
                ' IF NOT EXISTS lets the statement repeat on every run without error.
                Ejecutar(cn, "CREATE INDEX IF NOT EXISTS ix_bitacora_carta_porte " &
                    "ON sis_bitacora_sistema (entidad_id, fecha) " &
                    "WHERE entidad='log_cartas_porte'")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes three obsolete columns from tes_empresas, fills missing SAT payment keys on payment
    ''' forms, and registers the electronic invoicing module as inactive.
    ''' </summary>
    Private Sub AsegurarEstructuraFacturacionElectronica(cn As NpgsqlConnection)

        ' Las credenciales de Facturama ya no viven en tes_empresas;
        ' se eliminan esas columnas.
        If ExisteTabla(cn, BaseDatos, "tes_empresas") Then
            If ExisteColumna(cn, BaseDatos, "tes_empresas", "facturama_usuario") Then
                ' Each DROP is guarded, so a database where the column is already gone skips it.
                Ejecutar(cn, "ALTER TABLE tes_empresas DROP COLUMN facturama_usuario")
            End If
            If ExisteColumna(cn, BaseDatos, "tes_empresas", "facturama_api_key") Then
                Ejecutar(cn, "ALTER TABLE tes_empresas DROP COLUMN facturama_api_key")
            End If
            If ExisteColumna(cn, BaseDatos, "tes_empresas", "facturama_modo") Then
                Ejecutar(cn, "ALTER TABLE tes_empresas DROP COLUMN facturama_modo")
            End If
        End If

        ' Homologacion: cada forma de pago debe saber a que clave SAT (01..99)
        ' equivale, para el CFDI. Lo que no se reconoce queda en 99.
        If ExisteTabla(cn, BaseDatos, "cat_formas_pago") Then
            ' Only rows whose clave_sat is still NULL are changed, so a key that was set by hand
            ' is never overwritten.
            Ejecutar(cn, "UPDATE cat_formas_pago SET clave_sat='01' WHERE codigo='EFE' AND clave_sat IS NULL")
            Ejecutar(cn, "UPDATE cat_formas_pago SET clave_sat='04' WHERE codigo='TDC' AND clave_sat IS NULL")
            Ejecutar(cn, "UPDATE cat_formas_pago SET clave_sat='28' WHERE codigo='TDD' AND clave_sat IS NULL")
            Ejecutar(cn, "UPDATE cat_formas_pago SET clave_sat='03' WHERE codigo='TRA' AND clave_sat IS NULL")
            Ejecutar(cn, "UPDATE cat_formas_pago SET clave_sat='99' WHERE codigo='CRED' AND clave_sat IS NULL")
            ' This catch-all must run last. Any code not matched above, and still NULL, becomes
            ' '99'. A form with codigo 'CHQ' and no key ends up with '99'.
            Ejecutar(cn, "UPDATE cat_formas_pago SET clave_sat='99' WHERE clave_sat IS NULL")
        End If

        ExisteTabla(cn, BaseDatos, "ven_documentos")

        ' El modulo queda registrado (no activo).
        Ejecutar(cn, "INSERT INTO sis_modulos (codigo, nombre, activo) VALUES ('FACT_ELECTRONICA','Facturacion electronica (CFDI)',false) ON CONFLICT DO NOTHING")

    End Sub

    ' ═════════════════════════════════════════════════════════════════════════
    ' IMPORTACIONES  (conexiones a origenes externos)
    ' ═════════════════════════════════════════════════════════════════════════

    Public Sub AplicarImportacionesPos()
        ' Opens a dedicated connection, and the Using block closes it even when a structure step
        ' throws.
        Using cn = ObtenerConexion()
            cn.Open()
            AsegurarEstructuraImportaciones(cn)
        End Using
        Console.WriteLine("Importaciones: estructura verificada.")
    End Sub

    ''' <summary>
    ''' Asegura el indice unico de nom_empleados.numero_empleado. Antes renumera los
    ''' numeros repetidos (se conserva el de menor id) para que el indice pueda crearse.
    ''' </summary>
    Public Sub AsegurarNumeroEmpleadoUnico()
        ' Renumbers duplicate employee numbers, then creates a partial unique index on them. The
        ' renumbering must come first, or CREATE UNIQUE INDEX would fail on the duplicates.
        Using cn = ObtenerConexion()
            cn.Open()
            If Not ExisteTabla(cn, BaseDatos, "nom_empleados") Then Exit Sub
            ' El repetido de menor id conserva su numero; los demas reciben un
            ' sufijo '-n' segun su orden.
            Dim enmendados As Integer
            ' ROW_NUMBER numbers the rows that share a number, ordered by id. Rows with orden
            ' above 1 get "-orden" appended. Rows with ids 5, 8 and 9 all numbered '100' become
            ' '100', '100-2' and '100-3'. NULL and empty numbers are left out.
            Using ct As New NpgsqlCommand("
UPDATE nom_empleados e
SET numero_empleado = e.numero_empleado || '-' || d.orden
FROM (
    SELECT id, ROW_NUMBER() OVER (PARTITION BY numero_empleado ORDER BY id) AS orden
    FROM nom_empleados
    WHERE COALESCE(numero_empleado,'') <> ''
) d
WHERE d.id = e.id AND d.orden > 1
  AND EXISTS (SELECT 1 FROM nom_empleados x
              WHERE x.numero_empleado = e.numero_empleado AND x.id <> e.id)",
                                                 cn)
                ' ExecuteNonQuery returns the count of rows updated, and that count is used for
                ' the console message.
                enmendados = ct.ExecuteNonQuery()
            End Using
            If enmendados > 0 Then
                Console.WriteLine("Nomina: " & enmendados & " numero(s) de empleado repetidos se renumeraron para poder hacerlos unicos.")
            End If
            ' Indice unico parcial: varios NULL/vacio si se admiten.
            Using cmU As New NpgsqlCommand("
CREATE UNIQUE INDEX IF NOT EXISTS ux_nom_empleados_numero
ON nom_empleados (numero_empleado) WHERE COALESCE(numero_empleado,'') <> ''",
                                           cn)
                ' The WHERE clause matches the one used in the renumbering, so NULL or empty
                ' numbers may repeat while every non-empty number must be unique.
                cmU.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Seeds three import connection rows, rebuilds the check on allowed engine types, and
    ''' registers the IMPORTACIONES module as active.
    ''' </summary>
    Private Sub AsegurarEstructuraImportaciones(cn As NpgsqlConnection)

        ' RP PGAdmin: conexion PostgreSQL local. Semilla solo si es nueva; el
        ' password se cambia en la tabla, no en el codigo.
        Ejecutar(cn, "INSERT INTO sis_conexiones_importacion (codigo,nombre,tipo,server,puerto,usuario,password,base_datos,activo)
SELECT 'RP_PGADMIN','RP PGAdmin','POSTGRES','localhost',5432,'postgres','<password>','k_semillas',true
WHERE NOT EXISTS (SELECT 1 FROM sis_conexiones_importacion WHERE codigo='RP_PGADMIN')")

        ' Access: semilla si es nueva.
        Ejecutar(cn, "INSERT INTO sis_conexiones_importacion (codigo,nombre,tipo,ruta_archivo,activo)
SELECT 'ACCESS','Access','ACCESS',NULL,true
WHERE NOT EXISTS (SELECT 1 FROM sis_conexiones_importacion WHERE codigo='ACCESS')")

        ' Tipos de motor admitidos en el catalogo.
        Ejecutar(cn, "ALTER TABLE sis_conexiones_importacion DROP CONSTRAINT IF EXISTS ck_sis_conexiones_importacion_tipo")
        ' The constraint is dropped and re-added on every run, so the allowed list is always the
        ' one written here. If an existing row holds a tipo outside the list, the ADD fails.
        Ejecutar(cn, "ALTER TABLE sis_conexiones_importacion ADD CONSTRAINT ck_sis_conexiones_importacion_tipo CHECK (tipo IN ('POSTGRES','ACCESS','MYSQL'))")

        ' CHECADOR: base MySQL del reloj checador. Semilla si es nueva.
        Ejecutar(cn, "INSERT INTO sis_conexiones_importacion (codigo,nombre,tipo,server,puerto,usuario,base_datos,activo)
SELECT 'CHECADOR','Checador (MySQL)','MYSQL','localhost',3306,'root','checador',true
WHERE NOT EXISTS (SELECT 1 FROM sis_conexiones_importacion WHERE codigo='CHECADOR')")

        ' Unlike FACT_ELECTRONICA, this module is inserted as active. As with the other module
        ' insert, an existing row keeps its current activo value.
        Ejecutar(cn, "INSERT INTO sis_modulos (codigo, nombre, activo) VALUES ('IMPORTACIONES','Importaciones (origenes externos)',true) ON CONFLICT DO NOTHING")

    End Sub

    ''' <summary>
    ''' Writes the report without an extra trailing newline, because each report line already ends
    ''' in one.
    ''' </summary>
    Public Sub ImprimirEstadoFacturacionElectronicaPos()
        Console.Write(ObtenerEstadoFacturacionElectronicaPos())
    End Sub

    ''' <summary>
    ''' Builds a multi-line text report with its own connection: the module flag, the global
    ''' provider mode and whether credentials exist, every company's RFC and tax regime, and the
    ''' count of documents that already carry a cfdi_uuid.
    ''' </summary>
    Public Function ObtenerEstadoFacturacionElectronicaPos() As String
        Dim sb As New System.Text.StringBuilder
        Using cn = ObtenerConexion()
            cn.Open()
            sb.AppendLine("Base: " & Conexion.BaseDatos)

            Using cm As New NpgsqlCommand("SELECT activo FROM sis_modulos WHERE codigo='FACT_ELECTRONICA'", cn)
                Dim o = cm.ExecuteScalar()
                ' ExecuteScalar returns Nothing when the module row is missing, and the report
                ' then shows "NO EXISTE" instead of a boolean.
                sb.AppendLine("modulo FACT_ELECTRONICA activo: " & If(o Is Nothing, "NO EXISTE", Convert.ToBoolean(o).ToString()))
            End Using
            ' Only the configuration row with id=1 is read. The CASE turns the key into SI or NO,
            ' so the key value itself never reaches the report.
            Using cm As New NpgsqlCommand("SELECT facturama_modo, CASE WHEN facturama_api_key IS NULL OR facturama_api_key='' THEN 'NO' ELSE 'SI' END tiene_credenciales FROM sis_empresa_configuracion WHERE id=1", cn)
                Using dr = cm.ExecuteReader()
                    ' When no configuration row with id=1 exists, Read returns False and this line
                    ' is left out of the report.
                    If dr.Read() Then sb.AppendLine("Facturama (global): modo=" & dr.GetString(0) & " credenciales=" & dr.GetString(1))
                End Using
            End Using
            Using cm As New NpgsqlCommand("SELECT id, nombre, rfc, regimen_fiscal FROM tes_empresas", cn)
                Using dr = cm.ExecuteReader()
                    While dr.Read()
                        ' rfc and regimen_fiscal are read with GetValue().ToString(), so a NULL
                        ' prints as an empty string rather than throwing.
                        sb.AppendLine("empresa " & dr.GetInt32(0) & " (" & dr.GetString(1) & "): rfc=" & dr.GetValue(2).ToString() & " regimen_fiscal=" & dr.GetValue(3).ToString())
                    End While
                End Using
            End Using
            Using cm As New NpgsqlCommand("SELECT COUNT(*) FROM ven_documentos WHERE cfdi_uuid IS NOT NULL", cn)
                ' COUNT(*) always returns one row, so the conversion always receives a number,
                ' zero when nothing has been stamped.
                sb.AppendLine("documentos ya timbrados: " & Convert.ToInt32(cm.ExecuteScalar()).ToString())
            End Using
        End Using
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Adds delivery, weight and referenced-quantity columns to sales documents, runs the type and
    ''' series migrations, and then drops obsolete classification columns from ven_tipos_documento.
    ''' </summary>
    Private Sub AsegurarEstructuraTiposDocumento(cn As NpgsqlConnection)

        ' Without ven_tipos_documento, everything below is skipped, including the ven_documentos
        ' columns.
        If Not ExisteTabla(cn, BaseDatos, "ven_tipos_documento") Then Exit Sub

        If ExisteTabla(cn, BaseDatos, "ven_documentos") AndAlso Not ExisteColumna(cn, BaseDatos, "ven_documentos", "fecha_vencimiento") Then
            Ejecutar(cn, "ALTER TABLE ven_documentos ADD COLUMN fecha_vencimiento DATE NULL")
        End If

        ' Envio a domicilio
        If ExisteTabla(cn, BaseDatos, "ven_documentos") AndAlso Not ExisteColumna(cn, BaseDatos, "ven_documentos", "envia_domicilio") Then
            Ejecutar(cn, "ALTER TABLE ven_documentos ADD COLUMN envia_domicilio boolean NOT NULL DEFAULT false")
        End If
        If ExisteTabla(cn, BaseDatos, "ven_documentos") AndAlso Not ExisteColumna(cn, BaseDatos, "ven_documentos", "direccion_entrega") Then
            Ejecutar(cn, "ALTER TABLE ven_documentos ADD COLUMN direccion_entrega VARCHAR(255) NULL")
        End If

        ' Fecha de Envio. NULL = pendiente de envio.
        If ExisteTabla(cn, BaseDatos, "ven_documentos") AndAlso Not ExisteColumna(cn, BaseDatos, "ven_documentos", "fecha_envio") Then
            Ejecutar(cn, "ALTER TABLE ven_documentos ADD COLUMN fecha_envio DATE NULL")
        End If

        ' PesoTotal (DECIMAL(18,4)).
        If ExisteTabla(cn, BaseDatos, "ven_documentos") AndAlso Not ExisteColumna(cn, BaseDatos, "ven_documentos", "peso_total") Then
            ' The default 0.0000 fills every existing document, which keeps NOT NULL valid on
            ' tables that already have data.
            Ejecutar(cn, "ALTER TABLE ven_documentos ADD COLUMN peso_total DECIMAL(18,4) NOT NULL DEFAULT 0.0000")
        End If
        ' Cantidad Referenciada (DECIMAL(18,6)) en el detalle.
        If ExisteTabla(cn, BaseDatos, "ven_documentos_detalle") AndAlso Not ExisteColumna(cn, BaseDatos, "ven_documentos_detalle", "cantidad_referenciada") Then
            ' This is checked against ven_documentos_detalle separately, so it runs only if that
            ' table exists.
            Ejecutar(cn, "ALTER TABLE ven_documentos_detalle ADD COLUMN cantidad_referenciada DECIMAL(18,6) NOT NULL DEFAULT 0.000000")
        End If

        ' These five steps run in this fixed order, after the document columns above exist and
        ' before the grupo and kepler columns are dropped.
        MigrarCodigosTiposDocumento(cn)
        SembrarTiposDocumento(cn)
        VerificarTiposDocumentoRequeridos(cn)
        MigrarCodigosEmpresaSucursal(cn)
        MigrarSeriesFolio(cn)

        ' grupo ya no forma parte del esquema
        If ExisteColumna(cn, BaseDatos, "ven_tipos_documento", "grupo") Then
            Ejecutar(cn, "ALTER TABLE ven_tipos_documento DROP COLUMN grupo")
        End If

        ' Las clasificaciones kepler_* (genero/naturaleza/grupo/tipo) ya no se usan;
        ' se eliminan.
        For Each cKepler In New String() {"kepler_genero", "kepler_naturaleza", "kepler_grupo", "kepler_tipo"}
            If ExisteColumna(cn, BaseDatos, "ven_tipos_documento", cKepler) Then
                ' The column name comes from the fixed list, and each drop runs only if the column
                ' is still present.
                Ejecutar(cn, "ALTER TABLE ven_tipos_documento DROP COLUMN " & cKepler)
            End If
        Next

    End Sub

End Module
