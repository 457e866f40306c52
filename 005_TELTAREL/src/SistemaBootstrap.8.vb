Imports Npgsql

Partial Public Module SistemaBootstrap

#Region "catalogos SAT fiscales"

    ''' <summary>
    ''' Upserts by clave, so the method can run on every start. It never deletes a clave that is
    ''' missing from these lists.
    ''' </summary>
    Private Sub SembrarCatalogosSatFiscales(cn As NpgsqlConnection)
        ' cat_sat_regimen_fiscal: clave|descripcion|aplica_fisica|aplica_moral
        Dim regimenes() As String = {
            "601|General de Ley Personas Morales|0|1",
            "603|Personas Morales con Fines no Lucrativos|0|1",
            "605|Sueldos y Salarios e Ingresos Asimilados a Salarios|1|0",
            "606|Arrendamiento|1|0",
            "607|Regimen de Enajenacion o Adquisicion de Bienes|1|0",
            "608|Demas ingresos|1|0",
            "610|Residentes en el Extranjero sin Establecimiento Permanente en Mexico|1|1",
            "611|Ingresos por Dividendos (socios y accionistas)|1|0",
            "612|Personas Fisicas con Actividades Empresariales y Profesionales|1|0",
            "614|Ingresos por intereses|1|0",
            "615|Regimen de los ingresos por obtencion de premios|1|0",
            "616|Sin obligaciones fiscales|1|0",
            "620|Sociedades Cooperativas de Produccion que optan por diferir sus ingresos|0|1",
            "621|Incorporacion Fiscal|1|0",
            "622|Actividades Agricolas, Ganaderas, Silvicolas y Pesqueras|1|1",
            "623|Opcional para Grupos de Sociedades|0|1",
            "624|Coordinados|0|1",
            "625|Regimen de las Actividades Empresariales con ingresos a traves de Plataformas Tecnologicas|1|0",
            "626|Regimen Simplificado de Confianza|1|1"}
        For Each r In regimenes
            ' Fields are positional: clave|descripcion|flags. A "|" inside a description would
            ' shift the flag fields.
            Dim p As String() = r.Split("|"c)
            ' Only the description has its quotes doubled, so claves must stay free of
            ' apostrophes. On a rerun, descriptions and flags are refreshed, but activo is left as
            ' it is.
            Ejecutar(cn, "INSERT INTO cat_sat_regimen_fiscal (clave,descripcion,aplica_fisica,aplica_moral,activo) " &
                "VALUES ('" & p(0) & "','" & p(1).Replace("'", "''") & "'," & Bandera(p(2)) & "," & Bandera(p(3)) & ",true) " &
                "ON CONFLICT (clave) DO UPDATE SET descripcion=EXCLUDED.descripcion,aplica_fisica=EXCLUDED.aplica_fisica,aplica_moral=EXCLUDED.aplica_moral")
        Next

        ' cat_sat_uso_cfdi
        Dim usos() As String = {
            "G01|Adquisicion de mercancias|1|1",
            "G02|Devoluciones, descuentos o bonificaciones|1|1",
            "G03|Gastos en general|1|1",
            "I01|Construcciones|1|1",
            "I02|Mobiliario y equipo de oficina por inversiones|1|1",
            "I03|Equipo de transporte|1|1",
            "I04|Equipo de computo y accesorios|1|1",
            "I05|Dados, troqueles, moldes, matrices y otros activos|1|1",
            "I06|Comunicaciones telefonicas|1|1",
            "I07|Comunicaciones satelitales|1|1",
            "I08|Otra maquinaria y equipo|1|1",
            "D01|Honorarios medicos, dentales y gastos hospitalarios|1|0",
            "D02|Gastos medicos por incapacidad o discapacidad|1|0",
            "D03|Gastos funerales|1|0",
            "D04|Donativos|1|0",
            "D05|Intereses reales efectivamente pagados por creditos hipotecarios (casa habitacion)|1|0",
            "D06|Aportaciones voluntarias al SAR|1|0",
            "D07|Primas por seguros de gastos medicos|1|0",
            "D08|Gastos de transportacion escolar obligatoria|1|0",
            "D09|Depositos en cuentas para el ahorro, pensiones|1|0",
            "D10|Pagos por servicios educativos (colegiaturas)|1|0",
            "S01|Sin efectos fiscales|1|1",
            "CP01|Pagos|1|1",
            "CN01|Nomina|1|0"}
        For Each u In usos
            Dim p As String() = u.Split("|"c)
            Ejecutar(cn, "INSERT INTO cat_sat_uso_cfdi (clave,descripcion,aplica_fisica,aplica_moral,activo) " &
                "VALUES ('" & p(0) & "','" & p(1).Replace("'", "''") & "'," & Bandera(p(2)) & "," & Bandera(p(3)) & ",true) " &
                "ON CONFLICT (clave) DO UPDATE SET descripcion=EXCLUDED.descripcion,aplica_fisica=EXCLUDED.aplica_fisica,aplica_moral=EXCLUDED.aplica_moral")
        Next

        ' cat_sat_forma_pago
        Dim formas() As String = {
            "01|Efectivo", "02|Cheque nominativo", "03|Transferencia electronica de fondos", "04|Tarjeta de credito",
            "05|Monedero electronico", "06|Dinero electronico", "08|Vales de despensa", "12|Dacion en pago",
            "13|Pago por subrogacion", "14|Pago por consignacion", "15|Condonacion", "17|Compensacion",
            "23|Novacion", "24|Confusion", "25|Remision de deuda", "26|Prescripcion o caducidad",
            "27|A satisfaccion del acreedor", "28|Tarjeta de debito", "29|Tarjeta de servicios",
            "30|Aplicacion de anticipos", "31|Intermediario pagos", "99|Por definir"}
        For Each f In formas
            Dim p As String() = f.Split("|"c)
            ' On conflict only the description is refreshed, so a form of payment that was
            ' deactivated stays inactive.
            Ejecutar(cn, "INSERT INTO cat_sat_forma_pago (clave,descripcion,activo) VALUES ('" & p(0) & "','" & p(1).Replace("'", "''") & "',true) " &
                "ON CONFLICT (clave) DO UPDATE SET descripcion=EXCLUDED.descripcion")
        Next

        ' cat_sat_pais
        Dim paises() As String = {
            "MEX|Mexico", "USA|Estados Unidos de America", "CAN|Canada", "ARG|Argentina",
            "BOL|Bolivia", "BRA|Brasil", "CHL|Chile", "COL|Colombia", "CRI|Costa Rica",
            "CUB|Cuba", "DOM|Republica Dominicana", "ECU|Ecuador", "SLV|El Salvador",
            "GTM|Guatemala", "HND|Honduras", "NIC|Nicaragua", "PAN|Panama", "PRY|Paraguay",
            "PER|Peru", "PRI|Puerto Rico", "URY|Uruguay", "VEN|Venezuela", "ESP|Espana",
            "FRA|Francia", "DEU|Alemania", "ITA|Italia", "GBR|Reino Unido", "PRT|Portugal",
            "NLD|Paises Bajos", "BEL|Belgica", "CHE|Suiza", "SWE|Suecia", "NOR|Noruega",
            "DNK|Dinamarca", "FIN|Finlandia", "IRL|Irlanda", "AUT|Austria", "POL|Polonia",
            "RUS|Rusia", "GRC|Grecia", "CZE|Republica Checa", "HUN|Hungria", "UKR|Ucrania",
            "CHN|China", "JPN|Japon", "KOR|Corea del Sur", "IND|India", "AUS|Australia",
            "NZL|Nueva Zelanda", "ZAF|Sudafrica", "EGY|Egipto", "ISR|Israel", "SAU|Arabia Saudita",
            "ARE|Emiratos Arabes Unidos", "TUR|Turquia", "THA|Tailandia", "SGP|Singapur",
            "MYS|Malasia", "IDN|Indonesia", "PHL|Filipinas", "VNM|Vietnam", "PAK|Pakistan",
            "BGD|Bangladesh", "NGA|Nigeria", "KEN|Kenia", "MAR|Marruecos", "DZA|Argelia",
            "JAM|Jamaica", "HTI|Haiti", "BLZ|Belice"}
        For Each pa In paises
            Dim p As String() = pa.Split("|"c)
            Ejecutar(cn, "INSERT INTO cat_sat_pais (clave,nombre,activo) VALUES ('" & p(0) & "','" & p(1).Replace("'", "''") & "',true) " &
                "ON CONFLICT (clave) DO UPDATE SET nombre=EXCLUDED.nombre")
        Next

        ' cat_sat_objeto_impuesto
        Dim objetos() As String = {
            "01|No objeto de impuesto.",
            "02|Si objeto de impuesto.",
            "03|Si objeto del impuesto y no obligado al desglose.",
            "04|Si objeto del impuesto y no causa impuesto.",
            "05|Si objeto del impuesto, IVA credito PODEBI."}
        For Each o In objetos
            Dim p As String() = o.Split("|"c)
            Ejecutar(cn, "INSERT INTO cat_sat_objeto_impuesto (clave,descripcion,activo) VALUES ('" & p(0) & "','" & p(1).Replace("'", "''") & "',true) " &
                "ON CONFLICT (clave) DO UPDATE SET descripcion=EXCLUDED.descripcion")
        Next

    End Sub

