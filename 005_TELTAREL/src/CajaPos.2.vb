' Reads and writes per-register settings in cat_cajas and builds the register lists and
' diagnostics the point-of-sale login uses. Each method opens its own connection from
' Conexion.ObtenerConexion, runs parameterized Npgsql commands, and disposes it through Using, so
' no state is shared between calls. The setters clamp their inputs to fixed ranges before writing,
' and two of them log the stored value to Bitacora afterwards. AvisoFondo combines the session,
' the register schedule and the cash movements to decide whether to suggest withdrawing the float,
' then checks the result against CalcularEfectivoEsperado. ObtenerCajasParaPuntoVenta and
' ExplicarSinCajas apply the same status, group and module filters; the second explains which
' filter left the list empty, and the first fills each register's sale document type through
' TipoDocumentoDeVentaPara.
Imports Npgsql
Imports NpgsqlTypes
Imports System.Drawing.Printing

Partial Public Module CajaPos

    ''' <summary>Guarda el horario del día de esta caja (apertura, cierre y cuántos minutos
    ''' antes del cierre se sugiere retirar el fondo). Los campos vacíos quedan sin horario.</summary>
    Public Sub GuardarCajaHorario(cajaId As Integer, apertura As String, cierre As String, avisoFondoMinutos As Integer)
        ' Both times start as Nothing so that a blank field is written as SQL NULL, which
        ' AvisoFondo later reads as "no closing time, never suggest".
        Dim hApertura As TimeSpan? = Nothing
        Dim hCierre As TimeSpan? = Nothing
        ' ts is shared by both parses; each result is copied into its nullable before the second
        ' TryParse overwrites it.
        Dim ts As TimeSpan
        ' Both texts are parsed before the connection opens, so an invalid closing time throws
        ' without writing the opening time either.
        If Not String.IsNullOrWhiteSpace(apertura) Then
            If Not TimeSpan.TryParse(apertura.Trim(), ts) Then Throw New ArgumentException("La hora de apertura no es valida (HH:mm).")
            hApertura = ts
        End If
        If Not String.IsNullOrWhiteSpace(cierre) Then
            If Not TimeSpan.TryParse(cierre.Trim(), ts) Then Throw New ArgumentException("La hora de cierre no es valida (HH:mm).")
            hCierre = ts
        End If
        ' Clamps the warning to 0–240 minutes before saving: 300 becomes 240 and -5 becomes 0, and
        ' the log message below shows the clamped value.
        avisoFondoMinutos = Math.Max(0, Math.Min(240, avisoFondoMinutos))

        Using con = Conexion.ObtenerConexion
            con.Open()
            Using cmd As New NpgsqlCommand("UPDATE cat_cajas SET horario_apertura=@a, horario_cierre=@c, aviso_fondo_minutos=@m WHERE id=@id", con)
                ' The parameters are typed as Time so that DBNull goes out as a time NULL; the
                ' value is cast to Object because If() needs one common type for TimeSpan and
                ' DBNull.
                cmd.Parameters.Add("@a", NpgsqlDbType.Time).Value = If(hApertura.HasValue, CType(hApertura.Value, Object), DBNull.Value)
                cmd.Parameters.Add("@c", NpgsqlDbType.Time).Value = If(hCierre.HasValue, CType(hCierre.Value, Object), DBNull.Value)
                cmd.Parameters.AddWithValue("@m", avisoFondoMinutos)
                cmd.Parameters.AddWithValue("@id", cajaId)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' The log text depends only on the closing time: with apertura blank, cierre "21:00" and
        ' 30 minutes it reads "Horario ? a 21:00; aviso del fondo 30 min antes"; with no cierre it
        ' records that no withdrawal is suggested, whatever apertura holds.
        Bitacora.RegistrarBitacora("ACTUALIZAR", "cat_cajas", cajaId,
            If(hCierre.HasValue,
               "Horario " & If(hApertura.HasValue, hApertura.Value.ToString("hh\:mm"), "?") & " a " & hCierre.Value.ToString("hh\:mm") &
               "; aviso del fondo " & avisoFondoMinutos & " min antes",
               "Sin horario: no se sugiere retirar el fondo"))
    End Sub

    ''' <summary>¿Debe esta caja sugerirle retirar el fondo? (abierta con fondo > 0, sin fondo
    ''' retirado, y hoy ya cruzó la hora "desde" = cierre − minutos de aviso). El retiro real lo
    ''' hace el cajero con el movimiento RETIRO; aquí sólo se consulta.</summary>
    Public Function AvisoFondo(cajaSesionId As Long) As AvisoFondoDTO
        ' If the session row is missing, this object is returned with only CajaSesionId set.
        Dim avisos As New AvisoFondoDTO With {.CajaSesionId = cajaSesionId}
        Using con = Conexion.ObtenerConexion
            con.Open()
            ' Column 3 falls back to 60 minutes when aviso_fondo_minutos is NULL, and column 5 is
            ' the database server's LOCALTIME, so every station compares against the same clock.
            ' Column 6 counts the float as withdrawn only when a non-cancelled RETIRO movement
            ' exists and also a treasury movement whose concepto starts with "Retiro del fondo #"
            ' plus that movement's id and a colon.
            Using cmd As New NpgsqlCommand("
SELECT s.estatus, COALESCE(s.fondo_inicial,0), c.horario_cierre, COALESCE(c.aviso_fondo_minutos,60), COALESCE(c.codigo,''), LOCALTIME,
       EXISTS (SELECT 1 FROM ven_caja_movimientos m WHERE m.caja_sesion_id=s.id AND m.tipo_movimiento='RETIRO'
                 AND COALESCE(m.estatus,'VIGENTE')<>'CANCELADO' AND m.movimiento_cancelado_id IS NULL
                 AND EXISTS (SELECT 1 FROM tes_movimientos_tesoreria t WHERE t.caja_sesion_id=s.id AND t.concepto LIKE 'Retiro del fondo #' || m.id || ':%'))
  FROM ven_caja_sesiones s LEFT JOIN cat_cajas c ON c.id = s.caja_id WHERE s.id=@s", con)
                cmd.Parameters.AddWithValue("@s", cajaSesionId)
                Using dr = cmd.ExecuteReader()
                    ' No session row: nothing is pending or suggested.
                    If Not dr.Read Then Return avisos
                    avisos.Fondo = dr.GetDecimal(1)
                    avisos.Caja = dr.GetString(4)
                    avisos.FondoRetirado = dr.GetBoolean(6)
                    ' Pendiente ignores the schedule, so it is set even for registers without a
                    ' closing time, before the NULL check below returns early.
                    avisos.Pendiente = dr.GetString(0) = "ABIERTA" AndAlso avisos.Fondo > 0 AndAlso Not avisos.FondoRetirado
                    ' Without horario_cierre, HoraCierre, Desde and Sugerir are left untouched, so
                    ' the warning never fires for that register.
                    If dr.IsDBNull(2) Then Return avisos
                    Dim cierre As TimeSpan = dr.GetTimeSpan(2)
                    Dim ahora As TimeSpan = dr.GetTimeSpan(5)
                    avisos.HoraCierre = cierre.ToString("hh\:mm")
                    ' Example: closing 21:00 with 60 minutes of warning gives Desde "20:00"; at
                    ' 20:15 server time toca is True, at 19:59 it is False.
                    avisos.Desde = cierre.Subtract(TimeSpan.FromMinutes(dr.GetInt32(3))).ToString("hh\:mm")
                    Dim toca As Boolean = ahora >= cierre.Subtract(TimeSpan.FromMinutes(dr.GetInt32(3)))
                    avisos.Sugerir = dr.GetString(0) = "ABIERTA" AndAlso avisos.Fondo > 0 AndAlso Not avisos.FondoRetirado AndAlso toca
                End Using
            End Using
        End Using
        ' No le ofrezcas retirar algo que la caja no ha juntado: el efectivo recibido hasta
        ' ahora no cubre el fondo.
        If avisos.Pendiente AndAlso CalcularEfectivoEsperado(cajaSesionId) < avisos.Fondo Then
            avisos.Pendiente = False
            avisos.Sugerir = False
        End If
        ' Mensaje is filled only when a suggestion applies and is left unset otherwise.
        If avisos.Sugerir Then
            avisos.Mensaje = "La caja " & avisos.Caja & " cierra a las " & avisos.HoraCierre & ": retira el fondo de " & FormatoPos.MonedaConSigno(avisos.Fondo) & " a tu repositorio."
        End If
        Return avisos
    End Function

    ''' <summary>
    ''' The result is always between 1 and 5: a missing register (ExecuteScalar returns Nothing)
    ''' gives 1, a register with no ticket copies counts 0 and is raised to 1, and 7 copies are
    ''' capped at 5.
    ''' </summary>
    Public Function ObtenerTicketsPorDefecto(cajaId As Integer) As Integer
        Using con = Conexion.ObtenerConexion
            con.Open()
            ' Con el campo sin configurar, el punto de partida son los tickets que la caja
            ' ya crea al vender (una copia = 1).
            Using cmd As New NpgsqlCommand("SELECT COALESCE(c.tickets_por_default, (SELECT COUNT(*) FROM cat_cajas_copias_ticket ct WHERE ct.caja_id=c.id)) FROM cat_cajas c WHERE c.id=@id", con)
                cmd.Parameters.AddWithValue("@id", cajaId)
                Dim r = cmd.ExecuteScalar()
                Return Math.Max(1, Math.Min(5, If(r Is Nothing OrElse IsDBNull(r), 1, Convert.ToInt32(r))))
            End Using
        End Using
    End Function

    Public Sub GuardarTicketsPorDefecto(cajaId As Integer, tickets As Integer)
        ' Same 1–5 range as the read side, so the stored value always passes through
        ' ObtenerTicketsPorDefecto unchanged.
        tickets = Math.Max(1, Math.Min(5, tickets))
        Using con = Conexion.ObtenerConexion
            con.Open()
            Using cmd As New NpgsqlCommand("UPDATE cat_cajas SET tickets_por_default=@t WHERE id=@id", con)
                cmd.Parameters.AddWithValue("@t", tickets)
                cmd.Parameters.AddWithValue("@id", cajaId)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' The log records the clamped value, not the one the caller passed.
        Bitacora.RegistrarBitacora("ACTUALIZAR", "cat_cajas", cajaId, "Tickets por default al cobrar: " & tickets)
    End Sub

    Public Sub GuardarCajaSegundosCambio(cajaId As Integer, segundos As Integer)
        ' Clamps to 0–120 seconds; unlike the other setters this one writes no Bitacora entry.
        segundos = Math.Max(0, Math.Min(120, segundos))
        Using con = Conexion.ObtenerConexion
            con.Open()
            Using cmd As New NpgsqlCommand("UPDATE cat_cajas SET segundos_ventana_cambio=@s WHERE id=@id", con)
                cmd.Parameters.AddWithValue("@s", segundos)
                cmd.Parameters.AddWithValue("@id", cajaId)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

 ' ============ GRUPOS DE CAJA + IMPRESORA POR CAJA (Punto de Venta) ============
    Public Function ObtenerCajaGrupo(cajaId As Integer) As String
        ' A NULL group or a missing register both come back as "MOSTRADOR".
        Using con = Conexion.ObtenerConexion
            con.Open()
            Using cmd As New NpgsqlCommand("SELECT grupo FROM cat_cajas WHERE id=@id", con)
                cmd.Parameters.AddWithValue("@id", cajaId)
                Dim r = cmd.ExecuteScalar()
                If r Is Nothing OrElse IsDBNull(r) Then Return "MOSTRADOR"
                Return Convert.ToString(r)
            End Using
        End Using
    End Function

    Public Function ObtenerImpresoraDeCaja(cajaId As Integer) As String
        Using con = Conexion.ObtenerConexion
            con.Open()
            ' NULL and a missing register both yield "", so callers cannot tell "no printer set"
            ' from "no such register".
            Using cmd As New NpgsqlCommand("SELECT COALESCE(impresora_tickets,'') FROM cat_cajas WHERE id=@id", con)
                cmd.Parameters.AddWithValue("@id", cajaId)
                Dim r = cmd.ExecuteScalar()
                Return If(r Is Nothing OrElse IsDBNull(r), "", Convert.ToString(r))
            End Using
        End Using
    End Function

    ''' <summary> Si la caja admite Gastos (cat_cajas.acepta_gastos). </summary>
    Public Function ObtenerCajaAceptaGastos(cajaId As Integer) As Boolean
        Using con = Conexion.ObtenerConexion
            con.Open()
            Using cmd As New NpgsqlCommand("SELECT acepta_gastos FROM cat_cajas WHERE id=@id", con)
                cmd.Parameters.AddWithValue("@id", cajaId)
                Dim r = cmd.ExecuteScalar()
                ' A missing register or NULL value means the register does not accept expenses.
                Return r IsNot Nothing AndAlso Not IsDBNull(r) AndAlso Convert.ToBoolean(r)
            End Using
        End Using
    End Function

    ''' <summary>Caja que cobra. Sin registro o sin valor se considera que cobra
    ''' (DEFAULT true en la columna).</summary>
    Public Function ObtenerCajaCobra(cajaId As Integer) As Boolean
        Using con = Conexion.ObtenerConexion
            con.Open()
            Using cmd As New NpgsqlCommand("SELECT cobra FROM cat_cajas WHERE id=@id", con)
                cmd.Parameters.AddWithValue("@id", cajaId)
                Dim r = cmd.ExecuteScalar()
                ' The opposite default to acepta_gastos: a missing register or NULL is treated as
                ' a register that collects payment.
                Return r Is Nothing OrElse IsDBNull(r) OrElse Convert.ToBoolean(r)
            End Using
        End Using
    End Function

    ''' <summary>Caja que vende a crédito: el flujo CxC le sale en el punto de venta.
    ''' Las cajas existentes conservan el default (DEFAULT true en la columna).</summary>
    Public Function ObtenerCajaVendeACredito(cajaId As Integer) As Boolean
        Using con = Conexion.ObtenerConexion
            con.Open()
            Using cmd As New NpgsqlCommand("SELECT vende_a_credito FROM cat_cajas WHERE id=@id", con)
                cmd.Parameters.AddWithValue("@id", cajaId)
                Dim r = cmd.ExecuteScalar()
                ' A missing register or NULL counts as selling on credit, matching
                ' ObtenerCajaCobra.
                Return r Is Nothing OrElse IsDBNull(r) OrElse Convert.ToBoolean(r)
            End Using
        End Using
    End Function

    Public Function ObtenerCajaMuestraReorden(cajaId As Integer) As Boolean
        Using con = Conexion.ObtenerConexion
            con.Open()
            Using cmd As New NpgsqlCommand("SELECT pos_mostrar_reorden FROM cat_cajas WHERE id=@id", con)
                cmd.Parameters.AddWithValue("@id", cajaId)
                Dim r = cmd.ExecuteScalar()
                ' The reorder display is off unless the column is explicitly true.
                Return r IsNot Nothing AndAlso Not IsDBNull(r) AndAlso Convert.ToBoolean(r)
            End Using
        End Using
    End Function

    ''' <summary> Devuelve el flag de la caja. Sin caja (Nothing) o registro no encontrado: True (safe default). </summary>
    Public Function ExigeAutorizacionCambioPrecio(cajaId As Integer?) As Boolean
        ' Without a register the price change always requires authorization; a missing row or NULL
        ' does the same at the check below.
        If cajaId Is Nothing Then Return True
        Using con = Conexion.ObtenerConexion
            con.Open()
            Using cmd As New NpgsqlCommand("SELECT exige_autorizacion_cambio_precio FROM cat_cajas WHERE id=@id", con)
                cmd.Parameters.AddWithValue("@id", cajaId.Value)
                Dim r = cmd.ExecuteScalar()
                If r Is Nothing OrElse IsDBNull(r) Then Return True
                Return Convert.ToBoolean(r)
            End Using
        End Using
    End Function

    Public Function ObtenerCajasSucursal(sucursalId As Integer) As List(Of (Id As Integer, Codigo As String, Descripcion As String, AceptaCobranzaCxC As Boolean, AceptaDevoluciones As Boolean, AceptaGastos As Boolean, AceptaPagoProveedores As Boolean, AceptaMermas As Boolean, AceptaPrecioMargen As Boolean, PideSurtidor As Boolean, AceptaPrecios As Boolean, AceptaCompras As Boolean, CompraTipo As String, MuestraExistencia As Boolean))
        ' The tuple list is built with unnamed elements; the names in the return type apply
        ' because the element types and their order match.
        Dim lista As New List(Of (Integer, String, String, Boolean, Boolean, Boolean, Boolean, Boolean, Boolean, Boolean, Boolean, Boolean, String, Boolean))()
        Using con = Conexion.ObtenerConexion
            con.Open()
            ' Only active registers, ordered by code; unlike ObtenerCajasParaPuntoVenta this query
            ' does not exclude the TESORERIA group or filter by module.
            Using cmd As New NpgsqlCommand("SELECT id, codigo, descripcion, acepta_cobranza_cxc, acepta_devoluciones, acepta_gastos, acepta_pago_proveedores, acepta_mermas, acepta_precio_margen, pide_surtidor, acepta_precios, acepta_compras, compra_tipo, muestra_existencia FROM cat_cajas WHERE sucursal_id=@s AND activo=true ORDER BY codigo", con)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        ' GetString and GetBoolean throw on NULL, so a NULL in any of these
                        ' columns makes the whole call fail.
                        lista.Add((dr.GetInt32(0), dr.GetString(1), dr.GetString(2), dr.GetBoolean(3), dr.GetBoolean(4), dr.GetBoolean(5), dr.GetBoolean(6), dr.GetBoolean(7), dr.GetBoolean(8), dr.GetBoolean(9), dr.GetBoolean(10), dr.GetBoolean(11), dr.GetString(12), dr.GetBoolean(13)))
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

 ' ============ SELECCIÓN DE CAJA + PERMISOS POR CAJERO ============

    ''' <summary>Tipo de documento con el que se emite la venta de esta caja: uno de venta activo que
    ''' descargue inventario y afecte caja, cuyo afecta_cxc_cxp coincida con el bit cobra de la caja.
    ''' Si no hay ninguno, el primer tipo de venta activo que descargue inventario; si tampoco, "".</summary>
    Public Function TipoDocumentoDeVentaPara(cobra As Boolean) As String
        Using con = Conexion.ObtenerConexion
            con.Open()
            Dim sql = "SELECT codigo FROM ven_tipos_documento
WHERE activo = true AND genero = 'VENTA'
  AND afecta_inventario = true AND afecta_caja = true
  AND afecta_cxc_cxp = @cxc
ORDER BY orden_proceso LIMIT 1"
            Using cmd As New NpgsqlCommand(sql, con)
                ' The register's cobra bit is compared against afecta_cxc_cxp; the lowest
                ' orden_proceso wins when several types match.
                cmd.Parameters.AddWithValue("@cxc", cobra)
                Dim r = cmd.ExecuteScalar()
                ' ExecuteScalar returns Nothing when no row matches, which is what sends the code
                ' to the fallback query.
                If r IsNot Nothing Then Return Convert.ToString(r)
            End Using
            ' The fallback drops the afecta_caja and afecta_cxc_cxp conditions and keeps only
            ' active sale types that move inventory.
            Using cmd As New NpgsqlCommand("SELECT codigo FROM ven_tipos_documento WHERE activo=true AND genero='VENTA' AND afecta_inventario=true ORDER BY orden_proceso LIMIT 1", con)
                Dim r = cmd.ExecuteScalar()
                Return If(r Is Nothing, "", Convert.ToString(r))
            End Using
        End Using
    End Function

    ''' <summary>Diagnostico para el login cuando la sucursal no tiene cajas elegibles. El usuario
    ''' suele creer que ya las dio de alta, pero lo que en realidad las oculta es alguna compuerta
    ''' del filtro: no hay cajas, estan desactivadas, ninguna es del grupo de la pantalla, la licencia
    ''' no trae su modulo, o el cajero no esta en cajeros permitidos (Catalogos > Cajas).</summary>
    Public Function ExplicarSinCajas(sucursalId As Integer, Optional grupos As String = "") As String
        Dim listaGrupos As New List(Of String)
        ' "mostrador, tactil" becomes MOSTRADOR and TACTIL; a blank or Nothing argument leaves the
        ' list empty, which means no group filter.
        For Each g As String In (If(grupos, "")).Split(","c)
            Dim v = g.Trim().ToUpperInvariant()
            If v <> "" Then listaGrupos.Add(v)
        Next

        Using con = Conexion.ObtenerConexion
            con.Open()
            ' The licensed module list is read on the same open connection before the register
            ' scan.
            Dim mods = LicenciaPos.ModulosDisponibles(con)

            Dim tot As Integer = 0, activas As Integer = 0, conGrupo As Integer = 0
            Dim modOcultos As New List(Of String)
            ' TESORERIA registers are left out, as in ObtenerCajasParaPuntoVenta, so the counts
            ' match what the login list could show.
            Using cmd As New NpgsqlCommand("SELECT c.activo, c.grupo, COALESCE(c.modulo,'') FROM cat_cajas c WHERE c.sucursal_id=@s AND c.grupo <> 'TESORERIA'", con)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        tot += 1
                        If dr.GetBoolean(0) Then
                            activas += 1
                            ' Each active register counts toward conGrupo when no groups were
                            ' given or its group, upper-cased, is in the list.
                            If listaGrupos.Count <= 0 OrElse listaGrupos.Contains(dr.GetString(1).ToUpperInvariant()) Then
                                conGrupo += 1
                                Dim m As String = dr.GetString(2)
                                ' Collects each unlicensed module name once, and only from
                                ' registers that are active and belong to the screen's groups.
                                If m <> "" AndAlso Not mods.Contains(m) AndAlso Not modOcultos.Contains(m) Then modOcultos.Add(m)
                            End If
                        End If
                    End While
                End Using
            End Using

            ' The gates are checked in filter order and the first one that empties the list
            ' returns its message; later gates are not reported.
            If tot = 0 Then Return "Esta sucursal no tiene ninguna caja. Da de alta al menos una en Catalogos > Cajas."
            If activas = 0 Then Return "Esta sucursal tiene " & tot & " caja(s), pero TODAS estan desactivadas. La caja sigue ahi con su historia: se vuelve a encender con su casilla en Catalogos > Cajas."
            If conGrupo = 0 Then Return "Hay " & activas & " caja(s) activa(s) en esta sucursal, pero ninguna es de esta pantalla. Cada caja lleva un grupo (mostrador, tactil, web, remisiones) y se elige en Catalogos > Cajas."
            If modOcultos.Count > 0 Then Return "La(s) caja(s) de esta pantalla pertenecen al modulo " & String.Join(", ", modOcultos) & ", que esta apagado o no viene en la licencia. La caja no se borro: reaparece al contratarlo."

            ' Only logged-in users without posCajas are checked against the allowed-cashier list;
            ' this count applies the group filter but not the module filter.
            If Sesion.UsuarioActualID > 0 AndAlso Not Sesion.TienePermiso("posCajas") Then
                Dim permitidas As Integer
                Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM cat_cajas c WHERE c.sucursal_id=@s AND c.activo AND c.grupo <> 'TESORERIA' " &
                        If(listaGrupos.Count = 0, "", "AND c.grupo = ANY(@g) ") &
                        "AND " & SqlCajaPermitidaPara("c", "@u"), con)
                    cmd.Parameters.AddWithValue("@s", sucursalId)
                    If listaGrupos.Count > 0 Then cmd.Parameters.AddWithValue("@g", listaGrupos.ToArray())
                    cmd.Parameters.AddWithValue("@u", Sesion.UsuarioActualID)
                    permitidas = Convert.ToInt32(cmd.ExecuteScalar())
                End Using
                ' Reported only when the group filter passed but none of those registers lists the
                ' user as an allowed cashier.
                If permitidas = 0 Then Return "Hay " & conGrupo & " caja(s) de esta pantalla en la sucursal, pero ninguna te tiene como cajero permitido (Catalogos > Cajas > Cajeros permitidos). Si supervisas, no necesitas abrir caja: cobras, pagas y devuelves desde tu repositorio, y cierras el turno de las cajeras desde Turnos abiertos."
            End If

            ' An empty string means none of these gates explains the empty list.
            Return ""
        End Using
    End Function

    ''' <summary>Lista de las cajas activas de una sucursal filtradas por grupo (el grupo sale de la
    ''' pantalla donde se lanza: MOSTRADOR / TACTIL / WEB / REMISIONES / KIOSKO) y por los modulos
    ''' de la licencia.
    ''' Si el usuario no tiene el permiso posCajas, sólo ve las cajas donde figura en cajeros permitidos.</summary>
    Public Function ObtenerCajasParaPuntoVenta(sucursalId As Integer, Optional grupos As String = "") As List(Of CajaPuntoVentaDTO)
        ' Los grupos pueden llegar como lista ("MOSTRADOR,KIOSCO"): así Punto de Venta y Kiosco
        ' comparten cajas con filtro de grupo en la consulta.
        Dim listaGrupos As New List(Of String)
        ' Same parsing as in ExplicarSinCajas: items are trimmed, upper-cased, and blank items
        ' dropped.
        For Each g As String In (If(grupos, "")).Split(","c)
            Dim v = g.Trim().ToUpperInvariant()
            If v <> "" Then listaGrupos.Add(v)
        Next
        Dim cajas As New List(Of CajaPuntoVentaDTO)()
        ' Los usuarios de prueba no pasan por el filtro de cajeros permitidos: sin caja no hay
        ' venta, así que ven las cajas de la sucursal en la misma lista.
        Dim usuarioVeSoloSusCajas As Boolean = Sesion.UsuarioActualID > 0 AndAlso Not Sesion.TienePermiso("posCajas") _
                                               AndAlso Not CajaPruebaPos.EsUsuarioDePrueba(Sesion.UsuarioActualID)
        Using con = Conexion.ObtenerConexion
            con.Open()
            ' Column 14 applies the same 1–5 clamp as ObtenerTicketsPorDefecto; columns 15 and 16
            ' take the most recent open session of the register and the name of whoever opened it,
            ' or 0 and "" when none is open. Registers with no module always pass the module
            ' filter.
            Dim SQL = "SELECT c.id, c.codigo, c.descripcion, c.almacen_id, COALESCE(a.nombre,''), c.moneda_id, c.cobra, c.vende_a_credito, c.usa_bascula, c.acepta_devoluciones, c.acepta_cobranza_cxc, c.acepta_remisiones, c.exige_autorizacion_cambio_precio, c.efectivo_permitido, LEAST(5,GREATEST(1,COALESCE(c.tickets_por_default,(SELECT COUNT(*) FROM cat_cajas_copias_ticket ct WHERE ct.caja_id=c.id)))), COALESCE((SELECT s.id FROM ven_caja_sesiones s WHERE s.caja_id=c.id AND s.estatus='ABIERTA' ORDER BY s.id DESC LIMIT 1),0), COALESCE((SELECT u.nombre FROM ven_caja_sesiones s JOIN sis_usuarios u ON u.id=s.usuario_apertura_id WHERE s.caja_id=c.id AND s.estatus='ABIERTA' ORDER BY s.id DESC LIMIT 1),''), c.grupo, COALESCE(c.impresora_tickets,''), c.modo_rapido, c.solo_efectivo, COALESCE(c.auto_apertura,false), COALESCE(c.fondo_fijo,0), COALESCE(c.modo_tickets,'SERVIDOR'), COALESCE(c.equipo_turno,'LIBRE'), c.pide_surtidor, c.acepta_precios, c.acepta_compras, c.compra_tipo, c.muestra_existencia, COALESCE(c.modo_compacto,false), COALESCE(c.modo_kiosco,false), COALESCE(c.modo_detalle,false), COALESCE(c.modo_captura,'AMBOS'), COALESCE(c.modo_renglones,'AGRUPADO'), COALESCE((SELECT su.kiosco_pide_precio_costo FROM sis_sucursales su WHERE su.id=c.sucursal_id),false) FROM cat_cajas c LEFT JOIN cat_almacenes a ON a.id=c.almacen_id WHERE c.sucursal_id=@s AND c.activo=true AND c.grupo <> 'TESORERIA' AND (COALESCE(c.modulo,'')='' OR c.modulo = ANY(@mods)) " &
                If(listaGrupos.Count = 0, "", "AND c.grupo = ANY(@g) ") &
                If(usuarioVeSoloSusCajas, "AND " & SqlCajaPermitidaPara("c", "@u") & " ", "") &
                "ORDER BY c.codigo"
            Using cmd As New NpgsqlCommand(SQL, con)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                If usuarioVeSoloSusCajas Then cmd.Parameters.AddWithValue("@u", Sesion.UsuarioActualID)
                ' @mods is always sent, even as an empty array, because the base query references
                ' it unconditionally.
                cmd.Parameters.AddWithValue("@mods", LicenciaPos.ModulosDisponibles(con).ToArray)
                If listaGrupos.Count > 0 Then cmd.Parameters.AddWithValue("@g", listaGrupos.ToArray())
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        ' Fields are read by ordinal, so a column added to the SELECT must keep
                        ' this order; the ticket copy count goes through Convert because the
                        ' COALESCE with COUNT(*) can come back as a bigint.
                        cajas.Add(New CajaPuntoVentaDTO With {
                            .Id = dr.GetInt32(0),
                            .Codigo = dr.GetString(1),
                            .Descripcion = dr.GetString(2),
                            .AlmacenId = If(Not dr.IsDBNull(3), dr.GetInt32(3), CType(Nothing, Integer?)),
                            .AlmacenNombre = dr.GetString(4),
                            .MonedaId = If(Not dr.IsDBNull(5), dr.GetInt32(5), CType(Nothing, Integer?)),
                            .Cobra = dr.GetBoolean(6),
                            .VendeACredito = dr.GetBoolean(7),
                            .UsaBascula = dr.GetBoolean(8),
                            .AceptaDevoluciones = dr.GetBoolean(9),
                            .AceptaCobranzaCxC = dr.GetBoolean(10),
                            .AceptaRemisiones = dr.GetBoolean(11),
                            .ExigeAutorizacionCambioPrecio = dr.GetBoolean(12),
                            .EfectivoPermitido = dr.GetDecimal(13),
                            .CopiasTicket = Convert.ToInt32(dr.GetValue(14)),
                            .SesionAbiertaId = dr.GetInt64(15),
                            .SesionAbiertaUsuario = dr.GetString(16),
                            .Grupo = dr.GetString(17),
                            .ImpresoraTickets = dr.GetString(18),
                            .ModoRapido = dr.GetBoolean(19),
                            .SoloEfectivo = dr.GetBoolean(20),
                            .AutoApertura = dr.GetBoolean(21),
                            .FondoFijo = dr.GetDecimal(22),
                            .ModoTickets = dr.GetString(23),
                            .EquipoTurno = dr.GetString(24),
                            .PideSurtidor = dr.GetBoolean(25),
                            .AceptaPrecios = dr.GetBoolean(26),
                            .AceptaCompras = dr.GetBoolean(27),
                            .CompraTipo = dr.GetString(28),
                            .MuestraExistencia = dr.GetBoolean(29),
                            .ModoCompacto = dr.GetBoolean(30),
                            .ModoKiosco = dr.GetBoolean(31),
                            .ModoDetalle = dr.GetBoolean(32),
                            .ModoCaptura = dr.GetString(33),
                            .ModoRenglones = dr.GetString(34),
                            .KioscoPidePrecioCosto = dr.GetBoolean(35),
                            .TipoDocumentoVenta = ""})
                    End While
                End Using
            End Using
        End Using
        ' Tipo de documento de venta: sólo el bit cobra distingue las cajas, así que se
        ' cachea por bit y no se consulta por caja.
        Dim tipoDoc As New Dictionary(Of Boolean, String)()
        ' With any number of registers this makes at most two calls to TipoDocumentoDeVentaPara,
        ' one for each value of the cobra bit, each on its own connection.
        For Each caja In cajas
            If Not tipoDoc.ContainsKey(caja.Cobra) Then tipoDoc(caja.Cobra) = TipoDocumentoDeVentaPara(caja.Cobra)
            caja.TipoDocumentoVenta = tipoDoc(caja.Cobra)
        Next
        Return cajas
    End Function

 End Module
