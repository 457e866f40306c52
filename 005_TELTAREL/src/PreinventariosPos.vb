' Records a stock-taking walk through one warehouse: a header in inv_preinventarios whose estatus
' moves from ABIERTO to CERRADO, APLICADO or CANCELADO, plus scanned rows in
' inv_preinventarios_renglones. Adding and deleting rows are allowed only while the header is
' ABIERTO, and the header is checked again on each call. ObtenerDiagnostico sums the rows per
' article and compares them with cat_existencias_articulo for the walk's warehouse.
' GenerarInventarioDesdePreinventario uses that same result to choose the articles of a new
' physical count, marks the walk APLICADO, and copies the captured locations onto the count's
' marbetes. Every public method opens its own connection from Conexion.
Imports Npgsql

''' <summary>
''' El preinventario: un recorrido por un almacen para contar lo que hay, renglon
''' por renglon, leyendo codigos de barras. NO mueve existencias ni afecta nada
''' contable: es solo la foto inicial que se compara contra el sistema.
''' De un preinventario se puede generar un inventario fisico general con los
''' articulos leidos (o solo con los que difirieron del sistema).
''' </summary>
Public Module PreinventariosPos

    ''' <summary>Abre un preinventario de un almacen. Regresa su id.</summary>
    Public Function IniciarPreinventario(almacenId As Integer, sucursalId As Integer,
                                         usuarioId As Integer, observaciones As String) As Long
        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            Using cmd As New NpgsqlCommand(
                "INSERT INTO inv_preinventarios " &
                "(almacen_id, sucursal_id, usuario_id, observaciones) " &
                "VALUES (@alm,@suc,@usr,@obs)", conn)
                cmd.Parameters.AddWithValue("@alm", almacenId)
                cmd.Parameters.AddWithValue("@suc", sucursalId)
                cmd.Parameters.AddWithValue("@usr", usuarioId)
                ' A blank or whitespace-only observation is stored as NULL, and
                ' ObtenerPreinventarios shows NULL as ''. Any other text is stored exactly as
                ' given, without trimming.
                cmd.Parameters.AddWithValue("@obs",
                    If(String.IsNullOrWhiteSpace(observaciones), CType(DBNull.Value, Object), CType(observaciones, Object)))
                cmd.ExecuteNonQuery()
                ' The new id is read from the same command right after the insert, then logged and
                ' returned to the caller as the walk's handle.
                Dim nuevoId = CompatibilidadPg.LastInsertedId(cmd)
                Bitacora.RegistrarBitacora("INICIAR_PREINVENTARIO", "preinventarios", nuevoId, "Almacen " & almacenId)
                Return nuevoId
            End Using
        End Using
    End Function

    ''' <summary>Captura un renglon leido con el codigo de barras en un
    ''' preinventario abierto. Regresa el id del renglon.</summary>
    Public Function CapturarRenglon(preinventarioId As Long, codigoEscaneado As String,
                                    cantidad As Decimal, ubicacion As String,
                                    contadorId As Integer?, usuarioId As Integer) As Integer
        ' Zero is accepted, so a location can be recorded as empty. Only negative quantities are
        ' rejected.
        If cantidad < 0 Then Throw New ArgumentException("La cantidad no puede ser negativa.")
        ' Nothing is turned into "" before trimming, so a null scan and a whitespace-only scan
        ' both fail the empty check on the next line.
        codigoEscaneado = If(codigoEscaneado, "").Trim()
        If codigoEscaneado = "" Then Throw New ArgumentException("No se leyo ningun codigo.")

        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            Dim estatus As String, almacenId As Integer
            ' The header is read first so that a missing id and a walk that is no longer open give
            ' different errors.
            Using cmdPre As New NpgsqlCommand(
                "SELECT estatus, almacen_id FROM inv_preinventarios WHERE id=@id", conn)
                cmdPre.Parameters.AddWithValue("@id", preinventarioId)
                Using rd = cmdPre.ExecuteReader()
                    If Not rd.Read() Then Throw New InvalidOperationException("Preinventario no encontrado.")
                    estatus = rd.GetString(0) : almacenId = rd.GetInt32(1)
                End Using
            End Using
            ' Any status other than ABIERTO rejects the row, and the message shows the stored
            ' status in lowercase. For example, CERRADO gives "ya esta cerrado".
            If estatus <> "ABIERTO" Then _
                Throw New InvalidOperationException(
                    "Ese preinventario ya esta " & estatus.ToLower() & ": no admite mas renglones.")

            Dim articuloId = 0
            ' The scan matches an active article by its codigo, its main barcode, or any extra
            ' barcode in cat_articulo_codigos_barras. The citext casts make each comparison
            ' case-insensitive. There is no ORDER BY, so if several articles match, LIMIT 1
            ' returns whichever row PostgreSQL produces first.
            Using cmd As New NpgsqlCommand(
                "SELECT id FROM cat_articulos WHERE activo=true " &
                "AND (codigo=@t::citext OR codigo_barras=@t::citext " &
                "     OR EXISTS (SELECT 1 FROM cat_articulo_codigos_barras cb " &
                "                WHERE cb.articulo_id=cat_articulos.id AND cb.codigo_barras=@t::citext))" &
                Sesion.FragmentoFiltroEmpresa("empresa_id", False) & " LIMIT 1", conn)
                cmd.Parameters.AddWithValue("@t", codigoEscaneado)
                Dim o = cmd.ExecuteScalar()
                ' A null or DBNull result leaves articuloId at 0, which is the not-found value
                ' checked below.
                If o IsNot Nothing AndAlso Not IsDBNull(o) Then articuloId = Convert.ToInt32(o)
            End Using
            ' The error quotes the trimmed code, so the user sees exactly what was searched for.
            If articuloId = 0 Then _
                Throw New InvalidOperationException("No hay ningun articulo con el codigo '" & codigoEscaneado & "'.")

            Using cmd As New NpgsqlCommand(
                "INSERT INTO inv_preinventarios_renglones " &
                "(preinventario_id, articulo_id, cantidad, ubicacion, " &
                " contador_id, usuario_captura_id) " &
                "VALUES (@pre,@art,@cant,@ubi,@cont,@usr)", conn)
                cmd.Parameters.AddWithValue("@pre", preinventarioId)
                cmd.Parameters.AddWithValue("@art", articuloId)
                cmd.Parameters.AddWithValue("@cant", cantidad)
                ' A blank location is stored as NULL and any other location is trimmed. This
                ' matters because the diagnostic's string_agg and the marbete copy both skip
                ' NULLs.
                cmd.Parameters.AddWithValue("@ubi",
                    If(String.IsNullOrWhiteSpace(ubicacion), CType(DBNull.Value, Object), CType(ubicacion.Trim(), Object)))
                ' A missing counter or a counter id of 0 or less is stored as NULL.
                ' ObtenerRenglones then shows the capturing user's name instead.
                cmd.Parameters.AddWithValue("@cont",
                    If(contadorId.HasValue AndAlso contadorId.Value > 0, CType(contadorId.Value, Object), CType(DBNull.Value, Object)))
                cmd.Parameters.AddWithValue("@usr", usuarioId)
                cmd.ExecuteNonQuery()
                ' The id is narrowed with CInt to the Integer row id that EliminarRenglon takes.
                Return CInt(CompatibilidadPg.LastInsertedId(cmd))
            End Using
        End Using
    End Function

    ''' <summary>Borra un renglon de un preinventario abierto (error de captura).</summary>
    Public Sub EliminarRenglon(renglonId As Integer, usuarioId As Integer)
        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            ' Joining the header lets one statement check that the row exists and that its walk is
            ' ABIERTO. Zero affected rows cannot say which check failed, so the message covers
            ' both.
            Using cmd As New NpgsqlCommand(
                "DELETE FROM inv_preinventarios_renglones r " &
                "USING inv_preinventarios p " &
                "WHERE p.id=r.preinventario_id AND r.id=@id AND p.estatus='ABIERTO'", conn)
                cmd.Parameters.AddWithValue("@id", renglonId)
                If cmd.ExecuteNonQuery() = 0 Then
                    Throw New InvalidOperationException(
                        "Ese renglon no existe o su preinventario ya no esta abierto.")
                End If
            End Using
        End Using
        ' The log entry is written only after a delete that succeeded.
        Bitacora.RegistrarBitacora("ELIMINAR_RENGLON_PREINVENTARIO", "preinventarios_renglones", renglonId, "")
    End Sub

    ''' <summary>Lista los preinventarios.</summary>
    Public Function ObtenerPreinventarios(Optional almacenId As Integer? = Nothing) As DataTable
        Dim dt As New DataTable()
        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            ' The INNER JOIN to cat_almacenes leaves out walks whose warehouse row is missing.
            ' renglones counts scans and articulos counts distinct articles, so three scans of one
            ' article give 3 and 1. inventario_generado_id is 0 while no count has been generated.
            Dim sql As String =
                "SELECT p.id, al.nombre almacen, p.fecha, p.estatus, " &
                "COALESCE(p.observaciones,'') observaciones, " &
                "COALESCE(p.inventario_generado_id,0) inventario_generado_id, " &
                "(SELECT COUNT(*) FROM inv_preinventarios_renglones r " &
                "  WHERE r.preinventario_id=p.id) renglones, " &
                "(SELECT COUNT(DISTINCT r.articulo_id) FROM inv_preinventarios_renglones r " &
                "  WHERE r.preinventario_id=p.id) articulos, " &
                "COALESCE(al.id,0) almacen_id, COALESCE(p.sucursal_id,0) sucursal_id " &
                "FROM inv_preinventarios p " &
                "INNER JOIN cat_almacenes al ON al.id=p.almacen_id " &
                "LEFT JOIN sis_sucursales s ON s.id=p.sucursal_id " &
                "WHERE 1=1" & Sesion.FragmentoFiltroEmpresa("s.empresa_id", True)
            ' The warehouse filter and its parameter are added together, and only when a warehouse
            ' is supplied.
            If almacenId.HasValue Then sql &= " AND p.almacen_id=@alm"
            sql &= " ORDER BY p.fecha DESC"
            Using da As New NpgsqlDataAdapter(sql, conn)
                If almacenId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@alm", almacenId.Value)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Renglones de un preinventario (lo que la gente llevo leido).</summary>
    Public Function ObtenerRenglones(preinventarioId As Long) As DataTable
        Dim dt As New DataTable()
        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            ' The newest scans come first. levanto shows the counter's name, then the capturing
            ' user's name, then '' if neither exists.
            Using da As New NpgsqlDataAdapter(
                "SELECT r.id, a.codigo, a.descripcion, r.cantidad, " &
                "COALESCE(r.ubicacion,'') ubicacion, " &
                "COALESCE(ct.nombre, COALESCE(u.nombre,'')) levanto, r.fecha " &
                "FROM inv_preinventarios_renglones r " &
                "INNER JOIN cat_articulos a ON a.id=r.articulo_id " &
                "LEFT JOIN inv_contadores ct ON ct.id=r.contador_id " &
                "LEFT JOIN sis_usuarios u ON u.id=r.usuario_captura_id " &
                "WHERE r.preinventario_id=@pre " &
                "ORDER BY r.fecha DESC", conn)
                da.SelectCommand.Parameters.AddWithValue("@pre", preinventarioId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>El diagnostico del preinventario contra la existencia del sistema.
    ''' Se suma por articulo: levantado, sistema, diferencia, importe de la diferencia,
    ''' lugares, ubicaciones y situacion.
    ''' soloDiferencias: solo los articulos que no cuadran.</summary>
    Public Function ObtenerDiagnostico(preinventarioId As Long, Optional soloDiferencias As Boolean = True) As DataTable
        Dim dt As New DataTable()
        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            ' Example: an article scanned as 4 and 6, with a system stock of 12 and an average
            ' cost of 2.50, gives levantado 10, sistema 12, diferencia -2, diferencia_importe
            ' -5.00, lugares 2 and Falta. With no stock row, sistema is 0 and the first CASE
            ' branch gives 'No esta en el sistema' ahead of every comparison.
            Dim sql As String =
                "SELECT a.codigo, a.descripcion, COALESCE(l.descripcion,'') familia, " &
                "COALESCE(um.codigo,'') unidad, " &
                "SUM(r.cantidad) levantado, " &
                "COALESCE(e.existencia,0) sistema, " &
                "(SUM(r.cantidad) - COALESCE(e.existencia,0)) diferencia, " &
                "ROUND((SUM(r.cantidad) - COALESCE(e.existencia,0)) * a.costo_promedio, 2) diferencia_importe, " &
                "COUNT(*) lugares, " &
                "COALESCE(string_agg(DISTINCT r.ubicacion::text, ', ' ORDER BY r.ubicacion::text),'') ubicaciones, " &
                "CASE WHEN e.articulo_id IS NULL THEN 'No esta en el sistema' " &
                "     WHEN SUM(r.cantidad) = COALESCE(e.existencia,0) THEN 'Cuadra' " &
                "     WHEN SUM(r.cantidad) > COALESCE(e.existencia,0) THEN 'Sobra' " &
                "     ELSE 'Falta' END situacion, " &
                "a.id articulo_id " &
                "FROM inv_preinventarios_renglones r " &
                "INNER JOIN inv_preinventarios p ON p.id=r.preinventario_id " &
                "INNER JOIN cat_articulos a ON a.id=r.articulo_id " &
                "LEFT JOIN cat_lineas_articulo l ON l.id=a.linea_id " &
                "LEFT JOIN cat_unidades_medida um ON um.id=a.unidad_base_id " &
                "LEFT JOIN cat_existencias_articulo e ON e.articulo_id=r.articulo_id AND e.almacen_id=p.almacen_id " &
                "WHERE r.preinventario_id=@pre " &
                "GROUP BY a.id, a.codigo, a.descripcion, l.descripcion, um.codigo, e.existencia, e.articulo_id, a.costo_promedio"
            ' Only articles whose summed scans differ from the stock are kept. An article with no
            ' stock row whose scans sum to 0 compares 0 with 0 and is dropped.
            If soloDiferencias Then sql &= " HAVING SUM(r.cantidad) <> COALESCE(e.existencia,0)"
            ' Rows are ordered by the money at stake, ignoring sign. A shortage worth -500.00 is
            ' listed before a surplus worth 20.00.
            sql &= " ORDER BY ABS((SUM(r.cantidad) - COALESCE(e.existencia,0)) * a.costo_promedio) DESC"
            Using da As New NpgsqlDataAdapter(sql, conn)
                da.SelectCommand.Parameters.AddWithValue("@pre", preinventarioId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Cierra un preinventario ya revisado (ya no admite mas renglones).</summary>
    Public Sub CerrarPreinventario(preinventarioId As Long, usuarioId As Integer)
        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            ' Only ABIERTO becomes CERRADO, so closing a walk a second time, or closing an applied
            ' or cancelled one, affects no row and raises.
            Using cmd As New NpgsqlCommand(
                "UPDATE inv_preinventarios SET estatus='CERRADO', fecha_cierre=NOW() " &
                "WHERE id=@id AND estatus='ABIERTO'", conn)
                cmd.Parameters.AddWithValue("@id", preinventarioId)
                If cmd.ExecuteNonQuery() = 0 Then
                    Throw New InvalidOperationException("Ese preinventario ya no esta abierto.")
                End If
            End Using
        End Using
        Bitacora.RegistrarBitacora("CERRAR_PREINVENTARIO", "preinventarios", preinventarioId, "")
    End Sub

    ''' <summary>Cancela un preinventario que no haya generado un conteo.</summary>
    Public Sub CancelarPreinventario(preinventarioId As Long, usuarioId As Integer)
        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            ' Cancelling is refused only for APLICADO. An ABIERTO, CERRADO or already CANCELADO
            ' walk is set to CANCELADO, and fecha_cierre is set to the current time again.
            Using cmd As New NpgsqlCommand(
                "UPDATE inv_preinventarios SET estatus='CANCELADO', fecha_cierre=NOW() " &
                "WHERE id=@id AND estatus<>'APLICADO'", conn)
                cmd.Parameters.AddWithValue("@id", preinventarioId)
                If cmd.ExecuteNonQuery() = 0 Then
                    Throw New InvalidOperationException(
                        "Ese preinventario no se puede cancelar (¿ya genero un conteo?).")
                End If
            End Using
        End Using
        Bitacora.RegistrarBitacora("CANCELAR_PREINVENTARIO", "preinventarios", preinventarioId, "")
    End Sub

    ''' <summary>Genera un inventario fisico a partir de un preinventario con los
    ''' articulos leidos, copia las ubicaciones capturadas a cada marbete y marca el
    ''' preinventario como APLICADO, amarrando ambos. Regresa el id del inventario
    ''' fisico generado.
    ''' soloDiferencias: solo incluye lo que difirio del sistema.</summary>
    Public Function GenerarInventarioDesdePreinventario(preinventarioId As Long, usuarioId As Integer,
                                                        soloDiferencias As Boolean,
                                                        politica As String,
                                                        bloqueaMovimientos As Boolean) As Long
        ' These values are read under the row lock and passed to the new count, so it uses the
        ' walk's own warehouse and branch. A branch stored as NULL is passed as 0.
        Dim almacenId As Integer, sucursalId As Integer, estatus As String
        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            ' The walk's row stays locked until it is marked APLICADO, so a second generate or a
            ' cancel waits and then sees the final status.
            Dim tx = conn.BeginTransaction()
            Using cmdPre As New NpgsqlCommand(
                "SELECT almacen_id, COALESCE(sucursal_id,0), estatus " &
                "FROM inv_preinventarios WHERE id=@id FOR UPDATE", conn, tx)
                cmdPre.Parameters.AddWithValue("@id", preinventarioId)
                Using rd = cmdPre.ExecuteReader()
                    If Not rd.Read() Then Throw New InvalidOperationException("Preinventario no encontrado.")
                    almacenId = rd.GetInt32(0) : sucursalId = rd.GetInt32(1) : estatus = rd.GetString(2)
                End Using
            End Using
            ' ABIERTO and CERRADO both pass these checks, so a walk does not have to be closed
            ' before it generates a count.
            If estatus = "APLICADO" Then Throw New InvalidOperationException("Ese preinventario ya genero un conteo.")
            If estatus = "CANCELADO" Then Throw New InvalidOperationException("Ese preinventario esta cancelado.")

            ' Articulos a contar = los del diagnostico.
            Dim det = ObtenerDiagnostico(preinventarioId, soloDiferencias)
            ' An empty diagnostic stops the process before any count is created. The message
            ' depends on the mode: with soloDiferencias, an empty result means everything matched.
            If det.Rows.Count = 0 Then
                Throw New InvalidOperationException(If(soloDiferencias,
                    "El preinventario no encontro ninguna diferencia: no hay nada " &
                    "que mandar a contar. (Que todo cuadre en el recorrido es una buena noticia, no un error.)",
                    "El preinventario no tiene renglones."))
            End If
            ' The ids come from the diagnostic's articulo_id column and are de-duplicated before
            ' they are handed to IniciarInventarioFisico.
            Dim idsArticulo As List(Of Integer) = det.AsEnumerable() _
                .Select(Function(f) Convert.ToInt32(f("articulo_id"))) _
                .Distinct().ToList()

            ' Un id por articulo, aun si el articulo se capturo en varios renglones.
            Dim invId = InventarioFisicoPos.IniciarInventarioFisico(
                almacenId, sucursalId, usuarioId,
                "Generado del preinventario #" & preinventarioId &
                    If(soloDiferencias, " (solo lo que difirio)", " (todo lo levantado)"),
                "ARTICULO", 2, Nothing, Nothing, politica, idsArticulo, bloqueaMovimientos)

            ' The walk becomes APLICADO and is tied to the count before the locations are copied,
            ' so a failed copy leaves only marbetes without locations.
            Using cmd As New NpgsqlCommand(
                "UPDATE inv_preinventarios SET estatus='APLICADO', " &
                "inventario_generado_id=@inv, fecha_cierre=COALESCE(fecha_cierre,NOW()) " &
                "WHERE id=@id AND estatus IN ('ABIERTO','CERRADO')", conn, tx)
                ' If the walk was already CERRADO, its original fecha_cierre is kept. Otherwise it
                ' is set to the current time.
                cmd.Parameters.AddWithValue("@inv", invId)
                cmd.Parameters.AddWithValue("@id", preinventarioId)
                ' The status is checked again inside the locked transaction, so a walk that is not
                ' ABIERTO or CERRADO is not tied to the new count.
                If cmd.ExecuteNonQuery() = 0 Then
                    Throw New InvalidOperationException("Ese preinventario ya no se puede aplicar.")
                End If
            End Using
            ' The commit makes APLICADO permanent and releases the row lock. The location copy
            ' that follows runs without the transaction.
            tx.Commit()

            ' Copiar la ubicacion del preinventario (donde lo encontraron) a cada marbete.
            ' Rows with blank or null locations are skipped, so marbetes of articles with no
            ' location keep whatever the count created. The joined text is cut to 60 characters.
            ' Example: "A1, B2".
            Using cmd As New NpgsqlCommand(
                "UPDATE inv_inventarios_fisicos_marbetes m " &
                "SET ubicacion=LEFT(x.ubis, 60) " &
                "FROM (SELECT r.articulo_id, string_agg(DISTINCT r.ubicacion::text, ', ' ORDER BY r.ubicacion::text) ubis " &
                "        FROM inv_preinventarios_renglones r " &
                "       WHERE r.preinventario_id=@pre AND r.ubicacion IS NOT NULL AND r.ubicacion<>'' " &
                "       GROUP BY r.articulo_id) x " &
                "WHERE x.articulo_id=m.articulo_id AND m.inventario_fisico_id=@inv", conn)
                ' For each article, the distinct non-blank locations are joined in alphabetical
                ' order. Only marbetes of the new count with a matching article are updated.
                cmd.Parameters.AddWithValue("@pre", preinventarioId)
                cmd.Parameters.AddWithValue("@inv", invId)
                cmd.ExecuteNonQuery()
            End Using
            ' The log detail gives the count id and the number of distinct articles sent, for
            ' example "Inventario fisico #15 con 3 articulo(s)".
            Bitacora.RegistrarBitacora("GENERAR_CONTEO_DESDE_PREINVENTARIO", "preinventarios", preinventarioId,
                "Inventario fisico #" & invId & " con " & idsArticulo.Count & " articulo(s)")
            ' The returned id is the same one stored in inventario_generado_id, which
            ' ObtenerPreinventarios lists.
            Return invId
        End Using
    End Function

End Module
