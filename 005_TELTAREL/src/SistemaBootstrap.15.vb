Imports System.Text
Imports System.Text.RegularExpressions
Imports Npgsql
Imports NpgsqlTypes
Imports Serilog

Partial Public Module SistemaBootstrap

#Region "Diagnostico de arranque (bitacora de fallos silenciosos)"

    ' Errores de sentencias durante el arranque: se registran con el nombre del paso activo,
    ' el SQL, el detalle del error y si el paso era tolerante.

    ' Un modulo cuyo setup arranco y se trago la excepcion (no aplico nada)
    ' se registra aqui para que el resumen del final lo marque igual.
    Public Sub RegistrarFalloDeModulo(nombre As String, ex As Exception)
        ' Marked non-tolerant so the closing summary flags it even though the module itself
        ' swallowed the exception.
        _erroresArranque.Add(("modulo " & nombre, "(modulo completo)", ex.ToString, False))
    End Sub


    Private Sub MigrarCodigosTiposDocumento(cn As NpgsqlConnection)
        ' Without the catalog table there is nothing to rename, and the later steps guard the same
        ' way.
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "ven_tipos_documento") Then Return
        ' Cada tuple: (codigo_viejo, codigo_nuevo). Si el codigo_nuevo ya existe,
        ' renombrar el viejo chocaria con UNIQUE en el UPDATE y romperia la
        ' migracion idempotente.
        Dim mapeos() As Tuple(Of String, String) = {
            Tuple.Create("VTA_COTIZACION", "VN0101"),
            Tuple.Create("VTA_PEDIDO", "VN0102"),
            Tuple.Create("VTA_REMISION", "VS0103"),
            Tuple.Create("VTA_FACTURA", "VS0104"),
            Tuple.Create("VTA_FACTURA_REF", "VN0105"),
            Tuple.Create("VTA_VENTA", "VS0201"),
            Tuple.Create("VTA_CANCELACION", "VE0201"),
            Tuple.Create("VTA_TICKET_MOSTRADOR", "VS0202"),
            Tuple.Create("VTA_DEVOLUCION", "VE0301"),
            Tuple.Create("VTA_ANTICIPO", "VN0401"),
            Tuple.Create("VTA_ANTICIPO_EGRESO", "VN0402"),
            Tuple.Create("VTA_FACTURA_GLOBAL", "VN0501"),
            Tuple.Create("CXP_PEDIDO", "CN0101"),
            Tuple.Create("CXP_ORDEN_ENTRADA", "CE0102"),
            Tuple.Create("CXP_APLICACION_ORDEN", "CS0103"),
            Tuple.Create("CXP_COMPRA", "CE0104"),
            Tuple.Create("CXP_DEVOLUCION", "CS0201"),
            Tuple.Create("INV_CARGA_INICIAL", "IE0101"),
            Tuple.Create("INV_AJUSTE_ENT", "IE0201"),
            Tuple.Create("INV_AJUSTE_SAL", "IS0201"),
            Tuple.Create("INV_FISICO_ENT", "IE0301"),
            Tuple.Create("INV_FISICO_SAL", "IS0301"),
            Tuple.Create("INV_CAMBIO_CLAVE_ENT", "IE0401"),
            Tuple.Create("INV_CAMBIO_CLAVE_SAL", "IS0401"),
            Tuple.Create("INV_TRASPALM_ENT", "IE0501"),
            Tuple.Create("INV_TRASPALM_SAL", "IS0501"),
            Tuple.Create("INV_CONVERSION_ENT", "IE0601"),
            Tuple.Create("INV_CONVERSION_SAL", "IS0601"),
            Tuple.Create("INV_OTRA_ENT", "IE0701"),
            Tuple.Create("INV_COMPRA_ENT", "IE0801"),
            Tuple.Create("TRA_SOLICITUD", "RN0101"),
            Tuple.Create("TRA_SURTIDO", "RS0102"),
            Tuple.Create("TRA_RECEPCION", "RE0103"),
            Tuple.Create("TRA_REGRESO", "RE0104"),
            Tuple.Create("TRA_DEVOLUCION", "RS0105"),
            Tuple.Create("VTA_CAJA_APERTURA", "TE0101"),
            Tuple.Create("VTA_CAJA_CIERRE", "TN0102"),
            Tuple.Create("TES_GASTO", "TS0202"),
            Tuple.Create("TES_TRASPASO_ENT", "TE0301"),
            Tuple.Create("TES_TRASPASO_SAL", "TS0301"),
            Tuple.Create("CXC_COBRO", "DE0101"),
            Tuple.Create("CXC_ANTICIPO", "DE0102"),
            Tuple.Create("CXC_CARGO", "DE0201"),
            Tuple.Create("CXC_BONIFICACION", "DS0202"),
            Tuple.Create("CXC_CHEQUE_DEV", "DS0301"),
            Tuple.Create("CXP_PAGO", "AS0101"),
            Tuple.Create("CXP_ANTICIPO", "AS0102"),
            Tuple.Create("CXP_CARGO", "AS0201"),
            Tuple.Create("CXP_BONIFICACION", "AE0202"),
            Tuple.Create("CXP_CHEQUE_DEV", "AE0301"),
            Tuple.Create("MAQ_ENVIO_ENT", "ME0101"),
            Tuple.Create("MAQ_ENVIO_SAL", "MS0101"),
            Tuple.Create("MAQ_CONSUMO", "MS0102"),
            Tuple.Create("MAQ_RECEPCION", "ME0103"),
            Tuple.Create("MAQ_DEV_ENT", "ME0104"),
            Tuple.Create("MAQ_DEV_SAL", "MS0104"),
            Tuple.Create("PRO_ORDEN_ENT", "PE0101"),
            Tuple.Create("PRO_ORDEN_SAL", "PS0101"),
            Tuple.Create("LOG_ENVIO", "LN0101"),
            Tuple.Create("LOG_TALLER_SAL", "LS0201"),
            Tuple.Create("NOM_PAGO", "NS0101")
        }
        ' Paso 1: purgar la antigua si es re-run y ya existe el nuevo (codigos
        ' sin documentos), asi el UPDATE renombra sin chocar con UNIQUE.
        For Each m In mapeos
            ' The delete must run for every pair before any rename. An old row is dropped only
            ' when its new code already exists and no document points to it. Otherwise the rename
            ' below would hit the UNIQUE on codigo.
            Using cmd As New NpgsqlCommand("DELETE FROM ven_tipos_documento t WHERE t.codigo=@viejo::citext AND EXISTS (SELECT 1 FROM ven_tipos_documento n WHERE n.codigo=@nuevo::citext) AND NOT EXISTS (SELECT 1 FROM ven_documentos d WHERE d.tipo_documento_id=t.id)", cn)
                cmd.Parameters.AddWithValue("@viejo", m.Item1) : cmd.Parameters.AddWithValue("@nuevo", m.Item2)
                cmd.ExecuteNonQuery()
            End Using
        Next
        ' Paso 2: renombrar las que siguen sin el codigo destino.
        For Each m In mapeos
            ' On a re-run the old codes are gone, so this updates zero rows and the migration
            ' stays repeatable. An old row that is still referenced keeps its id, so its documents
            ' follow the rename. When its new code already exists, the old row keeps its code.
            Using cmd As New NpgsqlCommand("UPDATE ven_tipos_documento SET codigo=@nuevo::citext WHERE codigo=@viejo::citext AND NOT EXISTS (SELECT 1 FROM ven_tipos_documento n WHERE n.codigo=@nuevo::citext)", cn)
                cmd.Parameters.AddWithValue("@nuevo", m.Item2) : cmd.Parameters.AddWithValue("@viejo", m.Item1)
                cmd.ExecuteNonQuery()
            End Using
        Next
        ' Paso 3: limpiar codigos invalidos (no encajan con regla 2 letras + 4 digitos
        ' ni siquiera por mapeo): purgamos las filas que no tienen referencias a documentos.
        Ejecutar(cn, "DELETE FROM ven_tipos_documento t WHERE t.codigo::text LIKE 'INV=_TRASPMS=_%' ESCAPE '=' AND NOT EXISTS (SELECT 1 FROM ven_documentos d WHERE d.tipo_documento_id=t.id)")
        ' Barrido general: filas invalidas sin documentos asociados (archivos
        ' demo, codigos del usuario que no encajen con \w{2}\d{4})
        Ejecutar(cn, "DELETE FROM ven_tipos_documento t WHERE t.codigo::text !~ '^[A-Za-z][A-Za-z][0-9][0-9][0-9][0-9]$' AND NOT EXISTS (SELECT 1 FROM ven_documentos d WHERE d.tipo_documento_id=t.id)")
        ' Filas invalidas CON documentos: deja el codigo intacto (ya migrado o usuario);
        ' NO se convierte en violacion de integridad
    End Sub
    ' ============================================================
    ' SEED DEL CATALOGO DE TIPOS DE DOCUMENTO
    ' ============================================================
    ' Upsert por codigo: inserta lo nuevo y actualiza el significado
    ' de lo existente sin tocar su id ni los documentos ya emitidos
    Private Sub SembrarTiposDocumento(cn As NpgsqlConnection)
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "ven_tipos_documento") Then Return
        For Each def In TiposDocumento.Catalogo
            ' On conflict every column except codigo and requiere_autorizacion is refreshed. An
            ' existing type keeps its id and its authorization flag.
            Using cmd As New NpgsqlCommand("INSERT INTO ven_tipos_documento (codigo,nombre,genero,naturaleza,afecta_inventario,afecta_caja,afecta_contabilidad,afecta_cxc_cxp,afecta_apartados,requiere_documento_referencia,requiere_autorizacion,activo,proceso_negocio,orden_proceso,modulo_codigo) VALUES (@cod,@nom,@gen,@nat,@inv,@caj,@con,@cxp,@apa,@ref,@aut,@act,@pro,@ord,@mod) ON CONFLICT (codigo) DO UPDATE SET nombre=EXCLUDED.nombre, genero=EXCLUDED.genero, naturaleza=EXCLUDED.naturaleza, afecta_inventario=EXCLUDED.afecta_inventario, afecta_caja=EXCLUDED.afecta_caja, afecta_contabilidad=EXCLUDED.afecta_contabilidad, afecta_cxc_cxp=EXCLUDED.afecta_cxc_cxp, afecta_apartados=EXCLUDED.afecta_apartados, requiere_documento_referencia=EXCLUDED.requiere_documento_referencia, activo=EXCLUDED.activo, proceso_negocio=EXCLUDED.proceso_negocio, orden_proceso=EXCLUDED.orden_proceso, modulo_codigo=EXCLUDED.modulo_codigo", cn)
                cmd.Parameters.AddWithValue("@cod", def.Codigo)
                cmd.Parameters.AddWithValue("@nom", def.Nombre)
                cmd.Parameters.AddWithValue("@gen", def.Genero)
                cmd.Parameters.AddWithValue("@nat", def.Naturaleza)
                cmd.Parameters.AddWithValue("@inv", def.AfectaInventario)
                cmd.Parameters.AddWithValue("@caj", def.AfectaCaja)
                cmd.Parameters.AddWithValue("@con", def.AfectaContabilidad)
                cmd.Parameters.AddWithValue("@cxp", def.AfectaCxcCxp)
                cmd.Parameters.AddWithValue("@apa", def.AfectaApartados)
                cmd.Parameters.AddWithValue("@ref", def.RequiereReferencia)
                cmd.Parameters.AddWithValue("@aut", def.RequiereAutorizacion)
                cmd.Parameters.AddWithValue("@act", def.Activo)
                cmd.Parameters.AddWithValue("@pro", def.ProcesoNegocio)
                cmd.Parameters.AddWithValue("@ord", def.OrdenProceso)
                cmd.Parameters.AddWithValue("@mod", def.ModuloCodigo)
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    Private Sub VerificarTiposDocumentoRequeridos(cn As NpgsqlConnection)
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "ven_tipos_documento") Then Return
        Dim faltan As New List(Of String)
        For Each cod In TiposDocumento.Requeridos
            Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM ven_tipos_documento WHERE codigo=@c::citext", cn)
                cmd.Parameters.AddWithValue("@c", cod)
                ' codigo is compared as citext, so a row differing only in case counts as present.
                If Convert.ToInt32(cmd.ExecuteScalar) = 0 Then faltan.Add(cod)
            End Using
        Next
        ' All missing codes are collected first, so one error lists every gap instead of the first
        ' only.
        If faltan.Count > 0 Then
            Throw New InvalidOperationException("Catalogo de tipos de documento incompleto: faltan " & faltan.Count & " codigos que el sistema necesita para operar (" & String.Join(", ", faltan) & "). Revisa Core/TiposDocumento.vb y vuelve a aplicar la estructura.")
        End If
    End Sub

    ' ============================================================
    ' MIGRACION DE CODIGOS DE EMPRESA Y SUCURSAL
    ' ============================================================
    ' 1) Empresa: codigo fijo de 2 digitos (01-99). Les asigna el
    '    consecutivo libre mas bajo a las filas sin codigo valido.
    ' 2) Sucursal: el codigo es unico por empresa (prefijo de serie).
    '    Las filas sin codigo valido reciben 'S'+id.
    ' 3) Sucursales sin empresa se amarran a la empresa primaria (la de menor id).
    Private Sub MigrarCodigosEmpresaSucursal(cn As NpgsqlConnection)
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "tes_empresas") OrElse Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "sis_sucursales") Then Return

        ' Free codes and pending companies are paired by rank. For example, if 01 and 03 are taken
        ' and ids 7 and 9 are pending, id 7 gets 02 and id 9 gets 04. The subquery keeps only
        ' two-digit codes, so no NULL reaches the NOT IN. Pending rows beyond the free codes find
        ' no partner and stay as they are.
        Ejecutar(cn,
            "WITH libres AS (" &
            "  SELECT LPAD(g::text,2,'0') codigo, ROW_NUMBER() OVER (ORDER BY g) rn" &
            "  FROM generate_series(1,99) g" &
            "  WHERE LPAD(g::text,2,'0') NOT IN (SELECT codigo::text FROM tes_empresas WHERE codigo::text ~ '^[0-9][0-9]$')), " &
            "pendientes AS (" &
            "  SELECT id, ROW_NUMBER() OVER (ORDER BY id) rn" &
            "  FROM tes_empresas WHERE codigo IS NULL OR codigo::text !~ '^[0-9][0-9]$') " &
            "UPDATE tes_empresas e SET codigo = l.codigo FROM pendientes p JOIN libres l ON l.rn = p.rn WHERE e.id = p.id")

        ' el codigo deja de ser global: es unico solo por empresa.
        Ejecutar(cn, "ALTER TABLE sis_sucursales DROP CONSTRAINT IF EXISTS uq_sucursales_codigo")
        ' An invalid code becomes 'S' plus the id, so id 12 gets 'S12'. Codes already shaped
        ' S+digits are kept even when they differ from the id.
        Ejecutar(cn, "UPDATE sis_sucursales SET codigo = 'S' || id::text WHERE codigo IS NULL OR codigo::text !~ '^S[0-9]+$'")
        ' The exception handler makes the re-run harmless when the constraint already exists. It
        ' only traps duplicate_table and duplicate_object, so a repeated code within one company
        ' still raises.
        Ejecutar(cn, "DO $$ BEGIN " &
            "ALTER TABLE sis_sucursales ADD CONSTRAINT uq_sucursales_empresa_codigo UNIQUE (empresa_id, codigo); " &
            "EXCEPTION WHEN duplicate_table THEN NULL; WHEN duplicate_object THEN NULL; END $$")

        ' Orphans must be re-linked before the FK is added, or adding it would fail on rows whose
        ' company is missing. With no companies, MIN(id) is NULL and the row keeps a NULL
        ' empresa_id.
        Ejecutar(cn, "UPDATE sis_sucursales s SET empresa_id = (SELECT MIN(id) FROM tes_empresas) " &
                     "WHERE s.empresa_id IS NULL OR NOT EXISTS (SELECT 1 FROM tes_empresas e WHERE e.id = s.empresa_id)")
        ' Wrapped like the UNIQUE above so an existing FK does not stop start-up.
        Ejecutar(cn, "DO $$ BEGIN " &
            "ALTER TABLE sis_sucursales ADD CONSTRAINT fk_sucursales_empresa FOREIGN KEY (empresa_id) REFERENCES tes_empresas(id) " &
            "ON UPDATE CASCADE ON DELETE RESTRICT; " &
            "EXCEPTION WHEN duplicate_table THEN NULL; WHEN duplicate_object THEN NULL; END $$")

    End Sub

    ' ============================================================
    ' MIGRACION DE SERIES DE DOCUMENTO (codigo legado de terminal)
    ' ============================================================
    ' Regla del dueño:
    '   - folios independientes por sucursal+tipo de documento (ya).
    '   - numeros de documento prefijados con el codigo de la empresa +
    '     el codigo de la sucursal (y la caja, si la hay) seguidos del
    '     tipo de documento. El codigo legado de series se llama serie; los
    '     documentos ya emitidos conservan su folio y reciben esta serie.
    '   - el contador del folio no debe quedar atras de lo ya emitido.
    Private Sub MigrarSeriesFolio(cn As NpgsqlConnection)
        ' The serie is company code + branch code + optional 'C'+caja + '-' + type code. Company
        ' 01, branch S3, caja 5 and type VS0201 give '01S3C5-VS0201'; without a caja it is
        ' '01S3-VS0201'. Only an empty or NULL serie is filled. Rows whose branch, company or type
        ' row is missing have no join match and stay empty.
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "ven_documentos_folios") Then Return
        ' lo que el folio no tenga de serie toma empresa+sucursal+caja+tipo_documento
        Ejecutar(cn, "
UPDATE ven_documentos_folios f
SET serie = e.codigo::text || s.codigo::text || COALESCE('C' || f.caja_id::text, '') || '-' || t.codigo::text
FROM sis_sucursales s, tes_empresas e, ven_tipos_documento t
WHERE s.id = f.sucursal_id
  AND e.id = s.empresa_id
  AND t.id = f.tipo_documento_id
  AND (f.serie IS NULL OR f.serie = '')")
        ' los documentos ya emitidos sin serie reciben la derivada y
        ' el folio se alinea con el maximo emitido
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "ven_documentos") Then Return
        ' For documents the caja comes from the cash session. A document with no session, or a
        ' session with no caja, gets no C segment.
        Ejecutar(cn, "
UPDATE ven_documentos d
SET serie = e.codigo::text || s.codigo::text
          || COALESCE('C' || (SELECT cs.caja_id FROM ven_caja_sesiones cs WHERE cs.id = d.caja_sesion_id)::text, '')
          || '-' || t.codigo::text
FROM sis_sucursales s, tes_empresas e, ven_tipos_documento t
WHERE s.id = d.sucursal_id
  AND e.id = s.empresa_id
  AND t.id = d.tipo_documento_id
  AND (d.serie IS NULL OR d.serie = '')")
        ' Must run after series are filled, since alignment groups by serie and ignores empty
        ' ones.
        AlinearContadoresConLoEmitido(cn)
    End Sub

    ' El contador no puede pisar consecutivos ya utilizados: si quedo atras del
    ' maximo emitido, (o no hay renglon de folio) se alinea. Se barre history de
    ' documentos sobre folios para asegurar esta invariabilidad por cada serie.
    Private Sub AlinearContadoresConLoEmitido(cn As NpgsqlConnection)
        ' The new counter row recovers its caja from the serie text: 'C([0-9]+)-' turns
        ' '01S3C5-VS0201' into 5. A caja id not in cat_cajas leaves caja_id NULL. The counter
        ' update only raises, never lowers. A counter at 40 with 57 issued becomes 57; a counter
        ' at 60 stays 60.
        If Not (Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "ven_documentos_folios") AndAlso Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "ven_documentos")) Then Return
        ' documentos sin folio reservado (ej. sembrado demo): se crea el renglon
        Ejecutar(cn, "
INSERT INTO ven_documentos_folios (sucursal_id, tipo_documento_id, serie, ultimo_folio, activo, caja_id)
SELECT d.sucursal_id, d.tipo_documento_id, d.serie, MAX(d.folio), true,
       (SELECT c.id FROM cat_cajas c
         WHERE c.id = NULLIF(substring(d.serie from 'C([0-9]+)-'), '')::int)
  FROM ven_documentos d
 WHERE d.serie IS NOT NULL AND d.serie <> ''
   AND NOT EXISTS (SELECT 1 FROM ven_documentos_folios f
                    WHERE f.sucursal_id = d.sucursal_id
                      AND f.tipo_documento_id = d.tipo_documento_id
                      AND f.serie = d.serie)
 GROUP BY d.sucursal_id, d.tipo_documento_id, d.serie")
        ' el contador nunca debe quedar por debajo del maximo emitido de esa serie
        Ejecutar(cn, "
UPDATE ven_documentos_folios f
   SET ultimo_folio = m.maxf
  FROM (SELECT sucursal_id, tipo_documento_id, serie, MAX(folio) maxf
          FROM ven_documentos
         WHERE serie IS NOT NULL AND serie <> ''
         GROUP BY sucursal_id, tipo_documento_id, serie) m
 WHERE m.sucursal_id = f.sucursal_id
   AND m.tipo_documento_id = f.tipo_documento_id
   AND m.serie = f.serie
   AND f.ultimo_folio < m.maxf")
    End Sub


    Private Sub AsegurarEstructuraFoliosSerie(cn As NpgsqlConnection)
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "ven_documentos_folios") Then Return
        ' Renaming terminal keeps its values as serie. The ADD branch runs only when neither
        ' column exists.
        If Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "ven_documentos_folios", "terminal") AndAlso Not Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "ven_documentos_folios", "serie") Then
            Ejecutar(cn, "ALTER TABLE ven_documentos_folios RENAME COLUMN terminal TO serie")
        ElseIf Not Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "ven_documentos_folios", "serie") Then
            Ejecutar(cn, "ALTER TABLE ven_documentos_folios ADD COLUMN serie VARCHAR(20) NOT NULL DEFAULT ''")
        End If
        If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "ven_documentos") AndAlso Not Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "ven_documentos", "serie") Then
            ' Existing rows get '' so they pass NOT NULL; the series migration later fills any
            ' serie left empty.
            Ejecutar(cn, "ALTER TABLE ven_documentos ADD COLUMN serie VARCHAR(20) NOT NULL DEFAULT ''")
            Ejecutar(cn, "ALTER TABLE ven_documentos DROP CONSTRAINT IF EXISTS uq_documentos_folio; DROP INDEX IF EXISTS uq_documentos_folio; CREATE UNIQUE INDEX uq_documentos_folio ON ven_documentos (sucursal_id, tipo_documento_id, serie, folio)")
        End If
    End Sub

    ' ============================================================
    ' DIAGNOSTICO POS SIN ARRANCAR FORMS
    ' ============================================================
    Public Sub ImprimirEstadoVentasPos()
        Console.Write(ObtenerEstadoVentasPos())
    End Sub

    Public Function ObtenerEstadoVentasPos() As String
        Dim txt As New StringBuilder
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            txt.AppendLine("Base: " & Conexion.BaseDatos)
            For Each t In {"ven_tipos_documento", "ven_documentos_folios", "ven_documentos", "ven_documentos_detalle", "ven_documentos_pagos", "ven_caja_sesiones", "ven_caja_movimientos", "cat_cajas"}
                ' Table names come from the fixed array above. If any of them is absent the query
                ' raises and no report is returned.
                Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM " & t, cn)
                    txt.AppendLine(t & ": " & Convert.ToInt32(cmd.ExecuteScalar).ToString)
                End Using
            Next
        End Using
        Return txt.ToString
    End Function

    Public Sub ImprimirTiposDocumentoVentas()
        Dim txt As New StringBuilder
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            ' A NULL orden_proceso sorts as 99, after the ordered steps. The backslash makes '_'
            ' literal, so only codes starting with 'VTA_' match.
            Using cmd As New NpgsqlCommand("SELECT codigo, nombre, proceso_negocio, orden_proceso, activo FROM ven_tipos_documento WHERE proceso_negocio='VENTA_CICLO' OR codigo LIKE 'VTA\_%' ORDER BY COALESCE(orden_proceso,99), codigo", cn)
                Using rd = cmd.ExecuteReader
                    While rd.Read
                        ' PadRight never truncates, so a value longer than its width pushes the
                        ' next columns right.
                        txt.AppendLine(rd.GetString(0).PadRight(20) &
                                       rd.GetString(1).PadRight(50) &
                                       (If(rd.IsDBNull(2), "-", rd.GetString(2))).PadRight(15) &
                                       (If(rd.IsDBNull(3), "-", rd.GetInt32(3).ToString)).PadRight(5) &
                                       (If(Convert.ToBoolean(rd.GetValue(4)), "activo", "INACTIVO")))
                    End While
                End Using
            End Using
        End Using
        Console.Write(txt.ToString)
    End Sub

    Private Sub CopiarSucursales(origen As NpgsqlConnection, destino As NpgsqlConnection)
        Using cmd As New NpgsqlCommand("SELECT id,nombre,COALESCE(domicilio,'') domicilio,COALESCE(activo,true) activo FROM sis_sucursales", origen)
            Using rd = cmd.ExecuteReader
                While rd.Read
                    ' The source id is kept so references in the destination still line up. On
                    ' conflict only nombre, domicilio and activo are overwritten, and other
                    ' destination columns keep their values.
                    Using ins As New NpgsqlCommand("INSERT INTO sis_sucursales(id,nombre,domicilio,activo) VALUES(@id, @n, @d, @a) ON CONFLICT (id) DO UPDATE SET nombre=@n,domicilio=@d,activo=@a", destino)
                        ins.Parameters.AddWithValue("@id", Convert.ToInt32(rd("id")))
                        ins.Parameters.AddWithValue("@n", rd("nombre").ToString)
                        ins.Parameters.AddWithValue("@d", rd("domicilio").ToString)
                        ins.Parameters.AddWithValue("@a", Convert.ToBoolean(rd("activo")))
                        ins.ExecuteNonQuery()
                    End Using
                End While
            End Using
        End Using
    End Sub

    Private Sub CopiarUsuarios(origen As NpgsqlConnection, destino As NpgsqlConnection)
        ' TRIM only strips the ends. A missing middle part leaves a double space, and all parts
        ' missing give an empty name.
        Dim selText As String = "SELECT id, TRIM(CONCAT(COALESCE(nombre,''),' ',COALESCE(paterno,''),' ',COALESCE(materno,''))) AS nombre_completo, usuario, password_hash, COALESCE(status,true) activo, sucursal_id, COALESCE(acceso_todas_sucursales,true) acceso_todas FROM sis_usuarios"
        Using cmd As New NpgsqlCommand(selText, origen)
            Using rd = cmd.ExecuteReader
                While rd.Read
                    Using ins As New NpgsqlCommand("INSERT INTO sis_usuarios(id,nombre,usuario,password_hash,activo,sucursal_id,acceso_todas_sucursales) VALUES(@id, @n, @u, @p, @a, @s, @t) ON CONFLICT (id) DO UPDATE SET nombre=@n,usuario=@u::citext,password_hash=@p,activo=@a,sucursal_id=@s,acceso_todas_sucursales=@t", destino)
                        ins.Parameters.AddWithValue("@id", Convert.ToInt32(rd("id")))
                        ' A blank full name falls back to the login so nombre is never empty.
                        ins.Parameters.AddWithValue("@n", If(String.IsNullOrWhiteSpace(rd("nombre_completo").ToString), rd("usuario").ToString, rd("nombre_completo").ToString))
                        ins.Parameters.AddWithValue("@u", rd("usuario").ToString)
                        ins.Parameters.AddWithValue("@p", rd("password_hash").ToString)
                        ins.Parameters.AddWithValue("@a", Convert.ToBoolean(rd("activo")))
                        ' A NULL branch is passed as DBNull, leaving the user without a home
                        ' branch.
                        ins.Parameters.AddWithValue("@s", If(IsDBNull(rd("sucursal_id")), DBNull.Value, rd("sucursal_id")))
                        ins.Parameters.AddWithValue("@t", Convert.ToBoolean(rd("acceso_todas")))
                        ins.ExecuteNonQuery()
                    End Using
                End While
            End Using
        End Using
    End Sub

    Private Sub AsignarPermisosUsuarios(destino As NpgsqlConnection)
        ' Only user id 1 gets every form. ON CONFLICT DO NOTHING leaves existing permission rows
        ' as they are, including ones with puede_abrir false.
        Ejecutar(destino, "INSERT INTO sis_permisos(usuario_id,formulario_id,puede_abrir) SELECT u.id,f.id,true FROM sis_usuarios u CROSS JOIN sis_formularios f WHERE u.id=1 ON CONFLICT DO NOTHING")
    End Sub

