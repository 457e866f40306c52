' Idempotent schema and seed steps for a PostgreSQL point-of-sale database, each run over an open
' Npgsql connection. Most steps first ask Bitacora (or ExisteIndice) whether a table, column or
' index exists, or use NOT EXISTS / ON CONFLICT, before issuing ALTER, CREATE INDEX, INSERT or
' UPDATE through Ejecutar, so a rerun skips work already done. The treasury path seeds banks, adds
' the terminal-commission flag to payment forms, creates per-branch cash and bank repositories,
' links them to ledger accounts and branches, and gives bank repositories default commissions. The
' inventory and CxC/CxP entry points change structure on one connection and then seed on a second
' one. Console helpers report row counts and print the chart of accounts as an indented tree.
Imports Npgsql

Partial Public Module SistemaBootstrap
    ''' <summary>
    ''' Can be called on its own; it does nothing when the flag column is missing, so callers that
    ''' may run before the column exists are harmless.
    ''' </summary>
    Friend Sub AsegurarFormasPagoCausanComision(cn As NpgsqlConnection)
        'Marca TDC/TDD como causantes de comisión para el cálculo cuando aún no hay marcaciones.
        If Bitacora.ExisteColumna(cn, BaseDatos, "cat_formas_pago", "causa_comision_terminal") Then
            ' The NOT EXISTS guard makes this a one-time default: once any payment form is
            ' flagged, later runs leave every flag as it is. If someone unflags TDC and flags
            ' another form, the choice survives. If every flag is cleared, the next run flags TDC
            ' and TDD again.
            Ejecutar(cn, "UPDATE cat_formas_pago SET causa_comision_terminal=true
                      WHERE codigo IN ('TDC','TDD')
                        AND NOT EXISTS (SELECT 1 FROM cat_formas_pago WHERE causa_comision_terminal=true)")
        End If
    End Sub

    '==========================================================================
    '  BANCOS Y TERMINALES (DATOS)
    '  Catálogo de bancos mexicanos y formas de pago que causan comisión
    '  de terminal.
    '==========================================================================
    Private Sub AsegurarBancosYTerminales(cn As NpgsqlConnection)
        ' Bank seeding does not depend on the commission column, so it runs first and
        ' unconditionally.
        SembrarBancosMexico(cn)
        ' The new column defaults to false, so every existing payment form starts unflagged. That
        ' leaves no row with true, which lets the following call apply the TDC/TDD default.
        If Not Bitacora.ExisteColumna(cn, BaseDatos, "cat_formas_pago", "causa_comision_terminal") Then
            Ejecutar(cn, "ALTER TABLE cat_formas_pago ADD COLUMN causa_comision_terminal boolean NOT NULL DEFAULT false")
        End If
        ' Must run after the ALTER above; otherwise the flag column check inside it fails and
        ' nothing is marked.
        AsegurarFormasPagoCausanComision(cn)
        AsegurarTiposMovimientoTesoreria(cn)
        AsegurarConciliacionBancaria(cn)
    End Sub

    Private Sub AsegurarConciliacionBancaria(cn As NpgsqlConnection)
        ' DESCONTINUADO: no existe la relación bancaria con movimientos de tesorería.
        ' La conciliación contable puede construirse externamente, si se desea, sin afectar el motor central.
        If Not Bitacora.ExisteTabla(cn, BaseDatos, "tes_movimientos_tesoreria") Then Exit Sub
    End Sub
    Private Sub AsegurarTiposMovimientoTesoreria(cn As NpgsqlConnection)
        If Not Bitacora.ExisteTabla(cn, BaseDatos, "tes_movimientos_tesoreria") Then Exit Sub
    End Sub
    ''' <summary>
    ''' Requires both the commission table and the flag column. Without the column it exits, so it
    ''' depends on AsegurarBancosYTerminales having added it earlier.
    ''' </summary>
    Private Sub AsegurarComisionesDeCuentasBanco(cn As NpgsqlConnection)
        ' 3.2: Por omisión, las cuentas de banco de las sucursales adoptan una comisión de
        ' 2.99 % + IVA 16 %, aplicable a las formas de pago que causan comisión; el negocio la ajusta al aperturar.
        If Not Bitacora.ExisteTabla(cn, BaseDatos, "tes_repositorio_comisiones") Then Exit Sub
        If Not Bitacora.ExisteColumna(cn, BaseDatos, "cat_formas_pago", "causa_comision_terminal") Then Exit Sub
        ' The invariant culture writes the decimals as 2.99 and 16. A Spanish culture would emit
        ' 2,99, which would split into two SQL values.
        Dim ci = System.Globalization.CultureInfo.InvariantCulture
        ' The CROSS JOIN yields one row per BANCO repository and active commission-causing form,
        ' skipping pairs already present. Example: 3 branches with BAN- and BAN2- give 6 bank
        ' repositories; with TDC and TDD flagged, the first run inserts 12 rows and a rerun
        ' inserts 0.
        Ejecutar(cn, "INSERT INTO tes_repositorio_comisiones (repositorio_id, forma_pago_id, comision_porcentaje, comision_fija, comision_iva_tasa)
SELECT r.id, fp.id, " & 2.99D.ToString(ci) & ", 0, " & 16D.ToString(ci) & "
FROM tes_repositorios_financieros r
CROSS JOIN cat_formas_pago fp
WHERE r.tipo = 'BANCO' AND fp.causa_comision_terminal = true AND fp.activo = true
  AND NOT EXISTS (SELECT 1 FROM tes_repositorio_comisiones c WHERE c.repositorio_id = r.id AND c.forma_pago_id = fp.id)")
    End Sub

    ''' <summary>Catálogo básico de instituciones de crédito (clave SAT | nombre). Idempotente.</summary>
    Private Sub SembrarBancosMexico(cn As NpgsqlConnection)
        ' Each entry is "key|name", split on the single pipe below; names therefore must not
        ' contain '|'.
        Dim bancos() As String = {
            "002|BANAMEX", "006|BANCOMEXT", "009|BANOBRAS", "012|BBVA MEXICO", "014|SANTANDER",
            "019|BANJERCITO", "021|HSBC", "030|BANCO DEL BAJIO", "036|INBURSA", "042|MIFEL",
            "044|SCOTIABANK", "058|BANREGIO", "059|INVEX", "060|BANSI", "062|AFIRME",
            "072|BANORTE", "103|AMERICAN EXPRESS", "106|BANK OF AMERICA", "110|JP MORGAN", "112|BMONEX",
            "113|VE POR MAS", "127|BANCO AZTECA", "128|AUTOFIN", "129|BARCLAYS", "130|COMPARTAMOS",
            "132|MULTIVA", "133|ACTINVER", "135|NAFIN", "136|INTERCAM", "137|BANCOPPEL",
            "140|CONSUBANCO", "141|VOLKSWAGEN BANK", "143|CIBANCO", "145|BBASE", "147|BANKAOOL",
            "148|PAGATODO", "150|BANCO INMOBILIARIO MEXICANO", "151|BANCO DONDE", "152|BANCREA", "155|ICBC",
            "156|SABADELL", "166|BANCO DEL BIENESTAR", "646|STP", "670|LIBERTAD SERVICIOS FINANCIEROS",
            "677|CAJA POPULAR MEXICANA", "691|NU MEXICO", "999|OTRO / NO IDENTIFICADO"}
        For Each b As String In bancos
            Dim p = b.Split("|"c)
            ' ON CONFLICT (nombre) needs a unique constraint on cat_bancos.nombre. On conflict,
            ' COALESCE keeps an existing clave_sat and fills it only when it is null, so edited
            ' keys are not overwritten. Apostrophes in names are doubled for the SQL literal.
            Ejecutar(cn, "INSERT INTO cat_bancos (clave_sat, nombre) VALUES ('" & p(0) & "','" & p(1).Replace("'", "''") & "') ON CONFLICT (nombre) DO UPDATE SET clave_sat = COALESCE(cat_bancos.clave_sat, EXCLUDED.clave_sat)")
        Next
    End Sub

    ''' <summary>
    ''' Step order matters. Dangling links are cleared first so the relinking at the end, which only
    ''' touches NULL links, can repair them. Repositories are created before ledger accounts and
    ''' branch links are assigned.
    ''' </summary>
    Friend Sub AsegurarRepositoriosFinancierosBase(cn As NpgsqlConnection)
        ' Crea de forma idempotente la caja de efectivo, un banco base y un banco secundario por cada
        ' sucursal, enlazados a las cuentas del catálogo contable ('1100' Efectivo/cajas y '1105' Bancos
        ' nacionales). Es la base del módulo de Tesorería (alta de repositorios de dinero).
        If Not Bitacora.ExisteTabla(cn, BaseDatos, "tes_repositorios_financieros") Then Exit Sub
        'Repara referencias inválidas antes de vincular bancos y cajas.
        If Bitacora.ExisteColumna(cn, BaseDatos, "sis_sucursales", "repositorio_banco_id") Then
            ' A branch pointing to a deleted repository gets its link reset to NULL, so the later
            ' UPDATE treats it as unlinked and points it at an existing bank.
            Ejecutar(cn, "UPDATE sis_sucursales s SET repositorio_banco_id = NULL
WHERE s.repositorio_banco_id IS NOT NULL
  AND NOT EXISTS (SELECT 1 FROM tes_repositorios_financieros r WHERE r.id = s.repositorio_banco_id)")
        End If
        If Bitacora.ExisteColumna(cn, BaseDatos, "sis_sucursales", "repositorio_caja_id") Then
            Ejecutar(cn, "UPDATE sis_sucursales s SET repositorio_caja_id = NULL
WHERE s.repositorio_caja_id IS NOT NULL
  AND NOT EXISTS (SELECT 1 FROM tes_repositorios_financieros r WHERE r.id = s.repositorio_caja_id)")
        End If
        ' Read once and concatenated into all three INSERTs, so every repository created in this
        ' run gets the same currency.
        Dim monedaId = CajaPos.ObtenerMonedaPredeterminadaId(cn, Nothing)
        ' The code CEF-<branch id> is the idempotency key: a branch gets a cash repository only if
        ' no repository has that code. The responsible user is the lowest-id active user whose
        ' profile code is GERENTE, or NULL when none exists. A branch without empresa_id is
        ' assigned company 1.
        Ejecutar(cn, "INSERT INTO tes_repositorios_financieros (empresa_id, sucursal_id, tipo, codigo, nombre, moneda_id, responsable_usuario_id)
SELECT COALESCE(s.empresa_id,1), s.id, 'CAJA_EFECTIVO_SUCURSAL', CONCAT('CEF-', s.id), CONCAT('Caja Efectivo ', s.nombre), " & monedaId & ",
       (SELECT u.id FROM sis_usuarios u INNER JOIN sis_perfiles p ON p.id = u.perfil_id
         WHERE p.codigo = 'GERENTE' AND u.activo = true ORDER BY u.id LIMIT 1)
FROM sis_sucursales s
WHERE NOT EXISTS (SELECT 1 FROM tes_repositorios_financieros r WHERE r.codigo = CONCAT('CEF-', s.id))")
        ' Same pattern keyed on BAN-<branch id>. No responsible user is set for bank repositories.
        Ejecutar(cn, "INSERT INTO tes_repositorios_financieros (empresa_id, sucursal_id, tipo, codigo, nombre, moneda_id)
SELECT COALESCE(s.empresa_id,1), s.id, 'BANCO', CONCAT('BAN-', s.id), CONCAT('Banco ', s.nombre), " & monedaId & "
FROM sis_sucursales s
WHERE NOT EXISTS (SELECT 1 FROM tes_repositorios_financieros r WHERE r.codigo = CONCAT('BAN-', s.id))")
        ' Repara repositorios antiguos creados sin sucursal para que puedan servir a su punto.
        Ejecutar(cn, "
UPDATE tes_repositorios_financieros r
   SET sucursal_id = s.id
  FROM sis_sucursales s
 WHERE r.sucursal_id IS NULL
   AND r.codigo IN (CONCAT('CEF-', s.id), CONCAT('BAN-', s.id), CONCAT('BAN2-', s.id))")
        ' Secondary bank keyed on BAN2-. It is inserted after BAN- and after the repair UPDATE,
        ' which already covers BAN2- codes left without a branch.
        Ejecutar(cn, "INSERT INTO tes_repositorios_financieros (empresa_id, sucursal_id, tipo, codigo, nombre, moneda_id)
SELECT COALESCE(s.empresa_id,1), s.id, 'BANCO', CONCAT('BAN2-', s.id), CONCAT('Banco secundario ', s.nombre), " & monedaId & "
FROM sis_sucursales s
WHERE NOT EXISTS (SELECT 1 FROM tes_repositorios_financieros r WHERE r.codigo = CONCAT('BAN2-', s.id))")
        ' Enlace a cuentas contables de detalle ('1100' cajas y '1105' bancos).
        Ejecutar(cn, "UPDATE tes_repositorios_financieros r
SET cuenta_contable_id = c.id
FROM tes_cuentas_contables c
WHERE c.codigo = '1100' AND c.acepta_movimientos = true
  AND r.cuenta_contable_id IS NULL AND r.tipo = 'CAJA_EFECTIVO_SUCURSAL'")
        ' The same rule for BANCO repositories: all of them, primary and secondary, get the '1105'
        ' account.
        Ejecutar(cn, "UPDATE tes_repositorios_financieros r
SET cuenta_contable_id = c.id
FROM tes_cuentas_contables c
WHERE c.codigo = '1105' AND c.acepta_movimientos = true
  AND r.cuenta_contable_id IS NULL AND r.tipo = 'BANCO'")
        ' The cash link takes the lowest-id cash repository of the branch. The EXISTS clause keeps
        ' the branch's link NULL, rather than writing NULL explicitly, when the branch has no cash
        ' repository.
        Ejecutar(cn, "UPDATE sis_sucursales s SET repositorio_caja_id =
(SELECT r.id FROM tes_repositorios_financieros r WHERE r.sucursal_id = s.id AND r.tipo='CAJA_EFECTIVO_SUCURSAL' ORDER BY r.id LIMIT 1)
WHERE s.repositorio_caja_id IS NULL
  AND EXISTS (SELECT 1 FROM tes_repositorios_financieros r2 WHERE r2.sucursal_id = s.id AND r2.tipo='CAJA_EFECTIVO_SUCURSAL')")
        ' Comisiones por omisión de las cuentas de banco y enlace del banco principal de cada sucursal.
        AsegurarComisionesDeCuentasBanco(cn)
        If Bitacora.ExisteColumna(cn, BaseDatos, "sis_sucursales", "repositorio_banco_id") Then
            ' Only active BANCO repositories qualify, and the lowest id wins. When BAN- and BAN2-
            ' were both created in this run, BAN- was inserted first.
            Ejecutar(cn, "UPDATE sis_sucursales s SET repositorio_banco_id =
(SELECT r.id FROM tes_repositorios_financieros r WHERE r.sucursal_id = s.id AND r.tipo='BANCO' AND r.activo=true ORDER BY r.id LIMIT 1)
WHERE s.repositorio_banco_id IS NULL
  AND EXISTS (SELECT 1 FROM tes_repositorios_financieros r2 WHERE r2.sucursal_id = s.id AND r2.tipo='BANCO' AND r2.activo=true)")
        End If
    End Sub

    Private Sub AsegurarRestoEstructuraTesoreria(cn As NpgsqlConnection)
        ' Each column is added only when both the table and the column check allow it, so a
        ' database without the table is skipped rather than failing.
        If Bitacora.ExisteTabla(cn, BaseDatos, "ven_caja_movimientos") _
           AndAlso Not Bitacora.ExisteColumna(cn, BaseDatos, "ven_caja_movimientos", "concepto_gasto_id") Then
            Ejecutar(cn, "ALTER TABLE ven_caja_movimientos ADD COLUMN concepto_gasto_id INT NULL")
        End If
        If Bitacora.ExisteTabla(cn, BaseDatos, "ven_caja_movimientos") _
           AndAlso Not Bitacora.ExisteColumna(cn, BaseDatos, "ven_caja_movimientos", "usuario_autorizo_id") Then
            ' Column and foreign key go in one ALTER. Deleting a user sets usuario_autorizo_id to
            ' NULL instead of blocking the delete.
            Ejecutar(cn, "ALTER TABLE ven_caja_movimientos ADD COLUMN usuario_autorizo_id INT NULL, ADD CONSTRAINT fk_caja_movimientos_autorizo FOREIGN KEY (usuario_autorizo_id) REFERENCES sis_usuarios(id) ON DELETE SET NULL ON UPDATE CASCADE")
        End If
        If Bitacora.ExisteTabla(cn, BaseDatos, "ven_caja_movimientos") AndAlso Not ExisteIndice(cn, BaseDatos, "ven_caja_movimientos", "ix_caja_movimientos_fecha") Then
            Ejecutar(cn, "CREATE INDEX ix_caja_movimientos_fecha ON ven_caja_movimientos (fecha)")
        End If
        If Bitacora.ExisteTabla(cn, BaseDatos, "cat_cajas") _
           AndAlso Not Bitacora.ExisteColumna(cn, BaseDatos, "cat_cajas", "acepta_gastos") Then
            Ejecutar(cn, "ALTER TABLE cat_cajas ADD COLUMN acepta_gastos boolean NOT NULL DEFAULT false")
        End If
        If Bitacora.ExisteTabla(cn, BaseDatos, "cat_cajas") _
           AndAlso Not Bitacora.ExisteColumna(cn, BaseDatos, "cat_cajas", "acepta_pago_proveedores") Then
            Ejecutar(cn, "ALTER TABLE cat_cajas ADD COLUMN acepta_pago_proveedores boolean NOT NULL DEFAULT false")
        End If
        If Bitacora.ExisteTabla(cn, BaseDatos, "cat_cajas") _
           AndAlso Not Bitacora.ExisteColumna(cn, BaseDatos, "cat_cajas", "recordatorio_retiro_activo") Then
            ' The three reminder columns are added together, so the presence of
            ' recordatorio_retiro_activo is taken to mean all three exist.
            Ejecutar(cn, "ALTER TABLE cat_cajas ADD COLUMN recordatorio_retiro_activo boolean NOT NULL DEFAULT false, ADD COLUMN recordatorio_retiro_monto DECIMAL(14,2) NOT NULL DEFAULT 0, ADD COLUMN recordatorio_retiro_restrictivo boolean NOT NULL DEFAULT false")
        End If
        If Bitacora.ExisteTabla(cn, BaseDatos, "ven_tipos_documento") Then
            If Bitacora.ExisteColumna(cn, BaseDatos, "ven_tipos_documento", "modulo_codigo") Then
                ' The backslash escapes the underscore, so only codes starting with the literal
                ' "TES_" match: TES_GASTO matches, TESX1 does not. Rows that already have a module
                ' are kept.
                Ejecutar(cn, "UPDATE ven_tipos_documento SET modulo_codigo='TESORERIA' WHERE codigo LIKE 'TES\_%' AND modulo_codigo IS NULL")
            End If
            If Bitacora.ExisteTabla(cn, BaseDatos, "tes_cuentas_contables") Then
                Dim tid As Integer? = Nothing
                ' Each lookup turns a missing row or NULL into Nothing, so the block below can
                ' test that all three ids were found.
                Using cm = New NpgsqlCommand("SELECT id FROM ven_tipos_documento WHERE codigo='AS0201'", cn)
                    Dim x As Object = cm.ExecuteScalar
                    tid = If(x Is Nothing OrElse IsDBNull(x), Nothing, CType(Convert.ToInt32(x), Integer?))
                End Using
                Dim gasto As Integer? = Nothing, prov As Integer? = Nothing
                Using cm = New NpgsqlCommand("SELECT id FROM tes_cuentas_contables WHERE codigo='6100'", cn)
                    Dim x As Object = cm.ExecuteScalar
                    gasto = If(x Is Nothing OrElse IsDBNull(x), Nothing, CType(Convert.ToInt32(x), Integer?))
                End Using
                Using cm = New NpgsqlCommand("SELECT id FROM tes_cuentas_contables WHERE codigo='2100'", cn)
                    Dim x As Object = cm.ExecuteScalar
                    prov = If(x Is Nothing OrElse IsDBNull(x), Nothing, CType(Convert.ToInt32(x), Integer?))
                End Using
                ' The accounting setup runs only when the document type and both accounts exist;
                ' if any is missing, nothing is written and a later run can finish it.
                If tid IsNot Nothing AndAlso gasto IsNot Nothing AndAlso prov IsNot Nothing Then
                    Ejecutar(cn, "UPDATE ven_tipos_documento SET afecta_contabilidad=true WHERE id=" & tid.Value)
                    ' The two entry lines are inserted only when the document type has no entry
                    ' lines at all, so existing configuration is never duplicated or replaced.
                    Using cmC = New NpgsqlCommand("SELECT COUNT(*) FROM cat_tipos_documento_polizas WHERE tipo_documento_id=@t", cn)
                        cmC.Parameters.AddWithValue("@t", tid.Value)
                        If Convert.ToInt32(cmC.ExecuteScalar) = 0 Then
                            Ejecutar(cn, "INSERT INTO cat_tipos_documento_polizas (tipo_documento_id, cuenta_contable_id, naturaleza, origen_monto, concepto, orden) VALUES (" & tid.Value & ", " & gasto.Value & ", 'CARGO', 'TOTAL', 'Cargo a proveedor', 1)")
                            Ejecutar(cn, "INSERT INTO cat_tipos_documento_polizas (tipo_documento_id, cuenta_contable_id, naturaleza, origen_monto, concepto, orden) VALUES (" & tid.Value & ", " & prov.Value & ", 'ABONO', 'TOTAL', 'Cargo a proveedor', 2)")
                        End If
                    End Using
                End If
                ' Reached only when both ven_tipos_documento and tes_cuentas_contables exist.
                AsegurarEstructuraGastos(cn)
            End If
        End If
    End Sub

    Private Sub AsegurarEstructuraGastos(cn As NpgsqlConnection)
        AsegurarTiposMovimientoTesoreria(cn)
        If Bitacora.ExisteTabla(cn, BaseDatos, "ven_documentos") _
           AndAlso Not Bitacora.ExisteColumna(cn, BaseDatos, "ven_documentos", "concepto_gasto_id") Then
            Ejecutar(cn, "ALTER TABLE ven_documentos ADD COLUMN concepto_gasto_id INT NULL")
        End If
    End Sub

    '==========================================================================
    '  MODO CONSOLA (estilo modo SQL) - estado del módulo de tesorería
    '==========================================================================
    Public Sub ImprimirEstadoTesoreriaPos()
        Console.Write(ObtenerEstadoTesoreriaPos())
    End Sub
    ''' <summary>
    ''' Builds the report as a string so the console printer and any other caller share it.
    ''' </summary>
    Public Function ObtenerEstadoTesoreriaPos() As String
        Dim sb As New System.Text.StringBuilder
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            sb.AppendLine("Base: " & Conexion.BaseDatos)
            ' A missing table is reported as text instead of being counted, so the report also
            ' works on partially built databases.
            For Each t In {"tes_empresas", "tes_cuentas_contables", "tes_polizas", "tes_polizas_detalle", "tes_repositorios_financieros", "tes_movimientos_tesoreria"}
                If Not Bitacora.ExisteTabla(cn, BaseDatos, t) Then
                    sb.AppendLine(t & ": no existe")
                    Continue For
                End If
                Using c = New NpgsqlCommand("SELECT COUNT(*) FROM " & t, cn)
                    ' COUNT(*) is bigint; Convert.ToInt32 throws OverflowException above
                    ' Int32.MaxValue. A missing table is reported as missing.
                    sb.AppendLine(t & ": " & Convert.ToInt32(c.ExecuteScalar).ToString)
                End Using
            Next
        End Using
        Return sb.ToString
    End Function

    Public Sub ImprimirCatalogoContable()
        ' Árbol jerárquico: nivel 1 = raíz; las de detalle (acepta_movimientos=true) son las que reciben asientos.
        Dim sb As New System.Text.StringBuilder
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The recursive CTE starts from root accounts (parent_id NULL) and adds children level
            ' by level. ruta_orden joins codes with '/', so sorting it as text puts each child
            ' right after its parent: 1000, 1000/1100, 1000/1105, 2000. Accounts whose parent
            ' chain never reaches a root are not listed.
            Dim sql = "WITH RECURSIVE arbol AS (
    SELECT id, codigo, nombre, tipo_cuenta, naturaleza, acepta_movimientos, parent_id, 1 AS nivel, codigo AS ruta_orden
    FROM tes_cuentas_contables
    WHERE parent_id IS NULL
    UNION ALL
    SELECT c.id, c.codigo, c.nombre, c.tipo_cuenta, c.naturaleza, c.acepta_movimientos, c.parent_id, a.nivel + 1, CONCAT(a.ruta_orden, '/', c.codigo)
    FROM tes_cuentas_contables c
    INNER JOIN arbol a ON a.id = c.parent_id
)
SELECT CONCAT(REPEAT('  ', nivel - 1), codigo, ' ', nombre) linea, tipo_cuenta, naturaleza, acepta_movimientos, nivel
FROM arbol
ORDER BY ruta_orden"
            Using cmd = New NpgsqlCommand(sql, cn)
                Using dr = cmd.ExecuteReader
                    While dr.Read
                        sb.AppendLine(dr.GetString(0).PadRight(45) & dr.GetString(1).PadRight(10) & dr.GetString(2).PadRight(11) & If(dr.GetBoolean(3), "movto", "resumen") & "  (nivel " & dr.GetInt32(4) & ")")
                    End While
                End Using
            End Using
        End Using
        Console.Write(sb.ToString)
    End Sub
    '==========================================================================
    '  INVENTARIO: estructura de almacenes, detalle de documentos
    '  (factor de conversión, kits y promociones) y presentaciones.
    '--------------------------------------------------------------------------

    Public Sub AplicarInventarioPos()
        ' Structure changes use this connection. Seeding opens a fresh one after it is disposed.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Steps run in this order on the same connection; each checks its own tables and
            ' columns.
            AsegurarEstructuraAlmacenes(cn)
            AsegurarColumnaTipoMovimientoInventario(cn)
            AsegurarEstructuraMovimientosInventarioUnidad(cn)
            AsegurarEstructuraDetalleFactorConversion(cn)
            AsegurarEstructuraKits(cn)
            AsegurarEstructuraPresentacionesConversion(cn)
            Console.WriteLine("Inventario aplicado.")
        End Using

        ' SembrarDatosIniciales runs after every structure step above has finished.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            SembrarDatosIniciales(cn)
        End Using
    End Sub

    Private Sub AsegurarColumnaTipoMovimientoInventario(cn As NpgsqlConnection)
        ' DESCONTINUADO: tes_tipos_movimiento no es catálogo autorizado.
    End Sub

    Private Sub AsegurarEstructuraMovimientosInventarioUnidad(cn As NpgsqlConnection)
        ' DESCONTINUADO: sin cambios de estructura en inv_movimientos_inventario.
        If Not Bitacora.ExisteTabla(cn, BaseDatos, "inv_movimientos_inventario") Then Exit Sub
    End Sub

    Private Sub AsegurarEstructuraKits(cn As NpgsqlConnection)
        ' Los kits son presentaciones comerciales: sus componentes se desglosan como líneas de menudeo.
        ' ven_documentos_detalle conserva el padre del kit y el grupo de sus componentes.
        If Not Bitacora.ExisteTabla(cn, BaseDatos, "ven_documentos_detalle") Then Exit Sub
        If Not Bitacora.ExisteColumna(cn, BaseDatos, "ven_documentos_detalle", "kit_articulo_id") Then
            Ejecutar(cn, "ALTER TABLE ven_documentos_detalle ADD COLUMN kit_articulo_id INT NULL")
        End If
        If Not Bitacora.ExisteColumna(cn, BaseDatos, "ven_documentos_detalle", "kit_grupo") Then
            Ejecutar(cn, "ALTER TABLE ven_documentos_detalle ADD COLUMN kit_grupo INT NULL")
        End If
        ' IF NOT EXISTS makes the index creation safe on reruns without a separate ExisteIndice
        ' check.
        Ejecutar(cn, "CREATE INDEX IF NOT EXISTS ix_documentos_detalle_kit ON ven_documentos_detalle (documento_id, kit_articulo_id, kit_grupo)")
        If Not Bitacora.ExisteColumna(cn, BaseDatos, "ven_documentos_detalle", "promocion_id") Then
            Ejecutar(cn, "ALTER TABLE ven_documentos_detalle ADD COLUMN promocion_id INT NULL")
        End If
        If Not Bitacora.ExisteColumna(cn, BaseDatos, "ven_documentos_detalle", "promocion_tomado") Then
            ' NOT NULL DEFAULT 0 fills every existing detail row with 0 when the column is added.
            Ejecutar(cn, "ALTER TABLE ven_documentos_detalle ADD COLUMN promocion_tomado NUMERIC(18,6) NOT NULL DEFAULT 0")
        End If
        Ejecutar(cn, "CREATE INDEX IF NOT EXISTS ix_documentos_detalle_promocion ON ven_documentos_detalle (promocion_id)")
    End Sub

    Private Sub AsegurarEstructuraDetalleFactorConversion(cn As NpgsqlConnection)
        ' Nueva columna factor_conversion en el detalle de documentos. El
        ' backfill solo cubre la adopción desde modelos anteriores.
        If Not Bitacora.ExisteTabla(cn, BaseDatos, "ven_documentos_detalle") Then Exit Sub
        ' Exiting when the column exists means both backfills below run only once, in the same run
        ' that creates the column.
        If Bitacora.ExisteColumna(cn, BaseDatos, "ven_documentos_detalle", "factor_conversion") Then Exit Sub

        Ejecutar(cn, "ALTER TABLE ven_documentos_detalle ADD COLUMN factor_conversion DECIMAL(18,6) NULL")
        ' The factor is cantidad / cantidad_unidad_original per document and article, and is set
        ' only when every movement gives the same value after rounding to 6 decimals. Example:
        ' movements 12/1 and 24/2 both give 12, so the factor is 12.000000; movements 12/1 and
        ' 10/1 give two values and the row stays NULL. Zero or NULL originals are excluded to
        ' avoid division by zero.
        Ejecutar(cn, "UPDATE ven_documentos_detalle dd
SET factor_conversion = m.factor
FROM (
  SELECT documento_id, articulo_id, ROUND(MIN(cantidad / cantidad_unidad_original), 6) factor
  FROM inv_movimientos_inventario
  WHERE documento_id IS NOT NULL AND cantidad_unidad_original IS NOT NULL AND cantidad_unidad_original <> 0
  GROUP BY documento_id, articulo_id
  HAVING COUNT(DISTINCT ROUND(cantidad / cantidad_unidad_original, 6)) = 1
) m
WHERE m.documento_id = dd.documento_id AND m.articulo_id = dd.articulo_id
  AND dd.factor_conversion IS NULL")
        ' Runs after the movement-based fill. Rows still NULL whose unit is empty or the article's
        ' base unit get 1; other units stay NULL.
        Ejecutar(cn, "UPDATE ven_documentos_detalle dd
SET factor_conversion = 1.000000
FROM cat_articulos a
WHERE a.id = dd.articulo_id
  AND dd.factor_conversion IS NULL AND (dd.unidad_id IS NULL OR dd.unidad_id = a.unidad_base_id)")
    End Sub

    Private Sub AsegurarEstructuraPresentacionesConversion(cn As NpgsqlConnection)
        ' Indirectos, maniobras, agrupador y conversión de ventas: estructura con bases neutras y trazabilidad.
        For Each colImp In New String() {"indirectos_importe", "maniobras_importe"}
            If Bitacora.ExisteTabla(cn, BaseDatos, "ven_documentos") AndAlso Not Bitacora.ExisteColumna(cn, BaseDatos, "ven_documentos", colImp) Then
                Ejecutar(cn, "ALTER TABLE ven_documentos ADD COLUMN " & colImp & " DECIMAL(18,4) NOT NULL DEFAULT 0")
            End If
        Next
        If Bitacora.ExisteTabla(cn, BaseDatos, "sis_sucursales") AndAlso Not Bitacora.ExisteColumna(cn, BaseDatos, "sis_sucursales", "catalogo_solo_con_existencia") Then
            Ejecutar(cn, "ALTER TABLE sis_sucursales ADD COLUMN catalogo_solo_con_existencia boolean NOT NULL DEFAULT false")
        End If
        ' The index is created only together with the column; if the column already exists, the
        ' index is not checked here.
        If Bitacora.ExisteTabla(cn, BaseDatos, "cat_articulos") AndAlso Not Bitacora.ExisteColumna(cn, BaseDatos, "cat_articulos", "agrupador_id") Then
            Ejecutar(cn, "ALTER TABLE cat_articulos ADD COLUMN agrupador_id INT NULL")
            Ejecutar(cn, "CREATE INDEX IF NOT EXISTS ix_articulos_agrupador ON cat_articulos (agrupador_id)")
        End If
        If Bitacora.ExisteTabla(cn, BaseDatos, "cat_existencias_articulo") AndAlso Not Bitacora.ExisteColumna(cn, BaseDatos, "cat_existencias_articulo", "factor_real_promedio") Then
            Ejecutar(cn, "ALTER TABLE cat_existencias_articulo ADD COLUMN factor_real_promedio DECIMAL(18,6) NULL")
        End If
        If Bitacora.ExisteTabla(cn, BaseDatos, "ven_documentos_detalle") AndAlso Not Bitacora.ExisteColumna(cn, BaseDatos, "ven_documentos_detalle", "cantidad_equivalente_real") Then
            Ejecutar(cn, "ALTER TABLE ven_documentos_detalle ADD COLUMN cantidad_equivalente_real DECIMAL(18,6) NULL")
        End If
        ' BIGINT, which matches document ids being read as 64-bit values. The index is tied to the
        ' column's creation, as with agrupador_id.
        If Bitacora.ExisteTabla(cn, BaseDatos, "ven_documentos") AndAlso Not Bitacora.ExisteColumna(cn, BaseDatos, "ven_documentos", "conversion_venta_origen_id") Then
            Ejecutar(cn, "ALTER TABLE ven_documentos ADD COLUMN conversion_venta_origen_id BIGINT NULL")
            Ejecutar(cn, "CREATE INDEX IF NOT EXISTS ix_documentos_conversion_origen ON ven_documentos (conversion_venta_origen_id)")
        End If
    End Sub

    Private Sub AsegurarEstructuraAlmacenes(cn As NpgsqlConnection)
        ' DESCONTINUADO: almacenes/cat_almacenes no es la jerarquía autorizada.
        ' El nivel operativo autorizado es sucursal, caja POS o repositorio_financiero.
        If Not Bitacora.ExisteTabla(cn, BaseDatos, "cat_almacenes") Then Exit Sub

        ' Única excepción segura: si el sistema tiene exactamente UNA sucursal,
        ' el dato implícito no es ambiguo y puede anclarse automáticamente.
        Using cm = New NpgsqlCommand("SELECT COUNT(*) FROM sis_sucursales", cn)
            ' With zero branches or two or more, warehouses without a branch stay NULL; only a
            ' single branch is assigned. Rows that already have a branch are never changed.
            If Convert.ToInt32(cm.ExecuteScalar) = 1 Then
                Ejecutar(cn, "UPDATE cat_almacenes SET sucursal_id = (SELECT id FROM sis_sucursales LIMIT 1) WHERE sucursal_id IS NULL")
            End If
        End Using
    End Sub

    Public Sub ImprimirEstadoInventarioPos()
        Console.Write(ObtenerEstadoInventarioPos())
    End Sub
    Public Function ObtenerEstadoInventarioPos() As String
        Dim sb As New System.Text.StringBuilder
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            sb.AppendLine("Base: " & Conexion.BaseDatos)
            ' Unlike the treasury report, there is no existence check, so a missing table makes
            ' ExecuteScalar throw instead of printing "no existe".
            Using c = New NpgsqlCommand("SELECT COUNT(*) FROM inv_movimientos_inventario", cn)
                sb.AppendLine("movimientos_inventario: " & Convert.ToInt32(c.ExecuteScalar).ToString)
            End Using
        End Using
        Return sb.ToString
    End Function

    '==========================================================================
    '  AplicarCxCCxPPos: estructura de CxC/CxP (anticipos, cobranza
    '  y movimientos fiscales).
    '==========================================================================
    Public Sub AplicarCxCCxPPos()
        ' Same two-phase pattern as the inventory entry point: structure on this connection, then
        ' seeding on a second one.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            AsegurarEstructuraCxCCxP(cn)
            Console.WriteLine("CxC/CxP aplicado.")
        End Using

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            SembrarDatosIniciales(cn)
        End Using
    End Sub

    Private Sub AsegurarEstructuraCxCCxP(cn As NpgsqlConnection)
        ' The index is checked by name, so an index with the same name on other columns is also
        ' treated as present.
        If Bitacora.ExisteTabla(cn, BaseDatos, "cxp_documentos_aplicaciones") AndAlso Not ExisteIndice(cn, BaseDatos, "cxp_documentos_aplicaciones", "ix_documentos_aplicaciones_fecha") Then
            Ejecutar(cn, "CREATE INDEX ix_documentos_aplicaciones_fecha ON cxp_documentos_aplicaciones (fecha)")
        End If

        ' The remaining CxC/CxP steps run in this fixed order on the same connection.
        AsegurarModeloAnticipoFiscal(cn)

        AsegurarCatalogoConceptosCobranza(cn)
        AsegurarLedgerCobranza(cn)
        SepararAplicacionesPorFamilia(cn)
        AsegurarMovimientosFiscales(cn)
    End Sub


End Module
