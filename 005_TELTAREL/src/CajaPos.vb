Imports Npgsql

Partial Public Module CajaPos

    Public Const EquipoTurnoLibre As String = "LIBRE"
    Public Const EquipoTurnoAutorizacion As String = "AUTORIZACION"
    Public Const EquipoTurnoSoloEquipo As String = "SOLO_EQUIPO"
    ' Operacion que se autoriza para cancelar un movimiento de caja.
    Public Const OperacionCancelarMovimientoCaja As String = "CANCELACION_MOVIMIENTO_CAJA"

    ' Casillas editables de la fila de cat_cajas con su estado. Su columna se valida contra esta lista
    ' blanca antes de interpolar.
    Public ReadOnly CasillasCajaEditables As String() = {
        "ve_clientes_otras_sucursales", "acepta_movimientos", "acepta_facturar",
        "acepta_merma_inversa", "acepta_existencias_grupo", "acepta_devoluciones_otro_dia",
        "vende_sin_servidor", "modo_compacto", "acepta_credito_clientes", "modo_detalle",
        "acepta_pedido_hermana", "modo_kiosco", "auto_apertura", "auto_cierre",
        "acepta_traspasos", "solicitudes_al_central", "corte_automatico", "pide_surtidor"}
    ' Protocolos de impresion que el POS configura por tableta: servidor, impresora de red (ePOS).
    Public ReadOnly ProtocolosImpresora As String() = {"servidor", "epson-epos"}
    ' Tipos de compra que se hacen en caja.
    Public ReadOnly TiposCompraEnCaja As String() = {"CE0104", "CE0102", "CN0101", "CS0103"}

    Public Function ObtenerMonedaCodigoDeCaja(cajaId As Integer?) As String
        If Not cajaId.HasValue Then Return "MXN"
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT m.codigo FROM cat_cajas c INNER JOIN sis_monedas m ON m.id = c.moneda_id WHERE c.id=@id", cn)
                cmd.Parameters.AddWithValue("@id", cajaId.Value)
                Dim codigo = cmd.ExecuteScalar()
                Return If(codigo Is Nothing OrElse IsDBNull(codigo), "MXN", codigo.ToString())
            End Using
        End Using
    End Function

    Public Function ObtenerMonedaPredeterminadaId(cn As NpgsqlConnection, tx As NpgsqlTransaction) As Integer
        Dim consultar = Function(sql As String) As Integer?
            Using cmd As New NpgsqlCommand(sql, cn, tx)
                Dim valor = cmd.ExecuteScalar()
                If valor Is Nothing OrElse IsDBNull(valor) Then Return Nothing
                Return Convert.ToInt32(valor)
            End Using
        End Function
        Dim fragmentoEmpresa = Sesion.FragmentoFiltroEmpresa("empresa_id", False)
        Dim id = consultar("SELECT id FROM sis_monedas WHERE codigo='MXN'" & fragmentoEmpresa & " LIMIT 1")
        If Not id.HasValue Then id = consultar("SELECT id FROM sis_monedas WHERE activo=true" & fragmentoEmpresa & " ORDER BY id LIMIT 1")
        ' Si la empresa no tiene moneda, cae a la referencia global.
        If Not id.HasValue Then id = consultar("SELECT id FROM sis_monedas WHERE codigo='MXN' ORDER BY id LIMIT 1")
        If Not id.HasValue Then id = consultar("SELECT id FROM sis_monedas WHERE activo=true ORDER BY id LIMIT 1")
        If Not id.HasValue Then Throw New InvalidOperationException("No hay monedas activas configuradas.")
        Return id.Value
    End Function

    Public Function ObtenerMonedaPredeterminadaId() As Integer
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Return ObtenerMonedaPredeterminadaId(cn, Nothing)
        End Using
    End Function

    Public Function ObtenerSesionAbierta(sucursalId As Integer, Optional cajaId As Integer? = Nothing) As CajaSesionDTO
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Dim sql = "SELECT s.id, s.sucursal_id, s.caja_id, s.usuario_apertura_id, s.fecha_apertura, " &
                      "s.fondo_inicial, c.descripcion " &
                      "FROM ven_caja_sesiones s LEFT JOIN cat_cajas c ON c.id=s.caja_id " &
                      "WHERE s.sucursal_id=@s AND s.estatus='ABIERTA'" &
                      If(cajaId.HasValue, " AND s.caja_id=@c", "") &
                      " ORDER BY s.id DESC LIMIT 1"
            Using cmd As New NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                If cajaId.HasValue Then cmd.Parameters.AddWithValue("@c", cajaId.Value)
                Using dr = cmd.ExecuteReader()
                    If Not dr.Read Then Return Nothing
                    Return New CajaSesionDTO With {
                        .Id = dr.GetInt64(0),
                        .SucursalId = dr.GetInt32(1),
                        .CajaId = If(dr.IsDBNull(2), CType(Nothing, Integer?), dr.GetInt32(2)),
                        .UsuarioAperturaId = dr.GetInt32(3),
                        .FechaApertura = dr.GetDateTime(4),
                        .FondoInicial = dr.GetDecimal(5),
                        .CajaDescripcion = If(dr.IsDBNull(6), Nothing, dr.GetString(6))}
                End Using
            End Using
        End Using
    End Function

    ' Vigencia del turno de una sesion de caja, en hora local del servidor. Un turno vence al cerrar su
    ' dia de apertura, salvo que la caja este marcada para que su turno cruce el dia; en esa caja el
    ' turno vence hasta pasado el maximo de horas del turno nocturno. Si la sesion no existe, no esta
    ' abierta o no tiene candado de turno regresa Vencido = False: no hay turno que vencer.
    Public Function VigenciaTurno(cajaSesionId As Long) As VigenciaTurnoDTO
        Dim vigencia As New VigenciaTurnoDTO With {.CajaSesionId = cajaSesionId}
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Using cmd As New NpgsqlCommand("
SELECT s.fecha_apertura, s.estatus, s.candado_turno IS TRUE, COALESCE(c.turno_cruza_dia,false), COALESCE(c.turno_horas_maximas,14),
       COALESCE(c.codigo,''), LOCALTIMESTAMP
  FROM ven_caja_sesiones s LEFT JOIN cat_cajas c ON c.id = s.caja_id WHERE s.id=@s", cn)
                cmd.Parameters.AddWithValue("@s", cajaSesionId)
                Using dr = cmd.ExecuteReader()
                    If Not dr.Read Then Return vigencia
                    vigencia.FechaApertura = dr.GetDateTime(0)
                    vigencia.CruzaDia = dr.GetBoolean(3)
                    vigencia.HorasMaximas = dr.GetInt32(4)
                    vigencia.Caja = dr.GetString(5)
                    Dim ahora = dr.GetDateTime(6)
                    If dr.GetString(1) = "ABIERTA" AndAlso dr.GetBoolean(2) Then
                        ' Turno de dia: vence en el cambio de dia; el nocturno, pasado su maximo de horas.
                        vigencia.Vencido = If(vigencia.CruzaDia,
                            ahora > vigencia.FechaApertura.Value.AddHours(Math.Max(vigencia.HorasMaximas, 1)),
                            ahora.Date > vigencia.FechaApertura.Value.Date)
                    End If
                End Using
            End Using
        End Using
        If vigencia.Vencido Then
            vigencia.Mensaje = "El turno de la caja " & vigencia.Caja & " se abrio el " &
                vigencia.FechaApertura.Value.ToString(FormatoPos.FormatoFechaHora) & " y no se ha cerrado." & Environment.NewLine &
                If(vigencia.CruzaDia,
                    "Paso el maximo de " & CStr(vigencia.HorasMaximas) & " horas de su turno nocturno.",
                    "El turno no cruza de un dia a otro.") & Environment.NewLine & Environment.NewLine &
                "Haz su corte con el efectivo contado para abrir el turno de hoy."
        End If
        Return vigencia
    End Function

    ' La ultima sesion que el usuario reabrio en la sucursal.
    Public Function SesionReabiertaDelUsuario(sucursalId As Integer, usuarioId As Integer) As CajaSesionDTO
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT s.id, s.sucursal_id, s.caja_id, s.usuario_apertura_id, s.fecha_apertura, s.fondo_inicial, c.descripcion FROM ven_caja_sesiones s LEFT JOIN cat_cajas c ON c.id=s.caja_id WHERE s.sucursal_id=@s AND s.reabierta_por_usuario_id=@u ORDER BY s.reabierta_en DESC LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                Using dr = cmd.ExecuteReader()
                    If Not dr.Read Then Return Nothing
                    Return New CajaSesionDTO With {
                        .Id = dr.GetInt64(0), .SucursalId = dr.GetInt32(1),
                        .CajaId = If(dr.IsDBNull(2), CType(Nothing, Integer?), dr.GetInt32(2)),
                        .UsuarioAperturaId = dr.GetInt32(3), .FechaApertura = dr.GetDateTime(4),
                        .FondoInicial = dr.GetDecimal(5),
                        .CajaDescripcion = If(dr.IsDBNull(6), Nothing, dr.GetString(6)),
                        .Reabierta = True}
                End Using
            End Using
        End Using
    End Function

    ' Verdadero si la sesion de caja fue reabierta por el usuario.
    Friend Function SesionReabiertaPor(cn As NpgsqlConnection, tx As NpgsqlTransaction, cajaSesionId As Long, usuarioId As Integer) As Boolean
        Using cmd As New NpgsqlCommand("SELECT reabierta_por_usuario_id = @u FROM ven_caja_sesiones WHERE id=@id", cn, tx)
            cmd.Parameters.AddWithValue("@id", cajaSesionId)
            cmd.Parameters.AddWithValue("@u", usuarioId)
            Dim valor = cmd.ExecuteScalar()
            Return valor IsNot Nothing AndAlso Not IsDBNull(valor) AndAlso Convert.ToBoolean(valor)
        End Using
    End Function

    ' Bloquea la sesion y dice si sigue abierta o la reabrio el usuario; Nothing si no hay dato.
    Friend Function TurnoOperablePor(cn As NpgsqlConnection, tx As NpgsqlTransaction, cajaSesionId As Long, usuarioId As Integer) As Boolean?
        OrdenesRemotasPos.ExigirTurnoPropio(cn, tx, cajaSesionId)
        Using cmd As New NpgsqlCommand("SELECT fecha_cierre IS NULL OR reabierta_por_usuario_id = @u FROM ven_caja_sesiones WHERE id=@id FOR UPDATE", cn, tx)
            cmd.Parameters.AddWithValue("@id", cajaSesionId)
            cmd.Parameters.AddWithValue("@u", usuarioId)
            Dim valor = cmd.ExecuteScalar()
            If valor Is Nothing OrElse IsDBNull(valor) Then Return Nothing
            Return Convert.ToBoolean(valor)
        End Using
    End Function

    Public Function ObtenerSesionAbiertaDelUsuario(sucursalId As Integer, usuarioId As Integer) As CajaSesionDTO
        Dim reabierta = SesionReabiertaDelUsuario(sucursalId, usuarioId)
        If reabierta IsNot Nothing Then Return reabierta
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT s.id, s.sucursal_id, s.caja_id, s.usuario_apertura_id, s.fecha_apertura, s.fondo_inicial, " &
                "c.descripcion FROM ven_caja_sesiones s LEFT JOIN cat_cajas c ON c.id=s.caja_id " &
                "WHERE s.sucursal_id=@s AND s.usuario_apertura_id=@u AND s.estatus='ABIERTA' " &
                "ORDER BY s.id DESC LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                Using dr = cmd.ExecuteReader()
                    If Not dr.Read Then Return Nothing
                    Return New CajaSesionDTO With {
                        .Id = dr.GetInt64(0),
                        .SucursalId = dr.GetInt32(1),
                        .CajaId = If(dr.IsDBNull(2), CType(Nothing, Integer?), dr.GetInt32(2)),
                        .UsuarioAperturaId = dr.GetInt32(3),
                        .FechaApertura = dr.GetDateTime(4),
                        .FondoInicial = dr.GetDecimal(5),
                        .CajaDescripcion = If(dr.IsDBNull(6), Nothing, dr.GetString(6))}
                End Using
            End Using
        End Using
    End Function

    ' Sesion abierta del usuario unicamente en cajas que aceptan remisiones.
    Public Function ObtenerSesionRemisionesDelUsuario(sucursalId As Integer, usuarioId As Integer) As CajaSesionDTO
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT s.id, s.sucursal_id, s.caja_id, s.usuario_apertura_id, s.fecha_apertura, s.fondo_inicial, c.descripcion
FROM ven_caja_sesiones s
INNER JOIN cat_cajas c ON c.id = s.caja_id
WHERE s.sucursal_id=@s AND s.usuario_apertura_id=@u AND s.estatus='ABIERTA' AND c.acepta_remisiones=true
ORDER BY s.id DESC LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                Using dr = cmd.ExecuteReader()
                    If Not dr.Read Then Return Nothing
                    Return New CajaSesionDTO With {
                        .Id = dr.GetInt64(0), .SucursalId = dr.GetInt32(1),
                        .CajaId = If(dr.IsDBNull(2), CType(Nothing, Integer?), dr.GetInt32(2)),
                        .UsuarioAperturaId = dr.GetInt32(3), .FechaApertura = dr.GetDateTime(4),
                        .FondoInicial = dr.GetDecimal(5),
                        .CajaDescripcion = If(dr.IsDBNull(6), Nothing, dr.GetString(6))}
                End Using
            End Using
        End Using
    End Function

    Public Function ContarCajasRemisiones(sucursalId As Integer) As Integer
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM cat_cajas WHERE sucursal_id=@s AND activo=true AND acepta_remisiones=true", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ' Sesion de caja abierta del usuario en cualquier sucursal.
    Public Function ObtenerSesionAbiertaDeUsuarioEnCualquierLado(usuarioId As Integer) As CajaSesionDTO
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT cs.id, cs.sucursal_id, cs.caja_id, cs.usuario_apertura_id, cs.fecha_apertura, cs.fondo_inicial, cs.maquina, s.nombre, c.descripcion
FROM ven_caja_sesiones cs INNER JOIN sis_sucursales s ON s.id = cs.sucursal_id LEFT JOIN cat_cajas c ON c.id = cs.caja_id
WHERE cs.usuario_apertura_id=@u AND cs.estatus='ABIERTA' ORDER BY cs.id DESC LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                Using dr = cmd.ExecuteReader()
                    If Not dr.Read Then Return Nothing
                    Return New CajaSesionDTO With {
                        .Id = dr.GetInt64(0), .SucursalId = dr.GetInt32(1),
                        .CajaId = If(dr.IsDBNull(2), CType(Nothing, Integer?), dr.GetInt32(2)),
                        .UsuarioAperturaId = dr.GetInt32(3), .FechaApertura = dr.GetDateTime(4),
                        .FondoInicial = dr.GetDecimal(5),
                        .Maquina = If(dr.IsDBNull(6), "", dr.GetString(6)),
                        .SucursalNombre = dr.GetString(7),
                        .CajaDescripcion = If(dr.IsDBNull(8), Nothing, dr.GetString(8))}
                End Using
            End Using
        End Using
    End Function

    Public Function ObtenerAlmacenDeCaja(cajaId As Integer) As Integer?
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT almacen_id FROM cat_cajas WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", cajaId)
                Dim v = cmd.ExecuteScalar()
                If v Is Nothing OrElse IsDBNull(v) Then Return Nothing
                Return Convert.ToInt32(v)
            End Using
        End Using
    End Function

    Public Function ObtenerCajaUsaBascula(cajaId As Integer) As Boolean
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT usa_bascula FROM cat_cajas WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", cajaId)
                Dim v = cmd.ExecuteScalar()
                Return v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso Convert.ToBoolean(v)
            End Using
        End Using
    End Function
    Public Function ObtenerCajaModoRapido(cajaId As Integer) As Boolean
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT COALESCE(modo_rapido,false) FROM cat_cajas WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", cajaId)
                Dim v = cmd.ExecuteScalar()
                Return v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso Convert.ToBoolean(v)
            End Using
        End Using
    End Function
    ' Guarda los dos modos de la caja: captura (NORMAL/RAPIDO/AMBOS) y renglones (AGRUPADO/DETALLE/AMBOS).
    ' Mantiene sincronizadas las columnas legacy modo_rapido y modo_detalle que consulta el POS.
    Public Sub GuardarModosCaja(cajaId As Integer, captura As String, renglones As String)
        Dim c = (If(captura, String.Empty)).Trim().ToUpperInvariant()
        Dim r = (If(renglones, String.Empty)).Trim().ToUpperInvariant()
        If Not {"NORMAL", "RAPIDO", "AMBOS"}.Contains(c) Then Throw New ArgumentException("Captura: NORMAL, RAPIDO o AMBOS.")
        If Not {"AGRUPADO", "DETALLE", "AMBOS"}.Contains(r) Then Throw New ArgumentException("Renglones: AGRUPADO, DETALLE o AMBOS.")
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Using cmd As New NpgsqlCommand("UPDATE cat_cajas SET modo_captura=@c, modo_renglones=@r, modo_rapido = CASE @c WHEN 'RAPIDO' THEN true WHEN 'NORMAL' THEN false ELSE modo_rapido END, modo_detalle = CASE @r WHEN 'DETALLE' THEN true WHEN 'AGRUPADO' THEN false ELSE COALESCE(modo_detalle,false) END WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@c", c)
                cmd.Parameters.AddWithValue("@r", r)
                cmd.Parameters.AddWithValue("@id", cajaId)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
    ' Guarda el modo de renglones de la caja por el toggle del POS (entre DETALLE y AGRUPADO).
    Public Sub GuardarCajaModoDetalle(cajaId As Integer, detalle As Boolean)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Using cmd As New NpgsqlCommand("UPDATE cat_cajas SET modo_detalle=@d WHERE id=@id AND COALESCE(modo_renglones,'AGRUPADO')='AMBOS'", cn)
                cmd.Parameters.AddWithValue("@d", detalle)
                cmd.Parameters.AddWithValue("@id", cajaId)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
    ' Guarda el modo de captura de la caja por el toggle del POS (entre NORMAL y RAPIDO).
    Public Sub GuardarCajaModoRapido(cajaId As Integer, rapido As Boolean)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Using cmd As New NpgsqlCommand("UPDATE cat_cajas SET modo_rapido=@r WHERE id=@id AND COALESCE(modo_captura,'AMBOS')='AMBOS'", cn)
                cmd.Parameters.AddWithValue("@r", rapido)
                cmd.Parameters.AddWithValue("@id", cajaId)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' Segundos de la ventana para cambiar de tipo de pago o tipo de venta de una nota sin cerrarla;
    ' cat_cajas.segundos_ventana_cambio, con 10 como respaldo si la caja no la define.
    Public Function ObtenerCajaSegundosCambio(cajaId As Integer) As Integer
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT segundos_ventana_cambio FROM cat_cajas WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", cajaId)
                Dim v = cmd.ExecuteScalar()
                Return If(v Is Nothing OrElse IsDBNull(v), 10, Convert.ToInt32(v))
            End Using
        End Using
    End Function

    ' Casilla ve_clientes_otras_sucursales de cat_cajas: en el punto de venta muestra los clientes de
    ' todas las sucursales o solo los dados de alta en la sucursal.
    Public Sub GuardarCajaClientesOtrasSucursales(cajaId As Integer, ve As Boolean)
        GuardarCajaCasilla(cajaId, "ve_clientes_otras_sucursales", ve)
    End Sub

    ' Guarda una casilla editable de cat_cajas. Su nombre debe estar en la lista blanca antes de
    ' interpolarlo, para que nunca llegue sin validar a la consulta.
    Public Sub GuardarCajaCasilla(cajaId As Integer, columna As String, valor As Boolean)
        Dim casilla = CasillasCajaEditables.FirstOrDefault(Function(c) c = columna)
        If casilla Is Nothing Then Throw New ArgumentException("Casilla de caja desconocida: " & columna)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Using cmd As New NpgsqlCommand($"UPDATE cat_cajas SET {casilla}=@v WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@v", valor)
                cmd.Parameters.AddWithValue("@id", cajaId)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' cat_cajas.protocolo_impresora: como imprime la tableta de la caja, en servidor o en impresora de red.
    Public Sub GuardarCajaProtocoloImpresora(cajaId As Integer, protocolo As String)
        Dim valor = ProtocolosImpresora.FirstOrDefault(Function(p) p = protocolo)
        If valor Is Nothing Then Throw New ArgumentException("Protocolo de impresora desconocido: " & protocolo)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Using cmd As New NpgsqlCommand("UPDATE cat_cajas SET protocolo_impresora=@p WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@p", valor)
                cmd.Parameters.AddWithValue("@id", cajaId)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Bitacora.RegistrarBitacora("ACTUALIZAR", "cat_cajas", cajaId, "Protocolo de impresora de la tableta: " & valor)
    End Sub

    ' Guarda si la caja acepta turno nocturno y sus horas maximas. Si la caja no cruza de dia el
    ' maximo de horas no aplica. El maximo se acota entre 1 y 36 horas para no pedir disparates.
    Public Sub GuardarCajaTurno(cajaId As Integer, cruzaDia As Boolean, horasMaximas As Integer)
        horasMaximas = Math.Max(1, Math.Min(36, horasMaximas))
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "UPDATE cat_cajas SET turno_cruza_dia=@c, turno_horas_maximas=@h WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@c", cruzaDia)
                cmd.Parameters.AddWithValue("@h", horasMaximas)
                cmd.Parameters.AddWithValue("@id", cajaId)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Bitacora.RegistrarBitacora("ACTUALIZAR", "cat_cajas", cajaId, If(cruzaDia,
            "Turno nocturno: puede cruzar el dia, maximo " & CStr(horasMaximas) & " horas",
            "El turno no cruza el dia"))
    End Sub

End Module
