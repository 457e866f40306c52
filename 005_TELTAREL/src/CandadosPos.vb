' Reads and writes the branch-level and per-caja lock settings kept in sis_sucursales and
' cat_cajas, and answers narrow yes/no lock questions for operating modules. Obtener builds the
' full snapshot of a branch and its active cajas. Both save methods follow the same order: lock
' the row with FOR UPDATE, read the prior values, update only the values supplied through
' COALESCE, commit, write a text diff to Bitacora and return a fresh snapshot from Obtener. Some
' lookups run on the caller's connection and optional transaction, while others open their own.
' Null columns and missing rows fall back to a fixed default for each lock.
Imports Npgsql

Public Module CandadosPos

    ''' <summary>Operaciones que el candado de precio de costo puede exigir.</summary>
    Public ReadOnly OperacionesPrecioCosto() As String = {"CAMBIO_PRECIO_VENTA", "VENTA_BAJO_COSTO"}

    ' ============================================================
    '  Lectura
    ' ============================================================

    ''' <summary>Candados de la sucursal: el global de venta bajo costo y la politica de saldos
    ''' de los repositorios, mas los candados propios de cada caja de la sucursal.</summary>
    Public Function Obtener(sucursalId As Integer) As CandadosSucursalDTO
        ' Uses its own connection, so it sees only committed data; both save methods call it only
        ' after their commit.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim dto As New CandadosSucursalDTO With {.SucursalId = sucursalId}
            ' Five columns are wrapped in COALESCE so a null reads as a default: all cajas true,
            ' credit always asks key false, no self-authorize false, refund from the selling caja
            ' true, kiosk cost key false. The other columns are read directly, and GetBoolean or
            ' GetInt32 throws if one of them is null.
            Using cmd As New NpgsqlCommand(
                "SELECT nombre, bloquear_venta_bajo_costo, moroso_automatico, moroso_gracia_dias, efectivo_solo_con_repositorio, cruce_repositorio_pide_autorizacion, saldo_negativo_permitido, facturar_solo_cliente_validado_sat, COALESCE(consultas_todas_las_cajas, TRUE), COALESCE(credito_siempre_pide_clave, FALSE), COALESCE(credito_sin_autoautorizar, FALSE), COALESCE(devolucion_de_caja_venta, TRUE), COALESCE(kiosco_pide_precio_costo, FALSE) FROM sis_sucursales WHERE id = @s", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader(CommandBehavior.Default)
                    ' A missing branch throws instead of returning an empty DTO, so callers never
                    ' get a snapshot with default flags for a nonexistent id.
                    If Not dr.Read() Then
                        Throw New InvalidOperationException("No existe la sucursal " & CStr(sucursalId) & ".")
                    End If
                    dto.SucursalNombre = dr.GetString(0)
                    dto.BloquearVentaBajoCosto = dr.GetBoolean(1)
                    dto.MorosoAutomatico = dr.GetBoolean(2)
                    dto.MorosoGraciaDias = dr.GetInt32(3)
                    dto.EfectivoSoloConRepositorio = dr.GetBoolean(4)
                    dto.CrucePideAutorizacion = dr.GetBoolean(5)
                    dto.SaldoNegativoPermitido = dr.GetBoolean(6)
                    dto.FacturarSoloClienteValidadoSat = dr.GetBoolean(7)
                    dto.ConsultasTodasLasCajas = dr.GetBoolean(8)
                    dto.CreditoSiemprePideClave = dr.GetBoolean(9)
                    dto.CreditoSinAutoautorizar = dr.GetBoolean(10)
                    dto.DevolucionDeCajaVenta = dr.GetBoolean(11)
                    dto.KioscoPidePrecioCosto = dr.GetBoolean(12)
                End Using
            End Using
            ' This command runs only after the first reader's Using has closed it, because an
            ' Npgsql connection allows one open reader at a time. Only active cajas are listed,
            ' ordered by codigo. A null description becomes an empty string and a null
            ' equipo_turno becomes LIBRE.
            Using cmd As New NpgsqlCommand(
                "SELECT id, codigo, COALESCE(descripcion,''), exige_autorizacion_cambio_precio, " &
                "       exige_autorizacion_cancelar_movimiento, COALESCE(equipo_turno,'LIBRE'), arqueo_otro_equipo " &
                "  FROM cat_cajas WHERE sucursal_id = @s AND activo = TRUE ORDER BY codigo", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader(CommandBehavior.Default)
                    While dr.Read()
                        dto.Cajas.Add(New CandadosCajaDTO With {
                             .CajaId = dr.GetInt32(0), .Codigo = dr.GetString(1), .Descripcion = dr.GetString(2),
                             .ExigeAutorizacionCambioPrecio = dr.GetBoolean(3),
                             .ExigeAutorizacionCancelarMovimiento = dr.GetBoolean(4),
                             .EquipoTurno = dr.GetString(5), .ArqueoOtroEquipo = dr.GetBoolean(6)})
                    End While
                End Using
            End Using
            Return dto
        End Using
    End Function

    ' ============================================================
    '  Escritura (solo via la pantalla de candados)
    ' ============================================================

    ''' <summary>Cambia los candados de la sucursal; cada candado que si cambio queda en
    ''' Bitacora. Si no se pasa ninguno, devuelve la foto actual.</summary>
    Public Function GuardarSucursal(sucursalId As Integer, bloquearVentaBajoCosto As Boolean?,
                                    usuarioId As Integer,
                                    Optional morosoAutomatico As Boolean? = Nothing,
                                    Optional morosoGraciaDias As Integer? = Nothing,
                                    Optional efectivoSoloConRepositorio As Boolean? = Nothing,
                                    Optional crucePideAutorizacion As Boolean? = Nothing,
                                    Optional saldoNegativoPermitido As Boolean? = Nothing,
                                    Optional facturarSoloClienteValidadoSat As Boolean? = Nothing,
                                    Optional consultasTodasLasCajas As Boolean? = Nothing,
                                    Optional creditoSiemprePideClave As Boolean? = Nothing,
                                    Optional creditoSinAutoautorizar As Boolean? = Nothing,
                                    Optional devolucionDeCajaVenta As Boolean? = Nothing,
                                    Optional kioscoPidePrecioCosto As Boolean? = Nothing) As CandadosSucursalDTO
        ' Si nadie paso nada no es una edicion real: no toca la BD ni la bitacora
        If Not bloquearVentaBajoCosto.HasValue AndAlso Not morosoAutomatico.HasValue AndAlso
           Not morosoGraciaDias.HasValue AndAlso Not efectivoSoloConRepositorio.HasValue AndAlso
           Not crucePideAutorizacion.HasValue AndAlso Not saldoNegativoPermitido.HasValue AndAlso
           Not facturarSoloClienteValidadoSat.HasValue AndAlso
           Not consultasTodasLasCajas.HasValue AndAlso
           Not creditoSiemprePideClave.HasValue AndAlso Not creditoSinAutoautorizar.HasValue AndAlso
           Not devolucionDeCajaVenta.HasValue AndAlso
           Not kioscoPidePrecioCosto.HasValue Then Return Obtener(sucursalId)
        ' Validation runs before any connection opens, so a bad value writes nothing. For example,
        ' 0 and 365 are accepted, while -1 and 366 throw.
        If morosoGraciaDias.HasValue AndAlso
           (morosoGraciaDias.Value < 0 OrElse morosoGraciaDias.Value > 365) Then _
            Throw New InvalidOperationException("Los dias de gracia van de 0 a 365.")
        ' Collects one human-readable line for each lock whose stored value really changes. These
        ' lines become the single Bitacora entry.
        Dim cambios As New List(Of String)()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' If anything throws before Commit, disposing the uncommitted transaction rolls it
            ' back, so none of the columns change.
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Dim antVenta As Boolean, antMoroso As Boolean, antGDias As Integer
                Dim antEfSolo As Boolean, antCruce As Boolean
                Dim antSaldoNeg As Boolean, antSoloValidados As Boolean, antTodasLasCajas As Boolean
                Dim antCreditoSiempreClave As Boolean, antCreditoAuto As Boolean
                Dim antDevolucionDeCajaVenta As Boolean, antKioskoPrecio As Boolean
                ' FOR UPDATE locks the branch row until commit. A concurrent save therefore waits,
                ' and the before values read here are exactly the ones this UPDATE overwrites,
                ' which keeps the diff accurate. The column list and COALESCE defaults match
                ' Obtener, so the diff compares against the same values the screen showed.
                Using cmd As New NpgsqlCommand(
                    "SELECT bloquear_venta_bajo_costo, moroso_automatico, moroso_gracia_dias, efectivo_solo_con_repositorio, cruce_repositorio_pide_autorizacion, saldo_negativo_permitido, facturar_solo_cliente_validado_sat, COALESCE(consultas_todas_las_cajas, TRUE), COALESCE(credito_siempre_pide_clave, FALSE), COALESCE(credito_sin_autoautorizar, FALSE), COALESCE(devolucion_de_caja_venta, TRUE), COALESCE(kiosco_pide_precio_costo, FALSE) FROM sis_sucursales WHERE id=@s FOR UPDATE", cn, tx)
                    cmd.Parameters.AddWithValue("@s", sucursalId)
                    Using dr As NpgsqlDataReader = cmd.ExecuteReader(CommandBehavior.Default)
                        If Not dr.Read() Then Throw New InvalidOperationException("No existe la sucursal " & CStr(sucursalId) & ".")
                        antVenta = dr.GetBoolean(0) : antMoroso = dr.GetBoolean(1) : antGDias = dr.GetInt32(2)
                        antEfSolo = dr.GetBoolean(3) : antCruce = dr.GetBoolean(4)
                        antSaldoNeg = dr.GetBoolean(5) : antSoloValidados = dr.GetBoolean(6)
                        antTodasLasCajas = dr.GetBoolean(7)
                        antCreditoSiempreClave = dr.GetBoolean(8) : antCreditoAuto = dr.GetBoolean(9)
                        antDevolucionDeCajaVenta = dr.GetBoolean(10) : antKioskoPrecio = dr.GetBoolean(11)
                    End Using
                End Using
                ' Each SET uses COALESCE(@param, column). A parameter sent as DBNull leaves its
                ' column untouched, so one statement handles any subset of supplied values.
                Using cmd As New NpgsqlCommand(
                    "UPDATE sis_sucursales SET bloquear_venta_bajo_costo = COALESCE(@v, bloquear_venta_bajo_costo), " &
                    "moroso_automatico = COALESCE(@m, moroso_automatico), " &
                    "moroso_gracia_dias = COALESCE(@g, moroso_gracia_dias), " &
                    "efectivo_solo_con_repositorio = COALESCE(@r, efectivo_solo_con_repositorio), " &
                    "cruce_repositorio_pide_autorizacion = COALESCE(@x, cruce_repositorio_pide_autorizacion), " &
                    "saldo_negativo_permitido = COALESCE(@n, saldo_negativo_permitido), " &
                    "facturar_solo_cliente_validado_sat = COALESCE(@fv, facturar_solo_cliente_validado_sat), " &
                    "consultas_todas_las_cajas = COALESCE(@tc, consultas_todas_las_cajas), " &
                    "credito_siempre_pide_clave = COALESCE(@ccl, credito_siempre_pide_clave), " &
                    "credito_sin_autoautorizar = COALESCE(@cau, credito_sin_autoautorizar), " &
                    "devolucion_de_caja_venta = COALESCE(@dcv, devolucion_de_caja_venta), " &
                    "kiosco_pide_precio_costo = COALESCE(@kpc, kiosco_pide_precio_costo) WHERE id=@s", cn, tx)
                    ' Each parameter carries an explicit NpgsqlDbType, so a DBNull value still has
                    ' a concrete type for PostgreSQL to use inside COALESCE. The parameters are
                    ' named, so the order of the Add calls does not matter.
                    cmd.Parameters.Add(New NpgsqlParameter("@kpc", NpgsqlTypes.NpgsqlDbType.Boolean) With {
                        .Value = If(kioscoPidePrecioCosto.HasValue, CObj(kioscoPidePrecioCosto.Value), DBNull.Value)})
                    cmd.Parameters.Add(New NpgsqlParameter("@ccl", NpgsqlTypes.NpgsqlDbType.Boolean) With {
                        .Value = If(creditoSiemprePideClave.HasValue, CObj(creditoSiemprePideClave.Value), DBNull.Value)})
                    cmd.Parameters.Add(New NpgsqlParameter("@cau", NpgsqlTypes.NpgsqlDbType.Boolean) With {
                        .Value = If(creditoSinAutoautorizar.HasValue, CObj(creditoSinAutoautorizar.Value), DBNull.Value)})
                    cmd.Parameters.Add(New NpgsqlParameter("@dcv", NpgsqlTypes.NpgsqlDbType.Boolean) With {
                        .Value = If(devolucionDeCajaVenta.HasValue, CObj(devolucionDeCajaVenta.Value), DBNull.Value)})
                    cmd.Parameters.Add(New NpgsqlParameter("@tc", NpgsqlTypes.NpgsqlDbType.Boolean) With {
                        .Value = If(consultasTodasLasCajas.HasValue, CObj(consultasTodasLasCajas.Value), DBNull.Value)})
                    cmd.Parameters.AddWithValue("@s", sucursalId)
                    cmd.Parameters.Add(New NpgsqlParameter("@v", NpgsqlTypes.NpgsqlDbType.Boolean) With {
                        .Value = If(bloquearVentaBajoCosto.HasValue, CObj(bloquearVentaBajoCosto.Value), DBNull.Value)})
                    cmd.Parameters.Add(New NpgsqlParameter("@m", NpgsqlTypes.NpgsqlDbType.Boolean) With {
                        .Value = If(morosoAutomatico.HasValue, CObj(morosoAutomatico.Value), DBNull.Value)})
                    ' This is the only integer parameter. Its range was already checked before the
                    ' transaction began.
                    cmd.Parameters.Add(New NpgsqlParameter("@g", NpgsqlTypes.NpgsqlDbType.Integer) With {
                        .Value = If(morosoGraciaDias.HasValue, CObj(morosoGraciaDias.Value), DBNull.Value)})
                    cmd.Parameters.Add(New NpgsqlParameter("@r", NpgsqlTypes.NpgsqlDbType.Boolean) With {
                        .Value = If(efectivoSoloConRepositorio.HasValue, CObj(efectivoSoloConRepositorio.Value), DBNull.Value)})
                    cmd.Parameters.Add(New NpgsqlParameter("@x", NpgsqlTypes.NpgsqlDbType.Boolean) With {
                        .Value = If(crucePideAutorizacion.HasValue, CObj(crucePideAutorizacion.Value), DBNull.Value)})
                    cmd.Parameters.Add(New NpgsqlParameter("@n", NpgsqlTypes.NpgsqlDbType.Boolean) With {
                        .Value = If(saldoNegativoPermitido.HasValue, CObj(saldoNegativoPermitido.Value), DBNull.Value)})
                    cmd.Parameters.Add(New NpgsqlParameter("@fv", NpgsqlTypes.NpgsqlDbType.Boolean) With {
                        .Value = If(facturarSoloClienteValidadoSat.HasValue, CObj(facturarSoloClienteValidadoSat.Value), DBNull.Value)})
                    cmd.ExecuteNonQuery()
                End Using
                ' The commit comes before the diff is built. The diff uses only the values read
                ' under the lock and the arguments, and it does not read the row again.
                tx.Commit()
                ' A line is added only when a value was supplied and differs from the stored one.
                ' For example, with 5 grace days stored, passing 5 adds nothing, while passing 10
                ' adds "Dias de gracia del moroso: 5 -> 10".
                If bloquearVentaBajoCosto.HasValue AndAlso antVenta <> bloquearVentaBajoCosto.Value Then
                    cambios.Add("Venta bajo costo: " & Etiqueta(antVenta) & " -> " & Etiqueta(bloquearVentaBajoCosto.Value))
                End If
                If morosoAutomatico.HasValue AndAlso antMoroso <> morosoAutomatico.Value Then
                    cambios.Add("Moroso automatico: " & Etiqueta(antMoroso) & " -> " & Etiqueta(morosoAutomatico.Value))
                End If
                ' The grace days are numeric, so they are shown with CStr rather than the
                ' PRENDIDO/APAGADO labels.
                If morosoGraciaDias.HasValue AndAlso antGDias <> morosoGraciaDias.Value Then
                    cambios.Add("Dias de gracia del moroso: " & CStr(antGDias) & " -> " & CStr(morosoGraciaDias.Value))
                End If
                If efectivoSoloConRepositorio.HasValue AndAlso antEfSolo <> efectivoSoloConRepositorio.Value Then
                    cambios.Add("Sin repositorio no se maneja dinero: " & Etiqueta(antEfSolo) & " -> " & Etiqueta(efectivoSoloConRepositorio.Value))
                End If
                If crucePideAutorizacion.HasValue AndAlso antCruce <> crucePideAutorizacion.Value Then
                    cambios.Add("Cruce de repositorios pide autorizacion: " & Etiqueta(antCruce) & " -> " & Etiqueta(crucePideAutorizacion.Value))
                End If
                If saldoNegativoPermitido.HasValue AndAlso antSaldoNeg <> saldoNegativoPermitido.Value Then
                    cambios.Add("Permitir saldos negativos: " & Etiqueta(antSaldoNeg) & " -> " & Etiqueta(saldoNegativoPermitido.Value))
                End If
                If facturarSoloClienteValidadoSat.HasValue AndAlso antSoloValidados <> facturarSoloClienteValidadoSat.Value Then
                    cambios.Add("Facturar solo a cliente validado en el SAT: " & Etiqueta(antSoloValidados) & " -> " & Etiqueta(facturarSoloClienteValidadoSat.Value))
                End If
                If consultasTodasLasCajas.HasValue AndAlso antTodasLasCajas <> consultasTodasLasCajas.Value Then
                    cambios.Add("Las consultas muestran todas las cajas: " & Etiqueta(antTodasLasCajas) & " -> " & Etiqueta(consultasTodasLasCajas.Value))
                End If
                If creditoSiemprePideClave.HasValue AndAlso antCreditoSiempreClave <> creditoSiemprePideClave.Value Then
                    cambios.Add("Todo credito pide clave de supervisor: " & Etiqueta(antCreditoSiempreClave) & " -> " & Etiqueta(creditoSiemprePideClave.Value))
                End If
                If creditoSinAutoautorizar.HasValue AndAlso antCreditoAuto <> creditoSinAutoautorizar.Value Then
                    cambios.Add("El credito restringido no se autoautoriza (kiosco / permiso): " & Etiqueta(antCreditoAuto) & " -> " & Etiqueta(creditoSinAutoautorizar.Value))
                End If
                If devolucionDeCajaVenta.HasValue AndAlso antDevolucionDeCajaVenta <> devolucionDeCajaVenta.Value Then
                    cambios.Add("La devolucion sin turno sale de la caja que cobro la venta: " & Etiqueta(antDevolucionDeCajaVenta) & " -> " & Etiqueta(devolucionDeCajaVenta.Value))
                End If
                If kioscoPidePrecioCosto.HasValue AndAlso antKioskoPrecio <> kioscoPidePrecioCosto.Value Then
                    cambios.Add("En kiosco, el cambio de precio y la venta abajo del costo piden clave: " & Etiqueta(antKioskoPrecio) & " -> " & Etiqueta(kioscoPidePrecioCosto.Value))
                End If
            End Using
        End Using
        ' The log is written only when at least one value actually changed, so re-saving identical
        ' values leaves no trace. The user id is appended to the text, which gives entries such as
        ' "Venta bajo costo: APAGADO -> PRENDIDO; Moroso automatico: PRENDIDO -> APAGADO (usuario
        ' 12)".
        If cambios.Count > 0 Then _
            Bitacora.RegistrarBitacora("CANDADO_SUCURSAL", "sis_sucursales", sucursalId,
                String.Join("; ", cambios) & " (usuario " & CStr(usuarioId) & ")")
        ' Returns a fresh snapshot built from committed data, including the branch's cajas.
        Return Obtener(sucursalId)
    End Function

    ''' <summary>Cambia los candados propios de una caja en su propia transaccion. Un equipo
    ''' de turno que no sea LIBRE, AUTORIZACION o SOLO_EQUIPO no se toca. Cada cambio
    ''' queda en Bitacora.</summary>
    Public Function GuardarCaja(cajaId As Integer, exigeCambioPrecio As Boolean?,
                                exigeCancelarMovimiento As Boolean?,
                                equipoTurno As String, usuarioId As Integer,
                                Optional arqueoOtroEquipo As Boolean? = Nothing) As CandadosCajaDTO
        ' Nothing becomes an empty string, which is then trimmed and upper-cased. For example, "
        ' solo_equipo " becomes SOLO_EQUIPO and is valid. Any other text, including an empty one,
        ' is invalid and is sent as DBNull below, so the stored team mode stays as it is.
        Dim eq As String = (If(equipoTurno, "")).Trim().ToUpperInvariant()
        Dim equipoValido As Boolean = (eq = "LIBRE" OrElse eq = "AUTORIZACION" OrElse eq = "SOLO_EQUIPO")
        ' Filled from the caja row and used at the end to rebuild the owning branch's snapshot.
        Dim sucursalId As Integer
        Dim cajas As New List(Of String)()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Dim antCambio As Boolean, antCancel As Boolean, antArq As Boolean, antEq As String
                ' FOR UPDATE locks the caja row so the before values match what the UPDATE
                ' replaces. A null equipo_turno is read as LIBRE. If such a caja is saved with
                ' LIBRE, the column gets written but no diff line appears.
                Using cmd As New NpgsqlCommand(
                    "SELECT sucursal_id, exige_autorizacion_cambio_precio, exige_autorizacion_cancelar_movimiento, " &
                    "       COALESCE(equipo_turno,'LIBRE'), arqueo_otro_equipo FROM cat_cajas WHERE id=@c FOR UPDATE", cn, tx)
                    cmd.Parameters.AddWithValue("@c", cajaId)
                    Using dr As NpgsqlDataReader = cmd.ExecuteReader(CommandBehavior.Default)
                        If Not dr.Read() Then Throw New InvalidOperationException("No existe la caja " & CStr(cajaId) & ".")
                        sucursalId = dr.GetInt32(0)
                        antCambio = dr.GetBoolean(1) : antCancel = dr.GetBoolean(2)
                        antEq = dr.GetString(3) : antArq = dr.GetBoolean(4)
                    End Using
                End Using
                ' Uses the same COALESCE pattern as the branch update: a DBNull parameter keeps
                ' the current column value.
                Using cmd As New NpgsqlCommand(
                    "UPDATE cat_cajas SET exige_autorizacion_cambio_precio = COALESCE(@cp, exige_autorizacion_cambio_precio), " &
                    "                     exige_autorizacion_cancelar_movimiento = COALESCE(@cm, exige_autorizacion_cancelar_movimiento), " &
                    "                     equipo_turno = COALESCE(@eq, equipo_turno), arqueo_otro_equipo = COALESCE(@arq, arqueo_otro_equipo) WHERE id=@c", cn, tx)
                    cmd.Parameters.AddWithValue("@c", cajaId)
                    cmd.Parameters.Add(New NpgsqlParameter("@arq", NpgsqlTypes.NpgsqlDbType.Boolean) With {
                        .Value = If(arqueoOtroEquipo.HasValue, CObj(arqueoOtroEquipo.Value), DBNull.Value)})
                    cmd.Parameters.Add(New NpgsqlParameter("@cp", NpgsqlTypes.NpgsqlDbType.Boolean) With {
                        .Value = If(exigeCambioPrecio.HasValue, CObj(exigeCambioPrecio.Value), DBNull.Value)})
                    cmd.Parameters.Add(New NpgsqlParameter("@cm", NpgsqlTypes.NpgsqlDbType.Boolean) With {
                        .Value = If(exigeCancelarMovimiento.HasValue, CObj(exigeCancelarMovimiento.Value), DBNull.Value)})
                    ' The normalized text is sent only when it is one of the three accepted modes.
                    cmd.Parameters.Add(New NpgsqlParameter("@eq", NpgsqlTypes.NpgsqlDbType.Varchar) With {
                        .Value = If(equipoValido, CObj(eq), DBNull.Value)})
                    cmd.ExecuteNonQuery()
                End Using
                tx.Commit()
                If exigeCambioPrecio.HasValue AndAlso exigeCambioPrecio.Value <> antCambio Then _
                    cajas.Add("cambio de precio: " & Etiqueta(antCambio) & " -> " & Etiqueta(exigeCambioPrecio.Value))
                If exigeCancelarMovimiento.HasValue AndAlso exigeCancelarMovimiento.Value <> antCancel Then _
                    cajas.Add("cancelar movimiento: " & Etiqueta(antCancel) & " -> " & Etiqueta(exigeCancelarMovimiento.Value))
                ' Compares the normalized argument with the stored text as it was read, so a
                ' change is logged only for a valid mode that differs.
                If equipoValido AndAlso eq <> antEq Then cajas.Add("equipo del turno: " & antEq & " -> " & eq)
                If arqueoOtroEquipo.HasValue AndAlso arqueoOtroEquipo.Value <> antArq Then _
                    cajas.Add("arqueo desde otro equipo: " & Etiqueta(antArq) & " -> " & Etiqueta(arqueoOtroEquipo.Value))
            End Using
        End Using
        ' Logged under the caja id, only when something changed, with the user id appended to the
        ' text.
        If cajas.Count > 0 Then _
            Bitacora.RegistrarBitacora("CANDADO_CAJA", "cat_cajas", cajaId,
                String.Join("; ", cajas) & " (usuario " & CStr(usuarioId) & ")")
        ' The caja is taken from a fresh branch snapshot. Obtener lists only active cajas, so an
        ' inactive caja returns Nothing even after a successful save.
        Return Obtener(sucursalId).Cajas.FirstOrDefault(Function(c) c.CajaId = cajaId)
    End Function

    ' ============================================================
    '  Consultas rapidas de candado (para los modulos de operacion)
    ' ============================================================

    ''' <summary>¿En el kiosco de esta caja hay que pedir clave a un supervisor para esta
    ''' operacion? Lo decide el candado de la sucursal a la que pertenece la caja. Una falla
    ''' de BD o una operacion sin candado -> no bloquea.</summary>
    Public Function KioscoPideClave(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                    cajaId As Integer?, operacion As String) As Boolean
        ' Returns before touching the database when the caja id is missing or not positive, or
        ' when the operation is not in OperacionesPrecioCosto. The operation is trimmed and
        ' upper-cased, so " venta_bajo_costo" matches but any other operation name does not.
        If Not cajaId.HasValue OrElse cajaId.Value <= 0 OrElse
           Not OperacionesPrecioCosto.Contains((If(operacion, "")).Trim().ToUpperInvariant()) Then Return False
        Try
            ' The join reads the kiosk lock of the branch that owns the caja. An unknown caja
            ' yields no row, so ExecuteScalar returns Nothing and the result is False.
            Using cmd As New NpgsqlCommand(
                "SELECT COALESCE(s.kiosco_pide_precio_costo, FALSE) FROM cat_cajas c " &
                "JOIN sis_sucursales s ON s.id = c.sucursal_id WHERE c.id=@c", cn)
                ' The transaction is attached only when one is given. The check therefore works
                ' inside a caller's transaction or on a bare connection the caller has already
                ' opened.
                If tx IsNot Nothing Then cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@c", cajaId.Value)
                Dim v As Object = cmd.ExecuteScalar()
                Return v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso Convert.ToBoolean(v)
            End Using
        Catch
            ' Any exception makes the answer False, so a lookup failure never demands a supervisor
            ' key.
            Return False
        End Try
    End Function

    ''' <summary>Los dos candados de la sucursal sobre el credito a cliente: si cada venta
    ''' a credito ya pide clave, y si el credito restringido se autoautoriza en el kiosco.
    ''' No bloquea si falla la consulta: devuelve (False, False).</summary>
    Public Function CandadosCreditoDe(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                      sucursalId As Integer) As (SiempreClave As Boolean, SinAutoautorizar As Boolean)
        ' A non-positive branch id returns both locks off without querying.
        If sucursalId <= 0 Then Return (False, False)
        Try
            ' The caller owns the connection; the transaction is attached only when one is passed.
            Using cmd As New NpgsqlCommand(
                "SELECT COALESCE(credito_siempre_pide_clave, FALSE), COALESCE(credito_sin_autoautorizar, FALSE) " &
                "FROM sis_sucursales WHERE id=@s", cn)
                If tx IsNot Nothing Then cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader(CommandBehavior.Default)
                    ' Returning inside the Using blocks still disposes the reader and the command.
                    ' When no row comes back, execution falls through to the default.
                    If dr.Read() Then Return (dr.GetBoolean(0), dr.GetBoolean(1))
                End Using
            End Using
        Catch
        End Try
        ' Reached when the branch has no row or the query threw; both locks then count as off.
        Return (False, False)
    End Function

    ''' <summary>¿La caja en la que este usuario lleva turno abierto esta marcada para
    ''' mandar todas sus solicitudes a la central? Una falla de BD -> no.</summary>
    Public Function SolicitudesAlCentralDe(sucursalId As Integer, usuarioId As Integer) As Boolean
        ' Non-positive ids answer False without querying.
        If sucursalId <= 0 OrElse usuarioId <= 0 Then Return False
        Try
            ' Opens its own connection, so it does not take part in any caller's transaction.
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                ' Takes the user's newest session at that branch still marked ABIERTA, which is
                ' the one with the highest id, and reads its caja's flag, with null counted as
                ' FALSE. A user with no open session gets no row, so the answer is False.
                Using cmd As New NpgsqlCommand(
                    "SELECT COALESCE(c.solicitudes_al_central, FALSE) FROM ven_caja_sesiones s " &
                    "JOIN cat_cajas c ON c.id = s.caja_id" & vbLf &
                    "WHERE s.estatus='ABIERTA' AND s.usuario_apertura_id=@u AND s.sucursal_id=@s " &
                    "ORDER BY s.id DESC LIMIT 1", cn)
                    cmd.Parameters.AddWithValue("@u", usuarioId)
                    cmd.Parameters.AddWithValue("@s", sucursalId)
                    Dim v As Object = cmd.ExecuteScalar()
                    Return v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso Convert.ToBoolean(v)
                End Using
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>La sesion de caja en la que se va a anotar la salida de una devolucion.
    ''' Si la sucursal pide que salga de la caja que cobro la venta, la busca entre los
    ''' turnos de esa caja que siguen abiertos; si no hay o no se pide eso, Nothing y la
    ''' devolucion queda sin turno.</summary>
    Public Function TurnoDeLaCajaQueCobro(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                          sucursalId As Integer, documentoVentaId As Long) As Long?
        ' Only an explicit false stops the search. A null column reads as TRUE, and a missing
        ' branch row gives Nothing, so in both cases the search continues.
        Using cmd As New NpgsqlCommand(
            "SELECT COALESCE(devolucion_de_caja_venta, TRUE) FROM sis_sucursales WHERE id=@s", cn, tx)
            cmd.Parameters.AddWithValue("@s", sucursalId)
            Dim v As Object = cmd.ExecuteScalar()
            If v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso Not Convert.ToBoolean(v) Then Return Nothing
        End Using
        ' Finds every session with no closing date on the caja that charged the sale. The ORDER BY
        ' puts the sale's own session first if it is still open, and otherwise the newest open
        ' one. For example, if a sale was charged in session 40 of caja 3 and 40 is closed while
        ' 52 and 57 are open, the result is 57. FOR UPDATE OF s2 locks the chosen session row
        ' until the caller's transaction ends.
        Using cmd As New NpgsqlCommand(
            "SELECT s2.id FROM ven_documentos d " &
            "JOIN ven_caja_sesiones s ON s.id = d.caja_sesion_id " &
            "JOIN ven_caja_sesiones s2 ON s2.caja_id = s.caja_id AND s2.fecha_cierre IS NULL " &
            "WHERE d.id = @d ORDER BY (s2.id = s.id) DESC, s2.id DESC LIMIT 1 FOR UPDATE OF s2", cn, tx)
            cmd.Parameters.AddWithValue("@d", documentoVentaId)
            Dim v As Object = cmd.ExecuteScalar()
            ' There is no row when the sale has no caja session or that caja has no open session.
            ' The refund then stays without a session. No exception is caught here, so database
            ' errors reach the caller.
            If v Is Nothing OrElse IsDBNull(v) Then Return Nothing
            Return Convert.ToInt64(v)
        End Using
    End Function

    ''' <summary>El candado que dice si las pantallas de consulta traen todas las cajas
    ''' de la sucursal (por defecto) o solo las del equipo que se usa.</summary>
    Public Function ConsultasTodasLasCajasDe(sucursalId As Integer) As Boolean
        ' A non-positive id, a missing branch and a null column all answer True. Unlike the kiosk
        ' and credit lookups, this method does not catch database errors.
        If sucursalId <= 0 Then Return True
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT COALESCE(consultas_todas_las_cajas, TRUE) FROM sis_sucursales WHERE id=@s", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Dim v As Object = cmd.ExecuteScalar()
                Return v Is Nothing OrElse IsDBNull(v) OrElse Convert.ToBoolean(v)
            End Using
        End Using
    End Function

    ''' <summary>¿La sucursal permite saldos negativos? Nunca se permite a menos que el
    ''' candado "Permitir saldos negativos" este prendido; sin valor -> no permitido.</summary>
    Public Function SaldoNegativoPermitido(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                           sucursalId As Integer) As Boolean
        ' Runs on the caller's connection and transaction. A missing branch or a null value means
        ' negative balances are not allowed.
        Using cmd As New NpgsqlCommand(
            "SELECT saldo_negativo_permitido FROM sis_sucursales WHERE id = @s", cn, tx)
            cmd.Parameters.AddWithValue("@s", sucursalId)
            Dim v As Object = cmd.ExecuteScalar()
            Return v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso Convert.ToBoolean(v)
        End Using
    End Function

    ''' <summary>¿Un repositorio puede quedarse con saldo negativo? Su politica la da la
    ''' sucursal a la que pertenece; si no tiene, la de la sucursal donde se opera, y si
    ''' tampoco, la primera sucursal de su empresa. Sin valor -> no permitido.</summary>
    Public Function SaldoNegativoPermitidoRepositorio(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                                      repositorioId As Integer,
                                                      sucursalOperacion As Integer?) As Boolean
        ' Picks the branch whose policy applies through COALESCE: first the repository's own
        ' branch, then the operating branch, then the lowest branch id of the repository's
        ' company. For example, if repository 7 has no branch and none is passed, and its company
        ' has branches 2 and 5, branch 2 decides. An unknown repository and no operating branch
        ' give no row, so the answer is False.
        Using cmd As New NpgsqlCommand(
            "SELECT s.saldo_negativo_permitido FROM sis_sucursales s " &
            "WHERE s.id = COALESCE( (SELECT r.sucursal_id FROM tes_repositorios_financieros r WHERE r.id = @r), @s, " &
            "(SELECT MIN(su.id) FROM sis_sucursales su " &
            "JOIN tes_repositorios_financieros r ON r.empresa_id = su.empresa_id " &
            "WHERE r.id = @r))", cn, tx)
            cmd.Parameters.AddWithValue("@r", repositorioId)
            ' Typed as Integer so that a DBNull still works as the middle COALESCE argument.
            cmd.Parameters.Add(New NpgsqlParameter("@s", NpgsqlTypes.NpgsqlDbType.Integer) With {
                .Value = If(sucursalOperacion.HasValue, CObj(sucursalOperacion.Value), DBNull.Value)})
            Dim v As Object = cmd.ExecuteScalar()
            Return v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso Convert.ToBoolean(v)
        End Using
    End Function

    ''' <summary>¿La sucursal solo factura a quien esta validado en el SAT? Sin valor -> no.</summary>
    Public Function FacturarSoloClienteValidadoSatDe(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                                     sucursalId As Integer) As Boolean
        ' Runs on the caller's connection and transaction. A missing branch or a null value means
        ' invoicing is not restricted to clients validated by the SAT.
        Using cmd As New NpgsqlCommand(
            "SELECT facturar_solo_cliente_validado_sat FROM sis_sucursales WHERE id = @s", cn, tx)
            cmd.Parameters.AddWithValue("@s", sucursalId)
            Dim v As Object = cmd.ExecuteScalar()
            Return v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso Convert.ToBoolean(v)
        End Using
    End Function

    ''' <summary>
    ''' Produces the on/off labels used in the Bitacora texts of both save methods.
    ''' </summary>
    Private Function Etiqueta(v As Boolean) As String
        Return If(v, "PRENDIDO", "APAGADO")
    End Function

End Module
