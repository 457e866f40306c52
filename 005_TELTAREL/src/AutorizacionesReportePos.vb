' Writes and reads the records of manual authorizations in PostgreSQL through Npgsql.
' RegistrarAutorizacion inserts one row into sis_autorizaciones, storing missing optional values
' as SQL NULL, and then writes the reason to Bitacora under a module name chosen from the inputs.
' DelTurno reads the authorizations of one cash-register shift from the view v_autorizaciones_pos
' into DTOs, and ObtenerAutorizaciones fills a DataTable for a date range with an optional text
' filter. Each method opens and disposes its own connection, so the methods share no state and
' need no calling order.
Imports Npgsql

' ============================================================
'  Reporte de Autorizaciones
' ------------------------------------------------------------
'  Registro y bitacora read-only de las autorizaciones
'  administrativas manuales realizadas dentro del sistema.
' ============================================================
Public Module AutorizacionesReportePos

    ' ---- DTO: fila de la bitacora de autorizaciones ----
    Public Class AutorizacionTurnoDTO
        Public Property Fecha As Date
        ''' <summary>
        ''' The string properties start as "", so a row built without them, like the fallback row in
        ''' DelTurno, holds no Nothing values.
        ''' </summary>
        Public Property Resultado As String = ""
        Public Property Operacion As String = ""
        Public Property Solicito As String = ""
        Public Property Autorizo As String = ""
        Public Property ValorOriginal As String = ""
        Public Property ValorNuevo As String = ""
    End Class

    ' Registra una autorizacion manual. Persiste el registro completo en
    ' sis_autorizaciones y deja la misma razon en la bitacora del sistema.
    '   tipoDocumentoId / tipoDocumentoCodigo  -> el documento donde ocurrio
    '   cajaId / ficha                         -> el punto de venta, desde
    '                                             el que se hizo el intento
    '   usuarioSolicitoId                      -> quien solicito la
    '                                             autorizacion
    '   entidad / entidadId                    -> campo o articulo librado
    '   valorOriginal / valorNuevo             -> valor antes y despues
    Public Sub RegistrarAutorizacion(tipoDocumentoId As Integer?, _
                                     tipoDocumentoCodigo As String, _
                                     motivo As String, _
                                     usuarioSolicitoId As Integer, _
                                     usuarioAutorizoId As Integer, _
                                     usuarioAutorizoNombre As String, _
                                     entidad As String, _
                                     entidadId As String, _
                                     valorOriginal As String, _
                                     valorNuevo As String, _
                                     detalle As String, _
                                     Optional documentoId As Long? = Nothing, _
                                     Optional cajaId As Integer? = Nothing, _
                                     Optional ficha As String = Nothing)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand( _
                "INSERT INTO sis_autorizaciones" & vbLf & _
                "(tipo_documento_id, tipo_documento_codigo, motivo, usuario_solicito_id, usuario_autorizo_id, entidad, entidad_id, valor_original, valor_nuevo, detalle, documento_id, caja_id, ficha)" & vbLf & _
                "VALUES (@td,@tc,@m,@us,@ua,@e,@eid,@vo,@vn,@d,@doc,@caja,@fic)", cn)
                ' A ficha that is Nothing, empty or whitespace is stored as NULL; otherwise it is
                ' trimmed and bound as Char. Npgsql binds these parameters by name, so the order
                ' in which they are added does not need to match the column list.
                cmd.Parameters.Add("@fic", NpgsqlTypes.NpgsqlDbType.Char).Value = If(String.IsNullOrWhiteSpace(ficha), DBNull.Value, CType(ficha.Trim(), Object))
                cmd.Parameters.AddWithValue("@td", If(tipoDocumentoId.HasValue, CType(tipoDocumentoId.Value, Object), DBNull.Value))
                ' For these text values, only Nothing or "" becomes NULL; a whitespace-only value
                ' is stored as given.
                cmd.Parameters.AddWithValue("@tc", If(Not String.IsNullOrEmpty(tipoDocumentoCodigo), CType(tipoDocumentoCodigo, Object), DBNull.Value))
                ' motivo and usuarioAutorizoId are bound as given, with no NULL substitution.
                cmd.Parameters.AddWithValue("@m", motivo)
                ' A requester id of 0 means there is no requester and is stored as NULL, which the
                ' LEFT JOIN on the requester in both readers tolerates.
                cmd.Parameters.AddWithValue("@us", If(usuarioSolicitoId = 0, DBNull.Value, CType(usuarioSolicitoId, Object)))
                ' ObtenerAutorizaciones joins the authorizer with an INNER JOIN, so a row whose id
                ' has no sis_usuarios match is left out of that report.
                cmd.Parameters.AddWithValue("@ua", usuarioAutorizoId)
                cmd.Parameters.AddWithValue("@e", If(Not String.IsNullOrEmpty(entidad), CType(entidad, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@eid", If(Not String.IsNullOrEmpty(entidadId), CType(entidadId, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@vo", If(Not String.IsNullOrEmpty(valorOriginal), CType(valorOriginal, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@vn", If(Not String.IsNullOrEmpty(valorNuevo), CType(valorNuevo, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@d", If(Not String.IsNullOrEmpty(detalle), CType(detalle, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@doc", If(documentoId.HasValue, CType(documentoId.Value, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@caja", If(cajaId.HasValue, CType(cajaId.Value, Object), DBNull.Value))
                ' The insert runs before the Bitacora call, so if it throws, nothing is written to
                ' the log.
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' Picks the first non-blank of the document code and the entity, or else the table name.
        ' For example, a code of "" and an entity of "precio" give "precio", and two blank values
        ' give "sis_autorizaciones".
        Dim modulo = If(Not String.IsNullOrWhiteSpace(tipoDocumentoCodigo), tipoDocumentoCodigo, If(Not String.IsNullOrWhiteSpace(entidad), entidad, "sis_autorizaciones"))
        Bitacora.RegistrarBitacora("AUTORIZACION", modulo, entidadId, motivo & " - autorizo: " & usuarioAutorizoNombre)
    End Sub

    ' Las autorizaciones registradas durante la sesion (turno) de caja,
    ' leidas de la vista v_autorizaciones_pos en orden de fecha.
    Public Function DelTurno(cajaSesionId As Long) As List(Of AutorizacionTurnoDTO)
        Dim lista As New List(Of AutorizacionTurnoDTO)
        ' Any failure turns into one extra row with Resultado "NEGADA" that carries the exception
        ' message, so callers always get a list. Rows already read before the failure stay ahead
        ' of that row.
        Try
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                ' COALESCE lets GetString read the text columns without DBNull checks. fecha and
                ' resultado are not coalesced, so a NULL in either one throws and ends in the
                ' catch.
                Dim sql = _
                    "SELECT v.fecha, v.resultado, COALESCE(v.operacion,''), COALESCE(us.nombre,''), COALESCE(ua.nombre,'')," & vbLf & _
                    "       COALESCE(v.valor_original,''), COALESCE(v.valor_nuevo,'')" & vbLf & _
                    "FROM v_autorizaciones_pos v" & vbLf & _
                    "LEFT JOIN sis_usuarios us ON us.id = v.solicito_id" & vbLf & _
                    "LEFT JOIN sis_usuarios ua ON ua.id = v.autorizo_id" & vbLf & _
                    "WHERE v.turno_id = @t" & vbLf & _
                    "ORDER BY v.fecha"
                Using cmd As New NpgsqlCommand(sql, cn)
                    ' The session id is matched against the view's turno_id column.
                    cmd.Parameters.AddWithValue("@t", cajaSesionId)
                    Using dr = cmd.ExecuteReader()
                        While dr.Read()
                            lista.Add(New AutorizacionTurnoDTO With { _
                                .Fecha = dr.GetDateTime(0), _
                                .Resultado = dr.GetString(1), _
                                .Operacion = dr.GetString(2), _
                                .Solicito = dr.GetString(3), _
                                .Autorizo = dr.GetString(4), _
                                .ValorOriginal = dr.GetString(5), _
                                .ValorNuevo = dr.GetString(6)})
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Si la vista no existe aun (esquema no actualizado), no rompemos
            ' el recibo; solo informamos que no se pudieron leer.
            lista.Add(New AutorizacionTurnoDTO With { _
                .Fecha = Date.Now, .Resultado = "NEGADA", _
                .Operacion = "(no se pudieron leer las autorizaciones del turno: " & ex.Message & ")"})
        End Try
        Return lista
    End Function

    ''' <summary>
    ''' Unlike DelTurno, this method has no Try, so connection and query errors reach the caller.
    ''' </summary>
    Public Function ObtenerAutorizaciones(desde As Date, hasta As Date, filtro As String) As DataTable
        Dim dt As New DataTable
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Both bounds are passed as .Date and the upper bound is hasta plus one day,
            ' exclusive, so every whole day from desde through hasta is included. When desde
            ' equals hasta, the result covers that entire day.
            Dim sql = _
                "SELECT a.fecha, a.tipo_documento_codigo tipo, a.motivo, us.nombre solicito, ua.nombre autorizo, " & _
                "COALESCE(a.documento_id::text,'') documento, COALESCE(c.codigo,'') caja, a.valor_original, a.valor_nuevo, a.detalle" & vbLf & _
                "FROM sis_autorizaciones a" & vbLf & _
                "LEFT JOIN sis_usuarios us ON us.id = a.usuario_solicito_id" & vbLf & _
                "INNER JOIN sis_usuarios ua ON ua.id = a.usuario_autorizo_id" & vbLf & _
                "LEFT JOIN cat_cajas c ON c.id = a.caja_id" & vbLf & _
                "WHERE a.fecha >= @desde AND a.fecha < (@hasta + INTERVAL '1 DAY')" & _
                If(Not String.IsNullOrEmpty(filtro), " AND (sin_acentos(a.tipo_documento_codigo::text) ILIKE sin_acentos(@f) OR sin_acentos(a.motivo::text) ILIKE sin_acentos(@f) OR sin_acentos(us.nombre::text) ILIKE sin_acentos(@f) OR sin_acentos(ua.nombre::text) ILIKE sin_acentos(@f))", "") & _
                vbLf & "ORDER BY a.fecha DESC"
            ' The filter clause is added to the SQL only for a non-empty filtro, the same
            ' condition that adds @f below. Otherwise the query would reference a parameter that
            ' does not exist. Both sides of each ILIKE go through sin_acentos.
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                ' Wrapping the text in % makes a substring match on the type code, reason or
                ' either user name. Any % or _ typed in filtro also acts as an ILIKE wildcard.
                If Not String.IsNullOrEmpty(filtro) Then da.SelectCommand.Parameters.AddWithValue("@f", "%" & filtro & "%")
                da.Fill(dt)
            End Using
        End Using
        ' Rows come back newest first, the reverse of DelTurno's ascending order.
        Return dt
    End Function

End Module
