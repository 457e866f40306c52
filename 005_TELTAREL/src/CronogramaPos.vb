' Builds the collection (cxc) or payment (cxp) calendar from PostgreSQL. It lists open charge
' documents with a balance, joined to an optional row in fin_promesas_pago, and orders them by
' effective date: the promise if there is one, else the due date, else the document date. Obtener
' reads a capped list. Reprogramar and Descartar each run in one transaction: they lock the
' document, change the promise row, append to fin_promesas_pago_historial only when something
' actually changes, and re-read the item through the same SELECT that Obtener uses. Every public
' entry point first passes the module through Normalizar, because the query builders compare it
' literally to "cxp". Condicion and FiltroSucursales read Sesion, so listing, locking checks and
' history all see the same company and branch scope.
Imports Npgsql

''' <summary>
''' Cronograma de cobro (CxC) y pago (CxP). El usuario ve por fecha
''' prometida y SIEMPRE acompanada de la original ("en teoria debia haber
''' venido a pagar el dia X y vino hoy").
'''
''' Mientras mas tiempo lleva vencido algo, mas alto sale en el calendario.
''' El vencimiento actual esta en ven_documentos.fecha_vencimiento;
''' fin_promesas_pago solo guarda lo que el usuario DESVIO. Por eso la
''' efectiva es COALESCE(promesa, fecha_vencimiento, fecha). Y reprogramar
''' solo guarda la prometida; la original no se toca nunca.
'''
''' El cambio al historial vive en este modulo.
''' </summary>
Public Class CronogramaPos

    ''' <summary>
    ''' Obtener requests one row more than this cap so it can tell when the list was cut. If 2001
    ''' rows come back, the last one is dropped and Tope is set to 2000.
    ''' </summary>
    Public Const TopeDocumentos As Integer = 2000

    ''' <summary>
    ''' Column order is fixed because Leer reads these fifteen columns by ordinal 0..14, and Obtener
    ''' sorts by ordinal 11 (1-based), which is the effective-date COALESCE. SqlItems replaces
    ''' {FOLIO} and {TERCERO_ID} before use.
    ''' </summary>
    Private Const Seleccion As String =
        "d.id, {FOLIO}, COALESCE(td.nombre, td.codigo), {TERCERO_ID}, COALESCE(t.nombre,''), d.sucursal_id, COALESCE(s.nombre,''), " &
        "d.fecha::date, d.fecha_vencimiento::date, p.fecha_promesa, COALESCE(p.fecha_promesa, d.fecha_vencimiento::date, d.fecha::date), " &
        "d.total, d.saldo, COALESCE(p.nota,''), COALESCE(p.descartado, FALSE)"

    ''' <summary>Normaliza el modulo. Nunca falla: todo lo que no sea cxp es cxc.</summary>
    Public Shared Function Normalizar(modulo As String) As String
        ' A null or blank module becomes "" and falls to cxc. Case and surrounding spaces are
        ' ignored, so " CXP " gives "cxp" and Nothing gives "cxc".
        Return If(String.Equals((If(modulo, "")).Trim, "cxp", StringComparison.OrdinalIgnoreCase), "cxp", "cxc")
    End Function

    Public Shared Function PermisoVer(modulo As String) As String
        ' Returns the permission key for viewing the calendar, chosen after normalization, so
        ' unknown modules map to the cxc key.
        Return If(Normalizar(modulo) = "cxp", "cxpPago", "cxcCobranza")
    End Function

    Public Shared Function PermisoReprogramar(modulo As String) As String
        Return If(Normalizar(modulo) = "cxp", "cxpReprogramar", "cxcReprogramar")
    End Function

    ''' <summary>
    ''' Restriccion por sucursales asignadas.
    ''' </summary>
    Private Shared Function FiltroSucursales(columna As String) As String
        ' There are three cases. Full access adds no restriction. An empty allowed list adds
        ' "1=0", which returns no rows instead of producing an invalid empty "IN ()". Otherwise
        ' the ids are joined, so {3,7} gives " AND d.sucursal_id IN (3,7)".
        If Sesion.AccesoTodasSucursales Then Return ""
        If Sesion.SucursalesPermitidas.Count = 0 Then Return " AND 1=0"
        Return " AND " & columna & " IN (" & String.Join(",", Sesion.SucursalesPermitidas) & ")"
    End Function

    ''' <summary>
    ''' Cargos vivos con saldo del modulo. El vencimiento vive en el documento
    ''' mismo. Se restringe a la empresa y a las sucursales del usuario.
    ''' </summary>
    Private Shared Function Condicion(modulo As String) As String
        ' Expects an already normalized module, since it compares against "cxp" literally. The
        ' fragment assumes the aliases d, td and s exist in the query, and every caller joins
        ' ven_tipos_documento as td and sis_sucursales as s.
        Return "td.afecta_cxc_cxp = TRUE AND td.naturaleza = 'CARGO' AND d.estatus = 'ABIERTO' AND d.saldo > 0 AND " &
            If(modulo = "cxp", "d.proveedor_id IS NOT NULL", "d.cliente_id IS NOT NULL") & Sesion.FragmentoFiltroEmpresa("s.empresa_id", True) & FiltroSucursales("d.sucursal_id")
    End Function

    Private Shared Function SqlItems(modulo As String) As String
        ' The same column name drives both the third-party id column and the join, so cxp reads
        ' proveedor_id from cat_proveedores and anything else reads cliente_id from cat_clientes.
        Dim terceroId = If(modulo = "cxp", "proveedor_id", "cliente_id")
        Dim tabla = If(modulo = "cxp", "cat_proveedores", "cat_clientes")
        ' The query ends in a WHERE clause, so callers append " AND ..." filters. The inner join
        ' to the third-party table drops documents without a matching row there. The LEFT JOIN
        ' keeps documents that have no promise, leaving the p columns null so the effective date
        ' falls back.
        Return "SELECT " & Seleccion.Replace("{FOLIO}", FolioDocumento.FragmentoSql("d")).Replace("{TERCERO_ID}", "d." & terceroId) & " FROM ven_documentos d " &
               "INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id " &
               "INNER JOIN sis_sucursales s ON s.id = d.sucursal_id " &
               "INNER JOIN " & tabla & " t ON t.id = d." & terceroId & " " &
               "LEFT JOIN fin_promesas_pago p ON p.documento_id = d.id " &
               "WHERE " & Condicion(modulo)
    End Function

    ''' <summary>
    ''' Maps by ordinal to Seleccion. Document id is read as Int64, third-party and branch ids as
    ''' Int32. Vencimiento and Promesa can be null. Efectiva is read without a null check and relies
    ''' on the COALESCE fallback to d.fecha.
    ''' </summary>
    Private Shared Function Leer(dr As NpgsqlDataReader) As CronogramaItemDTO
        Return New CronogramaItemDTO With {
            .DocumentoId = dr.GetInt64(0), .Folio = dr.GetString(1), .Tipo = dr.GetString(2),
            .TerceroId = dr.GetInt32(3), .Tercero = dr.GetString(4),
            .SucursalId = dr.GetInt32(5), .Sucursal = dr.GetString(6), .Fecha = dr.GetDateTime(7),
            .Vencimiento = If(dr.IsDBNull(8), Nothing, CType(dr.GetDateTime(8), Date?)),
            .Promesa = If(dr.IsDBNull(9), Nothing, CType(dr.GetDateTime(9), Date?)),
            .Efectiva = dr.GetDateTime(10),
            .Total = dr.GetDecimal(11), .Saldo = dr.GetDecimal(12),
            .Nota = dr.GetString(13), .Descartado = dr.GetBoolean(14)}
    End Function

    ''' <summary>
    ''' Lo que hay pendiente en el periodo: cargos vivos con saldo cuya fecha
    ''' efectiva cae dentro, mas lo atrasado si se pide. Los descartados vienen
    ''' marcados.
    ''' </summary>
    Public Shared Function Obtener(modulo As String, desde As Date, hasta As Date,
                                   Optional incluirAtrasados As Boolean = True) As CronogramaDTO
        modulo = Normalizar(modulo)
        ' Equal dates are accepted and mean a one-day period.
        If hasta < desde Then Throw New ArgumentException("El periodo termina antes de empezar.")
        Dim r As New CronogramaDTO With {.Modulo = modulo, .Desde = desde, .Hasta = hasta}
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The upper bound always applies; the lower bound is added only when incluirAtrasados
            ' is False. Example with desde = day 10 and hasta = day 20: an effective day 3 is
            ' included by default but excluded otherwise, and day 25 is never included. Ordering
            ' by effective date then d.id puts the oldest overdue first and keeps ties stable.
            Using cmd As New NpgsqlCommand(SqlItems(modulo) & " AND COALESCE(p.fecha_promesa, d.fecha_vencimiento::date, d.fecha::date) <= @hasta" & If(incluirAtrasados, "", " AND COALESCE(p.fecha_promesa, d.fecha_vencimiento::date, d.fecha::date) >= @desde") &
                            " ORDER BY 11, d.id LIMIT " & (TopeDocumentos + 1), cn)
                cmd.Parameters.AddWithValue("@hasta", hasta.Date)
                cmd.Parameters.AddWithValue("@desde", desde.Date)
                Using dr = cmd.ExecuteReader()
                    While dr.Read() : r.Items.Add(Leer(dr)) : End While
                End Using
            End Using
        End Using
        ' Reaching the extra row proves truncation. Removing it keeps the list at exactly
        ' TopeDocumentos items.
        If r.Items.Count > TopeDocumentos Then
            r.Items.RemoveAt(r.Items.Count - 1)
            r.Tope = TopeDocumentos
        End If
        Return r
    End Function

    ''' <summary>
    ''' Reprograma la promesa. Con Fecha nula es 'sin fecha': se borra la fila
    ''' y el documento queda como pendiente sin fecha. El historial se escribe
    ''' solo cuando la fecha cambia, tanto si queda como si se borra.
    ''' </summary>
    Public Shared Function Reprogramar(modulo As String, documentoId As Long,
                                       fecha As Date?, nota As String) As CronogramaItemDTO
        modulo = Normalizar(modulo)
        ' A null note becomes "", and the note is trimmed and cut to 200 characters before any
        ' write.
        nota = (If(nota, "")).Trim
        If nota.Length > 200 Then nota = nota.Substring(0, 200)
        ' Dates are compared by day, so the time is ignored. The allowed range is today up to
        ' today plus three years, both inclusive. A null date means removing the promise and is
        ' not range-checked.
        If fecha.HasValue Then
            If fecha.Value.Date < Date.Today Then Throw New InvalidOperationException("La fecha prometida no puede ser anterior a hoy.")
            If fecha.Value.Date > Date.Today.AddYears(3) Then Throw New InvalidOperationException("La fecha prometida esta demasiado lejos.")
        End If
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    Dim row As CronogramaItemDTO
                    ' Re-applies the module, open, balance, company and branch rules to this one
                    ' document. FOR UPDATE OF d locks only the document row, so a concurrent
                    ' Reprogramar or Descartar on the same document waits. A document that no
                    ' longer qualifies throws before anything is written.
                    Using cmd As New NpgsqlCommand("SELECT d.id FROM ven_documentos d " &
                            "INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id " &
                            "INNER JOIN sis_sucursales s ON s.id = d.sucursal_id " &
                            "WHERE d.id = @id AND " & Condicion(modulo) & " FOR UPDATE OF d", cn, tx)
                        cmd.Parameters.AddWithValue("@id", documentoId)
                        If cmd.ExecuteScalar Is Nothing Then Throw New InvalidOperationException("Ese documento ya no esta abierto, o no es de este modulo, o no es de tus sucursales.")
                    End Using
                    Dim anterior As Date? = Nothing
                    ' Locks the existing promise row, if any. No row or a null value leaves
                    ' anterior as Nothing.
                    Using cmd As New NpgsqlCommand("SELECT fecha_promesa FROM fin_promesas_pago WHERE documento_id = @id FOR UPDATE", cn, tx)
                        cmd.Parameters.AddWithValue("@id", documentoId)
                        Dim val As Object = cmd.ExecuteScalar
                        If val IsNot Nothing AndAlso Not IsDBNull(val) Then anterior = CDate(val).Date
                    End Using
                    ' Writes happen only when the date changes. Nothing to day 5 inserts; day 5 to
                    ' day 5 writes nothing, not even a different note; day 5 to Nothing deletes.
                    ' Each of the writing cases also logs history.
                    If anterior.HasValue <> fecha.HasValue OrElse (fecha.HasValue AndAlso anterior.Value <> fecha.Value.Date) Then
                        If fecha.HasValue Then
                            ' The upsert also clears descartado, so rescheduling puts a discarded
                            ' document back on the calendar. The stored note is replaced, and an
                            ' empty note stores null.
                            Using cmd As New NpgsqlCommand("INSERT INTO fin_promesas_pago (documento_id, fecha_promesa, usuario_id, nota, updated_at) " &
                                    "VALUES (@id, @f, @u, @n, CURRENT_TIMESTAMP) " &
                                    "ON CONFLICT (documento_id) DO UPDATE SET fecha_promesa = EXCLUDED.fecha_promesa, descartado = FALSE, " &
                                    "usuario_id = EXCLUDED.usuario_id, nota = EXCLUDED.nota, updated_at = CURRENT_TIMESTAMP", cn, tx)
                                cmd.Parameters.AddWithValue("@id", documentoId)
                                cmd.Parameters.AddWithValue("@f", fecha.Value.Date)
                                cmd.Parameters.AddWithValue("@u", Sesion.UsuarioActualID)
                                cmd.Parameters.AddWithValue("@n", If(nota <> "", CType(nota, Object), DBNull.Value))
                                cmd.ExecuteNonQuery()
                            End Using
                        Else
                            ' Deleting the row also drops its note and discarded flag. The
                            ' effective date then falls back to the due date or the document date.
                            Using cmd As New NpgsqlCommand("DELETE FROM fin_promesas_pago WHERE documento_id = @id", cn, tx)
                                cmd.Parameters.AddWithValue("@id", documentoId)
                                cmd.ExecuteNonQuery()
                            End Using
                        End If
                        ' Logs the old and new promise, where null means there was none, with the
                        ' same user and note as the change.
                        Using cmd As New NpgsqlCommand("INSERT INTO fin_promesas_pago_historial (documento_id, fecha_anterior, fecha_nueva, usuario_id, nota) " &
                                "VALUES (@id, @a, @n, @u, @nota)", cn, tx)
                            cmd.Parameters.AddWithValue("@id", documentoId)
                            cmd.Parameters.AddWithValue("@a", If(anterior.HasValue, CType(anterior.Value, Object), DBNull.Value))
                            cmd.Parameters.AddWithValue("@n", If(fecha.HasValue, CType(fecha.Value.Date, Object), DBNull.Value))
                            cmd.Parameters.AddWithValue("@u", Sesion.UsuarioActualID)
                            cmd.Parameters.AddWithValue("@nota", If(nota <> "", CType(nota, Object), DBNull.Value))
                            cmd.ExecuteNonQuery()
                        End Using
                    End If
                    row = Nothing
                    ' Re-reads inside the transaction so the returned item reflects the write. If
                    ' the SELECT finds nothing, the result is Nothing.
                    Using cmd As New NpgsqlCommand(SqlItems(modulo) & " AND d.id = @id", cn, tx)
                        cmd.Parameters.AddWithValue("@id", documentoId)
                        Using dr = cmd.ExecuteReader()
                            If dr.Read() Then row = Leer(dr)
                        End Using
                    End Using
                    tx.Commit()
                    Return row
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Saca un documento del calendario (o lo regresa) sin borrar nada: queda
    ''' a la espera indefinida, disponible para cuando vuelva. SI genera
    ''' historial cuando el estado cambia.
    ''' </summary>
    Public Shared Function Descartar(modulo As String, documentoId As Long, sacar As Boolean,
                                     nota As String) As CronogramaItemDTO
        modulo = Normalizar(modulo)
        nota = (If(nota, "")).Trim
        ' The note limit here is 150 characters, unlike Reprogramar's 200.
        If nota.Length > 150 Then nota = nota.Substring(0, 150)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Dim row As CronogramaItemDTO
                ' Reads the current effective date and discarded flag while locking the document.
                ' A document that fails Condicion throws before any write.
                Using cmd As New NpgsqlCommand("SELECT COALESCE(p.fecha_promesa, d.fecha_vencimiento::date, d.fecha::date), COALESCE(p.descartado, FALSE) FROM ven_documentos d " &
                        "INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id " &
                        "INNER JOIN sis_sucursales s ON s.id = d.sucursal_id " &
                        "LEFT JOIN fin_promesas_pago p ON p.documento_id = d.id " &
                        "WHERE d.id = @id AND " & Condicion(modulo) & " FOR UPDATE OF d", cn, tx)
                    cmd.Parameters.AddWithValue("@id", documentoId)
                    Dim efectivaActual As Date
                    Dim estabaDescartado As Boolean
                    Using dr = cmd.ExecuteReader()
                        If Not dr.Read() Then Throw New InvalidOperationException("Ese documento ya no esta abierto, o no es de este modulo, o no es de tus sucursales.")
                        efectivaActual = dr.GetDateTime(0).Date
                        estabaDescartado = dr.GetBoolean(1)
                    End Using
                    ' Acts only when the flag actually changes. Repeating the same request writes
                    ' nothing but still returns the item.
                    If estabaDescartado <> sacar Then
                        ' Without a promise row, it inserts one whose fecha_promesa is the current
                        ' effective date, so discarding does not move the document's date. On
                        ' conflict, the existing fecha_promesa is kept, and an empty (null) note
                        ' keeps the previous note through COALESCE.
                        Using cmdPromesa As New NpgsqlCommand("INSERT INTO fin_promesas_pago (documento_id, fecha_promesa, usuario_id, nota, descartado, updated_at) " &
                                "VALUES (@id, @f, @u, @n, @d, CURRENT_TIMESTAMP) " &
                                "ON CONFLICT (documento_id) DO UPDATE SET descartado = EXCLUDED.descartado, usuario_id = EXCLUDED.usuario_id, " &
                                "nota = COALESCE(EXCLUDED.nota, fin_promesas_pago.nota), updated_at = CURRENT_TIMESTAMP", cn, tx)
                            cmdPromesa.Parameters.AddWithValue("@id", documentoId)
                            cmdPromesa.Parameters.AddWithValue("@f", efectivaActual)
                            cmdPromesa.Parameters.AddWithValue("@u", Sesion.UsuarioActualID)
                            cmdPromesa.Parameters.AddWithValue("@n", If(nota <> "", CType(nota, Object), DBNull.Value))
                            cmdPromesa.Parameters.AddWithValue("@d", sacar)
                            cmdPromesa.ExecuteNonQuery()
                        End Using
                        ' The history text states the direction, and " · " plus the note is
                        ' appended only when a note was given.
                        Dim linea = If(sacar, "Descartado del calendario: queda hasta que vengan a cobrar", "Regresa al calendario") & If(nota = "", "", " · " & nota)
                        Using cmdHistorial As New NpgsqlCommand("INSERT INTO fin_promesas_pago_historial (documento_id, fecha_anterior, fecha_nueva, usuario_id, nota) " &
                                "VALUES (@id, @a, @n, @u, @nota)", cn, tx)
                            cmdHistorial.Parameters.AddWithValue("@id", documentoId)
                            cmdHistorial.Parameters.AddWithValue("@a", efectivaActual)
                            ' fecha_anterior is always the current effective date. fecha_nueva is
                            ' null when the document is taken out and equals that same date when
                            ' it returns, which marks the direction in the history.
                            cmdHistorial.Parameters.AddWithValue("@n", If(sacar, CType(DBNull.Value, Object), CType(efectivaActual, Object)))
                            cmdHistorial.Parameters.AddWithValue("@u", Sesion.UsuarioActualID)
                            cmdHistorial.Parameters.AddWithValue("@nota", linea)
                            cmdHistorial.ExecuteNonQuery()
                        End Using
                    End If
                End Using
                row = Nothing
                ' Same re-read as in Reprogramar, done before commit so the returned item matches
                ' the committed state.
                Using cmd As New NpgsqlCommand(SqlItems(modulo) & " AND d.id = @id", cn, tx)
                    cmd.Parameters.AddWithValue("@id", documentoId)
                    Using dr = cmd.ExecuteReader()
                        If dr.Read() Then row = Leer(dr)
                    End Using
                End Using
                tx.Commit()
                Return row
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Movimientos del documento, mas recientes primero, sin exigir que siga
    ''' pendiente: el texto queda por si revive. Cada movimiento va con la nota
    ''' y con el nombre del usuario que lo hizo.
    ''' </summary>
    Public Shared Function Historial(modulo As String, documentoId As Long) As List(Of CronogramaMovimientoDTO)
        ' The module is normalized only to pick the third-party column below.
        modulo = Normalizar(modulo)
        Dim r As New List(Of CronogramaMovimientoDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The user shown is the trimmed name if it is not empty, else the login, else "" when
            ' no user row matches the LEFT JOIN.
            Using cmd As New NpgsqlCommand("SELECT h.id, h.fecha_anterior, h.fecha_nueva, COALESCE(NULLIF(TRIM(u.nombre),''), u.usuario, ''), COALESCE(h.nota,''), h.created_at " &
                    "FROM fin_promesas_pago_historial h " &
                    "INNER JOIN ven_documentos d ON d.id = h.documento_id " &
                    "INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id " &
                    "INNER JOIN sis_sucursales s ON s.id = d.sucursal_id " &
                    "LEFT JOIN sis_usuarios u ON u.id = h.usuario_id " &
                    "WHERE h.documento_id = @id AND " & If(modulo = "cxp", "d.proveedor_id IS NOT NULL", "d.cliente_id IS NOT NULL") & Sesion.FragmentoFiltroEmpresa("s.empresa_id", True) & FiltroSucursales("d.sucursal_id") &
                    " ORDER BY h.id DESC", cn)
                cmd.Parameters.AddWithValue("@id", documentoId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        r.Add(New CronogramaMovimientoDTO With {
                            .Id = dr.GetInt64(0),
                            .FechaAnterior = If(dr.IsDBNull(1), Nothing, CType(dr.GetDateTime(1), Date?)),
                            .FechaNueva = If(dr.IsDBNull(2), Nothing, CType(dr.GetDateTime(2), Date?)),
                            .Usuario = dr.GetString(3), .Nota = dr.GetString(4), .Cuando = dr.GetDateTime(5)})
                    End While
                End Using
            End Using
        End Using
        Return r
    End Function

End Class
