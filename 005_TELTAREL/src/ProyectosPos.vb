' Manages project budgets: it lists projects with their live spent amount, saves them, lists their
' expenses and budget extensions, and checks a new expense against the budget inside the caller's
' transaction. The spent amount is never stored; SqlEjercido recomputes it from uncanceled cash
' egress movements and uncanceled treasury documents tagged with the project. A spending caller
' runs ExigirPresupuesto and then Marcar on the same connection and transaction, passing Marcar
' the extension id that ExigirPresupuesto returned. ConceptoDe creates each project's expense
' concept the first time it is needed, and Resumen reuses Listar.
Imports Npgsql
Imports NpgsqlTypes

''' <summary>
''' Proyectos: clasificador que amarra gasto y presupuesto. Cada proyecto
''' tiene su concepto en el catalogo de conceptos de gasto (se crea si falta).
'''
''' El presupuesto se CONSUME al gastar: caja y tesoreria, si se pasa, exigen
''' una autorizacion de supervisor. Las ampliaciones suman al presupuesto como
''' gasto no presupuestado y siempre dejan historial.
''' </summary>
Public Module ProyectosPos

    ' Operaciones protegidas por autorizacion (FichasAutorizacionPos): lo que
    ' pasa el presupuesto (sobregiro) y lo que amplia el presupuesto (ampliacion).
    Public Const OperacionSobregiro As String = "PROYECTO_SOBREGIRO"
    Public Const OperacionAmpliacion As String = "PROYECTO_AMPLIACION"

    ' Permiso de visibilidad presupuestaria: sin el, el aviso de sobregiro no
    ' muestra presupuesto ni ejercido.
    Public Const PermisoProyectos As String = "tesProyectos"

    ' Ejercido en vivo: egresos de caja NO cancelados mas documentos de
    ' tesoreria NO cancelados.
    Private Const SqlEjercido As String = "COALESCE((SELECT SUM(m.importe) FROM ven_caja_movimientos m WHERE m.proyecto_id = p.id AND m.naturaleza='EGRESO' AND m.estatus <> 'CANCELADO'),0) + COALESCE((SELECT SUM(d.total) FROM ven_documentos d WHERE d.proyecto_id = p.id AND d.estatus <> 'CANCELADO'),0)"

    ''' <summary>
    ''' Loads every project, or only open ones, in one query. Presupuesto is the current budget with
    ''' extensions included, and the initial budget is derived from it. For example, a budget of
    ''' 1200 with 200 in extensions and 900 spent gives PresupuestoInicial 1000, Ampliado 200 and
    ''' Disponible 300. Ordering by the estado text puts ABIERTO before CERRADO.
    ''' </summary>
    Public Function Listar(Optional soloAbiertos As Boolean = False) As List(Of ProyectoDTO)
        Dim res As New List(Of ProyectoDTO)
        Using con = Conexion.ObtenerConexion()
            con.Open()
            Using cmd As New NpgsqlCommand("SELECT p.id, p.nombre, p.sucursal_id, COALESCE(s.nombre,''), p.responsable_usuario_id, COALESCE(u.nombre,''), p.presupuesto," & vbLf &
                "                                                   p.fecha_inicio, p.fecha_fin, p.estado, COALESCE(p.notas,''), " & SqlEjercido & "," & vbLf &
                "                                                   p.presupuesto - COALESCE((SELECT SUM(a.importe) FROM fin_proyecto_ampliaciones a WHERE a.proyecto_id=p.id),0)," & vbLf &
                "                                                   COALESCE((SELECT SUM(a.importe) FROM fin_proyecto_ampliaciones a WHERE a.proyecto_id=p.id),0)" & vbLf &
                "                                              FROM fin_proyectos p LEFT JOIN sis_sucursales s ON s.id = p.sucursal_id LEFT JOIN sis_usuarios u ON u.id = p.responsable_usuario_id" & vbLf &
                "                                             WHERE (NOT @abiertos OR p.estado = 'ABIERTO') ORDER BY p.estado, p.nombre", con)
                ' When soloAbiertos is False, NOT @abiertos is true, so the WHERE lets every
                ' project through.
                cmd.Parameters.AddWithValue("@abiertos", soloAbiertos)
                Using dr = cmd.ExecuteReader
                    While dr.Read
                        Dim pr As New ProyectoDTO With {.Id = dr.GetInt32(0), .Nombre = dr.GetString(1)}
                        ' Nullable columns map to Nothing, while the text columns were wrapped in
                        ' COALESCE in the SQL, so GetString never receives NULL for them.
                        pr.SucursalId = If(dr.IsDBNull(2), CType(Nothing, Integer?), dr.GetInt32(2))
                        pr.Sucursal = dr.GetString(3)
                        pr.ResponsableUsuarioId = If(dr.IsDBNull(4), CType(Nothing, Integer?), dr.GetInt32(4))
                        pr.Responsable = dr.GetString(5)
                        pr.Presupuesto = dr.GetDecimal(6)
                        pr.FechaInicio = If(dr.IsDBNull(7), CType(Nothing, Date?), dr.GetDateTime(7))
                        pr.FechaFin = If(dr.IsDBNull(8), CType(Nothing, Date?), dr.GetDateTime(8))
                        pr.Estado = dr.GetString(9)
                        pr.Notas = dr.GetString(10)
                        pr.Ejercido = dr.GetDecimal(11)
                        ' Column 12 is computed in the query as budget minus the sum of
                        ' extensions; it is not the stored presupuesto_inicial column.
                        pr.PresupuestoInicial = dr.GetDecimal(12)
                        pr.Ampliado = dr.GetDecimal(13)
                        ' Computed here rather than in SQL; it goes negative when an authorized
                        ' overdraft has pushed the spent amount past the budget.
                        pr.Disponible = pr.Presupuesto - pr.Ejercido
                        res.Add(pr)
                    End While
                End Using
            End Using
        End Using
        Return res
    End Function

    ''' <summary>
    ''' Loads the full list and filters it in memory; it returns Nothing when the id does not exist.
    ''' </summary>
    Public Function Resumen(proyectoId As Integer) As ProyectoDTO
        Return Listar().FirstOrDefault(Function(x) x.Id = proyectoId)
    End Function

    ''' <summary>
    ''' Inserts when Id is zero or less and updates otherwise, returning the row id either way.
    ''' Validation throws before any connection is opened.
    ''' </summary>
    Public Function Guardar(p As ProyectoDTO) As Integer
        If p Is Nothing Then Throw New InvalidOperationException("Falta el proyecto.")
        Dim nombre As String = If(p.Nombre, "").Trim
        If nombre = "" Then Throw New InvalidOperationException("Escribe el nombre del proyecto.")
        If p.Presupuesto <= 0D Then Throw New InvalidOperationException("Captura el presupuesto del proyecto.")
        ' Any state other than CERRADO, in any letter case, is saved as ABIERTO, including Nothing
        ' or unknown text.
        Dim estado As String = If(String.Equals(p.Estado, "CERRADO", StringComparison.OrdinalIgnoreCase), "CERRADO", "ABIERTO")
        Using con = Conexion.ObtenerConexion()
            con.Open()
            ' El presupuesto anterior, para el historial de auditoria. Las
            ' ampliaciones del presupuesto viven en fin_proyecto_ampliaciones.
            Dim presAnterior As Decimal? = Nothing
            If p.Id > 0 Then
                Using cmd As New NpgsqlCommand("SELECT presupuesto FROM fin_proyectos WHERE id=@id", con)
                    cmd.Parameters.AddWithValue("@id", p.Id)
                    Dim v = cmd.ExecuteScalar
                    ' ExecuteScalar returns Nothing when no row matches, so an update for a
                    ' missing id fails here instead of silently touching nothing.
                    If v Is Nothing Then Throw New InvalidOperationException("Ese proyecto no existe.")
                    presAnterior = Convert.ToDecimal(v)
                End Using
            End If
            ' On update, presupuesto_inicial is recomputed so that the budget always equals the
            ' initial amount plus extensions. For example, setting the budget to 1500 with 200 in
            ' extensions stores an initial amount of 1300. A new project has no extensions yet, so
            ' both columns get the same value.
            Dim sql As String = If(p.Id > 0,
                "UPDATE fin_proyectos SET nombre=@n, sucursal_id=@s, responsable_usuario_id=@r, presupuesto=@pr, presupuesto_inicial=@pr - COALESCE((SELECT SUM(a.importe) FROM fin_proyecto_ampliaciones a WHERE a.proyecto_id=fin_proyectos.id),0), fecha_inicio=@fi, fecha_fin=@ff, estado=@e, notas=@no, usuario_id=@u, updated_at=now() WHERE id=@id RETURNING id",
                "INSERT INTO fin_proyectos (nombre, sucursal_id, responsable_usuario_id, presupuesto, presupuesto_inicial, fecha_inicio, fecha_fin, estado, notas, usuario_id) VALUES (@n,@s,@r,@pr,@pr,@fi,@ff,@e,@no,@u) RETURNING id")
            Using cmd As New NpgsqlCommand(sql, con)
                ' The INSERT text does not reference @id, so Postgres ignores it on that path.
                cmd.Parameters.AddWithValue("@id", p.Id)
                cmd.Parameters.AddWithValue("@n", nombre)
                ' A missing, zero or negative branch or user id is stored as NULL instead of an
                ' invalid foreign key.
                cmd.Parameters.Add(New NpgsqlParameter("@s", NpgsqlDbType.Integer) With {.Value = If(If(p.SucursalId, 0) <= 0, CObj(DBNull.Value), CObj(p.SucursalId.Value))})
                cmd.Parameters.Add(New NpgsqlParameter("@r", NpgsqlDbType.Integer) With {.Value = If(If(p.ResponsableUsuarioId, 0) <= 0, CObj(DBNull.Value), CObj(p.ResponsableUsuarioId.Value))})
                ' The budget is stored rounded to two decimals.
                cmd.Parameters.AddWithValue("@pr", Math.Round(p.Presupuesto, 2))
                cmd.Parameters.Add(New NpgsqlParameter("@fi", NpgsqlDbType.Date) With {.Value = If(p.FechaInicio.HasValue, CObj(p.FechaInicio.Value.Date), DBNull.Value)})
                cmd.Parameters.Add(New NpgsqlParameter("@ff", NpgsqlDbType.Date) With {.Value = If(p.FechaFin.HasValue, CObj(p.FechaFin.Value.Date), DBNull.Value)})
                cmd.Parameters.AddWithValue("@e", estado)
                cmd.Parameters.AddWithValue("@no", (If(p.Notas, "")).Trim)
                cmd.Parameters.AddWithValue("@u", p.UsuarioId)
                Dim nuevoId As Integer = Convert.ToInt32(cmd.ExecuteScalar())
                ' The audit text shows "old -> new" only when the budget actually changed;
                ' otherwise it shows just the current amount.
                Bitacora.RegistrarBitacora(If(p.Id > 0, "ACTUALIZAR", "ALTA"), "fin_proyectos", nuevoId,
                    nombre & " presupuesto " & If(presAnterior.HasValue AndAlso presAnterior.Value <> p.Presupuesto, presAnterior.Value.ToString("N2") & " -> ", "") & p.Presupuesto.ToString("N2") & " estado " & estado & " (usuario " & CStr(p.UsuarioId) & ")")
                Return nuevoId
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Feeds a filter list in which open projects sort first, because false orders before true.
    ''' Projects that are not open get their state appended in lowercase, as in "Bodega (cerrado)".
    ''' </summary>
    Public Function ParaFiltro() As DataTable
        Dim dt As New DataTable
        Using con = Conexion.ObtenerConexion()
            con.Open()
            Using da As New NpgsqlDataAdapter("SELECT p.id, p.nombre || CASE WHEN p.estado <> 'ABIERTO' THEN ' (' || lower(p.estado) || ')' ELSE '' END AS nombre, p.estado FROM fin_proyectos p ORDER BY (p.estado <> 'ABIERTO'), p.nombre", con)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Lists a project's expenses from the same two sources and with the same non-canceled filters
    ''' that SqlEjercido sums.
    ''' </summary>
    Public Function Gastos(proyectoId As Integer) As List(Of GastoProyectoDTO)
        Dim res As New List(Of GastoProyectoDTO)
        Using con = Conexion.ObtenerConexion()
            con.Open()
            ' Cash rows reach the register code through their session and have an empty folio.
            ' Treasury rows take the repository name from the document's earliest treasury
            ' movement, or 'Tesoreria' if it has none.
            Using cmd As New NpgsqlCommand("SELECT m.fecha, 'Caja ' || COALESCE(cj.codigo,'') AS origen, COALESCE(m.concepto,''), m.importe, COALESCE(u.nombre,''), '' AS folio" & vbLf &
                "                                              FROM ven_caja_movimientos m JOIN ven_caja_sesiones s ON s.id = m.caja_sesion_id LEFT JOIN cat_cajas cj ON cj.id = s.caja_id" & vbLf &
                "                                              LEFT JOIN sis_usuarios u ON u.id = m.usuario_id" & vbLf &
                "                                             WHERE m.proyecto_id=@p AND m.naturaleza='EGRESO' AND m.estatus <> 'CANCELADO'" & vbLf &
                "                                            UNION ALL" & vbLf &
                "                                            SELECT d.fecha, COALESCE((SELECT r.nombre FROM tes_movimientos_tesoreria t JOIN tes_repositorios_financieros r ON r.id = t.repositorio_id" & vbLf &
                "                                                                       WHERE t.documento_id = d.id ORDER BY t.id LIMIT 1), 'Tesoreria')," & vbLf &
                "                                                   COALESCE(d.observaciones,''), d.total, COALESCE(u.nombre,''), " & FolioDocumento.FragmentoSql("d") & vbLf &
                "                                              FROM ven_documentos d LEFT JOIN sis_usuarios u ON u.id = d.usuario_id" & vbLf &
                "                                             WHERE d.proyecto_id=@p AND d.estatus <> 'CANCELADO'" & vbLf &
                "                                             ORDER BY 1 DESC", con)
                cmd.Parameters.AddWithValue("@p", proyectoId)
                Using dr = cmd.ExecuteReader
                    While dr.Read
                        ' Convert.ToString accepts whatever type the folio fragment yields, and it
                        ' yields the empty string for cash rows.
                        res.Add(New GastoProyectoDTO With {.Fecha = dr.GetDateTime(0), .Origen = dr.GetString(1), .Concepto = dr.GetString(2), .Importe = dr.GetDecimal(3), .Usuario = dr.GetString(4), .Folio = Convert.ToString(dr.GetValue(5))})
                    End While
                End Using
            End Using
        End Using
        Return res
    End Function

    ''' <summary>
    ''' Freno del presupuesto de proyecto. Bajo transaccion: lee el proyecto
    ''' con lock (un proyecto cerrado no acepta gastos). Ampliacion: suma al
    ''' presupuesto, bitacoriza y devuelve el id de ampliacion para ligarla al
    ''' gasto (la marca la pone el caller con Marcar). Ejercicio normal:
    ''' si el nuevo ejercido rebasa el presupuesto, vale la autorizacion de un
    ''' supervisor; sin ella, rechaza.
    ''' </summary>
    Friend Function ExigirPresupuesto(cn As NpgsqlConnection, tx As NpgsqlTransaction, proyectoId As Integer, importe As Decimal, usuarioId As Integer, ficha As String, Optional ampliacion As Boolean = False) As Integer?
        ' The caller must already have a transaction open on cn. FOR UPDATE locks the project row
        ' until that transaction ends, so two concurrent expenses on the same project cannot both
        ' read the same spent amount and both pass.
        Dim nombre As String, pres As Decimal, estado As String
        Using cmd As New NpgsqlCommand("SELECT p.nombre, p.presupuesto, p.estado FROM fin_proyectos p WHERE p.id=@id FOR UPDATE", cn, tx)
            cmd.Parameters.AddWithValue("@id", proyectoId)
            Using dr = cmd.ExecuteReader
                If Not dr.Read Then Throw New InvalidOperationException("Ese proyecto no existe.")
                nombre = dr.GetString(0)
                pres = dr.GetDecimal(1)
                estado = dr.GetString(2)
            End Using
        End Using
        ' A closed project is rejected before any authorization token is consumed.
        If estado <> "ABIERTO" Then Throw New InvalidOperationException("El proyecto '" & nombre & "' esta cerrado: ya no acepta gastos.")
        If ampliacion Then
            ' The extension path requires a supervisor token for OperacionAmpliacion on this
            ' project. Without one, nothing is changed and the method throws.
            Dim auto = FichasAutorizacionPos.Consumir(cn, tx, ficha, usuarioId, OperacionAmpliacion, "fin_proyectos", proyectoId.ToString)
            If Not auto.HasValue Then Throw New InvalidOperationException("PROYECTO_AMPLIACION[" & proyectoId & "]: ampliar el presupuesto del proyecto '" & nombre & "' en " & FormatoPos.MonedaConSigno(importe) & " necesita la autorizacion de un supervisor.")
            ' COALESCE fills presupuesto_inicial only when it is NULL, so an existing initial
            ' budget is kept.
            Using cmd As New NpgsqlCommand("UPDATE fin_proyectos SET presupuesto = presupuesto + @i, presupuesto_inicial = COALESCE(presupuesto_inicial, presupuesto), updated_at=now() WHERE id=@id", cn, tx)
                cmd.Parameters.AddWithValue("@i", Math.Round(importe, 2))
                cmd.Parameters.AddWithValue("@id", proyectoId)
                cmd.ExecuteNonQuery()
            End Using
            Using cmd As New NpgsqlCommand("INSERT INTO fin_proyecto_ampliaciones (proyecto_id, importe, presupuesto_antes, presupuesto_despues, usuario_id, autorizo_usuario_id) VALUES (@p, @i, @a, @d, @u, @au) RETURNING id", cn, tx)
                cmd.Parameters.AddWithValue("@p", proyectoId)
                cmd.Parameters.AddWithValue("@i", Math.Round(importe, 2))
                cmd.Parameters.AddWithValue("@a", pres)
                ' The after value uses the rounded amount. For example, a budget of 1000 with an
                ' extension of 250.004 records 1000 before and 1250.00 after.
                cmd.Parameters.AddWithValue("@d", pres + Math.Round(importe, 2))
                cmd.Parameters.AddWithValue("@u", usuarioId)
                cmd.Parameters.AddWithValue("@au", auto.Value)
                Dim ampliacionId = Convert.ToInt32(cmd.ExecuteScalar())
                Bitacora.RegistrarBitacora(OperacionAmpliacion, "fin_proyectos", proyectoId, nombre & ": presupuesto " & pres.ToString("N2") & " -> " & (pres + importe).ToString("N2") & " (gasto no presupuestado de " & importe.ToString("N2") & ")")
                ' The extension path returns without checking the spent amount, because the
                ' extension itself covers the expense. The returned id is meant for Marcar.
                Return ampliacionId
            End Using
        End If
        Dim ejercido As Decimal
        ' The query runs inside the same transaction, and the expense under review is added
        ' separately as importe.
        Using cmd As New NpgsqlCommand("SELECT " & SqlEjercido & " FROM fin_proyectos p WHERE p.id=@id", cn, tx)
            cmd.Parameters.AddWithValue("@id", proyectoId)
            ejercido = Convert.ToDecimal(cmd.ExecuteScalar())
        End Using
        ' Spending exactly up to the budget is allowed. For example, a budget of 1000 with 900
        ' spent accepts 100 but not 100.01. Nothing means that no extension was created.
        If ejercido + importe <= pres Then Return Nothing
        ' An overdraft proceeds only if the token authorizes OperacionSobregiro for this project.
        ' The method then also returns Nothing.
        Dim auto2 = FichasAutorizacionPos.Consumir(cn, tx, ficha, usuarioId, OperacionSobregiro, "fin_proyectos", proyectoId.ToString)
        If auto2.HasValue Then Return Nothing
        ' The budget figures appear in the message only for users who hold PermisoProyectos; other
        ' users see the rejection without amounts.
        Dim extra As String = If(Sesion.UsuarioTienePermiso(cn, usuarioId, PermisoProyectos),
                         " (presupuesto " & FormatoPos.MonedaConSigno(pres) & ", ejercido " & FormatoPos.MonedaConSigno(ejercido) & ", este gasto " & FormatoPos.MonedaConSigno(importe) & ")",
                         "")
        Throw New InvalidOperationException("PROYECTO_SOBREGIRO[" & proyectoId & "]: el gasto pasa el presupuesto del proyecto '" & nombre & "'" & extra & ". Se necesita la autorizacion de un supervisor.")
    End Function

    ''' <summary>Marca un gasto (caja o tesoreria) con su proyecto y, si la hay,
    ''' liga la ampliacion que lo cubrio.</summary>
    Friend Sub Marcar(cn As NpgsqlConnection, tx As NpgsqlTransaction, tabla As String, id As Long, proyectoId As Integer, Optional ampliacionId As Integer? = Nothing)
        ' The table name is concatenated into the SQL, so only these two names are accepted.
        If tabla <> "ven_caja_movimientos" AndAlso tabla <> "ven_documentos" Then Throw New ArgumentException("tabla")
        Using cmd As New NpgsqlCommand("UPDATE " & tabla & " SET proyecto_id=@p WHERE id=@id", cn, tx)
            cmd.Parameters.AddWithValue("@p", proyectoId)
            cmd.Parameters.AddWithValue("@id", id)
            cmd.ExecuteNonQuery()
        End Using
        ' Links the extension back to the expense row it covered, recording the table and the row
        ' id.
        If ampliacionId.HasValue Then
            Using cmd As New NpgsqlCommand("UPDATE fin_proyecto_ampliaciones SET tabla=@t, registro_id=@r WHERE id=@a", cn, tx)
                cmd.Parameters.AddWithValue("@t", tabla)
                cmd.Parameters.AddWithValue("@r", id)
                cmd.Parameters.AddWithValue("@a", ampliacionId.Value)
                cmd.ExecuteNonQuery()
            End Using
        End If
    End Sub

    ''' <summary>Devuelve el concepto de gasto del proyecto. Lo crea si falta
    ''' o si ya no existe en el catalogo.</summary>
    Public Function ConceptoDe(proyectoId As Integer) As Integer
        ' Uses its own connection and transaction, and locks the project row so that concurrent
        ' calls cannot both create a concept for the same project.
        Using con = Conexion.ObtenerConexion()
            con.Open()
            Using tx = con.BeginTransaction
                Dim nombre As String, conceptoId As Integer?
                Using cmd As New NpgsqlCommand("SELECT nombre, concepto_gasto_id FROM fin_proyectos WHERE id=@id FOR UPDATE", con, tx)
                    cmd.Parameters.AddWithValue("@id", proyectoId)
                    Using dr = cmd.ExecuteReader
                        If Not dr.Read Then Throw New InvalidOperationException("Ese proyecto no existe.")
                        nombre = dr.GetString(0)
                        conceptoId = If(dr.IsDBNull(1), CType(Nothing, Integer?), dr.GetInt32(1))
                    End Using
                End Using
                ' If the stored concept still exists in the catalog, the method commits and
                ' returns it without writing anything.
                If conceptoId.HasValue Then
                    Using cmd As New NpgsqlCommand("SELECT EXISTS (SELECT 1 FROM cat_conceptos_gasto WHERE id=@c)", con, tx)
                        cmd.Parameters.AddWithValue("@c", conceptoId.Value)
                        If CBool(cmd.ExecuteScalar()) Then
                            tx.Commit()
                            Return conceptoId.Value
                        End If
                    End Using
                End If
                Dim familiaId As Integer
                ' The upsert returns the same family on every call and reactivates it if it was
                ' turned off.
                Using cmd As New NpgsqlCommand("INSERT INTO cat_familias_gasto (codigo, nombre) VALUES ('PROYECTOS', 'Proyectos') ON CONFLICT (empresa_id, codigo) DO UPDATE SET activo = true RETURNING id", con, tx)
                    familiaId = Convert.ToInt32(cmd.ExecuteScalar())
                End Using
                ' The concept code is PRY- followed by the project id, for example PRY-17. An
                ' existing concept with that code is reused, renamed and reactivated instead of
                ' duplicated.
                Using cmd As New NpgsqlCommand("INSERT INTO cat_conceptos_gasto (codigo, nombre, familia_id) VALUES (@c, @n, @f) ON CONFLICT (codigo) DO UPDATE SET nombre = EXCLUDED.nombre, familia_id = EXCLUDED.familia_id, activo = true RETURNING id", con, tx)
                    cmd.Parameters.AddWithValue("@c", "PRY-" & proyectoId)
                    ' Left trims the name to 120 characters.
                    cmd.Parameters.AddWithValue("@n", Left("Proyecto: " & nombre, 120))
                    cmd.Parameters.AddWithValue("@f", familiaId)
                    conceptoId = Convert.ToInt32(cmd.ExecuteScalar())
                End Using
                ' Stores the link so that later calls take the early return above.
                Using cmd As New NpgsqlCommand("UPDATE fin_proyectos SET concepto_gasto_id=@c WHERE id=@id", con, tx)
                    cmd.Parameters.AddWithValue("@c", conceptoId.Value)
                    cmd.Parameters.AddWithValue("@id", proyectoId)
                    cmd.ExecuteNonQuery()
                End Using
                tx.Commit()
                Return conceptoId.Value
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns the project's budget extensions, most recent first by id, with the names of the
    ''' requesting user and the authorizing user, or empty text when a user is not found.
    ''' </summary>
    Public Function Ampliaciones(proyectoId As Integer) As List(Of AmpliacionProyectoDTO)
        Dim res As New List(Of AmpliacionProyectoDTO)
        Using con = Conexion.ObtenerConexion()
            con.Open()
            Using cmd As New NpgsqlCommand("SELECT a.created_at, a.importe, a.presupuesto_antes, a.presupuesto_despues, COALESCE(u.nombre,''), COALESCE(au.nombre,''), COALESCE(a.motivo,'') FROM fin_proyecto_ampliaciones a LEFT JOIN sis_usuarios u ON u.id=a.usuario_id LEFT JOIN sis_usuarios au ON au.id=a.autorizo_usuario_id WHERE a.proyecto_id=@p ORDER BY a.id DESC", con)
                cmd.Parameters.AddWithValue("@p", proyectoId)
                Using dr = cmd.ExecuteReader
                    While dr.Read
                        res.Add(New AmpliacionProyectoDTO With {.Fecha = dr.GetDateTime(0), .Importe = dr.GetDecimal(1), .Antes = dr.GetDecimal(2), .Despues = dr.GetDecimal(3), .Usuario = dr.GetString(4), .Autorizo = dr.GetString(5), .Motivo = dr.GetString(6)})
                    End While
                End Using
            End Using
        End Using
        Return res
    End Function

End Module