#End Region

    Private Sub RegistrarErrorArranque(sql As String, ex As Exception)
        ' SqlState exists only for PostgresException. For other errors it is Nothing and the
        ' detail starts with a space.
        Dim estado As String = TryCast(ex, PostgresException)?.SqlState
        ' Whitespace is collapsed so a multi-line statement fits on one log line. The step name
        ' and tolerance are whatever was current when the statement failed.
        _erroresArranque.Add((_pasoActual,
                               Regex.Replace(If(sql, ""), "\s+", " ").Trim,
                               estado & " " & ex.Message,
                               _pasoTolerante))
    End Sub

#Region "Negocio: peculiaridades de catálogo"

    Private Sub LlenarUnidadSatSecundaria(cn As NpgsqlConnection)
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_articulos") Then Return
        ' A base unit is mapped only when all its articles with a non-blank SAT code agree on
        ' exactly one. Units with two or more different codes are skipped. Only a blank secondary
        ' code is filled, and never for an article whose alternate unit is its base unit.
        Using cmd As New NpgsqlCommand("WITH mapa AS (SELECT unidad_base_id AS uid, min(clave_unidad_sat) AS clave FROM cat_articulos" & vbCrLf &
                                       " WHERE COALESCE(TRIM(clave_unidad_sat),'') <> '' GROUP BY unidad_base_id HAVING count(DISTINCT clave_unidad_sat) = 1)" & vbCrLf &
                                       "UPDATE cat_articulos a SET clave_unidad_sat_secundaria = m.clave FROM mapa m" & vbCrLf &
                                       " WHERE m.uid = a.unidad_alterna_id AND a.unidad_alterna_id IS DISTINCT FROM a.unidad_base_id" & vbCrLf &
                                       "   AND COALESCE(TRIM(a.clave_unidad_sat_secundaria),'') = ''", cn)
            ' n counts articles updated in this run; a repeat run finds them filled and returns 0.
            Dim n = cmd.ExecuteNonQuery
            If n > 0 Then Log.Information("Unidad SAT secundaria: {Articulos} articulo(s) la tomaron del catalogo (unidad alterna = la misma clave que esa unidad como base)", n)
        End Using
    End Sub


#End Region

End Module
