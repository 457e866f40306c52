' Turns payments that sister companies record in their own PostgreSQL schemas, addressed to this
' company, into DEPOSITO rows of the shared tray table sis_hermanas_bandeja, and then books those
' rows as collections. Revisar scans each configured sister schema and inserts new pending rows.
' It also switches rows to TRANSFERENCIA when a bank outflow shows up and closes rows whose source
' document was cancelled, then calls RecibirAutomaticos. Both automatic and manual receipt go
' through Recibir, which works inside the caller's transaction. RecibidosHoy and PorRecibir are
' read paths filtered by who controls the receiving repository, chosen everywhere as the bank for
' transfers and the repository otherwise.
Imports Npgsql

''' <summary>
''' Depositos que una empresa hermana registra a nombre del cliente: una bandeja para recibir
''' el efectivo o confirmar la transferencia. Al recibir se aplica contra la cartera del cliente y
''' el excedente queda de anticipo.
''' </summary>
Public Module HermanasDepositosPos

    ''' <summary>
    ''' Value stored in sis_hermanas_bandeja.clase; every query in this module filters on it, so
    ''' rows of other classes in the same tray (the insert's duplicate check looks at 'COBRO') are
    ''' never touched here.
    ''' </summary>
    Public Const ClaseDeposito As String = "DEPOSITO"

    ''' <summary>
    ''' Removes any double quotes from the name and wraps it in double quotes so it can be
    ''' concatenated as an identifier; for example, ventas becomes "ventas".
    ''' </summary>
    Private Function Q(esquema As String) As String
        Return """" & esquema.Replace("""", "") & """"
    End Function

    ''' <summary>
    ''' SQL fragment that is true when the receiving repository (the bank for transfers, the
    ''' repository otherwise) requires validation and is a cash type, and false when no such
    ''' repository exists; it expects the aliases b for the tray and c for the customer.
    ''' </summary>
    Private Const SqlDestinoValida As String =
        "COALESCE((SELECT rv.recibe_con_validacion AND rv.tipo IN ('EFECTIVO','CAJA_EFECTIVO_SUCURSAL') " &
        "FROM tes_repositorios_financieros rv WHERE rv.id = " &
        "CASE WHEN b.medio = 'TRANSFERENCIA' THEN c.hermana_pagos_banco_id ELSE c.hermana_pagos_repositorio_id END), false)"

    ''' <summary>Los depositos que entran solos se asientan pasados estos segundos.</summary>
    Public Const SegundosParaAsentar As Integer = 120
    ''' <summary>
    ''' Exact text written as the motive of automatically confirmed rows; RecibidosHoy matches on
    ''' it, so changing it hides rows already received under the old text.
    ''' </summary>
    Public Const MotivoAutomatico As String = "Recibido automatico"

    ''' <summary>Aviso cuando un pago por transferencia no tiene banco configurado.</summary>
    Public Const AvisoSinBanco As String = "No entro solo: pago por transferencia y no hay banco configurado (Sistema > Empresas hermanas > Sus transferencias entran a)."

    ''' <summary>Pasa a la bandeja los pagos que cada hermana registro a nuestro nombre, marca como
    ''' transferencia los que salieron de un banco, cierra los que la hermana cancelo y despues
    ''' recibe los automaticos.</summary>
    Public Function Revisar(cn As NpgsqlConnection) As Integer
        ' The current schema identifies this company: it is used to skip our own schema and to
        ' match sister providers that point back at us.
        Dim esquemaActual As String
        Using cmdS As New NpgsqlCommand("SELECT current_schema()", cn)
            esquemaActual = CStr(cmdS.ExecuteScalar())
        End Using

        ' Tuples of (customer id, sister schema, payments-since date); only customers linked to a
        ' sister schema with a start date and at least one receiving repository or bank are
        ' loaded.
        Dim hermanas As New List(Of (Integer, String, Date))
        Using cmdH As New NpgsqlCommand("SELECT id, empresa_hermana_esquema, hermana_pagos_desde FROM cat_clientes " &
                "WHERE COALESCE(empresa_hermana_esquema,'') <> '' " &
                "AND (hermana_pagos_repositorio_id IS NOT NULL OR hermana_pagos_banco_id IS NOT NULL) " &
                "AND hermana_pagos_desde IS NOT NULL", cn)
            Using r = cmdH.ExecuteReader()
                ' The reader is drained and disposed before the loop because the same connection
                ' runs more commands for each sister.
                While r.Read() : hermanas.Add((r.GetInt32(0), r.GetString(1), r.GetDateTime(2))) : End While
            End Using
        End Using
        Dim n As Integer = 0
        For Each h In hermanas
            ' Skips our own schema and any name that is not lowercase letters, digits and
            ' underscores starting with a letter or underscore; only names passing this test are
            ' quoted and concatenated into the SQL below.
            If h.Item2 = esquemaActual OrElse Not System.Text.RegularExpressions.Regex.IsMatch(h.Item2, "^[a-z_][a-z0-9_]*$") Then Continue For
            Dim hayDocs As Boolean
            ' to_regclass yields NULL instead of an error for a missing table, so a schema without
            ' ven_documentos is skipped rather than aborting the scan for every sister.
            Using cmdDoc As New NpgsqlCommand("SELECT to_regclass(@t) IS NOT NULL", cn)
                cmdDoc.Parameters.AddWithValue("@t", h.Item2 & ".ven_documentos")
                hayDocs = CBool(cmdDoc.ExecuteScalar())
            End Using
            If Not hayDocs Then Continue For
            ' Quoted schema prefix reused in every statement for this sister.
            Dim e As String = Q(h.Item2)

            ' Los pagos que la hermana registro a nuestro nombre.
            Using cmd As New NpgsqlCommand(
                "INSERT INTO sis_hermanas_bandeja (clase, origen_esquema, origen_empresa, origen_documento_id, origen_folio, origen_tipo, cliente_id, sucursal_id, total, renglones, estado, medio, origen_repositorio) " &
                "SELECT @clase, @esq, COALESCE((SELECT nombre FROM " & e & ".tes_empresas ORDER BY id LIMIT 1), @esq), d.id, " &
                "       CONCAT(COALESCE(d.serie,''), CASE WHEN COALESCE(d.serie,'') <> '' THEN '-' ELSE '' END, d.folio), td.nombre, @cli, NULL, ABS(d.total), '[]'::jsonb, 'POR_CONFIRMAR', " &
                "       CASE WHEN EXISTS (SELECT 1 FROM " & e & ".tes_movimientos_tesoreria tm JOIN " & e & ".tes_repositorios_financieros rr ON rr.id = tm.repositorio_id " &
                "                          WHERE tm.documento_id = d.id AND tm.naturaleza = 'EGRESO' AND rr.tipo = 'BANCO') THEN 'TRANSFERENCIA' ELSE 'EFECTIVO' END, " &
                "       COALESCE((SELECT rr.nombre FROM " & e & ".tes_movimientos_tesoreria tm JOIN " & e & ".tes_repositorios_financieros rr ON rr.id = tm.repositorio_id " &
                "                 WHERE tm.documento_id = d.id AND tm.naturaleza = 'EGRESO' ORDER BY tm.id LIMIT 1), '') " &
                "  FROM " & e & ".ven_documentos d JOIN " & e & ".ven_tipos_documento td ON td.id = d.tipo_documento_id " &
                "  JOIN " & e & ".cat_proveedores p ON p.id = d.proveedor_id AND p.empresa_hermana_esquema = @actual " &
                " WHERE td.afecta_cxc_cxp AND td.naturaleza = 'ABONO' AND d.estatus <> 'CANCELADO' AND d.fecha >= @desde " &
                "   AND COALESCE(d.enlace_origen_esquema,'') = '' " &
                "   AND NOT EXISTS (SELECT 1 FROM sis_hermanas_bandeja x WHERE x.origen_esquema = @esq AND x.origen_documento_id = d.id AND x.clase = 'COBRO') " &
                "   AND (EXISTS (SELECT 1 FROM " & e & ".ven_caja_movimientos cm WHERE cm.documento_id = d.id AND cm.naturaleza = 'EGRESO') " &
                "        OR EXISTS (SELECT 1 FROM " & e & ".tes_movimientos_tesoreria tm WHERE tm.documento_id = d.id AND tm.naturaleza = 'EGRESO') " &
                "        OR EXISTS (SELECT 1 FROM " & e & ".ven_documentos_pagos dp WHERE dp.documento_id = d.id AND dp.importe > 0)) " &
                "ON CONFLICT (origen_esquema, origen_documento_id, clase) DO NOTHING", cn)
                ' The insert takes ABONO documents that affect receivables or payables, are not
                ' cancelled and are dated on or after the start date. Their provider must be
                ' linked to our schema, they must not come from a link, must not already be a
                ' COBRO row, and must have a cash, treasury or payment-line outflow. Medium is
                ' TRANSFERENCIA if any outflow hit a BANCO repository; the folio is serie-folio,
                ' or just the folio when the serie is empty (A and 15 give A-15); the total is
                ' made positive with ABS.
                cmd.Parameters.AddWithValue("@clase", ClaseDeposito) : cmd.Parameters.AddWithValue("@esq", h.Item2) : cmd.Parameters.AddWithValue("@cli", h.Item1) : cmd.Parameters.AddWithValue("@actual", esquemaActual) : cmd.Parameters.AddWithValue("@desde", h.Item3.Date)
                ' ON CONFLICT makes reruns add nothing for known documents, so n counts only rows
                ' inserted now.
                n += cmd.ExecuteNonQuery()
            End Using

            ' Si el pago salio de un banco de la hermana, se marca como transferencia.
            Using cmd As New NpgsqlCommand(
                "UPDATE sis_hermanas_bandeja b SET medio='TRANSFERENCIA', " &
                "       origen_repositorio = COALESCE((SELECT rr.nombre FROM " & e & ".tes_movimientos_tesoreria tm JOIN " & e & ".tes_repositorios_financieros rr ON rr.id = tm.repositorio_id " &
                "                                       WHERE tm.documento_id = b.origen_documento_id AND tm.naturaleza = 'EGRESO' AND rr.tipo = 'BANCO' ORDER BY tm.id LIMIT 1), b.origen_repositorio) " &
                " WHERE b.clase=@clase AND b.origen_esquema=@esq AND b.estado='POR_CONFIRMAR' AND b.medio <> 'TRANSFERENCIA' " &
                "   AND EXISTS (SELECT 1 FROM " & e & ".tes_movimientos_tesoreria tm JOIN " & e & ".tes_repositorios_financieros rr ON rr.id = tm.repositorio_id " &
                "                WHERE tm.documento_id = b.origen_documento_id AND tm.naturaleza = 'EGRESO' AND rr.tipo = 'BANCO')", cn)
                ' Pending rows first stored as EFECTIVO are checked again each run. Once a bank
                ' outflow exists, the row becomes TRANSFERENCIA and takes the name of the earliest
                ' bank movement's repository, keeping the old name when none is found. Confirmed
                ' rows keep their medium.
                cmd.Parameters.AddWithValue("@clase", ClaseDeposito) : cmd.Parameters.AddWithValue("@esq", h.Item2)
                cmd.ExecuteNonQuery()
            End Using

            Using cmd As New NpgsqlCommand(
                "UPDATE sis_hermanas_bandeja b SET estado='CANCELADO_ORIGEN', resuelto_en=CURRENT_TIMESTAMP, motivo='La empresa hermana cancelo el pago' " &
                " WHERE b.clase=@clase AND b.origen_esquema=@esq AND b.estado='POR_CONFIRMAR' " &
                "   AND EXISTS (SELECT 1 FROM " & e & ".ven_documentos d WHERE d.id = b.origen_documento_id AND d.estatus = 'CANCELADO')", cn)
                ' Only pending rows are closed as CANCELADO_ORIGEN when the sister cancels the
                ' source document; rows already received are left as they are.
                cmd.Parameters.AddWithValue("@clase", ClaseDeposito) : cmd.Parameters.AddWithValue("@esq", h.Item2)
                cmd.ExecuteNonQuery()
            End Using
        Next
        ' One log entry per run, written only when new rows arrived, with the count summed over
        ' all sisters.
        If n > 0 Then Bitacora.RegistrarBitacora("HERMANA_DEPOSITO", "sis_hermanas_bandeja", 0, CStr(n) & " deposito(s) de hermanas por recibir")
        ' Los depositos que entran solos se asientan sin esperar confirmacion.
        RecibirAutomaticos(cn)
        ' Returns only the newly inserted rows; the count from RecibirAutomaticos is not added.
        Return n
    End Function

    ''' <summary>Recibe solos los depositos de los clientes que lo tienen prendido, una vez
    ''' cumplidos los SegundosParaAsentar. Si algo no cuadra, el deposito queda por recibir
    ''' y se anota el motivo.</summary>
    Public Function RecibirAutomaticos(cn As NpgsqlConnection) As Integer
        ' Un sitio remoto no recibe depositos de empresas hermanas.
        Dim esquemaRecibir As String
        ' The current schema is read again here because this method can also be called on its own.
        Using cmdS As New NpgsqlCommand("SELECT current_schema()", cn)
            esquemaRecibir = CStr(cmdS.ExecuteScalar())
        End Using
        If EnlacesEmpresaPos.SitioRemotoDe(cn, Nothing, esquemaRecibir).HasValue Then Return 0

        Dim pendientes As New List(Of Long)
        ' Picks pending deposits whose customer has automatic receipt on (NULL counts as on) and
        ' whose receiving repository is not a validating cash one. A row must also have waited
        ' SegundosParaAsentar: with 120, a row created at 10:00:00 qualifies from 10:02:00. Rows
        ' come out in id order.
        Using cmd As New NpgsqlCommand(
            "SELECT b.id FROM sis_hermanas_bandeja b JOIN cat_clientes c ON c.id = b.cliente_id " &
            "WHERE b.clase=@clase AND b.estado='POR_CONFIRMAR' AND COALESCE(c.hermana_pagos_automatico, true) " &
            "  AND NOT COALESCE((SELECT rv.recibe_con_validacion AND rv.tipo IN ('EFECTIVO','CAJA_EFECTIVO_SUCURSAL') " &
            "FROM tes_repositorios_financieros rv WHERE rv.id = CASE WHEN b.medio = 'TRANSFERENCIA' THEN c.hermana_pagos_banco_id ELSE c.hermana_pagos_repositorio_id END), false) " &
            "  AND b.created_at <= CURRENT_TIMESTAMP - make_interval(secs => @asentar) ORDER BY b.id", cn)
            cmd.Parameters.AddWithValue("@clase", ClaseDeposito)
            ' make_interval's secs argument is double precision, hence the conversion.
            cmd.Parameters.AddWithValue("@asentar", CDbl(SegundosParaAsentar))
            ' Ids are collected and the reader closed first, so each deposit can then get its own
            ' transaction on the same connection.
            Using r = cmd.ExecuteReader() : While r.Read() : pendientes.Add(r.GetInt64(0)) : End While : End Using
        End Using

        Dim recibidos As Integer = 0
        For Each bid In pendientes
            Dim falla As String = Nothing
            ' One transaction per deposit: a failure rolls back only that deposit and the loop
            ' goes on with the next.
            Using ctx = cn.BeginTransaction()
                Try
                    Dim medio As String = ""
                    Dim repId As Integer? = Nothing
                    Dim empresa As String = ""
                    Dim folio As String = ""
                    Dim total As Decimal = 0
                    Dim respId As Integer
                    Using cmd As New NpgsqlCommand(
                        "SELECT b.medio, CASE WHEN b.medio = 'TRANSFERENCIA' THEN c.hermana_pagos_banco_id ELSE c.hermana_pagos_repositorio_id END, b.origen_empresa, b.origen_folio, b.total " &
                        "  FROM sis_hermanas_bandeja b JOIN cat_clientes c ON c.id = b.cliente_id " &
                        " WHERE b.id=@id AND b.estado='POR_CONFIRMAR' AND COALESCE(c.hermana_pagos_automatico, true) " &
                        "AND NOT COALESCE((SELECT rv.recibe_con_validacion AND rv.tipo IN ('EFECTIVO','CAJA_EFECTIVO_SUCURSAL') " &
                        "FROM tes_repositorios_financieros rv WHERE rv.id = CASE WHEN b.medio = 'TRANSFERENCIA' THEN c.hermana_pagos_banco_id ELSE c.hermana_pagos_repositorio_id END), false) " &
                        "FOR UPDATE OF b SKIP LOCKED", cn, ctx)
                        ' The row is read again under FOR UPDATE OF b SKIP LOCKED with the same
                        ' conditions, so a row locked by another process or no longer eligible
                        ' returns nothing.
                        cmd.Parameters.AddWithValue("@id", bid)
                        Using r = cmd.ExecuteReader()
                            ' Such a row is skipped silently: falla stays Nothing, so no motive is
                            ' written.
                            If Not r.Read() Then r.Close() : ctx.Rollback() : Continue For
                            medio = r.GetString(0)
                            repId = If(r.IsDBNull(1), CType(Nothing, Integer?), CType(r.GetInt32(1), Integer?))
                            empresa = r.GetString(2) : folio = r.GetString(3) : total = r.GetDecimal(4)
                        End Using
                    End Using
                    ' A missing bank or repository becomes a motive instead of an exception;
                    ' nothing has been written yet, so the rollback only ends the transaction.
                    If Not repId.HasValue Then
                        ctx.Rollback()
                        falla = If(medio = "TRANSFERENCIA", AvisoSinBanco, "No entro solo: la hermana no tiene configurado quien recibe sus pagos.")
                    Else
                        ' The receipt is attributed to the repository's responsible user. If there
                        ' is none, it goes to the lowest-id active user with access to all
                        ' branches, and then to the lowest-id active user. If all three are NULL,
                        ' CInt throws and the message becomes the motive.
                        Using cmd As New NpgsqlCommand("SELECT COALESCE((SELECT responsable_usuario_id FROM tes_repositorios_financieros WHERE id=@r), (SELECT MIN(u.id) FROM sis_usuarios u WHERE u.activo AND u.acceso_todas_sucursales), (SELECT MIN(id) FROM sis_usuarios WHERE activo))", cn, ctx)
                            cmd.Parameters.AddWithValue("@r", repId.Value) : respId = CInt(cmd.ExecuteScalar())
                        End Using
                        ' Passing True makes Recibir ignore counted amounts and skip the
                        ' responsible-or-authorized check.
                        Dim docId As Long = Recibir(cn, ctx, bid, respId, empresa & " " & folio, True)
                        Using cmd As New NpgsqlCommand("UPDATE sis_hermanas_bandeja SET estado='CONFIRMADO', documento_generado_id=@g, resuelto_por_usuario_id=@u, resuelto_en=CURRENT_TIMESTAMP, motivo=@m WHERE id=@id AND estado='POR_CONFIRMAR'", cn, ctx)
                            cmd.Parameters.AddWithValue("@g", docId) : cmd.Parameters.AddWithValue("@u", respId) : cmd.Parameters.AddWithValue("@m", MotivoAutomatico) : cmd.Parameters.AddWithValue("@id", bid)
                            ' The update requires the row to still be POR_CONFIRMAR and to change
                            ' exactly one row; otherwise the throw rolls back the collection just
                            ' created.
                            If cmd.ExecuteNonQuery() <> 1 Then
                                Throw New InvalidOperationException("El deposito cambio mientras se recibia.")
                            End If
                        End Using
                        ctx.Commit()
                        recibidos += 1
                        ' Logged after the commit, so the entry only appears for deposits that
                        ' were actually booked.
                        Bitacora.RegistrarBitacora("HERMANA_RECIBIDO_AUTOMATICO", "sis_hermanas_bandeja", bid, "Entro solo el pago de " & empresa & " " & folio & " por " & FormatoPos.MonedaConSigno(total) & " (" & medio & "): documento " & CStr(docId))
                    End If
                Catch ex As Exception
                    ' Errors from the rollback are swallowed so the original exception message is
                    ' what gets stored.
                    Try : ctx.Rollback() : Catch : End Try
                    falla = "No entro solo: " & ex.Message
                End Try
            End Using
            ' Si no se pudo recibir solo, queda por recibir y se anota el motivo.
            If falla IsNot Nothing Then
                ' Runs outside the rolled-back transaction so the motive persists. It is cut to
                ' 300 characters, and an identical stored motive is left untouched, so repeated
                ' runs with the same failure do not rewrite the row.
                Using cmd As New NpgsqlCommand("UPDATE sis_hermanas_bandeja SET motivo=@m WHERE id=@id AND estado='POR_CONFIRMAR' AND COALESCE(motivo,'') <> @m", cn)
                    cmd.Parameters.AddWithValue("@m", Left(falla, 300)) : cmd.Parameters.AddWithValue("@id", bid) : cmd.ExecuteNonQuery()
                End Using
            End If
        Next
        ' Counts only deposits whose transaction committed.
        Return recibidos
    End Function

    ''' <summary>Los depositos que entraron solos hoy, con el repositorio donde quedaron.
    ''' Solo los de los repositorios a los que el usuario tiene acceso.</summary>
    Public Function RecibidosHoy(usuarioId As Integer) As List(Of DepositoHermanaDTO)
        Dim lista As New List(Of DepositoHermanaDTO)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' The permission is checked once and passed to the query as a boolean parameter.
            Dim ajenos As Boolean = Sesion.UsuarioTienePermiso(cn, usuarioId, "tesRepositoriosAjenos")
            ' Selects rows confirmed with the automatic motive since the start of the database's
            ' current date. They are visible to holders of tesRepositoriosAjenos and to the
            ' repository's responsible or authorized users. With no repository configured, the
            ' LEFT JOIN yields id 0 and an empty name, and only the permission can show the row.
            Using cmd As New NpgsqlCommand(
                "SELECT b.id, b.origen_empresa, b.origen_folio, b.origen_tipo, b.resuelto_en, b.total, c.id, COALESCE(r.id,0), COALESCE(r.nombre,''), b.medio, b.origen_repositorio " &
                "  FROM sis_hermanas_bandeja b JOIN cat_clientes c ON c.id = b.cliente_id " &
                "  LEFT JOIN tes_repositorios_financieros r ON r.id = CASE WHEN b.medio = 'TRANSFERENCIA' THEN c.hermana_pagos_banco_id ELSE c.hermana_pagos_repositorio_id END " &
                " WHERE b.clase=@clase AND b.estado='CONFIRMADO' AND b.motivo=@m AND b.resuelto_en >= CURRENT_DATE " &
                "   AND (@ajenos OR r.responsable_usuario_id = @u OR EXISTS (SELECT 1 FROM tes_repositorio_autorizados a WHERE a.repositorio_id = r.id AND a.usuario_id = @u)) " &
                " ORDER BY b.resuelto_en DESC", cn)
                cmd.Parameters.AddWithValue("@clase", ClaseDeposito) : cmd.Parameters.AddWithValue("@m", MotivoAutomatico)
                cmd.Parameters.AddWithValue("@u", usuarioId) : cmd.Parameters.AddWithValue("@ajenos", ajenos)
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        ' Column positions in the SELECT must match these reader indexes; changing
                        ' one means changing both.
                        lista.Add(New DepositoHermanaDTO With {.Id = r.GetInt64(0), .Empresa = r.GetString(1), .Folio = r.GetString(2), .Tipo = r.GetString(3),
                            .Fecha = r.GetDateTime(4), .Total = r.GetDecimal(5), .ClienteId = r.GetInt32(6), .RepositorioId = r.GetInt32(7), .Repositorio = r.GetString(8), .Medio = r.GetString(9), .OrigenRepositorio = r.GetString(10)})
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>
    ''' Lists pending deposits for the user on its own connection, after running Revisar so the tray
    ''' is current.
    ''' </summary>
    Public Function PorRecibir(usuarioId As Integer) As List(Of DepositoHermanaDTO)
        Dim lista As New List(Of DepositoHermanaDTO)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Any error from Revisar is swallowed so the list still loads with whatever the tray
            ' already holds.
            Try : Revisar(cn) : Catch : End Try
            ' El efectivo lo ve el responsable del repositorio o un autorizado; las transferencias
            ' tambien quien tiene permiso de repositorios ajenos.
            Dim ajenos As Boolean = Sesion.UsuarioTienePermiso(cn, usuarioId, "tesRepositoriosAjenos")
            ' A pending cash row with no configured repository matches none of the conditions and
            ' is shown to no one; one without a bank but paid by transfer reaches only permission
            ' holders. Rows come out in arrival order.
            Using cmd As New NpgsqlCommand(
                "SELECT b.id, b.origen_empresa, b.origen_folio, b.origen_tipo, b.created_at, b.total, c.id, COALESCE(r.id,0), COALESCE(r.nombre,''), b.medio, b.origen_repositorio, COALESCE(b.motivo,'') " &
                "  FROM sis_hermanas_bandeja b JOIN cat_clientes c ON c.id = b.cliente_id " &
                "  LEFT JOIN tes_repositorios_financieros r ON r.id = CASE WHEN b.medio = 'TRANSFERENCIA' THEN c.hermana_pagos_banco_id ELSE c.hermana_pagos_repositorio_id END " &
                " WHERE b.clase=@clase AND b.estado='POR_CONFIRMAR' " &
                "   AND ((@ajenos AND b.medio = 'TRANSFERENCIA') OR r.responsable_usuario_id = @u OR EXISTS (SELECT 1 FROM tes_repositorio_autorizados a WHERE a.repositorio_id = r.id AND a.usuario_id = @u)) " &
                " ORDER BY b.id", cn)
                cmd.Parameters.AddWithValue("@clase", ClaseDeposito) : cmd.Parameters.AddWithValue("@u", usuarioId) : cmd.Parameters.AddWithValue("@ajenos", ajenos)
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        lista.Add(New DepositoHermanaDTO With {.Id = r.GetInt64(0), .Empresa = r.GetString(1), .Folio = r.GetString(2), .Tipo = r.GetString(3),
                            .Fecha = r.GetDateTime(4), .Total = r.GetDecimal(5), .ClienteId = r.GetInt32(6), .RepositorioId = r.GetInt32(7),
                            .Repositorio = If(r.GetInt32(7) = 0, "(sin banco configurado)", r.GetString(8)),
                            .Medio = r.GetString(9), .OrigenRepositorio = r.GetString(10), .Motivo = r.GetString(11)})
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>Crea el cobro contra la cartera del cliente y deja el excedente de anticipo.
    ''' Si se recibe efectivo contado y no coincide con lo declarado, el importe es lo contado
    ''' y se exige el motivo de la diferencia.</summary>
    Friend Function Recibir(cn As NpgsqlConnection, tx As NpgsqlTransaction, bandejaId As Long, usuarioId As Integer, deQuien As String, Optional automatico As Boolean = False, Optional montoContado As Nullable(Of Decimal) = Nothing, Optional motivoDiferencia As String = "") As Long
        ' Needs an open transaction from the caller; every write here joins it, so the caller
        ' decides whether the collection and the advance persist.
        Dim clienteId As Integer, total As Decimal, repId As Integer, medio As String
        ' The receiving repository is resolved the same way as elsewhere, from the row's medium
        ' and the customer's configuration at the moment of receipt.
        Using cmd As New NpgsqlCommand("SELECT b.cliente_id, b.total, CASE WHEN b.medio = 'TRANSFERENCIA' THEN c.hermana_pagos_banco_id ELSE c.hermana_pagos_repositorio_id END, b.medio FROM sis_hermanas_bandeja b JOIN cat_clientes c ON c.id = b.cliente_id WHERE b.id=@id", cn, tx)
            cmd.Parameters.AddWithValue("@id", bandejaId)
            Using r = cmd.ExecuteReader()
                If Not r.Read() Then Throw New InvalidOperationException("El deposito ya no existe.")
                medio = r.GetString(3)
                If r.IsDBNull(2) Then
                    Throw New InvalidOperationException(If(medio = "TRANSFERENCIA",
                        "Esta hermana pago por transferencia y no tiene configurado el banco donde se reciben (Sistema > Empresas hermanas > Sus transferencias entran a).",
                        "Esta hermana ya no tiene configurado quien recibe sus pagos (Sistema > Empresas hermanas)."))
                End If
                clienteId = r.GetInt32(0) : total = r.GetDecimal(1) : repId = r.GetInt32(2)
            End Using
        End Using
        ' Lo contado al recibir efectivo es el importe del cobro; el declarado queda de referencia.
        Dim declarado As Decimal = total
        ' A counted amount only applies to manual receipts; automatic ones always book the
        ' declared total.
        If montoContado IsNot Nothing AndAlso Not automatico Then
            If montoContado.Value <= 0 Then Throw New InvalidOperationException("Lo contado tiene que ser mayor que cero; si no llego nada, rechaza el deposito.")
            ' Differences up to half a cent count as a match. Declared 500.00 and counted 500.004
            ' keeps 500.00. Counted 480 requires a motive, books 480.00, appends the declared and
            ' counted amounts to the reference text, and logs the difference.
            If Math.Abs(montoContado.Value - total) > 0.005D Then
                If String.IsNullOrWhiteSpace(motivoDiferencia) Then
                    Throw New InvalidOperationException("Contaste " & FormatoPos.MonedaConSigno(montoContado.Value) & " y la hermana declaro " & FormatoPos.MonedaConSigno(total) & ". Escribe el motivo de la diferencia.")
                End If
                total = Math.Round(montoContado.Value, 2)
                deQuien &= " (declaro " & FormatoPos.MonedaConSigno(declarado) & ", contado " & FormatoPos.MonedaConSigno(total) & ": " & motivoDiferencia.Trim() & ")"
                Bitacora.RegistrarBitacora("HERMANA_DEPOSITO_DIFERENCIA", "sis_hermanas_bandeja", bandejaId, "Declarado " & FormatoPos.MonedaConSigno(declarado) & ", contado " & FormatoPos.MonedaConSigno(total) & ": " & motivoDiferencia.Trim())
            End If
        End If

        Dim esTra As Boolean = (medio = "TRANSFERENCIA"), repNombre As String = "", repSuc As Integer, repControl As Boolean
        ' Returns the repository name, its branch (or the lowest-id active branch when it has
        ' none) and whether the user is its responsible or authorized user; an inactive or missing
        ' repository returns no row.
        Using cmd As New NpgsqlCommand("SELECT r.nombre, COALESCE(r.sucursal_id, (SELECT MIN(id) FROM sis_sucursales WHERE activo)), (COALESCE(r.responsable_usuario_id = @u, false) OR EXISTS (SELECT 1 FROM tes_repositorio_autorizados a WHERE a.repositorio_id = r.id AND a.usuario_id = @u)) FROM tes_repositorios_financieros r WHERE r.id=@r AND r.activo", cn, tx)
            cmd.Parameters.AddWithValue("@r", repId) : cmd.Parameters.AddWithValue("@u", usuarioId)
            Using r = cmd.ExecuteReader()
                If Not r.Read() Then Throw New InvalidOperationException("El repositorio que recibe los pagos de la hermana no existe o esta inactivo.")
                repNombre = r.GetString(0) : repSuc = r.GetInt32(1) : repControl = r.GetBoolean(2)
            End Using
        End Using
        ' El efectivo es solo del responsable o autorizados del repositorio; las transferencias
        ' tambien de quien tiene permiso de repositorios ajenos.
        If Not automatico AndAlso Not repControl Then
            ' The permission is only looked up when the user does not control the repository and
            ' the medium is transfer.
            If Not esTra OrElse Not Sesion.UsuarioTienePermiso(cn, usuarioId, "tesRepositoriosAjenos") Then
                Throw New InvalidOperationException("Este deposito lo recibe el responsable o un autorizado de '" & repNombre & "'.")
            End If
        End If

        ' La forma de pago la determina el medio del deposito.
        Dim codigoFp As String = If(esTra, "TRA", "EFE")
        Dim fpId As Integer
        ' Uses the lowest-id active payment method with code TRA or EFE; without one the whole
        ' receipt fails.
        Using cmd As New NpgsqlCommand("SELECT id FROM cat_formas_pago WHERE codigo=@c AND activo ORDER BY id LIMIT 1", cn, tx)
            cmd.Parameters.AddWithValue("@c", codigoFp)
            Dim o = cmd.ExecuteScalar()
            If o Is Nothing OrElse IsDBNull(o) Then Throw New InvalidOperationException("No hay forma de pago " & If(esTra, "TRANSFERENCIA", "EFECTIVO") & " activa.")
            fpId = CInt(o)
        End Using

        ' Repartimos el deposito contra la cartera del cliente, viejos primero.
        Dim fifo As New List(Of Tuple(Of Long, Decimal))()
        Dim restante As Decimal = total
        ' Open charges with a positive balance are read oldest date first, then by id.
        Using cmd As New NpgsqlCommand("SELECT d.id, d.saldo FROM ven_documentos d JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id WHERE d.cliente_id=@c AND d.estatus='ABIERTO' AND d.saldo > 0 AND t.afecta_cxc_cxp AND t.naturaleza='CARGO' ORDER BY d.fecha, d.id", cn, tx)
            cmd.Parameters.AddWithValue("@c", clienteId)
            Using r = cmd.ExecuteReader()
                ' Allocation stops once no more than half a cent remains. A total of 1000 over
                ' balances of 600 and 300 pays 600, then 300, and leaves 100 for the advance.
                While r.Read() AndAlso restante > 0.005D
                    Dim pago = Math.Min(restante, r.GetDecimal(1)) : fifo.Add(New Tuple(Of Long, Decimal)(r.GetInt64(0), pago)) : restante -= pago
                End While
            End Using
        End Using

        Dim cobroId As Long = 0
        ' The collection is only created when at least one charge is paid, and its amount is the
        ' sum applied, not the deposit total.
        If fifo.Count > 0 Then
            Dim det As String = Nothing
            cobroId = CxCPos.RegistrarCobroEnTransaccion(cn, tx, clienteId, repSuc, usuarioId,
                New List(Of PagoDTO) From {New PagoDTO With {.FormaPagoId = fpId, .Importe = fifo.Sum(Function(a) a.Item2), .Referencia = "Deposito de " & deQuien}},
                fifo, CType(Nothing, Long?), If(esTra, CType(repId, Integer?), CType(Nothing, Integer?)), CType(Nothing, Integer?), CType(Nothing, Date?), CType(Nothing, Date?), False, repId, det, False)
        End If
        ' Whatever was not applied is rounded to cents and stored as an advance in the customer's
        ' favour, in the same transaction.
        If restante > 0.005D Then
            Dim antId As Long = CobranzaOperacionesPos.RegistrarAnticipoEnTransaccion(cn, tx, FamiliaCobranza.Cliente, clienteId, repSuc, usuarioId, Math.Round(restante, 2), "Deposito de " & deQuien & " (saldo a su favor)", fpId, CType(Nothing, Long?), repId, CType(Nothing, Date?), False)
            ' The return is the collection id when charges were paid, otherwise the advance id; it
            ' stays 0 when the total is no more than half a cent and no charge was paid.
            If cobroId = 0 Then cobroId = antId
        End If
        Return cobroId
    End Function

End Module
