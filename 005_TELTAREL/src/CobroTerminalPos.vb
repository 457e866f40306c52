' Records and tracks payments taken on bank card terminals, from choosing the terminal to linking
' an approved payment to the document it pays. ResolverParaCobro picks the caja's terminal and
' reports whether it can be driven remotely. Cobrar inserts a PENDIENTE row, sends it to the
' acquirer and stores the acquirer's request id, or marks the row ERROR. Consultar and Cancelar
' later use that request id. AmarrarDocumento and ObtenerHuerfanos work only on COMPLETADO rows.
' Each public method opens its own connection, and the only shared state is the read-only
' Adquirentes array that every acquirer lookup searches.
Imports Npgsql

''' <summary>Cobros hechos con terminal bancaria (ven_cobros_terminal). Una terminal de la caja
''' (cat_terminales_bancarias) es MANUAL (se cobra en el aparato y se captura la referencia) o
''' integrada con un adquirente (IAdquirenteTerminal, hoy Clip): el cobro se manda al aparato y se
''' consulta hasta que termina. Un cobro aprobado paga un solo documento; el que no lo tiene es
''' huerfano. Las credenciales de cada adquirente viven en tes_credenciales_terminal, con el token
''' cifrado.</summary>
Public Module CobroTerminalPos

    ''' <summary>
    ''' The queries also fall back to the literal 'MANUAL' when a terminal's proveedor is null or
    ''' empty, so this value and those SQL literals must stay identical.
    ''' </summary>
    Public Const ProveedorManual As String = "MANUAL"

    ''' <summary>
    ''' Acquirer codes that are not in this array are treated as unavailable, even when a terminal
    ''' row names them.
    ''' </summary>
    Private ReadOnly Adquirentes As IAdquirenteTerminal() = {New ClipTerminalPos()}

    ''' <summary>
    ''' Leer reads these columns by position, so their order must match it. The COALESCE calls keep
    ''' text columns non-null for GetString, and actualizado_en falls back to fecha.
    ''' </summary>
    Private Const SqlCobro As String =
        "SELECT id, terminal_id, COALESCE(proveedor,''), COALESCE(referencia,''), COALESCE(solicitud_id,''), importe, COALESCE(propina,0), COALESCE(estado,'')," &
        " COALESCE(autorizacion,''), COALESCE(mensaje,''), documento_id, fecha, COALESCE(actualizado_en, fecha) FROM ven_cobros_terminal"

    ''' <summary>
    ''' ConfigurarTerminal checks its upper-cased input against this list with Contains, which is an
    ''' exact string match against MANUAL and each acquirer's Codigo.
    ''' </summary>
    Public Function ProveedoresDisponibles() As List(Of String)
        Dim l As New List(Of String) From {ProveedorManual}
        l.AddRange(Adquirentes.Select(Function(a) a.Codigo))
        Return l
    End Function

    Private Function Adquirente(codigo As String) As IAdquirenteTerminal
        ' A null code is treated as "", and the code is trimmed and compared case-insensitively.
        ' The result is Nothing when no acquirer matches.
        Return Adquirentes.FirstOrDefault(Function(a) String.Equals(a.Codigo, If(codigo, "").Trim(), StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>Token (descifrado), webhook y si esta activo el adquirente; Nothing si no hay credencial.</summary>
    Private Function Credencial(cn As NpgsqlConnection, proveedor As String) As (Token As String, Webhook As String, Activo As Boolean)?
        ' Applying upper on both sides makes the lookup case-insensitive. If several rows match,
        ' only the first one read is used, and its stored token goes through Cifrado.Descifrar
        ' before it is returned.
        Using cmd As New NpgsqlCommand("SELECT COALESCE(token,''), COALESCE(webhook_url,''), COALESCE(activo,false) FROM tes_credenciales_terminal WHERE upper(proveedor)=upper(@p)", cn)
            cmd.Parameters.AddWithValue("@p", proveedor)
            Using dr = cmd.ExecuteReader()
                ' This yields an empty nullable, which is why every caller tests HasValue before
                ' using Value.
                If Not dr.Read() Then Return Nothing
                Return (Cifrado.Descifrar(dr.GetString(0)), dr.GetString(1), dr.GetBoolean(2))
            End Using
        End Using
    End Function

    ''' <summary>La terminal con que se cobra esa forma de pago en la caja (o, sin caja, en la
    ''' sucursal): la de esa forma antes que la de todas las formas, la de omision primero. Dice si
    ''' esta integrada y, si no, por que.</summary>
    Public Function ResolverParaCobro(cajaId As Integer?, formaPagoId As Integer, sucursalId As Integer) As TerminalParaCobroDTO
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim r As New TerminalParaCobroDTO()
            ' Ordering by (forma_pago_id IS NULL) puts false first, so a terminal bound to this
            ' payment form beats a catch-all terminal. Next come es_default terminals, then the
            ' lowest id. The inner join means a terminal without a repository is never chosen, and
            ' a null activo counts as active.
            Using cmd As New NpgsqlCommand(
                "SELECT t.id, COALESCE(NULLIF(t.proveedor,''),'MANUAL'), COALESCE(t.serial_pos,''), COALESCE(r.nombre,''), COALESCE(b.nombre,'')" &
                " FROM cat_terminales_bancarias t JOIN cat_cajas c ON c.id = t.caja_id JOIN tes_repositorios_financieros r ON r.id = t.repositorio_id" &
                " LEFT JOIN cat_bancos b ON b.id = r.banco_id" &
                " WHERE COALESCE(t.activo,true) AND (t.forma_pago_id=@f OR t.forma_pago_id IS NULL) AND " & If(cajaId.HasValue, "t.caja_id=@c", "c.sucursal_id=@s") &
                " ORDER BY (t.forma_pago_id IS NULL), t.es_default DESC, t.id LIMIT 1", cn)
                ' All three parameters are always added, but only the one that the caja condition
                ' put into the SQL is used. A null cajaId becomes 0 here and is then unused.
                cmd.Parameters.AddWithValue("@f", formaPagoId)
                cmd.Parameters.AddWithValue("@c", cajaId.GetValueOrDefault())
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Using dr = cmd.ExecuteReader()
                    ' Without a row, only Motivo is set, so Integrada and TerminalId keep their
                    ' defaults.
                    If Not dr.Read() Then
                        r.Motivo = "No hay terminal configurada para esta forma de pago" & If(cajaId.HasValue, " en esta caja.", " en la sucursal.")
                        Return r
                    End If
                    ' The provider is upper-cased so it compares equal to ProveedorManual.
                    r.TerminalId = dr.GetInt32(0) : r.Proveedor = dr.GetString(1).ToUpperInvariant() : r.SerialPos = dr.GetString(2)
                    r.RepositorioNombre = dr.GetString(3) : r.BancoNombre = dr.GetString(4)
                End Using
            End Using
            ' The checks run in this order: manual, acquirer not registered, blank serial, missing
            ' or inactive credential or empty token. Integrada becomes True only when all of them
            ' pass, and in that case Motivo is left unset.
            If r.Proveedor = ProveedorManual Then
                r.Motivo = "Terminal manual: cobra en el aparato y captura la referencia."
            ElseIf Adquirente(r.Proveedor) Is Nothing Then
                r.Motivo = "El adquirente " & r.Proveedor & " no esta disponible en este servidor."
            ElseIf r.SerialPos = "" Then
                r.Motivo = "La terminal no tiene numero de serie configurado."
            Else
                Dim cred = Credencial(cn, r.Proveedor)
                If Not cred.HasValue OrElse Not cred.Value.Activo OrElse cred.Value.Token = "" Then
                    r.Motivo = "Faltan las credenciales activas de " & r.Proveedor & "."
                Else
                    r.Integrada = True
                End If
            End If
            Return r
        End Using
    End Function

    ''' <summary>Manda el cobro a la terminal integrada. El cobro nace PENDIENTE; si el
    ''' adquirente falla queda en ERROR con su mensaje.</summary>
    Public Function Cobrar(req As CobroTerminalSolicitudDTO) As CobroTerminalDTO
        ' Both amount checks run before any database access. A null request gets the same message
        ' as a non-positive amount.
        If req Is Nothing OrElse req.Importe <= 0D Then Throw New ArgumentException("El importe del cobro debe ser mayor a cero.")
        If req.Propina < 0D Then Throw New ArgumentException("La propina no puede ser negativa.")
        Dim id As Long
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim proveedor = "", serial = ""
            ' The terminal must exist and be active, with a null activo counting as active.
            Using cmd As New NpgsqlCommand("SELECT COALESCE(NULLIF(proveedor,''),'MANUAL'), COALESCE(serial_pos,'') FROM cat_terminales_bancarias WHERE id=@t AND COALESCE(activo,true)", cn)
                cmd.Parameters.AddWithValue("@t", req.TerminalId)
                Using dr = cmd.ExecuteReader()
                    If Not dr.Read() Then Throw New InvalidOperationException("La terminal no existe o esta inactiva.")
                    proveedor = dr.GetString(0).ToUpperInvariant() : serial = dr.GetString(1)
                End Using
            End Using
            Dim adq = Adquirente(proveedor)
            ' Manual terminals also stop here, because MANUAL is never among the registered
            ' acquirers.
            If adq Is Nothing Then Throw New InvalidOperationException("La terminal no esta integrada: cobra en el aparato y captura la referencia.")
            Dim cred = Credencial(cn, proveedor)
            If Not cred.HasValue OrElse Not cred.Value.Activo OrElse cred.Value.Token = "" Then Throw New InvalidOperationException("Faltan las credenciales activas de " & proveedor & ".")
            ' The row is inserted before the acquirer is called, so its id can go into the
            ' reference sent to the terminal and a failed send still leaves a record. Amounts are
            ' rounded to two decimals with banker's rounding, so 10.005 becomes 10.00 and 10.015
            ' becomes 10.02.
            Using cmd As New NpgsqlCommand(
                "INSERT INTO ven_cobros_terminal (terminal_id, proveedor, referencia, importe, propina, estado, caja_sesion_id, usuario_id, fecha, actualizado_en)" &
                " VALUES (@t, @p, @r, @i, @pr, 'PENDIENTE', @s, @u, CURRENT_TIMESTAMP, CURRENT_TIMESTAMP) RETURNING id", cn)
                cmd.Parameters.AddWithValue("@t", req.TerminalId)
                cmd.Parameters.AddWithValue("@p", proveedor)
                cmd.Parameters.AddWithValue("@r", If(req.Referencia, ""))
                cmd.Parameters.AddWithValue("@i", Math.Round(req.Importe, 2))
                cmd.Parameters.AddWithValue("@pr", Math.Round(req.Propina, 2))
                ' A missing caja session is stored as NULL.
                cmd.Parameters.AddWithValue("@s", If(req.CajaSesionId.HasValue, CObj(req.CajaSesionId.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@u", req.UsuarioId)
                id = Convert.ToInt64(cmd.ExecuteScalar())
            End Using
            Try
                ' The reference sent is the caller's reference plus " #" and the row id, so "Mesa
                ' 4" with id 57 becomes "Mesa 4 #57", and an empty reference becomes " #57".
                Dim solicitud = adq.Cobrar(cred.Value.Token, serial, Math.Round(req.Importe, 2), Math.Round(req.Propina, 2), If(req.Referencia, "") & " #" & id, cred.Value.Webhook)
                ' The state stays PENDIENTE, and the returned request id is saved for Consultar
                ' and Cancelar.
                Actualizar(cn, id, "PENDIENTE", Nothing, "Enviado a la terminal.", solicitud)
            Catch ex As Exception
                ' Any exception is absorbed here and marks the row ERROR with at most 300
                ' characters of message. No solicitud_id is stored, so Consultar will return this
                ' row unchanged.
                Actualizar(cn, id, "ERROR", Nothing, Left(ex.Message, 300), Nothing)
            End Try
        End Using
        ' The row is read back on a fresh connection after this one has closed.
        Return Obtener(id)
    End Function

    ''' <summary>
    ''' A Nothing autorizacion, mensaje or solicitudId keeps the stored value through COALESCE,
    ''' while estado is always overwritten. The explicit Text type lets a DBNull value work inside
    ''' COALESCE.
    ''' </summary>
    Private Sub Actualizar(cn As NpgsqlConnection, id As Long, estado As String, autorizacion As String, mensaje As String, solicitudId As String)
        Using cmd As New NpgsqlCommand("UPDATE ven_cobros_terminal SET estado=@e, autorizacion=COALESCE(@a, autorizacion), mensaje=COALESCE(@m, mensaje)," &
                                       " solicitud_id=COALESCE(@sol, solicitud_id), actualizado_en=CURRENT_TIMESTAMP WHERE id=@id", cn)
            cmd.Parameters.AddWithValue("@id", id)
            cmd.Parameters.AddWithValue("@e", estado)
            cmd.Parameters.Add(New NpgsqlParameter("@a", NpgsqlTypes.NpgsqlDbType.Text) With {.Value = If(autorizacion Is Nothing, DBNull.Value, CObj(autorizacion))})
            cmd.Parameters.Add(New NpgsqlParameter("@m", NpgsqlTypes.NpgsqlDbType.Text) With {.Value = If(mensaje Is Nothing, DBNull.Value, CObj(mensaje))})
            cmd.Parameters.Add(New NpgsqlParameter("@sol", NpgsqlTypes.NpgsqlDbType.Text) With {.Value = If(solicitudId Is Nothing, DBNull.Value, CObj(solicitudId))})
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function Obtener(id As Long) As CobroTerminalDTO
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Returns Nothing when no row has that id.
            Return Leer(cn, " WHERE id=@id", id).FirstOrDefault()
        End Using
    End Function

    Private Function Leer(cn As NpgsqlConnection, filtro As String, valor As Long) As List(Of CobroTerminalDTO)
        Dim l As New List(Of CobroTerminalDTO)
        Using cmd As New NpgsqlCommand(SqlCobro & filtro, cn)
            cmd.Parameters.AddWithValue("@id", valor)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    ' documento_id is the only column read with an IsDBNull check, because the
                    ' others are coalesced in SqlCobro.
                    l.Add(New CobroTerminalDTO With {.Id = dr.GetInt64(0), .TerminalId = dr.GetInt32(1), .Proveedor = dr.GetString(2), .Referencia = dr.GetString(3),
                          .SolicitudId = dr.GetString(4), .Importe = dr.GetDecimal(5), .Propina = dr.GetDecimal(6), .Estado = dr.GetString(7),
                          .Autorizacion = dr.GetString(8), .Mensaje = dr.GetString(9), .DocumentoId = If(dr.IsDBNull(10), CType(Nothing, Long?), dr.GetInt64(10)),
                          .Fecha = dr.GetDateTime(11), .ActualizadoEn = dr.GetDateTime(12)})
                End While
            End Using
        End Using
        Return l
    End Function

    ''' <summary>El cobro con su estado al dia: si sigue en curso se le pregunta al adquirente.</summary>
    Public Function Consultar(id As Long) As CobroTerminalDTO
        Dim c = Obtener(id)
        ' A row is returned as stored when it is missing, its Terminado flag is set, or it has no
        ' request id, for example after an ERROR.
        If c Is Nothing OrElse c.Terminado OrElse c.SolicitudId = "" Then Return c
        Dim adq = Adquirente(c.Proveedor)
        If adq Is Nothing Then Return c
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim cred = Credencial(cn, c.Proveedor)
            ' Unlike Cobrar, this only needs a credential row to exist; its active flag and token
            ' are not checked.
            If Not cred.HasValue Then Return c
            Dim autorizacion = "", mensaje = "", crudo = ""
            Try
                ' autorizacion and mensaje are read after this call, so their values are expected
                ' to come back from it, while crudo is not used here.
                Dim estado = adq.Consultar(cred.Value.Token, Serial(cn, c.TerminalId), c.SolicitudId, autorizacion, mensaje, crudo)
                ' Un estado que el adquirente no reporta (vacio) deja el cobro como estaba.
                If estado <> "" Then Actualizar(cn, id, estado, If(estado = "COMPLETADO", autorizacion, Nothing), If(mensaje = "", Nothing, Left(mensaje, 300)), Nothing)
            Catch ex As Exception
                ' A failed query keeps the current state and records only the reason, truncated to
                ' 300 characters.
                Actualizar(cn, id, c.Estado, Nothing, Left("No se pudo consultar: " & ex.Message, 300), Nothing)
            End Try
        End Using
        ' The row is re-read so the caller sees the updated state.
        Return Obtener(id)
    End Function

    ''' <summary>
    ''' A missing terminal gives a null scalar, which Convert.ToString turns into "".
    ''' </summary>
    Private Function Serial(cn As NpgsqlConnection, terminalId As Integer) As String
        Using cmd As New NpgsqlCommand("SELECT COALESCE(serial_pos,'') FROM cat_terminales_bancarias WHERE id=@t", cn)
            cmd.Parameters.AddWithValue("@t", terminalId)
            Return Convert.ToString(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>Cancela un cobro que no ha terminado: en la terminal si esta integrada, y aqui.</summary>
    Public Sub Cancelar(id As Long)
        ' Both checks run before any acquirer contact.
        Dim c = Obtener(id)
        If c Is Nothing Then Throw New InvalidOperationException("El cobro no existe.")
        If c.Terminado Then Throw New InvalidOperationException("El cobro ya termino (" & c.Estado & "): no se puede cancelar.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim adq = Adquirente(c.Proveedor)
            ' The credential is looked up only when the provider has a registered acquirer.
            Dim cred = If(adq Is Nothing, Nothing, Credencial(cn, c.Proveedor))
            ' If the acquirer's cancel throws, the exception propagates and the row is not marked
            ' CANCELADO. Manual rows, and rows with no request id, are cancelled only locally.
            If adq IsNot Nothing AndAlso cred.HasValue AndAlso c.SolicitudId <> "" Then adq.Cancelar(cred.Value.Token, Serial(cn, c.TerminalId), c.SolicitudId)
            Actualizar(cn, id, "CANCELADO", Nothing, "Cancelado desde la caja.", Nothing)
        End Using
    End Sub

    ''' <summary>Amarra el cobro aprobado al documento. Falla si el cobro no existe, no esta
    ''' aprobado o ya paga otro documento.</summary>
    Friend Sub AmarrarDocumento(cn As NpgsqlConnection, tx As NpgsqlTransaction, cobroId As Long, documentoId As Long)
        ' Because the conditions sit in one UPDATE, the check and the link happen together.
        ' Re-linking the same document succeeds: with documento_id 9, documentoId 9 updates one
        ' row, while documentoId 10 updates none and throws.
        Using cmd As New NpgsqlCommand(
            "UPDATE ven_cobros_terminal SET documento_id=@d, actualizado_en=CURRENT_TIMESTAMP" &
            " WHERE id=@c AND estado='COMPLETADO' AND (documento_id IS NULL OR documento_id=@d)", cn, tx)
            cmd.Parameters.AddWithValue("@c", cobroId)
            cmd.Parameters.AddWithValue("@d", documentoId)
            ' Any count other than one falls through to the exception below.
            If cmd.ExecuteNonQuery() = 1 Then Return
        End Using
        Throw New InvalidOperationException("El cobro con terminal #" & cobroId & " no esta aprobado o ya paga otro documento.")
    End Sub

    ''' <summary>
    ''' Runs on its own connection with no transaction, passing Nothing as tx.
    ''' </summary>
    Public Sub AmarrarDocumento(cobroId As Long, documentoId As Long)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            AmarrarDocumento(cn, Nothing, cobroId, documentoId)
        End Using
    End Sub

    ''' <summary>Los cobros aprobados de los ultimos <paramref name="dias"/> que no pagan ningun documento.</summary>
    Public Function ObtenerHuerfanos(dias As Integer) As List(Of CobroTerminalDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' A negative day count is clamped to 0. With dias = 7, only rows whose fecha is within
            ' the last seven days from now are returned, newest first.
            Return Leer(cn, " WHERE estado='COMPLETADO' AND documento_id IS NULL AND fecha >= CURRENT_TIMESTAMP - make_interval(days => @id::int) ORDER BY fecha DESC", Math.Max(dias, 0))
        End Using
    End Function

    Public Sub ConfigurarTerminal(terminalId As Integer, proveedor As String, serialPos As String)
        ' A blank provider means MANUAL, and input is trimmed and upper-cased before validation.
        Dim p = If(proveedor, "").Trim().ToUpperInvariant()
        If p = "" Then p = ProveedorManual
        If Not ProveedoresDisponibles().Contains(p) Then Throw New ArgumentException("Adquirente desconocido: " & proveedor)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("UPDATE cat_terminales_bancarias SET proveedor=@p, serial_pos=@s WHERE id=@t", cn)
                cmd.Parameters.AddWithValue("@t", terminalId)
                cmd.Parameters.AddWithValue("@p", p)
                cmd.Parameters.AddWithValue("@s", If(serialPos, "").Trim())
                ' Zero affected rows means no terminal has that id.
                If cmd.ExecuteNonQuery() = 0 Then Throw New InvalidOperationException("La terminal no existe.")
            End Using
        End Using
    End Sub

    ''' <summary>Una credencial por adquirente disponible; el token nunca sale, solo si lo hay.</summary>
    Public Function ObtenerCredenciales() As List(Of CredencialTerminalDTO)
        Dim l As New List(Of CredencialTerminalDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' One entry is produced per registered acquirer, even when it has no stored row, and
            ' only TieneToken is returned, never the token itself.
            For Each a In Adquirentes
                Dim c = Credencial(cn, a.Codigo)
                l.Add(New CredencialTerminalDTO With {.Proveedor = a.Codigo, .WebhookUrl = If(c.HasValue, c.Value.Webhook, ""),
                      .Activo = c.HasValue AndAlso c.Value.Activo, .TieneToken = c.HasValue AndAlso c.Value.Token <> ""})
            Next
        End Using
        Return l
    End Function

    ''' <summary>Guarda la credencial del adquirente; un token en blanco conserva el guardado.</summary>
    Public Sub GuardarCredenciales(proveedor As String, token As String, webhookUrl As String, activo As Boolean)
        Dim adq = Adquirente(proveedor)
        If adq Is Nothing Then Throw New ArgumentException("Adquirente desconocido: " & proveedor)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' A blank token becomes DBNull so the COALESCE below keeps the stored one. Otherwise
            ' the token is trimmed and encrypted, and the webhook and active flag are always
            ' overwritten.
            Dim tok As Object = If(String.IsNullOrWhiteSpace(token), DBNull.Value, CObj(Cifrado.Cifrar(token.Trim())))
            Using cmd As New NpgsqlCommand("UPDATE tes_credenciales_terminal SET token=COALESCE(@t, token), webhook_url=@w, activo=@a WHERE upper(proveedor)=upper(@p)", cn)
                ' The acquirer's own Codigo is stored, not the caller's spelling of it.
                cmd.Parameters.AddWithValue("@p", adq.Codigo)
                cmd.Parameters.Add(New NpgsqlParameter("@t", NpgsqlTypes.NpgsqlDbType.Text) With {.Value = tok})
                cmd.Parameters.AddWithValue("@w", If(webhookUrl, "").Trim())
                cmd.Parameters.AddWithValue("@a", activo)
                ' When no row matched, an insert follows, and a blank token then stores NULL.
                If cmd.ExecuteNonQuery() > 0 Then Return
            End Using
            Using cmd As New NpgsqlCommand("INSERT INTO tes_credenciales_terminal (proveedor, token, webhook_url, activo) VALUES (@p, @t, @w, @a)", cn)
                cmd.Parameters.AddWithValue("@p", adq.Codigo)
                cmd.Parameters.Add(New NpgsqlParameter("@t", NpgsqlTypes.NpgsqlDbType.Text) With {.Value = tok})
                cmd.Parameters.AddWithValue("@w", If(webhookUrl, "").Trim())
                cmd.Parameters.AddWithValue("@a", activo)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Module
