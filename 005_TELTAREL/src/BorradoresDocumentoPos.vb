' Keeps unfinished document captures as rows of sis_documentos_borrador so they can be resumed
' later. A draft counts as pending while documento_id IS NULL. Guardar updates or inserts a draft,
' Listar and CapturasAbiertas read pending drafts, MarcarConvertido links a draft to its final
' document, and Descartar deletes a pending one. Each query appends Sesion.FragmentoFiltroEmpresa
' with the draft's empresa column, so reads and writes share the same company condition.
Imports Npgsql

''' <summary>Borradores generales de documentos: una captura que se sale sin timbrar
''' queda guardada en el servidor para reanudarse desde cualquier PC.</summary>
Public Module BorradoresDocumentoPos

    Public Function Guardar(ByVal req As GuardarBorradorRequestDTO) As Long
        ' The document type is the only required field, because Listar looks drafts up by it.
        If req Is Nothing OrElse String.IsNullOrWhiteSpace(req.TipoDocumentoCodigo) Then _
            Throw New ArgumentException("Un borrador necesita saber de que documento es.")
        Using cn As NpgsqlConnection = ObtenerConexion()
            cn.Open()
            ' An update is only attempted for Id > 0. If it touches no row (already converted,
            ' deleted, or outside the company fragment), execution falls through to the INSERT.
            ' For example, saving Id 15 after it was converted creates a new row and returns its
            ' new id, so callers must keep the returned id.
            If req.Id.HasValue AndAlso req.Id.Value > 0 Then
                Using cmd As New NpgsqlCommand("UPDATE sis_documentos_borrador
                        SET titulo=@t, total=@tot, renglones_cuenta=@n, cabecera=@cab, renglones=@ren,
                            sucursal_id=@suc, actualizado_en=CURRENT_TIMESTAMP
                      WHERE id=@id AND documento_id IS NULL" & Sesion.FragmentoFiltroEmpresa("empresa_id", False), cn)
                    ' Parametros supplies the fields shared with the INSERT; @id is added
                    ' separately because only the UPDATE uses it.
                    Parametros(cmd, req)
                    cmd.Parameters.AddWithValue("@id", req.Id.Value)
                    If cmd.ExecuteNonQuery() > 0 Then Return req.Id.Value
                End Using
            End If
            Using cmd As New NpgsqlCommand("INSERT INTO sis_documentos_borrador
                   (empresa_id, tipo_documento_codigo, sucursal_id, usuario_id, titulo, total,
                    renglones_cuenta, cabecera, renglones)
                 VALUES (@emp, @tipo, @suc, @usr, @t, @tot, @n, @cab, @ren) RETURNING id", cn)
                Parametros(cmd, req)
                ' Company ids below 1 are stored as 1.
                cmd.Parameters.AddWithValue("@emp", Math.Max(1, Sesion.EmpresaActivaId))
                cmd.Parameters.AddWithValue("@tipo", req.TipoDocumentoCodigo)
                ' The session user wins when it is positive; otherwise the request's UsuarioId is
                ' stored.
                cmd.Parameters.AddWithValue("@usr", If(Sesion.UsuarioActualID > 0, Sesion.UsuarioActualID, req.UsuarioId))
                ' RETURNING id makes ExecuteScalar return the new row's id.
                Return Convert.ToInt64(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    Private Sub Parametros(ByVal cmd As NpgsqlCommand, ByVal req As GuardarBorradorRequestDTO)
        ' A Nothing title becomes "", and surrounding spaces are removed.
        cmd.Parameters.AddWithValue("@t", If(req.Titulo, "").Trim())
        cmd.Parameters.AddWithValue("@tot", req.Total)
        cmd.Parameters.AddWithValue("@n", req.RenglonesCuenta)
        ' Without a branch the column gets NULL; CObj gives both If branches type Object.
        cmd.Parameters.AddWithValue("@suc", If(req.SucursalId.HasValue, CObj(req.SucursalId.Value), DBNull.Value))
        ' The explicit Jsonb type sends the text as jsonb, so the server rejects text that is not
        ' valid JSON. Nothing becomes '{}' for the header and '[]' for the rows.
        cmd.Parameters.Add(New NpgsqlParameter("@cab", NpgsqlTypes.NpgsqlDbType.Jsonb) With {.Value = If(req.CabeceraJson, "{}")})
        cmd.Parameters.Add(New NpgsqlParameter("@ren", NpgsqlTypes.NpgsqlDbType.Jsonb) With {.Value = If(req.RenglonesJson, "[]")})
    End Sub

    Public Function Listar(ByVal tipoDocumentoCodigo As String) As List(Of BorradorDTO)
        Dim lista As New List(Of BorradorDTO)
        Using cn As NpgsqlConnection = ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT b.id, b.tipo_documento_codigo, b.sucursal_id, b.usuario_id,
                        COALESCE(u.nombre, ''), b.titulo, b.total, b.renglones_cuenta,
                        b.cabecera::text, b.renglones::text, b.actualizado_en
                   FROM sis_documentos_borrador b
                   LEFT JOIN sis_usuarios u ON u.id = b.usuario_id
                  WHERE b.documento_id IS NULL AND b.tipo_documento_codigo = @tipo" & Sesion.FragmentoFiltroEmpresa("b.empresa_id", False) & "
                  ORDER BY b.actualizado_en DESC", cn)
                ' Nothing is treated as "", which matches no draft saved through Guardar, since
                ' Guardar refuses blank type codes.
                cmd.Parameters.AddWithValue("@tipo", If(tipoDocumentoCodigo, ""))
                Using dr As NpgsqlDataReader = cmd.ExecuteReader
                    While dr.Read()
                        ' Columns are read by position, so the select list order must match.
                        ' COALESCE yields "" when the draft's user has no row in sis_usuarios.
                        lista.Add(New BorradorDTO With {
                            .Id = dr.GetInt64(0), .TipoDocumentoCodigo = dr.GetString(1),
                            .SucursalId = If(dr.IsDBNull(2), CType(Nothing, Integer?), dr.GetInt32(2)),
                            .UsuarioId = dr.GetInt32(3), .UsuarioNombre = dr.GetString(4),
                            .Titulo = dr.GetString(5), .Total = dr.GetDecimal(6),
                            .RenglonesCuenta = dr.GetInt32(7), .CabeceraJson = dr.GetString(8),
                            .RenglonesJson = dr.GetString(9), .ActualizadoEn = dr.GetDateTime(10)})
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>El documento ya se timbro/registro: el Borrador desaparece.</summary>
    Public Sub MarcarConvertido(ByVal id As Long, ByVal documentoId As Long)
        ' Non-positive ids are ignored without error.
        If id <= 0 Then Return
        Using cn As NpgsqlConnection = ObtenerConexion()
            cn.Open()
            ' There is no documento_id IS NULL condition, so marking an already converted draft
            ' replaces its documento_id. Once set, the draft no longer appears in Listar or
            ' CapturasAbiertas, and Guardar and Descartar no longer touch it.
            Using cmd As New NpgsqlCommand("UPDATE sis_documentos_borrador SET documento_id=@doc, actualizado_en=CURRENT_TIMESTAMP
                  WHERE id=@id" & Sesion.FragmentoFiltroEmpresa("empresa_id", False), cn)
                cmd.Parameters.AddWithValue("@id", id)
                cmd.Parameters.AddWithValue("@doc", documentoId)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Function Descartar(ByVal id As Long) As Boolean
        ' Returns False for a non-positive id and also for an unknown, converted or out-of-company
        ' draft, because then no row is deleted.
        If id <= 0 Then Return False
        Using cn As NpgsqlConnection = ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("DELETE FROM sis_documentos_borrador WHERE id=@id AND documento_id IS NULL" & Sesion.FragmentoFiltroEmpresa("empresa_id", False), cn)
                cmd.Parameters.AddWithValue("@id", id)
                Return cmd.ExecuteNonQuery() > 0
            End Using
        End Using
    End Function

    ''' <summary>Capturas de documentos que <b>quedaron abiertas</b> recientemente
    ''' (ultimos 30 minutos) —cuya pestana se cerro sin timbrar— para levantar
    ''' el aviso flotante. Pocos campos: una captura de varios renglones pesa de mas;
    ''' el detalle se jala completo al reanudar.</summary>
    Public Function CapturasAbiertas() As List(Of BorradorDTO)
        Dim lista As New List(Of BorradorDTO)
        Using cn As NpgsqlConnection = ObtenerConexion()
            cn.Open()
            ' The literal '{}' and '[]' keep the column positions identical to Listar, so
            ' actualizado_en is still ordinal 10. The 30-minute window uses actualizado_en, which
            ' every successful Guardar update refreshes.
            Using cmd As New NpgsqlCommand("SELECT b.id, b.tipo_documento_codigo, b.sucursal_id, b.usuario_id,
                        COALESCE(u.nombre, ''), b.titulo, b.total, b.renglones_cuenta,
                        '{}', '[]', b.actualizado_en
                   FROM sis_documentos_borrador b
                   LEFT JOIN sis_usuarios u ON u.id = b.usuario_id
                  WHERE b.documento_id IS NULL
                    AND b.actualizado_en > CURRENT_TIMESTAMP - INTERVAL '30 minutes'" & Sesion.FragmentoFiltroEmpresa("b.empresa_id", False) & "
                  ORDER BY b.actualizado_en DESC", cn)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader
                    While dr.Read()
                        ' The JSON properties are not assigned, so they keep their defaults "{}"
                        ' and "[]" until the full draft is loaded.
                        lista.Add(New BorradorDTO With {
                            .Id = dr.GetInt64(0), .TipoDocumentoCodigo = dr.GetString(1),
                            .SucursalId = If(dr.IsDBNull(2), CType(Nothing, Integer?), dr.GetInt32(2)),
                            .UsuarioId = dr.GetInt32(3), .UsuarioNombre = dr.GetString(4),
                            .Titulo = dr.GetString(5), .Total = dr.GetDecimal(6),
                            .RenglonesCuenta = dr.GetInt32(7), .ActualizadoEn = dr.GetDateTime(10)})
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>DTO de salida: una captura que quedo abierta (por ejemplo cerro la
    ''' pestana sin timbrar) y sigue viva en la base de datos.</summary>
    Public Class BorradorDTO
        Public Property Id As Long
        Public Property TipoDocumentoCodigo As String = ""
        ''' <summary>
        ''' Nothing when the stored sucursal_id is NULL.
        ''' </summary>
        Public Property SucursalId As Integer?
        Public Property UsuarioId As Integer
        Public Property UsuarioNombre As String = ""
        Public Property Titulo As String = ""
        Public Property Total As Decimal
        Public Property RenglonesCuenta As Integer
        Public Property CabeceraJson As String = "{}"
        Public Property RenglonesJson As String = "[]"
        Public Property ActualizadoEn As DateTime
    End Class

    ''' <summary>DTO de entrada para guardar o reactualizar un borrador. Id nulo crea
    ''' un Borrador nuevo; si trae Id, sobreescribe el mismo.</summary>
    Public Class GuardarBorradorRequestDTO
        ''' <summary>
        ''' Nothing or a value of 0 or less makes Guardar insert a new draft.
        ''' </summary>
        Public Property Id As Long?
        Public Property TipoDocumentoCodigo As String = ""
        Public Property SucursalId As Integer?
        ''' <summary>
        ''' Used only when the session has no positive user id.
        ''' </summary>
        Public Property UsuarioId As Integer
        ''' <summary>Texto para elegir cual captura continuar.</summary>
        Public Property Titulo As String = ""
        Public Property Total As Decimal
        Public Property RenglonesCuenta As Integer
        Public Property CabeceraJson As String = "{}"
        Public Property RenglonesJson As String = "[]"
    End Class

End Module
