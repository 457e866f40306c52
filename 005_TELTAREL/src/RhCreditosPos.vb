Imports Npgsql

''' <summary>
''' Capa de datos de los creditos de nomina: los conceptos que se van
''' DESCONTANDO del sueldo de los empleados POS. INFONAVIT, FONACOT y la
''' pension alimenticia llegan como resoluciones del juzgado o del
''' instituto: tienen un saldo total y el PATRON solo percibe la deduccion,
''' nunca paga el credito. Por eso el saldo se registra y baja con cada
''' retencion: al instituto no se le entera de mas.
'''
''' Cada retencion deja un movimiento con su importe, el saldo que queda y
''' la referencia a la prenomina con que se acredito.
''' </summary>
Public Module RhCreditosPos

    ' Lo que un credito descuenta puede ser una cuota fija por periodo, un
    ' porcentaje, o dias de salario minimo.
    Public ReadOnly Tipos() As String =
        {"INFONAVIT", "FONACOT", "PENSION_ALIMENTICIA"}
    ''' <summary>
    ''' Validar accepts only these codes and the ones in Tipos, so a new credit kind or discount
    ''' kind must be added here before Guardar will save it.
    ''' </summary>
    Public ReadOnly TiposDescuento() As String =
        {"CUOTA_FIJA", "PORCENTAJE", "VSM"}

    ''' <summary>Los creditos de los empleados POS de la sucursal.</summary>
    Public Function Listar(sucursalId As Integer, filtro As String,
                           soloActivos As Boolean) As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' A sucursalId of 0 lists every branch, but the session branch fragment is still
            ' appended. Active credits sort first, then by employee name.
            Using da As New NpgsqlDataAdapter("
SELECT c.id, c.empleado_id,
       TRIM(COALESCE(e.numero_empleado::text,'') || ' ' || e.nombre || ' ' || COALESCE(e.apellido,'')) AS empleado,
       c.tipo, COALESCE(c.numero_credito,'') AS numero_credito,
       c.tipo_descuento, c.valor_descuento,
       c.saldo_inicial, c.saldo_actual,
       TO_CHAR(c.fecha_inicio,'DD/MM/YYYY') AS inicio,
       TO_CHAR(c.fecha_fin,'DD/MM/YYYY') AS fin,
       CASE WHEN c.activo THEN 'Si' ELSE 'No' END AS activo_texto, c.activo,
       COALESCE(c.observaciones,'') AS observaciones
FROM rh_creditos c
INNER JOIN nom_empleados e ON e.id = c.empleado_id
WHERE (@suc = 0 OR e.sucursal_id = @suc)" & Sesion.FragmentoFiltroSucursales("e.sucursal_id") & "
  AND (NOT @soloAct OR c.activo)
  AND (@f = '' OR e.nombre::text ILIKE @like OR COALESCE(e.apellido,'')::text ILIKE @like
       OR c.tipo ILIKE @like OR COALESCE(c.numero_credito,'') ILIKE @like)
ORDER BY c.activo DESC, empleado", cn)
                da.SelectCommand.Parameters.AddWithValue("@suc", sucursalId)
                da.SelectCommand.Parameters.AddWithValue("@soloAct", soloActivos)
                ' A null filter counts as empty. @like wraps the trimmed text in % so ILIKE
                ' matches it anywhere, ignoring case.
                da.SelectCommand.Parameters.AddWithValue("@f", (If(filtro, "")).Trim())
                da.SelectCommand.Parameters.AddWithValue("@like", "%" & (If(filtro, "")).Trim() & "%")
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Counts active and inactive credits alike and ignores any text filter, under the same branch
    ''' rules as Listar.
    ''' </summary>
    Public Function ContarTodos(sucursalId As Integer) As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT COUNT(*) FROM rh_creditos c " &
                "INNER JOIN nom_empleados e ON e.id = c.empleado_id " &
                "WHERE (@suc = 0 OR e.sucursal_id = @suc)" &
                Sesion.FragmentoFiltroSucursales("e.sucursal_id"), cn)
                cmd.Parameters.AddWithValue("@suc", sucursalId)
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Da de alta o actualiza un credito. Al darlo de alta, el saldo actual
    ''' arranca en lo que se adeuda al entrar el credito al sistema, y ese
    ''' saldo inicial se conserva aparte y queda como primer movimiento.
    ''' </summary>
    Public Function Guardar(c As RhCreditoDTO, usuario As String) As Integer
        Validar(c)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' An update never touches saldo_inicial or saldo_actual, so the balance changes only
            ' through RegistrarRetencion. For a missing id, RETURNING yields no row and
            ' Convert.ToInt32(Nothing) returns 0.
            If c.Id > 0 Then
                Using cmd As New NpgsqlCommand("
UPDATE rh_creditos SET empleado_id=@emp, tipo=@tipo, numero_credito=@num, tipo_descuento=@td,
       valor_descuento=@val, fecha_inicio=@ini, fecha_fin=@fin, activo=@act,
       observaciones=@obs, updated_at=now()
WHERE id=@id RETURNING id", cn)
                    Parametros(cmd, c)
                    cmd.Parameters.AddWithValue("@id", c.Id)
                    Return Convert.ToInt32(cmd.ExecuteScalar())
                End Using
            End If
            ' The credit and its opening movement are saved in one transaction, so a credit with a
            ' nonzero balance never exists without that first row.
            Using tx = cn.BeginTransaction()
                Dim id As Integer
                Using cmd As New NpgsqlCommand("
INSERT INTO rh_creditos (empleado_id, tipo, numero_credito, tipo_descuento, valor_descuento,
                         saldo_inicial, saldo_actual, fecha_inicio, fecha_fin, activo, observaciones)
VALUES (@emp, @tipo, @num, @td, @val, @saldo, @saldo, @ini, @fin, @act, @obs) RETURNING id", cn, tx)
                    Parametros(cmd, c)
                    ' The same value fills both saldo_inicial and saldo_actual.
                    cmd.Parameters.AddWithValue("@saldo", c.SaldoInicial)
                    id = Convert.ToInt32(cmd.ExecuteScalar())
                End Using
                ' A zero opening balance writes no movement. Otherwise the row has importe 0 and
                ' saldo_despues equal to the balance, so 12,000 owed gives importe 0, saldo
                ' 12,000.
                If c.SaldoInicial <> 0 Then
                    Using cmd As New NpgsqlCommand("
INSERT INTO rh_credito_movimientos (credito_id, fecha, importe, saldo_despues, observaciones, usuario)
VALUES (@c, @f, @i, @s, 'Saldo inicial del credito', @u)", cn, tx)
                        cmd.Parameters.AddWithValue("@c", id)
                        cmd.Parameters.AddWithValue("@f", c.FechaInicio)
                        cmd.Parameters.AddWithValue("@i", 0D)
                        cmd.Parameters.AddWithValue("@s", c.SaldoInicial)
                        cmd.Parameters.AddWithValue("@u", If(usuario, ""))
                        cmd.ExecuteNonQuery()
                    End Using
                End If
                tx.Commit()
                Return id
            End Using
        End Using
    End Function

    Private Sub Validar(c As RhCreditoDTO)
        If c.EmpleadoId <= 0 Then
            Throw New InvalidOperationException("Elige al empleado del credito.")
        End If
        If Not Tipos.Contains(If(c.Tipo, "")) Then
            Throw New InvalidOperationException("Tipo de credito no valido: " & c.Tipo)
        End If
        If Not TiposDescuento.Contains(If(c.TipoDescuento, "")) Then
            Throw New InvalidOperationException("Tipo de descuento no valido: " & c.TipoDescuento)
        End If
        If c.ValorDescuento <= 0 Then
            Throw New InvalidOperationException(
                "El valor del descuento tiene que ser mayor que cero: un credito que descuenta 0 no descuenta nada.")
        End If
        ' PORCENTAJE must fall within 0 < value ≤ 100. CUOTA_FIJA and VSM only need to be above
        ' zero.
        If c.TipoDescuento = "PORCENTAJE" AndAlso c.ValorDescuento > 100 Then
            Throw New InvalidOperationException(
                "Un porcentaje mayor a 100 dejaria al empleado sin sueldo. Revisa el valor.")
        End If
        ' An opening balance of zero is allowed.
        If c.SaldoInicial < 0 Then
            Throw New InvalidOperationException("El saldo inicial no puede ser negativo.")
        End If
        If c.FechaFin.HasValue Then
            ' An end date equal to the start date is allowed.
            If c.FechaFin.Value < c.FechaInicio Then
                Throw New InvalidOperationException("La fecha de fin no puede ser anterior a la de inicio.")
            End If
        End If
    End Sub

    Private Sub Parametros(cmd As NpgsqlCommand, c As RhCreditoDTO)
        cmd.Parameters.AddWithValue("@emp", c.EmpleadoId)
        cmd.Parameters.AddWithValue("@tipo", c.Tipo)
        ' Blank text is stored as NULL, otherwise it is trimmed. Listar turns NULL back into ''.
        cmd.Parameters.AddWithValue("@num",
            If(String.IsNullOrWhiteSpace(c.NumeroCredito), DBNull.Value, CObj(c.NumeroCredito.Trim())))
        cmd.Parameters.AddWithValue("@td", c.TipoDescuento)
        cmd.Parameters.AddWithValue("@val", c.ValorDescuento)
        cmd.Parameters.AddWithValue("@ini", c.FechaInicio)
        cmd.Parameters.AddWithValue("@fin",
            If(c.FechaFin.HasValue, CObj(c.FechaFin.Value), DBNull.Value))
        cmd.Parameters.AddWithValue("@act", c.Activo)
        cmd.Parameters.AddWithValue("@obs",
            If(String.IsNullOrWhiteSpace(c.Observaciones), DBNull.Value, CObj(c.Observaciones.Trim())))
    End Sub

    ''' <summary>
    ''' Registra la retencion de una prenomina sobre un credito: deja el
    ''' movimiento y baja el saldo, todo en una transaccion. Una retencion
    ''' mayor que el saldo no se hace: al instituto no se le entera de mas.
    ''' Devuelve el saldo que queda.
    ''' </summary>
    Public Function RegistrarRetencion(creditoId As Integer, fecha As Date,
                                       importe As Decimal, observaciones As String,
                                       usuario As String,
                                       Optional prenominaId As Integer = 0) As Decimal
        ' Zero or negative amounts are rejected before any connection is opened.
        If importe <= 0 Then
            Throw New InvalidOperationException("El importe retenido tiene que ser mayor que cero.")
        End If
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Dim saldo As Decimal
                ' FOR UPDATE locks the row until commit. Two withholdings on the same credit then
                ' run one after the other, and the second reads the lowered balance. Without the
                ' lock, both could pass the check against the same balance.
                Using cmd As New NpgsqlCommand("SELECT saldo_actual FROM rh_creditos WHERE id=@id FOR UPDATE", cn, tx)
                    cmd.Parameters.AddWithValue("@id", creditoId)
                    Dim v = cmd.ExecuteScalar()
                    ' Rejects both a missing credit and a NULL balance.
                    If v Is Nothing OrElse Convert.IsDBNull(v) Then
                        Throw New InvalidOperationException("Ese credito no existe.")
                    End If
                    saldo = Convert.ToDecimal(v)
                End Using
                ' An amount equal to the balance is allowed and leaves 0. With a balance of 1,500,
                ' withholding 1,500 leaves 0, while 1,600 is rejected.
                If importe > saldo Then
                    Throw New InvalidOperationException(
                        "La retencion (" & FormatoPos.Moneda(importe) & ") es mayor que el saldo del credito (" &
                        FormatoPos.Moneda(saldo) & "). Al instituto no se le entera de mas: revisa el importe.")
                End If
                Dim nuevoSaldo As Decimal = saldo - importe
                Using cmd As New NpgsqlCommand("
INSERT INTO rh_credito_movimientos (credito_id, prenomina_id, fecha, importe, saldo_despues, observaciones, usuario)
VALUES (@c, @p, @f, @i, @s, @o, @u)", cn, tx)
                    cmd.Parameters.AddWithValue("@c", creditoId)
                    ' The default prenominaId of 0 is stored as NULL.
                    cmd.Parameters.AddWithValue("@p", If(prenominaId > 0, CObj(prenominaId), DBNull.Value))
                    cmd.Parameters.AddWithValue("@f", fecha)
                    cmd.Parameters.AddWithValue("@i", importe)
                    cmd.Parameters.AddWithValue("@s", nuevoSaldo)
                    cmd.Parameters.AddWithValue("@o",
                        If(String.IsNullOrWhiteSpace(observaciones), DBNull.Value, CObj(observaciones.Trim())))
                    cmd.Parameters.AddWithValue("@u", If(usuario, ""))
                    cmd.ExecuteNonQuery()
                End Using
                ' Un credito pagado por completo queda inactivo.
                Using cmd As New NpgsqlCommand(
                    "UPDATE rh_creditos SET saldo_actual=@s, activo = (@s > 0) AND activo, updated_at=now() " &
                    "WHERE id=@id", cn, tx)
                    cmd.Parameters.AddWithValue("@s", nuevoSaldo)
                    cmd.Parameters.AddWithValue("@id", creditoId)
                    cmd.ExecuteNonQuery()
                End Using
                tx.Commit()
                Return nuevoSaldo
            End Using
        End Using
    End Function

    ''' <summary>El historial de retenciones de un credito.</summary>
    Public Function ObtenerMovimientos(creditoId As Integer) As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Ordered by date, then by id, so movements on the same date keep the order they were
            ' inserted. The opening movement carries FechaInicio.
            Using da As New NpgsqlDataAdapter("
SELECT m.id, TO_CHAR(m.fecha,'DD/MM/YYYY') AS fecha, m.importe, m.saldo_despues,
       COALESCE(m.observaciones,'') AS observaciones, COALESCE(m.usuario,'') AS usuario,
       TO_CHAR(m.created_at,'DD/MM/YYYY HH24:MI') AS capturado
FROM rh_credito_movimientos m
WHERE m.credito_id = @c
ORDER BY m.fecha, m.id", cn)
                da.SelectCommand.Parameters.AddWithValue("@c", creditoId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Borra un credito si no tiene movimientos: el historial de
    ''' retenciones es la prueba de lo descontado y no se toca. Si ya tiene
    ''' movimientos, solo queda desactivado.
    ''' </summary>
    Public Sub Eliminar(creditoId As Integer)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Whether any movement exists decides between deleting the credit and deactivating it.
            ' An unknown id changes no row and raises no error.
            Dim tieneHistorial As Boolean
            Using cmd As New NpgsqlCommand(
                "SELECT EXISTS(SELECT 1 FROM rh_credito_movimientos WHERE credito_id=@id)", cn)
                cmd.Parameters.AddWithValue("@id", creditoId)
                tieneHistorial = Convert.ToBoolean(cmd.ExecuteScalar())
            End Using
            Dim sql As String = If(tieneHistorial,
                "UPDATE rh_creditos SET activo=FALSE, updated_at=now() WHERE id=@id",
                "DELETE FROM rh_creditos WHERE id=@id")
            Using cmd As New NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@id", creditoId)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Module
