Imports Microsoft.AspNetCore.Http
Imports Npgsql

Namespace TELTAREL
Public Module PermisosApi

    ''' <summary>
    ''' Regla comun de los endpoints: si el usuario tiene cualquiera de los permisos dados,
    ''' devuelve Nothing (puede ejecutar); si no, un 403 listo para retornar.
    ''' </summary>
    Public Function Denegado(ParamArray permisos As String()) As IResult
        For Each p In permisos
            If Sesion.TienePermiso(p) Then Return Nothing
        Next
        ' With an empty permisos list nothing can grant, so the call always returns 403.
        Return Results.Json(New ErrorResponseDTO With {.Mensaje = "No tienes permiso para esta operacion. Se requiere: " & String.Join(" o ", permisos) & "."}, statusCode:=403)
    End Function

    ''' <summary>
    ''' Acceso a una operacion con el puente "operaciones de caja". Sin sesion de caja se evalua
    ''' como un acceso normal con <see cref="Denegado"/>. Con sesion de caja permite si tiene
    ''' <paramref name="permisoCaja"/>, o si tiene posVenta y la caja de esa sesion tiene
    ''' asignada la operacion. Si no, un 403 con motivo.
    ''' </summary>
    Public Function DenegadoSalvoCaja(sucursalId As Integer, cajaSesionId As Long?, operacion As String, permisoCaja As String, ParamArray permisos As String()) As IResult
        ' Without a cash session, permisoCaja alone grants nothing: only the account permissions
        ' in permisos are checked.
        If cajaSesionId Is Nothing Then Return Denegado(permisos)
        If Sesion.TienePermiso(permisoCaja) OrElse permisos.Any(Function(p) Sesion.TienePermiso(p)) Then Return Nothing
        If Sesion.TienePermiso("posVenta") AndAlso CajaTieneAsignada(sucursalId, cajaSesionId.Value, operacion) Then Return Nothing
        ' The message lists the account permissions and then permisoCaja. For permisos ("a","b")
        ' and permisoCaja "c" it reads "a o b o c".
        Return DenegadoConMotivo(sucursalId, cajaSesionId, operacion, permisos.Concat(New String() {permisoCaja}).ToArray())
    End Function

    ''' <summary>
    ''' Arma el 403 del puente con un motivo especifico: si el usuario opera en una caja
    ''' concreta y la operacion no le es permitida por la asignacion de esa caja, lo dice
    ''' (con el detalle de por que) en vez del generico "No tienes permiso...".
    ''' </summary>
    Private Function DenegadoConMotivo(sucursalId As Integer, cajaSesionId As Long?, operacion As String, permisos As String()) As IResult
        Dim mensaje As String = "No tienes permiso para esta operacion. Se requiere: " & String.Join(" o ", permisos) & "."
        ' Any failure while building the reason is swallowed. The request is still denied, only
        ' with the generic message.
        Try
            ' El motivo de caja solo se da a quien tiene permiso de venta en mostrador. Manda
            ' como mensaje (con el permiso de la cuenta al final, en parentesis).
            If Sesion.TienePermiso("posVenta") Then
                Dim motivo As String = MotivoCaja(cajaSesionId, operacion, sucursalId)
                If motivo <> "" Then mensaje = motivo & " (" & mensaje & ")"
            End If
        Catch
        End Try
        Return Results.Json(New ErrorResponseDTO With {.Mensaje = mensaje}, statusCode:=403)
    End Function

    ''' <summary>
    ''' Explica por que la caja no concede la operacion: no hay turno, el turno no existe,
    ''' esta cerrado, es de otro usuario o de otra sucursal, o la caja no tiene habilitada
    ''' la casilla. Para operaciones sin casilla de caja devuelve "".
    ''' </summary>
    Private Function MotivoCaja(cajaSesionId As Long?, operacion As String, Optional sucursalId As Integer = 0) As String
        ' Mismas llaves boolean del configurador de Cajas (Sistema > Cajas del frontend).
        Dim casillas As New Dictionary(Of String, String) From {
            {"COBRANZA", "Cobros"}, {"PAGO_PROVEEDORES", "Pago a proveedores"},
            {"GASTOS", "Gastos"}, {"DEVOLUCIONES", "Devoluciones"},
            {"MERMAS", "Merma"}, {"MERMA_INVERSA", "Ajuste sobrantes"},
            {"EXISTENCIAS_GRUPO", "Existencias del grupo"}, {"CREDITO_CLIENTES", "Edita credito de clientes"},
            {"SURTIDOR", "Surtidor"}, {"PRECIOS", "Actualiza precios del articulo"},
            {"COMPRAS", "Compras"}, {"MOVIMIENTOS", "Depositos y retiros"},
            {"CAJON", "Cobra"}, {"FACTURAR", "Factura desde la caja"},
            {"PEDIDO_HERMANA", "Pedido a empresa hermana"}, {"TRASPASOS", "Traspasos entre sucursales"}}
        Dim nombre As String = Nothing
        ' These keys must stay in step with the cases in CajaTieneAsignada. An operation missing
        ' here gets only the generic message.
        If Not casillas.TryGetValue(operacion, nombre) Then Return ""
        If cajaSesionId Is Nothing Then Return "Esta operacion la concede la caja y no hay un turno abierto tuyo: abre turno primero."
        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            ' A reopened session counts as ABIERTA, and its owner is the user who reopened it.
            ' This mirrors the session filter in CajaTieneAsignada.
            Using cmd As New NpgsqlCommand("SELECT CASE WHEN s.reabierta_por_usuario_id IS NOT NULL THEN s.reabierta_por_usuario_id ELSE s.usuario_apertura_id END, CASE WHEN s.reabierta_por_usuario_id IS NOT NULL THEN 'ABIERTA' ELSE s.estatus END, COALESCE(c.codigo,''), s.sucursal_id FROM ven_caja_sesiones s LEFT JOIN cat_cajas c ON c.id = s.caja_id WHERE s.id=@id", conn)
                cmd.Parameters.AddWithValue("@id", cajaSesionId.Value)
                Using dr = cmd.ExecuteReader
                    If Not dr.Read Then Return "El turno indicado no existe."
                    ' The checks run in a fixed order (exists, open, owner, branch) and the first
                    ' failure is reported.
                    If dr.GetString(1) <> "ABIERTA" Then Return "El turno " & cajaSesionId.Value & " ya esta cerrado."
                    If dr.GetInt32(0) <> Sesion.UsuarioActualID Then Return "El turno " & cajaSesionId.Value & " es de otro usuario: cada quien opera con el turno que abrio."
                    ' A sucursalId of 0, or a session with no branch, skips the branch check.
                    If sucursalId > 0 AndAlso Not dr.IsDBNull(3) AndAlso dr.GetInt32(3) <> sucursalId Then Return "El turno " & cajaSesionId.Value & " (caja " & dr.GetString(2) & ") es de otra sucursal que la del movimiento: captura el movimiento en la sucursal de tu turno."
                    ' All session checks passed here, so the remaining reason is the box on the
                    ' cash register.
                    Return "La caja " & dr.GetString(2) & " no tiene habilitada la casilla «" & nombre & "» (Sistema > Cajas)."
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Para las acciones que se registran a nombre del usuario de la sesion (p.ej. crear
    ''' cajas, anular arqueos): el usuario del body/parametro debe ser el mismo de la
    ''' sesion — nadie registra una operacion de caja a nombre de otro.
    ''' </summary>
    Public Function UsuarioNoCoincide(usuarioId As Integer) As IResult
        ' A session user of 0 is always rejected, even when usuarioId is also 0.
        If Sesion.UsuarioActualID = 0 OrElse usuarioId <> Sesion.UsuarioActualID Then
            Return Results.Json(New ErrorResponseDTO With {.Mensaje = "El usuario de la operacion no coincide con el de la sesion."}, statusCode:=403)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Confirma que la caja de la sesion de caja tiene asignada la operacion dada (la misma
    ''' casilla del configurador). Solo si la sesion esta abierta (o reabierta) por el usuario
    ''' actual y, si se indica, en la sucursal dada. Operaciones sin casilla -> False.
    ''' </summary>
    Public Function CajaTieneAsignada(sucursalId As Integer, cajaSesionId As Long, operacion As String) As Boolean
        ' columna is concatenated into the SQL. It must only ever come from these literal cases,
        ' never from operacion itself.
        Dim columna As String
        Select Case operacion
            Case "COBRANZA" : columna = "acepta_cobranza_cxc"
            Case "PAGO_PROVEEDORES" : columna = "acepta_pago_proveedores"
            Case "GASTOS" : columna = "acepta_gastos"
            Case "DEVOLUCIONES" : columna = "acepta_devoluciones"
            Case "MERMAS" : columna = "acepta_mermas"
            Case "MERMA_INVERSA" : columna = "acepta_merma_inversa"
            Case "EXISTENCIAS_GRUPO" : columna = "acepta_existencias_grupo"
            Case "CREDITO_CLIENTES" : columna = "acepta_credito_clientes"
            Case "SURTIDOR" : columna = "pide_surtidor"
            Case "PRECIOS" : columna = "acepta_precios"
            Case "COMPRAS" : columna = "acepta_compras"
            Case "MOVIMIENTOS" : columna = "acepta_movimientos"
            Case "CAJON" : columna = "cobra"
            Case "FACTURAR" : columna = "acepta_facturar"
            Case "PEDIDO_HERMANA" : columna = "acepta_pedido_hermana"
            Case "TRASPASOS" : columna = "acepta_traspasos"
            Case Else : Return False
        End Select
        Try
            Using conn = Conexion.ObtenerConexion()
                conn.Open()
                ' Una sesion sin caja asociada concede; si no, decide la casilla de su caja.
                Using cmd As New NpgsqlCommand("SELECT s.caja_id IS NULL, COALESCE(c." & columna & ", FALSE) FROM ven_caja_sesiones s LEFT JOIN cat_cajas c ON c.id = s.caja_id " &
                    " WHERE s.id=@id AND ((s.estatus='ABIERTA' AND s.usuario_apertura_id=@u) OR s.reabierta_por_usuario_id=@u)" & If(sucursalId > 0, " AND s.sucursal_id=@s", ""), conn)
                    cmd.Parameters.AddWithValue("@id", cajaSesionId)
                    cmd.Parameters.AddWithValue("@u", Sesion.UsuarioActualID)
                    cmd.Parameters.AddWithValue("@s", sucursalId)
                    Using dr = cmd.ExecuteReader
                        ' No row means the session is closed, belongs to someone else, or is in
                        ' another branch, so the operation is not granted.
                        If Not dr.Read Then Return False
                        Return dr.GetBoolean(0) OrElse dr.GetBoolean(1)
                    End Using
                End Using
            End Using
        Catch
            ' A database error denies the operation.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' La sesion de caja ABIERTA del usuario en su sucursal principal. Sin sucursal, sin
    ''' caja abierta o ante un error -> Nothing.
    ''' </summary>
    Public Function TurnoDelUsuario() As CajaSesionDTO
        Try
            ' A user with no principal branch has no turn.
            If Sesion.SucursalPrincipalID <= 0 Then Return Nothing
            Return CajaPos.ObtenerSesionAbiertaDelUsuario(Sesion.SucursalPrincipalID, Sesion.UsuarioActualID)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' <see cref="DenegadoSalvoCaja"/> tomando la sesion de caja del turno abierto del usuario
    ''' (sin sesion en la URL): permite con <paramref name="permisoCaja"/> o cualquiera de los
    ''' permisos dados, o si tiene posVenta y la caja de su turno abierto tiene asignada la
    ''' operacion. Si no, un 403 con motivo.
    ''' </summary>
    Public Function DenegadoSalvoTurno(operacion As String, permisoCaja As String, ParamArray permisos As String()) As IResult
        ' Unlike DenegadoSalvoCaja, permisoCaja grants here even when the user has no open turn.
        If Sesion.TienePermiso(permisoCaja) Then Return Nothing
        For Each p In permisos
            If Sesion.TienePermiso(p) Then Return Nothing
        Next
        Dim cajaSesionId As Long? = Nothing
        If Sesion.TienePermiso("posVenta") Then
            Dim turno As CajaSesionDTO = TurnoDelUsuario()
            If turno IsNot Nothing Then
                If CajaTieneAsignada(Sesion.SucursalPrincipalID, turno.Id, operacion) Then Return Nothing
                ' The turn id is kept so the 403 explains the box. It stays Nothing without
                ' posVenta or without a turn, and then the reason is "open a turn first".
                cajaSesionId = turno.Id
            End If
        End If
        Return DenegadoConMotivo(Sesion.SucursalPrincipalID, cajaSesionId, operacion, permisos.Concat(New String() {permisoCaja}).ToArray())
    End Function

    ''' <summary>
    ''' Acceso al boton "Factura" de un documento: vale con cualquiera de los permisos dados
    ''' O si el usuario tiene posVenta, su caja abierta tiene asignada la casilla FACTURAR y
    ''' el documento es de esa caja (o timbrado en su sucursal, o con un pago de esa caja
    ''' aplicado).
    ''' </summary>
    Public Function DenegadoFacturarDesdeCaja(documentoId As Long, ParamArray permisos As String()) As IResult
        For Each p In permisos
            If Sesion.TienePermiso(p) Then Return Nothing
        Next
        ' Document ids of 0 or less skip the cash path and fall through to the permission check.
        If Sesion.TienePermiso("posVenta") AndAlso documentoId > 0 Then
            Dim turno As CajaSesionDTO = TurnoDelUsuario()
            If turno IsNot Nothing AndAlso CajaTieneAsignada(Sesion.SucursalPrincipalID, turno.Id, "FACTURAR") Then
                Try
                    Using conn = Conexion.ObtenerConexion()
                        conn.Open()
                        ' El documento es de la caja (via su sesion), esta timbrado en la
                        ' sucursal, o tiene aplicado un pago hecho en la caja.
                        Using cmd As New NpgsqlCommand("SELECT EXISTS (SELECT 1 FROM ven_documentos WHERE id=@d AND (caja_sesion_id IN (SELECT id FROM ven_caja_sesiones WHERE caja_id=@c) OR (cfdi_uuid IS NOT NULL AND sucursal_id=@suc))) OR EXISTS (SELECT 1 FROM cxc_documentos_aplicaciones a JOIN ven_documentos p ON p.id = a.documento_pago_id WHERE a.documento_cargo_id=@d AND p.caja_sesion_id IN (SELECT id FROM ven_caja_sesiones WHERE caja_id=@c))", conn)
                            cmd.Parameters.AddWithValue("@d", documentoId)
                            ' When the turn has no register, the caja_id=NULL comparisons match
                            ' nothing. Only the stamped-in-branch condition can then grant.
                            cmd.Parameters.AddWithValue("@c", If(turno.CajaId.HasValue, CType(turno.CajaId.Value, Object), DBNull.Value))
                            cmd.Parameters.AddWithValue("@suc", Sesion.SucursalPrincipalID)
                            ' Any query error is swallowed and falls through to the denial below.
                            If Convert.ToBoolean(cmd.ExecuteScalar) Then Return Nothing
                        End Using
                    End Using
                Catch
                End Try
            End If
        End If
        ' The message names only the account permissions, not the FACTURAR box.
        Return Denegado(permisos)
    End Function

    ''' <summary>
    ''' Para el facturador de tickets: con fisFacturarCapturados devuelve 0 (el facturador
    ''' muestra todos). Con posVenta y la casilla FACTURAR en la caja de su turno abierto,
    ''' devuelve el id de ese turno. Sin permiso ni turno -> 0 y rechazo.
    ''' </summary>
    Public Function AlcanceFacturarTickets(ByRef rechazo As IResult) As Long
        rechazo = Nothing
        ' Nothing converts to 0 for Long. Here 0 means "show all tickets", and rechazo stays
        ' Nothing.
        If Sesion.TienePermiso("fisFacturarCapturados") Then Return Nothing
        If Sesion.TienePermiso("posVenta") Then
            Dim turno As CajaSesionDTO = TurnoDelUsuario()
            If turno IsNot Nothing AndAlso CajaTieneAsignada(Sesion.SucursalPrincipalID, turno.Id, "FACTURAR") Then Return turno.Id
        End If
        rechazo = Denegado("fisFacturarCapturados")
        ' This also returns 0, so callers must test rechazo and not the returned value.
        Return Nothing
    End Function

    ''' <summary>
    ''' La caja del turno abierto del usuario solo acepta devoluciones del mismo dia salvo por
    ''' el flag por caja acepta_devoluciones_otro_dia (cat_cajas). Sin turno o sin caja ->
    ''' False; ante un error -> True. True = solo del dia.
    ''' </summary>
    Public Function DevolucionSoloHoy() As Boolean
        Dim turno As CajaSesionDTO = TurnoDelUsuario()
        ' Without a turn or a register there is no same-day restriction.
        If turno Is Nothing OrElse Not turno.CajaId.HasValue Then Return False
        Try
            Using conn = Conexion.ObtenerConexion()
                conn.Open()
                Using cmd As New NpgsqlCommand("SELECT NOT COALESCE(acepta_devoluciones_otro_dia, FALSE) FROM cat_cajas WHERE id=@c", conn)
                    cmd.Parameters.AddWithValue("@c", turno.CajaId.Value)
                    Dim v As Object = cmd.ExecuteScalar
                    ' A missing register row yields False, meaning no restriction.
                    Return v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso Convert.ToBoolean(v)
                End Using
            End Using
        Catch
            ' An error restricts to same-day returns.
            Return True
        End Try
    End Function

    ''' <summary>
    ''' La caja del turno abierto del usuario tiene asignada la operacion.
    ''' </summary>
    Public Function TurnoConcede(operacion As String) As Boolean
        Dim turno As CajaSesionDTO = TurnoDelUsuario()
        ' Without an open turn this is False.
        Return turno IsNot Nothing AndAlso CajaTieneAsignada(Sesion.SucursalPrincipalID, turno.Id, operacion)
    End Function

    ''' <summary>
    ''' Permiso de movimiento entre sucursales: traEa* rige EA y traMs* MS, por la rama del
    ''' producto. Sufijos: Salidas (origen), Entradas (destino), Aplicaciones (forzar/desaplicar),
    ''' Cancelaciones, ReposicionesDe (solicitar desde otra sucursal), ReposicionesCon (atender
    ''' a otra sucursal).
    ''' </summary>
    Public Function PermisoTraspaso(rama As String, operacion As String) As String
        ' Nothing and blanks become "", and anything other than EA maps to traMs. (" ea ",
        ' "Salidas") gives "traEaSalidas". ("", "Salidas") gives "traMsSalidas".
        Return If(String.Equals((rama & "").Trim(), "EA", StringComparison.OrdinalIgnoreCase), "traEa", "traMs") & operacion
    End Function

    ''' <summary>
    ''' Permiso de compra por TIPO de documento: CN0101 Pedido = cxpDocPedido; CE0102 Orden de
    ''' Entrada = cxpDocOrdenEntrada; CS0103 Aplicacion a Orden = cxpDocAplicacionOrden;
    ''' cualquier otro = cxpCompra.
    ''' </summary>
    Public Function PermisoCompra(tipoDocumentoCodigo As String) As String
        ' Nothing is treated as "" and falls to cxpCompra. Matching ignores case and surrounding
        ' spaces, so " cn0101 " gives cxpDocPedido.
        Select Case (If(tipoDocumentoCodigo, "")).Trim().ToUpperInvariant()
            Case "CN0101" : Return "cxpDocPedido"
            Case "CE0102" : Return "cxpDocOrdenEntrada"
            Case "CS0103" : Return "cxpDocAplicacionOrden"
            Case Else : Return "cxpCompra"
        End Select
    End Function

End Module
End Namespace
