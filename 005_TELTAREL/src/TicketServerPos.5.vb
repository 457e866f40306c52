' Builds the printable ticket text for three cash events: a manual cash-register movement, a
' register cash count, and a count of a treasury account or cash box. Each function opens one
' connection, reads a single header row by id (throwing InvalidOperationException when it is
' absent), then runs follow-up queries on that same open connection. It writes a fixed plain-text
' layout into a StringBuilder and, alongside it, fills a case-insensitive dictionary of
' placeholder values. When PlantillaTicketPos.Obtener finds a template for the active company,
' that template is rendered from the dictionary instead of returning the plain text.
Imports Npgsql
Imports System.Text

Partial Public Module TicketServerPos

    ''' <summary>
    ''' Movimiento manual de caja: ingreso, retiro, cancelacion, pagare de
    ''' prestamo o gasto de caja (el egreso que deja un recibo para firmas).
    ''' </summary>
    Public Function ConstruirTextoMovimientoCaja(movimientoId As Long) As String
        ' COALESCE makes every optional text column come back as '' so GetString never meets NULL,
        ' and the register shows '--' when the session has none. Column 10 is a subquery for the
        ' time of the movement this row cancels, and column 12 is a boolean that is true when an
        ' expense concept is set. The inner joins mean a movement missing its session, branch or
        ' user yields no row, which surfaces as the not-found exception.
        Using cn = Conexion.ObtenerConexion(), cm As New NpgsqlCommand("SELECT s.nombre, CASE WHEN c.id IS NULL THEN '--' ELSE CONCAT(c.codigo,' - ',c.descripcion) END, m.naturaleza, m.importe, COALESCE(m.concepto,''), m.fecha, uc.nombre, COALESCE(us.nombre,''),
       m.tipo_movimiento, m.movimiento_cancelado_id, (SELECT o.fecha FROM ven_caja_movimientos o WHERE o.id = m.movimiento_cancelado_id), COALESCE(m.recibe_nombre,''),
       m.concepto_gasto_id IS NOT NULL, COALESCE(cg.nombre,''), COALESCE(fg.nombre,'')
FROM ven_caja_movimientos m
LEFT JOIN cat_conceptos_gasto cg ON cg.id = m.concepto_gasto_id
LEFT JOIN cat_familias_gasto fg ON fg.id = cg.familia_id
INNER JOIN ven_caja_sesiones cs ON cs.id = m.caja_sesion_id
INNER JOIN sis_sucursales s ON s.id = cs.sucursal_id
LEFT JOIN cat_cajas c ON c.id = cs.caja_id
INNER JOIN sis_usuarios uc ON uc.id = m.usuario_id
LEFT JOIN sis_usuarios us ON us.id = m.usuario_autorizo_id
WHERE m.id=@id", cn)
            cn.Open()
            cm.Parameters.AddWithValue("@id", movimientoId)
            Dim sucursal As String, caja As String, naturaleza As String
            Dim importe As Decimal, concepto As String, fecha As DateTime
            Dim cajero As String, supervisor As String
            Dim tipoMovimiento As String = ""
            Dim recibeNombre As String = ""
            ' MODULE_146: gasto de caja.
            Dim esGasto As Boolean = False
            Dim conceptoGasto As String = ""
            Dim familiaGasto As String = ""
            ' Holds movimiento_cancelado_id, the id of the movement that this row cancels. Whether
            ' it has a value separates cancellations from every other kind of movement in the rest
            ' of the method.
            Dim canceladoPorId As Long? = Nothing
            Dim canceladoFecha As DateTime? = Nothing
            Using dr = cm.ExecuteReader()
                ' Only the first row is read; the lookup is by primary id.
                If Not dr.Read Then Throw New InvalidOperationException("Movimiento de caja no encontrado: " & movimientoId)
                sucursal = dr.GetString(0) : caja = dr.GetString(1) : naturaleza = dr.GetString(2)
                importe = dr.GetDecimal(3) : concepto = dr.GetString(4) : fecha = dr.GetDateTime(5)
                cajero = dr.GetString(6) : supervisor = dr.GetString(7) : tipoMovimiento = dr.GetString(8)
                ' Columns 9 and 10 are the only ones the query leaves nullable, so they alone need
                ' IsDBNull checks before reading.
                If Not dr.IsDBNull(9) Then canceladoPorId = dr.GetInt64(9)
                If Not dr.IsDBNull(10) Then canceladoFecha = dr.GetDateTime(10)
                recibeNombre = dr.GetString(11)
                esGasto = dr.GetBoolean(12)
                conceptoGasto = dr.GetString(13)
                familiaGasto = dr.GetString(14)
            End Using

            ' MODULE_100: si el egreso se materializo como prestamo del
            ' empleado, el recibo es el "pagare": cantidades y descuento.
            Dim empleadoPrestamo As String = Nothing
            ' These stay at their defaults when no loan is linked. From here on, empleadoPrestamo
            ' being Nothing is the sole "no loan" flag.
            Dim prestamoPagos As Integer = 0
            Dim prestamoPorPago As Decimal = 0
            Dim prestamoCancelado As Boolean = False
            ' Runs on the same connection after the first reader has been disposed; the connection
            ' must be free of an open reader before this command can read. It takes only the
            ' newest loan tied to the movement. The payment count is the ceiling of total over
            ' per-payment discount: 1000 / 300 = 3.33 gives 4 payments. A discount of zero or less
            ' gives 1 and avoids dividing by zero.
            Using cp As New NpgsqlCommand("SELECT TRIM(e.nombre || ' ' || e.apellido), CASE WHEN p.monto_descuento > 0 THEN CEIL(p.monto_total / p.monto_descuento)::int ELSE 1 END,
       p.monto_descuento, p.estado = 'CANCELADO'
FROM nom_prestamos p INNER JOIN nom_empleados e ON e.id = p.empleado_id
WHERE p.caja_movimiento_id = @id ORDER BY p.id DESC LIMIT 1", cn)
                cp.Parameters.AddWithValue("@id", movimientoId)
                Using dr = cp.ExecuteReader()
                    If dr.Read Then
                        empleadoPrestamo = dr.GetString(0)
                        ' GetInt32 matches the ::int cast applied to CEIL in the query.
                        prestamoPagos = dr.GetInt32(1)
                        prestamoPorPago = dr.GetDecimal(2)
                        prestamoCancelado = dr.GetBoolean(3)
                    End If
                End Using
            End Using

            ' MODULE_146: el egreso es un GASTO cuando lleva concepto de gasto
            ' y no cancela otro movimiento ni va ligado a un prestamo.
            Dim esGastoCaja As Boolean = (esGasto AndAlso naturaleza = "EGRESO" AndAlso Not canceladoPorId.HasValue AndAlso empleadoPrestamo Is Nothing)

            ' The title is chosen in priority order: a cancellation type wins first, then INGRESO,
            ' and an egreso is then a note, an expense or a withdrawal. For example, an EGRESO
            ' with a linked loan prints PAGARE DE PRESTAMO even when it also has an expense
            ' concept.
            Dim titulo As String = If(tipoMovimiento = "CANCELA_RETIRO", "CANCELACION DE RETIRO",
                If(tipoMovimiento = "CANCELA_DEPOSITO", "CANCELACION DE DEPOSITO",
                If(naturaleza = "INGRESO", "DEPOSITO DE CAJA",
                If(empleadoPrestamo Is Nothing, If(esGastoCaja, "GASTO DE CAJA", "RETIRO DE CAJA"), "PAGARE DE PRESTAMO"))))

            ' MODULE_111: el concepto de una cancelacion cita el folio y la
            ' hora del movimiento original.
            If canceladoPorId.HasValue Then
                ' For a movement cancelling #57, which was recorded at 14:05 with concept "error",
                ' the text becomes "Cancela el movimiento #57 de las 14:05." followed by a new
                ' line and "error". Without the original time, the time part is dropped.
                concepto = "Cancela el movimiento #" & canceladoPorId.Value &
                    If(canceladoFecha.HasValue, " de las " & canceladoFecha.Value.ToString("HH:mm"), "") & "." &
                    If(concepto <> "", Environment.NewLine & concepto, "")
            End If

            ' sb is the plain-text fallback. The detail and signature sections are built in their
            ' own builders, so the same content can be appended to sb and also copied into the
            ' template values.
            Dim sb As New StringBuilder()
            sb.AppendLine(sucursal.ToUpperInvariant())
            sb.AppendLine(Separador("="c))
            sb.AppendLine(titulo)
            sb.AppendLine(Separador("="c))
            sb.AppendLine("Caja: " & caja)
            sb.AppendLine("Fecha: " & fecha.ToString("dd/MM/yyyy HH:mm"))
            sb.AppendLine(Separador("-"c))
            ' N2 uses the current culture and gives grouping and two decimals; with a
            ' comma-grouping culture, 1234.5 prints as 1,234.50.
            sb.AppendLine(ColumnaDobleAlineada("Importe:", importe.ToString("N2")))
            ' MODULE_150: valores para la plantilla de ticket.
            Dim valoresPos As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            ' Keys are looked up case-insensitively because the dictionary uses OrdinalIgnoreCase.
            valoresPos("sucursal") = sucursal.ToUpperInvariant()
            valoresPos("titulo") = titulo
            valoresPos("caja") = caja
            valoresPos("fecha") = fecha.ToString("dd/MM/yyyy HH:mm")
            ' The importe value is the whole aligned label line. The loan branch below adds
            ' importe_numero for the bare number.
            valoresPos("importe") = ColumnaDobleAlineada("Importe:", importe.ToString("N2"))
            valoresPos("cajero") = cajero
            Dim sbDetallePos As New StringBuilder()
            Dim sbFirmasPos As New StringBuilder()
            ' MODULE_146: el gasto lleva el recibo completo (concepto,
            ' beneficiario y firmas del gasto).
            If esGastoCaja Then
                ' The expense receipt takes its header from EncabezadoGasto, given the table name
                ' and the movement id, and takes its signatures from FirmasGasto. The generic
                ' concept, loan and signature code further down is never reached for expenses,
                ' because this branch always returns.
                EncabezadoGasto(sbDetallePos, cn, "ven_caja_movimientos", movimientoId, conceptoGasto.ToUpperInvariant(), CorteDetallePos.NotaGasto(conceptoGasto, concepto), familiaGasto)
                FirmasGasto(sbFirmasPos, cajero, recibeNombre)
                ' A supervisor line is added only when someone other than the cashier authorized,
                ' compared case-insensitively. This keeps a cashier who authorized their own
                ' expense from signing twice.
                If supervisor <> "" AndAlso Not String.Equals(supervisor, cajero, StringComparison.OrdinalIgnoreCase) Then
                    sbFirmasPos.AppendLine("")
                    sbFirmasPos.AppendLine("")
                    sbFirmasPos.AppendLine("_______________________________")
                    sbFirmasPos.AppendLine("Firma del supervisor")
                    sbFirmasPos.AppendLine(supervisor)
                End If
                ' Trailing CR/LF is stripped so the template, not the builder, controls the
                ' spacing after each placeholder.
                valoresPos("detalle") = sbDetallePos.ToString().TrimEnd(ChrW(13), ChrW(10))
                valoresPos("firmas") = sbFirmasPos.ToString().TrimEnd(ChrW(13), ChrW(10))
                sb.Append(sbDetallePos.ToString())
                sb.AppendLine(Separador("-"c))
                sb.Append(sbFirmasPos.ToString())
                ' The GASTO_CAJA template for the active company takes precedence; without one,
                ' the plain text built above is returned.
                Dim plantillaGasto = PlantillaTicketPos.Obtener("GASTO_CAJA", Sesion.EmpresaActivaId)
                If plantillaGasto IsNot Nothing Then Return PlantillaTicketPos.Render(plantillaGasto, valoresPos, Nothing)
                Return sb.ToString()
            End If

            ' concepto, destino del dinero y detalle del descuento en las cajas.
            If concepto <> "" Then
                ' Holds the concept, which for a cancellation was already rewritten above to cite
                ' the original movement.
                sbDetallePos.AppendLine("Concepto:")
                sbDetallePos.AppendLine(concepto)
            End If
            ' A cancellation also reports where the money of the original movement ended up,
            ' looked up by that movement's id.
            If canceladoPorId.HasValue Then
                AgregarDondeQuedoElDinero(sbDetallePos, TesoreriaPos.DondeQuedoElDineroMovimientoCaja(canceladoPorId.Value))
            End If
            ' The loan detail appears only for the movement that created the loan, never for a
            ' cancellation that points at it.
            If empleadoPrestamo IsNot Nothing AndAlso Not canceladoPorId.HasValue Then
                sbDetallePos.AppendLine(Separador("-"c))
                sbDetallePos.AppendLine("Empleado: " & empleadoPrestamo)
                sbDetallePos.AppendLine("Se descuenta en nomina en " & prestamoPagos & " pago(s)")
                sbDetallePos.AppendLine(ColumnaDobleAlineada("de:", prestamoPorPago.ToString("N2")))
                ' The note is still printed for a cancelled loan, and this flag marks it as such.
                If prestamoCancelado Then sbDetallePos.AppendLine("*** PRESTAMO CANCELADO ***")
            End If
            sb.Append(sbDetallePos.ToString())
            sb.AppendLine(Separador("-"c))
            ' MODULE_125: el pagare es promesa firmada: firman el empleado
            ' (acepta el descuento) y el cajero; no la "Autorizacion".
            If empleadoPrestamo IsNot Nothing AndAlso Not canceladoPorId.HasValue Then
                ' The employee signs to accept the payroll deduction. The note carries no separate
                ' authorization line.
                sbFirmasPos.AppendLine("")
                sbFirmasPos.AppendLine("")
                sbFirmasPos.AppendLine("_______________________________")
                sbFirmasPos.AppendLine("Firma del empleado (acepta descuento)")
                sbFirmasPos.AppendLine(empleadoPrestamo)
            End If
            ' MODULE_140: egreso manual -> recibio (firma + nombre), cajero y
            ' autorizacion del supervisor. Un ingreso no tiene firmas.
            Dim egreso As Boolean = (naturaleza = "EGRESO" AndAlso Not canceladoPorId.HasValue AndAlso empleadoPrestamo Is Nothing)
            ' Because expenses returned earlier, egreso here means a plain withdrawal: it excludes
            ' cancellations and loan notes. It decides both the recipient line and the cashier's
            ' caption.
            If egreso Then
                sbFirmasPos.AppendLine("")
                sbFirmasPos.AppendLine("")
                sbFirmasPos.AppendLine("_______________________________")
                sbFirmasPos.AppendLine("Recibio")
                ' When no recipient name was recorded, a blank line is printed so the name can be
                ' written by hand.
                sbFirmasPos.AppendLine(If(recibeNombre = "", "Nombre: ______________________", recibeNombre))
            End If
            sbFirmasPos.AppendLine("")
            sbFirmasPos.AppendLine("")
            sbFirmasPos.AppendLine("_______________________________")
            ' The cashier always signs, but the caption depends on whether this is a withdrawal.
            sbFirmasPos.AppendLine(If(egreso, "Autorizo (cajero)", "Firma del cajero"))
            sbFirmasPos.AppendLine(cajero)
            ' Deposits, cancellations and notes always get a supervisor line, printing "--" when
            ' nobody authorized. Withdrawals get one only when a supervisor was recorded, so an
            ' unauthorized withdrawal prints no empty supervisor slot.
            If Not egreso OrElse supervisor <> "" Then
                sbFirmasPos.AppendLine("")
                sbFirmasPos.AppendLine("")
                sbFirmasPos.AppendLine("_______________________________")
                sbFirmasPos.AppendLine("Firma del supervisor")
                sbFirmasPos.AppendLine(If(supervisor = "", "--", supervisor))
            End If
            sb.Append(sbFirmasPos.ToString())
            ' MODULE_150: valores para la plantilla de ticket.
            valoresPos("detalle") = sbDetallePos.ToString().TrimEnd(ChrW(13), ChrW(10))
            valoresPos("firmas") = sbFirmasPos.ToString().TrimEnd(ChrW(13), ChrW(10))
            ' The extra keys exist only for a loan note. The PAGARE_PRESTAMO template is tried
            ' first; if it is missing, control falls through to MOVIMIENTO_CAJA and then to the
            ' plain text.
            If empleadoPrestamo IsNot Nothing AndAlso Not canceladoPorId.HasValue Then
                ' MODULE_149: el pagare libera el folio del movimiento para
                ' que tesoreria lo cite en el egreso que entrega el dinero.
                valoresPos("folio") = movimientoId.ToString()
                valoresPos("empleado") = empleadoPrestamo
                valoresPos("importe_numero") = importe.ToString("N2")
                valoresPos("pagos") = prestamoPagos.ToString()
                valoresPos("por_pago") = prestamoPorPago.ToString("N2")
                ' For branch CENTRO, importe 1000 and 4 payments of 250, this reads "Debo y pagare
                ' a CENTRO la cantidad de $1,000.00, ... en 4 pago(s) de $250.00.", wrapped by
                ' AjustarAlAncho with trailing blanks trimmed. Here the branch name keeps its
                ' stored case, whereas the header uppercases it.
                valoresPos("promesa") = AjustarAlAncho("Debo y pagare a " & sucursal & " la cantidad de $" & importe.ToString("N2") &
                    ", que recibi hoy en efectivo, y autorizo que se descuente de mi nomina en " &
                    prestamoPagos & " pago(s) de $" & prestamoPorPago.ToString("N2") & ".").TrimEnd()
                valoresPos("estatus") = If(prestamoCancelado, "*** PRESTAMO CANCELADO ***", "")
                Dim plantillaPagare = PlantillaTicketPos.Obtener("PAGARE_PRESTAMO", Sesion.EmpresaActivaId)
                If plantillaPagare IsNot Nothing Then Return PlantillaTicketPos.Render(plantillaPagare, valoresPos, Nothing)
            End If
            ' This is the generic template, used for deposits, withdrawals, cancellations and loan
            ' notes that have no note template.
            Dim plantillaMov = PlantillaTicketPos.Obtener("MOVIMIENTO_CAJA", Sesion.EmpresaActivaId)
            If plantillaMov IsNot Nothing Then Return PlantillaTicketPos.Render(plantillaMov, valoresPos, Nothing)
            Return sb.ToString()
        End Using
    End Function

    ''' <summary>Arqueo de caja: registra el efectivo contado vs el esperado.
    ''' No cierra el turno.</summary>
    Public Function ConstruirTextoArqueoCaja(arqueoId As Long) As String
        ' u is the user who registered the count, and ut is the user who opened the register
        ' session, shown as the shift's cashier. The witness name and the observations are
        ' coalesced to '', and a session without a register prints '--'.
        Using cn = Conexion.ObtenerConexion(), cm As New NpgsqlCommand("SELECT s.nombre, CASE WHEN c.id IS NULL THEN '--' ELSE CONCAT(c.codigo,' - ',c.descripcion) END, u.nombre, COALESCE(ua.nombre,''),
ut.nombre, a.fecha, a.efectivo_esperado, a.efectivo_contado, a.diferencia, COALESCE(a.observaciones,'')
FROM ven_caja_arqueos a
INNER JOIN sis_sucursales s ON s.id = a.sucursal_id
LEFT JOIN cat_cajas c ON c.id = a.caja_id
INNER JOIN sis_usuarios u ON u.id = a.usuario_id
LEFT JOIN sis_usuarios ua ON ua.id = a.usuario_autorizo_id
INNER JOIN ven_caja_sesiones cs ON cs.id = a.caja_sesion_id
INNER JOIN sis_usuarios ut ON ut.id = cs.usuario_apertura_id
WHERE a.id=@id", cn)
            cn.Open()
            cm.Parameters.AddWithValue("@id", arqueoId)
            Dim sucursal As String, caja As String, cajero As String
            Dim supervisor As String, cajeroTurno As String, obs As String
            Dim fecha As DateTime
            Dim esperado As Decimal, contado As Decimal, diferencia As Decimal
            Using dr = cm.ExecuteReader()
                ' Only the first row of the id lookup is read.
                If Not dr.Read Then Throw New InvalidOperationException("Arqueo de caja no encontrado: " & arqueoId)
                sucursal = dr.GetString(0) : caja = dr.GetString(1) : cajero = dr.GetString(2)
                supervisor = dr.GetString(3) : cajeroTurno = dr.GetString(4) : fecha = dr.GetDateTime(5)
                esperado = dr.GetDecimal(6) : contado = dr.GetDecimal(7) : diferencia = dr.GetDecimal(8)
                obs = dr.GetString(9)
            End Using

            Dim sb As New StringBuilder()
            sb.AppendLine(sucursal.ToUpperInvariant())
            sb.AppendLine(Separador("="c))
            sb.AppendLine("ARQUEO DE CAJA")
            sb.AppendLine(Separador("="c))
            ' MODULE_160: valores para la plantilla de ticket.
            Dim valoresPos As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            ' The section named "desglose" maps to a list of per-row dictionaries. The list is
            ' stored here before the loop fills it, so rows added later are seen through this same
            ' reference at render time.
            Dim desgloPos As New Dictionary(Of String, List(Of Dictionary(Of String, String)))(StringComparer.OrdinalIgnoreCase)
            Dim lineasDesgloPos As New List(Of Dictionary(Of String, String))()
            desgloPos("desglose") = lineasDesgloPos
            valoresPos("sucursal") = sucursal.ToUpperInvariant()
            ' In the template values, cajero is the shift's cashier, while conto is the user who
            ' did the count.
            valoresPos("folio") = arqueoId.ToString()
            valoresPos("caja") = caja
            valoresPos("cajero") = cajeroTurno
            valoresPos("fecha") = fecha.ToString("dd/MM/yyyy HH:mm")
            valoresPos("esperado") = esperado.ToString("N2")
            valoresPos("contado") = contado.ToString("N2")
            valoresPos("diferencia") = diferencia.ToString("N2")
            valoresPos("conto") = cajero
            valoresPos("atestiguo") = If(supervisor = "", "--", supervisor)
            valoresPos("observaciones") = If(obs <> "", "Observaciones: " & obs, "")
            valoresPos("obs_raya") = If(obs <> "", Separador("-"c), "")
            ' MODULE_170: las vars de desglose quedan vacias si no hay
            ' denominaciones.
            valoresPos("desglose_raya") = ""
            ' The heading values stay empty unless at least one denomination row exists; the first
            ' row overwrites them.
            valoresPos("desglose_titulo") = ""
            sb.AppendLine("Folio: " & arqueoId)
            sb.AppendLine("Caja: " & caja)
            sb.AppendLine("Cajero del turno: " & cajeroTurno)
            sb.AppendLine("Fecha: " & fecha.ToString("dd/MM/yyyy HH:mm"))
            sb.AppendLine(Separador("-"c))
            sb.AppendLine(ColumnaDobleAlineada("Efectivo esperado:", esperado.ToString("N2")))
            sb.AppendLine(ColumnaDobleAlineada("Efectivo contado:", contado.ToString("N2")))
            sb.AppendLine(ColumnaDobleAlineada("Diferencia:", diferencia.ToString("N2")))
            Dim hayDenominaciones As Boolean = False
            ' Rows sort by type descending, then largest denomination first, so with types BILLETE
            ' and MONEDA the coin rows come before the bill rows.
            Using ca As New NpgsqlCommand("SELECT tipo, denominacion, cantidad, subtotal FROM ven_caja_arqueos_denominaciones WHERE caja_arqueo_id=@id ORDER BY tipo DESC, denominacion DESC", cn)
                ca.Parameters.AddWithValue("@id", arqueoId)
                Using dr = ca.ExecuteReader()
                    While dr.Read()
                        ' The flag writes the heading only once, on the first row. With no rows,
                        ' the plain text has no breakdown section at all.
                        If Not hayDenominaciones Then
                            sb.AppendLine(Separador("-"c))
                            sb.AppendLine("Desglose de efectivo:")
                            hayDenominaciones = True
                            valoresPos("desglose_raya") = Separador("-"c)
                            valoresPos("desglose_titulo") = "Desglose de efectivo:"
                        End If
                        ' A row of BILLETE, 500 and 3 becomes "Billete $500.00 x 3". Any type
                        ' other than BILLETE is labelled Moneda. The subtotal comes from its own
                        ' column rather than being recomputed.
                        Dim etiqueta As String = (If(dr.GetString(0) = "BILLETE", "Billete", "Moneda") & " $" & dr.GetDecimal(1).ToString("0.00") & " x " & dr.GetInt32(2).ToString())
                        sb.AppendLine(ColumnaDobleAlineada(etiqueta, dr.GetDecimal(3).ToString("N2")))
                        ' MODULE_170: una linea del bucle de denominaciones.
                        lineasDesgloPos.Add(New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {{"etiqueta", etiqueta}, {"subtotal", dr.GetDecimal(3).ToString("N2")}})
                    End While
                End Using
            End Using
            If obs <> "" Then
                sb.AppendLine(Separador("-"c))
                sb.AppendLine("Observaciones: " & obs)
            End If
            sb.AppendLine(Separador("-"c))
            ' The ticket states that a count is only a record and leaves the shift open.
            sb.AppendLine("El arqueo NO cierra el turno: la caja sigue abierta.")
            sb.AppendLine("")
            sb.AppendLine("")
            ' The ticket has three signatures: the counter, the witness ("--" when none was
            ' recorded) and the shift's cashier.
            sb.AppendLine("_______________________________")
            sb.AppendLine("Conto")
            sb.AppendLine(cajero)
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("_______________________________")
            sb.AppendLine("Atestiguo")
            sb.AppendLine(If(supervisor = "", "--", supervisor))
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("_______________________________")
            sb.AppendLine("Cajero del turno")
            sb.AppendLine(cajeroTurno)
            ' The ARQUEO_CAJA template receives both the scalar values and the breakdown rows.
            Dim plantillaTicketArq = PlantillaTicketPos.Obtener("ARQUEO_CAJA", Sesion.EmpresaActivaId)
            If plantillaTicketArq IsNot Nothing Then Return PlantillaTicketPos.Render(plantillaTicketArq, valoresPos, desgloPos)
            Return sb.ToString()
        End Using
    End Function

    ''' <summary>Arqueo de un repositorio financiero (caja o banco).</summary>
    Public Function ConstruirTextoArqueoTesoreria(arqueoId As Long) As String
        ' The branch is optional and shows '--' when missing. The repository type decides the
        ' wording of the title and of the counted-amount label.
        Using cn = Conexion.ObtenerConexion(), cm As New NpgsqlCommand("SELECT CONCAT(r.codigo,' - ',r.nombre), r.tipo, COALESCE(s.nombre,'--'), u.nombre, COALESCE(ua.nombre,''),
a.fecha, a.saldo_sistema, a.saldo_contado, a.diferencia, COALESCE(a.observaciones,'')
FROM tes_arqueos a
INNER JOIN tes_repositorios_financieros r ON r.id = a.repositorio_id
LEFT JOIN sis_sucursales s ON s.id = a.sucursal_id
INNER JOIN sis_usuarios u ON u.id = a.usuario_id
LEFT JOIN sis_usuarios ua ON ua.id = a.usuario_autorizo_id
WHERE a.id=@id", cn)
            cn.Open()
            cm.Parameters.AddWithValue("@id", arqueoId)
            Dim cuenta As String, tipoRepo As String, sucursal As String
            Dim conto As String, supervisor As String, obs As String
            Dim fecha As DateTime
            Dim sistema As Decimal, contado As Decimal, diferencia As Decimal
            Using dr = cm.ExecuteReader()
                ' Only the first row of the id lookup is read.
                If Not dr.Read Then Throw New InvalidOperationException("Arqueo de tesoreria no encontrado: " & arqueoId)
                cuenta = dr.GetString(0) : tipoRepo = dr.GetString(1) : sucursal = dr.GetString(2)
                conto = dr.GetString(3) : supervisor = dr.GetString(4) : fecha = dr.GetDateTime(5)
                sistema = dr.GetDecimal(6) : contado = dr.GetDecimal(7) : diferencia = dr.GetDecimal(8)
                obs = dr.GetString(9)
            End Using

            Dim sb As New StringBuilder()
            sb.AppendLine(sucursal.ToUpperInvariant())
            sb.AppendLine(Separador("="c))
            ' Only BANCO counts as a bank account; any other type is titled as cash.
            sb.AppendLine("ARQUEO DE " & If(tipoRepo = "BANCO", "CUENTA BANCARIA", "EFECTIVO"))
            sb.AppendLine(Separador("="c))
            sb.AppendLine("Folio: " & arqueoId)
            sb.AppendLine("Cuenta: " & cuenta)
            sb.AppendLine("Fecha: " & fecha.ToString("dd/MM/yyyy HH:mm"))
            sb.AppendLine(Separador("-"c))
            sb.AppendLine(ColumnaDobleAlineada("Saldo del sistema:", sistema.ToString("N2")))
            ' For a bank, the compared figure is the statement balance rather than counted cash.
            sb.AppendLine(ColumnaDobleAlineada(If(tipoRepo = "BANCO", "Segun estado de cuenta:", "Efectivo contado:"), contado.ToString("N2")))
            sb.AppendLine(ColumnaDobleAlineada("Diferencia:", diferencia.ToString("N2")))
            ' Unlike the register count, these values have no cajero key, and only two people
            ' sign.
            Dim valoresPos As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim desgloPos As New Dictionary(Of String, List(Of Dictionary(Of String, String)))(StringComparer.OrdinalIgnoreCase)
            Dim lineasDesgloPos As New List(Of Dictionary(Of String, String))()
            desgloPos("desglose") = lineasDesgloPos
            valoresPos("sucursal") = sucursal.ToUpperInvariant()
            valoresPos("titulo") = "ARQUEO DE " & If(tipoRepo = "BANCO", "CUENTA BANCARIA", "EFECTIVO")
            valoresPos("folio") = arqueoId.ToString()
            valoresPos("cuenta") = cuenta
            valoresPos("fecha") = fecha.ToString("dd/MM/yyyy HH:mm")
            valoresPos("sistema") = sistema.ToString("N2")
            valoresPos("rotulo_contado") = If(tipoRepo = "BANCO", "Segun estado de cuenta:", "Efectivo contado:")
            valoresPos("contado") = contado.ToString("N2")
            valoresPos("diferencia") = diferencia.ToString("N2")
            valoresPos("conto") = conto
            valoresPos("atestiguo") = If(supervisor = "", "--", supervisor)
            valoresPos("desglose_raya") = ""
            valoresPos("desglose_titulo") = ""
            valoresPos("obs_raya") = If(obs <> "", Separador("-"c), "")
            valoresPos("observaciones") = If(obs <> "", "Observaciones: " & obs, "")

            Dim hayDenominaciones As Boolean = False
            ' This is the same breakdown logic as the register count, but reads the treasury
            ' denomination table keyed by the treasury count id.
            Using ca As New NpgsqlCommand("SELECT tipo, denominacion, cantidad, subtotal FROM tes_arqueos_denominaciones WHERE tes_arqueo_id=@id ORDER BY tipo DESC, denominacion DESC", cn)
                ca.Parameters.AddWithValue("@id", arqueoId)
                Using dr = ca.ExecuteReader()
                    While dr.Read()
                        If Not hayDenominaciones Then
                            sb.AppendLine(Separador("-"c))
                            sb.AppendLine("Desglose de efectivo:")
                            hayDenominaciones = True
                            valoresPos("desglose_raya") = Separador("-"c)
                            valoresPos("desglose_titulo") = "Desglose de efectivo:"
                        End If
                        Dim etiqueta As String = (If(dr.GetString(0) = "BILLETE", "Billete", "Moneda") & " $" & dr.GetDecimal(1).ToString("0.00") & " x " & dr.GetInt32(2).ToString())
                        sb.AppendLine(ColumnaDobleAlineada(etiqueta, dr.GetDecimal(3).ToString("N2")))
                        ' MODULE_170: una linea del bucle de denominaciones.
                        lineasDesgloPos.Add(New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {{"etiqueta", etiqueta}, {"subtotal", dr.GetDecimal(3).ToString("N2")}})
                    End While
                End Using
            End Using
            If obs <> "" Then
                sb.AppendLine(Separador("-"c))
                sb.AppendLine("Observaciones: " & obs)
            End If
            sb.AppendLine(Separador("-"c))
            ' The ticket notes that a count changes no balance, and any correction is recorded
            ' separately.
            sb.AppendLine("El arqueo no mueve el saldo. Corregirlo es un")
            sb.AppendLine("movimiento de tesoreria aparte.")
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("_______________________________")
            sb.AppendLine("Conto")
            sb.AppendLine(conto)
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("_______________________________")
            sb.AppendLine("Atestiguo")
            sb.AppendLine(If(supervisor = "", "--", supervisor))
            ' The ARQUEO_TESORERIA template takes precedence over the plain text and also receives
            ' the breakdown rows.
            Dim plantillaTicketTes = PlantillaTicketPos.Obtener("ARQUEO_TESORERIA", Sesion.EmpresaActivaId)
            If plantillaTicketTes IsNot Nothing Then Return PlantillaTicketPos.Render(plantillaTicketTes, valoresPos, desgloPos)
            Return sb.ToString()
        End Using
    End Function


End Module
