' Startup maintenance steps and console utilities for the PostgreSQL database, run through Npgsql.
' Three of the steps run only once. Each checks that its tables exist, skips itself if
' sis_migraciones already has a row with its version key and exitosa=true, does its work, and then
' writes that marker row. The other steps have no marker and are written to be rerun safely, using
' IF NOT EXISTS, ON CONFLICT DO NOTHING or filters that stop matching once applied. Small helpers
' read information_schema and pg_indexes to see what is already there. The public entry points
' each open their own connection through Conexion.ObtenerConexion and pass it down.
Imports System.Data.Common
Imports Npgsql
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text

Partial Module SistemaBootstrap

    ''' <summary>
    ''' Converts the stored cost of non-purchase detail rows into the captured unit. For example, a
    ''' row with costo_unitario 2.5, factor_conversion 12 and a matching inventory movement cost of
    ''' 2.5 becomes round(2.5*12, 4) = 30.0000. The movement match must be within 0.0005 and use the
    ''' same document and article. After the update the row no longer matches its movement cost.
    ''' </summary>
    Private Sub CostoRenglonVentaPorUnidadCapturada(cn As NpgsqlConnection)
        ' A missing table returns without writing the marker, so the step is tried again on the
        ' next startup.
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "sis_migraciones") Then Return
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "ven_documentos_detalle") Then Return
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "inv_movimientos_inventario") Then Return

        ' Only successful marker rows count, so a version recorded with exitosa=false does not
        ' block the step.
        Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM sis_migraciones WHERE version=@v AND exitosa=true", cn)
            cmd.Parameters.AddWithValue("@v", "T20260926C")
            If Convert.ToInt64(cmd.ExecuteScalar()) > 0 Then Return
        End Using

        ' T20260926C: en documentos que no son de compra, el costo del renglon
        ' capturado en unidad alterna se pasa a la unidad capturada (se multiplica
        ' por el factor). Solo se tocan los renglones cuyo costo coincide con el
        ' del movimiento de inventario del mismo documento y articulo.
        Dim sql = "UPDATE ven_documentos_detalle dd " &
                  "SET costo_unitario = round(dd.costo_unitario * dd.factor_conversion, 4) " &
                  "FROM ven_documentos d " &
                  "JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id " &
                  "WHERE dd.documento_id = d.id " &
                  "AND COALESCE(td.genero,'') <> 'COMPRA' " &
                  "AND dd.factor_conversion > 0 AND dd.factor_conversion <> 1 " &
                  "AND dd.costo_unitario <> 0 " &
                  "AND EXISTS (SELECT 1 FROM inv_movimientos_inventario m " &
                  "WHERE m.documento_id = d.id AND m.articulo_id = dd.articulo_id " &
                  "            AND abs(m.costo_unitario - dd.costo_unitario) < 0.0005)"
        ' Holds the affected-row count, which goes into the marker description.
        Dim renglones As Integer
        Try
            Using cmd As New NpgsqlCommand(sql, cn)
                ' Timeout is in seconds. The UPDATE can scan the whole detail table joined to
                ' documents and movements.
                cmd.CommandTimeout = 600
                renglones = cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ' The SQL text is logged and the method returns before the marker, so a failed update
            ' is retried on the next startup.
            RegistrarErrorArranque(sql, ex)
            Return
        End Try

        Try
            ' ON CONFLICT DO NOTHING turns any conflicting existing row into a silent no-op
            ' instead of an exception.
            Using cmd As New NpgsqlCommand("INSERT INTO sis_migraciones (version, descripcion, modulo, fecha_aplicada, exitosa, error)
VALUES (@v, @d, 'Inventarios', NOW(), true, NULL) ON CONFLICT DO NOTHING", cn)
                cmd.Parameters.AddWithValue("@v", "T20260926C")
                cmd.Parameters.AddWithValue("@d", "Costo de renglones vendidos en unidad alterna pasado a unidad capturada: " & renglones & " renglon(es)")
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ' A marker failure is only logged. The cost update is already applied, and the missing
            ' marker lets the step run again next startup.
            RegistrarErrorArranque("marca T20260926C", ex)
        End Try
    End Sub

    ''' <summary>
    ''' One-time step that turns on the reorder display in every cash box and turns off "Solo con
    ''' saldo" in the company settings. It also changes that column's default.
    ''' </summary>
    Private Sub PrenderReordenYApagarSoloConSaldo(cn As NpgsqlConnection)
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "sis_migraciones") Then Return

        Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM sis_migraciones WHERE version=@v AND exitosa=true", cn)
            cmd.Parameters.AddWithValue("@v", "T20260915")
            If Convert.ToInt64(cmd.ExecuteScalar()) > 0 Then Return
        End Using

        ' T20260915: las cajas muestran min/max/reorden y los buscadores de articulo
        ' nacen sin "Solo con saldo". El default de la columna tambien se voltea para
        ' que los registros nuevos nazcan igual. Defensivo: si la columna no existe
        ' este volteo no hace nada.
        Dim prendidas = 0
        ' cat_cajas is optional. Without it, prendidas stays 0 and the settings change still runs.
        If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_cajas") Then
            ' Only rows that are still false are updated, so the count equals the boxes actually
            ' switched and a rerun changes nothing.
            Using cmd As New NpgsqlCommand("UPDATE cat_cajas SET pos_mostrar_reorden = true WHERE pos_mostrar_reorden = false", cn)
                prendidas = cmd.ExecuteNonQuery()
            End Using
        End If
        ' The DO block checks the column on the server. When the column is absent, neither the
        ' ALTER nor the UPDATE runs and no error is raised. When it exists, every settings row is
        ' set to false.
        Dim sqlDefault = "DO $$ BEGIN " &
                         "IF EXISTS (SELECT 1 FROM information_schema.columns " &
                         "WHERE table_schema = current_schema() AND table_name = 'sis_empresa_configuracion' " &
                         "AND column_name = 'buscar_solo_con_saldo') THEN " &
                         "ALTER TABLE sis_empresa_configuracion ALTER COLUMN buscar_solo_con_saldo SET DEFAULT FALSE; " &
                         "UPDATE sis_empresa_configuracion SET buscar_solo_con_saldo = false; " &
                         "END IF; END $$"
        Try
            Using cmd As New NpgsqlCommand(sqlDefault, cn)
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ' Returning here skips the marker. The cat_cajas update already ran, but a retry
            ' touches only rows still false.
            RegistrarErrorArranque(sqlDefault, ex)
            Return
        End Try
        ' This insert is not inside a Try, so a failure here propagates to the caller.
        Using cmd As New NpgsqlCommand("INSERT INTO sis_migraciones (version, descripcion, modulo, fecha_aplicada, exitosa, error)
VALUES (@v, @d, 'Sistema', NOW(), true, NULL) ON CONFLICT DO NOTHING", cn)
            cmd.Parameters.AddWithValue("@v", "T20260915")
            cmd.Parameters.AddWithValue("@d", "La caja muestra min/max/reorden (" & prendidas & " caja(s) prendidas) y los buscadores nacen sin 'Solo con saldo'")
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' One-time cleanup that deletes inactive REF-* spare-part articles, and then the empty REF-*
    ''' lines, but only while the LOGISTICA module is not active.
    ''' </summary>
    Private Sub QuitarRefaccionesSinTaller(cn As NpgsqlConnection)
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "sis_migraciones") Then Return
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_articulos") Then Return
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_lineas_articulo") Then Return

        Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM sis_migraciones WHERE version=@v AND exitosa=true", cn)
            cmd.Parameters.AddWithValue("@v", "R20260913")
            If Convert.ToInt64(cmd.ExecuteScalar()) > 0 Then Return
        End Using

        ' R20260913: con el taller apagado las refacciones inactivas del sembrado
        ' (REF-*) se quitan, con sus lineas vacias. Con el modulo prendido no se
        ' toca nada. Se queda lo que ya tiene uso real (su borrado lo rechaza la FK).
        Dim logisticaActivaAntes = False
        ' bool_or is true if any LOGISTICA row is active. With no rows it yields NULL, which
        ' COALESCE turns into false, so a missing module counts as off.
        Using cmd As New NpgsqlCommand("SELECT COALESCE(bool_or(activo), false) FROM sis_modulos WHERE codigo='LOGISTICA'", cn)
            logisticaActivaAntes = Convert.ToBoolean(cmd.ExecuteScalar())
        End Using

        Dim refaccionesQuitadas = 0
        Dim refaccionesConUso = 0
        Dim lineasQuitadas = 0
        ' When the module is on, nothing is deleted, but the marker is still written below. The
        ' cleanup then never runs later, even if the module is switched off.
        If Not logisticaActivaAntes Then
            ' Una sola por transaccion; la que no se puede borrar se deja.
            Dim ids As New List(Of Integer)
            ' The ids are read completely and the reader is closed before any DELETE. An open
            ' reader blocks other commands on the same Npgsql connection.
            Using cmd As New NpgsqlCommand("SELECT id FROM cat_articulos WHERE codigo LIKE 'REF-%' AND tipo_producto='REFACCION' AND activo=false", cn)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                    While dr.Read()
                        ids.Add(dr.GetInt32(0))
                    End While
                End Using
            End Using
            For Each artId In ids
                ' Each delete has its own transaction, so one refused delete rolls back only
                ' itself. Any exception, not just a foreign-key refusal, is counted in
                ' refaccionesConUso and the loop continues.
                Using tx = cn.BeginTransaction()
                    Try
                        Using delArt As New NpgsqlCommand("DELETE FROM cat_articulos WHERE id=@id", cn, tx)
                            delArt.Parameters.AddWithValue("@id", artId)
                            delArt.ExecuteNonQuery()
                        End Using
                        tx.Commit()
                        refaccionesQuitadas += 1
                    Catch
                        tx.Rollback()
                        refaccionesConUso += 1
                    End Try
                End Using
            Next
            Dim lineas As New List(Of Integer)
            ' The query runs after the article deletes, so lines emptied by them now qualify.
            ' ambitos must read exactly 'TALLER' as text, and lines that still have any article
            ' are excluded.
            Using cmd As New NpgsqlCommand("SELECT l.id FROM cat_lineas_articulo l WHERE l.codigo LIKE 'REF-%' AND l.activo=false AND COALESCE(l.ambitos::text,'')='TALLER' AND NOT EXISTS (SELECT 1 FROM cat_articulos a WHERE a.linea_id=l.id)", cn)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                    While dr.Read()
                        lineas.Add(dr.GetInt32(0))
                    End While
                End Using
            End Using
            For Each linId In lineas
                Using tx = cn.BeginTransaction()
                    Try
                        Using delLin As New NpgsqlCommand("DELETE FROM cat_lineas_articulo WHERE id=@id", cn, tx)
                            delLin.Parameters.AddWithValue("@id", linId)
                            delLin.ExecuteNonQuery()
                        End Using
                        tx.Commit()
                        lineasQuitadas += 1
                    Catch
                        tx.Rollback() ' la usa otro articulo: queda
                    End Try
                End Using
            Next
        End If

        ' The description reports the three counters, or a fixed text when the module was active
        ' and nothing was touched.
        Using cmd As New NpgsqlCommand("INSERT INTO sis_migraciones (version, descripcion, modulo, fecha_aplicada, exitosa, error)
VALUES (@v, @d, 'Sistema', NOW(), true, NULL) ON CONFLICT DO NOTHING", cn)
            cmd.Parameters.AddWithValue("@v", "R20260913")
            cmd.Parameters.AddWithValue("@d", If(logisticaActivaAntes,
                "Taller encendido: no se quito ninguna refaccion",
                "Taller apagado: " & refaccionesQuitadas & " refacciones y " & lineasQuitadas & " familias REF-* quitadas; " & refaccionesConUso & " se quedan (tienen uso)"))
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Public entry point that opens and disposes its own connection around the private overload.
    ''' </summary>
    Public Sub SembrarRefaccionesBase()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            SembrarRefaccionesBase(cn)
        End Using
    End Sub

    ''' <summary>
    ''' Seeds the spare-part catalog for every company found in tes_empresas.
    ''' </summary>
    Private Sub SembrarRefaccionesBase(cn As NpgsqlConnection)
        ' Sembrado defensivo del catalogo de refacciones por empresa.
        ' Sin tipos de producto o lineas no se toca nada.
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_tipos_producto") Then Return
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_lineas_articulo") Then Return


        ' The company ids are buffered first so the reader is closed before the per-company
        ' seeding runs.
        Dim empresas As New List(Of Integer)
        Using cmd As New NpgsqlCommand("SELECT id FROM tes_empresas", cn)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    empresas.Add(dr.GetInt32(0))
                End While
            End Using
        End Using

        For Each emp In empresas
            Try
                ' A failure for one company is written to the import log and the loop moves on to
                ' the next company.
                LogisticaPos.SembrarCatalogoRefacciones(emp, Nothing, 0)
            Catch ex As Exception
                EscribirLogImportacion("SembrarRefaccionesBase empresa " & emp & " - ERROR: " & ex.Message)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Returns True only when information_schema reports "YES". A missing table or column gives
    ''' Nothing from ExecuteScalar and therefore False.
    ''' </summary>
    Private Function ColumnaEsNullable(cn As NpgsqlConnection, tabla As String, columna As String) As Boolean
        Using cmd As New NpgsqlCommand("SELECT is_nullable FROM information_schema.columns WHERE table_schema=current_schema() AND table_name=@t AND column_name=@c", cn)
            cmd.Parameters.AddWithValue("@t", tabla)
            cmd.Parameters.AddWithValue("@c", columna)
            Dim resultado = cmd.ExecuteScalar()
            Return resultado IsNot Nothing AndAlso resultado.ToString() = "YES"
        End Using
    End Function

    ''' <summary>
    ''' The lookup is limited to current_schema(), matching the schema used by the other
    ''' information_schema queries here.
    ''' </summary>
    Private Function ExisteIndice(cn As NpgsqlConnection, esquema As String, tabla As String, indice As String) As Boolean
        Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM pg_indexes WHERE schemaname=current_schema() AND tablename=@t AND indexname=@i", cn)
            cmd.Parameters.AddWithValue("@t", tabla)
            cmd.Parameters.AddWithValue("@i", indice)
            Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    ''' <summary>
    ''' Drops every foreign key in the current schema that includes the given column. If none exist,
    ''' the method does nothing.
    ''' </summary>
    Private Sub QuitarLlaveForanea(cn As NpgsqlConnection, tabla As String, columna As String)
        Dim llaves As New List(Of String)
        ' The join also matches on schema, because constraint names are only unique per schema.
        Using cmd As New NpgsqlCommand("
SELECT tc.constraint_name
  FROM information_schema.table_constraints tc
  JOIN information_schema.key_column_usage kcu
    ON kcu.constraint_name = tc.constraint_name AND kcu.table_schema = tc.table_schema
 WHERE tc.constraint_type = 'FOREIGN KEY'
   AND tc.table_schema = current_schema()
   AND tc.table_name = @t AND kcu.column_name = @c", cn)
            cmd.Parameters.AddWithValue("@t", tabla)
            cmd.Parameters.AddWithValue("@c", columna)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    llaves.Add(dr.GetString(0))
                End While
            End Using
        End Using
        ' The names are collected first and dropped only after the reader is closed, one ALTER per
        ' constraint.
        For Each llave In llaves
            Ejecutar(cn, "ALTER TABLE " & tabla & " DROP CONSTRAINT " & llave)
        Next
    End Sub

    ''' <summary>
    ''' Brings the physical-inventory tables up to the per-count model. The order matters: the
    ''' unique index on inv_marbetes_conteos is created before the backfill, so the backfill's ON
    ''' CONFLICT DO NOTHING skips marbetes already copied when the method reruns.
    ''' </summary>
    Private Sub AsegurarInventarioFisicoProceso(cn As NpgsqlConnection)
        ' Defensivo, cada paso es idempotente y se puede volver a correr.
        If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "inv_inventarios_fisicos") Then
            ' Se conservan por compatibilidad.
        End If
        ' Only CAPTURADO rows with a count and no final quantity change, so a rerun finds nothing
        ' left to update.
        If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "inv_inventarios_fisicos_marbetes") Then
            ' La cantidad contada queda como final y el marbete queda RECONCILIADO.
            Ejecutar(cn, "UPDATE inv_inventarios_fisicos_marbetes SET cantidad_final=cantidad_contada, estatus='RECONCILIADO' WHERE cantidad_contada IS NOT NULL AND cantidad_final IS NULL AND estatus='CAPTURADO'")
        End If
        If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "inv_marbetes_conteos") Then
            ' El conteo se identifica por marbete_id, numero_conteo y partida.
            If Not ExisteIndice(cn, Conexion.BaseDatos, "inv_marbetes_conteos", "uq_marbete_conteo_partida") Then
                Ejecutar(cn, "CREATE UNIQUE INDEX IF NOT EXISTS uq_marbete_conteo_partida ON inv_marbetes_conteos (marbete_id, numero_conteo, partida)")
            End If
            ' The older uq_marbete_conteo is removed only after the wider index exists. It may
            ' back a constraint, so the constraint is dropped first, then any plain index with
            ' that name.
            If ExisteIndice(cn, Conexion.BaseDatos, "inv_marbetes_conteos", "uq_marbete_conteo") Then
                Ejecutar(cn, "ALTER TABLE inv_marbetes_conteos DROP CONSTRAINT IF EXISTS uq_marbete_conteo; DROP INDEX IF EXISTS uq_marbete_conteo")
            End If
        End If
        If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "inv_inventarios_fisicos_marbetes") Then
            ' Each marbete with a counted quantity becomes count 1, partida 1. A missing capture
            ' date falls back to NOW().
            Ejecutar(cn, "INSERT INTO inv_marbetes_conteos (marbete_id, numero_conteo, partida, cantidad, usuario_captura_id, fecha, observaciones)
SELECT id, 1, 1, cantidad_contada, usuario_captura_id, COALESCE(fecha_captura,NOW()), 'Backfill 2026-07-26: conteo unico del modelo anterior'
FROM inv_inventarios_fisicos_marbetes WHERE cantidad_contada IS NOT NULL ON CONFLICT DO NOTHING")
        End If
        If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_articulos") Then
            ' La presentacion que venia de la unidad alterna con el mismo factor se retira.
            Ejecutar(cn, "UPDATE cat_articulos SET presentacion_factor=NULL, presentacion_origen=NULL
WHERE presentacion_origen='UNIDAD_ALTERNA' AND presentacion_factor IS NOT DISTINCT FROM factor_conversion")
        End If
        ' The index is created in the same branch, so it is only attempted on the run that adds
        ' the column. NOT NULL DEFAULT fills existing rows with 'NORMAL'.
        If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_articulos") AndAlso Not Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "cat_articulos", "clasificacion_inventario") Then
            ' NORMAL es el valor de antes y sigue siendo el default.
            Ejecutar(cn, "ALTER TABLE cat_articulos ADD COLUMN clasificacion_inventario VARCHAR(20) NOT NULL DEFAULT 'NORMAL'")
            Ejecutar(cn, "CREATE INDEX IF NOT EXISTS ix_clasificacion_inventario ON cat_articulos (clasificacion_inventario)")
        End If

    End Sub

    ''' <summary>
    ''' Writes the status text to the console without a trailing newline.
    ''' </summary>
    Public Sub ImprimirEstadoLogisticaPos()
        Console.Write(ObtenerEstadoLogisticaPos())
    End Sub

    ''' <summary>
    ''' Builds a plain-text report of row counts for six logistics tables and the LOGISTICA module
    ''' flag. Every listed table must exist, or the COUNT query throws.
    ''' </summary>
    Public Function ObtenerEstadoLogisticaPos() As String
        Dim sb As New System.Text.StringBuilder()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            sb.AppendLine("Base: " & Conexion.BaseDatos)
            For Each tabla In {"log_vehiculos", "log_choferes", "log_puntos_revision", "log_checkins_vehiculo",
                               "log_ordenes_taller", "log_embarques"}
                ' The table names come from the fixed array above and are concatenated into the
                ' SQL.
                Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM " & tabla, cn)
                    sb.AppendLine(tabla & ": " & Convert.ToInt32(cmd.ExecuteScalar()).ToString())
                End Using
            Next
            Using cmd As New NpgsqlCommand("SELECT activo FROM sis_modulos WHERE codigo='LOGISTICA'", cn)
                Dim resultado = cmd.ExecuteScalar()
                ' ExecuteScalar returns Nothing when there is no LOGISTICA row, and the report
                ' shows "NO EXISTE" in that case.
                sb.AppendLine("modulo LOGISTICA activo: " & If(resultado Is Nothing, "NO EXISTE", Convert.ToBoolean(resultado).ToString()))
            End Using
        End Using
        Return sb.ToString()
    End Function

    ' Utileria pasajera para aplicar en POS las piezas del modulo de traspasos:
    ' columna traspaso_rama en ven_documentos y el modulo TRASPASOS.
    Public Sub AplicarTraspasosPos()
        ' Structure comes first, so the seeding on the second connection runs after the column and
        ' the TRASPASOS module row exist.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            AsegurarEstructuraTraspasos(cn)
            Console.WriteLine("Traspasos aplicado.")
        End Using
        Using cn2 = Conexion.ObtenerConexion()
            cn2.Open()
            SembrarDatosIniciales(cn2)
        End Using
    End Sub

    Private Sub AsegurarEstructuraTraspasos(cn As NpgsqlConnection)
        If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "ven_documentos") AndAlso Not Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "ven_documentos", "traspaso_rama") Then
            ' The column is added only when missing. Existing documents get NULL.
            Ejecutar(cn, "ALTER TABLE ven_documentos ADD COLUMN traspaso_rama citext DEFAULT NULL")
        End If
        ' The module is inserted inactive. If a TRASPASOS row already exists, ON CONFLICT keeps
        ' its current activo value.
        Ejecutar(cn, "INSERT INTO sis_modulos (codigo, nombre, activo) VALUES ('TRASPASOS', 'Traspasos', false) ON CONFLICT DO NOTHING")
    End Sub

    Public Sub ImprimirEstadoTraspasosPos()
        Console.Write(ObtenerEstadoTraspasosPos())
    End Sub

    ''' <summary>
    ''' Reports the TRASPASOS module flag and the number of documents for each listed document-type
    ''' code.
    ''' </summary>
    Public Function ObtenerEstadoTraspasosPos() As String
        Dim sb As New System.Text.StringBuilder()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            sb.AppendLine("Base: " & Conexion.BaseDatos)
            Using cmd As New NpgsqlCommand("SELECT activo FROM sis_modulos WHERE codigo='TRASPASOS'", cn)
                Dim resultado = cmd.ExecuteScalar()
                sb.AppendLine("modulo TRASPASOS activo: " & If(resultado Is Nothing, "NO EXISTE", Convert.ToBoolean(resultado).ToString()))
            End Using
            For Each codigo In {"RN0101", "RS0102", "RE0103", "RS0105", "RE0104"}
                ' Casting the parameter to citext makes the code comparison case-insensitive.
                Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM ven_documentos d INNER JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id WHERE t.codigo=@c::citext", cn)
                    cmd.Parameters.AddWithValue("@c", codigo)
                    sb.AppendLine(codigo & ": " & Convert.ToInt32(cmd.ExecuteScalar()).ToString())
                End Using
            Next
        End Using
        Return sb.ToString()
    End Function

    ' Utileria pasajera para aplicar la estructura de facturacion electronica
    ' CFDI 4.0 y carta porte.
    Public Sub AplicarFacturacionElectronicaPos()
        ' Both structure steps share one connection. The console message is printed after it is
        ' closed.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            AsegurarEstructuraFacturacionElectronica(cn)
            AsegurarEstructuraCartaPorte(cn)
        End Using
        Console.WriteLine("Facturacion electronica (CFDI 4.0): estructura verificada.")
    End Sub


End Module
