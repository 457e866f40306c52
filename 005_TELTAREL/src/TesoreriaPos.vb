' Keeps the balance of each financial repository (branch cash box, a person's cash, bank) and
' moves money between them. Every balance change goes through Mover, which inserts a row in
' tes_movimientos_tesoreria and adjusts saldo_actual inside the caller's transaction, so balance
' and ledger stay in step. Cash-desk events (opening fund, withdrawals, deposits, closing,
' corrections) pick a destination through RepositorioDestinoDeLaCaja or RepositorioSinTurno and
' hand arrivals to LlevarA, which either credits at once or leaves the money in transit via
' RecepcionDineroPos. Cancellations and recovery queries find earlier movements by the concept
' prefixes written here ("Retiro de caja #id:", "Deposito a caja #id:", "Retiro del fondo #id:"),
' so those texts must not change. The remaining public functions are read-only queries and catalog
' maintenance, each opening its own connection.
Imports Npgsql
Imports NpgsqlTypes

''' <summary>
''' Tesoreria: el saldo de cada repositorio financiero (caja de sucursal, efectivo de una persona,
''' banco) y la ruta del dinero entre ellos. Cada movimiento es un renglon de
''' tes_movimientos_tesoreria con su naturaleza (INGRESO suma, EGRESO resta) y mueve
''' saldo_actual del repositorio en la misma transaccion. La ruta: la caja entrega a su
''' repositorio destino (cat_cajas.entrega_a_repositorio_id o la caja de la sucursal); cada
''' repositorio entrega al siguiente (entrega_a_repositorio_id) y el ultimo escalon puede ser un
''' acreedor (entrega_a_proveedor_id). Lo que llega a un repositorio que recibe con validacion
''' queda en transito (RecepcionDineroPos) hasta que su responsable lo cuenta.
''' </summary>
Public Module TesoreriaPos

    ''' <summary>Hasta donde ve un usuario los movimientos de dinero de otros.</summary>
    Public Class AlcanceConsultaDTO
        ''' <summary>
        ''' True when the user is an administrator or holds the see-other-repositories permission;
        ''' AlcanceConsulta then returns at once, leaving TodasLasCajas False and Ruta empty.
        ''' </summary>
        Public Property VeTodo As Boolean
        ''' <summary>
        ''' Set only for users without full view, from CajaPos.EsSupervisorCaja for the given
        ''' branch.
        ''' </summary>
        Public Property TodasLasCajas As Boolean
        ''' <summary>El usuario y quienes le entregan su dinero, escalon por escalon.</summary>
        Public Property Ruta As Integer() = {}
    End Class

    ''' <summary>
    ''' A literal SQL list that is concatenated after "tipo IN" in several queries, so both cash
    ''' types are treated the same wherever cash repositories are selected.
    ''' </summary>
    Private Const TiposEfectivo As String = "('EFECTIVO','CAJA_EFECTIVO_SUCURSAL')"

    ''' <summary>Ve todo el dinero quien tiene el permiso de repositorios ajenos (o es administrador).</summary>
    Public ReadOnly Property VeTodoElDinero As Boolean
        Get
            ' Reads the current session, not a given user id; AlcanceConsulta instead checks the
            ' permission for the user it receives.
            Return Sesion.EsAdministradorPerfil OrElse Sesion.TienePermiso("tesRepositoriosAjenos")
        End Get
    End Property

    ' ---------------------------------------------------------------- nucleo

    ''' <summary>Registra un movimiento y mueve el saldo del repositorio. Devuelve su id.</summary>
    Friend Function Mover(cn As NpgsqlConnection, tx As NpgsqlTransaction, repositorioId As Integer,
            tipoMovimiento As String, naturaleza As String, importe As Decimal, documentoId As Long?,
            concepto As String, usuarioId As Integer, Optional cajaSesionId As Long? = Nothing,
            Optional contraparteId As Integer? = Nothing, Optional fecha As Date? = Nothing) As Long
        ' Rounding happens before the zero check, so an amount such as 0.004 becomes 0.00 and is
        ' rejected; Math.Round on Decimal uses banker's rounding, so 2.345 is stored as 2.34.
        importe = Math.Round(importe, 2)
        ' Movements are always positive amounts; the direction comes only from naturaleza, so
        ' callers pass Math.Abs of signed differences.
        If importe <= 0D Then Throw New ArgumentException("El importe del movimiento de tesoreria debe ser mayor a cero.")
        Dim id As Long
        ' The ledger row is inserted first so its id can be returned; if the balance update below
        ' throws, the caller's rollback discards this row as well.
        Using cmd As New NpgsqlCommand(
            "INSERT INTO tes_movimientos_tesoreria (tipo_movimiento, naturaleza, repositorio_id, importe, documento_id, concepto, usuario_id, caja_sesion_id, repositorio_contraparte_id, fecha) " &
            "VALUES (@t, @n, @r, @i, @d, @c, @u, @s, @cp, COALESCE(@f, CURRENT_TIMESTAMP)) RETURNING id", cn, tx)
            cmd.Parameters.AddWithValue("@t", tipoMovimiento)
            cmd.Parameters.AddWithValue("@n", naturaleza)
            cmd.Parameters.AddWithValue("@r", repositorioId)
            cmd.Parameters.AddWithValue("@i", importe)
            ' Optional references go in as typed NULLs so PostgreSQL knows the column type even
            ' when no value is given.
            cmd.Parameters.Add(New NpgsqlParameter("@d", NpgsqlDbType.Bigint) With {.Value = If(documentoId.HasValue, CObj(documentoId.Value), DBNull.Value)})
            ' The concept is cut to 200 characters; the prefixes that later searches rely on sit
            ' at the start and survive the cut.
            cmd.Parameters.Add(New NpgsqlParameter("@c", NpgsqlDbType.Varchar) With {.Value = Left(If(concepto, ""), 200)})
            ' A user id of zero or less is stored as NULL rather than as a missing user.
            cmd.Parameters.Add(New NpgsqlParameter("@u", NpgsqlDbType.Integer) With {.Value = If(usuarioId > 0, CObj(usuarioId), DBNull.Value)})
            cmd.Parameters.Add(New NpgsqlParameter("@s", NpgsqlDbType.Bigint) With {.Value = If(cajaSesionId.HasValue, CObj(cajaSesionId.Value), DBNull.Value)})
            cmd.Parameters.Add(New NpgsqlParameter("@cp", NpgsqlDbType.Integer) With {.Value = If(contraparteId.HasValue, CObj(contraparteId.Value), DBNull.Value)})
            ' With no date given, COALESCE in the INSERT falls back to CURRENT_TIMESTAMP, so
            ' manual dates are only used when the caller supplies one.
            cmd.Parameters.Add(New NpgsqlParameter("@f", NpgsqlDbType.Timestamp) With {.Value = If(fecha.HasValue, CObj(fecha.Value), DBNull.Value)})
            id = Convert.ToInt64(cmd.ExecuteScalar())
        End Using
        ' COALESCE treats a NULL balance as zero, so a repository that never had a balance starts
        ' counting from the first movement.
        Using cmd As New NpgsqlCommand("UPDATE tes_repositorios_financieros SET saldo_actual = COALESCE(saldo_actual,0) + @i WHERE id=@r", cn, tx)
            ' Any naturaleza other than exactly "INGRESO" subtracts; for example an EGRESO of 150
            ' lowers a balance of 1000 to 850.
            cmd.Parameters.AddWithValue("@i", If(naturaleza = "INGRESO", importe, -importe))
            cmd.Parameters.AddWithValue("@r", repositorioId)
            ' Exactly one row must change; zero rows means the repository id does not exist and
            ' the whole transaction is expected to be rolled back by the caller.
            If cmd.ExecuteNonQuery() <> 1 Then Throw New InvalidOperationException("Repositorio financiero no encontrado (id " & repositorioId & ").")
        End Using
        Return id
    End Function

    ''' <summary>Lleva dinero a un destino: si el destino recibe con validacion (y no es de la misma
    ''' persona que el origen) queda en transito; si no, entra de una vez. Devuelve el movimiento
    ''' de entrada, o 0 si quedo en transito.</summary>
    Private Function LlevarA(cn As NpgsqlConnection, tx As NpgsqlTransaction, tipoMovimiento As String,
            destinoId As Integer, origenId As Integer?, importe As Decimal, documentoId As Long?,
            concepto As String, usuarioId As Integer, cajaSesionId As Long?, cajaMovimientoId As Long?,
            Optional fecha As Date? = Nothing) As Long
        ' Both checks are delegated to RecepcionDineroPos; money between two repositories of the
        ' same responsible person skips the count even when the destination normally validates
        ' arrivals.
        If RecepcionDineroPos.RecibeConValidacion(cn, tx, destinoId) AndAlso
           Not RecepcionDineroPos.MismoResponsable(cn, tx, origenId, destinoId) Then
            ' In transit no balance changes here; the amount only enters the destination later
            ' through AcreditarRecibido with the counted figure.
            RecepcionDineroPos.Enviar(cn, tx, tipoMovimiento, destinoId, origenId, importe, documentoId, concepto, usuarioId, cajaSesionId, cajaMovimientoId)
            Return 0
        End If
        ' The origin is stored as the counterpart, which is how CancelarMovimientoManual later
        ' finds the destination half of a transfer.
        Return Mover(cn, tx, destinoId, tipoMovimiento, "INGRESO", importe, documentoId, concepto, usuarioId, cajaSesionId, origenId, fecha)
    End Function

    ''' <summary>
    ''' Runs a single-value query inside the given transaction; pares alternates parameter name and
    ''' value, and a Nothing value is sent as DBNull.
    ''' </summary>
    Private Function Escalar(cn As NpgsqlConnection, tx As NpgsqlTransaction, sql As String, ParamArray pares() As Object) As Object
        Using cmd As New NpgsqlCommand(sql, cn, tx)
            For i = 0 To pares.Length - 1 Step 2
                cmd.Parameters.AddWithValue(CStr(pares(i)), If(pares(i + 1), DBNull.Value))
            Next
            Dim v = cmd.ExecuteScalar()
            ' A missing row and a SQL NULL both come back as Nothing, so callers test one
            ' condition for both.
            Return If(v Is Nothing OrElse IsDBNull(v), Nothing, v)
        End Using
    End Function

    ''' <summary>
    ''' Turns the Nothing from Escalar into a null Integer? and anything else into Int32.
    ''' </summary>
    Private Function EnteroONada(v As Object) As Integer?
        Return If(v Is Nothing, CType(Nothing, Integer?), Convert.ToInt32(v))
    End Function

    ' ---------------------------------------------------------------- repositorios

    Public Function TipoRepositorioLegible(tipo As String) As String
        ' Matching ignores case and surrounding spaces; unknown types fall through to the
        ' lowercase original text.
        Select Case If(tipo, "").Trim().ToUpperInvariant()
            Case "CAJA_EFECTIVO_SUCURSAL" : Return "caja de sucursal"
            Case "EFECTIVO" : Return "efectivo"
            Case "BANCO" : Return "banco"
            Case Else : Return If(tipo, "").ToLowerInvariant()
        End Select
    End Function

    ''' <summary>
    ''' An unknown repository id yields no row, so the result is False rather than an exception.
    ''' </summary>
    Friend Function EsEfectivo(cn As NpgsqlConnection, tx As NpgsqlTransaction, repositorioId As Integer) As Boolean
        Dim v = Escalar(cn, tx, "SELECT tipo IN " & TiposEfectivo & " FROM tes_repositorios_financieros WHERE id=@r", "@r", repositorioId)
        Return v IsNot Nothing AndAlso CBool(v)
    End Function

    ''' <summary>El repositorio de efectivo a cargo del usuario en la sucursal (o de toda la
    ''' empresa); 0 si no tiene.</summary>
    Friend Function RepositorioACargoDe(cn As NpgsqlConnection, tx As NpgsqlTransaction, sucursalId As Integer, usuarioId As Integer) As Integer
        ' Picks the user's active cash repository for the branch or a company-wide one; ordering
        ' by "sucursal_id IS NULL" puts branch repositories first (false sorts before true), then
        ' EFECTIVO before CAJA_EFECTIVO_SUCURSAL, then the lowest id.
        Dim v = Escalar(cn, tx, "SELECT id FROM tes_repositorios_financieros WHERE activo = true AND responsable_usuario_id=@u AND tipo IN " & TiposEfectivo &
            " AND (sucursal_id=@s OR sucursal_id IS NULL) ORDER BY (sucursal_id IS NULL), (tipo='EFECTIVO') DESC, id LIMIT 1", "@u", usuarioId, "@s", sucursalId)
        ' Zero, not Nothing, signals "none", which is why callers test suyo > 0.
        Return If(v Is Nothing, 0, Convert.ToInt32(v))
    End Function

    ''' <summary>La caja general de la sucursal: su repositorio de caja o el primero CAJA_EFECTIVO_SUCURSAL activo.</summary>
    Friend Function CajaGeneral(cn As NpgsqlConnection, tx As NpgsqlTransaction, sucursalId As Integer) As Integer?
        ' The branch's configured cash repository wins only if that repository is active;
        ' otherwise the lowest-id active CAJA_EFECTIVO_SUCURSAL of the branch is used, and Nothing
        ' comes back when neither exists.
        Return EnteroONada(Escalar(cn, tx,
            "SELECT COALESCE((SELECT s.repositorio_caja_id FROM sis_sucursales s JOIN tes_repositorios_financieros r ON r.id = s.repositorio_caja_id AND r.activo WHERE s.id=@s)," &
            " (SELECT id FROM tes_repositorios_financieros WHERE sucursal_id=@s AND tipo='CAJA_EFECTIVO_SUCURSAL' AND activo = true ORDER BY id LIMIT 1))", "@s", sucursalId))
    End Function

    ''' <summary>La caja general de la sucursal con su saldo, o el motivo de que no la haya.</summary>
    Public Function ObtenerCajaGeneral(sucursalId As Integer) As CajaGeneralDTO
        ' Runs outside any transaction, so the balance shown is the committed one at read time.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim id = CajaGeneral(cn, Nothing, sucursalId)
            ' A DTO with Encontrada left False and a message tells the caller why there is no cash
            ' box instead of throwing.
            If Not id.HasValue Then Return New CajaGeneralDTO With {.Mensaje = "La sucursal no tiene caja general (repositorio CAJA_EFECTIVO_SUCURSAL activo)."}
            Using cmd As New NpgsqlCommand("SELECT COALESCE(nombre,''), COALESCE(saldo_actual,0) FROM tes_repositorios_financieros WHERE id=@r", cn)
                cmd.Parameters.AddWithValue("@r", id.Value)
                Using dr = cmd.ExecuteReader()
                    dr.Read()
                    ' Name and balance come back as empty text and zero when the columns are NULL.
                    Return New CajaGeneralDTO With {.Encontrada = True, .RepositorioId = id.Value, .Nombre = dr.GetString(0), .Saldo = dr.GetDecimal(1)}
                End Using
            End Using
        End Using
    End Function

    ''' <summary>A donde va el dinero de quien opera sin turno de caja: su propio repositorio de
    ''' efectivo o, si no tiene, la caja general de la sucursal.</summary>
    Friend Function RepositorioSinTurno(cn As NpgsqlConnection, tx As NpgsqlTransaction, sucursalId As Integer, usuarioId As Integer) As Integer?
        ' Own cash repository first, so a user with one never feeds the branch cash box directly
        ' when working without a shift.
        Dim suyo = RepositorioACargoDe(cn, tx, sucursalId, usuarioId)
        If suyo > 0 Then Return suyo
        Return CajaGeneral(cn, tx, sucursalId)
    End Function

    ''' <summary>El repositorio al que entrega la caja del turno: el de la caja o la caja general de la sucursal.</summary>
    Friend Function RepositorioDestinoDeLaCaja(cn As NpgsqlConnection, tx As NpgsqlTransaction, sucursalId As Integer, cajaSesionId As Long) As Integer?
        ' The join with an active repository means a cash desk pointing to a deactivated
        ' repository falls back to the branch's general cash box.
        Dim deLaCaja = EnteroONada(Escalar(cn, tx,
            "SELECT c.entrega_a_repositorio_id FROM ven_caja_sesiones s JOIN cat_cajas c ON c.id = s.caja_id" &
            " JOIN tes_repositorios_financieros r ON r.id = c.entrega_a_repositorio_id AND r.activo WHERE s.id=@s", "@s", cajaSesionId))
        If deLaCaja.HasValue Then Return deLaCaja
        Return CajaGeneral(cn, tx, sucursalId)
    End Function

    ''' <summary>
    ''' Returns the creditor a repository hands its cash to, or Nothing when the repository or the
    ''' column is empty.
    ''' </summary>
    Friend Function AcreedorDelRepositorio(cn As NpgsqlConnection, tx As NpgsqlTransaction, repositorioId As Integer) As Integer?
        Return EnteroONada(Escalar(cn, tx, "SELECT entrega_a_proveedor_id FROM tes_repositorios_financieros WHERE id=@r", "@r", repositorioId))
    End Function

    ''' <summary>
    ''' Opens its own connection; Nothing means the repository does not deliver to another
    ''' repository (it may still deliver to a creditor).
    ''' </summary>
    Public Function EntregaDeRepositorio(repositorioId As Integer) As Integer?
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Return EnteroONada(Escalar(cn, Nothing, "SELECT entrega_a_repositorio_id FROM tes_repositorios_financieros WHERE id=@r", "@r", repositorioId))
        End Using
    End Function

    ''' <summary>El cajero tiene su repositorio de efectivo en la sucursal; si no lo tiene nace
    ''' aqui, entregando a la caja general. Devuelve su id.</summary>
    Friend Function AsegurarRepositorioDeCajero(cn As NpgsqlConnection, tx As NpgsqlTransaction, sucursalId As Integer, usuarioId As Integer) As Integer
        ' Reuses an existing repository so repeated shift openings never create duplicates for the
        ' same user and branch.
        Dim suyo = RepositorioACargoDe(cn, tx, sucursalId, usuarioId)
        If suyo > 0 Then Return suyo
        Dim general = CajaGeneral(cn, tx, sucursalId)
        ' Built as INSERT ... SELECT from the branch and the user, so if either id does not exist
        ' no row is produced and RETURNING gives nothing.
        Using cmd As New NpgsqlCommand(
            "INSERT INTO tes_repositorios_financieros (empresa_id, sucursal_id, tipo, codigo, nombre, moneda_id, responsable_usuario_id, entrega_a_repositorio_id, saldo_actual, activo) " &
            "SELECT COALESCE(s.empresa_id, 1), s.id, 'EFECTIVO', CONCAT('EFE-', s.id, '-', u.id), CONCAT('Efectivo de ', COALESCE(u.nombre::text, u.usuario::text)), " &
            "       (SELECT moneda_id FROM tes_repositorios_financieros WHERE id=@g), u.id, @g, 0, true " &
            "  FROM sis_sucursales s, sis_usuarios u WHERE s.id=@s AND u.id=@u RETURNING id", cn, tx)
            cmd.Parameters.AddWithValue("@s", sucursalId)
            cmd.Parameters.AddWithValue("@u", usuarioId)
            cmd.Parameters.Add(New NpgsqlParameter("@g", NpgsqlDbType.Integer) With {.Value = If(general.HasValue, CObj(general.Value), DBNull.Value)})
            Dim v = cmd.ExecuteScalar()
            ' ExecuteScalar returns Nothing when the SELECT matched no row, which is the missing
            ' branch or user case.
            If v Is Nothing Then Throw New InvalidOperationException("No se pudo crear el repositorio del cajero: sucursal o usuario inexistente.")
            Return Convert.ToInt32(v)
        End Using
    End Function

    ''' <summary>El efectivo de un repositorio que solo saca su responsable lo mueve el responsable,
    ''' un autorizado o quien tiene el permiso de repositorios ajenos.</summary>
    Friend Sub ExigirDuenoDelEfectivo(cn As NpgsqlConnection, tx As NpgsqlTransaction, repositorioId As Integer, usuarioId As Integer,
            Optional ficha As String = Nothing)
        ' The flag is "foreign" only when the repository is restricted to its responsible, someone
        ' owns or is authorized on it, the user is not the responsible and is not on the
        ' authorized list; IS DISTINCT FROM makes a NULL responsible count as different from the
        ' user.
        Using cmd As New NpgsqlCommand(
            "SELECT nombre, (solo_responsable_saca AND (responsable_usuario_id IS NOT NULL OR EXISTS (SELECT 1 FROM tes_repositorio_autorizados a WHERE a.repositorio_id = r.id))" &
            "   AND responsable_usuario_id IS DISTINCT FROM @u AND NOT EXISTS (SELECT 1 FROM tes_repositorio_autorizados a WHERE a.repositorio_id = r.id AND a.usuario_id = @u))" &
            "  FROM tes_repositorios_financieros r WHERE r.id=@r", cn, tx)
            cmd.Parameters.AddWithValue("@r", repositorioId)
            cmd.Parameters.AddWithValue("@u", usuarioId)
            Dim nombre As String, ajeno As Boolean
            Using dr = cmd.ExecuteReader()
                ' A missing repository is an error here so callers never move money out of an id
                ' that does not exist.
                If Not dr.Read() Then Throw New InvalidOperationException("Repositorio financiero no encontrado (id " & repositorioId & ").")
                nombre = If(dr.IsDBNull(0), "", dr.GetString(0))
                ' A NULL flag (for example solo_responsable_saca unset) counts as not foreign, so
                ' anyone may take the cash.
                ajeno = Not dr.IsDBNull(1) AndAlso dr.GetBoolean(1)
            End Using
            ' The permission is checked for the given user id from the database, not from the
            ' current session.
            If ajeno AndAlso Not Sesion.UsuarioTienePermiso(cn, usuarioId, "tesRepositoriosAjenos") Then
                ' Con la ficha de un supervisor lo saca otro; sin ella, no.
                If String.IsNullOrWhiteSpace(ficha) Then Throw New InvalidOperationException("El efectivo de '" & nombre & "' solo lo saca su responsable o un autorizado.")
                ' The supervisor token is consumed against this repository id, so one token cannot
                ' be reused for another repository.
                FichasAutorizacionPos.ConsumirOFallar(cn, tx, ficha, usuarioId, "EFECTIVO_AJENO", "tes_repositorios_financieros", repositorioId.ToString())
            End If
        End Using
    End Sub

    ' ---------------------------------------------------------------- caja

    ''' <summary>El fondo con que abre el turno sale del efectivo del cajero hacia el cajon.</summary>
    Friend Sub RegistrarFondoDelTurno(cn As NpgsqlConnection, tx As NpgsqlTransaction, sucursalId As Integer, cajaSesionId As Long,
            usuarioId As Integer, fondoInicial As Decimal, usuarioActualId As Integer)
        ' A zero or negative fund records nothing and does not create the cashier's repository.
        If fondoInicial <= 0D Then Return
        ' Creating the repository on demand guarantees the fund always has a source, even for a
        ' cashier who never had one.
        Dim repo = AsegurarRepositorioDeCajero(cn, tx, sucursalId, usuarioId)
        ' The fund leaves the cashier's own cash as an EGRESO; the person recorded is the acting
        ' user when given, else the cashier.
        Mover(cn, tx, repo, "DEPOSITO_CAJA", "EGRESO", fondoInicial, Nothing, "Fondo del turno #" & cajaSesionId,
              If(usuarioActualId > 0, usuarioActualId, usuarioId), cajaSesionId)
    End Sub

    Private Function CajeroDelTurno(cn As NpgsqlConnection, tx As NpgsqlTransaction, cajaSesionId As Long) As Integer
        ' A NULL opener is also returned as Nothing by Escalar, so it raises the same error as a
        ' missing session.
        Dim v = Escalar(cn, tx, "SELECT usuario_apertura_id FROM ven_caja_sesiones WHERE id=@s", "@s", cajaSesionId)
        If v Is Nothing Then Throw New InvalidOperationException("Sesion de caja no encontrada.")
        Return Convert.ToInt32(v)
    End Function

    ''' <summary>El fondo que se saca del cajon regresa al efectivo de quien abrio el turno. El
    ''' concepto "Retiro del fondo #movimiento:" es la marca que busca el aviso del fondo.</summary>
    Friend Sub RegistrarRetiroDelFondo(cn As NpgsqlConnection, tx As NpgsqlTransaction, sucursalId As Integer, cajaSesionId As Long,
            movimientoId As Long, importe As Decimal, usuarioId As Integer, concepto As String, fechaManual As Date?)
        ' The money goes back to whoever opened the shift, not to the person taking it out of the
        ' drawer.
        Dim repo = AsegurarRepositorioDeCajero(cn, tx, sucursalId, CajeroDelTurno(cn, tx, cajaSesionId))
        ' The concept starts with the "Retiro del fondo #movement:" prefix that
        ' RevertirRetiroDeCaja, Donde and RecuperarRetirosSinDestino search for.
        Mover(cn, tx, repo, "RETIRO_CAJA", "INGRESO", importe, Nothing, "Retiro del fondo #" & movimientoId & ": " & concepto,
              usuarioId, cajaSesionId, Nothing, fechaManual)
    End Sub

    ''' <summary>Un retiro (EGRESO) del cajon lleva el efectivo al destino elegido o al de la caja;
    ''' un deposito (INGRESO) al cajon sale del repositorio destino de la caja. Un destino de otra
    ''' sucursal pide la ficha de cruce. Devuelve el repositorio tocado, o Nothing si la caja no
    ''' tiene repositorio.</summary>
    Friend Function RegistrarRetiroDeCaja(cn As NpgsqlConnection, tx As NpgsqlTransaction, sucursalId As Integer, cajaSesionId As Long,
            movimientoId As Long, naturaleza As String, importe As Decimal, usuarioId As Integer, concepto As String,
            fechaManual As Date?, repositorioDestinoId As Integer, fichaCruce As String) As Integer?
        ' An explicit destination overrides the cash desk's configured one; zero or less means
        ' "use the configured route".
        Dim destino As Integer? = If(repositorioDestinoId > 0, repositorioDestinoId, RepositorioDestinoDeLaCaja(cn, tx, sucursalId, cajaSesionId))
        ' Returning Nothing with no movement lets the cash operation go on even when the money has
        ' nowhere to land in treasury.
        If Not destino.HasValue Then Return Nothing
        If naturaleza = "EGRESO" Then
            ' The branch is read only for active repositories; a company-wide or inactive
            ' destination yields Nothing and skips the cross-branch token.
            Dim sucDestino = EnteroONada(Escalar(cn, tx, "SELECT sucursal_id FROM tes_repositorios_financieros WHERE id=@r AND activo", "@r", destino.Value))
            ' The cross-branch token is needed only when the user chose the destination, it
            ' belongs to another branch and the session is not an administrator's.
            If repositorioDestinoId > 0 AndAlso sucDestino.HasValue AndAlso sucDestino.Value <> sucursalId AndAlso Not Sesion.EsAdministradorPerfil Then
                FichasAutorizacionPos.ConsumirOFallar(cn, tx, fichaCruce, usuarioId, "RETIRO_CAJA_OTRA_SUCURSAL", "ven_caja_movimientos", movimientoId.ToString())
            End If
            ' No origin repository is passed, so LlevarA's same-responsible check compares against
            ' no origin.
            LlevarA(cn, tx, "RETIRO_CAJA", destino.Value, Nothing, importe, Nothing, "Retiro de caja #" & movimientoId & ": " & concepto,
                    usuarioId, cajaSesionId, movimientoId, fechaManual)
        Else
            ' A deposit into the drawer takes the cash from the cash desk's destination repository
            ' as an EGRESO with the "Deposito a caja #" prefix.
            Mover(cn, tx, destino.Value, "DEPOSITO_CAJA", "EGRESO", importe, Nothing, "Deposito a caja #" & movimientoId & ": " & concepto,
                  usuarioId, cajaSesionId, Nothing, fechaManual)
        End If
        Return destino
    End Function

    ''' <summary>Al cancelar un movimiento de caja: si su efectivo sigue en transito se anula el
    ''' envio; si ya entro a tesoreria, cada movimiento suyo se revierte con la naturaleza contraria.</summary>
    Friend Sub RevertirRetiroDeCaja(cn As NpgsqlConnection, tx As NpgsqlTransaction, cajaSesionId As Long, movimientoId As Long,
            usuarioId As Integer, motivo As String)
        ' If the money is still in transit, annulling the shipment is the whole reversal because
        ' no balance had moved yet.
        If RecepcionDineroPos.AnularEnTransito(cn, tx, cajaSesionId, movimientoId, usuarioId, motivo).HasValue Then Return
        ' Rows are gathered first because the reader must be closed before Mover runs new commands
        ' on the same connection.
        Dim originales As New List(Of (Repo As Integer, Tipo As String, Nat As String, Importe As Decimal))
        Using cmd As New NpgsqlCommand(
            "SELECT repositorio_id, tipo_movimiento, naturaleza, importe FROM tes_movimientos_tesoreria WHERE caja_sesion_id=@s" &
            " AND (concepto LIKE @r OR concepto LIKE @d OR concepto LIKE @f) ORDER BY id", cn, tx)
            cmd.Parameters.AddWithValue("@s", cajaSesionId)
            cmd.Parameters.AddWithValue("@r", "Retiro de caja #" & movimientoId & ":%")
            cmd.Parameters.AddWithValue("@d", "Deposito a caja #" & movimientoId & ":%")
            cmd.Parameters.AddWithValue("@f", "Retiro del fondo #" & movimientoId & ":%")
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    originales.Add((dr.GetInt32(0), dr.GetString(1), dr.GetString(2), dr.GetDecimal(3)))
                End While
            End Using
        End Using
        For Each o In originales
            ' DEPOSITO_CAJA becomes REVERSO_DEPOSITO; every other type, including RETIRO_CAJA from
            ' a fund withdrawal, becomes REVERSO_RETIRO.
            Dim tipoReverso = If(o.Tipo = "DEPOSITO_CAJA", "REVERSO_DEPOSITO", "REVERSO_RETIRO")
            ' The reversal uses the opposite nature with the same amount, e.g. an INGRESO of 200
            ' becomes an EGRESO of 200; its concept does not match the prefixes, so reversals are
            ' never picked up by later searches.
            Mover(cn, tx, o.Repo, tipoReverso, If(o.Nat = "INGRESO", "EGRESO", "INGRESO"), o.Importe, Nothing,
                  "Cancelacion del movimiento de caja #" & movimientoId & ": " & motivo, usuarioId, cajaSesionId)
        Next
    End Sub

    ''' <summary>Al cerrar el turno lo contado va al repositorio destino de la caja (en transito si
    ''' ese repositorio recibe con validacion). Devuelve el repositorio, o Nothing si no hay.</summary>
    Friend Function RegistrarLiquidacionCaja(cn As NpgsqlConnection, tx As NpgsqlTransaction, sucursalId As Integer, cajaSesionId As Long,
            efectivoContado As Decimal, usuarioId As Integer, documentoCierreId As Long?) As Integer?
        ' Liquidation follows the same route as withdrawals: the cash desk's destination or the
        ' branch's general cash box.
        Dim destino = RepositorioDestinoDeLaCaja(cn, tx, sucursalId, cajaSesionId)
        If Not destino.HasValue Then Return Nothing
        ' A zero count records nothing but still returns the destination, so callers see the route
        ' as existing.
        If efectivoContado > 0D Then
            LlevarA(cn, tx, "LIQUIDACION_CAJA", destino.Value, Nothing, efectivoContado, documentoCierreId,
                    "Liquidacion de caja, turno #" & cajaSesionId, usuarioId, cajaSesionId, Nothing)
        End If
        Return destino
    End Function

    ''' <summary>Corrige lo liquidado de un turno en <paramref name="delta"/>. Devuelve 0 si la
    ''' liquidacion sigue en transito (se corrige lo que va en camino), el movimiento hecho, o
    ''' Nothing si la caja no tiene repositorio.</summary>
    Friend Function RegistrarCorreccionLiquidacionCaja(cn As NpgsqlConnection, tx As NpgsqlTransaction, sucursalId As Integer, cajaSesionId As Long,
            delta As Decimal, usuarioId As Integer, documentoId As Long?, concepto As String) As Long?
        ' A correction needs the same destination as the original liquidation; without one nothing
        ' is recorded and Nothing is returned.
        Dim destino = RepositorioDestinoDeLaCaja(cn, tx, sucursalId, cajaSesionId)
        If Not destino.HasValue Then Return Nothing
        ' Rounding first means a tiny delta such as 0.001 becomes zero and is treated as no
        ' correction.
        delta = Math.Round(delta, 2)
        ' Zero is returned both when there is nothing to correct and when the in-transit shipment
        ' absorbed the change.
        If delta = 0D OrElse RecepcionDineroPos.CorregirLiquidacionEnTransito(cn, tx, cajaSesionId, delta) Then Return 0L
        ' The sign of delta picks the nature; for example -15.50 becomes an EGRESO of 15.50 from
        ' the destination.
        Return Mover(cn, tx, destino.Value, "LIQUIDACION_CAJA", If(delta > 0D, "INGRESO", "EGRESO"), Math.Abs(delta), documentoId,
                     concepto, usuarioId, cajaSesionId)
    End Function

    ''' <summary>Efectivo cobrado o pagado sin turno de caja: entra o sale del repositorio fijo o
    ''' del de quien lo captura.</summary>
    Friend Sub RegistrarEfectivoFueraDeTurno(cn As NpgsqlConnection, tx As NpgsqlTransaction, sucursalId As Integer, usuarioId As Integer,
            tipoTesoreria As String, naturaleza As String, importe As Decimal, documentoId As Long, concepto As String,
            Optional repositorioFijoId As Integer = 0)
        ' A fixed repository beats the user's route; otherwise the user's own cash or the branch
        ' cash box is used.
        Dim repo As Integer? = If(repositorioFijoId > 0, repositorioFijoId, RepositorioSinTurno(cn, tx, sucursalId, usuarioId))
        If Not repo.HasValue Then Throw New InvalidOperationException("No hay caja abierta ni repositorio de efectivo para registrar este dinero: abre un turno o pide que te asignen un repositorio.")
        ' Only outgoing cash checks ownership, and no token is passed, so money leaving someone
        ' else's restricted repository fails unless the user has the permission.
        If naturaleza = "EGRESO" Then ExigirDuenoDelEfectivo(cn, tx, repo.Value, usuarioId)
        Mover(cn, tx, repo.Value, tipoTesoreria, naturaleza, importe, documentoId, concepto, usuarioId)
    End Sub

    ''' <summary>Lo que se recibe de un envio entra al destino con lo contado.</summary>
    Friend Function AcreditarRecibido(cn As NpgsqlConnection, tx As NpgsqlTransaction, tipoMovimiento As String, destinoId As Integer,
            origenId As Integer?, contado As Decimal, documentoId As Long?, concepto As String, usuarioId As Integer,
            cajaSesionId As Long?) As Long
        ' Credits the counted amount, not the amount that was sent, so a shortage shows as the gap
        ' between the two.
        Return Mover(cn, tx, destinoId, tipoMovimiento, "INGRESO", contado, documentoId, concepto, usuarioId, cajaSesionId, origenId)
    End Function

    ''' <summary>La diferencia de un arqueo (positiva sobrante, negativa faltante) entra o sale del repositorio.</summary>
    Friend Function RegistrarAjustePorArqueo(cn As NpgsqlConnection, tx As NpgsqlTransaction, repositorioId As Integer, diferencia As Decimal,
            cuentaContableContraparteId As Integer?, concepto As String, usuarioId As Integer) As Long
        ' Sign picks the nature: -12.30 becomes an EGRESO of 12.30; a zero difference reaches
        ' Mover and raises its zero-amount error.
        Return Mover(cn, tx, repositorioId, "AJUSTE", If(diferencia > 0D, "INGRESO", "EGRESO"), Math.Abs(diferencia), Nothing, concepto, usuarioId)
    End Function

    ' ---------------------------------------------------------------- operaciones de tesoreria

    ''' <summary>Deposito (INGRESO) o retiro (EGRESO) de un solo repositorio. Devuelve el movimiento.</summary>
    Public Function RegistrarDepositoRetiro(repositorioId As Integer, tipoMovimiento As String, importe As Decimal,
            cuentaContableContraparteId As Integer?, concepto As String, usuarioId As Integer, Optional ficha As String = Nothing) As Long
        ' The type is trimmed and upper-cased so "deposito " is accepted as DEPOSITO.
        Dim tipo = If(tipoMovimiento, "").Trim().ToUpperInvariant()
        If tipo <> "DEPOSITO" AndAlso tipo <> "RETIRO" Then Throw New ArgumentException("El movimiento debe ser DEPOSITO o RETIRO.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    ' Only withdrawals need the owner check; anyone may put money in.
                    If tipo = "RETIRO" Then ExigirDuenoDelEfectivo(cn, tx, repositorioId, usuarioId, ficha)
                    ' All steps share one transaction; any exception below rolls back both the
                    ' ledger row and the balance change.
                    Dim id = Mover(cn, tx, repositorioId, tipo, If(tipo = "DEPOSITO", "INGRESO", "EGRESO"), importe, Nothing, concepto, usuarioId)
                    tx.Commit()
                    Return id
                Catch
                    tx.Rollback() : Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>Traspaso entre dos repositorios: sale del origen y entra (o va en transito) al destino.</summary>
    Public Function RegistrarTraspaso(origenId As Integer, destinoId As Integer, importe As Decimal, concepto As String,
            usuarioId As Integer, Optional documentoReferenciaId As Long? = Nothing, Optional ficha As String = Nothing) As Long
        ' Checked before opening a connection, so equal ids never touch the database.
        If origenId = destinoId Then Throw New InvalidOperationException("El origen y el destino del traspaso son el mismo repositorio.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    ' Ownership is checked on the origin only; the destination may belong to
                    ' anyone.
                    ExigirDuenoDelEfectivo(cn, tx, origenId, usuarioId, ficha)
                    ' The origin's EGRESO stores the destination as counterpart; its id is the one
                    ' returned and the one a manual cancellation targets.
                    Dim id = Mover(cn, tx, origenId, "TRASPASO", "EGRESO", importe, documentoReferenciaId, concepto, usuarioId, Nothing, destinoId)
                    ' The destination side may stay in transit, in which case only the origin
                    ' balance changes now.
                    LlevarA(cn, tx, "TRASPASO", destinoId, origenId, importe, documentoReferenciaId, concepto, usuarioId, Nothing, Nothing)
                    tx.Commit()
                    Return id
                Catch
                    tx.Rollback() : Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>Entrega el efectivo al siguiente escalon de la ruta: al repositorio al que entrega,
    ''' o al acreedor si es el ultimo escalon.</summary>
    Public Function EntregarAlSiguiente(repositorioId As Integer, importe As Decimal, usuarioId As Integer, concepto As String,
            Optional ficha As String = Nothing) As Long
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    Dim siguiente As Integer?, proveedor As Integer?, sucursal As Integer?, nombre As String = ""
                    ' FOR UPDATE locks the repository row until commit, so two deliveries from the
                    ' same repository run one after the other.
                    Using cmd As New NpgsqlCommand("SELECT entrega_a_repositorio_id, entrega_a_proveedor_id, sucursal_id, COALESCE(nombre,'') FROM tes_repositorios_financieros WHERE id=@r FOR UPDATE", cn, tx)
                        cmd.Parameters.AddWithValue("@r", repositorioId)
                        Using dr = cmd.ExecuteReader()
                            If Not dr.Read() Then Throw New InvalidOperationException("Repositorio financiero no encontrado (id " & repositorioId & ").")
                            siguiente = If(dr.IsDBNull(0), CType(Nothing, Integer?), dr.GetInt32(0))
                            proveedor = If(dr.IsDBNull(1), CType(Nothing, Integer?), dr.GetInt32(1))
                            sucursal = If(dr.IsDBNull(2), CType(Nothing, Integer?), dr.GetInt32(2))
                            nombre = dr.GetString(3)
                        End Using
                    End Using
                    ' Ownership is checked after the row is locked, within the same transaction as
                    ' the movement.
                    ExigirDuenoDelEfectivo(cn, tx, repositorioId, usuarioId, ficha)
                    ' An empty concept becomes "Entrega de " plus the repository name.
                    Dim texto = If(String.IsNullOrWhiteSpace(concepto), "Entrega de " & nombre, concepto)
                    Dim id As Long
                    ' Another repository takes precedence over a creditor; GuardarRepositorio
                    ' refuses to store both at once.
                    If siguiente.HasValue Then
                        id = Mover(cn, tx, repositorioId, "ENTREGA_EFECTIVO_SALIDA", "EGRESO", importe, Nothing, texto, usuarioId, Nothing, siguiente)
                        LlevarA(cn, tx, "ENTREGA_EFECTIVO_ENTRADA", siguiente.Value, repositorioId, importe, Nothing, texto, usuarioId, Nothing, Nothing)
                    ElseIf proveedor.HasValue Then
                        ' A company-wide repository has no branch, so the payment is filed under
                        ' the session's main branch.
                        id = CajaPos.PagarAlAcreedor(cn, tx, proveedor.Value, sucursal.GetValueOrDefault(Sesion.SucursalPrincipalID), usuarioId,
                                                     importe, texto, Nothing, repositorioId)
                    Else
                        ' Reaching here means neither target is configured; the exception rolls
                        ' back with nothing moved.
                        Throw New InvalidOperationException("'" & nombre & "' no entrega a nadie: configura a quien entrega en Tesoreria > Cajas y bancos.")
                    End If
                    tx.Commit()
                    Return id
                Catch
                    tx.Rollback() : Throw
                End Try
            End Using
        End Using
    End Function

    ' ---------------------------------------------------------------- consultas

    ''' <summary>Quien ve que: todo (permiso de repositorios ajenos), todas las cajas (supervisor
    ''' de caja de la sucursal) o solo su ruta (el y quienes le entregan dinero).</summary>
    Public Function AlcanceConsulta(usuarioId As Integer, sucursalId As Integer) As AlcanceConsultaDTO
        Dim r As New AlcanceConsultaDTO()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The administrator test reads the current session while the permission is checked for
            ' the given user.
            r.VeTodo = Sesion.EsAdministradorPerfil OrElse Sesion.UsuarioTienePermiso(cn, usuarioId, "tesRepositoriosAjenos")
            If r.VeTodo Then Return r
            r.TodasLasCajas = CajaPos.EsSupervisorCaja(usuarioId, sucursalId)
            ' The user always heads the route, even when no repository delivers to them.
            Dim ruta As New List(Of Integer) From {usuarioId}
            ' The recursive query starts from repositories the user is responsible for and
            ' repeatedly adds repositories delivering to one already found; UNION drops repeats,
            ' which also stops loops in the delivery chain.
            Using cmd As New NpgsqlCommand(
                "WITH RECURSIVE arbol AS (SELECT id, responsable_usuario_id FROM tes_repositorios_financieros WHERE responsable_usuario_id=@u" &
                " UNION SELECT h.id, h.responsable_usuario_id FROM tes_repositorios_financieros h JOIN arbol a ON h.entrega_a_repositorio_id = a.id)" &
                " SELECT DISTINCT responsable_usuario_id FROM arbol WHERE responsable_usuario_id IS NOT NULL AND responsable_usuario_id <> @u", cn)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        ruta.Add(dr.GetInt32(0))
                    End While
                End Using
            End Using
            r.Ruta = ruta.ToArray()
        End Using
        Return r
    End Function

    ''' <summary>Los libros (repositorios) que el usuario ve: todos, o los que tiene a cargo, en
    ''' los que esta autorizado o es lector, y los que le entregan a ellos.</summary>
    Public Function LibrosQueVe(usuarioId As Integer, todos As Boolean) As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter(
                "WITH RECURSIVE arbol AS (SELECT r.id FROM tes_repositorios_financieros r WHERE @todos OR r.responsable_usuario_id=@u" &
                "   OR EXISTS (SELECT 1 FROM tes_repositorio_autorizados a WHERE a.repositorio_id=r.id AND a.usuario_id=@u)" &
                "   OR EXISTS (SELECT 1 FROM tes_repositorio_lectores l WHERE l.repositorio_id=r.id AND l.usuario_id=@u)" &
                "  UNION SELECT h.id FROM tes_repositorios_financieros h JOIN arbol a ON h.entrega_a_repositorio_id = a.id)" &
                " SELECT r.id, r.nombre, r.tipo, r.sucursal_id, r.saldo_actual FROM tes_repositorios_financieros r" &
                " WHERE r.activo = true AND r.id IN (SELECT id FROM arbol) ORDER BY r.tipo, r.nombre", cn)
                da.SelectCommand.Parameters.AddWithValue("@todos", todos)
                da.SelectCommand.Parameters.AddWithValue("@u", usuarioId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    Public Function PuedeVerLibro(repositorioId As Integer, usuarioId As Integer) As Boolean
        Return LibrosQueVe(usuarioId, False).Rows.Cast(Of DataRow)().Any(Function(r) Convert.ToInt32(r("id")) = repositorioId)
    End Function

    Public Function ObtenerSaldo(repositorioId As Integer) As Decimal
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' A missing repository or a NULL balance both read as zero.
            Dim v = Escalar(cn, Nothing, "SELECT saldo_actual FROM tes_repositorios_financieros WHERE id=@r", "@r", repositorioId)
            Return If(v Is Nothing, 0D, Convert.ToDecimal(v))
        End Using
    End Function

    ''' <summary>Texto de a donde fue el dinero de un documento: lo que entro o salio de cada
    ''' repositorio y lo que va en camino. Vacio si no movio dinero.</summary>
    Public Function DondeQuedoElDinero(documentoId As Long) As String
        ' Both filters use the same document id, so one call covers settled movements and
        ' shipments still on the way.
        Return Donde("m.documento_id=@id", "e.documento_id=@id", documentoId)
    End Function

    Public Function DondeQuedoElDineroMovimientoCaja(movimientoId As Long) As String
        ' A cash movement is found by its session plus the concept prefixes holding its id, and
        ' its shipments by caja_movimiento_id.
        Return Donde("m.caja_sesion_id=(SELECT caja_sesion_id FROM ven_caja_movimientos WHERE id=@id) AND (m.concepto LIKE @p1 OR m.concepto LIKE @p2 OR m.concepto LIKE @p3)",
                     "e.caja_movimiento_id=@id AND e.estado='EN_TRANSITO'", movimientoId)
    End Function

    Private Function Donde(filtroMov As String, filtroEnvio As String, id As Long) As String
        ' Lines are collected in the order movements then shipments, each group by id.
        Dim l As New List(Of String)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT m.naturaleza, COALESCE(r.nombre,''), r.tipo, m.importe FROM tes_movimientos_tesoreria m JOIN tes_repositorios_financieros r ON r.id = m.repositorio_id" &
                " WHERE " & filtroMov & " ORDER BY m.id", cn)
                ' The three prefix parameters are added on every call so both public callers can
                ' share this query builder.
                cmd.Parameters.AddWithValue("@id", id)
                cmd.Parameters.AddWithValue("@p1", "Retiro de caja #" & id & ":%")
                cmd.Parameters.AddWithValue("@p2", "Deposito a caja #" & id & ":%")
                cmd.Parameters.AddWithValue("@p3", "Retiro del fondo #" & id & ":%")
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        ' Each line reads "Entro a" or "Salio de", the repository name, its
                        ' readable type and the formatted amount.
                        l.Add(If(dr.GetString(0) = "INGRESO", "Entro a ", "Salio de ") & dr.GetString(1) &
                              " (" & TipoRepositorioLegible(If(dr.IsDBNull(2), "", dr.GetString(2))) & "): " & FormatoPos.Moneda(dr.GetDecimal(3)))
                    End While
                End Using
            End Using
            Using cmd As New NpgsqlCommand(
                "SELECT COALESCE(d.nombre,''), e.importe FROM tes_envios_dinero e JOIN tes_repositorios_financieros d ON d.id = e.destino_repositorio_id" &
                " WHERE " & filtroEnvio & " AND e.estado='EN_TRANSITO' ORDER BY e.id", cn)
                cmd.Parameters.AddWithValue("@id", id)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        l.Add("Va en camino a " & dr.GetString(0) & " (por recibir): " & FormatoPos.Moneda(dr.GetDecimal(1)))
                    End While
                End Using
            End Using
        End Using
        ' An empty list joins to an empty string, which is the "no money moved" result.
        Return String.Join(Environment.NewLine, l)
    End Function

    ' ---------------------------------------------------------------- libros y catalogo

    Private Function Tabla(sql As String, ParamArray pares() As Object) As DataTable
        ' Each call opens and closes its own connection outside any transaction; parameters follow
        ' the same name/value pairing as Escalar.
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter(sql, cn)
                For i = 0 To pares.Length - 1 Step 2
                    da.SelectCommand.Parameters.AddWithValue(CStr(pares(i)), If(pares(i + 1), DBNull.Value))
                Next
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    Private Const SqlMovimientos As String =
        "SELECT m.id, m.fecha, m.tipo_movimiento, m.naturaleza, m.importe, COALESCE(m.concepto,'') concepto, COALESCE(m.conciliado,false) conciliado," &
        " COALESCE(c.nombre,'') repositorio_contraparte, COALESCE(u.nombre::text,'') usuario, COALESCE(cj.codigo::text,'') caja, m.documento_id" &
        " FROM tes_movimientos_tesoreria m LEFT JOIN tes_repositorios_financieros c ON c.id = m.repositorio_contraparte_id" &
        " LEFT JOIN sis_usuarios u ON u.id = m.usuario_id LEFT JOIN ven_caja_sesiones s ON s.id = m.caja_sesion_id LEFT JOIN cat_cajas cj ON cj.id = s.caja_id" &
        " WHERE m.repositorio_id=@r AND m.fecha >= @de AND m.fecha < @a"

    ''' <summary>Los movimientos de un repositorio en el periodo (hasta inclusive).</summary>
    Public Function ObtenerEstadoCuenta(repositorioId As Integer, desde As Date, hasta As Date) As DataTable
        ' Adding one day to the end date makes the last day inclusive: a period ending on day D
        ' reads every movement before midnight of day D+1.
        Return Tabla(SqlMovimientos & " ORDER BY m.fecha, m.id", "@r", repositorioId, "@de", desde.Date, "@a", hasta.Date.AddDays(1))
    End Function

    ''' <summary>El libro del repositorio: un renglon SALDO_ANTERIOR con el saldo al empezar el
    ''' periodo, sus movimientos y en cada uno el saldo que va quedando.</summary>
    Public Function ObtenerLibroRepositorio(repositorioId As Integer, desde As Date, hasta As Date) As DataTable
        ' The movement list is loaded first and the opening balance is computed separately on
        ' another connection.
        Dim dt = ObtenerEstadoCuenta(repositorioId, desde, hasta)
        Dim anterior As Decimal
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The opening balance is the signed sum of every movement before the start date, not
            ' saldo_actual, so the ledger rebuilds from its own rows.
            Dim v = Escalar(cn, Nothing, "SELECT COALESCE(SUM(CASE WHEN naturaleza='INGRESO' THEN importe ELSE -importe END),0) FROM tes_movimientos_tesoreria WHERE repositorio_id=@r AND fecha < @de",
                            "@r", repositorioId, "@de", desde.Date)
            anterior = If(v Is Nothing, 0D, Convert.ToDecimal(v))
        End Using
        ' The running balance is added as a new column after the fill so SqlMovimientos stays
        ' shared with ObtenerEstadoCuenta.
        dt.Columns.Add("saldo", GetType(Decimal))
        Dim saldo = anterior
        For Each r As DataRow In dt.Rows
            ' Each row adds or subtracts its amount: opening 100, INGRESO 50 gives 150, then
            ' EGRESO 30 gives 120.
            saldo += If(Convert.ToString(r("naturaleza")) = "INGRESO", 1D, -1D) * Convert.ToDecimal(r("importe"))
            r("saldo") = saldo
        Next
        ' The opening row is built last and inserted at the top so it does not disturb the running
        ' sum above.
        Dim ini = dt.NewRow()
        ini("fecha") = desde.Date : ini("tipo_movimiento") = "SALDO_ANTERIOR" : ini("naturaleza") = ""
        ' Its amount and balance both hold the opening balance, and its nature is left empty so it
        ' is not read as income or expense.
        ini("importe") = anterior : ini("concepto") = "Saldo al " & desde.ToString("dd/MM/yyyy") : ini("conciliado") = False
        ini("repositorio_contraparte") = "" : ini("usuario") = "" : ini("caja") = "" : ini("saldo") = anterior
        dt.Rows.InsertAt(ini, 0)
        Return dt
    End Function

    ''' <summary>Marca un movimiento como conciliado contra el extracto del banco.</summary>
    Public Sub ConciliarMovimiento(movimientoId As Long)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The condition on conciliado makes this a one-time action; a second call updates no
            ' row.
            Using cmd As New NpgsqlCommand("UPDATE tes_movimientos_tesoreria SET conciliado=true, fecha_conciliacion=NOW() WHERE id=@id AND NOT COALESCE(conciliado,false)", cn)
                cmd.Parameters.AddWithValue("@id", movimientoId)
                ' Zero rows covers both a missing movement and one already reconciled, so the
                ' message names both.
                If cmd.ExecuteNonQuery() = 0 Then Throw New InvalidOperationException("El movimiento no existe o ya estaba conciliado.")
            End Using
        End Using
    End Sub

    ''' <summary>Cancela un movimiento manual (deposito, retiro o traspaso sin documento): lo
    ''' revierte con la naturaleza contraria, una sola vez.</summary>
    Public Function CancelarMovimientoManual(movimientoId As Long, usuarioId As Integer, motivo As String, Optional ficha As String = Nothing) As String
        ' A cancellation without a reason is refused before any database work.
        If String.IsNullOrWhiteSpace(motivo) Then Throw New InvalidOperationException("Escribe el motivo de la cancelacion.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    Dim repo As Integer, tipo As String, nat As String, importe As Decimal, contraparte As Integer?, documento As Long?, nombre As String
                    ' FOR UPDATE OF m locks only the movement row, so two cancellations of the
                    ' same movement run one after the other and the second sees the first's
                    ' reversal.
                    Using cmd As New NpgsqlCommand("SELECT m.repositorio_id, m.tipo_movimiento, m.naturaleza, m.importe, m.repositorio_contraparte_id, m.documento_id, COALESCE(r.nombre,'')" &
                            " FROM tes_movimientos_tesoreria m JOIN tes_repositorios_financieros r ON r.id = m.repositorio_id WHERE m.id=@id FOR UPDATE OF m", cn, tx)
                        cmd.Parameters.AddWithValue("@id", movimientoId)
                        Using dr = cmd.ExecuteReader()
                            If Not dr.Read() Then Throw New InvalidOperationException("Movimiento no encontrado.")
                            repo = dr.GetInt32(0) : tipo = dr.GetString(1) : nat = dr.GetString(2) : importe = dr.GetDecimal(3)
                            contraparte = If(dr.IsDBNull(4), CType(Nothing, Integer?), dr.GetInt32(4))
                            documento = If(dr.IsDBNull(5), CType(Nothing, Long?), dr.GetInt64(5))
                            nombre = dr.GetString(6)
                        End Using
                    End Using
                    ' Movements created by documents or cash desks are refused here; they have
                    ' their own reversal paths.
                    If tipo <> "DEPOSITO" AndAlso tipo <> "RETIRO" AndAlso tipo <> "TRASPASO" Then Throw New InvalidOperationException("Solo se cancelan aqui depositos, retiros y traspasos manuales; el resto se cancela desde su documento.")
                    If tipo = "TRASPASO" AndAlso documento.HasValue Then Throw New InvalidOperationException("Ese traspaso esta ligado a un documento: cancelalo desde el documento.")
                    ' A previous cancellation is detected by its concept prefix with this id;
                    ' cash-desk reversals use a different prefix and do not count.
                    If Convert.ToBoolean(Escalar(cn, tx, "SELECT EXISTS (SELECT 1 FROM tes_movimientos_tesoreria WHERE concepto LIKE @c)", "@c", "Cancelacion del movimiento #" & movimientoId & ":%")) Then
                        Throw New InvalidOperationException("Ese movimiento ya se cancelo.")
                    End If
                    ' Non-administrators must consume a supervisor token tied to this movement id.
                    If Not Sesion.EsAdministradorPerfil Then FichasAutorizacionPos.ConsumirOFallar(cn, tx, ficha, usuarioId, "CANCELACION_MOVIMIENTO_TESORERIA", "tes_movimientos_tesoreria", movimientoId.ToString())
                    Dim texto = "Cancelacion del movimiento #" & movimientoId & ": " & motivo.Trim()
                    Dim inverso = If(nat = "INGRESO", "EGRESO", "INGRESO")
                    ' The reversal type is "REVERSO_" plus the original type and keeps the
                    ' original document and counterpart.
                    Mover(cn, tx, repo, "REVERSO_" & tipo, inverso, importe, documento, texto, usuarioId, Nothing, contraparte)
                    ' The message tells where the money went, e.g. reversing an EGRESO of 500 from
                    ' "Caja A" says it returned to Caja A.
                    Dim mensaje = If(inverso = "INGRESO", "Regresaron ", "Salieron ") & FormatoPos.Moneda(importe) & If(inverso = "INGRESO", " a ", " de ") & nombre & "."
                    If tipo = "TRASPASO" AndAlso contraparte.HasValue Then
                        ' La otra mitad del traspaso: la entrada del destino (o su envio en transito).
                        Dim entradaDestino = Escalar(cn, tx, "SELECT id FROM tes_movimientos_tesoreria WHERE repositorio_id=@d AND tipo_movimiento='TRASPASO' AND naturaleza='INGRESO' AND repositorio_contraparte_id=@o AND importe=@i AND id > @id ORDER BY id LIMIT 1",
                                                 "@d", contraparte.Value, "@o", repo, "@i", importe, "@id", movimientoId)
                        If entradaDestino IsNot Nothing Then
                            ' If the money already entered the destination it is taken back out
                            ' there, leaving both repositories as before the transfer.
                            Mover(cn, tx, contraparte.Value, "REVERSO_TRASPASO", "EGRESO", importe, documento, texto, usuarioId, Nothing, repo)
                        Else
                            ' Otherwise the oldest matching in-transit shipment is annulled; if
                            ' none matches, no row changes and the cancellation still commits.
                            Using cmd As New NpgsqlCommand("UPDATE tes_envios_dinero SET estado='ANULADO', motivo=@m, recibido_por=@u, recibido_en=CURRENT_TIMESTAMP WHERE id=(SELECT id FROM tes_envios_dinero WHERE tipo_movimiento='TRASPASO' AND origen_repositorio_id=@o AND destino_repositorio_id=@d AND importe=@i AND estado='EN_TRANSITO' ORDER BY id LIMIT 1)", cn, tx)
                                cmd.Parameters.AddWithValue("@m", Left(texto, 300)) : cmd.Parameters.AddWithValue("@u", usuarioId)
                                cmd.Parameters.AddWithValue("@o", repo) : cmd.Parameters.AddWithValue("@d", contraparte.Value) : cmd.Parameters.AddWithValue("@i", importe)
                                cmd.ExecuteNonQuery()
                            End Using
                        End If
                    End If
                    tx.Commit()
                    ' Logged only after the commit, so only completed cancellations reach the log.
                    Bitacora.RegistrarBitacora("CANCELACION_MOVIMIENTO_TESORERIA", "tes_movimientos_tesoreria", movimientoId, texto)
                    Return mensaje
                Catch
                    tx.Rollback() : Throw
                End Try
            End Using
        End Using
    End Function

    Public Function ObtenerRepositoriosCatalogo() As DataTable
        ' "WHERE 1=1" lets the company filter fragment from Sesion be appended after it.
        Return Tabla("SELECT r.id, r.empresa_id, r.sucursal_id, COALESCE(s.nombre,'') sucursal, r.tipo, r.codigo, r.nombre, r.cuenta_contable_id, r.moneda_id," &
                     " r.responsable_usuario_id, COALESCE(u.nombre::text,'') responsable, r.saldo_actual, r.activo, r.entrega_a_repositorio_id, COALESCE(e.nombre,'') entrega_a," &
                     " r.entrega_a_proveedor_id, COALESCE(p.nombre,'') entrega_a_proveedor, r.solo_responsable_saca, r.recibe_con_validacion, r.faltante_recepcion_a_nomina" &
                     " FROM tes_repositorios_financieros r LEFT JOIN sis_sucursales s ON s.id = r.sucursal_id LEFT JOIN sis_usuarios u ON u.id = r.responsable_usuario_id" &
                     " LEFT JOIN tes_repositorios_financieros e ON e.id = r.entrega_a_repositorio_id LEFT JOIN cat_proveedores p ON p.id = r.entrega_a_proveedor_id" &
                     " WHERE 1=1" & Sesion.FragmentoFiltroEmpresa("r.empresa_id", False) & " ORDER BY r.tipo, r.nombre")
    End Function

    ''' <summary>Datos del repositorio y su acceso: autorizados y lectores como listas de ids.</summary>
    Public Function ObtenerRepositorioDetalle(id As Integer) As DataTable
        ' Authorized users and readers come back as comma-separated ids sorted ascending, or empty
        ' text when there are none.
        Return Tabla("SELECT r.*, COALESCE(u.nombre::text,'') responsable," &
                     " COALESCE((SELECT string_agg(a.usuario_id::text, ',' ORDER BY a.usuario_id) FROM tes_repositorio_autorizados a WHERE a.repositorio_id = r.id),'') autorizados," &
                     " COALESCE((SELECT string_agg(l.usuario_id::text, ',' ORDER BY l.usuario_id) FROM tes_repositorio_lectores l WHERE l.repositorio_id = r.id),'') lectores" &
                     " FROM tes_repositorios_financieros r LEFT JOIN sis_usuarios u ON u.id = r.responsable_usuario_id WHERE r.id=@id", "@id", id)
    End Function

    ''' <summary>Da de alta (id 0) o edita un repositorio. Un repositorio no entrega a si mismo
    ''' ni a la vez a otro repositorio y a un acreedor.</summary>
    Public Function GuardarRepositorio(id As Integer, empresaId As Integer, sucursalId As Integer?, tipo As String, codigo As String, nombre As String,
            cuentaContableId As Integer?, monedaId As Integer, responsableUsuarioId As Integer?, activo As Boolean,
            entregaARepositorioId As Integer?, entregaAProveedorId As Integer?, soloResponsableSaca As Boolean?) As Integer
        ' The name is the only required text; code and type have defaults below.
        If String.IsNullOrWhiteSpace(nombre) Then Throw New ArgumentException("Escribe el nombre del repositorio.")
        ' The self-delivery check only applies to existing repositories, since a new one has no id
        ' yet.
        If id > 0 AndAlso entregaARepositorioId.GetValueOrDefault() = id Then Throw New InvalidOperationException("Un repositorio no puede entregarse a si mismo.")
        ' Storing at most one delivery target keeps EntregarAlSiguiente's choice unambiguous.
        If entregaARepositorioId.HasValue AndAlso entregaAProveedorId.HasValue Then Throw New InvalidOperationException("Entrega a otro repositorio o a un acreedor, no a los dos.")
        ' A positive id updates, zero or less inserts; the update never touches saldo_actual and
        ' the insert starts it at zero, so balances only change through Mover.
        Dim sql = If(id > 0,
            "UPDATE tes_repositorios_financieros SET empresa_id=@e, sucursal_id=@s, tipo=@t, codigo=@c, nombre=@n, cuenta_contable_id=@cc, moneda_id=@m, responsable_usuario_id=@ru, activo=@a," &
            " entrega_a_repositorio_id=@er, entrega_a_proveedor_id=@ep, solo_responsable_saca=COALESCE(@sr, solo_responsable_saca) WHERE id=@id RETURNING id",
            "INSERT INTO tes_repositorios_financieros (empresa_id, sucursal_id, tipo, codigo, nombre, cuenta_contable_id, moneda_id, responsable_usuario_id, activo, entrega_a_repositorio_id, entrega_a_proveedor_id, solo_responsable_saca, saldo_actual)" &
            " VALUES (@e, @s, @t, @c, @n, @cc, @m, @ru, @a, @er, @ep, COALESCE(@sr, false), 0) RETURNING id")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@id", id)
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.Parameters.Add(New NpgsqlParameter("@s", NpgsqlDbType.Integer) With {.Value = If(sucursalId.HasValue, CObj(sucursalId.Value), DBNull.Value)})
                ' A missing type defaults to EFECTIVO and is upper-cased to match the type
                ' comparisons used elsewhere.
                cmd.Parameters.AddWithValue("@t", If(tipo, "EFECTIVO").Trim().ToUpperInvariant())
                cmd.Parameters.AddWithValue("@c", If(codigo, "").Trim())
                cmd.Parameters.AddWithValue("@n", nombre.Trim())
                cmd.Parameters.Add(New NpgsqlParameter("@cc", NpgsqlDbType.Integer) With {.Value = If(cuentaContableId.HasValue, CObj(cuentaContableId.Value), DBNull.Value)})
                cmd.Parameters.AddWithValue("@m", monedaId)
                cmd.Parameters.Add(New NpgsqlParameter("@ru", NpgsqlDbType.Integer) With {.Value = If(responsableUsuarioId.HasValue, CObj(responsableUsuarioId.Value), DBNull.Value)})
                cmd.Parameters.AddWithValue("@a", activo)
                cmd.Parameters.Add(New NpgsqlParameter("@er", NpgsqlDbType.Integer) With {.Value = If(entregaARepositorioId.HasValue, CObj(entregaARepositorioId.Value), DBNull.Value)})
                cmd.Parameters.Add(New NpgsqlParameter("@ep", NpgsqlDbType.Integer) With {.Value = If(entregaAProveedorId.HasValue, CObj(entregaAProveedorId.Value), DBNull.Value)})
                cmd.Parameters.Add(New NpgsqlParameter("@sr", NpgsqlDbType.Boolean) With {.Value = If(soloResponsableSaca.HasValue, CObj(soloResponsableSaca.Value), DBNull.Value)})
                Dim v = cmd.ExecuteScalar()
                ' On update RETURNING yields nothing when the id does not exist, so the error
                ' names the id.
                If v Is Nothing Then Throw New InvalidOperationException("Repositorio financiero no encontrado (id " & id & ").")
                Return Convert.ToInt32(v)
            End Using
        End Using
    End Function

    ''' <summary>Responsable, si solo el saca, autorizados, lectores y como recibe.</summary>
    Public Sub GuardarAccesoRepositorio(id As Integer, responsableUsuarioId As Integer?, soloResponsableSaca As Boolean?, usuarioId As Integer,
            autorizados As List(Of Integer), lectores As List(Of Integer), recibeConValidacion As Boolean?, faltanteRecepcionANomina As Boolean?)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    ' Each COALESCE keeps the stored value when the argument is null, so callers
                    ' send only what changes; a responsible cannot be cleared this way.
                    Using cmd As New NpgsqlCommand("UPDATE tes_repositorios_financieros SET responsable_usuario_id=COALESCE(@ru, responsable_usuario_id), solo_responsable_saca=COALESCE(@sr, solo_responsable_saca)," &
                            " recibe_con_validacion=COALESCE(@rv, recibe_con_validacion), faltante_recepcion_a_nomina=COALESCE(@fn, faltante_recepcion_a_nomina) WHERE id=@id", cn, tx)
                        cmd.Parameters.AddWithValue("@id", id)
                        cmd.Parameters.Add(New NpgsqlParameter("@ru", NpgsqlDbType.Integer) With {.Value = If(responsableUsuarioId.HasValue, CObj(responsableUsuarioId.Value), DBNull.Value)})
                        cmd.Parameters.Add(New NpgsqlParameter("@sr", NpgsqlDbType.Boolean) With {.Value = If(soloResponsableSaca.HasValue, CObj(soloResponsableSaca.Value), DBNull.Value)})
                        cmd.Parameters.Add(New NpgsqlParameter("@rv", NpgsqlDbType.Boolean) With {.Value = If(recibeConValidacion.HasValue, CObj(recibeConValidacion.Value), DBNull.Value)})
                        cmd.Parameters.Add(New NpgsqlParameter("@fn", NpgsqlDbType.Boolean) With {.Value = If(faltanteRecepcionANomina.HasValue, CObj(faltanteRecepcionANomina.Value), DBNull.Value)})
                        ' No matching row is an error before either list is touched, and the
                        ' rollback undoes nothing else.
                        If cmd.ExecuteNonQuery() = 0 Then Throw New InvalidOperationException("Repositorio financiero no encontrado (id " & id & ").")
                    End Using
                    ' Both access tables are handled with the same replace logic; the table names
                    ' are fixed strings, never user input.
                    For Each par In {("tes_repositorio_autorizados", autorizados), ("tes_repositorio_lectores", lectores)}
                        ' A Nothing list leaves that table as it is, while an empty list clears
                        ' it.
                        If par.Item2 Is Nothing Then Continue For
                        Using cmd As New NpgsqlCommand("DELETE FROM " & par.Item1 & " WHERE repositorio_id=@id", cn, tx)
                            cmd.Parameters.AddWithValue("@id", id) : cmd.ExecuteNonQuery()
                        End Using
                        ' The list is expanded with unnest; Distinct and ON CONFLICT keep a
                        ' repeated id from failing the insert.
                        Using cmd As New NpgsqlCommand("INSERT INTO " & par.Item1 & " (repositorio_id, usuario_id) SELECT @id, unnest(@u) ON CONFLICT DO NOTHING", cn, tx)
                            cmd.Parameters.AddWithValue("@id", id) : cmd.Parameters.AddWithValue("@u", par.Item2.Distinct().ToArray()) : cmd.ExecuteNonQuery()
                        End Using
                    Next
                    tx.Commit()
                Catch
                    tx.Rollback() : Throw
                End Try
            End Using
        End Using
        ' Logged after the transaction is committed and the connection closed.
        Bitacora.RegistrarBitacora("ACCESO_REPOSITORIO", "tes_repositorios_financieros", id, "Acceso del repositorio cambiado por el usuario " & usuarioId)
    End Sub

    ''' <summary>El acreedor al que entrega el repositorio (0 lo quita).</summary>
    Public Sub GuardarAcreedorRepositorio(id As Integer, proveedorId As Integer)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Setting a creditor clears the repository target (the CASE yields NULL), while
            ' removing the creditor keeps the existing repository target.
            Using cmd As New NpgsqlCommand("UPDATE tes_repositorios_financieros SET entrega_a_proveedor_id=@p, entrega_a_repositorio_id=CASE WHEN @p IS NULL THEN entrega_a_repositorio_id END WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id)
                ' Zero or a negative id is sent as NULL, which removes the creditor.
                cmd.Parameters.Add(New NpgsqlParameter("@p", NpgsqlDbType.Integer) With {.Value = If(proveedorId > 0, CObj(proveedorId), DBNull.Value)})
                If cmd.ExecuteNonQuery() = 0 Then Throw New InvalidOperationException("Repositorio financiero no encontrado (id " & id & ").")
            End Using
        End Using
    End Sub

    ''' <summary>Los repositorios de efectivo a los que el turno puede mandar un retiro, con el del corte marcado.</summary>
    Public Function RepositoriosEfectivoDeSesion(sesionId As Long) As List(Of RepositorioEfectivoDTO)
        Dim lista As New List(Of RepositorioEfectivoDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' A missing session gives an empty list rather than an error.
            Dim suc = EnteroONada(Escalar(cn, Nothing, "SELECT sucursal_id FROM ven_caja_sesiones WHERE id=@s", "@s", sesionId))
            If Not suc.HasValue Then Return lista
            ' Computed once so each row can be flagged as the destination the shift would use
            ' without a choice.
            Dim delCorte = RepositorioDestinoDeLaCaja(cn, Nothing, suc.Value, sesionId)
            Using cmd As New NpgsqlCommand("SELECT r.id, COALESCE(r.codigo,''), COALESCE(r.nombre,''), r.tipo, COALESCE(u.nombre::text,''), COALESCE(p.nombre,'')" &
                    " FROM tes_repositorios_financieros r LEFT JOIN sis_usuarios u ON u.id = r.responsable_usuario_id LEFT JOIN cat_proveedores p ON p.id = r.entrega_a_proveedor_id" &
                    " WHERE r.activo = true AND r.tipo IN " & TiposEfectivo & " AND (r.sucursal_id=@s OR r.sucursal_id IS NULL) ORDER BY r.tipo, r.nombre", cn)
                cmd.Parameters.AddWithValue("@s", suc.Value)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        lista.Add(New RepositorioEfectivoDTO With {.Id = dr.GetInt32(0), .Codigo = dr.GetString(1), .Nombre = dr.GetString(2), .Tipo = dr.GetString(3),
                                  .Responsable = dr.GetString(4), .Acreedor = dr.GetString(5), .EsDestinoDelCorte = delCorte.HasValue AndAlso delCorte.Value = dr.GetInt32(0)})
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ' ---------------------------------------------------------------- ruta del dinero

    Private Function FiltroSucursal(columna As String, sucursalId As Integer?) As String
        ' A branch id above zero keeps that branch's rows plus company-wide ones (NULL branch);
        ' zero or null adds no filter.
        Return If(sucursalId.GetValueOrDefault() > 0, " AND (" & columna & "=@s OR " & columna & " IS NULL)", "")
    End Function

    ''' <summary>Los escalones de la ruta: cada repositorio, a quien entrega y, si es acreedor,
    ''' lo que se le debe y lo que tiene a favor.</summary>
    Public Function ObtenerRutaDelDinero(sucursalId As Integer?) As DataTable
        ' @s is always passed, as zero when no branch is given, even when FiltroSucursal adds no
        ' condition.
        Return Tabla("SELECT r.id, COALESCE(r.codigo,'') codigo, r.nombre, r.tipo, r.responsable_usuario_id, COALESCE(u.nombre::text,'') responsable, r.saldo_actual," &
                     " r.entrega_a_repositorio_id, COALESCE(d.tipo,'') destino_tipo, r.entrega_a_proveedor_id, COALESCE(p.nombre,'') entrega_a_proveedor," &
                     " COALESCE((SELECT SUM(x.saldo) FROM ven_documentos x JOIN ven_tipos_documento t ON t.id = x.tipo_documento_id WHERE x.proveedor_id = r.entrega_a_proveedor_id AND x.estatus='ABIERTO' AND t.modulo_codigo='CXP' AND t.naturaleza='CARGO'),0) acreedor_deuda," &
                     " COALESCE((SELECT SUM(x.saldo) FROM ven_documentos x JOIN ven_tipos_documento t ON t.id = x.tipo_documento_id WHERE x.proveedor_id = r.entrega_a_proveedor_id AND x.estatus='ABIERTO' AND t.modulo_codigo='CXP' AND t.naturaleza<>'CARGO'),0) acreedor_a_favor," &
                     " (SELECT COUNT(*) FROM cat_cajas c WHERE c.activo = true AND (c.entrega_a_repositorio_id = r.id OR (c.entrega_a_repositorio_id IS NULL AND r.tipo = 'CAJA_EFECTIVO_SUCURSAL' AND c.sucursal_id = r.sucursal_id))) cajas_que_entregan," &
                     " CASE WHEN r.tipo <> 'BANCO' AND r.entrega_a_repositorio_id IS NULL AND r.entrega_a_proveedor_id IS NULL THEN 'No entrega a nadie' ELSE '' END problema" &
                     " FROM tes_repositorios_financieros r LEFT JOIN sis_usuarios u ON u.id = r.responsable_usuario_id LEFT JOIN tes_repositorios_financieros d ON d.id = r.entrega_a_repositorio_id" &
                     " LEFT JOIN cat_proveedores p ON p.id = r.entrega_a_proveedor_id WHERE r.activo = true" & FiltroSucursal("r.sucursal_id", sucursalId) & " ORDER BY r.tipo, r.nombre",
                     "@s", sucursalId.GetValueOrDefault())
    End Function

    ''' <summary>Las cajas: a donde entregan, su turno abierto, lo vendido y el efectivo en el cajon.</summary>
    Public Function ObtenerRutaCajas(sucursalId As Integer?) As DataTable
        ' A cash desk without its own destination shows the branch's configured cash repository.
        Return Tabla("SELECT c.id, c.codigo::text codigo, COALESCE(c.descripcion,'') descripcion, COALESCE(c.entrega_a_repositorio_id, s.repositorio_caja_id) destino_id," &
                     " t.id sesion_id, COALESCE(u.nombre::text,'') cajero," &
                     " COALESCE((SELECT SUM(CASE WHEN m.naturaleza='INGRESO' THEN m.importe ELSE -m.importe END) FROM ven_caja_movimientos m WHERE m.caja_sesion_id = t.id),0) efectivo," &
                     " COALESCE((SELECT SUM(d.total) FROM ven_documentos d JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id WHERE d.caja_sesion_id = t.id AND td.genero='VENTA' AND d.estatus <> 'CANCELADO'),0) vendido" &
                     " FROM cat_cajas c JOIN sis_sucursales s ON s.id = c.sucursal_id" &
                     " LEFT JOIN LATERAL (SELECT x.id, x.usuario_apertura_id FROM ven_caja_sesiones x WHERE x.caja_id = c.id AND x.fecha_cierre IS NULL ORDER BY x.id DESC LIMIT 1) t ON true" &
                     " LEFT JOIN sis_usuarios u ON u.id = t.usuario_apertura_id WHERE c.activo = true" &
                     If(sucursalId.GetValueOrDefault() > 0, " AND c.sucursal_id=@s", "") & " ORDER BY c.codigo", "@s", sucursalId.GetValueOrDefault())
    End Function

    ''' <summary>Los movimientos del turno abierto de la caja.</summary>
    Public Function ObtenerRutaCajaMovimientos(cajaId As Integer) As DataTable
        ' Uses the newest open shift of the desk; with none the subquery is NULL and the table
        ' comes back empty.
        Return Tabla("SELECT m.id, m.fecha, m.tipo_movimiento, m.naturaleza, m.importe, COALESCE(m.concepto,'') concepto, COALESCE(u.nombre::text,'') usuario" &
                     " FROM ven_caja_movimientos m LEFT JOIN sis_usuarios u ON u.id = m.usuario_id" &
                     " WHERE m.caja_sesion_id = (SELECT id FROM ven_caja_sesiones WHERE caja_id=@c AND fecha_cierre IS NULL ORDER BY id DESC LIMIT 1) ORDER BY m.id", "@c", cajaId)
    End Function

    ''' <summary>Las terminales bancarias: de que caja cobran, con que forma y a que banco depositan.</summary>
    Public Function ObtenerRutaTerminales(sucursalId As Integer?) As DataTable
        ' A terminal with no payment method shows "tarjeta".
        Return Tabla("SELECT t.id, t.caja_id, t.repositorio_id, COALESCE(fp.nombre,'tarjeta') forma, COALESCE(r.nombre,'') repositorio" &
                     " FROM cat_terminales_bancarias t JOIN cat_cajas c ON c.id = t.caja_id JOIN tes_repositorios_financieros r ON r.id = t.repositorio_id" &
                     " LEFT JOIN cat_formas_pago fp ON fp.id = t.forma_pago_id WHERE t.activo = true" &
                     If(sucursalId.GetValueOrDefault() > 0, " AND c.sucursal_id=@s", "") & " ORDER BY t.repositorio_id, t.caja_id", "@s", sucursalId.GetValueOrDefault())
    End Function

    ''' <summary>Los usuarios de la sucursal: que escalon tienen a su cargo, en que cajas cobran y a
    ''' donde entra su efectivo cuando no tienen turno.</summary>
    Public Function ObtenerRutaUsuarios(sucursalId As Integer) As DataTable
        ' A branch id of zero lists every active user and every cash desk they ever opened;
        ' otherwise only users assigned to the branch and desks used there.
        Dim dt = Tabla("SELECT u.id, u.nombre::text nombre, COALESCE(p.descripcion, p.codigo::text, '') perfil," &
                       " COALESCE((SELECT string_agg(DISTINCT c.codigo::text, ', ') FROM ven_caja_sesiones x JOIN cat_cajas c ON c.id = x.caja_id WHERE x.usuario_apertura_id = u.id AND (@s = 0 OR x.sucursal_id=@s)),'') cajas_usadas," &
                       " COALESCE((SELECT string_agg(r.nombre, ', ') FROM tes_repositorios_financieros r WHERE r.responsable_usuario_id = u.id AND r.activo),'') a_cargo" &
                       " FROM sis_usuarios u LEFT JOIN sis_perfiles p ON p.id = u.perfil_id WHERE u.activo = true" &
                       " AND (@s = 0 OR EXISTS (SELECT 1 FROM sis_usuario_sucursales us WHERE us.usuario_id = u.id AND us.sucursal_id=@s)) ORDER BY u.nombre", "@s", sucursalId)
        ' The extra columns are filled in code because they reuse RepositorioACargoDe and
        ' CajaGeneral instead of repeating their rules in SQL.
        For Each c In {"mueve", "destino", "destino_tipo", "problema"}
            dt.Columns.Add(c, GetType(String))
        Next
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            For Each r As DataRow In dt.Rows
                Dim u = Convert.ToInt32(r("id"))
                Dim suyo = RepositorioACargoDe(cn, Nothing, sucursalId, u)
                ' The destination follows the same rule as RepositorioSinTurno, with zero meaning
                ' none.
                Dim destino = If(suyo > 0, suyo, CajaGeneral(cn, Nothing, sucursalId).GetValueOrDefault())
                ' "mueve" combines the two activities, e.g. a user with desks used and
                ' repositories in charge gets "caja y efectivo".
                r("mueve") = If(Convert.ToString(r("cajas_usadas")) <> "", "caja", "") & If(Convert.ToString(r("a_cargo")) <> "", If(Convert.ToString(r("cajas_usadas")) <> "", " y ", "") & "efectivo", "")
                r("destino") = If(destino > 0, Convert.ToString(Escalar(cn, Nothing, "SELECT nombre FROM tes_repositorios_financieros WHERE id=@r", "@r", destino)), "")
                ' Tells whether the destination is the user's own repository, the branch cash box
                ' or missing.
                r("destino_tipo") = If(suyo > 0, "SU REPOSITORIO", If(destino > 0, "CAJA GENERAL", "NINGUNO"))
                r("problema") = If(destino > 0, "", "Sin repositorio ni caja general: su efectivo sin turno no tiene a donde entrar")
            Next
        End Using
        Return dt
    End Function

    ' ---------------------------------------------------------------- recuperaciones

    ''' <summary>Los turnos cerrados cuyo efectivo contado no llego a tesoreria (ni va en camino).
    ''' Con <paramref name="aplicar"/> se liquidan ahora, al repositorio destino de su caja.</summary>
    Public Function RecuperarCortesSinLiquidar(usuarioId As Integer, aplicar As Boolean) As List(Of String)
        ' A closed shift with counted cash is pending only when it has neither a LIQUIDACION_CAJA
        ' movement nor a non-annulled LIQUIDACION_CAJA shipment, so running it twice does not
        ' liquidate twice.
        Return Recuperar(usuarioId, aplicar,
            "SELECT s.id, s.sucursal_id, COALESCE(s.efectivo_contado,0), 'Turno #' || s.id FROM ven_caja_sesiones s" &
            " WHERE s.fecha_cierre IS NOT NULL AND COALESCE(s.efectivo_contado,0) > 0" &
            " AND NOT EXISTS (SELECT 1 FROM tes_movimientos_tesoreria t WHERE t.caja_sesion_id = s.id AND t.tipo_movimiento='LIQUIDACION_CAJA')" &
            " AND NOT EXISTS (SELECT 1 FROM tes_envios_dinero e WHERE e.caja_sesion_id = s.id AND e.tipo_movimiento='LIQUIDACION_CAJA' AND e.estado <> 'ANULADO') ORDER BY s.id",
            Function(cn, tx, sesion, suc, importe) RegistrarLiquidacionCaja(cn, tx, suc, sesion, importe, usuarioId, Nothing).HasValue)
    End Function

    ''' <summary>Los retiros de caja vigentes sin movimiento ni envio en tesoreria. Con
    ''' <paramref name="aplicar"/> su efectivo se lleva ahora al repositorio destino de su caja.</summary>
    Public Function RecuperarRetirosSinDestino(usuarioId As Integer, aplicar As Boolean) As List(Of String)
        ' The fifth column carries the session id, since the first column is the movement id.
        Return Recuperar(usuarioId, aplicar,
            "SELECT m.id, s.sucursal_id, m.importe, 'Retiro #' || m.id || ' del turno #' || s.id, s.id FROM ven_caja_movimientos m JOIN ven_caja_sesiones s ON s.id = m.caja_sesion_id" &
            " WHERE m.tipo_movimiento='RETIRO' AND m.naturaleza='EGRESO' AND COALESCE(m.estatus,'VIGENTE') <> 'CANCELADO' AND m.movimiento_cancelado_id IS NULL AND m.concepto_gasto_id IS NULL" &
            " AND NOT EXISTS (SELECT 1 FROM tes_movimientos_tesoreria t WHERE t.caja_sesion_id = s.id AND (t.concepto LIKE 'Retiro de caja #' || m.id || ':%' OR t.concepto LIKE 'Retiro del fondo #' || m.id || ':%'))" &
            " AND NOT EXISTS (SELECT 1 FROM tes_envios_dinero e WHERE e.caja_movimiento_id = m.id) ORDER BY m.id",
            Nothing)
    End Function

    ''' <summary>
    ''' Collects the pending rows, then reports them or applies each one, all in one transaction.
    ''' </summary>
    Private Function Recuperar(usuarioId As Integer, aplicar As Boolean, sql As String,
            liquidar As Func(Of NpgsqlConnection, NpgsqlTransaction, Long, Integer, Decimal, Boolean)) As List(Of String)
        Dim salida As New List(Of String)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    ' Rows are read fully before acting because the reader must be closed before
                    ' new commands run on the connection.
                    Dim pendientes As New List(Of (Id As Long, Suc As Integer, Importe As Decimal, Texto As String, Sesion As Long))
                    Using cmd As New NpgsqlCommand(sql, cn, tx)
                        Using dr = cmd.ExecuteReader()
                            While dr.Read()
                                ' Queries with four columns use the first id as the session; a
                                ' fifth column supplies the session explicitly.
                                pendientes.Add((dr.GetInt64(0), dr.GetInt32(1), dr.GetDecimal(2), dr.GetString(3), If(dr.FieldCount > 4, dr.GetInt64(4), dr.GetInt64(0))))
                            End While
                        End Using
                    End Using
                    For Each p In pendientes
                        ' Preview mode only lists text and commits a transaction that changed
                        ' nothing.
                        If Not aplicar Then salida.Add(p.Texto & ": " & FormatoPos.Moneda(p.Importe)) : Continue For
                        Dim hecho As Boolean
                        If liquidar IsNot Nothing Then
                            hecho = liquidar(cn, tx, p.Sesion, p.Suc, p.Importe)
                        Else
                            ' Zero destination means the cash desk's configured route, so no
                            ' cross-branch token is needed and the concept gets the recovery
                            ' wording.
                            hecho = RegistrarRetiroDeCaja(cn, tx, p.Suc, p.Sesion, p.Id, "EGRESO", p.Importe, usuarioId, "recuperado sin destino", Nothing, 0, Nothing).HasValue
                        End If
                        ' Each line tells whether the money moved or had no destination, in the
                        ' same order as the query.
                        salida.Add(p.Texto & ": " & FormatoPos.Moneda(p.Importe) & If(hecho, " recuperado.", " sin repositorio destino: no se movio."))
                    Next
                    ' All recoveries commit together; an exception in any one rolls back every
                    ' movement made in this run.
                    tx.Commit()
                Catch
                    tx.Rollback() : Throw
                End Try
            End Using
        End Using
        ' The returned lines are the only record of what was found or applied; nothing is logged
        ' here.
        Return salida
    End Function

End Module