#End Region

#Region "proveedores modulo fiscal"

    Private Sub AsegurarEstructuraFiscalProveedores(cn As NpgsqlConnection)
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_proveedores") Then Exit Sub

    End Sub

#End Region

#Region "roles de proveedor"

    ''' <summary>
    ''' Migra cat_proveedores al modelo de roles fiscales.
    ''' Columnas es_maquilador/es_transportista (el rol ES la columna; no hay tablas satelite). Idempotente.
    ''' Siembra: maq_maquiladores -> es_maquilador; log_embarques -> es_transportista.
    ''' NO se hace es_empleado (ya es columna, fiscal y universal, vive en tesoreria/fiscal.vb) y NO se
    ''' migra numero_cliente: queda huerfana en BD a proposito (la UI ya no la muestra; cuando esto se
    ''' publique el onboarding de clientes seguira su curso y se reaprovechara esta columna viva).
    ''' La tabla legacy maq_maquiladores se deja por ahora (retiro posterior).
    ''' </summary>
    Private Sub AsegurarEstructuraRolesProveedor(cn As NpgsqlConnection)
        ' Without cat_proveedores there is nothing to migrate, including the role seeding.
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_proveedores") Then Exit Sub

        ' --- columnas de rol ---
        Dim agregoMaq As Boolean = Not Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "cat_proveedores", "es_maquilador")
        If agregoMaq Then
            Ejecutar(cn, "ALTER TABLE cat_proveedores ADD COLUMN es_maquilador boolean NOT NULL DEFAULT false")
            Ejecutar(cn, "CREATE INDEX IF NOT EXISTS ix_proveedores_maquilador ON cat_proveedores (es_maquilador)")
        End If
        ' The flag is read before the column is added, so it is true only on the run that creates
        ' es_transportista. The shipment backfill below is gated on it rather than on
        ' es_transportista=false, so later runs never re-mark a supplier whose role was cleared by
        ' hand.
        Dim agregoTransp As Boolean = Not Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "cat_proveedores", "es_transportista")
        If agregoTransp Then
            Ejecutar(cn, "ALTER TABLE cat_proveedores ADD COLUMN es_transportista boolean NOT NULL DEFAULT false")
            Ejecutar(cn, "CREATE INDEX IF NOT EXISTS ix_proveedores_transportista ON cat_proveedores (es_transportista)")
        End If

        ' --- sembrar roles preexistentes (idempotente; el 2o run no encuentra nada que actualizar) ---
        If agregoMaq AndAlso Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "maq_maquiladores") Then
            ' This runs only on the call that creates es_maquilador, so a supplier whose flag was
            ' cleared by hand later is not marked again. It only ever sets the flag to true.
            Ejecutar(cn, "UPDATE cat_proveedores p SET es_maquilador=true WHERE p.es_maquilador=false AND EXISTS (SELECT 1 FROM maq_maquiladores m WHERE m.proveedor_id=p.id AND m.activo=true)")
        End If
        If agregoTransp AndAlso Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "log_embarques") AndAlso Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "log_embarques", "proveedor_id") Then
            Ejecutar(cn, "UPDATE cat_proveedores p SET es_transportista=true WHERE EXISTS (SELECT 1 FROM log_embarques e WHERE e.proveedor_id=p.id)")
        End If
    End Sub

#End Region

#Region "multiempresa terceros"

    ' cat_clientes y cat_proveedores son MULTI-EMPRESA: cada empresa tiene SU propio
    ' expediente de cliente/proveedor (RFC/razon/credito distintos por empresa). Por eso
    ' el codigo es unico por empresa, no global. La empresa en la que se da de alta el
    ' tercero se deriva automaticamente de la sucursal que operaba al crearlo; no es un
    ' campo que el usuario llene.

    Private Sub AsegurarEstructuraMultiEmpresaTerceros(cn As NpgsqlConnection)
        AsegurarEstructuraEmpresas(cn)
        For Each tabla In {"cat_clientes", "cat_proveedores"}
            If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, tabla) Then
                If Not Bitacora.ExisteColumna(cn, Conexion.BaseDatos, tabla, "empresa_id") Then
                    Ejecutar(cn, "ALTER TABLE " & tabla & " ADD COLUMN empresa_id INT NULL")
                End If
                ' filas preexistentes -> empresa 1
                Ejecutar(cn, "UPDATE " & tabla & " SET empresa_id=1 WHERE empresa_id IS NULL")
                ' Mid is 1-based, so position 5 drops the "cat_" prefix. For example,
                ' "cat_clientes" gives "uq_clientes_codigo" and "cat_proveedores" gives
                ' "uq_proveedores_codigo". Table names must keep that four-character prefix.
                Dim idxViejo = "uq_" & Mid(tabla, 5) & "_codigo" ' clientes_codigo / proveedores_codigo
                If ExisteIndice(cn, Conexion.BaseDatos, tabla, idxViejo) Then
                    ' The old global unique is dropped so the same codigo can exist in several
                    ' companies. Both index steps are checked first, so a rerun changes nothing.
                    Ejecutar(cn, "ALTER TABLE " & tabla & " DROP CONSTRAINT IF EXISTS " & idxViejo & "; DROP INDEX IF EXISTS " & idxViejo)
                End If
                Dim idxNuevo = "uq_" & Mid(tabla, 5) & "_empresa_codigo"
                If Not ExisteIndice(cn, Conexion.BaseDatos, tabla, idxNuevo) Then
                    Ejecutar(cn, "CREATE UNIQUE INDEX IF NOT EXISTS " & idxNuevo & " ON " & tabla & " (empresa_id, codigo)")
                End If
            End If
        Next
    End Sub

#End Region

#Region "multiempresa catalogos"

    ' Catalogos principales multi-empresa: su codigo/llave se define POR EMPRESA. El
    ' campo empresa_id se conserva en las tablas movimiento: solo indica a que empresa
    ' pertenece el registro, pero no es parte de UI ni de flujos del movimiento.
    ' helper: alinea una tabla al modelo empresa_id + UNIQUE (empresa_id, columna)
    Private Sub AsegurarColumnaEmpresa(cn As NpgsqlConnection, tabla As String, indiceViejo As String, indiceNuevo As String, columnaUnica As String)
        ' A missing table is skipped without error, so the list may name tables a database does
        ' not have.
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, tabla) Then Exit Sub
        If Not Bitacora.ExisteColumna(cn, Conexion.BaseDatos, tabla, "empresa_id") Then
            Ejecutar(cn, "ALTER TABLE " & tabla & " ADD COLUMN empresa_id INT NULL")
        End If
        ' The backfill also runs on every call and happens before the index change, so existing
        ' rows fall under empresa 1's (empresa_id, columna) key.
        Ejecutar(cn, "UPDATE " & tabla & " SET empresa_id=1 WHERE empresa_id IS NULL")
        MigrarIndiceUnicoEmpresa(cn, tabla, indiceViejo, indiceNuevo, columnaUnica)
    End Sub

    ' Reemplaza un UNIQUE simple por UNIQUE (empresa_id, columnaUnica). Se usa tanto
    ' para catalogos ya multiempresa con nombres viejos como para cat_articulos, cuyo
    ' indice viejo nace desde la creacion inicial pero hoy debe ser compuesto.
    Private Sub MigrarIndiceUnicoEmpresa(cn As NpgsqlConnection, tabla As String, indiceViejo As String, indiceNuevo As String, columnaUnica As String)
        If ExisteIndice(cn, Conexion.BaseDatos, tabla, indiceViejo) Then
            Ejecutar(cn, "ALTER TABLE " & tabla & " DROP CONSTRAINT IF EXISTS " & indiceViejo & "; DROP INDEX IF EXISTS " & indiceViejo)
        End If
        If Not ExisteIndice(cn, Conexion.BaseDatos, tabla, indiceNuevo) Then
            Ejecutar(cn, "CREATE UNIQUE INDEX IF NOT EXISTS " & indiceNuevo & " ON " & tabla & " (empresa_id, " & columnaUnica & ")")
        End If
    End Sub

    ' tabla, UNIQUE viejo -> UNIQUE nuevo (empresa_id, columna)
    Private Sub AsegurarEstructuraMultiEmpresaCatalogos(cn As NpgsqlConnection)
        AsegurarEstructuraEmpresas(cn)
        ' Index names are given explicitly because they do not always follow the table name. For
        ' example, cat_unidades_medida uses uq_unidades_codigo.
        Dim aplicar = {
            New With {.Tabla = "cat_impuestos", .IndiceViejo = "uq_impuestos_codigo", .IndiceNuevo = "uq_impuestos_empresa_codigo", .Columna = "codigo"},
            New With {.Tabla = "cat_formas_pago", .IndiceViejo = "uq_formas_pago_codigo", .IndiceNuevo = "uq_formas_pago_empresa_codigo", .Columna = "codigo"},
            New With {.Tabla = "cat_marcas", .IndiceViejo = "uq_marcas_nombre", .IndiceNuevo = "uq_marcas_empresa_nombre", .Columna = "nombre"},
            New With {.Tabla = "cat_zonas", .IndiceViejo = "uq_zonas_codigo", .IndiceNuevo = "uq_zonas_empresa_codigo", .Columna = "codigo"},
            New With {.Tabla = "cat_grupos_clientes", .IndiceViejo = "uq_grupos_clientes_codigo", .IndiceNuevo = "uq_grupos_clientes_empresa_codigo", .Columna = "codigo"},
            New With {.Tabla = "cat_grupos_proveedores", .IndiceViejo = "uq_grupos_proveedores_codigo", .IndiceNuevo = "uq_grupos_proveedores_empresa_codigo", .Columna = "codigo"},
            New With {.Tabla = "cat_listas_precios", .IndiceViejo = "uq_listas_precios_codigo", .IndiceNuevo = "uq_listas_precios_empresa_codigo", .Columna = "codigo"},
            New With {.Tabla = "cat_unidades_medida", .IndiceViejo = "uq_unidades_codigo", .IndiceNuevo = "uq_unidades_empresa_codigo", .Columna = "codigo"},
            New With {.Tabla = "cat_lineas_articulo", .IndiceViejo = "uq_lineas_codigo", .IndiceNuevo = "uq_lineas_empresa_codigo", .Columna = "codigo"},
            New With {.Tabla = "cat_grupos_articulo", .IndiceViejo = "uq_grupos_codigo", .IndiceNuevo = "uq_grupos_empresa_codigo", .Columna = "codigo"}
        }
        For Each tabla In aplicar
            AsegurarColumnaEmpresa(cn, tabla.Tabla, tabla.IndiceViejo, tabla.IndiceNuevo, tabla.Columna)
        Next
    End Sub

    ' cat_articulos: codigo y codigo_barras pueden repetirse entre empresas porque cada una
    ' define su propio producto/EAN, pero dentro de la empresa siguen siendo catalogo limpio.
    Private Sub AsegurarEstructuraMultiEmpresaArticulos(cn As NpgsqlConnection)
        AsegurarEstructuraEmpresas(cn)
        ' codigo goes first through AsegurarColumnaEmpresa, which creates and backfills
        ' empresa_id. The codigo_barras index below only swaps indexes and needs empresa_id to
        ' exist already.
        AsegurarColumnaEmpresa(cn, "cat_articulos", "uq_articulos_codigo", "uq_articulos_empresa_codigo", "codigo")
        MigrarIndiceUnicoEmpresa(cn, "cat_articulos", "uq_articulos_codigo_barras", "uq_articulos_empresa_codigo_barras", "codigo_barras")
    End Sub

#End Region

#Region "impuestos generalizados a 5 slots"

    ' Generaliza el esquema de impuestos: cada empresa extiende a sus articulos 5 impuestos
    ' (slots 1..5).

    Private Sub AsegurarEstructuraImpuestosGeneralizados(cn As NpgsqlConnection)

        If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_impuestos") Then
            ' slot: uso del impuesto en el slot (NO se deriva). 1=compra principal (IVA),
            ' 2=especial (IEPS), 3-5=extensiones dinamicas; puede haber varios del mismo
            ' tipo. Se backfillea a partir del tipo legacy.
            If Not Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "cat_impuestos", "slot") Then
                ' The default puts every existing tax in slot 1, and only IEPS rows are moved to
                ' slot 2. This runs only in the same call that adds the column, so slots edited
                ' later are not reset.
                Ejecutar(cn, "ALTER TABLE cat_impuestos ADD COLUMN slot smallint NOT NULL DEFAULT 1")
                Ejecutar(cn, "UPDATE cat_impuestos SET slot=2 WHERE tipo='IEPS'")
            End If
            ' incluido_en_precio se desnormaliza al signo de la tasa (mismo dato, una sola
            ' fuente de verdad):
            ' no incluido positiva -> se suma al precio; incluido negativa -> se descuenta.
            ' Se backfillea ANTES de soltar la columna.
            If Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "cat_impuestos", "incluido_en_precio") Then
                ' The sign of tasa now carries incluido_en_precio. For example, 16 with incluido=1
                ' becomes -16, and -16 with incluido=0 becomes 16. A zero rate matches neither
                ' update and stays 0. Both updates must run before the DROP, because the flag is
                ' lost afterwards.
                Ejecutar(cn, "UPDATE cat_impuestos SET tasa = -ABS(tasa) WHERE incluido_en_precio=1 AND tasa > 0")
                Ejecutar(cn, "UPDATE cat_impuestos SET tasa = ABS(tasa) WHERE incluido_en_precio=0 AND tasa < 0")
                ' Once the column is gone, the ExisteColumna check above is false, so this
                ' conversion runs at most once per database.
                Ejecutar(cn, "ALTER TABLE cat_impuestos DROP COLUMN incluido_en_precio")
            End If
            
        End If

        ' cat_articulos: impuestos 3-5 del articulo (los slots 1..2 siguen en
        ' impuesto_compra_id / impuesto_id / impuesto2_id).
        If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_articulos") Then
            For Each n In {3, 4, 5}
                If Not Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "cat_articulos", "impuesto" & n & "_id") Then
                    Ejecutar(cn, "ALTER TABLE cat_articulos ADD COLUMN impuesto" & n & "_id INT NULL")
                    Ejecutar(cn, "ALTER TABLE cat_articulos ADD CONSTRAINT fk_articulos_impuesto" & n &
                    " FOREIGN KEY (impuesto" & n & "_id) REFERENCES cat_impuestos(id) ON DELETE RESTRICT ON UPDATE CASCADE")
                End If
            Next
            ' 3-5 arrancan con ON DELETE RESTRICT; impuesto2_id se alinea aparte.
            AsegurarImpuestoArticuloNoSeBorreSolo(cn)
        End If

        ' ven_documentos_detalle: impuestos 3-5 del documento.
        ' Par id + importe por slot (como impuesto_id/2 + importe2); los importes 3-5 se
        ' congelan al guardar y no se recalculan al reimprimir.
        If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "ven_documentos_detalle") Then
            For Each n As Integer In {3, 4, 5}
                If Not Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "ven_documentos_detalle", "impuesto" & n & "_id") Then
                    Ejecutar(cn, "ALTER TABLE ven_documentos_detalle ADD COLUMN impuesto" & n & "_id INT NULL")
                End If
                If Not Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "ven_documentos_detalle", "impuesto" & n & "_importe") Then
                    ' With NOT NULL DEFAULT 0, existing detail rows get a zero amount without a
                    ' backfill.
                    Ejecutar(cn, "ALTER TABLE ven_documentos_detalle ADD COLUMN impuesto" & n & "_importe DECIMAL(18,4) NOT NULL DEFAULT 0.0000")
                End If
            Next
            ' The empty suffix gives impuesto_tasa for slot 1, so the loop covers the rates of all
            ' five slots, while the loop above adds the id and importe columns only for slots 3 to
            ' 5.
            For Each s As String In {"", "2", "3", "4", "5"}
                If Not Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "ven_documentos_detalle", "impuesto" & s & "_tasa") Then
                    Ejecutar(cn, "ALTER TABLE ven_documentos_detalle ADD COLUMN impuesto" & s & "_tasa DECIMAL(9,6) NULL")
                End If
            Next
        End If

        ' Siembra empresas existentes -> los 5 slots (IVA e IEPS activos, 3-5 libres; mismo
        ' default que empresas nuevas); idempotente (ON CONFLICT DO NOTHING).
        Dim empresas As New List(Of Integer)
        ' All ids are read and the reader is closed before any INSERT, because Npgsql does not run
        ' another command on a connection while a reader is open on it.
        Using cmdE As New NpgsqlCommand("SELECT id FROM tes_empresas", cn)
            Using rdr = cmdE.ExecuteReader
                While rdr.Read : empresas.Add(rdr.GetInt32(0)) : End While
            End Using
        End Using
        ' This is the same five-slot default as SembrarImpuestosEmpresaNueva, so existing and new
        ' companies start alike. Keep both lists in step.
        Dim sembrar = {
            New With {.Slot = 1, .Nombre = "IVA", .Activo = True},
            New With {.Slot = 2, .Nombre = "IEPS", .Activo = True},
            New With {.Slot = 3, .Nombre = "", .Activo = False},
            New With {.Slot = 4, .Nombre = "", .Activo = False},
            New With {.Slot = 5, .Nombre = "", .Activo = False}}
        For Each empId As Integer In empresas
            For Each s In sembrar
                ' ON CONFLICT DO NOTHING names no target, so any unique violation skips the row.
                ' Repeat runs add nothing only as far as a unique constraint covers empresa_id and
                ' slot.
                Using cmd As New NpgsqlCommand("INSERT INTO tes_empresas_impuestos (empresa_id, slot, nombre, activo) VALUES (@e, @s, @n, @a) ON CONFLICT DO NOTHING", cn)
                    cmd.Parameters.AddWithValue("@e", empId)
                    cmd.Parameters.AddWithValue("@s", s.Slot)
                    cmd.Parameters.AddWithValue("@n", s.Nombre)
                    cmd.Parameters.AddWithValue("@a", s.Activo)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        Next
    End Sub

#End Region

#Region "vendedores"

    Private Sub AsegurarEstructuraVendedores(cn As NpgsqlConnection)
        If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_clientes") AndAlso Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_vendedores") Then
            If Not Escalar(cn, "SELECT EXISTS (SELECT 1 FROM pg_constraint WHERE conname = 'fk_clientes_vendedor' AND conrelid = 'cat_clientes'::regclass)") Then
                ' Deleting a vendedor sets vendedor_id to null on that vendedor's clients instead
                ' of blocking the delete. Adding the constraint validates existing rows, so every
                ' non-null vendedor_id must already match a vendedor.
                Ejecutar(cn, "ALTER TABLE cat_clientes ADD CONSTRAINT fk_clientes_vendedor FOREIGN KEY (vendedor_id) REFERENCES cat_vendedores(id) ON DELETE SET NULL ON UPDATE CASCADE")
            End If
        End If
    End Sub

#End Region

#Region "multiempresa monedas"

    Private Sub AsegurarEstructuraMultiEmpresaMonedas(cn As NpgsqlConnection)
        AsegurarEstructuraEmpresas(cn)
        ' Currency codes become unique per company, with existing currencies assigned to empresa
        ' 1.
        AsegurarColumnaEmpresa(cn, "sis_monedas", "uq_monedas_codigo", "uq_monedas_empresa_codigo", "codigo")
    End Sub

#End Region

#Region "clonar catalogos empresa nueva"

    ''' <summary>
    ''' Clona a una empresa nueva (empresaId) los datos de empresa 1 (empresa default) de las
    ''' tablas catalogales de CatalogosMultiEmpresa. Por tabla, solo copia si el destino aun no
    ''' tiene filas -> nunca destruye nada.
    ''' </summary>
    Public Sub ClonarCatalogosParaEmpresaNueva(empresaId As Integer)
        ' Empresa 1 is the clone source, so there is nothing to copy for it.
        If empresaId = 1 Then Exit Sub
        ' No transaction is opened, so each table's clone commits on its own. If one fails, the
        ' earlier tables stay cloned. A rerun skips them, because they now have rows, and goes on
        ' with the rest.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' HashSet order is not defined, so no table may depend on another having been cloned
            ' first.
            For Each tabla In CatalogosMultiEmpresa
                ClonarTablaCatalogo(cn, tabla, empresaId)
            Next
            ' Tax slots are seeded after the catalogs. If the slot table is missing, this step
            ' does nothing.
            SembrarImpuestosEmpresaNueva(cn, empresaId)
        End Using
    End Sub

    ''' <summary>
    ''' Siembra los 5 slots de impuesto extensibles de una empresa nueva: el slot 1 (IVA),
    ''' el slot 2 (IEPS) y los slots 3-5 libres (para extender impuestos a sus articulos).
    ''' ON CONFLICT DO NOTHING: solo siembra slots que no existan (no toca filas que el usuario ya alteró).
    ''' </summary>
    Private Sub SembrarImpuestosEmpresaNueva(cn As NpgsqlConnection, empresaId As Integer)
        ' Skips silently when the slot table is absent, so cloning still finishes for the
        ' catalogs.
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "tes_empresas_impuestos") Then Exit Sub
        Dim sembrar = {
            New With {.Slot = 1, .Nombre = "IVA", .Activo = True},
            New With {.Slot = 2, .Nombre = "IEPS", .Activo = True},
            New With {.Slot = 3, .Nombre = "", .Activo = False},
            New With {.Slot = 4, .Nombre = "", .Activo = False},
            New With {.Slot = 5, .Nombre = "", .Activo = False}}
        For Each s In sembrar
            Using cmd As New NpgsqlCommand("INSERT INTO tes_empresas_impuestos (empresa_id, slot, nombre, activo) VALUES (@e, @s, @n, @a) ON CONFLICT DO NOTHING", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.Parameters.AddWithValue("@s", s.Slot)
                cmd.Parameters.AddWithValue("@n", s.Nombre)
                cmd.Parameters.AddWithValue("@a", s.Activo)
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Siembra las listas de precios para una empresa (ver forms/TiposPrecio.vb). Idempotente
    ''' (ON CONFLICT DO NOTHING): solo crea las que no existan para esa empresa, no toca las que
    ''' el usuario ya alteró ni crea duplicadas al correrse varias veces. No crea precios en 0:
    ''' el precio se da de alta en captura.
    ''' </summary>
    Public Sub SembrarListasPrecioEmpresa(cn As NpgsqlConnection, empresaId As Integer)
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_listas_precios") Then Exit Sub
        ' PUBLICO is the only list with EsDefault, so a company gets exactly one default list from
        ' this seed. Orden 1 to 5 sets the display order.
        Dim listas = {
            New With {.Codigo = "PUBLICO", .Nombre = "Publico", .Orden = 1, .EsDefault = True},
            New With {.Codigo = "MEDIO", .Nombre = "MedMay", .Orden = 2, .EsDefault = False},
            New With {.Codigo = "MAYOREO", .Nombre = "Mayoreo", .Orden = 3, .EsDefault = False},
            New With {.Codigo = "ESPDIST", .Nombre = "Distribuidor", .Orden = 4, .EsDefault = False},
            New With {.Codigo = "RUTA", .Nombre = "Ruta", .Orden = 5, .EsDefault = False}}
        For Each l In listas
            ' Like the tax slots, repeat runs depend on a unique constraint to skip the lists that
            ' already exist.
            Using cmd As New NpgsqlCommand("INSERT INTO cat_listas_precios (empresa_id,codigo,nombre,orden,es_default,activo) VALUES (@e, @c, @n, @o, @d, true) ON CONFLICT DO NOTHING", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.Parameters.AddWithValue("@c", l.Codigo)
                cmd.Parameters.AddWithValue("@n", l.Nombre)
                cmd.Parameters.AddWithValue("@o", l.Orden)
                cmd.Parameters.AddWithValue("@d", l.EsDefault)
                cmd.ExecuteNonQuery()
            End Using

        Next
    End Sub

    Private Sub ClonarTablaCatalogo(cn As NpgsqlConnection, tabla As String, empresaId As Integer)
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, tabla) Then Exit Sub
        ' Tables without empresa_id are not company-scoped, so they are not cloned.
        If Not Bitacora.ExisteColumna(cn, Conexion.BaseDatos, tabla, "empresa_id") Then Exit Sub

        ' columnas de dato (todo menos id/empresa_id/timestamps) para insertar por nombre
        Dim cols As New List(Of String)
        ' id, empresa_id and the timestamps are left out, so the copies get fresh ids and the
        ' defaults for those columns. Every other column is copied as is, so a copied row that
        ' stores the id of another catalog row still holds empresa 1's id.
        Using cmdCols As New NpgsqlCommand("SELECT column_name FROM information_schema.columns WHERE table_schema=current_schema() AND table_name=@tabla AND column_name NOT IN ('id','empresa_id','created_at','updated_at') ORDER BY ordinal_position", cn)
            cmdCols.Parameters.AddWithValue("@tabla", tabla)
            Using rdr = cmdCols.ExecuteReader
                While rdr.Read : cols.Add(rdr.GetString(0)) : End While
            End Using
        End Using
        ' With no data columns, the statement would have an empty list after empresa_id, so the
        ' table is skipped.
        If cols.Count = 0 Then Exit Sub
        ' The same column list is used in the INSERT target and in the SELECT, so values line up
        ' by position. ordinal_position keeps the order stable.
        Dim lista = String.Join(",", cols)

        ' inserta empresa1->empresaId solo si el destino aun no tiene filas (NOT EXISTS) -> nunca borra nada
        Dim sql = "INSERT INTO " & tabla & " (empresa_id," & lista & ") " &
         "SELECT @empresaId," & lista & " FROM " & tabla & " o WHERE o.empresa_id=1 " &
         "AND NOT EXISTS (SELECT 1 FROM " & tabla & " x WHERE x.empresa_id=@empresaId)"
        Using cmd As New NpgsqlCommand(sql, cn)
            cmd.Parameters.AddWithValue("@empresaId", empresaId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

#End Region

#Region "limpieza de kepler"

    ' kepler_tabla/kepler_campo_clave son columnas de referencia cruzada a tablas legacy
    ' que ya no existen; se eliminan para los catalogos involucrados.
    Private Sub AsegurarLimpiezaColumnasReferenciaExterna(cn As NpgsqlConnection)
        ' Each column is dropped only if it exists, so a table that kept just one of the two is
        ' still cleaned.
        For Each tabla In {"cat_articulos", "cat_unidades_medida", "cat_lineas_articulo", "cat_grupos_articulo", "cat_clientes", "cat_proveedores"}
            If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, tabla) Then
                If Bitacora.ExisteColumna(cn, Conexion.BaseDatos, tabla, "kepler_tabla") Then
                    Ejecutar(cn, "ALTER TABLE " & tabla & " DROP COLUMN kepler_tabla")
                End If
                If Bitacora.ExisteColumna(cn, Conexion.BaseDatos, tabla, "kepler_campo_clave") Then
                    Ejecutar(cn, "ALTER TABLE " & tabla & " DROP COLUMN kepler_campo_clave")
                End If
            End If
        Next
    End Sub

#End Region

#Region "imagenes de las lineas de articulo"

    Private Sub AsegurarEstructuraImagenesLineas(cn As NpgsqlConnection)
        If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_lineas_articulo") Then
        End If
    End Sub

#End Region

#Region "limites de inventario"

    ' Limites min/max de reorden de inventario por Articulo x Almacen
    Private Sub AsegurarEstructuraLimitesInventario(cn As NpgsqlConnection)
        If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_existencias_articulo") Then
        End If
    End Sub
#End Region

#Region "passwords con sal"

    Private Sub AsegurarPasswordsConSal(cn As NpgsqlConnection)
    End Sub

#End Region

#Region "bascula POS"

    ' Bascula POS: marca de unidad de pesaje (KG) y soporte de articulos pesados.
    Private Sub AsegurarEstructuraBasculaPos(cn As NpgsqlConnection)
        ' requiere_bascula: KG es la unica unidad pesable en ventas
        If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_unidades_medida") Then
            ' Exact match on codigo 'KG'. The requiere_bascula=false guard makes a rerun update no
            ' rows.
            Ejecutar(cn, "UPDATE cat_unidades_medida SET requiere_bascula=true WHERE codigo='KG' AND requiere_bascula=false")
        End If
    End Sub

    Private Sub AsegurarEstructuraArticuloBascula(cn As NpgsqlConnection)
        If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_articulos") Then
        End If
    End Sub

#End Region


End Module
