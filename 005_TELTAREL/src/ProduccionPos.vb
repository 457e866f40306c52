' Manages production in a PostgreSQL-backed point of sale. It keeps dated recipe versions with
' their inputs and work centers. Production orders explode the active recipe into frozen
' requirements, and completing or cancelling an order writes paired inventory documents and
' movements. Recipe amounts reach base inventory units through SqlFactorARenglonBase, and
' SqlKgPorUnidad supplies the kilo equivalences for ProducirDirecto's kilo balance. The usual path
' is CrearOrden, an optional capture of consumption, then TerminarOrden, with CancelarOrden
' undoing either state; ProducirDirecto chains these steps and commits each one separately.
' AsegurarExistenciaProduciendo and ReversarProduccionDeVenta instead run inside the caller's sale
' transaction and tie their movements to the sale document.
Imports System.Globalization
Imports Npgsql

''' <summary>
''' Produccion (receta -> orden -> terminar / cancelar).
''' - La receta es versionada: cada version rinde cantidad_rendimiento del producto y cada
'''   renglon se captura en una unidad definida del insumo (base, alterna o Kg).
''' - CrearOrden explota la receta y congela los requeridos y el costo de cada insumo.
''' - TerminarOrden genera la salida de materia prima y la entrada de producto terminado,
'''   ambas liquidadas y referenciadas entre si.
''' - CancelarOrden genera los contramovimientos y cancela los documentos originales.
''' - AsegurarExistenciaProduciendo produce al vender los articulos marcados para ello.
''' </summary>
Public Module ProduccionPos

    ' Tolerancia del cuadre de kilos (al centesimo de kilo)
    Private Const ToleranciaKilos As Decimal = 0.01D

    ' Cuantos kilos equivale UNA unidad base del articulo: 1 si su base es Kg, su
    ' presentacion_factor si tiene uno distinto de 1, o NULL si no se sabe.
    ' Espera alias: a=cat_articulos, ub=unidad base.
    Private Const SqlKgPorUnidad As String =
        "(CASE WHEN ub.codigo = 'Kg' THEN 1::numeric WHEN COALESCE(a.presentacion_factor,1) <> 1 THEN a.presentacion_factor END)"

    ' Cuantas unidades BASE de inventario vale UNA unidad del renglon de la receta:
    '   * renglon en la unidad base: 1
    '   * renglon en la unidad alterna con factor_conversion capturado: ese factor
    '   * renglon en Kg sobre un articulo que no es base Kg y tiene presentacion: 1 / presentacion_factor
    '   * cualquier otro caso: 1
    ' Espera alias: d=pro_recetas_detalle, a=cat_articulos, ub=unidad base, u=unidad del renglon.
    Public Const SqlFactorARenglonBase As String =
        "(CASE WHEN d.unidad_id = a.unidad_base_id THEN 1::numeric " &
        "WHEN d.unidad_id = a.unidad_alterna_id AND COALESCE(a.factor_conversion,0) > 0 THEN a.factor_conversion " &
        "WHEN u.codigo = 'Kg' AND COALESCE(ub.codigo,'') <> 'Kg' AND COALESCE(a.presentacion_factor,1) <> 1 " &
        "THEN 1::numeric / a.presentacion_factor " &
        "ELSE 1::numeric END)"

    ' ------------------------------------------------------------------
    ' Receta (rendimiento / versionada)
    ' ------------------------------------------------------------------

    ' La receta tiene VERSIONES fechadas. Modelo:
    ' - Si la formula capturada es IGUAL a la vigente: se actualiza la misma version (notas).
    ' - Si CAMBIO (rendimiento, unidad del rendimiento o insumos): se CIERRA la version vigente
    '   (vigente_hasta = hoy) y se inserta una version NUEVA (vigente_desde = hoy). Las
    '   versiones anteriores quedan intactas para las ordenes historicas.
    Public Function GuardarReceta(articuloId As Integer, cantidadRendimiento As Decimal, unidadId As Integer,
                                  lineas As List(Of LineaRecetaDTO),
                                  centrosTrabajo As List(Of CentroTrabajoRecetaDTO),
                                  notas As String,
                                  usuarioId As Integer) As Integer
        ' A recipe needs at least one input line and a positive yield. Both checks run before any
        ' connection opens, so a rejected call writes nothing. ExplotarMateriales and
        ' AsegurarExistenciaProduciendo later divide by this yield.
        If lineas Is Nothing OrElse lineas.Count = 0 Then
            Throw New InvalidOperationException("La receta no tiene insumos.")
        End If
        If cantidadRendimiento <= 0D Then Throw New ArgumentException("La cantidad de rendimiento debe ser mayor a cero.")

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Everything below shares one transaction: closing the old version, inserting the new
            ' one, and rewriting lines and work centers. If any step throws, the Catch rolls all
            ' of it back. A bad unit on the last input line therefore leaves the previous version
            ' active and untouched.
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Try
                    ' Version vigente actual (la activa)
                    Dim recetaId As Integer, centinela As Integer = 1
                    ' centinela holds the version number. It is read from the active row, replaced
                    ' by MAX(version)+1 whenever a version is inserted, and reported in the log
                    ' entry. vigenteId stays 0 when no active row exists, which is what marks a
                    ' first recipe.
                    Dim vigenteId As Integer = 0
                    Dim vigenteCant As Decimal = 0D, vigenteUni As Integer = 0
                    ' Only the active row (activo=true) is read. When none exists the defaults
                    ' stay in place and esNueva becomes True.
                    Using cmd As New NpgsqlCommand("SELECT id, version, cantidad_rendimiento, unidad_id FROM pro_recetas WHERE articulo_id=@a AND activo=true", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@a", articuloId)
                        Using reader As NpgsqlDataReader = cmd.ExecuteReader()
                            If reader.Read() Then
                                vigenteId = reader.GetInt32(0)
                                centinela = reader.GetInt32(1)
                                vigenteCant = reader.GetDecimal(2)
                                vigenteUni = reader.GetInt32(3)
                            End If
                        End Using
                    End Using
                    Dim esNueva As Boolean = (vigenteId = 0)
                    ' OrElse short-circuits, so FormulaCambio queries the stored lines only when
                    ' an active version exists and its yield and unit both equal the captured
                    ' ones. The yield comparison is exact decimal equality: 10 and 10.0 are equal,
                    ' while 10 and 10.001 count as a change.
                    Dim cambio As Boolean = esNueva _
                                            OrElse vigenteCant <> cantidadRendimiento _
                                            OrElse vigenteUni <> unidadId _
                                            OrElse FormulaCambio(cn, tx, vigenteId, lineas)

                    ' Two branches insert a version: a brand-new recipe and a changed formula. The
                    ' first branch can still find inactive versions, for example ones left by
                    ' BorrarReceta, and continues their numbering.
                    If esNueva Then
                        ' Primera receta del articulo: numera la version y crea la vigente
                        Using cmd As New NpgsqlCommand("SELECT COALESCE(MAX(version),0)+1 FROM pro_recetas WHERE articulo_id=@a", cn)
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@a", articuloId)
                            ' MAX(version)+1 runs over all versions of the article, active or not.
                            ' After versions 1 and 2 the next is 3; with no rows at all, COALESCE
                            ' gives 0+1 = 1.
                            centinela = Convert.ToInt32(cmd.ExecuteScalar())
                        End Using
                        recetaId = InsertarVersionReceta(cn, tx, articuloId, centinela, cantidadRendimiento, unidadId, notas)
                    ElseIf cambio Then
                        ' La formula cambio: cierra la version vigente y nace una nueva
                        Using cmd As New NpgsqlCommand("UPDATE pro_recetas SET activo=false, vigente_hasta=CURRENT_DATE, updated_at=NOW() WHERE id=@id", cn)
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@id", vigenteId)
                            cmd.ExecuteNonQuery()
                        End Using
                        Using cmd As New NpgsqlCommand("SELECT COALESCE(MAX(version),0)+1 FROM pro_recetas WHERE articulo_id=@a", cn)
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@a", articuloId)
                            centinela = Convert.ToInt32(cmd.ExecuteScalar())
                        End Using
                        recetaId = InsertarVersionReceta(cn, tx, articuloId, centinela, cantidadRendimiento, unidadId, notas)
                    Else
                        ' Captura repetida sin cambios reales en la formula: solo actualiza notas
                        recetaId = vigenteId
                        Using cmd As New NpgsqlCommand("UPDATE pro_recetas SET notas=@notas, updated_at=NOW() WHERE id=@id", cn)
                            cmd.Transaction = tx
                            ' Blank notes are stored as NULL and non-blank notes are trimmed; the
                            ' other notes columns in this module are written the same way.
                            cmd.Parameters.AddWithValue("@notas", If(String.IsNullOrWhiteSpace(notas), CType(DBNull.Value, Object), notas.Trim()))
                            cmd.Parameters.AddWithValue("@id", recetaId)
                            cmd.ExecuteNonQuery()
                        End Using
                    End If

                    ' Lines are deleted and rewritten for the chosen id in every branch. For a
                    ' freshly inserted version the delete finds nothing. For an unchanged version
                    ' it replaces rows that have the same input, amount and unit, so only the
                    ' renumbering and the line notes actually change.
                    Using cmd As New NpgsqlCommand("DELETE FROM pro_recetas_detalle WHERE receta_id=@id", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", recetaId)
                        cmd.ExecuteNonQuery()
                    End Using

                    ' renglon follows the order of the incoming list, starting at 1, whatever
                    ' numbering the caller used.
                    Dim renglon As Integer = 0
                    For Each linea As LineaRecetaDTO In lineas
                        renglon += 1
                        ' Cada renglon debe medirse en una unidad definida del insumo
                        Dim errUnidad As String = ValidarUnidadDeInsumo(cn, tx, linea.InsumoArticuloId, linea.UnidadId)
                        ' A unit the input cannot be measured in aborts the save with
                        ' ValidarUnidadDeInsumo's message. The Catch then undoes any version
                        ' already closed or inserted above.
                        If errUnidad IsNot Nothing Then Throw New InvalidOperationException(errUnidad)
                        Using cmd As New NpgsqlCommand("INSERT INTO pro_recetas_detalle (receta_id, renglon, insumo_articulo_id, cantidad, unidad_id, notas) VALUES (@r,@ren,@ins,@cant,@u,@notas)", cn)
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@r", recetaId)
                            cmd.Parameters.AddWithValue("@ren", renglon)
                            cmd.Parameters.AddWithValue("@ins", linea.InsumoArticuloId)
                            cmd.Parameters.AddWithValue("@cant", linea.Cantidad)
                            cmd.Parameters.AddWithValue("@u", linea.UnidadId)
                            cmd.Parameters.AddWithValue("@notas", If(String.IsNullOrWhiteSpace(linea.Notas), CType(DBNull.Value, Object), linea.Notas.Trim()))
                            cmd.ExecuteNonQuery()
                        End Using
                    Next

                    ' Work centers are replaced wholesale in the same way. A Nothing list simply
                    ' clears them, whereas an empty input list was rejected at the start.
                    Using cmd As New NpgsqlCommand("DELETE FROM pro_recetas_centros_trabajo WHERE receta_id=@id", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", recetaId)
                        cmd.ExecuteNonQuery()
                    End Using
                    If centrosTrabajo IsNot Nothing Then
                        For Each ct As CentroTrabajoRecetaDTO In centrosTrabajo
                            Using cmd As New NpgsqlCommand("INSERT INTO pro_recetas_centros_trabajo (receta_id, centro_trabajo_id, tiempo_horas, notas) VALUES (@r,@ct,@h,@notas)", cn)
                                cmd.Transaction = tx
                                cmd.Parameters.AddWithValue("@r", recetaId)
                                cmd.Parameters.AddWithValue("@ct", ct.CentroTrabajoId)
                                cmd.Parameters.AddWithValue("@h", ct.TiempoHoras)
                                cmd.Parameters.AddWithValue("@notas", If(String.IsNullOrWhiteSpace(ct.Notas), CType(DBNull.Value, Object), ct.Notas.Trim()))
                                cmd.ExecuteNonQuery()
                            End Using
                        Next
                    End If

                    ' The log entry is written after Commit and names the version number. It flags
                    ' the case where an earlier version was closed, e.g. 'Articulo 7 version 3
                    ' (formula NUEVA, la anterior queda cerrada) (4 insumos)'.
                    tx.Commit()
                    Bitacora.RegistrarBitacora("GUARDAR_RECETA", "recetas", recetaId,
                                               "Articulo " & articuloId & " version " & centinela & If(cambio AndAlso Not esNueva, " (formula NUEVA, la anterior queda cerrada)", "") & " (" & lineas.Count & " insumos)")
                    Return recetaId
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ' True si la formula capturada NO es igual al detalle de la receta vigente (altas, bajas
    ' o cambio de cantidad/unidad en algun insumo). Sin cambio real solo se refrescan las notas
    ' y no se crea una version nueva.
    Private Function FormulaCambio(cn As NpgsqlConnection, tx As NpgsqlTransaction, recetaId As Integer, lineas As List(Of LineaRecetaDTO)) As Boolean
        ' Each stored line becomes a key 'insumo|cantidad|unidad'. The amount is rounded to six
        ' decimals and printed with exactly six, so 2.5 and 2.5000000 both give '15|2.500000|3'.
        Dim vigentes As New List(Of String)()
        Using cmd As New NpgsqlCommand("SELECT insumo_articulo_id, cantidad, unidad_id FROM pro_recetas_detalle WHERE receta_id=@id", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@id", recetaId)
            Using r As NpgsqlDataReader = cmd.ExecuteReader()
                Do While r.Read()
                    vigentes.Add(r.GetInt32(0).ToString() & "|" & Math.Round(r.GetDecimal(1), 6).ToString("0.000000") & "|" & r.GetInt32(2).ToString())
                Loop
            End Using
        End Using
        ' Captured lines get keys built the same way. Notes and line order play no part, so
        ' reordering lines or editing only their notes counts as unchanged.
        Dim nuevos As List(Of String) = lineas.Select(Function(l) l.InsumoArticuloId.ToString() & "|" & Math.Round(l.Cantidad, 6).ToString("0.000000") & "|" & l.UnidadId.ToString()).ToList()
        ' Different counts mean a line was added or removed. Otherwise both lists are sorted and
        ' compared position by position, which is a multiset comparison: a repeated key must
        ' appear the same number of times on both sides.
        If vigentes.Count <> nuevos.Count Then Return True
        vigentes.Sort()
        nuevos.Sort()
        For i As Integer = 0 To vigentes.Count - 1
            If vigentes(i) <> nuevos(i) Then Return True
        Next
        Return False
    End Function

    ' Resultado del borrado de la receta (versiones borradas fisicamente contra las
    ' dadas de baja y un mensaje listo para el usuario).
    Public Class ResultadoBorrarRecetaDTO
        Public Property Borradas As Integer
        Public Property DadasDeBaja As Integer
        Public Property Mensaje As String
    End Class

    ' Borra TODAS las versiones de la receta de un articulo. Si alguna version ya participo
    ' en una orden de produccion / maquila / recepcion no se borra fisicamente, solo se da
    ' de baja. No se permite mientras haya una orden ABIERTA que dependa de la receta.
    Public Function BorrarReceta(articuloId As Integer, usuarioId As Integer) As ResultadoBorrarRecetaDTO
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Try
                    ' Bloquea las versiones del articulo mientras dura la transaccion
                    Dim versiones As New List(Of Integer)()
                    ' FOR UPDATE locks every version row of the article until the transaction
                    ' ends. Another transaction that updates or deletes these rows waits rather
                    ' than slipping between the checks below.
                    Using cmd As New NpgsqlCommand("SELECT id FROM pro_recetas WHERE articulo_id=@a ORDER BY version FOR UPDATE", cn, tx)
                        cmd.Parameters.AddWithValue("@a", articuloId)
                        Using r As NpgsqlDataReader = cmd.ExecuteReader()
                            Do While r.Read()
                                versiones.Add(r.GetInt32(0))
                            Loop
                        End Using
                    End Using
                    ' An article with no versions at all is an error, not a silent no-op.
                    If versiones.Count = 0 Then
                        Throw New InvalidOperationException("Ese articulo no tiene receta.")
                    End If

                    ' No se puede borrar/dar de baja mientras haya una orden ABIERTA que
                    ' dependa de la receta: terminarla o cancelarla primero.
                    Dim abiertas As New List(Of String)()
                    ' Open production orders and open maquila orders are checked against all
                    ' version ids at once with = ANY and the id array. Each match becomes a label
                    ' such as 'produccion #12' in the error text.
                    Using cmd As New NpgsqlCommand(
                        "SELECT 'produccion #' || id FROM pro_ordenes_produccion WHERE receta_id = ANY(@r) AND estatus='ABIERTA'" & vbCrLf &
                        "UNION ALL SELECT 'maquila #' || id FROM maq_ordenes WHERE receta_id = ANY(@r) AND estatus='ABIERTA'", cn, tx)
                        cmd.Parameters.AddWithValue("@r", versiones.ToArray())
                        Using r As NpgsqlDataReader = cmd.ExecuteReader()
                            Do While r.Read()
                                abiertas.Add(r.GetString(0))
                            Loop
                        End Using
                    End Using
                    If abiertas.Count > 0 Then
                        Throw New InvalidOperationException("No se puede borrar la receta: hay ordenes abiertas que dependen de ella (" & String.Join(", ", abiertas) & "). Cancelalas o terminalas primero.")
                    End If

                    ' Versiones que ya participaron en una orden (no se borran, se dan de baja)
                    Dim enUso As New HashSet(Of Integer)()
                    ' Here any order or reception counts, whatever its status. UNION removes
                    ' duplicate ids and the HashSet decides each version once, even when several
                    ' documents reference it.
                    Using cmd As New NpgsqlCommand(
                        "SELECT receta_id FROM pro_ordenes_produccion WHERE receta_id = ANY(@r)" & vbCrLf &
                        "UNION SELECT receta_id FROM maq_ordenes WHERE receta_id = ANY(@r)" & vbCrLf &
                        "UNION SELECT receta_id FROM maq_recepciones WHERE receta_id = ANY(@r)", cn, tx)
                        cmd.Parameters.AddWithValue("@r", versiones.ToArray())
                        Using r As NpgsqlDataReader = cmd.ExecuteReader()
                            Do While r.Read()
                                enUso.Add(r.GetInt32(0))
                            Loop
                        End Using
                    End Using

                    Dim res As New ResultadoBorrarRecetaDTO()
                    ' Each version is decided on its own. Referenced versions are deactivated; an
                    ' existing vigente_hasta is kept and only still-open versions are closed
                    ' today, so their dated history stays readable. Unreferenced versions are
                    ' deleted. Example: three versions where only version 1 is referenced give
                    ' DadasDeBaja = 1 and Borradas = 2.
                    For Each recetaId As Integer In versiones
                        If enUso.Contains(recetaId) Then
                            Using cmd As New NpgsqlCommand("UPDATE pro_recetas SET activo=false, vigente_hasta=COALESCE(vigente_hasta, CURRENT_DATE), updated_at=NOW() WHERE id=@id", cn, tx)
                                cmd.Parameters.AddWithValue("@id", recetaId)
                                cmd.ExecuteNonQuery()
                            End Using
                            res.DadasDeBaja += 1
                        Else
                            Using cmd As New NpgsqlCommand("DELETE FROM pro_recetas WHERE id=@id", cn, tx)
                                cmd.Parameters.AddWithValue("@id", recetaId)
                                cmd.ExecuteNonQuery()
                            End Using
                            res.Borradas += 1
                        End If
                    Next

                    tx.Commit()
                    ' Mensaje joins only the non-zero parts. Two deleted and one deactivated read
                    ' '2 version(es) borrada(s) y 1 dada(s) de baja por tener ordenes en su
                    ' historia'; when only one kind is present, the ' y ' connector is left out.
                    res.Mensaje = If(res.Borradas > 0, res.Borradas & " version(es) borrada(s)", "") _
                                  & If(res.Borradas > 0 AndAlso res.DadasDeBaja > 0, " y ", "") _
                                  & If(res.DadasDeBaja > 0, res.DadasDeBaja & " dada(s) de baja por tener ordenes en su historia", "")
                    ' The log is keyed by the article id because the version ids may no longer
                    ' exist.
                    Bitacora.RegistrarBitacora("BORRAR_RECETA", "recetas", articuloId,
                                               "Articulo " & articuloId & ": " & res.Mensaje)
                    Return res
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ' Inserta una version de receta (vigente desde hoy) dentro de la transaccion y devuelve su id.
    Private Function InsertarVersionReceta(cn As NpgsqlConnection, tx As NpgsqlTransaction, articuloId As Integer, version As Integer,
                                           cantidadRendimiento As Decimal, unidadId As Integer, notas As String) As Integer
        ' The new row starts active, with vigente_desde = CURRENT_DATE and no vigente_hasta, and
        ' its id is read back through CompatibilidadPg.LastInsertedId on the same command. The
        ' caller must already have closed any other active version within the same transaction.
        Using cmd As New NpgsqlCommand("INSERT INTO pro_recetas (articulo_id, version, cantidad_rendimiento, unidad_id, notas, activo, vigente_desde) VALUES (@a, @v, @cant, @u, @notas, true, CURRENT_DATE)", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@a", articuloId)
            cmd.Parameters.AddWithValue("@v", version)
            cmd.Parameters.AddWithValue("@cant", cantidadRendimiento)
            cmd.Parameters.AddWithValue("@u", unidadId)
            cmd.Parameters.AddWithValue("@notas", If(String.IsNullOrWhiteSpace(notas), CType(DBNull.Value, Object), notas.Trim()))
            cmd.ExecuteNonQuery()
            Return CInt(CompatibilidadPg.LastInsertedId(cmd))
        End Using
    End Function

    ' Version de la receta que regia en una fecha dada (o Nothing).
    Public Function ObtenerRecetaVigenteEnFecha(articuloId As Integer, fecha As DateTime) As DataRow
        Dim dt As New DataTable()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Validity is half-open: a version matches day D when vigente_desde <= D <
            ' vigente_hasta, or when it is still open. A version closed on D no longer matches on
            ' D, and one opened and closed on the same day never matches. If several match, ORDER
            ' BY version DESC and the first row pick the highest version.
            Using da As New NpgsqlDataAdapter("SELECT id, articulo_id, version, cantidad_rendimiento, unidad_id, notas, vigente_desde, vigente_hasta" & vbCrLf &
                                              "FROM pro_recetas" & vbCrLf &
                                              "WHERE articulo_id=@a AND vigente_desde <= @f AND (vigente_hasta IS NULL OR vigente_hasta > @f)" & vbCrLf &
                                              "ORDER BY version DESC", cn)
                da.SelectCommand.Parameters.AddWithValue("@a", articuloId)
                ' Only the date part is compared; any time of day in fecha is dropped.
                da.SelectCommand.Parameters.AddWithValue("@f", fecha.Date)
                da.Fill(dt)
            End Using
        End Using
        ' Nothing means no version covered that day.
        If dt.Rows.Count = 0 Then Return Nothing
        Return dt.Rows(0)
    End Function

    ' Historial de versiones de la receta de un articulo.
    Public Function ObtenerVersionesReceta(articuloId As Integer) As DataTable
        Dim dt As New DataTable()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Versions are listed newest first, each with counts of its input lines and its
            ' production orders. The order count looks only at pro_ordenes_produccion, not at
            ' maquila orders or receptions.
            Using da As New NpgsqlDataAdapter("SELECT r.id, r.version, r.cantidad_rendimiento, u.codigo unidad_codigo, r.activo, r.vigente_desde, r.vigente_hasta, r.notas," & vbCrLf &
                                              "       (SELECT COUNT(*) FROM pro_recetas_detalle d WHERE d.receta_id = r.id) insumos," & vbCrLf &
                                              "       (SELECT COUNT(*) FROM pro_ordenes_produccion o WHERE o.receta_id = r.id) ordenes" & vbCrLf &
                                              "FROM pro_recetas r" & vbCrLf &
                                              "INNER JOIN cat_unidades_medida u ON u.id = r.unidad_id" & vbCrLf &
                                              "WHERE r.articulo_id=@a ORDER BY r.version DESC", cn)
                da.SelectCommand.Parameters.AddWithValue("@a", articuloId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ' Receta activa del articulo (o Nothing).
    Public Function ObtenerRecetaPorArticulo(articuloId As Integer) As DataRow
        Dim dt As New DataTable()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Reads the active version, and only the first returned row is used.
            ' ExplotarMateriales, CrearOrden and ProducirDirecto all get their recipe through this
            ' method.
            Using da As New NpgsqlDataAdapter("SELECT id, articulo_id, version, cantidad_rendimiento, unidad_id, notas FROM pro_recetas WHERE articulo_id=@a AND activo=true", cn)
                da.SelectCommand.Parameters.AddWithValue("@a", articuloId)
                da.Fill(dt)
            End Using
        End Using
        If dt.Rows.Count = 0 Then Return Nothing
        Return dt.Rows(0)
    End Function

    ''' <summary>
    ''' Returns recipe lines in capture order, with the input's code and description and the unit
    ''' each line was captured in, not converted to base units. The INNER JOINs drop any line whose
    ''' article or unit row is missing.
    ''' </summary>
    Public Function ObtenerLineasReceta(recetaId As Integer) As DataTable
        Dim dt As New DataTable()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter("SELECT d.id, d.renglon, d.insumo_articulo_id, a.codigo codigo_insumo, a.descripcion descripcion_insumo, d.cantidad, d.unidad_id, u.codigo unidad_codigo, d.notas" & vbCrLf &
                                              "FROM pro_recetas_detalle d" & vbCrLf &
                                              "INNER JOIN cat_articulos a ON a.id = d.insumo_articulo_id" & vbCrLf &
                                              "INNER JOIN cat_unidades_medida u ON u.id = d.unidad_id" & vbCrLf &
                                              "WHERE d.receta_id=@id ORDER BY d.renglon", cn)
                da.SelectCommand.Parameters.AddWithValue("@id", recetaId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Returns the work centers of one recipe version, ordered by center name, with the hours
    ''' captured for each.
    ''' </summary>
    Public Function ObtenerCentrosTrabajoReceta(recetaId As Integer) As DataTable
        Dim dt As New DataTable()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter("SELECT c.id, c.centro_trabajo_id, ct.codigo, ct.nombre, c.tiempo_horas, c.notas" & vbCrLf &
                                              "FROM pro_recetas_centros_trabajo c" & vbCrLf &
                                              "INNER JOIN pro_centros_trabajo ct ON ct.id = c.centro_trabajo_id" & vbCrLf &
                                              "WHERE c.receta_id=@id ORDER BY ct.nombre", cn)
                da.SelectCommand.Parameters.AddWithValue("@id", recetaId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Lists every work center, active or not; activo is turned into 'Si' or 'No' text for display.
    ''' </summary>
    Public Function ObtenerCentrosTrabajo() As DataTable
        Dim dt As New DataTable()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter("SELECT id, codigo, nombre, tipo, costo_hora, descripcion, CASE WHEN activo=true THEN 'Si' ELSE 'No' END activo FROM pro_centros_trabajo ORDER BY nombre", cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ' Alta (id = 0) o cambio de un centro de trabajo. Devuelve su id.
    Public Function GuardarCentroTrabajo(id As Integer, codigo As String, nombre As String, tipo As String,
                                         costoHora As Decimal, descripcion As String, activo As Boolean) As Integer
        ' An id of 0 selects the INSERT and returns the new id. Any other id runs the UPDATE and
        ' returns that same id, even if no row matched it.
        Dim esNuevo As Boolean = (id = 0)
        Dim sqlText As String = If(esNuevo,
            "INSERT INTO pro_centros_trabajo(codigo,nombre,tipo,costo_hora,descripcion,activo) VALUES(@codigo,@nombre,@tipo,@costo,@desc,@activo)",
            "UPDATE pro_centros_trabajo SET codigo=@codigo::citext,nombre=@nombre,tipo=@tipo,costo_hora=@costo,descripcion=@desc,activo=@activo WHERE id=@id")
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(sqlText, cn)
                If Not esNuevo Then cmd.Parameters.AddWithValue("@id", id)
                cmd.Parameters.AddWithValue("@codigo", codigo.Trim())
                cmd.Parameters.AddWithValue("@nombre", nombre.Trim())
                ' A blank tipo falls back to 'MAQUINA'; any other value is stored exactly as
                ' given, without trimming.
                cmd.Parameters.AddWithValue("@tipo", If(String.IsNullOrWhiteSpace(tipo), "MAQUINA", tipo))
                cmd.Parameters.AddWithValue("@costo", costoHora)
                cmd.Parameters.AddWithValue("@desc", If(String.IsNullOrWhiteSpace(descripcion), CType(DBNull.Value, Object), descripcion.Trim()))
                cmd.Parameters.AddWithValue("@activo", activo)
                cmd.ExecuteNonQuery()
                Return If(esNuevo, CInt(CompatibilidadPg.LastInsertedId(cmd)), id)
            End Using
        End Using
    End Function

    ' Explota la receta activa para producir cantidadPlaneada: cada insumo en su unidad
    ' base, escalado por el rendimiento, con su existencia disponible y el faltante.
    Public Function ExplotarMateriales(articuloId As Integer, cantidadPlaneada As Decimal, almacenMateriaPrimaId As Integer) As List(Of FaltanteDTO)
        ' Only the active version is exploded. An article without one is rejected with a message
        ' that points the user to the recipe screen.
        Dim receta As DataRow = ObtenerRecetaPorArticulo(articuloId)
        If receta Is Nothing Then Throw New InvalidOperationException("El articulo no tiene receta. Captura una en Produccion -> Recetas.")
        Dim recetaId As Integer = Convert.ToInt32(receta("id"))
        Dim rendimiento As Decimal = Convert.ToDecimal(receta("cantidad_rendimiento"))
        ' escala converts recipe amounts into planned amounts: a yield of 10 and 25 planned give
        ' 2.5.
        Dim escala As Decimal = cantidadPlaneada / rendimiento
        Dim lista As New List(Of FaltanteDTO)()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Column 4 is the line amount already converted to the input's base units by
            ' SqlFactorARenglonBase, so every requirement is in base units. Column 3 is that base
            ' unit, or the line's own unit only when the article has none. Availability is
            ' existencia minus apartado in the raw-material warehouse, and 0 when no stock row
            ' exists.
            Using cmd As New NpgsqlCommand("SELECT d.insumo_articulo_id, a.codigo, a.descripcion, COALESCE(a.unidad_base_id, d.unidad_id), d.cantidad * " & SqlFactorARenglonBase & ", COALESCE(e.existencia,0) - COALESCE(e.apartado,0) disponible, COALESCE(NULLIF(ub.codigo,''), u.codigo, '') unidad," & vbCrLf &
                                           SqlKgPorUnidad & " kg_por_unidad" & vbCrLf &
                                           "FROM pro_recetas_detalle d" & vbCrLf &
                                           "INNER JOIN cat_articulos a ON a.id = d.insumo_articulo_id" & vbCrLf &
                                           "LEFT JOIN cat_unidades_medida ub ON ub.id = a.unidad_base_id" & vbCrLf &
                                           "LEFT JOIN cat_unidades_medida u ON u.id = d.unidad_id" & vbCrLf &
                                           "LEFT JOIN cat_existencias_articulo e ON e.articulo_id = d.insumo_articulo_id AND e.almacen_id = @alm" & vbCrLf &
                                           "WHERE d.receta_id = @r" & vbCrLf &
                                           "ORDER BY d.renglon", cn)
                cmd.Parameters.AddWithValue("@alm", almacenMateriaPrimaId)
                cmd.Parameters.AddWithValue("@r", recetaId)
                Using r As NpgsqlDataReader = cmd.ExecuteReader()
                    Do While r.Read()
                        ' Worked example: a line of 2 Kg, on an input whose base is pieces with
                        ' presentacion_factor 0.5, becomes 2 × (1 / 0.5) = 4 pieces. With escala
                        ' 2.5 the requirement is 10 pieces, and with 6 available the shortage is
                        ' 4. Math.Max keeps a surplus from showing up as a negative shortage.
                        Dim requerida As Decimal = r.GetDecimal(4) * escala
                        Dim disponible As Decimal = r.GetDecimal(5)
                        ' KgPorUnidad stays Nothing when SqlKgPorUnidad yields NULL, and in that
                        ' case ValidarCuadreKilos skips the whole kilo balance.
                        lista.Add(New FaltanteDTO() With {
                            .InsumoArticuloId = r.GetInt32(0), .CodigoInsumo = r.GetString(1), .DescripcionInsumo = r.GetString(2),
                            .UnidadId = r.GetInt32(3), .Unidad = r.GetString(6), .CantidadRequerida = requerida,
                            .CantidadDisponible = disponible, .CantidadFaltante = Math.Max(0D, requerida - disponible),
                            .KgPorUnidad = If(r.IsDBNull(7), CType(Nothing, Decimal?), r.GetDecimal(7))})
                    Loop
                End Using
            End Using
        End Using
        Return lista
    End Function

    ' Unidades en las que se puede capturar un insumo: su base, su alterna (con factor)
    ' y Kg cuando su base no es Kg y tiene presentacion.
    Public Function ObtenerUnidadesDeInsumo(articuloId As Integer) As DataTable
        Dim dt As New DataTable()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Returns up to three rows, in this order: the base unit with base_equivale 1; the
            ' alternate unit with its factor_conversion, only when that factor is positive and the
            ' alternate differs from the base; and Kg, only when the base is not Kg and
            ' presentacion_factor is positive and not 1. base_equivale is how many base units one
            ' of that unit is worth, e.g. presentacion_factor 0.25 gives the Kg row 1 / 0.25 = 4.
            Using da As New NpgsqlDataAdapter("SELECT u.id, u.codigo, COALESCE(u.descripcion,'') descripcion, 'BASE' tipo, 1::numeric base_equivale, 1 orden" & vbCrLf &
                                              "FROM cat_articulos a JOIN cat_unidades_medida u ON u.id = a.unidad_base_id WHERE a.id = @a" & vbCrLf &
                                              "UNION ALL" & vbCrLf &
                                              "SELECT u.id, u.codigo, COALESCE(u.descripcion,''), 'ALTERNA', a.factor_conversion, 2" & vbCrLf &
                                              "FROM cat_articulos a JOIN cat_unidades_medida u ON u.id = a.unidad_alterna_id" & vbCrLf &
                                              "WHERE a.id = @a AND COALESCE(a.factor_conversion,0) > 0 AND a.unidad_alterna_id IS DISTINCT FROM a.unidad_base_id" & vbCrLf &
                                              "UNION ALL" & vbCrLf &
                                              "SELECT u.id, u.codigo, COALESCE(u.descripcion,''), 'KG', 1::numeric / a.presentacion_factor, 3" & vbCrLf &
                                              "FROM cat_articulos a" & vbCrLf &
                                              "JOIN cat_unidades_medida ub ON ub.id = a.unidad_base_id" & vbCrLf &
                                              "JOIN cat_unidades_medida u ON u.codigo = 'Kg'" & vbCrLf &
                                              "WHERE a.id = @a AND ub.codigo <> 'Kg' AND COALESCE(a.presentacion_factor,1) <> 1 AND a.presentacion_factor > 0" & vbCrLf &
                                              "ORDER BY orden", cn)
                da.SelectCommand.Parameters.AddWithValue("@a", articuloId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ' Marca el articulo como FABRICACION (para poder capturarle receta). Devuelve False si
    ' ya lo era y True si se cambio; los tipos que no se fabrican se rechazan.
    Public Function MarcarArticuloFabricado(articuloId As Integer) As Boolean
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim tipo As String
            ' The article must be active and fall under the session's company filter from
            ' Sesion.FragmentoFiltroEmpresa. Otherwise the lookup returns no row and the method
            ' throws.
            Using cmd As New NpgsqlCommand("SELECT tipo_producto FROM cat_articulos WHERE id=@a AND activo=true" & Sesion.FragmentoFiltroEmpresa("empresa_id", False), cn)
                cmd.Parameters.AddWithValue("@a", articuloId)
                Dim o As Object = cmd.ExecuteScalar()
                If o Is Nothing OrElse IsDBNull(o) Then Throw New InvalidOperationException("El articulo no existe o esta inactivo.")
                tipo = Convert.ToString(o)
            End Using
            ' An article that is already FABRICACION returns False without writing or logging.
            ' KIT, SERVICIO and NO_INVENTARIABLE are refused. Any other type is switched to
            ' FABRICACION, logged with its previous type, and True is returned.
            If tipo = "FABRICACION" Then Return False
            If tipo = "KIT" OrElse tipo = "SERVICIO" OrElse tipo = "NO_INVENTARIABLE" Then
                Throw New InvalidOperationException("Un articulo de tipo " & tipo & " no se fabrica. Cambia su tipo en Catalogos > Articulos si de verdad se produce.")
            End If
            Using cmd As New NpgsqlCommand("UPDATE cat_articulos SET tipo_producto='FABRICACION' WHERE id=@a", cn)
                cmd.Parameters.AddWithValue("@a", articuloId)
                cmd.ExecuteNonQuery()
            End Using
            Bitacora.RegistrarBitacora("ARTICULO_FABRICADO", "articulos", articuloId, "Tipo " & tipo & " -> FABRICACION (desde Recetas)")
            Return True
        End Using
    End Function

    ' Valida que la unidad del renglon sea medible en las unidades DEFINIDAS del insumo:
    ' su base, su alterna (con factor) o Kg (si tiene presentacion). Devuelve el mensaje
    ' del error o Nothing si pasa.
    Private Function ValidarUnidadDeInsumo(cn As NpgsqlConnection, tx As NpgsqlTransaction, insumoId As Integer, unidadId As Integer) As String
        ' One query reads the input's base and alternate unit ids and codes, presentacion_factor
        ' (1 when null) and factor_conversion (0 when null). It also reads the code of the unit
        ' being checked, which is '?' when that id does not exist. A missing input returns a
        ' message instead of throwing, so GuardarReceta reports it like any other unit error.
        Using cmd As New NpgsqlCommand("SELECT a.codigo, a.unidad_base_id, a.unidad_alterna_id, COALESCE(ub.codigo,''), COALESCE(ua.codigo,''), COALESCE(u.codigo,'?')," & vbCrLf &
            "       COALESCE(a.presentacion_factor,1), COALESCE(a.factor_conversion,0)" & vbCrLf &
            "FROM cat_articulos a" & vbCrLf &
            "LEFT JOIN cat_unidades_medida ub ON ub.id = a.unidad_base_id" & vbCrLf &
            "LEFT JOIN cat_unidades_medida ua ON ua.id = a.unidad_alterna_id" & vbCrLf &
            "LEFT JOIN cat_unidades_medida u ON u.id = @u" & vbCrLf &
            "WHERE a.id = @a", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@a", insumoId)
            cmd.Parameters.AddWithValue("@u", unidadId)
            Using r As NpgsqlDataReader = cmd.ExecuteReader()
                If Not r.Read() Then Return "El insumo " & insumoId & " no existe."
                ' Null unit ids become 0 for the comparisons below.
                Dim baseId As Integer = If(r.IsDBNull(1), 0, r.GetInt32(1))
                Dim altId As Integer = If(r.IsDBNull(2), 0, r.GetInt32(2))
                Dim baseCod As String = r.GetString(3)
                Dim altCod As String = r.GetString(4)
                Dim unidadCod As String = r.GetString(5)
                Dim kgPor As Decimal = r.GetDecimal(6)
                Dim factor As Decimal = r.GetDecimal(7)

                ' The three accepted cases are the same ones SqlFactorARenglonBase converts
                ' explicitly: the base unit, the alternate unit with a positive factor, and Kg on
                ' a non-Kg base whose presentacion_factor is not 1. A unit accepted here therefore
                ' has a real conversion when the recipe is exploded.
                If unidadId = baseId Then Return Nothing               ' su unidad de inventario
                If altId <> 0 AndAlso unidadId = altId AndAlso factor > 0D Then Return Nothing   ' su alterna definida
                If unidadCod = "Kg" AndAlso baseCod <> "Kg" AndAlso kgPor <> 1D Then Return Nothing   ' se mide por kilos

                ' The message lists the units that would be accepted. Base 'Pza', alternate 'Caja'
                ' with factor 12, and a presentacion give 'Pza, Caja, Kg'. An alternate without a
                ' positive factor is left out of the list, just as it is rejected above.
                Dim permitidas As String = baseCod
                If altCod <> "" AndAlso factor > 0D Then permitidas &= ", " & altCod
                If baseCod <> "Kg" AndAlso kgPor <> 1D Then permitidas &= ", Kg"
                Return "El insumo " & r.GetString(0) & " no se puede medir en " & unidadCod &
                       ": su unidad es " & permitidas & ". Cambia la unidad del renglon."
            End Using
        End Using
    End Function

    ' Datos del insumo + su existencia disponible en el almacen de materia prima
    ' y los kilos que vale una unidad base.
    Public Function ObtenerInsumoInfo(articuloId As Integer, almacenId As Integer) As FaltanteDTO
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Builds one FaltanteDTO for any active input under the company filter, with no recipe
            ' involved, so requirement and shortage stay 0. ValidarCuadreKilos uses it for inputs
            ' that are not in the recipe. The kilo column repeats the SqlKgPorUnidad expression
            ' inline, so the two must change together. A missing, inactive or other-company
            ' article throws.
            Using cmd As New NpgsqlCommand("SELECT a.id, a.codigo, COALESCE(NULLIF(a.nombre_corto,''), a.descripcion), COALESCE(a.unidad_base_id,0), COALESCE(ub.codigo,'')," & vbCrLf &
                       "       COALESCE(e.existencia,0) - COALESCE(e.apartado,0), (CASE WHEN ub.codigo = 'Kg' THEN 1::numeric WHEN COALESCE(a.presentacion_factor,1) <> 1 THEN a.presentacion_factor END)" & vbCrLf &
                       "FROM cat_articulos a" & vbCrLf &
                       "LEFT JOIN cat_unidades_medida ub ON ub.id = a.unidad_base_id" & vbCrLf &
                       "LEFT JOIN cat_existencias_articulo e ON e.articulo_id = a.id AND e.almacen_id = @alm" & vbCrLf &
                       "WHERE a.id = @a AND a.activo = true" & Sesion.FragmentoFiltroEmpresa("a.empresa_id", False), cn)
                cmd.Parameters.AddWithValue("@a", articuloId)
                cmd.Parameters.AddWithValue("@alm", almacenId)
                Using r As NpgsqlDataReader = cmd.ExecuteReader()
                    If Not r.Read() Then Throw New InvalidOperationException("Insumo no encontrado: " & articuloId)
                    Return New FaltanteDTO() With {
                        .InsumoArticuloId = r.GetInt32(0), .CodigoInsumo = r.GetString(1), .DescripcionInsumo = r.GetString(2),
                        .UnidadId = r.GetInt32(3), .Unidad = r.GetString(4), .CantidadRequerida = 0D,
                        .CantidadDisponible = r.GetDecimal(5), .CantidadFaltante = 0D,
                        .KgPorUnidad = If(r.IsDBNull(6), CType(Nothing, Decimal?), r.GetDecimal(6))}
                End Using
            End Using
        End Using
    End Function

    ' ------------------------------------------------------------------
    ' Orden de produccion
    ' ------------------------------------------------------------------

    ' Crea una orden ABIERTA para un articulo de tipo FABRICACION con receta activa.
    ' Los renglones son los requeridos de la receta escalados por el rendimiento, con el
    ' costo promedio actual de cada insumo congelado. Devuelve el id de la orden creada.
    Public Function CrearOrden(articuloId As Integer, cantidadPlaneada As Decimal,
                               sucursalId As Integer, almacenMateriaPrimaId As Integer, almacenProductoTerminadoId As Integer,
                               usuarioId As Integer, observaciones As String) As Integer
        ' The planned quantity must be positive. TerminarOrden later divides by it to cost the
        ' finished goods, and in ProducirDirecto it is also the quantity actually produced.
        If cantidadPlaneada <= 0D Then Throw New ArgumentException("La cantidad planeada debe ser mayor a cero.")

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()

            Dim tipo As String
            ' Only articles of type FABRICACION get orders; this lookup reads nothing but
            ' tipo_producto.
            Using cmd As New NpgsqlCommand("SELECT tipo_producto FROM cat_articulos WHERE id=@a", cn)
                cmd.Parameters.AddWithValue("@a", articuloId)
                Dim o As Object = cmd.ExecuteScalar()
                If o Is Nothing OrElse IsDBNull(o) Then Throw New InvalidOperationException("Articulo no encontrado: " & articuloId)
                tipo = o.ToString()
            End Using
            If tipo <> "FABRICACION" Then
                Throw New InvalidOperationException("Solo se pueden crear ordenes de produccion para articulos de tipo FABRICACION.")
            End If

            ' Debe tener receta activa
            Dim receta As DataRow = ObtenerRecetaPorArticulo(articuloId)
            If receta Is Nothing Then Throw New InvalidOperationException("El articulo no tiene receta. Captura una en Produccion -> Recetas.")
            ' The order stores the id of the active version. Later recipe changes create new
            ' versions, so they do not alter what this order refers to.
            Dim recetaId As Integer = Convert.ToInt32(receta("id"))

            ' Explota la receta (escala por rendimiento y unidad)
            Dim detalle As List(Of FaltanteDTO) = ExplotarMateriales(articuloId, cantidadPlaneada, almacenMateriaPrimaId)

            ' ExplotarMateriales ran on its own connections before this transaction began, so
            ' requirements reflect the recipe as it stood at that moment. The transaction covers
            ' only the header and detail inserts.
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Try
                    Dim ordenId As Integer
                    ' The order starts ABIERTA; TerminarOrden and CancelarOrden are what move it
                    ' to another status.
                    Using cmd As New NpgsqlCommand("INSERT INTO pro_ordenes_produccion (sucursal_id, articulo_id, receta_id, cantidad_planeada, almacen_materia_prima_id, almacen_producto_terminado_id, estatus, usuario_captura_id, observaciones) VALUES (@suc,@art,@rec,@cant,@almp,@almt,'ABIERTA',@usr,@obs)", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@suc", sucursalId)
                        cmd.Parameters.AddWithValue("@art", articuloId)
                        cmd.Parameters.AddWithValue("@rec", recetaId)
                        cmd.Parameters.AddWithValue("@cant", cantidadPlaneada)
                        cmd.Parameters.AddWithValue("@almp", almacenMateriaPrimaId)
                        cmd.Parameters.AddWithValue("@almt", almacenProductoTerminadoId)
                        cmd.Parameters.AddWithValue("@usr", usuarioId)
                        cmd.Parameters.AddWithValue("@obs", If(String.IsNullOrWhiteSpace(observaciones), CType(DBNull.Value, Object), observaciones.Trim()))
                        cmd.ExecuteNonQuery()
                        ordenId = CInt(CompatibilidadPg.LastInsertedId(cmd))
                    End Using

                    ' Detail rows are numbered 1..n in the recipe-line order of the explosion.
                    ' Each row keeps the input's code and description at this moment and the
                    ' requirement in base units, with UnidadId set to the base unit.
                    Dim renglon As Integer = 0
                    For Each d As FaltanteDTO In detalle
                        renglon += 1
                        ' Costo unitario actual del insumo (se congela en el renglon)
                        Dim costoUnitario As Decimal
                        ' costo_promedio is read inside the transaction and frozen on the row,
                        ' with null read as 0. TerminarOrden later values consumption at this
                        ' frozen cost, not at the cost on the day the order is completed.
                        Using cmd As New NpgsqlCommand("SELECT COALESCE(costo_promedio,0) FROM cat_articulos WHERE id=@a", cn)
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@a", d.InsumoArticuloId)
                            costoUnitario = Convert.ToDecimal(cmd.ExecuteScalar())
                        End Using
                        Using cmd As New NpgsqlCommand("INSERT INTO pro_ordenes_produccion_detalle (orden_id, renglon, insumo_articulo_id, codigo_insumo, descripcion_insumo, cantidad_requerida, unidad_id, costo_unitario) VALUES (@o,@r,@ins,@cod,@desc,@cant,@u,@costo)", cn)
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@o", ordenId)
                            cmd.Parameters.AddWithValue("@r", renglon)
                            cmd.Parameters.AddWithValue("@ins", d.InsumoArticuloId)
                            cmd.Parameters.AddWithValue("@cod", d.CodigoInsumo)
                            cmd.Parameters.AddWithValue("@desc", d.DescripcionInsumo)
                            cmd.Parameters.AddWithValue("@cant", d.CantidadRequerida)
                            cmd.Parameters.AddWithValue("@u", d.UnidadId)
                            cmd.Parameters.AddWithValue("@costo", costoUnitario)
                            cmd.ExecuteNonQuery()
                        End Using
                    Next

                    tx.Commit()
                    Bitacora.RegistrarBitacora("CREAR_ORDEN_PRODUCCION", "ordenes_produccion", ordenId, "Articulo " & articuloId & " x" & cantidadPlaneada.ToString("N2"))
                    Return ordenId
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ' Termina la orden: genera movimientos de inventario completos.
    '  - Salida (PS0101) de materiales del almacen de materia prima.
    '  - Entrada (PE0101) de producto terminado al almacen terminado, costeada con el
    '    costo de los materiales consumidos entre la cantidad planeada.
    '  - Ambos documentos quedan LIQUIDADOS y se referencian entre si.
    ' Cada renglon consume lo capturado (cantidad_consumida) o, si no se capturo, lo requerido.
    ' fechaOperacion (opcional): fecha de los documentos y movimientos (ordenes historicas).
    ' permitirNegativo: la salida no rechaza si no alcanza la existencia.
    Public Sub TerminarOrden(ordenId As Integer, usuarioId As Integer,
                             Optional fechaOperacion As DateTime? = Nothing,
                             Optional permitirNegativo As Boolean = False)
        ' One transaction covers the order lock, both documents, every inventory movement and the
        ' status change. An exception from any movement therefore leaves the order ABIERTA with
        ' nothing written.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Try
                    ' Datos de la orden (+ lock de la fila)
                    Dim sucursalId As Integer, articuloId As Integer, almacenMpId As Integer, almacenPtId As Integer
                    Dim cantidadPlaneada As Decimal, estatus As String
                    ' FOR UPDATE locks the order row. A concurrent TerminarOrden or CancelarOrden
                    ' on the same order waits, then sees the new status.
                    Using cmd As New NpgsqlCommand("SELECT sucursal_id, articulo_id, cantidad_planeada, almacen_materia_prima_id, almacen_producto_terminado_id, estatus FROM pro_ordenes_produccion WHERE id=@id FOR UPDATE", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", ordenId)
                        Using r As NpgsqlDataReader = cmd.ExecuteReader()
                            If Not r.Read() Then Throw New InvalidOperationException("Orden de produccion no encontrada.")
                            sucursalId = r.GetInt32(0) : articuloId = r.GetInt32(1) : cantidadPlaneada = r.GetDecimal(2) : almacenMpId = r.GetInt32(3) : almacenPtId = r.GetInt32(4)
                            estatus = r.GetString(5)
                        End Using
                    End Using
                    ' Only ABIERTA orders can be finished, so a TERMINADA or CANCELADA order never
                    ' moves stock a second time.
                    If estatus <> "ABIERTA" Then Throw New InvalidOperationException("Solo se pueden terminar ordenes en estatus ABIERTA.")

                    Dim consumos As New List(Of Tuple(Of Integer, Decimal, Decimal)) ' (insumoId, cantidad, costoUnitario)
                    ' Each line consumes its captured cantidad_consumida when present, otherwise
                    ' its requirement. costo_unitario is the cost frozen by CrearOrden, or by the
                    ' extra-line insert in ProducirDirecto.
                    Using cmd As New NpgsqlCommand("SELECT insumo_articulo_id, COALESCE(cantidad_consumida, cantidad_requerida), costo_unitario FROM pro_ordenes_produccion_detalle WHERE orden_id=@id", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", ordenId)
                        Using r As NpgsqlDataReader = cmd.ExecuteReader()
                            Do While r.Read()
                                consumos.Add(Tuple.Create(r.GetInt32(0), r.GetDecimal(1), r.GetDecimal(2)))
                            Loop
                        End Using
                    End Using
                    ' An order without lines is refused; otherwise it would enter finished goods
                    ' at zero cost.
                    If consumos.Count = 0 Then Throw New InvalidOperationException("La orden no tiene renglones de materiales.")

                    ' Currency, both document types and both folios are fetched up front. Each
                    ' folio comes from the warehouse its document belongs to: raw material for
                    ' PS0101 and finished goods for PE0101.
                    Dim monedaId As Integer = CajaPos.ObtenerMonedaPredeterminadaId(cn, tx)
                    Dim tipoSalidaId As Integer = DocumentosPos.ObtenerTipoDocumentoId(cn, "PS0101", tx)   ' salida de produccion
                    Dim tipoEntradaId As Integer = DocumentosPos.ObtenerTipoDocumentoId(cn, "PE0101", tx)  ' entrada de producto terminado
                    ' Cada documento toma la serie y el siguiente folio de SU almacen
                    Dim folioSalida = DocumentosPos.ObtenerSiguienteFolioPorAlmacen(cn, tx, sucursalId, tipoSalidaId, almacenMpId)
                    Dim folioEntrada = DocumentosPos.ObtenerSiguienteFolioPorAlmacen(cn, tx, sucursalId, tipoEntradaId, almacenPtId)
                    ' The same observation text goes on both documents and on every movement,
                    ' tying them all to the order number.
                    Dim obs As String = "Orden de produccion #" & ordenId

                    ' Salida (PS0101) de materia prima
                    Dim documentoSalidaId As Long
                    ' The fecha column is included only when fechaOperacion has a value; otherwise
                    ' the column is left to the database. The entry document below follows the
                    ' same rule.
                    Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, almacen_id, folio, serie, usuario_id, moneda_id, estatus, observaciones" & If(fechaOperacion.HasValue, ", fecha", "") & ") VALUES (@tipo, @suc, @alm, @folio, @serie, @usr, @mon, 'LIQUIDADO', @obs" & If(fechaOperacion.HasValue, ", @fec", "") & ")", cn)
                        cmd.Transaction = tx
                        If fechaOperacion.HasValue Then cmd.Parameters.AddWithValue("@fec", fechaOperacion.Value)
                        cmd.Parameters.AddWithValue("@tipo", tipoSalidaId)
                        cmd.Parameters.AddWithValue("@suc", sucursalId)
                        cmd.Parameters.AddWithValue("@alm", almacenMpId)
                        cmd.Parameters.AddWithValue("@folio", folioSalida.Item2)
                        cmd.Parameters.AddWithValue("@serie", folioSalida.Item1)
                        cmd.Parameters.AddWithValue("@usr", usuarioId)
                        cmd.Parameters.AddWithValue("@mon", monedaId)
                        cmd.Parameters.AddWithValue("@obs", obs)
                        cmd.ExecuteNonQuery()
                        documentoSalidaId = CompatibilidadPg.LastInsertedId(cmd)
                    End Using

                    ' Entrada (PE0101) de producto terminado
                    Dim documentoEntradaId As Long
                    ' The entry is inserted already pointing at the exit through
                    ' documento_referencia_id. The exit can point back only once the entry's id
                    ' exists, which is why the UPDATE after this insert is needed.
                    Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, almacen_id, folio, serie, usuario_id, moneda_id, estatus, observaciones, documento_referencia_id" & If(fechaOperacion.HasValue, ", fecha", "") & ") VALUES (@tipo, @suc, @alm, @folio, @serie, @usr, @mon, 'LIQUIDADO', @obs, @ref" & If(fechaOperacion.HasValue, ", @fec", "") & ")", cn)
                        cmd.Transaction = tx
                        If fechaOperacion.HasValue Then cmd.Parameters.AddWithValue("@fec", fechaOperacion.Value)
                        cmd.Parameters.AddWithValue("@tipo", tipoEntradaId)
                        cmd.Parameters.AddWithValue("@suc", sucursalId)
                        cmd.Parameters.AddWithValue("@alm", almacenPtId)
                        cmd.Parameters.AddWithValue("@folio", folioEntrada.Item2)
                        cmd.Parameters.AddWithValue("@serie", folioEntrada.Item1)
                        cmd.Parameters.AddWithValue("@usr", usuarioId)
                        cmd.Parameters.AddWithValue("@mon", monedaId)
                        cmd.Parameters.AddWithValue("@obs", obs)
                        cmd.Parameters.AddWithValue("@ref", documentoSalidaId)
                        cmd.ExecuteNonQuery()
                        documentoEntradaId = CompatibilidadPg.LastInsertedId(cmd)
                    End Using

                    ' La salida referencia de regreso a la entrada
                    Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET documento_referencia_id=@ref WHERE id=@id", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@ref", documentoEntradaId)
                        cmd.Parameters.AddWithValue("@id", documentoSalidaId)
                        cmd.ExecuteNonQuery()
                    End Using

                    ' Salidas de materia prima al costo congelado de cada renglon
                    Dim costoTotal As Decimal = 0D
                    ' Lines with zero or negative consumption move no stock and add no cost.
                    ' Worked example: 10 kg at 2.50 plus 4 pieces at 5.00 give costoTotal 25 + 20
                    ' = 45.
                    For Each c As Tuple(Of Integer, Decimal, Decimal) In consumos
                        If c.Item2 <= 0D Then Continue For
                        ' Each exit is tied to the PS0101 document and forwards both
                        ' fechaOperacion and permitirNegativo.
                        InventarioPos.RegistrarSalida(cn, tx, c.Item1, almacenMpId, c.Item2, "PS0101", documentoSalidaId,
                                                      almacenPtId, obs, usuarioId, Nothing, Nothing, False, fechaOperacion, permitirNegativo)
                        costoTotal += c.Item2 * c.Item3
                    Next

                    ' Entrada de producto terminado costeada con el costo de los materiales
                    Dim costoUnitarioPT As Decimal = If(cantidadPlaneada = 0D, 0D, costoTotal / cantidadPlaneada)
                    ' The finished goods enter in the planned quantity at costoTotal /
                    ' cantidadPlaneada. Continuing the example with 15 planned units, each costs
                    ' 45 / 15 = 3.00. The zero guard above matters only for a planned quantity of
                    ' 0, which CrearOrden never stores.
                    InventarioPos.RegistrarEntrada(cn, tx, articuloId, almacenPtId, cantidadPlaneada, costoUnitarioPT, "PE0101", documentoEntradaId,
                                                   almacenMpId, obs, usuarioId, Nothing, Nothing, False, fechaOperacion)

                    ' Cierra la orden y congela los consumos
                    Using cmd As New NpgsqlCommand("UPDATE pro_ordenes_produccion SET estatus='TERMINADA', fecha_terminada=COALESCE(@fec, NOW()), documento_salida_id=@sal, documento_entrada_id=@ent, usuario_termino_id=@usr WHERE id=@id", cn)
                        cmd.Transaction = tx
                        ' COALESCE sets fecha_terminada to fechaOperacion when given and to NOW()
                        ' otherwise. Both document ids are saved so that CancelarOrden can find
                        ' and reverse them.
                        cmd.Parameters.AddWithValue("@fec", If(fechaOperacion.HasValue, CType(fechaOperacion.Value, Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@sal", documentoSalidaId)
                        cmd.Parameters.AddWithValue("@ent", documentoEntradaId)
                        cmd.Parameters.AddWithValue("@usr", usuarioId)
                        cmd.Parameters.AddWithValue("@id", ordenId)
                        cmd.ExecuteNonQuery()
                    End Using
                    ' Lines that were never captured get cantidad_consumida = cantidad_requerida.
                    ' The detail then records exactly what left the warehouse, and CancelarOrden
                    ' returns the same amounts.
                    Using cmd As New NpgsqlCommand("UPDATE pro_ordenes_produccion_detalle SET cantidad_consumida = cantidad_requerida WHERE orden_id=@id AND cantidad_consumida IS NULL", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", ordenId)
                        cmd.ExecuteNonQuery()
                    End Using

                    tx.Commit()
                    Bitacora.RegistrarBitacora("TERMINAR_ORDEN_PRODUCCION", "ordenes_produccion", ordenId, "Documento salida " & documentoSalidaId & " / entrada " & documentoEntradaId)
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Sub

    ' Produccion directa: se captura lo que salio (y la merma en kilos) y, opcionalmente,
    ' lo que realmente se consumio de cada insumo. Valida el cuadre de kilos, crea la
    ' orden, registra la merma y los consumos, la termina y devuelve los documentos.
    Public Function ProducirDirecto(articuloId As Integer, cantidad As Decimal, sucursalId As Integer,
                                    almacenMateriaPrimaId As Integer, almacenProductoTerminadoId As Integer,
                                    usuarioId As Integer, consumos As List(Of ConsumoProduccionDTO),
                                    observaciones As String,
                                    Optional mermaKg As Decimal = 0D) As ProducirResultadoDTO
        ' All argument checks run before anything is written: a positive produced quantity,
        ' non-negative waste, and no negative consumption. A consumption of exactly 0 is allowed:
        ' a recipe line captured as 0 is skipped by TerminarOrden, and an input outside the recipe
        ' with 0 is never added.
        If cantidad <= 0D Then Throw New ArgumentException("Di cuantas piezas salieron: la cantidad producida debe ser mayor a cero.")
        If mermaKg < 0D Then Throw New ArgumentException("La merma no puede ser negativa.")
        ' Un consumo (insumo) no puede ser negativo
        If consumos IsNot Nothing Then
            For Each cc In consumos
                If cc.Cantidad < 0D Then Throw New ArgumentException("El consumo de un insumo no puede ser negativo.")
            Next
        End If

        ' Lo que sale (piezas en kilos + merma) debe cuadrar con los kilos de los insumos
        ValidarCuadreKilos(articuloId, cantidad, almacenMateriaPrimaId, consumos, mermaKg)

        ' The kilo balance is checked before CrearOrden, so a mismatch creates no order. From here
        ' on each step commits separately. Once CrearOrden returns the order exists, and later
        ' failures are handled by cancelling it, not by a rollback.
        Dim ordenId As Integer = CrearOrden(articuloId, cantidad, sucursalId, almacenMateriaPrimaId, almacenProductoTerminadoId, usuarioId, observaciones)

        ' La merma se guarda en la orden (dato informativo)
        If mermaKg > 0D Then
            ' The kilo waste is written on its own connection and commits at once. It is only
            ' stored on the order and takes no part in the inventory movements.
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                Using cmd As New NpgsqlCommand("UPDATE pro_ordenes_produccion SET merma_kg=@m WHERE id=@o", cn)
                    cmd.Parameters.AddWithValue("@m", mermaKg)
                    cmd.Parameters.AddWithValue("@o", ordenId)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End If

        ' Captura cada consumo: actualiza el renglon del insumo o, si el insumo no estaba en
        ' la receta, lo agrega con requerido 0. Si el insumo no existe se cancela la orden.
        If consumos IsNot Nothing AndAlso consumos.Count > 0 Then
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                For Each cc In consumos
                    Dim filas As Integer
                    ' Every order line of the captured input gets the consumed amount. When no
                    ' line matches (the input is not in the recipe) and the amount is positive, a
                    ' line is appended with requirement 0, the next renglon number, the base unit,
                    ' and the current costo_promedio frozen as its cost.
                    Using cmd As New NpgsqlCommand("UPDATE pro_ordenes_produccion_detalle SET cantidad_consumida=@c WHERE orden_id=@o AND insumo_articulo_id=@i", cn)
                        cmd.Parameters.AddWithValue("@c", cc.Cantidad)
                        cmd.Parameters.AddWithValue("@o", ordenId)
                        cmd.Parameters.AddWithValue("@i", cc.InsumoArticuloId)
                        filas = cmd.ExecuteNonQuery()
                    End Using
                    If filas = 0 AndAlso cc.Cantidad > 0D Then
                        Using cm2 As New NpgsqlCommand("INSERT INTO pro_ordenes_produccion_detalle (orden_id, renglon, insumo_articulo_id, codigo_insumo, descripcion_insumo, cantidad_requerida, cantidad_consumida, unidad_id, costo_unitario)" & vbCrLf &
                        "SELECT @o, COALESCE((SELECT MAX(renglon) FROM pro_ordenes_produccion_detalle WHERE orden_id=@o),0)+1, a.id, a.codigo, a.descripcion, 0, @c, a.unidad_base_id, COALESCE(a.costo_promedio,0)" & vbCrLf &
                        "FROM cat_articulos a WHERE a.id=@i AND a.activo = true", cn)
                            cm2.Parameters.AddWithValue("@o", ordenId)
                            cm2.Parameters.AddWithValue("@c", cc.Cantidad)
                            cm2.Parameters.AddWithValue("@i", cc.InsumoArticuloId)
                            ' The INSERT ... SELECT adds nothing when the input is missing or
                            ' inactive. The order is then cancelled, any error from that
                            ' cancellation is swallowed so it does not mask the cause, and the
                            ' lookup failure is thrown.
                            If cm2.ExecuteNonQuery() = 0 Then
                                Try : CancelarOrden(ordenId, usuarioId, "Insumo no encontrado: " & cc.InsumoArticuloId) : Catch : End Try
                                Throw New InvalidOperationException("Insumo no encontrado: " & cc.InsumoArticuloId)
                            End If
                        End Using
                    End If
                Next
            End Using
        End If

        ' Termina la orden; si falla se cancela dejando el motivo y se re-lanza el error
        Try
            ' TerminarOrden runs with no fechaOperacion and with permitirNegativo False. On
            ' failure the order is cancelled with the message cut to 200 characters by Left,
            ' errors from the cancellation are ignored, and Throw rethrows the original exception
            ' with its stack trace.
            TerminarOrden(ordenId, usuarioId)
        Catch ex As Exception
            Try : CancelarOrden(ordenId, usuarioId, Left("No se pudo producir: " & ex.Message, 200)) : Catch : End Try
            Throw
        End Try

        ' Identificadores de los documentos resultantes
        Dim res As New ProducirResultadoDTO() With {.OrdenId = ordenId}
        ' The document ids are read back from the order TerminarOrden just closed; a null column
        ' becomes 0.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT documento_salida_id, documento_entrada_id FROM pro_ordenes_produccion WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", ordenId)
                Using r As NpgsqlDataReader = cmd.ExecuteReader()
                    If r.Read() Then
                        res.DocumentoSalidaId = If(r.IsDBNull(0), 0L, r.GetInt64(0))
                        res.DocumentoEntradaId = If(r.IsDBNull(1), 0L, r.GetInt64(1))
                    End If
                End Using
            End Using
        End Using
        Return res
    End Function

    ' Valida que los kilos que salen (cantidad x kg por unidad + merma) cuadren con los kilos
    ' de los insumos (los de la receta, reemplazados por los consumos capturados). Si el
    ' producto o algun insumo usado no tiene equivalencia en kilos no se valida.
    Private Sub ValidarCuadreKilos(articuloId As Integer, cantidad As Decimal, almacenMpId As Integer,
                                   consumos As List(Of ConsumoProduccionDTO), mermaKg As Decimal)
        ' When the product has no kilo equivalence (its base is not Kg and presentacion_factor is
        ' null or 1), the whole check is skipped.
        Dim kgPorUnidad As Decimal? = KgPorUnidadArticulo(articuloId)
        If Not kgPorUnidad.HasValue Then Return

        ' The dictionaries are keyed by input id, so an input that appears on several recipe lines
        ' contributes the sum of those lines. ExplotarMateriales also throws here when there is no
        ' active recipe, which stops ProducirDirecto before any order exists.
        Dim cantidades As New Dictionary(Of Integer, Decimal)()
        Dim kgPorInsumo As New Dictionary(Of Integer, Decimal?)()
        Dim descripciones As New Dictionary(Of Integer, String)()
        For Each f As FaltanteDTO In ExplotarMateriales(articuloId, cantidad, almacenMpId)
            cantidades(f.InsumoArticuloId) = If(cantidades.ContainsKey(f.InsumoArticuloId), cantidades(f.InsumoArticuloId), 0D) + f.CantidadRequerida
            kgPorInsumo(f.InsumoArticuloId) = f.KgPorUnidad
            descripciones(f.InsumoArticuloId) = f.DescripcionInsumo
        Next
        If consumos IsNot Nothing Then
            For Each cc As ConsumoProduccionDTO In consumos
                ' A captured consumption replaces the recipe amount for that input; it is not
                ' added to it. Inputs outside the recipe are looked up with ObtenerInsumoInfo,
                ' which throws for a missing, inactive or other-company article.
                cantidades(cc.InsumoArticuloId) = cc.Cantidad
                If Not kgPorInsumo.ContainsKey(cc.InsumoArticuloId) Then
                    Dim info As FaltanteDTO = ObtenerInsumoInfo(cc.InsumoArticuloId, almacenMpId)
                    kgPorInsumo(cc.InsumoArticuloId) = info.KgPorUnidad
                    descripciones(cc.InsumoArticuloId) = info.DescripcionInsumo
                End If
            Next
        End If

        Dim kgInsumos As Decimal = 0D
        ' Only positive amounts count, so an input captured as 0 drops out of the balance. If any
        ' counted input lacks a kilo equivalence, the method returns without validating anything.
        For Each kv As KeyValuePair(Of Integer, Decimal) In cantidades
            If kv.Value > 0D Then
                If Not kgPorInsumo(kv.Key).HasValue Then Return
                kgInsumos += kv.Value * kgPorInsumo(kv.Key).Value
            End If
        Next

        ' Worked example: 20 pieces at 0.5 kg give 10 kg, and with 0.3 kg of waste 10.3 kg go out.
        ' Inputs of 8 kg of a Kg-based article plus 10 pieces at 0.23 kg bring 8 + 2.3 = 10.3 kg
        ' in, a difference of 0, which passes. A difference above ToleranciaKilos (0.01 kg)
        ' throws, with each figure shown with at most three decimals in invariant culture, e.g.
        ' '1,234.5'.
        If Math.Abs(cantidad * kgPorUnidad.Value + mermaKg - kgInsumos) > ToleranciaKilos Then
            Dim fmt = Function(v As Decimal) v.ToString("#,##0.###", CultureInfo.InvariantCulture)
            Throw New InvalidOperationException("Los kilos no cuadran: salen " & fmt(cantidad * kgPorUnidad.Value) & " kg" &
                                                If(mermaKg > 0D, " + " & fmt(mermaKg) & " kg de merma", "") &
                                                " y en los insumos entran " & fmt(kgInsumos) & " kg. Ajusta los insumos, lo que salio o la merma.")
        End If
    End Sub

    ' Kilos que vale una unidad base del articulo (Nothing si no se sabe).
    Private Function KgPorUnidadArticulo(articuloId As Integer) As Decimal?
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Evaluates SqlKgPorUnidad for one article. Base 'Pza' with presentacion_factor 0.5
            ' gives 0.5; a Kg base gives 1. A factor of 1 or null on a non-Kg base, or a missing
            ' article, gives Nothing.
            Using cmd As New NpgsqlCommand("SELECT " & SqlKgPorUnidad & " FROM cat_articulos a LEFT JOIN cat_unidades_medida ub ON ub.id = a.unidad_base_id WHERE a.id=@a", cn)
                cmd.Parameters.AddWithValue("@a", articuloId)
                Dim o As Object = cmd.ExecuteScalar()
                If o Is Nothing OrElse IsDBNull(o) Then Return Nothing
                Return Convert.ToDecimal(o)
            End Using
        End Using
    End Function

    ' Articulos de fabricacion con receta activa y su existencia (opcionalmente de un almacen).
    Public Function ObtenerProducibles(Optional almacenId As Integer? = Nothing) As DataTable
        Dim dt As New DataTable()
        ' The warehouse filter is spliced into the stock subquery only. Without it, existencia
        ' sums existencia minus apartado over every warehouse of the article; an article with no
        ' stock rows shows 0.
        Dim filtroAlmacen As String = If(almacenId.HasValue, " AND e.almacen_id=@alm", "")
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Only active FABRICACION articles that have an active recipe and pass the session's
            ' company filter are listed, each with the yield of that recipe.
            Using da As New NpgsqlDataAdapter("SELECT a.id, a.codigo, a.descripcion, COALESCE(a.nombre_corto,'') nombre_corto, COALESCE(u.codigo,'') unidad," & vbCrLf &
                                              "       r.cantidad_rendimiento rendimiento," & vbCrLf &
                                              "       COALESCE((SELECT SUM(e.existencia - e.apartado) FROM cat_existencias_articulo e WHERE e.articulo_id = a.id" & filtroAlmacen & "), 0) existencia" & vbCrLf &
                                              "FROM cat_articulos a" & vbCrLf &
                                              "JOIN pro_recetas r ON r.articulo_id = a.id AND r.activo = true" & vbCrLf &
                                              "LEFT JOIN cat_unidades_medida u ON u.id = a.unidad_base_id" & vbCrLf &
                                              "WHERE a.activo = true AND a.tipo_producto = 'FABRICACION'" & Sesion.FragmentoFiltroEmpresa("a.empresa_id", False) & vbCrLf &
                                              "ORDER BY a.descripcion", cn)
                If almacenId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@alm", almacenId.Value)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ' Cancela la orden. Si ya estaba terminada genera los contramovimientos: sale el
    ' producto terminado y regresan los materiales, y cancela los documentos originales.
    Public Sub CancelarOrden(ordenId As Integer, usuarioId As Integer, motivo As String)
        ' Everything runs in one transaction under a row lock on the order, so any reversal and
        ' the status change commit together. For an ABIERTA order, the case ProducirDirecto uses,
        ' only the status and observations change, because no stock has moved yet.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Try
                    Dim articuloId As Integer, cantidadPlaneada As Decimal, almacenMpId As Integer, almacenPtId As Integer, estatus As String
                    Dim documentoSalidaId As Long?, documentoEntradaId As Long?
                    Using cmd As New NpgsqlCommand("SELECT articulo_id, cantidad_planeada, almacen_materia_prima_id, almacen_producto_terminado_id, estatus, documento_salida_id, documento_entrada_id FROM pro_ordenes_produccion WHERE id=@id FOR UPDATE", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", ordenId)
                        Using r As NpgsqlDataReader = cmd.ExecuteReader()
                            If Not r.Read() Then Throw New InvalidOperationException("Orden de produccion no encontrada.")
                            articuloId = r.GetInt32(0) : cantidadPlaneada = r.GetDecimal(1) : almacenMpId = r.GetInt32(2) : almacenPtId = r.GetInt32(3)
                            estatus = r.GetString(4)
                            documentoSalidaId = If(r.IsDBNull(5), CType(Nothing, Long?), r.GetInt64(5))
                            documentoEntradaId = If(r.IsDBNull(6), CType(Nothing, Long?), r.GetInt64(6))
                        End Using
                    End Using
                    ' Cancelling twice is refused. Any status other than TERMINADA or CANCELADA
                    ' goes straight to the status update at the end.
                    If estatus = "CANCELADA" Then Throw New InvalidOperationException("La orden ya estaba cancelada.")

                    Dim obs As String = "Cancelacion orden de produccion #" & ordenId & ". Motivo: " & motivo

                    ' Si ya estaba terminada, contramovimientos de reversion
                    If estatus = "TERMINADA" Then
                        ' A finished order must carry both document ids written by TerminarOrden.
                        ' Both originals go through MotorDocumentosPos.ExigirSinDependientesVivos
                        ' before any write, so an exception there rolls the whole cancellation
                        ' back.
                        If Not documentoSalidaId.HasValue OrElse Not documentoEntradaId.HasValue Then Throw New InvalidOperationException("La orden terminada no tiene documentos de inventario asociados.")
                        MotorDocumentosPos.ExigirSinDependientesVivos(cn, tx, documentoSalidaId.Value)
                        MotorDocumentosPos.ExigirSinDependientesVivos(cn, tx, documentoEntradaId.Value)

                        Dim materiales As New List(Of Tuple(Of Integer, Decimal))
                        ' Returned amounts use the same COALESCE as TerminarOrden. Because
                        ' TerminarOrden filled every uncaptured cantidad_consumida, these are the
                        ' amounts that actually left the warehouse.
                        Using cmd As New NpgsqlCommand("SELECT insumo_articulo_id, COALESCE(cantidad_consumida, cantidad_requerida) FROM pro_ordenes_produccion_detalle WHERE orden_id=@id", cn)
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@id", ordenId)
                            Using r As NpgsqlDataReader = cmd.ExecuteReader()
                                Do While r.Read()
                                    materiales.Add(Tuple.Create(r.GetInt32(0), r.GetDecimal(1)))
                                Loop
                            End Using
                        End Using
                        If materiales.Count = 0 Then Throw New InvalidOperationException("La orden no tiene renglones de materiales.")

                        ' El reverso reproduce los tipos reales de los originales
                        Dim sucursalId As Integer, tipoSalidaId As Integer, tipoEntradaId As Integer
                        ' The reversing documents reuse the sucursal of the original exit and the
                        ' actual types of both originals. Their folios come from that same type
                        ' and warehouse.
                        Using cmd As New NpgsqlCommand("SELECT sucursal_id, tipo_documento_id FROM ven_documentos WHERE id=@id", cn)
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@id", documentoSalidaId.Value)
                            Using r As NpgsqlDataReader = cmd.ExecuteReader()
                                If Not r.Read() Then Throw New InvalidOperationException("Documento de salida de la orden no encontrado.")
                                sucursalId = r.GetInt32(0) : tipoSalidaId = r.GetInt32(1)
                            End Using
                        End Using
                        Using cmd As New NpgsqlCommand("SELECT tipo_documento_id FROM ven_documentos WHERE id=@id", cn)
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@id", documentoEntradaId.Value)
                            tipoEntradaId = Convert.ToInt32(cmd.ExecuteScalar())
                        End Using
                        Dim monedaId As Integer = CajaPos.ObtenerMonedaPredeterminadaId(cn, tx)

                        ' Documento que revierte la entrada de producto terminado
                        Dim folioReversoEntrada = DocumentosPos.ObtenerSiguienteFolioPorAlmacen(cn, tx, sucursalId, tipoEntradaId, almacenPtId)
                        ' Finished goods are reversed first. A LIQUIDADO document of the entry's
                        ' type is created in the finished-goods warehouse, referencing the
                        ' original entry, and the planned quantity then leaves that warehouse.
                        ' Unlike TerminarOrden, these documents and movements get no explicit
                        ' fecha.
                        Dim documentoReversoEntradaId As Long
                        Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, almacen_id, folio, serie, usuario_id, moneda_id, estatus, observaciones, documento_referencia_id) VALUES (@tipo, @suc, @alm, @folio, @serie, @usr, @mon, 'LIQUIDADO', @obs, @ref)", cn)
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@tipo", tipoEntradaId)
                            cmd.Parameters.AddWithValue("@suc", sucursalId)
                            cmd.Parameters.AddWithValue("@alm", almacenPtId)
                            cmd.Parameters.AddWithValue("@folio", folioReversoEntrada.Item2)
                            cmd.Parameters.AddWithValue("@serie", folioReversoEntrada.Item1)
                            cmd.Parameters.AddWithValue("@usr", usuarioId)
                            cmd.Parameters.AddWithValue("@mon", monedaId)
                            cmd.Parameters.AddWithValue("@obs", obs)
                            cmd.Parameters.AddWithValue("@ref", documentoEntradaId.Value)
                            cmd.ExecuteNonQuery()
                            documentoReversoEntradaId = CompatibilidadPg.LastInsertedId(cmd)
                        End Using
                        ' Sale del almacen terminado el producto que habia entrado
                        InventarioPos.RegistrarSalida(cn, tx, articuloId, almacenPtId, cantidadPlaneada, "CANCELACION_ORDEN_PRODUCCION", documentoReversoEntradaId,
                                                      almacenMpId, obs, usuarioId, Nothing, Nothing, False, Nothing, False)

                        ' Documento que revierte la salida de materia prima
                        Dim folioReversoSalida = DocumentosPos.ObtenerSiguienteFolioPorAlmacen(cn, tx, sucursalId, tipoSalidaId, almacenMpId)
                        ' The material side mirrors it: a document of the exit's type in the
                        ' raw-material warehouse, referencing the original exit.
                        Dim documentoReversoSalidaId As Long
                        Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, almacen_id, folio, serie, usuario_id, moneda_id, estatus, observaciones, documento_referencia_id) VALUES (@tipo, @suc, @alm, @folio, @serie, @usr, @mon, 'LIQUIDADO', @obs, @ref)", cn)
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@tipo", tipoSalidaId)
                            cmd.Parameters.AddWithValue("@suc", sucursalId)
                            cmd.Parameters.AddWithValue("@alm", almacenMpId)
                            cmd.Parameters.AddWithValue("@folio", folioReversoSalida.Item2)
                            cmd.Parameters.AddWithValue("@serie", folioReversoSalida.Item1)
                            cmd.Parameters.AddWithValue("@usr", usuarioId)
                            cmd.Parameters.AddWithValue("@mon", monedaId)
                            cmd.Parameters.AddWithValue("@obs", obs)
                            cmd.Parameters.AddWithValue("@ref", documentoSalidaId.Value)
                            cmd.ExecuteNonQuery()
                            documentoReversoSalidaId = CompatibilidadPg.LastInsertedId(cmd)
                        End Using
                        ' Los materiales consumidos regresan al almacen de materia prima a su costo ultimo
                        For Each m In materiales
                            ' Non-positive amounts are skipped, as in TerminarOrden. Returned
                            ' materials are valued at the input's current costo_ultimo, not at the
                            ' costo_unitario frozen on the order line, so the value re-entered can
                            ' differ from the value consumed.
                            If m.Item2 <= 0D Then Continue For
                            Dim costoUltimo As Decimal
                            Using cmd As New NpgsqlCommand("SELECT costo_ultimo FROM cat_articulos WHERE id=@a", cn)
                                cmd.Transaction = tx
                                cmd.Parameters.AddWithValue("@a", m.Item1)
                                costoUltimo = Convert.ToDecimal(cmd.ExecuteScalar())
                            End Using
                            InventarioPos.RegistrarEntrada(cn, tx, m.Item1, almacenMpId, m.Item2, costoUltimo,
                                                           "CANCELACION_ORDEN_PRODUCCION", documentoReversoSalidaId,
                                                           almacenPtId, obs, usuarioId, Nothing, Nothing, False, Nothing)
                        Next

                        ' Cancela ambos documentos originales
                        Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET estatus='CANCELADO' WHERE id IN (@sal,@ent)", cn)
                            ' Only the two originals become CANCELADO; the reversing documents
                            ' stay LIQUIDADO as the record of the undo.
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@sal", documentoSalidaId.Value)
                            cmd.Parameters.AddWithValue("@ent", documentoEntradaId.Value)
                            cmd.ExecuteNonQuery()
                        End Using
                    End If

                    ' motivo is appended to the existing observations, so 'Lote A' becomes 'Lote A
                    ' | Cancelada: Insumo no encontrado: 42'. COALESCE inside CONCAT keeps this
                    ' working when observaciones is null.
                    Using cmd As New NpgsqlCommand("UPDATE pro_ordenes_produccion SET estatus='CANCELADA', observaciones=CONCAT(COALESCE(observaciones,''), ' | Cancelada: ', @motivo) WHERE id=@id", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@motivo", motivo)
                        cmd.Parameters.AddWithValue("@id", ordenId)
                        cmd.ExecuteNonQuery()
                    End Using

                    tx.Commit()
                    Bitacora.RegistrarBitacora("CANCELAR_ORDEN_PRODUCCION", "ordenes_produccion", ordenId, "Motivo: " & motivo)
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The date range covers whole days: both bounds are truncated to dates, and the upper bound is
    ''' hasta plus one day, exclusive. With desde = hasta = day D, every order stamped on D at any
    ''' hour is returned. The unit shown is the yield unit of the order's recipe version.
    ''' </summary>
    Public Function ObtenerOrdenes(sucursalId As Integer?, estatus As String, desde As DateTime, hasta As DateTime) As DataTable
        Dim dt As New DataTable()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim sqlText As String = "SELECT o.id, o.fecha, a.codigo codigo_articulo, a.descripcion descripcion_articulo, o.cantidad_planeada, u.codigo unidad, amp.nombre almacen_materia_prima, apt.nombre almacen_producto_terminado, o.estatus, o.observaciones" & vbCrLf &
                       "FROM pro_ordenes_produccion o" & vbCrLf &
                       "INNER JOIN cat_articulos a ON a.id = o.articulo_id" & vbCrLf &
                       "INNER JOIN pro_recetas r ON r.id = o.receta_id" & vbCrLf &
                       "INNER JOIN cat_unidades_medida u ON u.id = r.unidad_id" & vbCrLf &
                       "INNER JOIN cat_almacenes amp ON amp.id = o.almacen_materia_prima_id" & vbCrLf &
                       "INNER JOIN cat_almacenes apt ON apt.id = o.almacen_producto_terminado_id" & vbCrLf &
                       "WHERE o.fecha >= @desde AND o.fecha < (@hasta + INTERVAL '1 DAY')"
            ' The sucursal and status filters are appended only when given, and their parameters
            ' are added below under the same conditions. Both warehouse columns are passed to
            ' Sesion.FragmentoFiltroAlmacenes.
            If sucursalId.HasValue Then sqlText &= " AND o.sucursal_id=@suc"
            If Not String.IsNullOrWhiteSpace(estatus) Then sqlText &= " AND o.estatus=@est"
            sqlText &= Sesion.FragmentoFiltroAlmacenes({"amp.id", "apt.id"})
            sqlText &= " ORDER BY o.fecha DESC, o.id DESC"
            Using cmd As New NpgsqlDataAdapter(sqlText, cn)
                cmd.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                cmd.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                If sucursalId.HasValue Then cmd.SelectCommand.Parameters.AddWithValue("@suc", sucursalId.Value)
                If Not String.IsNullOrWhiteSpace(estatus) Then cmd.SelectCommand.Parameters.AddWithValue("@est", estatus)
                cmd.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Returns order lines in renglon order. cantidad_consumida is null until it is captured or
    ''' until TerminarOrden fills it.
    ''' </summary>
    Public Function ObtenerDetalleOrden(ordenId As Integer) As DataTable
        Dim dt As New DataTable()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlDataAdapter("SELECT d.renglon, d.codigo_insumo, d.descripcion_insumo, d.cantidad_requerida, u.codigo unidad, d.costo_unitario, d.cantidad_consumida" & vbCrLf &
                                               "FROM pro_ordenes_produccion_detalle d" & vbCrLf &
                                               "INNER JOIN cat_unidades_medida u ON u.id = d.unidad_id" & vbCrLf &
                                               "WHERE d.orden_id=@id ORDER BY d.renglon", cn)
                cmd.SelectCommand.Parameters.AddWithValue("@id", ordenId)
                cmd.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ' ------------------------------------------------------------------
    ' Produccion al vender (articulo con receta activa + producir_al_vender).
    ' Dentro de la transaccion de la venta: si no alcanza la existencia, produce lo que
    ' falta descontando los insumos segun la receta y registrando la entrada del articulo.
    ' ------------------------------------------------------------------
    Public Sub AsegurarExistenciaProduciendo(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                             articuloId As Integer, almacenId As Integer,
                                             cantidadRequeridaBase As Decimal, usuarioId As Integer,
                                             Optional ventaOrigenId As Long? = Nothing)
        ' Runs inside the caller's sale transaction and never commits or rolls back itself.
        ' Nothing happens for a non-positive quantity, for an article without producir_al_vender
        ' or without an active recipe, or for a yield that is not positive.
        If cantidadRequeridaBase <= 0D Then Return
        Dim recetaId As Integer = 0
        Dim cantidadRendimiento As Decimal
        ' LIMIT 1 takes a single active recipe; a null producir_al_vender counts as false.
        Using cmd As New NpgsqlCommand("SELECT r.id, r.cantidad_rendimiento" & vbCrLf &
                                       "FROM cat_articulos a" & vbCrLf &
                                       "INNER JOIN pro_recetas r ON r.articulo_id = a.id AND r.activo = true" & vbCrLf &
                                       "WHERE a.id = @a AND COALESCE(a.producir_al_vender, false) = true" & vbCrLf &
                                       "LIMIT 1", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@a", articuloId)
            Using r As NpgsqlDataReader = cmd.ExecuteReader()
                If Not r.Read() Then Return
                recetaId = r.GetInt32(0)
                cantidadRendimiento = r.GetDecimal(1)
            End Using
        End Using
        If cantidadRendimiento <= 0D Then Return

        Dim disponible As Decimal
        ' When a stock row exists, FOR UPDATE locks it until the sale ends, so concurrent sales of
        ' the article in this warehouse compute their shortages one after another. A missing row
        ' counts as 0 available, and a negative balance is treated as 0.
        Using cmd As New NpgsqlCommand("SELECT COALESCE(existencia,0) - COALESCE(apartado,0) FROM cat_existencias_articulo WHERE articulo_id=@a AND almacen_id=@alm FOR UPDATE", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@a", articuloId)
            cmd.Parameters.AddWithValue("@alm", almacenId)
            Dim o As Object = cmd.ExecuteScalar()
            disponible = If(o Is Nothing OrElse IsDBNull(o), 0D, Convert.ToDecimal(o))
        End Using
        If disponible < 0D Then disponible = 0D
        ' Only the shortage is produced: requiring 10 with 3 available produces 7, and with 10 or
        ' more available nothing happens.
        Dim cantidadFaltante As Decimal = cantidadRequeridaBase - disponible
        If cantidadFaltante <= 0D Then Return

        ' Insumos de la receta: cantidad por rendimiento en unidad base y su disponible
        Dim insumos As New List(Of (insumoId As Integer, unidadId As Integer, porCantBase As Decimal, disponible As Decimal, codigoInsumo As String))
        ' Uses the same conversion as ExplotarMateriales, so column 2 is the line amount in the
        ' input's base units for one recipe yield. Input availability is read in the selling
        ' warehouse itself.
        Using cmd As New NpgsqlCommand("SELECT d.insumo_articulo_id, COALESCE(a.unidad_base_id, d.unidad_id), d.cantidad * " & SqlFactorARenglonBase & ", a.codigo," & vbCrLf &
                                       "       COALESCE(e.existencia,0) - COALESCE(e.apartado,0) disponible" & vbCrLf &
                                       "FROM pro_recetas_detalle d" & vbCrLf &
                                       "INNER JOIN cat_articulos a ON a.id = d.insumo_articulo_id" & vbCrLf &
                                       "LEFT JOIN cat_unidades_medida ub ON ub.id = a.unidad_base_id" & vbCrLf &
                                       "LEFT JOIN cat_unidades_medida u ON u.id = d.unidad_id" & vbCrLf &
                                       "LEFT JOIN cat_existencias_articulo e ON e.articulo_id = d.insumo_articulo_id AND e.almacen_id = @alm" & vbCrLf &
                                       "WHERE d.receta_id = @r" & vbCrLf &
                                       "ORDER BY d.renglon", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@alm", almacenId)
            cmd.Parameters.AddWithValue("@r", recetaId)
            Using r As NpgsqlDataReader = cmd.ExecuteReader()
                Do While r.Read()
                    insumos.Add((r.GetInt32(0), r.GetInt32(1), r.GetDecimal(2), r.GetDecimal(4), r.GetString(3)))
                Loop
            End Using
        End Using
        ' A recipe without lines produces nothing.
        If insumos.Count = 0 Then Return

        ' Cuanto se puede producir con lo disponible: el insumo limitante manda
        Dim cantidadProducir As Decimal = cantidadFaltante
        Dim insumoLimitante As String = ""
        Dim insumoNecesario As Decimal = 0D
        Dim insumoDisponible As Decimal = 0D
        ' porUnidad is the base amount of the input per unit of product, and alcanza is how many
        ' units its stock covers. The smallest alcanza becomes cantidadProducir and names the
        ' limiting input. Example: yield 10 and 5 of an input give 0.5 per unit; a shortage of 8
        ' needs 4, and with 3 available alcanza is 6. Inputs with a zero per-unit amount never
        ' limit.
        For Each ins In insumos
            Dim porUnidad As Decimal = ins.porCantBase / cantidadRendimiento
            If porUnidad > 0D Then
                Dim alcanza As Decimal = ins.disponible / porUnidad
                If alcanza < cantidadProducir Then
                    cantidadProducir = alcanza
                    insumoLimitante = ins.codigoInsumo
                    insumoNecesario = cantidadFaltante * porUnidad
                    insumoDisponible = If(ins.disponible > 0D, ins.disponible, 0D)
                End If
            End If
        Next

        ' Parametro de empresa "exigir insumo para producir" (encendido por omision; si la
        ' columna no existe se conserva el valor por omision)
        Dim exigirInsumo As Boolean = True
        ' The company setting defaults to True when null. The query runs through
        ' CompatibilidadPg.IntentarSinRomperTransaccion, and exigirInsumo keeps True whenever the
        ' lambda does not assign it.
        Using cmd As New NpgsqlCommand("SELECT COALESCE(e.exigir_insumo_para_producir, TRUE) FROM cat_articulos a" & vbCrLf &
                                       "               JOIN tes_empresas e ON e.id = a.empresa_id WHERE a.id = @a", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@a", articuloId)
            CompatibilidadPg.IntentarSinRomperTransaccion(tx, "exigirinsumo",
                Sub()
                    Dim o As Object = cmd.ExecuteScalar()
                    If o IsNot Nothing AndAlso Not IsDBNull(o) Then exigirInsumo = Convert.ToBoolean(o)
                End Sub)
        End Using

        ' With the setting on, producing less than the full shortage by more than toleranciaParche
        ' (0.0001) aborts the sale and reports the limiting input's figures; the tolerance stops
        ' tiny decimal-division remainders from blocking a sale. With the setting off, only what
        ' the stock allows is produced, and a result of 0 or less produces nothing.
        Dim toleranciaParche As Decimal = 0.0001D
        If exigirInsumo AndAlso cantidadProducir < cantidadFaltante - toleranciaParche Then
            Throw New InvalidOperationException(
                "No se puede producir " & FormatoPos.CantidadPrecisa(cantidadFaltante) &
                " de este articulo: falta " & insumoLimitante & ". Se necesitan " &
                FormatoPos.CantidadPrecisa(insumoNecesario) & " y hay " & FormatoPos.CantidadPrecisa(insumoDisponible) &
                ". Registra la entrada del insumo antes de vender.")
        End If
        If cantidadProducir <= 0D Then Return

        ' Salidas de insumos y entrada del articulo, ligadas a la venta de origen para que
        ' la cancelacion de la venta las pueda revertir
        Dim obs As String = "Produccion al vender" & If(ventaOrigenId.HasValue, " (venta " & ventaOrigenId.Value & ")", "")
        ' Each input is consumed as its per-unit amount times cantidadProducir, capped at its
        ' availability, and results that are not positive are skipped. Cost accumulates at each
        ' input's current costo_promedio, with null read as 0.
        Dim costoTotal As Decimal = 0D
        For Each ins In insumos
            Dim consumo As Decimal = ins.porCantBase / cantidadRendimiento * cantidadProducir
            If consumo > ins.disponible Then consumo = ins.disponible
            If consumo > 0D Then
                Using cmd As New NpgsqlCommand("SELECT COALESCE(costo_promedio,0) FROM cat_articulos WHERE id=@a", cn)
                    cmd.Transaction = tx
                    cmd.Parameters.AddWithValue("@a", ins.insumoId)
                    Dim o As Object = cmd.ExecuteScalar()
                    costoTotal += If(o Is Nothing OrElse IsDBNull(o), 0D, Convert.ToDecimal(o)) * consumo
                End Using
                ' Exits are typed SALIDA_PRODUCCION_VENTA, carry the sale id as their document and
                ' the input's base unit, and pass False in the position where TerminarOrden passes
                ' permitirNegativo.
                InventarioPos.RegistrarSalida(cn, tx, ins.insumoId, almacenId, consumo, "SALIDA_PRODUCCION_VENTA", ventaOrigenId,
                                              Nothing, obs & " - insumo " & ins.codigoInsumo, usuarioId, ins.unidadId, Nothing, False, Nothing, False)
            End If
        Next
        ' The product enters in cantidadProducir at costoTotal / cantidadProducir, typed
        ' ENTRADA_PRODUCCION_VENTA with the sale id; these are the rows ReversarProduccionDeVenta
        ' looks for. Example: 6 units made from 3 units of input at 8.00 cost 24 / 6 = 4.00 each.
        InventarioPos.RegistrarEntrada(cn, tx, articuloId, almacenId, cantidadProducir, If(cantidadProducir > 0D, costoTotal / cantidadProducir, 0D),
                                       "ENTRADA_PRODUCCION_VENTA", ventaOrigenId, Nothing, obs, usuarioId, Nothing, Nothing, False, Nothing)
    End Sub

    ' Revierte la produccion al vender de una venta cancelada: las salidas de insumos
    ' regresan y la entrada del articulo producido sale.
    Public Sub ReversarProduccionDeVenta(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                         ventaOriginalId As Long, documentoCancelacionId As Long?, usuarioId As Integer)
        ' Finds the movements a sale produced by the sale id stored as documento_id and the two
        ' types AsegurarExistenciaProduciendo writes, in insertion order. Runs in the caller's
        ' transaction; a sale with no such movements returns without writing anything.
        Dim movProduccion As New List(Of (tipo As String, articuloId As Integer, almacenId As Integer, cantidad As Decimal, costoUnitario As Decimal))
        Using cmd As New NpgsqlCommand("SELECT tipo_movimiento, articulo_id, almacen_id, cantidad, COALESCE(costo_unitario,0)" & vbCrLf &
                                       "FROM inv_movimientos_inventario" & vbCrLf &
                                       "WHERE documento_id = @d AND tipo_movimiento IN ('SALIDA_PRODUCCION_VENTA','ENTRADA_PRODUCCION_VENTA')" & vbCrLf &
                                       "ORDER BY id", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@d", ventaOriginalId)
            Using r As NpgsqlDataReader = cmd.ExecuteReader()
                Do While r.Read()
                    ' Math.Abs keeps only the magnitude of the stored quantity; the direction of
                    ' each reversal comes from which method is called below.
                    movProduccion.Add((r.GetString(0), r.GetInt32(1), r.GetInt32(2), Math.Abs(r.GetDecimal(3)), r.GetDecimal(4)))
                Loop
            End Using
        End Using
        If movProduccion.Count = 0 Then Return
        Dim motivo As String = "Reverso de produccion por cancelacion de la venta " & ventaOriginalId
        For Each p In movProduccion
            If p.cantidad <= 0D Then Continue For
            ' Input exits come back as ENTRADA_REVERSO_PRODUCCION at the cost recorded on the
            ' original movement. The product entry leaves as SALIDA_REVERSO_PRODUCCION, passing
            ' True in the position where TerminarOrden passes permitirNegativo. Both are tied to
            ' documentoCancelacionId, which may be Nothing.
            If p.tipo = "SALIDA_PRODUCCION_VENTA" Then
                InventarioPos.RegistrarEntrada(cn, tx, p.articuloId, p.almacenId, p.cantidad, p.costoUnitario,
                                               "ENTRADA_REVERSO_PRODUCCION", documentoCancelacionId, Nothing, motivo, usuarioId,
                                               Nothing, Nothing, False, Nothing)
            Else
                InventarioPos.RegistrarSalida(cn, tx, p.articuloId, p.almacenId, p.cantidad, "SALIDA_REVERSO_PRODUCCION", documentoCancelacionId,
                                              Nothing, motivo, usuarioId, Nothing, Nothing, False, Nothing, True)
            End If
        Next
    End Sub

End Module
