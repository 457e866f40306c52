' Lets a user work with the cash repository they are responsible for. Obtener locates that
' repository and sums today's inflows and outflows, and ObtenerMovimientos lists its movements
' over a period. Registrar validates a withdrawal, expense or deposit and hands it to GastosPos or
' TesoreriaPos. Registrar calls Obtener first, so the repository id and its delivery target come
' from the given user and branch, not from the request.
Imports Npgsql

Public Module RepositorioPropioPos

    Public Const PermisoOperar As String = "posCajaMovimiento"

    ''' <summary>
    ''' Picks one active cash repository held by the user, either assigned to this branch or to no
    ''' branch. The ORDER BY puts branch-assigned ones first and then the lowest id. EntregaA holds
    ''' the name of the next repository or supplier cash is handed to, or empty when neither is set.
    ''' </summary>
    Public Function Obtener(sucursalId As Integer, usuarioId As Integer) As RepositorioPropioDTO
        Dim r As New RepositorioPropioDTO()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT r.id, r.nombre, r.saldo_actual, COALESCE(sig.nombre::text, pr.nombre::text, '') FROM tes_repositorios_financieros r LEFT JOIN tes_repositorios_financieros sig ON sig.id = r.entrega_a_repositorio_id LEFT JOIN cat_proveedores pr ON pr.id = r.entrega_a_proveedor_id WHERE r.activo AND r.tipo IN ('EFECTIVO','CAJA_EFECTIVO_SUCURSAL') AND r.responsable_usuario_id=@u AND (r.sucursal_id=@s OR r.sucursal_id IS NULL) ORDER BY (r.sucursal_id=@s) DESC NULLS LAST, r.id LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Using dr = cmd.ExecuteReader()
                    ' With no repository found, the DTO returns with Existe False and default
                    ' values, and today's totals are not queried.
                    If Not dr.Read() Then Return r
                    r.Existe = True : r.Id = dr.GetInt32(0) : r.Nombre = dr.GetString(1)
                    r.Saldo = dr.GetDecimal(2) : r.EntregaA = dr.GetString(3)
                End Using
            End Using
            ' Both sums cover movements from midnight of the current database date onward;
            ' COALESCE makes a day with no movements read as 0 rather than NULL.
            Using cmd As New NpgsqlCommand("SELECT COALESCE(SUM(importe) FILTER (WHERE naturaleza='INGRESO'),0), COALESCE(SUM(importe) FILTER (WHERE naturaleza='EGRESO'),0) FROM tes_movimientos_tesoreria WHERE repositorio_id=@r AND fecha >= CURRENT_DATE", cn)
                cmd.Parameters.AddWithValue("@r", r.Id)
                Using dr = cmd.ExecuteReader()
                    If dr.Read() Then r.EntroHoy = dr.GetDecimal(0) : r.SalioHoy = dr.GetDecimal(1)
                End Using
            End Using
        End Using
        Return r
    End Function

    ''' <summary>
    ''' Lists movements of the repository from desde up to the end of hasta, newest first and by id
    ''' within the same time, capped at 500 rows.
    ''' </summary>
    Public Function ObtenerMovimientos(repositorioId As Integer, desde As Date, hasta As Date) As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter("SELECT m.id, m.fecha, m.tipo_movimiento, m.naturaleza, m.importe, COALESCE(m.concepto,'') concepto, " &
                       "       COALESCE(rc.nombre,'') contraparte, COALESCE(u.nombre,'') usuario " &
                       "FROM tes_movimientos_tesoreria m " &
                       "LEFT JOIN tes_repositorios_financieros rc ON rc.id = m.repositorio_contraparte_id " &
                       "LEFT JOIN sis_usuarios u ON u.id = m.usuario_id " &
                       "WHERE m.repositorio_id=@r AND m.fecha >= @d1 AND m.fecha < (@d2 + INTERVAL '1 DAY') " &
                       "ORDER BY m.fecha DESC, m.id DESC LIMIT 500", cn)
                da.SelectCommand.Parameters.AddWithValue("@r", repositorioId)
                da.SelectCommand.Parameters.AddWithValue("@d1", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@d2", hasta.Date)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Registra un movimiento del repositorio propio:
    ''' RETIRO, GASTO o DEPOSITO.</summary>
    Public Function Registrar(req As MovimientoRepositorioPropioDTO, sucursalId As Integer, usuarioId As Integer) As Long
        ' The request is checked before any lookup: it must exist and carry a positive amount, so
        ' zero or negative amounts never reach the treasury calls.
        If req Is Nothing Then Throw New ArgumentException("Falta el movimiento.")
        If req.Importe <= 0D Then Throw New ArgumentException("El importe debe ser mayor a cero.")
        Dim rp = Obtener(sucursalId, usuarioId)
        If Not rp.Existe Then _
            Throw New InvalidOperationException("No tienes un repositorio de efectivo a tu cargo (Tesoreria > Cajas y bancos > responsable). Pidele a un administrador que te lo asigne.")
        ' The type is trimmed and upper-cased, so " retiro " is accepted as RETIRO; a missing
        ' concept becomes empty text.
        Dim tipo = (If(req.Tipo, "")).Trim().ToUpperInvariant()
        Dim concepto = (If(req.Concepto, "")).Trim()
        Select Case tipo
            Case "GASTO"
                ' An expense needs either a positive project id or a positive expense concept.
                ' When only the project is given, the concept is passed as 0 through
                ' GetValueOrDefault.
                If req.ProyectoId.GetValueOrDefault() <= 0 AndAlso (Not req.ConceptoGastoId.HasValue OrElse req.ConceptoGastoId.Value <= 0) Then _
                    Throw New InvalidOperationException("Elige el concepto del gasto.")
                Return GastosPos.RegistrarGasto(req.ConceptoGastoId.GetValueOrDefault(), rp.Id, sucursalId, usuarioId,
                    req.Importe, If(req.Beneficiario, ""), concepto, req.ProyectoId, req.FichaProyecto, req.Ampliacion)
            Case "DEPOSITO"
                Return TesoreriaPos.RegistrarDepositoRetiro(rp.Id, "DEPOSITO", req.Importe, Nothing,
                    If(concepto = "", "Deposito en " & rp.Nombre, concepto), usuarioId, Nothing)
            ' EntregaDeRepositorio returns a nullable id, read as 0 when absent. With own id 5 and
            ' delivery target 9, a destination of 7 goes to RegistrarTraspaso. A destination of 9,
            ' 5, 0 or none falls to the delivery-or-withdrawal choice.
            Case "RETIRO"
                ' Con destino distinto del propio y de su entrega-a: traspaso al
                ' destino. Sin destino: entrega-a o retiro.
                If req.DestinoId.HasValue AndAlso req.DestinoId.Value > 0 AndAlso
                   req.DestinoId.Value <> rp.Id AndAlso req.DestinoId.Value <> TesoreriaPos.EntregaDeRepositorio(rp.Id).GetValueOrDefault() Then
                    Return TesoreriaPos.RegistrarTraspaso(rp.Id, req.DestinoId.Value, req.Importe,
                        If(concepto = "", "Traslado desde " & rp.Nombre, concepto), usuarioId, Nothing, req.Ficha)
                ElseIf rp.EntregaA <> "" Then
                    ' Unlike the other branches, this one receives the concept as typed, without a
                    ' default text when it is empty.
                    Return TesoreriaPos.EntregarAlSiguiente(rp.Id, req.Importe, usuarioId, concepto, Nothing)
                Else
                    Return TesoreriaPos.RegistrarDepositoRetiro(rp.Id, "RETIRO", req.Importe, Nothing,
                        If(concepto = "", "Retiro de " & rp.Nombre, concepto), usuarioId, Nothing)
                End If
            Case Else
                Throw New ArgumentException("El tipo debe ser RETIRO, GASTO o DEPOSITO.")
        End Select
    End Function

End Module

''' <summary>
''' Holds what Obtener reads for the user's cash repository. When Existe is False, the other
''' properties keep their defaults: zero amounts and empty names.
''' </summary>
Public Class RepositorioPropioDTO
    Public Property Existe As Boolean
    Public Property Id As Integer
    Public Property Nombre As String = ""
    Public Property Saldo As Decimal
    Public Property EntregaA As String = ""
    Public Property EntroHoy As Decimal
    Public Property SalioHoy As Decimal
End Class
