' Runs a physical inventory with tags (marbetes) over PostgreSQL through Npgsql.
' IniciarInventarioFisico (or EjecutarCicloConteo for a cycle) creates an ABIERTO header and one
' tag per article with the stock on hand at that moment. RegistrarConteo, CapturarMarbete and
' ResolverMarbete then move each tag toward RECONCILIADO, using EstatusTrasConteos to judge the
' counts. CerrarInventarioFisico turns each tag's difference into entry or exit movements and
' marks the header CERRADO. Every write that touches a tag first locks and checks the header
' through AlmacenAbierto in the same transaction, so nothing can change after the header is
' closed. The rest is read queries, counter upkeep and cyclic count scheduling.
Imports Npgsql

''' <summary>
''' Inventario fisico por marbetes. Se levanta un conteo (ABIERTO) de un almacen con un marbete
''' por articulo y su existencia teorica de ese momento; los contadores registran conteos a
''' ciegas (varias partidas si el articulo esta en varias ubicaciones); cada marbete queda
''' PENDIENTE, CONTADO (falta recontar), DISCREPANCIA (los conteos no coinciden) o RECONCILIADO
''' (cantidad final). Al cerrar, la diferencia de cada marbete contra su teorica se ajusta con un
''' movimiento de inventario y el conteo queda CERRADO.
''' Politicas: CONTEOS_COINCIDEN (los dos ultimos conteos deben dar lo mismo) y SOLO_DIFERENCIAS
''' (un primer conteo igual a la teorica basta; si difiere se recuenta).
''' </summary>
Public Module InventarioFisicoPos

    ''' <summary>
    ''' These values are stored in the politica column and compared verbatim.
    ''' IniciarInventarioFisico trims and uppercases its input before comparing, so only these two
    ''' exact strings reach the database.
    ''' </summary>
    Public Const PoliticaConteosCoinciden As String = "CONTEOS_COINCIDEN"
    Public Const PoliticaSoloDiferencias As String = "SOLO_DIFERENCIAS"

    ''' <summary>
    ''' El estatus de un marbete tras sus conteos (el total de cada conteo, en orden).
    ''' </summary>
    Public Function EstatusTrasConteos(totales As IList(Of Decimal), teorica As Decimal, conteosRequeridos As Integer, politica As String) As String
        ' Null or empty means no count has been recorded yet. The rule order below matters: a
        ' single required count wins before any policy is looked at.
        If totales Is Nothing OrElse totales.Count = 0 Then Return "PENDIENTE"
        Dim ultimo = totales(totales.Count - 1)
        ' With one required count (or zero or a negative value), any first total is final, whether
        ' or not it matches the theoretical stock.
        If conteosRequeridos <= 1 Then Return "RECONCILIADO"
        ' Under SOLO_DIFERENCIAS, a first count equal to the theoretical stock is accepted at
        ' once. For example, totals {10} with theoretical 10 give RECONCILIADO, but {8} with
        ' theoretical 10 falls through and gives CONTADO.
        If politica = PoliticaSoloDiferencias AndAlso totales.Count = 1 AndAlso ultimo = teorica Then Return "RECONCILIADO"
        ' Only the last two totals are compared, so earlier mismatches do not matter. For example,
        ' {10, 12, 12} is RECONCILIADO even though the first count differed.
        If totales.Count >= 2 AndAlso totales(totales.Count - 2) = ultimo Then Return "RECONCILIADO"
        ' While fewer counts exist than required, the tag waits for a recount. After that, a
        ' mismatch is a discrepancy. With 2 required, {10} gives CONTADO and {10, 12} gives
        ' DISCREPANCIA. With 3 required, {10, 12} is still CONTADO.
        Return If(totales.Count < conteosRequeridos, "CONTADO", "DISCREPANCIA")
    End Function

    ''' <summary>
    ''' Shared read helper. It opens its own connection for each call, lets the caller's callback
    ''' bind parameters to the command, and fills a DataTable with every row and column the SQL
    ''' returns.
    ''' </summary>
    Private Function Tabla(sql As String, Optional parametros As Action(Of NpgsqlCommand) = Nothing) As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                If parametros IsNot Nothing Then parametros(cmd)
                Using da As New NpgsqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Turns an empty Nullable into DBNull.Value so Npgsql sends SQL NULL. It is used for the
    ''' optional Integer and Date parameters throughout.
    ''' </summary>
    Private Function Nulo(Of T As Structure)(v As T?) As Object
        Return If(v.HasValue, CType(v.Value, Object), DBNull.Value)
    End Function

    ' ===================== Levantar el conteo =====================

    Public Function IniciarInventarioFisico(almacenId As Integer, sucursalId As Integer, usuarioId As Integer, observaciones As String,
                                            tipo As String, conteosRequeridos As Integer, lineaIds As List(Of Integer),
                                            clasificaciones As List(Of String), politica As String, articuloIds As List(Of Integer),
                                            bloqueaMovimientos As Boolean) As Long
        ' A blank type defaults to TOTAL. Any other value, after trimming and uppercasing (for
        ' example CICLICO), is treated as a partial count and must have a filter.
        tipo = If(String.IsNullOrWhiteSpace(tipo), "TOTAL", tipo.Trim().ToUpperInvariant())
        ' A blank policy defaults to CONTEOS_COINCIDEN. Anything that is not one of the two
        ' constants after normalizing is rejected before any database work.
        politica = If(String.IsNullOrWhiteSpace(politica), PoliticaConteosCoinciden, politica.Trim().ToUpperInvariant())
        If politica <> PoliticaConteosCoinciden AndAlso politica <> PoliticaSoloDiferencias Then Throw New ArgumentException("Politica de conteo no valida: " & politica)
        Dim filtros As New List(Of String), descripcion As New List(Of String)
        If lineaIds IsNot Nothing AndAlso lineaIds.Count > 0 Then filtros.Add("a.linea_id = ANY(@lineas)") : descripcion.Add(lineaIds.Count & " familia(s)")
        If clasificaciones IsNot Nothing AndAlso clasificaciones.Count > 0 Then filtros.Add("a.clasificacion_inventario = ANY(@clas)") : descripcion.Add("clasificacion " & String.Join(", ", clasificaciones))
        If articuloIds IsNot Nothing AndAlso articuloIds.Count > 0 Then filtros.Add("a.id = ANY(@arts)") : descripcion.Add(articuloIds.Count & " articulo(s)")
        ' Only a TOTAL count may cover the whole catalogue. Partial types need at least one
        ' family, classification or article list.
        If tipo <> "TOTAL" AndAlso filtros.Count = 0 Then Throw New InvalidOperationException("Un conteo parcial necesita familias, clasificaciones o articulos.")

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                ' Only an open TOTAL count on the same warehouse blocks a new one, and it blocks
                ' any type. Open partial counts do not block each other or a new TOTAL.
                Using cmd As New NpgsqlCommand("SELECT id FROM inv_inventarios_fisicos WHERE almacen_id=@a AND estatus='ABIERTO' AND tipo='TOTAL' LIMIT 1", cn, tx)
                    cmd.Parameters.AddWithValue("@a", almacenId)
                    Dim abierto = cmd.ExecuteScalar()
                    If abierto IsNot Nothing Then Throw New InvalidOperationException("Este almacen ya tiene un inventario fisico TOTAL abierto (folio " & Convert.ToString(abierto) & ").")
                End Using
                Dim id As Long
                Using cmd As New NpgsqlCommand("INSERT INTO inv_inventarios_fisicos (almacen_id, sucursal_id, tipo, estatus, fecha_inicio, bloquea_movimientos, filtro_descripcion, observaciones, usuario_id, conteos_requeridos, politica) " &
                                               "VALUES (@a, @s, @t, 'ABIERTO', NOW(), @b, @f, @o, @u, @c, @p) RETURNING id", cn, tx)
                    cmd.Parameters.AddWithValue("@a", almacenId) : cmd.Parameters.AddWithValue("@s", sucursalId)
                    cmd.Parameters.AddWithValue("@t", tipo) : cmd.Parameters.AddWithValue("@b", bloqueaMovimientos)
                    cmd.Parameters.AddWithValue("@f", If(descripcion.Count = 0, "Todos los articulos", String.Join("; ", descripcion)))
                    cmd.Parameters.AddWithValue("@o", If(observaciones, "")) : cmd.Parameters.AddWithValue("@u", usuarioId)
                    ' The required count is clamped to at least 1, so a zero or negative request
                    ' is stored as 1.
                    cmd.Parameters.AddWithValue("@c", Math.Max(1, conteosRequeridos)) : cmd.Parameters.AddWithValue("@p", politica)
                    id = Convert.ToInt64(cmd.ExecuteScalar())
                End Using
                ' Un marbete por articulo activo que entra en el alcance, numerados desde 1 por familia y descripcion.
                Using cmd As New NpgsqlCommand("INSERT INTO inv_inventarios_fisicos_marbetes (inventario_fisico_id, numero_marbete, articulo_id, existencia_teorica, estatus, ubicacion, cantidad_contada, cantidad_final) " &
                                               "SELECT @id, ROW_NUMBER() OVER (ORDER BY a.linea_id NULLS LAST, a.descripcion, a.id), a.id, COALESCE(x.existencia,0), 'PENDIENTE', '', NULL, NULL " &
                                               "FROM cat_articulos a LEFT JOIN cat_existencias_articulo x ON x.articulo_id=a.id AND x.almacen_id=@a " &
                                               "WHERE a.activo" & Sesion.FragmentoFiltroEmpresa("a.empresa_id") & If(filtros.Count = 0, "", " AND " & String.Join(" AND ", filtros)), cn, tx)
                    cmd.Parameters.AddWithValue("@id", id) : cmd.Parameters.AddWithValue("@a", almacenId)
                    ' All three arrays are always bound, as empty arrays when not given. Their
                    ' placeholders appear in the SQL only when the matching filter was added
                    ' above.
                    cmd.Parameters.AddWithValue("@lineas", If(lineaIds, New List(Of Integer)).ToArray())
                    cmd.Parameters.AddWithValue("@clas", If(clasificaciones, New List(Of String)).ToArray())
                    cmd.Parameters.AddWithValue("@arts", If(articuloIds, New List(Of Integer)).ToArray())
                    ' Zero inserted tags throws inside the transaction. Because tx is disposed
                    ' without Commit, the header inserted above is rolled back as well.
                    If cmd.ExecuteNonQuery() = 0 Then Throw New InvalidOperationException("No hay articulos activos que contar con ese alcance.")
                End Using
                tx.Commit()
                ' The log entry is written only after the commit succeeds, so a failed start
                ' leaves no log.
                Bitacora.RegistrarBitacora("INVENTARIO_FISICO_INICIAR", "inv_inventarios_fisicos", id, tipo & " " & politica & " almacen " & almacenId)
                Return id
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Adds a tag for an article left out when the count was started. Its theoretical stock is read
    ''' now, not at the count's start.
    ''' </summary>
    Public Function AgregarMarbeteManual(inventarioFisicoId As Long, articuloId As Integer) As Long
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                ' Locks the header and confirms it is still ABIERTO. The warehouse id it returns
                ' is used for the stock lookup in the insert.
                Dim almacenId = AlmacenAbierto(cn, tx, inventarioFisicoId)
                ' An article may hold only one tag that is not ANULADO per count, so an annulled
                ' tag does not block a new one.
                Using cmd As New NpgsqlCommand("SELECT numero_marbete FROM inv_inventarios_fisicos_marbetes WHERE inventario_fisico_id=@i AND articulo_id=@a AND estatus<>'ANULADO'", cn, tx)
                    cmd.Parameters.AddWithValue("@i", inventarioFisicoId) : cmd.Parameters.AddWithValue("@a", articuloId)
                    Dim ya = cmd.ExecuteScalar()
                    If ya IsNot Nothing Then Throw New InvalidOperationException("Ese articulo ya tiene el marbete " & Convert.ToString(ya) & ".")
                End Using
                Dim id As Long
                ' The number is the highest existing tag number in this count plus 1, cast to int,
                ' or 1 if the count has no tags. Tags 1 to 40 give 41. The header lock taken above
                ' keeps two concurrent calls from reading the same maximum.
                Using cmd As New NpgsqlCommand("INSERT INTO inv_inventarios_fisicos_marbetes (inventario_fisico_id, numero_marbete, articulo_id, existencia_teorica, estatus, ubicacion, cantidad_contada, cantidad_final) " &
                                               "SELECT @i, (SELECT COALESCE(MAX(numero_marbete::int),0)+1 FROM inv_inventarios_fisicos_marbetes WHERE inventario_fisico_id=@i), a.id, " &
                                               "COALESCE((SELECT existencia FROM cat_existencias_articulo WHERE articulo_id=a.id AND almacen_id=@alm),0), 'PENDIENTE', '', NULL, NULL " &
                                               "FROM cat_articulos a WHERE a.id=@a RETURNING id", cn, tx)
                    cmd.Parameters.AddWithValue("@i", inventarioFisicoId) : cmd.Parameters.AddWithValue("@a", articuloId)
                    cmd.Parameters.AddWithValue("@alm", almacenId)
                    ' When the article id does not exist, the SELECT yields no row, nothing is
                    ' inserted and RETURNING gives nothing. The exception then rolls back the
                    ' transaction.
                    Dim v = cmd.ExecuteScalar()
                    If v Is Nothing Then Throw New InvalidOperationException("Articulo no encontrado.")
                    id = Convert.ToInt64(v)
                End Using
                tx.Commit()
                Return id
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Called inside the caller's transaction. FOR UPDATE holds the header row until that
    ''' transaction ends, which serializes tag writes against closing the count. It throws when the
    ''' header is missing or not ABIERTO, and otherwise returns its warehouse.
    ''' </summary>
    Private Function AlmacenAbierto(cn As NpgsqlConnection, tx As NpgsqlTransaction, inventarioFisicoId As Long) As Integer
        Using cmd As New NpgsqlCommand("SELECT almacen_id, estatus FROM inv_inventarios_fisicos WHERE id=@i FOR UPDATE", cn, tx)
            cmd.Parameters.AddWithValue("@i", inventarioFisicoId)
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then Throw New InvalidOperationException("Inventario fisico no encontrado.")
                If dr.GetString(1) <> "ABIERTO" Then Throw New InvalidOperationException("El inventario fisico ya no esta abierto.")
                Return dr.GetInt32(0)
            End Using
        End Using
    End Function

    ' ===================== Conteos =====================

    ''' <summary>Captura directa (un solo conteo): la cantidad queda como final.</summary>
    Public Sub CapturarMarbete(marbeteId As Long, cantidadContada As Decimal, usuarioId As Integer)
        ' directo=True forces RECONCILIADO with the captured quantity as final, skipping the
        ' policy. It also bypasses the already-reconciled check, so a direct capture can overwrite
        ' a reconciled tag with a new count number.
        Conteo(marbeteId, cantidadContada, usuarioId, Nothing, "Captura directa", Nothing, False, False, True)
    End Sub

    ''' <summary>
    ''' Blind count entry. It returns the tag's new status so the caller can tell whether a recount
    ''' is needed.
    ''' </summary>
    Public Function RegistrarConteo(marbeteId As Long, cantidad As Decimal, usuarioId As Integer, contadorId As Integer?, observaciones As String,
                                    ubicacion As String, otraUbicacion As Boolean, capturadoEnPeso As Boolean) As String
        Return Conteo(marbeteId, cantidad, usuarioId, contadorId, observaciones, ubicacion, otraUbicacion, capturadoEnPeso, False)
    End Function

    Private Function Conteo(marbeteId As Long, cantidad As Decimal, usuarioId As Integer, contadorId As Integer?, observaciones As String,
                            ubicacion As String, otraUbicacion As Boolean, capturadoEnPeso As Boolean, directo As Boolean) As String
        ' Zero is allowed as a valid count. Only negative values are rejected, before any
        ' connection is opened.
        If cantidad < 0D Then Throw New InvalidOperationException("La cantidad contada no puede ser negativa.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Dim invId As Long, estatus As String, teorica As Decimal
                ' The tag row is locked first, then the header through AlmacenAbierto. Concurrent
                ' counts on the same tag therefore queue instead of computing count numbers from
                ' the same rows.
                Using cmd As New NpgsqlCommand("SELECT inventario_fisico_id, estatus, existencia_teorica FROM inv_inventarios_fisicos_marbetes WHERE id=@m FOR UPDATE", cn, tx)
                    cmd.Parameters.AddWithValue("@m", marbeteId)
                    Using dr = cmd.ExecuteReader()
                        If Not dr.Read() Then Throw New InvalidOperationException("Marbete no encontrado.")
                        invId = dr.GetInt64(0) : estatus = dr.GetString(1) : teorica = dr.GetDecimal(2)
                    End Using
                End Using
                If estatus = "ANULADO" Then Throw New InvalidOperationException("El marbete esta anulado.")
                ' Only the check and the lock matter here. The returned warehouse id is not
                ' needed.
                AlmacenAbierto(cn, tx, invId)
                ' These defaults apply when the header has no value in conteos_requeridos or
                ' politica. The SQL COALESCE applies the same values.
                Dim requeridos As Integer = 2, politica As String = PoliticaConteosCoinciden
                Using cmd As New NpgsqlCommand("SELECT COALESCE(conteos_requeridos,2), COALESCE(politica,@p) FROM inv_inventarios_fisicos WHERE id=@i", cn, tx)
                    cmd.Parameters.AddWithValue("@i", invId) : cmd.Parameters.AddWithValue("@p", PoliticaConteosCoinciden)
                    Using dr = cmd.ExecuteReader()
                        If dr.Read() Then requeridos = dr.GetInt32(0) : politica = dr.GetString(1)
                    End Using
                End Using
                ' A reconciled tag accepts only an extra location for the current count, or a
                ' direct capture. A plain new count is refused.
                If estatus = "RECONCILIADO" AndAlso Not otraUbicacion AndAlso Not directo Then Throw New InvalidOperationException("El marbete ya esta reconciliado.")
                ' Otra ubicacion suma una partida al conteo en curso; si no, es un conteo nuevo.
                Using cmd As New NpgsqlCommand("INSERT INTO inv_marbetes_conteos (marbete_id, numero_conteo, partida, cantidad, contador_id, usuario_captura_id, fecha, observaciones, ubicacion, capturado_en_peso) " &
                                               "SELECT @m, n.conteo, (SELECT COALESCE(MAX(partida),0)+1 FROM inv_marbetes_conteos WHERE marbete_id=@m AND numero_conteo=n.conteo), @c, @ct, @u, NOW(), @o, @ub, @peso " &
                                               "FROM (SELECT GREATEST(1, COALESCE(MAX(numero_conteo),0) + CASE WHEN @otra THEN 0 ELSE 1 END) conteo FROM inv_marbetes_conteos WHERE marbete_id=@m) n", cn, tx)
                    cmd.Parameters.AddWithValue("@m", marbeteId) : cmd.Parameters.AddWithValue("@c", cantidad)
                    cmd.Parameters.AddWithValue("@ct", Nulo(contadorId)) : cmd.Parameters.AddWithValue("@u", usuarioId)
                    cmd.Parameters.AddWithValue("@o", If(observaciones, "")) : cmd.Parameters.AddWithValue("@ub", If(ubicacion, ""))
                    cmd.Parameters.AddWithValue("@peso", capturadoEnPeso) : cmd.Parameters.AddWithValue("@otra", otraUbicacion)
                    cmd.ExecuteNonQuery()
                End Using
                ' Sums the partidas of each count in count order, so several locations add up to
                ' one total per count. For example, partidas 4 and 6 in count 1 and 10 in count 2
                ' give {10, 10}.
                Dim totales As New List(Of Decimal)
                Using cmd As New NpgsqlCommand("SELECT SUM(cantidad) FROM inv_marbetes_conteos WHERE marbete_id=@m GROUP BY numero_conteo ORDER BY numero_conteo", cn, tx)
                    cmd.Parameters.AddWithValue("@m", marbeteId)
                    Using dr = cmd.ExecuteReader()
                        While dr.Read() : totales.Add(dr.GetDecimal(0)) : End While
                    End Using
                End Using
                ' The insert above always adds a row, so the list has at least one total. The last
                ' total is the one stored as cantidad_contada.
                Dim ultimo = totales(totales.Count - 1)
                ' A reconciled tag that gets another location is re-evaluated here. Its status can
                ' drop back to CONTADO or DISCREPANCIA when the new total no longer matches the
                ' previous count.
                Dim nuevo = If(directo, "RECONCILIADO", EstatusTrasConteos(totales, teorica, requeridos, politica))
                ' cantidad_final is filled only when the tag ends RECONCILIADO and is cleared
                ' otherwise. The tag's location is replaced only by a non-empty location on a new
                ' count. Extra-location partidas keep the original location.
                Using cmd As New NpgsqlCommand("UPDATE inv_inventarios_fisicos_marbetes SET cantidad_contada=@c, estatus=@e, " &
                                               "cantidad_final = CASE WHEN @e='RECONCILIADO' THEN @c ELSE NULL END, usuario_captura_id=@u, fecha_captura=NOW(), " &
                                               "ubicacion = CASE WHEN @ub<>'' AND NOT @otra THEN @ub ELSE ubicacion END WHERE id=@m", cn, tx)
                    cmd.Parameters.AddWithValue("@c", ultimo) : cmd.Parameters.AddWithValue("@e", nuevo)
                    cmd.Parameters.AddWithValue("@u", usuarioId) : cmd.Parameters.AddWithValue("@ub", If(ubicacion, ""))
                    cmd.Parameters.AddWithValue("@otra", otraUbicacion) : cmd.Parameters.AddWithValue("@m", marbeteId)
                    cmd.ExecuteNonQuery()
                End Using
                tx.Commit()
                Return nuevo
            End Using
        End Using
    End Function

    ''' <summary>Quien resuelve fija la cantidad final de un marbete, con su motivo.</summary>
    Public Sub ResolverMarbete(marbeteId As Long, cantidadFinal As Decimal, usuarioId As Integer, motivo As String)
        ' A reason is required, and the check runs before any database work.
        If String.IsNullOrWhiteSpace(motivo) Then Throw New InvalidOperationException("Captura el motivo de la resolucion.")
        If cantidadFinal < 0D Then Throw New InvalidOperationException("La cantidad final no puede ser negativa.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Dim invId As Long
                ' An ANULADO tag is treated as not found. The row lock keeps a concurrent count
                ' from changing the tag while it is being resolved.
                Using cmd As New NpgsqlCommand("SELECT inventario_fisico_id FROM inv_inventarios_fisicos_marbetes WHERE id=@m AND estatus<>'ANULADO' FOR UPDATE", cn, tx)
                    cmd.Parameters.AddWithValue("@m", marbeteId)
                    Dim v = cmd.ExecuteScalar()
                    If v Is Nothing Then Throw New InvalidOperationException("Marbete no encontrado.")
                    invId = Convert.ToInt64(v)
                End Using
                AlmacenAbierto(cn, tx, invId)
                ' Sets the final quantity and status directly, without adding a count.
                ' cantidad_contada keeps the last counted total, and closing uses cantidad_final
                ' first.
                Using cmd As New NpgsqlCommand("UPDATE inv_inventarios_fisicos_marbetes SET cantidad_final=@c, estatus='RECONCILIADO', motivo_resolucion=@mo, usuario_resolucion_id=@u WHERE id=@m", cn, tx)
                    cmd.Parameters.AddWithValue("@c", cantidadFinal) : cmd.Parameters.AddWithValue("@mo", motivo.Trim())
                    cmd.Parameters.AddWithValue("@u", usuarioId) : cmd.Parameters.AddWithValue("@m", marbeteId)
                    cmd.ExecuteNonQuery()
                End Using
                tx.Commit()
            End Using
        End Using
    End Sub

    ' ===================== Consultas de marbetes =====================

    ' qr lleva el numero del marbete: lo que la captura de conteos lee para buscarlo.
    Private Const SqlMarbete As String =
        "SELECT m.id, m.inventario_fisico_id inventario_id, m.numero_marbete::int numero_marbete, m.articulo_id, a.codigo::text codigo, a.descripcion::text descripcion, " &
        "COALESCE(u.codigo::text,'') unidad, COALESCE(m.ubicacion,'') ubicacion, COALESCE(al.nombre,'') almacen, m.numero_marbete::text qr, m.estatus, " &
        "(SELECT COUNT(DISTINCT c.numero_conteo) FROM inv_marbetes_conteos c WHERE c.marbete_id=m.id) conteos_hechos, COALESCE(f.conteos_requeridos,2) conteos_requeridos, " &
        "COALESCE((SELECT string_agg(DISTINCT c.ubicacion, ', ') FROM inv_marbetes_conteos c WHERE c.marbete_id=m.id AND COALESCE(c.ubicacion,'')<>''),'') ubicaciones_previas, " &
        "COALESCE((SELECT string_agg(t.total::text, ' / ' ORDER BY t.numero_conteo) FROM (SELECT numero_conteo, SUM(cantidad) total FROM inv_marbetes_conteos WHERE marbete_id=m.id GROUP BY numero_conteo) t),'') conteos, " &
        "COALESCE((SELECT string_agg(DISTINCT COALESCE(ct.nombre, us.nombre), ', ') FROM inv_marbetes_conteos c LEFT JOIN inv_contadores ct ON ct.id=c.contador_id LEFT JOIN sis_usuarios us ON us.id=c.usuario_captura_id WHERE c.marbete_id=m.id),'') conto " &
        "FROM inv_inventarios_fisicos_marbetes m INNER JOIN inv_inventarios_fisicos f ON f.id=m.inventario_fisico_id " &
        "INNER JOIN cat_articulos a ON a.id=m.articulo_id LEFT JOIN cat_almacenes al ON al.id=f.almacen_id " &
        "LEFT JOIN cat_unidades_medida u ON u.id=a.unidad_base_id "

    ''' <summary>Los datos del marbete para contarlo a ciegas (sin la existencia teorica).</summary>
    Public Function ObtenerMarbeteParaConteo(inventarioFisicoId As Long, numeroMarbete As Integer) As DataTable
        ' No status filter, so ANULADO tags are returned too. Status is one of the columns the
        ' caller receives.
        Return Tabla(SqlMarbete & "WHERE m.inventario_fisico_id=@i AND m.numero_marbete::int=@n",
                     Sub(c)
                         c.Parameters.AddWithValue("@i", inventarioFisicoId) : c.Parameters.AddWithValue("@n", numeroMarbete)
                     End Sub)
    End Function

    ''' <summary>El marbete del articulo con esa clave o codigo de barras.</summary>
    Public Function ObtenerMarbetePorCodigo(inventarioFisicoId As Long, codigo As String) As DataTable
        ' The code is trimmed and matched against either the article code or its barcode. Annulled
        ' tags are excluded.
        If String.IsNullOrWhiteSpace(codigo) Then Throw New ArgumentException("Falta la clave del articulo.")
        Return Tabla(SqlMarbete & "WHERE m.inventario_fisico_id=@i AND m.estatus<>'ANULADO' AND (a.codigo::text=@c OR a.codigo_barras::text=@c) ORDER BY m.numero_marbete::int",
                     Sub(c)
                         c.Parameters.AddWithValue("@i", inventarioFisicoId) : c.Parameters.AddWithValue("@c", codigo.Trim())
                     End Sub)
    End Function

    ''' <summary>Marbetes para imprimir etiquetas: un rango de numeros (0 = sin limite), solo los
    ''' pendientes o solo los que hay que recontar.</summary>
    Public Function ObtenerMarbetesParaEtiquetas(inventarioFisicoId As Long, desde As Integer, hasta As Integer, soloPendientes As Boolean, soloRecuento As Boolean) As DataTable
        ' Zero for desde or hasta removes that bound. Passing both soloPendientes and soloRecuento
        ' as true returns no rows, since no status is PENDIENTE and also CONTADO or DISCREPANCIA.
        Return Tabla(SqlMarbete & "WHERE m.inventario_fisico_id=@i AND m.estatus<>'ANULADO' AND (@d=0 OR m.numero_marbete::int>=@d) AND (@h=0 OR m.numero_marbete::int<=@h) " &
                     "AND (NOT @p OR m.estatus='PENDIENTE') AND (NOT @r OR m.estatus IN ('CONTADO','DISCREPANCIA')) ORDER BY m.numero_marbete::int",
                     Sub(c)
                         c.Parameters.AddWithValue("@i", inventarioFisicoId) : c.Parameters.AddWithValue("@d", desde)
                         c.Parameters.AddWithValue("@h", hasta) : c.Parameters.AddWithValue("@p", soloPendientes)
                         c.Parameters.AddWithValue("@r", soloRecuento)
                     End Sub)
    End Function

    ''' <summary>Lo que falta recontar: contados una vez y en discrepancia.</summary>
    Public Function ObtenerParaRecuento(inventarioFisicoId As Long) As DataTable
        ' Reuses the label query with no range and only CONTADO or DISCREPANCIA tags.
        Return ObtenerMarbetesParaEtiquetas(inventarioFisicoId, 0, 0, False, True)
    End Function

    Public Function ObtenerMarbetes(inventarioFisicoId As Long) As DataTable
        ' Full view including theoretical stock, final quantity and resolution reason. Unlike the
        ' blind queries, ANULADO tags are listed too.
        Return Tabla("SELECT m.id, m.numero_marbete::int numero_marbete, m.articulo_id, a.codigo::text codigo, a.descripcion::text descripcion, " &
                     "COALESCE(m.ubicacion,'') ubicacion, m.existencia_teorica, m.cantidad_contada, m.cantidad_final, m.estatus, COALESCE(m.motivo_resolucion,'') motivo_resolucion " &
                     "FROM inv_inventarios_fisicos_marbetes m INNER JOIN cat_articulos a ON a.id=m.articulo_id WHERE m.inventario_fisico_id=@i ORDER BY m.numero_marbete::int",
                     Sub(c) c.Parameters.AddWithValue("@i", inventarioFisicoId))
    End Function

    Public Function ObtenerDiscrepancias(inventarioFisicoId As Long) As DataTable
        ' veces is the number of distinct counts taken, and conteos shows their totals in order,
        ' for example "10 / 12 / 11".
        Return Tabla("SELECT m.id, m.numero_marbete::int numero_marbete, a.codigo::text codigo, a.descripcion::text descripcion, m.existencia_teorica, m.cantidad_contada, " &
                     "COALESCE((SELECT string_agg(t.total::text, ' / ' ORDER BY t.numero_conteo) FROM (SELECT numero_conteo, SUM(cantidad) total FROM inv_marbetes_conteos WHERE marbete_id=m.id GROUP BY numero_conteo) t),'') conteos, " &
                     "(SELECT COUNT(DISTINCT numero_conteo) FROM inv_marbetes_conteos WHERE marbete_id=m.id) veces " &
                     "FROM inv_inventarios_fisicos_marbetes m INNER JOIN cat_articulos a ON a.id=m.articulo_id WHERE m.inventario_fisico_id=@i AND m.estatus='DISCREPANCIA' ORDER BY m.numero_marbete::int",
                     Sub(c) c.Parameters.AddWithValue("@i", inventarioFisicoId))
    End Function

    Public Function ObtenerConteosMarbete(marbeteId As Long) As DataTable
        ' One row per partida, ordered by count and then partida. The counter and capturing user
        ' come as separate columns, empty when there is no match.
        Return Tabla("SELECT c.id, c.numero_conteo, c.partida, COALESCE(c.ubicacion,'') ubicacion, c.cantidad, COALESCE(ct.nombre,'') contador, COALESCE(us.nombre,'') capturo, c.fecha, " &
                     "COALESCE(c.observaciones,'') observaciones, COALESCE(c.capturado_en_peso,false) capturado_en_peso FROM inv_marbetes_conteos c " &
                     "LEFT JOIN inv_contadores ct ON ct.id=c.contador_id LEFT JOIN sis_usuarios us ON us.id=c.usuario_captura_id WHERE c.marbete_id=@m ORDER BY c.numero_conteo, c.partida",
                     Sub(c) c.Parameters.AddWithValue("@m", marbeteId))
    End Function

    Public Function BuscarMarbetePorNumero(inventarioFisicoId As Long, numeroMarbete As Integer) As MarbeteDTO
        ' The number is compared after casting numero_marbete to int, the same way as the other
        ' lookups.
        Return LeerMarbete("m.inventario_fisico_id=@i AND m.numero_marbete::int=@n", Sub(c)
                                                                                       c.Parameters.AddWithValue("@i", inventarioFisicoId) : c.Parameters.AddWithValue("@n", numeroMarbete)
                                                                                   End Sub)
    End Function

    Public Function ObtenerMarbetePorId(marbeteId As Long) As MarbeteDTO
        Return LeerMarbete("m.id=@m", Sub(c) c.Parameters.AddWithValue("@m", marbeteId))
    End Function

    ''' <summary>
    ''' condicion is concatenated into the WHERE clause, so callers pass only fixed text with
    ''' parameter placeholders. Only the first row is read, and Nothing means no match. The LEFT
    ''' JOIN turns a missing article into empty code and description, and a null count into a null
    ''' CantidadContada.
    ''' </summary>
    Private Function LeerMarbete(condicion As String, parametros As Action(Of NpgsqlCommand)) As MarbeteDTO
        Dim dt = Tabla("SELECT m.id, m.numero_marbete::int, m.articulo_id, COALESCE(a.codigo::text,''), COALESCE(a.descripcion::text,''), m.existencia_teorica, m.cantidad_contada, m.estatus " &
                       "FROM inv_inventarios_fisicos_marbetes m LEFT JOIN cat_articulos a ON a.id=m.articulo_id WHERE " & condicion, parametros)
        If dt.Rows.Count = 0 Then Return Nothing
        Dim r = dt.Rows(0)
        Return New MarbeteDTO With {.Id = Convert.ToInt64(r(0)), .NumeroMarbete = Convert.ToInt32(r(1)),
            .ArticuloId = If(IsDBNull(r(2)), CType(Nothing, Integer?), Convert.ToInt32(r(2))), .CodigoArticulo = CStr(r(3)), .DescripcionArticulo = CStr(r(4)),
            .ExistenciaTeorica = Convert.ToDecimal(r(5)), .CantidadContada = If(IsDBNull(r(6)), CType(Nothing, Decimal?), Convert.ToDecimal(r(6))), .Estatus = CStr(r(7))}
    End Function

    ' ===================== Conteos levantados =====================

    Private Const SqlInventarios As String =
        "SELECT f.id, f.almacen_id, al.nombre almacen, COALESCE(s.nombre,'') sucursal, f.tipo, COALESCE(f.politica,'') politica, COALESCE(f.conteos_requeridos,2) conteos_requeridos, " &
        "COALESCE(f.filtro_descripcion,'') filtro_descripcion, f.fecha_inicio, f.fecha_cierre, f.estatus, COALESCE(f.bloquea_movimientos,false) bloquea_movimientos, " &
        "CASE WHEN f.bloquea_movimientos THEN 'Apartada' ELSE 'Sin apartar' END mercancia, " &
        "(SELECT COUNT(*) FROM inv_inventarios_fisicos_marbetes m WHERE m.inventario_fisico_id=f.id AND m.estatus<>'ANULADO') marbetes, " &
        "(SELECT COUNT(*) FROM inv_inventarios_fisicos_marbetes m WHERE m.inventario_fisico_id=f.id AND m.estatus='PENDIENTE') sin_contar, " &
        "(SELECT COUNT(*) FROM inv_inventarios_fisicos_marbetes m WHERE m.inventario_fisico_id=f.id AND m.estatus='CONTADO') por_recontar, " &
        "(SELECT COUNT(*) FROM inv_inventarios_fisicos_marbetes m WHERE m.inventario_fisico_id=f.id AND m.estatus='RECONCILIADO') listos " &
        "FROM inv_inventarios_fisicos f INNER JOIN cat_almacenes al ON al.id=f.almacen_id LEFT JOIN sis_sucursales s ON s.id=f.sucursal_id "

    Public Function ObtenerInventariosAbiertos() As DataTable
        ' The company filter goes on the branch's empty_id with the extra True argument. Sesion
        ' decides what that argument means.
        Return Tabla(SqlInventarios & "WHERE f.estatus='ABIERTO'" & Sesion.FragmentoFiltroEmpresa("s.empresa_id", True) & " ORDER BY f.fecha_inicio DESC")
    End Function

    Public Function ObtenerInventariosFisicos(almacenId As Integer?) As DataTable
        ' @a is bound as a typed Integer so a null warehouse still works with @a::int IS NULL and
        ' returns counts for every warehouse.
        Return Tabla(SqlInventarios & "WHERE (@a::int IS NULL OR f.almacen_id=@a)" & Sesion.FragmentoFiltroEmpresa("s.empresa_id", True) & " ORDER BY f.fecha_inicio DESC",
                     Sub(c) c.Parameters.Add("@a", NpgsqlTypes.NpgsqlDbType.Integer).Value = Nulo(almacenId))
    End Function

    Public Function ObtenerProductividadContadores(inventarioFisicoId As Long) As DataTable
        ' Groups by counter code and display name (GROUP BY 1, 2). minutos is the rounded span
        ' from a counter's first to last capture, not time actually worked. en_discrepancia counts
        ' distinct tags that are in DISCREPANCIA now, not at the time of counting.
        Return Tabla("SELECT COALESCE(ct.codigo,'') codigo, COALESCE(ct.nombre, us.nombre, '(sin contador)') contador, COUNT(DISTINCT c.marbete_id) marbetes_contados, COUNT(*) capturas, MIN(c.fecha) primero, MAX(c.fecha) ultimo, " &
                     "ROUND(EXTRACT(EPOCH FROM MAX(c.fecha) - MIN(c.fecha)) / 60) minutos, COUNT(DISTINCT c.marbete_id) FILTER (WHERE m.estatus='DISCREPANCIA') en_discrepancia " &
                     "FROM inv_marbetes_conteos c INNER JOIN inv_inventarios_fisicos_marbetes m ON m.id=c.marbete_id " &
                     "LEFT JOIN inv_contadores ct ON ct.id=c.contador_id LEFT JOIN sis_usuarios us ON us.id=c.usuario_captura_id " &
                     "WHERE m.inventario_fisico_id=@i GROUP BY 1, 2 ORDER BY marbetes_contados DESC",
                     Sub(c) c.Parameters.AddWithValue("@i", inventarioFisicoId))
    End Function

    ''' <summary>
    ''' Cierra el conteo: exige todos los marbetes reconciliados, ajusta el inventario por la
    ''' diferencia de cada uno contra su teorica y regresa los ids de los movimientos.
    ''' </summary>
    Public Function CerrarInventarioFisico(inventarioFisicoId As Long, usuarioId As Integer) As List(Of Long)
        Dim movimientos As New List(Of Long)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                ' Locks the header first, so no count or resolution can slip in between the
                ' pending check and the adjustments.
                Dim almacenId = AlmacenAbierto(cn, tx, inventarioFisicoId)
                Dim pendientes As Long
                ' Every tag that is not ANULADO must be RECONCILIADO. A single PENDIENTE, CONTADO
                ' or DISCREPANCIA tag stops the close before anything is written.
                Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM inv_inventarios_fisicos_marbetes WHERE inventario_fisico_id=@i AND estatus NOT IN ('RECONCILIADO','ANULADO')", cn, tx)
                    cmd.Parameters.AddWithValue("@i", inventarioFisicoId)
                    pendientes = Convert.ToInt64(cmd.ExecuteScalar())
                End Using
                If pendientes > 0 Then Throw New InvalidOperationException(pendientes & " marbete(s) aun no estan reconciliados: cuentalos o resuelvelos antes de cerrar.")
                Dim ajustes As New List(Of (ArticuloId As Integer, Diferencia As Decimal, Costo As Decimal, Numero As String))
                ' The difference is the final quantity (or the last count when final is null)
                ' minus the theoretical stock. Tags with no difference are left out, so they
                ' create no movement. Cost is the article's current average cost, or 0.
                Using cmd As New NpgsqlCommand("SELECT m.articulo_id, COALESCE(m.cantidad_final, m.cantidad_contada) - m.existencia_teorica, COALESCE(a.costo_promedio,0), m.numero_marbete::text " &
                                               "FROM inv_inventarios_fisicos_marbetes m INNER JOIN cat_articulos a ON a.id=m.articulo_id " &
                                               "WHERE m.inventario_fisico_id=@i AND m.estatus='RECONCILIADO' AND COALESCE(m.cantidad_final, m.cantidad_contada) <> m.existencia_teorica ORDER BY m.numero_marbete::int", cn, tx)
                    cmd.Parameters.AddWithValue("@i", inventarioFisicoId)
                    Using dr = cmd.ExecuteReader()
                        While dr.Read() : ajustes.Add((dr.GetInt32(0), dr.GetDecimal(1), dr.GetDecimal(2), dr.GetString(3))) : End While
                    End Using
                End Using
                For Each a In ajustes
                    Dim concepto = "Inventario fisico #" & inventarioFisicoId & " marbete " & a.Numero
                    ' A positive difference becomes an entry at average cost, and a negative one
                    ' becomes an exit for its absolute value. For example, theoretical 10 and
                    ' final 7 give −3, so an exit of 3, while final 12 gives an entry of 2. Both
                    ' calls get the open connection and transaction, so a failure on any tag rolls
                    ' back every movement and the close.
                    If a.Diferencia > 0D Then
                        movimientos.Add(InventarioPos.RegistrarEntrada(cn, tx, a.ArticuloId, almacenId, a.Diferencia, a.Costo, "ENTRADA_INVENTARIO_FISICO", Nothing, Nothing, concepto, usuarioId, Nothing, Nothing, True))
                    Else
                        movimientos.Add(InventarioPos.RegistrarSalida(cn, tx, a.ArticuloId, almacenId, -a.Diferencia, "SALIDA_INVENTARIO_FISICO", Nothing, Nothing, concepto, usuarioId, Nothing, Nothing, True, Nothing, True))
                    End If
                Next
                ' The status changes to CERRADO only after every adjustment has succeeded in the
                ' same transaction.
                Using cmd As New NpgsqlCommand("UPDATE inv_inventarios_fisicos SET estatus='CERRADO', fecha_cierre=NOW(), usuario_cierre_id=@u WHERE id=@i", cn, tx)
                    cmd.Parameters.AddWithValue("@u", usuarioId) : cmd.Parameters.AddWithValue("@i", inventarioFisicoId)
                    cmd.ExecuteNonQuery()
                End Using
                tx.Commit()
            End Using
        End Using
        ' Logged after the commit and outside the transaction. The text reports how many movements
        ' were created.
        Bitacora.RegistrarBitacora("INVENTARIO_FISICO_CERRAR", "inv_inventarios_fisicos", inventarioFisicoId, movimientos.Count & " ajuste(s)")
        Return movimientos
    End Function

    ' ===================== Contadores =====================

    Private Sub AsegurarAlmacenesContador(cn As NpgsqlConnection)
        ' Creates the counter-to-warehouse link table on first use. Every method that reads or
        ' writes it calls this first.
        Using cmd As New NpgsqlCommand("CREATE TABLE IF NOT EXISTS inv_contadores_almacenes (contador_id integer NOT NULL, almacen_id integer NOT NULL, PRIMARY KEY (contador_id, almacen_id))", cn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function ObtenerContadores(soloActivos As Boolean, almacenId As Integer?) As DataTable
        ' The table check uses its own short connection because Tabla opens a separate one for the
        ' query.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            AsegurarAlmacenesContador(cn)
        End Using
        ' With soloActivos, a counter must be active and have no end date, or an end date of today
        ' or later. A counter with no warehouse links is available in every warehouse. One with
        ' links shows only for those warehouses. A null warehouse skips that filter.
        Return Tabla("SELECT c.id, COALESCE(c.codigo,'') codigo, COALESCE(c.nombre,'') nombre, COALESCE(c.telefono,'') telefono, COALESCE(c.identificacion,'') identificacion, " &
                     "COALESCE(c.observaciones,'') observaciones, c.activo, c.usuario_id, COALESCE(c.es_temporal,false) es_temporal, c.vigencia_desde, c.vigencia_hasta " &
                     "FROM inv_contadores c WHERE (NOT @s OR (c.activo AND (c.vigencia_hasta IS NULL OR c.vigencia_hasta >= CURRENT_DATE))) " &
                     "AND (@a::int IS NULL OR NOT EXISTS (SELECT 1 FROM inv_contadores_almacenes x WHERE x.contador_id=c.id) " &
                     "     OR EXISTS (SELECT 1 FROM inv_contadores_almacenes x WHERE x.contador_id=c.id AND x.almacen_id=@a)) ORDER BY c.nombre",
                     Sub(c)
                         c.Parameters.AddWithValue("@s", soloActivos)
                         c.Parameters.Add("@a", NpgsqlTypes.NpgsqlDbType.Integer).Value = Nulo(almacenId)
                     End Sub)
    End Function

    ''' <summary>Los almacenes donde cuenta un contador (vacio: todos).</summary>
    Public Function ObtenerAlmacenesContador(contadorId As Integer) As List(Of Integer)
        ' An empty list means the counter has no links, which ObtenerContadores treats as
        ' available in every warehouse.
        Dim ids As New List(Of Integer)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            AsegurarAlmacenesContador(cn)
            Using cmd As New NpgsqlCommand("SELECT almacen_id FROM inv_contadores_almacenes WHERE contador_id=@c ORDER BY almacen_id", cn)
                cmd.Parameters.AddWithValue("@c", contadorId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read() : ids.Add(dr.GetInt32(0)) : End While
                End Using
            End Using
        End Using
        Return ids
    End Function

    Public Function GuardarContador(id As Integer, codigo As String, nombre As String, telefono As String, identificacion As String, observaciones As String,
                                    activo As Boolean, usuarioId As Integer?, esTemporal As Boolean, vigenciaDesde As Date?, vigenciaHasta As Date?,
                                    almacenIds As List(Of Integer)) As Integer
        If String.IsNullOrWhiteSpace(nombre) Then Throw New InvalidOperationException("Captura el nombre del contador.")
        ' A temporary counter must have an end date. A start date stays optional.
        If esTemporal AndAlso Not vigenciaHasta.HasValue Then Throw New InvalidOperationException("Un contador eventual necesita su vigencia.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            AsegurarAlmacenesContador(cn)
            Using tx = cn.BeginTransaction()
                ' id = 0 inserts and any other id updates. @id is bound in both cases. An update
                ' of an id that does not exist returns no row and raises "Contador no encontrado",
                ' which rolls back.
                Using cmd As New NpgsqlCommand(If(id = 0,
                    "INSERT INTO inv_contadores (codigo, nombre, telefono, identificacion, observaciones, activo, usuario_id, es_temporal, vigencia_desde, vigencia_hasta) VALUES (@c,@n,@t,@i,@o,@a,@u,@e,@vd,@vh) RETURNING id",
                    "UPDATE inv_contadores SET codigo=@c, nombre=@n, telefono=@t, identificacion=@i, observaciones=@o, activo=@a, usuario_id=@u, es_temporal=@e, vigencia_desde=@vd, vigencia_hasta=@vh WHERE id=@id RETURNING id"), cn, tx)
                    cmd.Parameters.AddWithValue("@id", id)
                    ' A blank code falls back to the trimmed name in upper case.
                    cmd.Parameters.AddWithValue("@c", If(String.IsNullOrWhiteSpace(codigo), nombre.Trim().ToUpperInvariant(), codigo.Trim()))
                    cmd.Parameters.AddWithValue("@n", nombre.Trim()) : cmd.Parameters.AddWithValue("@t", If(telefono, ""))
                    cmd.Parameters.AddWithValue("@i", If(identificacion, "")) : cmd.Parameters.AddWithValue("@o", If(observaciones, ""))
                    cmd.Parameters.AddWithValue("@a", activo) : cmd.Parameters.AddWithValue("@u", Nulo(usuarioId))
                    cmd.Parameters.AddWithValue("@e", esTemporal)
                    cmd.Parameters.Add("@vd", NpgsqlTypes.NpgsqlDbType.Date).Value = Nulo(vigenciaDesde)
                    cmd.Parameters.Add("@vh", NpgsqlTypes.NpgsqlDbType.Date).Value = Nulo(vigenciaHasta)
                    Dim v = cmd.ExecuteScalar()
                    If v Is Nothing Then Throw New InvalidOperationException("Contador no encontrado.")
                    id = Convert.ToInt32(v)
                End Using
                ' Replaces the whole warehouse set in the same transaction. ON CONFLICT DO NOTHING
                ' absorbs repeated ids in the list. A null or empty list leaves no links, which
                ' makes the counter available everywhere.
                Using cmd As New NpgsqlCommand("DELETE FROM inv_contadores_almacenes WHERE contador_id=@c; " &
                                               "INSERT INTO inv_contadores_almacenes (contador_id, almacen_id) SELECT @c, UNNEST(@a) ON CONFLICT DO NOTHING", cn, tx)
                    cmd.Parameters.AddWithValue("@c", id)
                    cmd.Parameters.AddWithValue("@a", If(almacenIds, New List(Of Integer)).ToArray())
                    cmd.ExecuteNonQuery()
                End Using
                tx.Commit()
            End Using
        End Using
        Return id
    End Function

    ''' <summary>Da de alta como contador a un usuario del sistema (o regresa el que ya tiene).</summary>
    Public Function AltaContadorDesdeUsuario(usuarioId As Integer) As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Reuses the oldest counter already linked to the user, so repeated calls do not
            ' create duplicates.
            Using cmd As New NpgsqlCommand("SELECT id FROM inv_contadores WHERE usuario_id=@u ORDER BY id LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                Dim ya = cmd.ExecuteScalar()
                If ya IsNot Nothing Then Return Convert.ToInt32(ya)
            End Using
            ' The user's login becomes the counter code and its name the counter name. A missing
            ' user inserts nothing and raises an error.
            Using cmd As New NpgsqlCommand("INSERT INTO inv_contadores (codigo, nombre, activo, usuario_id, es_temporal) SELECT usuario::text, nombre, true, id, false FROM sis_usuarios WHERE id=@u RETURNING id", cn)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                Dim v = cmd.ExecuteScalar()
                If v Is Nothing Then Throw New InvalidOperationException("Usuario no encontrado.")
                Return Convert.ToInt32(v)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Un ayudante eventual: un usuario con el perfil CONTEO (solo captura conteos) en los
    ''' almacenes dados, y su contador con la misma vigencia.
    ''' </summary>
    Public Function AltaAyudanteConteo(nombre As String, usuario As String, password As String, vigenciaHasta As Date, almacenIds As List(Of Integer), usuarioAltaId As Integer) As Integer
        If String.IsNullOrWhiteSpace(nombre) OrElse String.IsNullOrWhiteSpace(usuario) Then Throw New InvalidOperationException("Captura el nombre y el usuario del ayudante.")
        ' Only the date part is compared, so a validity ending today is still accepted.
        If vigenciaHasta.Date < Date.Today Then Throw New InvalidOperationException("La vigencia del ayudante ya paso.")
        Dim perfilId As Integer?
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The CONTEO profile must exist and be active before anything is created.
            Using cmd As New NpgsqlCommand("SELECT id FROM sis_perfiles WHERE codigo='CONTEO' AND activo LIMIT 1", cn)
                Dim v = cmd.ExecuteScalar()
                If v Is Nothing Then Throw New InvalidOperationException("Falta el perfil CONTEO (ayudante de conteo).")
                perfilId = Convert.ToInt32(v)
            End Using
        End Using
        ' Each warehouse given becomes an assigned access on the new user. The same ids become the
        ' counter's warehouse links below.
        Dim almacenes = If(almacenIds, New List(Of Integer)).Select(Function(a) New AlmacenAccesoDTO With {.AlmacenId = a, .Asignada = True}).ToList()
        ' The result from UsuariosPos is stored as the counter's usuario_id, which ties the
        ' counter to the new login.
        Dim nuevoUsuario = UsuariosPos.GuardarUsuario(New UsuarioGuardarDTO With {.Nombre = nombre.Trim(), .Usuario = usuario.Trim(), .Password = password,
                                                                                  .Activo = True, .PerfilId = perfilId, .Almacenes = almacenes})
        ' The counter code is the login and it is marked temporary, valid from today through
        ' vigenciaHasta. This satisfies GuardarContador's rule that a temporary counter needs an
        ' end date.
        Dim id = GuardarContador(0, usuario.Trim(), nombre.Trim(), "", "", "Ayudante de conteo", True, nuevoUsuario, True, Date.Today, vigenciaHasta.Date, almacenIds)
        Bitacora.RegistrarBitacora("AYUDANTE_CONTEO_ALTA", "inv_contadores", id, usuario & " vigente hasta " & vigenciaHasta.ToString("yyyy-MM-dd") & " (alta por usuario " & usuarioAltaId & ")")
        Return id
    End Function

    ''' <summary>Da de baja al ayudante: su contador y su usuario quedan inactivos.</summary>
    Public Sub BajaAyudanteConteo(contadorId As Integer, usuarioId As Integer)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Applies only to temporary counters. The end date becomes the earlier of the stored
            ' date and today, so a future end date is cut to today and an earlier one is kept.
            Using cmd As New NpgsqlCommand("UPDATE inv_contadores SET activo=false, vigencia_hasta=LEAST(COALESCE(vigencia_hasta, CURRENT_DATE), CURRENT_DATE) WHERE id=@c AND es_temporal RETURNING usuario_id", cn)
                cmd.Parameters.AddWithValue("@c", contadorId)
                Dim u = cmd.ExecuteScalar()
                ' Nothing means no temporary counter has that id. DBNull means the counter has no
                ' linked user, so only the counter is deactivated.
                If u Is Nothing Then Throw New InvalidOperationException("Ese contador no es un ayudante eventual.")
                If Not IsDBNull(u) Then
                    Using upd As New NpgsqlCommand("UPDATE sis_usuarios SET activo=false WHERE id=@u", cn)
                        upd.Parameters.AddWithValue("@u", Convert.ToInt32(u))
                        upd.ExecuteNonQuery()
                    End Using
                End If
            End Using
        End Using
        Bitacora.RegistrarBitacora("AYUDANTE_CONTEO_BAJA", "inv_contadores", contadorId, "Baja por usuario " & usuarioId)
    End Sub

    ' ===================== Conteo ciclico =====================

    ''' <summary>Articulos con mas salidas de venta en los ultimos dias (al menos el minimo) que aun
    ''' no estan clasificados como de alta rotacion.</summary>
    Public Function SugerirAltaRotacion(almacenId As Integer, dias As Integer, minimo As Integer) As DataTable
        ' Counts sale exits (tipo_movimiento starting with SALIDA_VENTA) per article in the
        ' warehouse within the window. Articles with no classification are treated as NORMAL, and
        ' those already ALTA_ROTACION are left out.
        Return Tabla("SELECT a.id articulo_id, a.codigo::text codigo, a.descripcion::text descripcion, COALESCE(a.clasificacion_inventario,'NORMAL') clasificacion, COUNT(*) movimientos " &
                     "FROM inv_movimientos_inventario mv INNER JOIN cat_articulos a ON a.id=mv.articulo_id " &
                     "WHERE mv.almacen_id=@a AND mv.naturaleza='SALIDA' AND mv.tipo_movimiento LIKE 'SALIDA_VENTA%' AND mv.fecha >= NOW() - make_interval(days => @d) " &
                     "AND a.activo AND COALESCE(a.clasificacion_inventario,'NORMAL') <> 'ALTA_ROTACION' " &
                     "GROUP BY a.id, a.codigo, a.descripcion, a.clasificacion_inventario HAVING COUNT(*) >= @m ORDER BY movimientos DESC",
                     Sub(c)
                         ' Days and minimum are clamped to at least 1, so zero or negative input
                         ' still gives a one-day window and a minimum of one movement.
                         c.Parameters.AddWithValue("@a", almacenId) : c.Parameters.AddWithValue("@d", Math.Max(1, dias))
                         c.Parameters.AddWithValue("@m", Math.Max(1, minimo))
                     End Sub)
    End Function

    ''' <summary>Pone la clasificacion de inventario a los articulos; regresa cuantos cambiaron.</summary>
    Public Function ClasificarArticulos(articuloIds As List(Of Integer), clasificacion As String, usuarioId As Integer) As Integer
        If articuloIds Is Nothing OrElse articuloIds.Count = 0 Then Throw New InvalidOperationException("No hay articulos que clasificar.")
        If String.IsNullOrWhiteSpace(clasificacion) Then Throw New InvalidOperationException("Falta la clasificacion.")
        Dim n As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The classification is stored trimmed and in upper case. The return value is the
            ' number of rows updated, so ids that do not exist are not counted.
            Using cmd As New NpgsqlCommand("UPDATE cat_articulos SET clasificacion_inventario=@c WHERE id = ANY(@ids)", cn)
                cmd.Parameters.AddWithValue("@c", clasificacion.Trim().ToUpperInvariant())
                cmd.Parameters.AddWithValue("@ids", articuloIds.ToArray())
                n = cmd.ExecuteNonQuery()
            End Using
        End Using
        ' The log uses record id 0 because the change covers many articles.
        Bitacora.RegistrarBitacora("CLASIFICAR_ARTICULOS", "cat_articulos", 0, n & " articulo(s) a " & clasificacion & " por usuario " & usuarioId)
        Return n
    End Function

    Private Sub AsegurarCiclos(cn As NpgsqlConnection)
        ' Creates the cycle table on first use. Its defaults are a one-month frequency, day 1 and
        ' active.
        Using cmd As New NpgsqlCommand("CREATE TABLE IF NOT EXISTS inv_ciclos_conteo (id serial PRIMARY KEY, almacen_id integer NOT NULL, linea_id integer, " &
                                       "clasificacion varchar(20), frecuencia_meses integer NOT NULL DEFAULT 1, dia_del_mes integer NOT NULL DEFAULT 1, " &
                                       "activo boolean NOT NULL DEFAULT true, ultima_ejecucion timestamp, ultimo_inventario_id bigint)", cn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function ObtenerCiclosConteo(almacenId As Integer?) As DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            AsegurarCiclos(cn)
        End Using
        ' Toca cuando nunca se ha contado o ya llego su fecha: el dia del mes que sigue a la
        ' frecuencia desde el mes del ultimo conteo.
        Return Tabla("SELECT x.*, CASE WHEN x.ultima_fecha IS NULL OR x.proxima <= CURRENT_DATE THEN 'SI' ELSE 'NO' END toca FROM (" &
                     "SELECT c.id, c.almacen_id, al.nombre almacen, c.linea_id, COALESCE(l.descripcion,'') familia, COALESCE(c.clasificacion,'') clasificacion, " &
                     "c.frecuencia_meses, c.dia_del_mes, c.activo, c.ultima_ejecucion::date ultima_fecha, " &
                     "CASE WHEN c.ultima_ejecucion IS NULL THEN '' ELSE (CURRENT_DATE - c.ultima_ejecucion::date) || ' dia(s)' END desde_el_ultimo, c.ultimo_inventario_id, " &
                     "(date_trunc('month', c.ultima_ejecucion) + make_interval(months => c.frecuencia_meses, days => c.dia_del_mes - 1))::date proxima " &
                     "FROM inv_ciclos_conteo c INNER JOIN cat_almacenes al ON al.id=c.almacen_id LEFT JOIN cat_lineas_articulo l ON l.id=c.linea_id " &
                     "WHERE (@a::int IS NULL OR c.almacen_id=@a)) x ORDER BY x.almacen, x.id",
                     Sub(c) c.Parameters.Add("@a", NpgsqlTypes.NpgsqlDbType.Integer).Value = Nulo(almacenId))
    End Function

    Public Function GuardarCicloConteo(id As Integer, almacenId As Integer, lineaId As Integer?, clasificacion As String, frecuenciaMeses As Integer, diaDelMes As Integer, activo As Boolean) As Integer
        ' A cycle needs a family or a classification, which gives EjecutarCicloConteo the filter a
        ' partial count requires.
        If Not lineaId.HasValue AndAlso String.IsNullOrWhiteSpace(clasificacion) Then Throw New InvalidOperationException("El ciclo necesita una familia o una clasificacion.")
        If frecuenciaMeses < 1 Then Throw New InvalidOperationException("La frecuencia es de al menos un mes.")
        ' The day is limited to 1–28, which every month has, so proxima never rolls into the next
        ' month.
        If diaDelMes < 1 OrElse diaDelMes > 28 Then Throw New InvalidOperationException("El dia del mes va del 1 al 28.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            AsegurarCiclos(cn)
            Using cmd As New NpgsqlCommand(If(id = 0,
                "INSERT INTO inv_ciclos_conteo (almacen_id, linea_id, clasificacion, frecuencia_meses, dia_del_mes, activo) VALUES (@a,@l,@c,@f,@d,@ac) RETURNING id",
                "UPDATE inv_ciclos_conteo SET almacen_id=@a, linea_id=@l, clasificacion=@c, frecuencia_meses=@f, dia_del_mes=@d, activo=@ac WHERE id=@id RETURNING id"), cn)
                cmd.Parameters.AddWithValue("@id", id) : cmd.Parameters.AddWithValue("@a", almacenId)
                cmd.Parameters.Add("@l", NpgsqlTypes.NpgsqlDbType.Integer).Value = Nulo(lineaId)
                ' A blank classification is stored as NULL. Otherwise it is trimmed and
                ' uppercased, the same way ClasificarArticulos stores it on articles.
                cmd.Parameters.AddWithValue("@c", If(String.IsNullOrWhiteSpace(clasificacion), CType(DBNull.Value, Object), clasificacion.Trim().ToUpperInvariant()))
                cmd.Parameters.AddWithValue("@f", frecuenciaMeses) : cmd.Parameters.AddWithValue("@d", diaDelMes)
                cmd.Parameters.AddWithValue("@ac", activo)
                ' An update of an id that does not exist returns no row and raises "Ciclo no
                ' encontrado".
                Dim v = cmd.ExecuteScalar()
                If v Is Nothing Then Throw New InvalidOperationException("Ciclo no encontrado.")
                Return Convert.ToInt32(v)
            End Using
        End Using
    End Function

    ''' <summary>Levanta el conteo parcial de un ciclo (su familia o clasificacion) y lo anota.</summary>
    Public Function EjecutarCicloConteo(cicloId As Integer, sucursalId As Integer, usuarioId As Integer) As Long
        Dim almacenId As Integer, lineaId As Integer?, clasificacion As String
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            AsegurarCiclos(cn)
            ' Inactive cycles are treated as not found and cannot be run. A null classification is
            ' read back as an empty string.
            Using cmd As New NpgsqlCommand("SELECT almacen_id, linea_id, COALESCE(clasificacion,'') FROM inv_ciclos_conteo WHERE id=@c AND activo", cn)
                cmd.Parameters.AddWithValue("@c", cicloId)
                Using dr = cmd.ExecuteReader()
                    If Not dr.Read() Then Throw New InvalidOperationException("Ciclo no encontrado o inactivo.")
                    almacenId = dr.GetInt32(0) : lineaId = If(dr.IsDBNull(1), CType(Nothing, Integer?), dr.GetInt32(1)) : clasificacion = dr.GetString(2)
                End Using
            End Using
        End Using
        ' Starts a CICLICO count with 2 required counts, CONTEOS_COINCIDEN, no article list and no
        ' movement blocking. It fails like any start, for example when an open TOTAL exists in
        ' that warehouse or no active article matches.
        Dim id = IniciarInventarioFisico(almacenId, sucursalId, usuarioId, "Conteo ciclico #" & cicloId, "CICLICO", 2,
                                         If(lineaId.HasValue, New List(Of Integer) From {lineaId.Value}, Nothing),
                                         If(clasificacion = "", Nothing, New List(Of String) From {clasificacion}),
                                         PoliticaConteosCoinciden, Nothing, False)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The cycle is stamped only after the count was created and committed, so a failed
            ' start leaves its last run and next due date unchanged.
            Using cmd As New NpgsqlCommand("UPDATE inv_ciclos_conteo SET ultima_ejecucion=NOW(), ultimo_inventario_id=@i WHERE id=@c", cn)
                cmd.Parameters.AddWithValue("@i", id) : cmd.Parameters.AddWithValue("@c", cicloId)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Return id
    End Function

End Module
