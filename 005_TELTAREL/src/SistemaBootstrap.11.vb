' Brings the fiscal, collections, catalog and production schemas into line at startup, and reports
' their state on the console. Each Asegurar/Sembrar routine receives a connection that is already
' open and can be run again without harm: inserts are guarded by NOT EXISTS or ON CONFLICT, and
' schema changes by Bitacora.ExisteTabla/ExisteColumna checks or IF [NOT] EXISTS clauses. The
' fiscal chain runs in a fixed order. SembrarFamiliasSistema creates the GENERAL and FISCAL lines
' for each company before AsegurarArticulosSistemaFiscales seeds articles, which can only be
' inserted once a FISCAL line exists. The public Aplicar*Pos entry points open their own
' connection for structure work, dispose it, and then run SembrarDatosIniciales on a second
' connection; the Obtener*Pos functions build plain-text counts that the Imprimir*Pos routines
' write to the console.
Imports Npgsql

Partial Public Module SistemaBootstrap

    ' ============================================================
    ' FISCAL: historial de CFDI timbrados, aplicaciones separadas
    ' por familia (CxC / CxP) y sembrado del catalogo de conceptos
    ' de cobranza.
    ' ============================================================

    Private Sub AsegurarMovimientosFiscales(ByVal cn As NpgsqlConnection)
        ' Historial con que cuenta el sistema: cada documento con CFDI timbrado
        ' nace con un TIMBRADO_HISTORICO en el libro fiscal.
        Ejecutar(cn, "INSERT INTO fis_movimientos_cfdi (documento_id, evento, cfdi_uuid, cfdi_facturama_id, estatus_resultante, total, cfdi_xml, fecha)
SELECT d.id, 'TIMBRADO_HISTORICO', d.cfdi_uuid, d.cfdi_facturama_id, d.cfdi_estatus, d.total, d.cfdi_xml,
       COALESCE(d.cfdi_fecha_timbrado, d.fecha)
FROM ven_documentos d
WHERE d.cfdi_uuid IS NOT NULL AND d.cfdi_uuid <> ''
  AND NOT EXISTS (SELECT 1 FROM fis_movimientos_cfdi m WHERE m.documento_id = d.id AND m.cfdi_uuid = d.cfdi_uuid)")
    End Sub

    ''' <summary>
    ''' Moves CxP application rows whose payment document carries a cliente_id into
    ''' cxc_documentos_aplicaciones, keeping their ids, and then exposes both tables through one
    ''' view. It returns at once when the CxP table is absent, so nothing below runs on a schema
    ''' without it.
    ''' </summary>
    Private Sub SepararAplicacionesPorFamilia(ByVal cn As NpgsqlConnection)
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cxp_documentos_aplicaciones") Then Return
        If Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "cxc_documentos_aplicaciones", "created_at") Then
            Ejecutar(cn, "ALTER TABLE cxc_documentos_aplicaciones DROP COLUMN created_at")
        End If
        ' On an id collision, the existing CxC row takes the new importe_aplicado only when it
        ' already has the same payment and charge pair. Example: CxP id 7 (pago 10, cargo 20)
        ' against CxC id 7 (pago 10, cargo 20) updates the amount; against CxC id 7 (pago 11,
        ' cargo 20) nothing changes.
        Ejecutar(cn, "INSERT INTO cxc_documentos_aplicaciones (id, documento_pago_id, documento_cargo_id, importe_aplicado, fecha, usuario_id)
SELECT ap.id, ap.documento_pago_id, ap.documento_cargo_id, ap.importe_aplicado, ap.fecha, ap.usuario_id
FROM cxp_documentos_aplicaciones ap
INNER JOIN ven_documentos pago ON pago.id = ap.documento_pago_id
WHERE pago.cliente_id IS NOT NULL
ON CONFLICT (id) DO UPDATE SET importe_aplicado = EXCLUDED.importe_aplicado
WHERE cxc_documentos_aplicaciones.documento_pago_id = EXCLUDED.documento_pago_id
  AND cxc_documentos_aplicaciones.documento_cargo_id = EXCLUDED.documento_cargo_id")
        ' Deletes from CxP only the rows now mirrored in CxC with the same id, payment and charge,
        ' so a row skipped by the conflict rule above stays in CxP instead of disappearing. On a
        ' second run nothing is left to copy or delete.
        Ejecutar(cn, "DELETE FROM cxp_documentos_aplicaciones ap
USING ven_documentos pago
WHERE pago.id = ap.documento_pago_id AND pago.cliente_id IS NOT NULL
  AND EXISTS (SELECT 1 FROM cxc_documentos_aplicaciones c WHERE c.id = ap.id AND c.documento_pago_id = ap.documento_pago_id AND c.documento_cargo_id = ap.documento_cargo_id)")
        ' Both families are tagged CXC or CXP; UNION ALL keeps an id present in both tables as two
        ' separate rows, and CREATE OR REPLACE lets every startup redefine the view.
        Ejecutar(cn, "CREATE OR REPLACE VIEW cob_documentos_aplicaciones AS
SELECT id, documento_pago_id, documento_cargo_id, importe_aplicado, fecha, usuario_id, 'CXC' AS familia FROM cxc_documentos_aplicaciones
UNION ALL
SELECT id, documento_pago_id, documento_cargo_id, importe_aplicado, fecha, usuario_id, 'CXP' AS familia FROM cxp_documentos_aplicaciones")
    End Sub

    Private Sub AsegurarLedgerCobranza(ByVal cn As NpgsqlConnection)
        Dim Lados As String() = {"cxc", "cxp"}
        For Each _Lado In Lados
            If _Lado = "cxc" Then
            End If
        Next
    End Sub

    Private Sub AsegurarCatalogoConceptosCobranza(ByVal cn As NpgsqlConnection)
        ' ON CONFLICT DO NOTHING without a target skips any row that violates a unique constraint.
        ' A rerun therefore adds only missing codes and leaves names or families already stored
        ' unchanged. INTERES and SERVICIO are limited to CXC; the rest are marked AMBAS.
        Ejecutar(cn, "INSERT INTO cat_conceptos_cobranza (codigo, nombre, familia) VALUES
('SALDOINI', 'Saldo inicial', 'AMBAS'),
('ANTICIPO','Anticipo a cuenta','AMBAS'),
('ABONO','Abono a cuenta','AMBAS'),
('LIQUIDA','Liquidacion de saldo','AMBAS'),
('INTERES','Intereses por mora','CXC'),
('AJUSTE','Ajuste de saldo acordado','AMBAS'),
('DESCUENTO','Descuento por pronto pago','AMBAS'),
('BONIF','Bonificacion comercial','AMBAS'),
('FLETE','Flete y maniobras','AMBAS'),
('DEVMERC','Devolucion de mercancia','AMBAS'),
('CHEQDEV','Cheque devuelto','AMBAS'),
('COMISION','Comision bancaria','AMBAS'),
('SERVICIO','Servicio prestado','CXC'),
('GASTOREEM','Gasto reembolsable','AMBAS'),
('FALTANTE','Faltante en entrega','AMBAS'),
('CONDONA','Deuda condonada','AMBAS'),
('OTROS','Otros','AMBAS') ON CONFLICT DO NOTHING")
    End Sub
    ' ============================================================
    ' ANTICIPOS FISCALES: tipo de relacion SAT en los tipos de
    ' documento, sembrado de las familias de articulo del sistema y
    ' los tres articulos del sistema anclados a la familia Fiscal.
    ' ============================================================

    Private Sub AsegurarModeloAnticipoFiscal(ByVal cn As NpgsqlConnection)
        ' The SAT relation column is added only when the table exists and lacks it, and it starts
        ' as NULL for existing types.
        If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "ven_tipos_documento") Then
            If Not Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "ven_tipos_documento", "tipo_relacion_sat") Then
                Ejecutar(cn, "ALTER TABLE ven_tipos_documento ADD COLUMN tipo_relacion_sat VARCHAR(2) NULL")
            End If
        End If
        ' Only DEVOLUCION types that still have no relation get '03', so a value set by hand
        ' survives later startups.
        Ejecutar(cn, "UPDATE ven_tipos_documento SET tipo_relacion_sat='03' WHERE genero='DEVOLUCION' AND tipo_relacion_sat IS NULL")
        ' Families are seeded first because each fiscal article is inserted only when its
        ' company's FISCAL line exists. Reversing these two calls would leave the articles out on
        ' a fresh database until the next startup.
        SembrarFamiliasSistema(cn)
        AsegurarArticulosSistemaFiscales(cn)
    End Sub

    ''' <summary>Garantiza por empresa los articulos inmutables del sistema:
    ''' la unidad de medida "Actividad", las unidades que siembra cada empresa
    ''' nueva, y los articulos Anticipo, Pago y Flete (ACT / E48). Idempotente;
    ''' si falta el impuesto 16% el articulo se siembra sin impuesto.</summary>
    Friend Sub AsegurarArticulosSistemaFiscales(ByVal cn As NpgsqlConnection)
        ' Both tables are required because every system article points at a unit of measure.
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_articulos") _
           OrElse Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_unidades_medida") Then Exit Sub
        Dim _Empresas As New List(Of Integer)
        ' Company ids are read in ascending order, and only when tes_empresas exists.
        If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "tes_empresas") Then
            Using cmdE As New NpgsqlCommand("SELECT id FROM tes_empresas ORDER BY id", cn)
                Using rdr As NpgsqlDataReader = cmdE.ExecuteReader(CommandBehavior.Default)
                    While rdr.Read()
                        _Empresas.Add(rdr.GetInt32(0))
                    End While
                End Using
            End Using
        End If
        ' When the table is missing or has no rows, company 1 is assumed so the seeding below
        ' still runs once.
        If _Empresas.Count = 0 Then _Empresas.Add(1)
        For Each _Empresa In _Empresas
            AsegurarArticulosSistemaFiscalesDeEmpresa(cn, _Empresa)
        Next
    End Sub

    ''' <summary>
    ''' Seeds, for one company, the Act unit, the Pz/Kg/Lt units and the three fiscal articles. Each
    ''' insert is guarded by NOT EXISTS on code and company, so reruns add nothing. The articles
    ''' need the Act unit id; without it the method returns before touching them.
    ''' </summary>
    Private Sub AsegurarArticulosSistemaFiscalesDeEmpresa(ByVal cn As NpgsqlConnection, ByVal empresaId As Integer)
        ' Unidad "Actividad" -la de servicios, anticipos y pagos-
        Ejecutar(cn, "INSERT INTO cat_unidades_medida (empresa_id, codigo, descripcion, permite_decimales, activo) SELECT " & empresaId & ",'Act','Actividad (servicios, anticipos y pagos)',false,true WHERE NOT EXISTS (SELECT 1 FROM cat_unidades_medida WHERE codigo='Act' AND empresa_id=" & empresaId & ")")
        ' Las unidades que siembra cada empresa al crearse
        For Each _Uni In {
            ("Pz", "Pieza", False),
            ("Kg", "Kilogramo", True),
            ("Lt", "Litro", True)}
            ' The code is compared as citext, so an existing 'PZ' or 'pz' counts as present and no
            ' second 'Pz' is inserted. The third tuple item sets whether the unit allows decimals:
            ' Kg and Lt do, Pz does not.
            Using cmd = New NpgsqlCommand("INSERT INTO cat_unidades_medida (empresa_id, codigo, descripcion, permite_decimales, activo) SELECT @e,@c,@d,@dec,true WHERE NOT EXISTS (SELECT 1 FROM cat_unidades_medida WHERE codigo=@c::citext AND empresa_id=@e)", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.Parameters.AddWithValue("@c", _Uni.Item1)
                cmd.Parameters.AddWithValue("@d", _Uni.Item2)
                cmd.Parameters.AddWithValue("@dec", _Uni.Item3)
                cmd.ExecuteNonQuery()
            End Using
        Next
        Dim _UniId As Integer? = Nothing
        ' When a company has several Act rows, the lowest id is used.
        Using cmdU As New NpgsqlCommand("SELECT id FROM cat_unidades_medida WHERE codigo='Act' AND empresa_id=" & empresaId & " ORDER BY id LIMIT 1", cn)
            Dim reg = cmdU.ExecuteScalar()
            If reg IsNot Nothing AndAlso Not IsDBNull(reg) Then _UniId = Convert.ToInt32(reg)
        End Using
        If Not _UniId.HasValue Then Return
        Dim _ImpId As Integer? = Nothing
        ' Picks an IVA16 row with a positive rate. It prefers a row whose empresa_id equals this
        ' company (the boolean sorts true first under DESC), then active rows, then the lowest id.
        ' Example: with rows id 3 (empresa 1, inactive) and id 9 (empresa 2, active), company 2
        ' gets 9 and company 1 gets 3. With no match, _ImpId stays Nothing and the articles get a
        ' NULL tax.
        Using cmdI As New NpgsqlCommand("SELECT id FROM cat_impuestos WHERE codigo='IVA16' AND tasa > 0 ORDER BY (empresa_id IS NOT DISTINCT FROM " & empresaId & ") DESC, activo DESC, id LIMIT 1", cn)
            Dim reg = cmdI.ExecuteScalar()
            If reg IsNot Nothing AndAlso Not IsDBNull(reg) Then _ImpId = Convert.ToInt32(reg)
        End Using
        ' Anticipo / Pago: ACT; Flete: E48.
        SembrarArticuloSistemaFiscal(cn, empresaId, "ANTICIPO", "Anticipo del bien o servicio", "Anticipo", _UniId.Value, _ImpId, "02", "84111506", "ACT")
        ' PAGO is always seeded and updated with no tax, whatever the IVA16 lookup found, and with
        ' object code '01' instead of the '02' used for the other two articles.
        SembrarArticuloSistemaFiscal(cn, empresaId, "PAGO", "Pago", "Pago", _UniId.Value, Nothing, "01", "84111506", "ACT")
        SembrarArticuloSistemaFiscal(cn, empresaId, "FLETE", "Servicio de flete", "Flete", _UniId.Value, _ImpId, "02", "78101800", "E48")
    End Sub

    ''' <summary>Sembrado de las familias de articulo: "General (sin
    ''' clasificar)" -obligatoria, default del catalogo y a la que se
    ''' degradan los articulos al renombrar o desactivar familias de
    ''' usuario- y "Fiscal" -la de anticipos, pagos y fletes- en cada
    ''' empresa del sistema. Idempotente.</summary>
    Friend Sub SembrarFamiliasSistema(ByVal cn As NpgsqlConnection, Optional ByVal empresaId As Integer? = Nothing)
        ' Returns when there is no line table. A given empresaId appends a company filter to each
        ' statement; without it, every company in tes_empresas is processed.
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_lineas_articulo") Then Return
        Dim _Filtro As String = If(empresaId.HasValue, " AND e.id=" & empresaId.Value, "")
        ' GENERAL takes the company's own IVA0 and IEPS0 taxes (the lowest id of each, or NULL
        ' when missing) and is marked as not taking taxes per article.
        Ejecutar(cn, "INSERT INTO cat_lineas_articulo (empresa_id, codigo, descripcion, impuestos_por_articulo, impuesto_id, impuesto2_id, ambitos, activo)
SELECT e.id, 'GENERAL', 'General (sin clasificar)', false,
       (SELECT id FROM cat_impuestos WHERE empresa_id=e.id AND codigo='IVA0' ORDER BY id LIMIT 1),
       (SELECT id FROM cat_impuestos WHERE empresa_id=e.id AND codigo='IEPS0' ORDER BY id LIMIT 1),
       'VENTA', true
FROM tes_empresas e
WHERE NOT EXISTS (SELECT 1 FROM cat_lineas_articulo l WHERE l.empresa_id=e.id AND l.codigo='GENERAL')" & _Filtro)
        ' Completes GENERAL lines created before their taxes existed. Only lines whose impuesto_id
        ' is still NULL are touched, and COALESCE keeps any tax already set in either slot.
        Ejecutar(cn, "UPDATE cat_lineas_articulo l
SET impuestos_por_articulo=false,
    impuesto_id=COALESCE(l.impuesto_id,(SELECT id FROM cat_impuestos WHERE empresa_id=l.empresa_id AND codigo='IVA0' ORDER BY id LIMIT 1)),
    impuesto2_id=COALESCE(l.impuesto2_id,(SELECT id FROM cat_impuestos WHERE empresa_id=l.empresa_id AND codigo='IEPS0' ORDER BY id LIMIT 1))
WHERE l.codigo='GENERAL' AND l.impuesto_id IS NULL" & If(empresaId.HasValue, " AND l.empresa_id=" & empresaId.Value, ""))
        ' FISCAL is created with no taxes and with impuestos_por_articulo true, so the tax comes
        ' from each fiscal article.
        Ejecutar(cn, "INSERT INTO cat_lineas_articulo (empresa_id, codigo, descripcion, impuestos_por_articulo, ambitos, activo)
SELECT e.id, 'FISCAL', 'Fiscal (anticipo, pago, flete)', true, 'FISCAL', true
FROM tes_empresas e
WHERE NOT EXISTS (SELECT 1 FROM cat_lineas_articulo l WHERE l.empresa_id=e.id AND l.codigo='FISCAL')" & _Filtro)
    End Sub

    ''' <summary>Cierra el esquema: toda empresa tiene su familia "General
    ''' (sin clasificar)", la asignada a los articulos que no traen linea.
    ''' Los articulos 'ANTICIPO', 'PAGO' y 'FLETE' se anclan a la familia
    ''' "Fiscal" de su empresa.</summary>
    Private Sub AsegurarFamiliaPorDefecto(ByVal cn As NpgsqlConnection)
        ' Returns when there is no article table. Families are seeded before any reassignment, so
        ' the UPDATEs below find a GENERAL and a FISCAL line for each company.
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_articulos") Then Return
        SembrarFamiliasSistema(cn)
        ' Migracion: los articulos del sistema que caian en la generica
        ' se anclan a la familia Fiscal.
        Ejecutar(cn, "UPDATE cat_articulos a
SET linea_id = f.id
FROM cat_lineas_articulo f
WHERE f.empresa_id=a.empresa_id AND f.codigo='FISCAL'
  AND a.codigo IN ('ANTICIPO','PAGO','FLETE')
  AND (a.linea_id IS NULL
       OR COALESCE((SELECT g2.codigo FROM cat_lineas_articulo g2 WHERE g2.id=a.linea_id),'') = 'GENERAL')")
        ' Detenido a la mitad, sin linea: la generica es la unica salida segura
        Ejecutar(cn, "UPDATE cat_articulos a
SET linea_id = l.id
FROM cat_lineas_articulo l
WHERE l.empresa_id=a.empresa_id AND l.codigo='GENERAL' AND a.linea_id IS NULL")
        ' Articles whose company has no GENERAL line of its own fall back to the lowest-id GENERAL
        ' line of any company. If no GENERAL line exists anywhere, the subquery yields NULL and
        ' those articles stay unassigned.
        Ejecutar(cn, "UPDATE cat_articulos SET linea_id = (SELECT id FROM cat_lineas_articulo WHERE codigo='GENERAL' ORDER BY id LIMIT 1) WHERE linea_id IS NULL")
        Dim _SinLinea As Integer = 0
        ' This count decides whether the key step may run. Any article still without a line is
        ' logged, and the method stops before touching the foreign key.
        Using cmdC As New NpgsqlCommand("SELECT COUNT(*) FROM cat_articulos WHERE linea_id IS NULL", cn)
            _SinLinea = Convert.ToInt32(cmdC.ExecuteScalar())
        End Using
        If _SinLinea > 0 Then
            EscribirLogImportacion("AsegurarFamiliaPorDefecto: quedan " & _SinLinea & " articulo(s) sin familia, no se aplico NOT NULL")
            Return
        End If
        ' This runs only while linea_id reports nullable and fk_articulos_linea is missing. The key
        ' on linea_id is dropped and then re-added under the name fk_articulos_linea.
        If ColumnaEsNullable(cn, "cat_articulos", "linea_id") AndAlso Not Escalar(cn, "SELECT EXISTS (SELECT 1 FROM pg_constraint WHERE conname='fk_articulos_linea' AND conrelid=to_regclass('cat_articulos'))") Then
            QuitarLlaveForanea(cn, "cat_articulos", "linea_id")
            Ejecutar(cn, "ALTER TABLE cat_articulos ADD CONSTRAINT fk_articulos_linea FOREIGN KEY (linea_id) REFERENCES cat_lineas_articulo(id)")
        End If
    End Sub

    ''' <summary>Id de la familia "General (sin clasificar)" de la
    ''' empresa, con cierre a la global; es el default del catalogo de
    ''' articulos.</summary>
    Public Function ObtenerFamiliaPorDefectoId(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction, ByVal empresaId As Integer) As Integer
        Using cmd As New NpgsqlCommand("SELECT id FROM cat_lineas_articulo WHERE empresa_id=@e AND codigo='GENERAL' LIMIT 1", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@e", empresaId)
            Dim reg = cmd.ExecuteScalar()
            If reg IsNot Nothing AndAlso Not IsDBNull(reg) Then Return Convert.ToInt32(reg)
        End Using
        Using cmdG As New NpgsqlCommand("SELECT id FROM cat_lineas_articulo WHERE codigo='GENERAL' ORDER BY id LIMIT 1", cn)
            cmdG.Transaction = tx
            Dim regG = cmdG.ExecuteScalar()
            If regG Is Nothing OrElse IsDBNull(regG) Then Throw New InvalidOperationException("No existe la familia por defecto 'GENERAL'. Reinicia el servidor para que se siembre.")
            Return Convert.ToInt32(regG)
        End Using
    End Function

    ''' <summary>
    ''' Works as an insert-then-update pair. The INSERT creates the article only when no article
    ''' with that code (compared as citext) exists for the company, and it takes the company's
    ''' FISCAL line. The UPDATE runs every time and rewrites the SAT keys, unit, tax and active
    ''' flag, even on articles edited by a user.
    ''' </summary>
    Private Sub SembrarArticuloSistemaFiscal(ByVal cn As NpgsqlConnection, ByVal empresaId As Integer,
                                             ByVal codigo As String, ByVal descripcion As String, ByVal nombreCorto As String,
                                             ByVal unidadId As Integer, ByVal impuestoId As Integer?,
                                             ByVal objetoImpuesto As String, ByVal claveProdServ As String, ByVal claveUnidad As String)
        ' Sembrado anclado por EXISTS a la familia Fiscal de la empresa: si no
        ' existe la familia, el articulo no se siembra huerfano;
        ' el arranque siguiente lo crea ya con familia.
        Using cmd = New NpgsqlCommand("INSERT INTO cat_articulos (empresa_id, codigo, descripcion, nombre_corto, unidad_base_id, linea_id, impuesto_id, tipo_producto, clave_prod_serv_sat, clave_unidad_sat, objeto_impuesto, activo, permite_existencia_negativa) SELECT @e,@cod,@desc,@corto,@uni,(SELECT id FROM cat_lineas_articulo WHERE empresa_id=@e AND codigo='FISCAL' LIMIT 1),@imp,'SERVICIO',@claveSat,@claveUni,@obj,true,true WHERE NOT EXISTS (SELECT 1 FROM cat_articulos WHERE codigo=@cod::citext AND empresa_id=@e) AND EXISTS (SELECT 1 FROM cat_lineas_articulo WHERE empresa_id=@e AND codigo='FISCAL')", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            cmd.Parameters.AddWithValue("@claveSat", claveProdServ)
            cmd.Parameters.AddWithValue("@claveUni", claveUnidad)
            cmd.Parameters.AddWithValue("@cod", codigo)
            cmd.Parameters.AddWithValue("@desc", descripcion)
            cmd.Parameters.AddWithValue("@corto", nombreCorto)
            cmd.Parameters.AddWithValue("@uni", unidadId)
            ' A missing tax id is sent as DBNull, so the column stores NULL.
            cmd.Parameters.AddWithValue("@imp", If(impuestoId.HasValue, CType(impuestoId.Value, Object), DBNull.Value))
            cmd.Parameters.AddWithValue("@obj", objetoImpuesto)
            cmd.ExecuteNonQuery()
        End Using
        ' Los articulos del sistema son inmutables en sus campos criticos
        Using cmdU = New NpgsqlCommand("UPDATE cat_articulos SET clave_prod_serv_sat=@claveSat, clave_unidad_sat=@claveUni, objeto_impuesto=@obj, unidad_base_id=@uni, impuesto_id=@imp, activo=true, linea_id=COALESCE(linea_id,(SELECT id FROM cat_lineas_articulo WHERE empresa_id=@e AND codigo='FISCAL' LIMIT 1)) WHERE codigo=@cod::citext AND empresa_id=@e", cn)
            ' impuesto_id is overwritten with NULL whenever impuestoId is Nothing, so an article
            ' loses its tax if IVA16 is not found on a later run. linea_id is filled only when
            ' empty, so a line assigned elsewhere is kept.
            cmdU.Parameters.AddWithValue("@e", empresaId)
            cmdU.Parameters.AddWithValue("@claveSat", claveProdServ)
            cmdU.Parameters.AddWithValue("@claveUni", claveUnidad)
            cmdU.Parameters.AddWithValue("@obj", objetoImpuesto)
            cmdU.Parameters.AddWithValue("@uni", unidadId)
            cmdU.Parameters.AddWithValue("@imp", If(impuestoId.HasValue, CType(impuestoId.Value, Object), DBNull.Value))
            cmdU.Parameters.AddWithValue("@cod", codigo)
            cmdU.ExecuteNonQuery()
        End Using
    End Sub

    ' ============================================================
    ' CXC / CXP
    ' ============================================================

    Public Sub ImprimirEstadoCxCCxPPos()
        Console.Write(ObtenerEstadoCxCCxPPos())
    End Sub

    ''' <summary>
    ''' Opens its own connection and returns a text report: the database name, the row count of CxP
    ''' applications, and the open balances split by whether the document carries a client or a
    ''' supplier.
    ''' </summary>
    Public Function ObtenerEstadoCxCCxPPos() As String
        Dim sb As New System.Text.StringBuilder()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            sb.AppendLine("Base: " & Conexion.BaseDatos)
            ' Counts only cxp_documentos_aplicaciones, so applications already moved to the CxC
            ' table by SepararAplicacionesPorFamilia are not included.
            Using cmdA As New NpgsqlCommand("SELECT COUNT(*) FROM cxp_documentos_aplicaciones", cn)
                sb.AppendLine("documentos_aplicaciones: " & Convert.ToInt32(cmdA.ExecuteScalar()).ToString())
            End Using
            ' Sums saldo over ABIERTO documents whose type has afecta_cxc_cxp set. COALESCE turns
            ' an empty set into 0, so Convert.ToDecimal always receives a number, and "N2" formats
            ' it with two decimals in the current culture.
            Using cmdCxC As New NpgsqlCommand("SELECT COALESCE(SUM(saldo),0) FROM ven_documentos d INNER JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id WHERE t.afecta_cxc_cxp=true AND d.cliente_id IS NOT NULL AND d.estatus='ABIERTO'", cn)
                sb.AppendLine("CxC abierta (ventas a credito): " & Convert.ToDecimal(cmdCxC.ExecuteScalar()).ToString("N2"))
            End Using
            ' Same sum on the supplier side; a document carrying both a client and a supplier id
            ' is counted in both totals.
            Using cmdCxP As New NpgsqlCommand("SELECT COALESCE(SUM(saldo),0) FROM ven_documentos d INNER JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id WHERE t.afecta_cxc_cxp=true AND d.proveedor_id IS NOT NULL AND d.estatus='ABIERTO'", cn)
                sb.AppendLine("CxP abierta (cargos a proveedor): " & Convert.ToDecimal(cmdCxP.ExecuteScalar()).ToString("N2"))
            End Using
        End Using
        Return sb.ToString()
    End Function

    Public Sub AplicarControlAuxiliarPos()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Console.WriteLine("Control auxiliar aplicado.")
        End Using
    End Sub

    ' ============================================================
    ' PRODUCCION
    ' ============================================================

    Public Sub AplicarProduccionPos()
        ' Structure changes run on one connection, which is disposed before SembrarDatosIniciales
        ' gets a fresh connection of its own. The maquila and logistics entry points follow the
        ' same two-step pattern.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            AsegurarEstructuraProduccion(cn)
            Console.WriteLine("Produccion aplicada.")
        End Using
        Using cnSemilla As NpgsqlConnection = Conexion.ObtenerConexion()
            cnSemilla.Open()
            SembrarDatosIniciales(cnSemilla)
        End Using
    End Sub

    ''' <summary>
    ''' Changes product type PRODUCTO to COMPRA and adds recipe versioning. The new columns have
    ''' defaults, so existing recipes become version 1, valid from the day the migration runs.
    ''' </summary>
    Private Sub AsegurarEstructuraProduccion(ByVal cn As NpgsqlConnection)
        If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_articulos") Then
            Ejecutar(cn, "UPDATE cat_articulos SET tipo_producto='COMPRA' WHERE tipo_producto='PRODUCTO'")
        End If
        If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "pro_recetas") Then
            Ejecutar(cn, "ALTER TABLE pro_recetas ADD COLUMN IF NOT EXISTS version int NOT NULL DEFAULT 1")
            Ejecutar(cn, "ALTER TABLE pro_recetas ADD COLUMN IF NOT EXISTS vigente_desde date NOT NULL DEFAULT CURRENT_DATE")
            Ejecutar(cn, "ALTER TABLE pro_recetas ADD COLUMN IF NOT EXISTS vigente_hasta date NULL")
            Ejecutar(cn, "ALTER TABLE pro_recetas DROP CONSTRAINT IF EXISTS uq_recetas_articulo")
            ' Dropping uq_recetas_articulo_version before adding it again lets a rerun succeed
            ' instead of failing on an existing constraint name.
            Ejecutar(cn, "ALTER TABLE pro_recetas DROP CONSTRAINT IF EXISTS uq_recetas_articulo_version")
            Ejecutar(cn, "ALTER TABLE pro_recetas ADD CONSTRAINT uq_recetas_articulo_version UNIQUE (articulo_id, version)")
            ' This partial unique index allows at most one active recipe per article, while
            ' inactive versions of the same article can coexist.
            Ejecutar(cn, "CREATE UNIQUE INDEX IF NOT EXISTS ux_recetas_vigente ON pro_recetas (articulo_id) WHERE activo")
        End If
    End Sub

    Public Sub ImprimirEstadoProduccionPos()
        Console.Write(ObtenerEstadoProduccionPos())
    End Sub

    ''' <summary>
    ''' Builds a report of row counts for three production tables, order counts per estatus, and the
    ''' PRODUCCION module flag.
    ''' </summary>
    Public Function ObtenerEstadoProduccionPos() As String
        Dim sb As New System.Text.StringBuilder()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            sb.AppendLine("Base: " & Conexion.BaseDatos)
            Dim _Tablas As String() = {"pro_centros_trabajo", "pro_recetas", "pro_ordenes_produccion"}
            For Each _Tabla In _Tablas
                Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM " & _Tabla, cn)
                    sb.AppendLine(_Tabla & ": " & Convert.ToInt32(cmd.ExecuteScalar()).ToString())
                End Using
            Next
            Using cmdO As New NpgsqlCommand("SELECT estatus, COUNT(*) FROM pro_ordenes_produccion GROUP BY estatus", cn)
                Using rdr As NpgsqlDataReader = cmdO.ExecuteReader(CommandBehavior.Default)
                    While rdr.Read()
                        sb.AppendLine("  ordenes " & rdr.GetString(0) & ": " & rdr.GetInt32(1).ToString())
                    End While
                End Using
            End Using
            Using cmdM As New NpgsqlCommand("SELECT activo FROM sis_modulos WHERE codigo='PRODUCCION'", cn)
                Dim reg = cmdM.ExecuteScalar()
                ' ExecuteScalar returns Nothing when sis_modulos has no PRODUCCION row, and that
                ' case is reported as NO EXISTE.
                sb.AppendLine("modulo PRODUCCION activo: " & If(reg Is Nothing, "NO EXISTE", Convert.ToBoolean(reg).ToString()))
            End Using
        End Using
        Return sb.ToString()
    End Function

    ' ============================================================
    ' MAQUILA
    ' ============================================================

    Public Sub AplicarMaquilaPos()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            AsegurarTipoAlmacenMaquila(cn)
            AsegurarEstructuraMaquila(cn)
            Console.WriteLine("Maquila aplicada.")
        End Using
        Using cnSemilla As NpgsqlConnection = Conexion.ObtenerConexion()
            cnSemilla.Open()
            SembrarDatosIniciales(cnSemilla)
        End Using
    End Sub

    Private Sub AsegurarTipoAlmacenMaquila(ByVal cn As NpgsqlConnection)
        If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_almacenes") Then
            Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "cat_almacenes", "tipo")
        End If
    End Sub

    Private Sub AsegurarEstructuraMaquila(ByVal cn As NpgsqlConnection)
        ' Turns on the MAQUILA module; no row changes when sis_modulos has no such code.
        Ejecutar(cn, "UPDATE sis_modulos SET activo=true WHERE codigo='MAQUILA'")
    End Sub

    Public Sub ImprimirEstadoMaquilaPos()
        Console.Write(ObtenerEstadoMaquilaPos())
    End Sub

    Public Function ObtenerEstadoMaquilaPos() As String
        Dim sb As New System.Text.StringBuilder()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            sb.AppendLine("Base: " & Conexion.BaseDatos)
            Dim _Tablas As String() = {"maq_maquiladores", "maq_ordenes", "maq_envios", "maq_recepciones", "maq_devoluciones"}
            For Each _Tabla In _Tablas
                ' Each table is counted only when it exists. Continue For leaves the Using block,
                ' which disposes the command, and skips the NO EXISTE line written for missing
                ' tables.
                If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, _Tabla) Then
                    Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM " & _Tabla, cn)
                        sb.AppendLine(_Tabla & ": " & Convert.ToInt32(cmd.ExecuteScalar()).ToString())
                        Continue For
                    End Using
                End If
                sb.AppendLine(_Tabla & ": NO EXISTE")
            Next
            If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_almacenes") Then
                ' Counts only active warehouses of type MAQUILA, and only when the warehouse table
                ' exists.
                Using cmdA As New NpgsqlCommand("SELECT COUNT(*) FROM cat_almacenes WHERE tipo='MAQUILA' AND activo=true", cn)
                    sb.AppendLine("almacenes tipo MAQUILA: " & Convert.ToInt32(cmdA.ExecuteScalar()).ToString())
                End Using
            End If
            Using cmdT As New NpgsqlCommand("SELECT COUNT(*) FROM ven_tipos_documento WHERE modulo_codigo='MAQUILA'", cn)
                sb.AppendLine("tipos de documento MAQUILA sembrados: " & Convert.ToInt32(cmdT.ExecuteScalar()).ToString() & " de 6")
            End Using
            Using cmdM As New NpgsqlCommand("SELECT activo FROM sis_modulos WHERE codigo='MAQUILA'", cn)
                Dim reg = cmdM.ExecuteScalar()
                ' Handles a missing MAQUILA module row with NO EXISTE, as the production report
                ' does.
                sb.AppendLine("modulo MAQUILA activo: " & If(reg Is Nothing, "NO EXISTE", Convert.ToBoolean(reg).ToString()))
            End Using
        End Using
        Return sb.ToString()
    End Function

    ' ============================================================
    ' LOGISTICA
    ' ============================================================

    Public Sub AplicarLogisticaPos()
        ' The logistics structure and physical-inventory steps share one connection; seeding then
        ' runs on a separate connection, as in the other Aplicar*Pos routines.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            AsegurarEstructuraLogistica(cn)
            AsegurarInventarioFisicoProceso(cn)
            Console.WriteLine("Logistica aplicada.")
        End Using
        Using cnSemilla As NpgsqlConnection = Conexion.ObtenerConexion()
            cnSemilla.Open()
            SembrarDatosIniciales(cnSemilla)
        End Using
    End Sub

End Module
