Imports System.Data
Imports Npgsql

''' <summary>
''' Vigilancia de la ESCRITURA de dinero hecha fuera de la interfaz. La bitacora
''' sis_auditoria_dinero la llenan triggers del servidor de BD con los datos de la sesion
''' (login de BD, host del cliente, usuario del SO, programa, pid, usuario_id). Aqui solo se
''' consulta, salvo IgualarSaldo, que corrige el saldo de una cuenta con una ficha de autorizacion.
''' </summary>
Public Module AuditoriaDineroPos

    Public Const PermisoPantalla As String = "tesAuditoriaDinero"
    ''' <summary>
    ''' Both evidence listings are cut at this many rows, newest first.
    ''' </summary>
    Public Const LimiteRenglones As Integer = 1000
    ' Tablas que vigilan los triggers de auditoria de dinero.
    Public ReadOnly Tablas() As String = {
        "tes_repositorios_financieros", "ven_documentos", "ven_caja_sesiones",
        "tes_movimientos_tesoreria", "ven_caja_movimientos", "cxc_movimientos", "cxp_movimientos",
        "ven_caja_arqueos", "tes_arqueos"}
    ' Operacion documentada al igualar el saldo de una cuenta a la suma de sus movimientos.
    Public Const OperacionIgualarSaldo As String = "IGUALAR_SALDO_TESORERIA"

    'V E R I F I C A C I O N   D E   S A L D O S
    ''' <summary>
    '''     Compara el saldo de cada repositorio del ledger contra la suma de sus movimientos.
    '''     Devuelve las cuentas que no cuadran o que tienen escrituras MANUAL en la bitacora,
    '''     con la ultima de ellas: login de BD, host, usuario del SO y programa.
    ''' </summary>
    Public Function VerificarSaldosTesoreria() As DataTable
        ' INGRESO adds and any other naturaleza subtracts. For example, a saldo_actual of 1500.00
        ' against movements summing to 1200.00 gives a diferencia of 300.00. An account with no
        ' movements is compared against 0. Any account with a MANUAL write is listed even if it
        ' balances. The ultimo_* columns aggregate newest id first and keep the first element, so
        ' they describe the latest manual write. The join uses r.id::text because registro_id is
        ' text.
        Return Consultar("
SELECT r.id repositorio_id, r.codigo, r.nombre, r.tipo,
       r.saldo_actual,
       COALESCE(m.calculado, 0) saldo_calculado,
       r.saldo_actual - COALESCE(m.calculado, 0) diferencia,
       COALESCE(m.movimientos, 0) movimientos,
       COALESCE(a.escrituras_manuales, 0) escrituras_manuales,
       a.ultima_manual, a.ultimo_db_login, a.ultimo_host, a.ultimo_so_usuario, a.ultimo_programa
FROM tes_repositorios_financieros r
LEFT JOIN (
        SELECT repositorio_id,
               SUM(CASE WHEN naturaleza='INGRESO' THEN importe ELSE -importe END) calculado,
               COUNT(*) movimientos
        FROM tes_movimientos_tesoreria GROUP BY repositorio_id) m
    ON m.repositorio_id = r.id
LEFT JOIN (
        SELECT registro_id, COUNT(*) escrituras_manuales, MAX(fecha) ultima_manual,
               split_part(string_agg(COALESCE(db_login, db_usuario)::text, '\n' ORDER BY id DESC), '\n', 1) ultimo_db_login,
               split_part(string_agg(COALESCE(host_cliente,'?')::text, '\n' ORDER BY id DESC), '\n', 1) ultimo_host,
               split_part(string_agg(COALESCE(so_usuario,'?')::text, '\n' ORDER BY id DESC), '\n', 1) ultimo_so_usuario,
               split_part(string_agg(COALESCE(programa,'?')::text, '\n' ORDER BY id DESC), '\n', 1) ultimo_programa
        FROM sis_auditoria_dinero
        WHERE tabla = 'tes_repositorios_financieros' AND origen = 'MANUAL'
        GROUP BY registro_id) a
    ON a.registro_id = r.id::text
WHERE r.saldo_actual <> COALESCE(m.calculado, 0) OR a.escrituras_manuales IS NOT NULL
ORDER BY ABS(r.saldo_actual - COALESCE(m.calculado, 0)) DESC
LIMIT " & LimiteRenglones, Nothing)
    End Function

    ' C O N S U L T A   D E   E V I D E N C I A
    ''' <summary>
    '''     Bitacora: cambios sospechosos (escritura MANUAL o un movimiento del ledger
    '''     modificado). Las escrituras normales de la interfaz no salen aqui.
    '''     Cada renglon trae el usuario de la aplicacion, el login de BD, el host del cliente,
    '''     el usuario del SO y el programa.
    ''' </summary>
    Public Function ObtenerEscriturasSospechosas(desde As Date, hasta As Date, tabla As String) As DataTable
        ' An empty or unlisted table name adds no table filter, so every watched table is
        ' returned.
        Dim filtroTabla As String = ""
        ' The name goes into the SQL text only after it matches an entry of Tablas.
        If Not String.IsNullOrWhiteSpace(tabla) AndAlso Tablas.Contains(tabla) Then _
            filtroTabla = " AND d.tabla = '" & tabla & "'"
        ' In delta a missing side counts as 0: 100 to 80 gives -20, and a row with only a new
        ' value gives that value. Rows with append_only true are labeled as a modified ledger,
        ' whatever their origen.
        Return Consultar("
SELECT d.fecha, d.tabla, d.operacion, d.registro_id, d.referencia, d.campo,
       d.valor_anterior, d.valor_nuevo,
       COALESCE(d.valor_nuevo,0) - COALESCE(d.valor_anterior,0) delta,
       d.append_only, d.origen,
       CASE WHEN d.append_only=true THEN 'Ledger modificado' ELSE 'Escritura fuera de la app' END motivo,
       d.usuario_id, u.usuario, u.nombre usuario_nombre,
       COALESCE(d.db_login, d.db_usuario) db_login, d.host_cliente, d.so_usuario,
       d.programa, d.pid_cliente, d.conexion_id
FROM sis_auditoria_dinero d
LEFT JOIN sis_usuarios u ON u.id = d.usuario_id
WHERE d.fecha >= @desde AND d.fecha < (@hasta + INTERVAL '1 DAY')
  AND (d.origen = 'MANUAL' OR d.append_only = true)" & filtroTabla & "
ORDER BY d.id DESC
LIMIT " & LimiteRenglones,
            Sub(c)
                c.Parameters.AddWithValue("@desde", desde.Date)
                c.Parameters.AddWithValue("@hasta", hasta.Date)
            End Sub)
    End Function

    ''' <summary>Toda la evidencia de un registro, mas reciente arriba: ¿esta fila se escribio desde la interfaz o fuera de ella?</summary>
    Public Function ObtenerEvidencia(tabla As String, registroId As String) As DataTable
        ' Unlisted names return an empty table without a query; this check is what allows tabla to
        ' be concatenated below.
        If Not Tablas.Contains(tabla) Then Return New DataTable()
        Return Consultar("
SELECT d.fecha, d.operacion, d.campo, d.valor_anterior, d.valor_nuevo, d.origen,
       d.usuario_id, u.usuario, u.nombre usuario_nombre,
       COALESCE(d.db_login, d.db_usuario) db_login, d.host_cliente, d.so_usuario,
       d.programa, d.pid_cliente, d.conexion_id
FROM sis_auditoria_dinero d
LEFT JOIN sis_usuarios u ON u.id = d.usuario_id
WHERE d.tabla = '" & tabla & "' AND d.registro_id = @reg
ORDER BY d.id DESC
LIMIT 500",
            Sub(c) c.Parameters.AddWithValue("@reg", registroId))
    End Function

    ''' <summary>Primer escritura registrada en la bitacora (Nothing si no hay).</summary>
    Public Function ObtenerInicioAuditoria() As Date?
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            If Not ExisteTablaAuditoria(cn) Then Return Nothing
            Using cmd As New NpgsqlCommand("SELECT MIN(fecha) FROM sis_auditoria_dinero", cn)
                Dim obj As Object = cmd.ExecuteScalar()
                If obj Is Nothing OrElse IsDBNull(obj) Then Return Nothing
                Return Convert.ToDateTime(obj)
            End Using
        End Using
    End Function

    Private Function ExisteTablaAuditoria(cn As NpgsqlConnection) As Boolean
        Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM information_schema.tables WHERE table_schema=current_schema() AND table_name='sis_auditoria_dinero'", cn)
            Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    'r e p a r a c i o n
    Public Class IgualarSaldoRequestDTO
        Public Property Motivo As String = ""
        Public Property UsuarioId As Integer
        Public Property Ficha As String
    End Class
    Public Class IgualarSaldoResultadoDTO
        Public Property Repositorio As String = ""
        Public Property SaldoAntes As Decimal
        Public Property SaldoMovimientos As Decimal
        Public Property SaldoDespues As Decimal
    End Class
    ''' <summary>
    '''     Iguala el saldo de la cuenta a la suma de sus movimientos, para que el ledger cuadre
    '''     despues de una escritura manual que descuadro el agregado. Exige un motivo y una
    '''     ficha de autorizacion de un solo uso; la intervencion queda en la bitacora.
    ''' </summary>
    Public Function IgualarSaldo(repositorioId As Integer, req As IgualarSaldoRequestDTO) As IgualarSaldoResultadoDTO
        ' Nothing counts as an empty motivo. A motivo shorter than 5 characters after trimming is
        ' rejected before any connection opens.
        If req Is Nothing Then Throw New ArgumentException("Falta la solicitud.")
        Dim motivo As String = If(req.Motivo, "").Trim()
        If motivo.Length < 5 Then Throw New ArgumentException("Escribe el motivo: queda en la auditoria.")

        Dim res As New IgualarSaldoResultadoDTO()
        Dim idFicha As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                ' FOR UPDATE locks the account row until the transaction ends, so its balance
                ' cannot change between this read and the UPDATE below.
                Using cmd As New NpgsqlCommand("SELECT codigo || ' ' || nombre, saldo_actual FROM tes_repositorios_financieros WHERE id=@id FOR UPDATE", cn, tx)
                    cmd.Parameters.AddWithValue("@id", repositorioId)
                    Using dr = cmd.ExecuteReader()
                        ' Throwing inside the transaction leaves it uncommitted, and disposing it
                        ' rolls back.
                        If Not dr.Read() Then Throw New InvalidOperationException("La cuenta no existe.")
                        res.Repositorio = dr.GetString(0)
                        res.SaldoAntes = dr.GetDecimal(1)
                    End Using
                End Using
                ' Uses the same sign rule as VerificarSaldosTesoreria; with no movements the
                ' target balance is 0.
                Using cmd As New NpgsqlCommand("SELECT COALESCE(SUM(CASE WHEN naturaleza='INGRESO' THEN importe ELSE -importe END),0) FROM tes_movimientos_tesoreria WHERE repositorio_id=@id", cn, tx)
                    cmd.Parameters.AddWithValue("@id", repositorioId)
                    res.SaldoMovimientos = Convert.ToDecimal(cmd.ExecuteScalar())
                End Using
                ' This is checked before the ficha is consumed, so a request on an account that
                ' already balances does not use one up.
                If res.SaldoAntes = res.SaldoMovimientos Then
                    Throw New InvalidOperationException(res.Repositorio & " ya cuadra con sus movimientos.")
                End If
                ' Se exige una ficha de autorizacion de un solo uso para esta operacion y esta cuenta.
                idFicha = FichasAutorizacionPos.ConsumirOFallar(cn, tx, req.Ficha, req.UsuarioId,
                                                               OperacionIgualarSaldo, "tes_repositorios_financieros",
                                                               repositorioId.ToString())
                ' With true, set_config lasts only for this transaction, so the
                ' REPARACION_AUDITORIA origin ends at Commit. Both statements run in one command,
                ' so the marker is already set when the UPDATE fires the triggers.
                Using cmd As New NpgsqlCommand("SELECT set_config('teltarel.origen', 'REPARACION_AUDITORIA', true);
                                                UPDATE tes_repositorios_financieros SET saldo_actual=@s WHERE id=@id", cn, tx)
                    cmd.Parameters.AddWithValue("@s", res.SaldoMovimientos)
                    cmd.Parameters.AddWithValue("@id", repositorioId)
                    cmd.ExecuteNonQuery()
                End Using
                tx.Commit()
            End Using
        End Using
        ' The bitacora entry below is written after Commit, outside the transaction; if it fails,
        ' the balance change stays.
        res.SaldoDespues = res.SaldoMovimientos
        ' Deja en la bitacora quien autorizo, el cambio de saldo y el motivo de la intervencion.
        Bitacora.RegistrarBitacora(OperacionIgualarSaldo, "tes_repositorios_financieros", repositorioId,
            res.Repositorio & ": saldo " & res.SaldoAntes.ToString("N2") & " -> " & res.SaldoDespues.ToString("N2") &
            " (suma de sus movimientos; diferencia " & (res.SaldoAntes - res.SaldoDespues).ToString("N2") &
            "). Autorizo usuario " & idFicha & ". Motivo: " & motivo)
        Return res
    End Function

    '  H E L P E R   D E   C O N S U L T A  (solo lectura, defensiva si aun no existe la bitacora)
    Private Function Consultar(sql As String, agregarParametros As Action(Of NpgsqlCommand)) As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' VerificarSaldosTesoreria also joins sis_auditoria_dinero, so it too returns an empty
            ' table when that table is missing.
            If Not ExisteTablaAuditoria(cn) Then Return dt
            Using da As New NpgsqlDataAdapter(sql, cn)
                If agregarParametros IsNot Nothing Then agregarParametros(da.SelectCommand)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

End Module
