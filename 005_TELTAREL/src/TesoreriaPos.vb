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
        Public Property VeTodo As Boolean
        Public Property TodasLasCajas As Boolean
        ''' <summary>El usuario y quienes le entregan su dinero, escalon por escalon.</summary>
        Public Property Ruta As Integer() = {}
    End Class

    Private Const TiposEfectivo As String = "('EFECTIVO','CAJA_EFECTIVO_SUCURSAL')"

    ''' <summary>Ve todo el dinero quien tiene el permiso de repositorios ajenos (o es administrador).</summary>
    Public ReadOnly Property VeTodoElDinero As Boolean
        Get
            Return Sesion.EsAdministradorPerfil OrElse Sesion.TienePermiso("tesRepositoriosAjenos")
        End Get
    End Property

    ' ---------------------------------------------------------------- nucleo

    ''' <summary>Registra un movimiento y mueve el saldo del repositorio. Devuelve su id.</summary>
    Friend Function Mover(cn As NpgsqlConnection, tx As NpgsqlTransaction, repositorioId As Integer,
            tipoMovimiento As String, naturaleza As String, importe As Decimal, documentoId As Long?,
            concepto As String, usuarioId As Integer, Optional cajaSesionId As Long? = Nothing,
            Optional contraparteId As Integer? = Nothing, Optional fecha As Date? = Nothing) As Long
        importe = Math.Round(importe, 2)
        If importe <= 0D Then Throw New ArgumentException("El importe del movimiento de tesoreria debe ser mayor a cero.")
        Dim id As Long
        Using cmd As New NpgsqlCommand(
            "INSERT INTO tes_movimientos_tesoreria (tipo_movimiento, naturaleza, repositorio_id, importe, documento_id, concepto, usuario_id, caja_sesion_id, repositorio_contraparte_id, fecha) " &
            "VALUES (@t, @n, @r, @i, @d, @c, @u, @s, @cp, COALESCE(@f, CURRENT_TIMESTAMP)) RETURNING id", cn, tx)
            cmd.Parameters.AddWithValue("@t", tipoMovimiento)
            cmd.Parameters.AddWithValue("@n", naturaleza)
            cmd.Parameters.AddWithValue("@r", repositorioId)
            cmd.Parameters.AddWithValue("@i", importe)
            cmd.Parameters.Add(New NpgsqlParameter("@d", NpgsqlDbType.Bigint) With {.Value = If(documentoId.HasValue, CObj(documentoId.Value), DBNull.Value)})
            cmd.Parameters.Add(New NpgsqlParameter("@c", NpgsqlDbType.Varchar) With {.Value = Left(If(concepto, ""), 200)})
            cmd.Parameters.Add(New NpgsqlParameter("@u", NpgsqlDbType.Integer) With {.Value = If(usuarioId > 0, CObj(usuarioId), DBNull.Value)})
            cmd.Parameters.Add(New NpgsqlParameter("@s", NpgsqlDbType.Bigint) With {.Value = If(cajaSesionId.HasValue, CObj(cajaSesionId.Value), DBNull.Value)})
            cmd.Parameters.Add(New NpgsqlParameter("@cp", NpgsqlDbType.Integer) With {.Value = If(contraparteId.HasValue, CObj(contraparteId.Value), DBNull.Value)})
            cmd.Parameters.Add(New NpgsqlParameter("@f", NpgsqlDbType.Timestamp) With {.Value = If(fecha.HasValue, CObj(fecha.Value), DBNull.Value)})
            id = Convert.ToInt64(cmd.ExecuteScalar())
        End Using
        Using cmd As New NpgsqlCommand("UPDATE tes_repositorios_financieros SET saldo_actual = COALESCE(saldo_actual,0) + @i WHERE id=@r", cn, tx)
            cmd.Parameters.AddWithValue("@i", If(naturaleza = "INGRESO", importe, -importe))
            cmd.Parameters.AddWithValue("@r", repositorioId)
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
        If RecepcionDineroPos.RecibeConValidacion(cn, tx, destinoId) AndAlso
           Not RecepcionDineroPos.MismoResponsable(cn, tx, origenId, destinoId) Then
            RecepcionDineroPos.Enviar(cn, tx, tipoMovimiento, destinoId, origenId, importe, documentoId, concepto, usuarioId, cajaSesionId, cajaMovimientoId)
            Return 0
        End If
        Return Mover(cn, tx, destinoId, tipoMovimiento, "INGRESO", importe, documentoId, concepto, usuarioId, cajaSesionId, origenId, fecha)
    End Function

    Private Function Escalar(cn As NpgsqlConnection, tx As NpgsqlTransaction, sql As String, ParamArray pares() As Object) As Object
        Using cmd As New NpgsqlCommand(sql, cn, tx)
            For i = 0 To pares.Length - 1 Step 2
                cmd.Parameters.AddWithValue(CStr(pares(i)), If(pares(i + 1), DBNull.Value))
            Next
            Dim v = cmd.ExecuteScalar()
            Return If(v Is Nothing OrElse IsDBNull(v), Nothing, v)
        End Using
    End Function

    Private Function EnteroONada(v As Object) As Integer?
        Return If(v Is Nothing, CType(Nothing, Integer?), Convert.ToInt32(v))
    End Function

    ' ---------------------------------------------------------------- repositorios

    Public Function TipoRepositorioLegible(tipo As String) As String
        Select Case If(tipo, "").Trim().ToUpperInvariant()
            Case "CAJA_EFECTIVO_SUCURSAL" : Return "caja de sucursal"
            Case "EFECTIVO" : Return "efectivo"
            Case "BANCO" : Return "banco"
            Case Else : Return If(tipo, "").ToLowerInvariant()
        End Select
    End Function

    Friend Function EsEfectivo(cn As NpgsqlConnection, tx As NpgsqlTransaction, repositorioId As Integer) As Boolean
        Dim v = Escalar(cn, tx, "SELECT tipo IN " & TiposEfectivo & " FROM tes_repositorios_financieros WHERE id=@r", "@r", repositorioId)
        Return v IsNot Nothing AndAlso CBool(v)
    End Function

    ''' <summary>El repositorio de efectivo a cargo del usuario en la sucursal (o de toda la
    ''' empresa); 0 si no tiene.</summary>
    Friend Function RepositorioACargoDe(cn As NpgsqlConnection, tx As NpgsqlTransaction, sucursalId As Integer, usuarioId As Integer) As Integer
        Dim v = Escalar(cn, tx, "SELECT id FROM tes_repositorios_financieros WHERE activo = true AND responsable_usuario_id=@u AND tipo IN " & TiposEfectivo &
            " AND (sucursal_id=@s OR sucursal_id IS NULL) ORDER BY (sucursal_id IS NULL), (tipo='EFECTIVO') DESC, id LIMIT 1", "@u", usuarioId, "@s", sucursalId)
        Return If(v Is Nothing, 0, Convert.ToInt32(v))
    End Function

    ''' <summary>La caja general de la sucursal: su repositorio de caja o el primero CAJA_EFECTIVO_SUCURSAL activo.</summary>
    Friend Function CajaGeneral(cn As NpgsqlConnection, tx As NpgsqlTransaction, sucursalId As Integer) As Integer?
        Return EnteroONada(Escalar(cn, tx,
            "SELECT COALESCE((SELECT s.repositorio_caja_id FROM sis_sucursales s JOIN tes_repositorios_financieros r ON r.id = s.repositorio_caja_id AND r.activo WHERE s.id=@s)," &
            " (SELECT id FROM tes_repositorios_financieros WHERE sucursal_id=@s AND tipo='CAJA_EFECTIVO_SUCURSAL' AND activo = true ORDER BY id LIMIT 1))", "@s", sucursalId))
    End Function

    Public Function ObtenerCajaGeneral(sucursalId As Integer) As Integer?
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Return CajaGeneral(cn, Nothing, sucursalId)
        End Using
    End Function

    ''' <summary>A donde va el dinero de quien opera sin turno de caja: su propio repositorio de
    ''' efectivo o, si no tiene, la caja general de la sucursal.</summary>
    Friend Function RepositorioSinTurno(cn As NpgsqlConnection, tx As NpgsqlTransaction, sucursalId As Integer, usuarioId As Integer) As Integer?
        Dim suyo = RepositorioACargoDe(cn, tx, sucursalId, usuarioId)
        If suyo > 0 Then Return suyo
        Return CajaGeneral(cn, tx, sucursalId)
    End Function

    ''' <summary>El repositorio al que entrega la caja del turno: el de la caja o la caja general de la sucursal.</summary>
    Friend Function RepositorioDestinoDeLaCaja(cn As NpgsqlConnection, tx As NpgsqlTransaction, sucursalId As Integer, cajaSesionId As Long) As Integer?
        Dim deLaCaja = EnteroONada(Escalar(cn, tx,
            "SELECT c.entrega_a_repositorio_id FROM ven_caja_sesiones s JOIN cat_cajas c ON c.id = s.caja_id" &
            " JOIN tes_repositorios_financieros r ON r.id = c.entrega_a_repositorio_id AND r.activo WHERE s.id=@s", "@s", cajaSesionId))
        If deLaCaja.HasValue Then Return deLaCaja
        Return CajaGeneral(cn, tx, sucursalId)
    End Function

    Friend Function AcreedorDelRepositorio(cn As NpgsqlConnection, tx As NpgsqlTransaction, repositorioId As Integer) As Integer?
        Return EnteroONada(Escalar(cn, tx, "SELECT entrega_a_proveedor_id FROM tes_repositorios_financieros WHERE id=@r", "@r", repositorioId))
    End Function

    Public Function EntregaDeRepositorio(repositorioId As Integer) As Integer?
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Return EnteroONada(Escalar(cn, Nothing, "SELECT entrega_a_repositorio_id FROM tes_repositorios_financieros WHERE id=@r", "@r", repositorioId))
        End Using
    End Function

    ''' <summary>El cajero tiene su repositorio de efectivo en la sucursal; si no lo tiene nace
    ''' aqui, entregando a la caja general. Devuelve su id.</summary>
    Friend Function AsegurarRepositorioDeCajero(cn As NpgsqlConnection, tx As NpgsqlTransaction, sucursalId As Integer, usuarioId As Integer) As Integer
        Dim suyo = RepositorioACargoDe(cn, tx, sucursalId, usuarioId)
        If suyo > 0 Then Return suyo
        Dim general = CajaGeneral(cn, tx, sucursalId)
        Using cmd As New NpgsqlCommand(
            "INSERT INTO tes_repositorios_financieros (empresa_id, sucursal_id, tipo, codigo, nombre, moneda_id, responsable_usuario_id, entrega_a_repositorio_id, saldo_actual, activo) " &
            "SELECT COALESCE(s.empresa_id, 1), s.id, 'EFECTIVO', CONCAT('EFE-', s.id, '-', u.id), CONCAT('Efectivo de ', COALESCE(u.nombre::text, u.usuario::text)), " &
            "       (SELECT moneda_id FROM tes_repositorios_financieros WHERE id=@g), u.id, @g, 0, true " &
            "  FROM sis_sucursales s, sis_usuarios u WHERE s.id=@s AND u.id=@u RETURNING id", cn, tx)
            cmd.Parameters.AddWithValue("@s", sucursalId)
            cmd.Parameters.AddWithValue("@u", usuarioId)
            cmd.Parameters.Add(New NpgsqlParameter("@g", NpgsqlDbType.Integer) With {.Value = If(general.HasValue, CObj(general.Value), DBNull.Value)})
            Dim v = cmd.ExecuteScalar()
            If v Is Nothing Then Throw New InvalidOperationException("No se pudo crear el repositorio del cajero: sucursal o usuario inexistente.")
            Return Convert.ToInt32(v)
        End Using
    End Function

    ''' <summary>El efectivo de un repositorio que solo saca su responsable lo mueve el responsable,
    ''' un autorizado o quien tiene el permiso de repositorios ajenos.</summary>
    Friend Sub ExigirDuenoDelEfectivo(cn As NpgsqlConnection, tx As NpgsqlTransaction, repositorioId As Integer, usuarioId As Integer)
        Using cmd As New NpgsqlCommand(
            "SELECT nombre, (solo_responsable_saca AND (responsable_usuario_id IS NOT NULL OR EXISTS (SELECT 1 FROM tes_repositorio_autorizados a WHERE a.repositorio_id = r.id))" &
            "   AND responsable_usuario_id IS DISTINCT FROM @u AND NOT EXISTS (SELECT 1 FROM tes_repositorio_autorizados a WHERE a.repositorio_id = r.id AND a.usuario_id = @u))" &
            "  FROM tes_repositorios_financieros r WHERE r.id=@r", cn, tx)
            cmd.Parameters.AddWithValue("@r", repositorioId)
            cmd.Parameters.AddWithValue("@u", usuarioId)
            Dim nombre As String, ajeno As Boolean
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then Throw New InvalidOperationException("Repositorio financiero no encontrado (id " & repositorioId & ").")
                nombre = If(dr.IsDBNull(0), "", dr.GetString(0))
                ajeno = Not dr.IsDBNull(1) AndAlso dr.GetBoolean(1)
            End Using
            If ajeno AndAlso Not Sesion.UsuarioTienePermiso(cn, usuarioId, "tesRepositoriosAjenos") Then
                Throw New InvalidOperationException("El efectivo de '" & nombre & "' solo lo saca su responsable o un autorizado.")
            End If
        End Using
    End Sub

    ' ---------------------------------------------------------------- caja

    ''' <summary>El fondo con que abre el turno sale del efectivo del cajero hacia el cajon.</summary>
    Friend Sub RegistrarFondoDelTurno(cn As NpgsqlConnection, tx As NpgsqlTransaction, sucursalId As Integer, cajaSesionId As Long,
            usuarioId As Integer, fondoInicial As Decimal, usuarioActualId As Integer)
        If fondoInicial <= 0D Then Return
        Dim repo = AsegurarRepositorioDeCajero(cn, tx, sucursalId, usuarioId)
        Mover(cn, tx, repo, "DEPOSITO_CAJA", "EGRESO", fondoInicial, Nothing, "Fondo del turno #" & cajaSesionId,
              If(usuarioActualId > 0, usuarioActualId, usuarioId), cajaSesionId)
    End Sub

    Private Function CajeroDelTurno(cn As NpgsqlConnection, tx As NpgsqlTransaction, cajaSesionId As Long) As Integer
        Dim v = Escalar(cn, tx, "SELECT usuario_apertura_id FROM ven_caja_sesiones WHERE id=@s", "@s", cajaSesionId)
        If v Is Nothing Then Throw New InvalidOperationException("Sesion de caja no encontrada.")
        Return Convert.ToInt32(v)
    End Function

    ''' <summary>El fondo que se saca del cajon regresa al efectivo de quien abrio el turno. El
    ''' concepto "Retiro del fondo #movimiento:" es la marca que busca el aviso del fondo.</summary>
    Friend Sub RegistrarRetiroDelFondo(cn As NpgsqlConnection, tx As NpgsqlTransaction, sucursalId As Integer, cajaSesionId As Long,
            movimientoId As Long, importe As Decimal, usuarioId As Integer, concepto As String, fechaManual As Date?)
        Dim repo = AsegurarRepositorioDeCajero(cn, tx, sucursalId, CajeroDelTurno(cn, tx, cajaSesionId))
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
        Dim destino As Integer? = If(repositorioDestinoId > 0, repositorioDestinoId, RepositorioDestinoDeLaCaja(cn, tx, sucursalId, cajaSesionId))
        If Not destino.HasValue Then Return Nothing
        If naturaleza = "EGRESO" Then
            Dim sucDestino = EnteroONada(Escalar(cn, tx, "SELECT sucursal_id FROM tes_repositorios_financieros WHERE id=@r AND activo", "@r", destino.Value))
            If repositorioDestinoId > 0 AndAlso sucDestino.HasValue AndAlso sucDestino.Value <> sucursalId AndAlso Not Sesion.EsAdministradorPerfil Then
                FichasAutorizacionPos.ConsumirOFallar(cn, tx, fichaCruce, usuarioId, "RETIRO_CAJA_OTRA_SUCURSAL", "ven_caja_movimientos", movimientoId.ToString())
            End If
            LlevarA(cn, tx, "RETIRO_CAJA", destino.Value, Nothing, importe, Nothing, "Retiro de caja #" & movimientoId & ": " & concepto,
                    usuarioId, cajaSesionId, movimientoId, fechaManual)
        Else
            Mover(cn, tx, destino.Value, "DEPOSITO_CAJA", "EGRESO", importe, Nothing, "Deposito a caja #" & movimientoId & ": " & concepto,
                  usuarioId, cajaSesionId, Nothing, fechaManual)
        End If
        Return destino
    End Function

    ''' <summary>Al cancelar un movimiento de caja: si su efectivo sigue en transito se anula el
    ''' envio; si ya entro a tesoreria, cada movimiento suyo se revierte con la naturaleza contraria.</summary>
    Friend Sub RevertirRetiroDeCaja(cn As NpgsqlConnection, tx As NpgsqlTransaction, cajaSesionId As Long, movimientoId As Long,
            usuarioId As Integer, motivo As String)
        If RecepcionDineroPos.AnularEnTransito(cn, tx, cajaSesionId, movimientoId, usuarioId, motivo).HasValue Then Return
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
            Dim tipoReverso = If(o.Tipo = "DEPOSITO_CAJA", "REVERSO_DEPOSITO", "REVERSO_RETIRO")
            Mover(cn, tx, o.Repo, tipoReverso, If(o.Nat = "INGRESO", "EGRESO", "INGRESO"), o.Importe, Nothing,
                  "Cancelacion del movimiento de caja #" & movimientoId & ": " & motivo, usuarioId, cajaSesionId)
        Next
    End Sub

    ''' <summary>Al cerrar el turno lo contado va al repositorio destino de la caja (en transito si
    ''' ese repositorio recibe con validacion). Devuelve el repositorio, o Nothing si no hay.</summary>
    Friend Function RegistrarLiquidacionCaja(cn As NpgsqlConnection, tx As NpgsqlTransaction, sucursalId As Integer, cajaSesionId As Long,
            efectivoContado As Decimal, usuarioId As Integer, documentoCierreId As Long?) As Integer?
        Dim destino = RepositorioDestinoDeLaCaja(cn, tx, sucursalId, cajaSesionId)
        If Not destino.HasValue Then Return Nothing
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
        Dim destino = RepositorioDestinoDeLaCaja(cn, tx, sucursalId, cajaSesionId)
        If Not destino.HasValue Then Return Nothing
        delta = Math.Round(delta, 2)
        If delta = 0D OrElse RecepcionDineroPos.CorregirLiquidacionEnTransito(cn, tx, cajaSesionId, delta) Then Return 0L
        Return Mover(cn, tx, destino.Value, "LIQUIDACION_CAJA", If(delta > 0D, "INGRESO", "EGRESO"), Math.Abs(delta), documentoId,
                     concepto, usuarioId, cajaSesionId)
    End Function

    ''' <summary>Efectivo cobrado o pagado sin turno de caja: entra o sale del repositorio fijo o
    ''' del de quien lo captura.</summary>
    Friend Sub RegistrarEfectivoFueraDeTurno(cn As NpgsqlConnection, tx As NpgsqlTransaction, sucursalId As Integer, usuarioId As Integer,
            tipoTesoreria As String, naturaleza As String, importe As Decimal, documentoId As Long, concepto As String,
            Optional repositorioFijoId As Integer = 0)
        Dim repo As Integer? = If(repositorioFijoId > 0, repositorioFijoId, RepositorioSinTurno(cn, tx, sucursalId, usuarioId))
        If Not repo.HasValue Then Throw New InvalidOperationException("No hay caja abierta ni repositorio de efectivo para registrar este dinero: abre un turno o pide que te asignen un repositorio.")
        If naturaleza = "EGRESO" Then ExigirDuenoDelEfectivo(cn, tx, repo.Value, usuarioId)
        Mover(cn, tx, repo.Value, tipoTesoreria, naturaleza, importe, documentoId, concepto, usuarioId)
    End Sub

    ''' <summary>Lo que se recibe de un envio entra al destino con lo contado.</summary>
    Friend Function AcreditarRecibido(cn As NpgsqlConnection, tx As NpgsqlTransaction, tipoMovimiento As String, destinoId As Integer,
            origenId As Integer?, contado As Decimal, documentoId As Long?, concepto As String, usuarioId As Integer,
            cajaSesionId As Long?) As Long
        Return Mover(cn, tx, destinoId, tipoMovimiento, "INGRESO", contado, documentoId, concepto, usuarioId, cajaSesionId, origenId)
    End Function

    ''' <summary>La diferencia de un arqueo (positiva sobrante, negativa faltante) entra o sale del repositorio.</summary>
    Friend Function RegistrarAjustePorArqueo(cn As NpgsqlConnection, tx As NpgsqlTransaction, repositorioId As Integer, diferencia As Decimal,
            cuentaContableContraparteId As Integer?, concepto As String, usuarioId As Integer) As Long
        Return Mover(cn, tx, repositorioId, "AJUSTE", If(diferencia > 0D, "INGRESO", "EGRESO"), Math.Abs(diferencia), Nothing, concepto, usuarioId)
    End Function

    ' ---------------------------------------------------------------- operaciones de tesoreria

    ''' <summary>Deposito (INGRESO) o retiro (EGRESO) de un solo repositorio. Devuelve el movimiento.</summary>
    Public Function RegistrarDepositoRetiro(repositorioId As Integer, tipoMovimiento As String, importe As Decimal,
            cuentaContableContraparteId As Integer?, concepto As String, usuarioId As Integer, Optional ficha As String = Nothing) As Long
        Dim tipo = If(tipoMovimiento, "").Trim().ToUpperInvariant()
        If tipo <> "DEPOSITO" AndAlso tipo <> "RETIRO" Then Throw New ArgumentException("El movimiento debe ser DEPOSITO o RETIRO.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    If tipo = "RETIRO" Then ExigirDuenoDelEfectivo(cn, tx, repositorioId, usuarioId)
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
        If origenId = destinoId Then Throw New InvalidOperationException("El origen y el destino del traspaso son el mismo repositorio.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    ExigirDuenoDelEfectivo(cn, tx, origenId, usuarioId)
                    Dim id = Mover(cn, tx, origenId, "TRASPASO", "EGRESO", importe, documentoReferenciaId, concepto, usuarioId, Nothing, destinoId)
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
                    ExigirDuenoDelEfectivo(cn, tx, repositorioId, usuarioId)
                    Dim texto = If(String.IsNullOrWhiteSpace(concepto), "Entrega de " & nombre, concepto)
                    Dim id As Long
                    If siguiente.HasValue Then
                        id = Mover(cn, tx, repositorioId, "ENTREGA_EFECTIVO_SALIDA", "EGRESO", importe, Nothing, texto, usuarioId, Nothing, siguiente)
                        LlevarA(cn, tx, "ENTREGA_EFECTIVO_ENTRADA", siguiente.Value, repositorioId, importe, Nothing, texto, usuarioId, Nothing, Nothing)
                    ElseIf proveedor.HasValue Then
                        id = CajaPos.PagarAlAcreedor(cn, tx, proveedor.Value, sucursal.GetValueOrDefault(Sesion.SucursalPrincipalID), usuarioId,
                                                     importe, texto, Nothing, repositorioId)
                    Else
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
            r.VeTodo = Sesion.EsAdministradorPerfil OrElse Sesion.UsuarioTienePermiso(cn, usuarioId, "tesRepositoriosAjenos")
            If r.VeTodo Then Return r
            r.TodasLasCajas = CajaPos.EsSupervisorCaja(usuarioId, sucursalId)
            Dim ruta As New List(Of Integer) From {usuarioId}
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
            Dim v = Escalar(cn, Nothing, "SELECT saldo_actual FROM tes_repositorios_financieros WHERE id=@r", "@r", repositorioId)
            Return If(v Is Nothing, 0D, Convert.ToDecimal(v))
        End Using
    End Function

    ''' <summary>Texto de a donde fue el dinero de un documento: lo que entro o salio de cada
    ''' repositorio y lo que va en camino. Vacio si no movio dinero.</summary>
    Public Function DondeQuedoElDinero(documentoId As Long) As String
        Return Donde("m.documento_id=@id", "e.documento_id=@id", documentoId)
    End Function

    Public Function DondeQuedoElDineroMovimientoCaja(movimientoId As Long) As String
        Return Donde("m.caja_sesion_id=(SELECT caja_sesion_id FROM ven_caja_movimientos WHERE id=@id) AND (m.concepto LIKE @p1 OR m.concepto LIKE @p2 OR m.concepto LIKE @p3)",
                     "e.caja_movimiento_id=@id AND e.estado='EN_TRANSITO'", movimientoId)
    End Function

    Private Function Donde(filtroMov As String, filtroEnvio As String, id As Long) As String
        Dim l As New List(Of String)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT m.naturaleza, COALESCE(r.nombre,''), r.tipo, m.importe FROM tes_movimientos_tesoreria m JOIN tes_repositorios_financieros r ON r.id = m.repositorio_id" &
                " WHERE " & filtroMov & " ORDER BY m.id", cn)
                cmd.Parameters.AddWithValue("@id", id)
                cmd.Parameters.AddWithValue("@p1", "Retiro de caja #" & id & ":%")
                cmd.Parameters.AddWithValue("@p2", "Deposito a caja #" & id & ":%")
                cmd.Parameters.AddWithValue("@p3", "Retiro del fondo #" & id & ":%")
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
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
        Return String.Join(Environment.NewLine, l)
    End Function

End Module
