' Builds the monospaced cash-register closing ticket for one cash session by reading several
' tables over a single database connection and appending each section to one StringBuilder. It
' first reads the session header, then the cash movements, employee loans, cancelled movements,
' shift documents, offline sales, customer returns, payment methods, cash breakdown, shortfall,
' notes and supervisor authorizations, in that order. While appending, it records the text offset
' where each section starts. If the company has a designed "CORTE_CAJA" template, those offsets
' split the text into named blocks for the template. Otherwise the whole text is fitted to the
' ticket width.
Option Strict On
Option Explicit On
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports System.Text
Imports Npgsql

Partial Public Module TicketServerPos

#Region "Construccion de tickets (texto, SSOT)"

    '==============================================================
    ' CONSTRUCCION DEL TEXTO DEL CORTE (monoespaciado).
    ' Devuelve el texto final, ajustado al ancho del ticket o armado
    ' con la plantilla diseñada si existe.
    '
    ' Incluye: movimientos de efectivo, prestamos a empleados, gastos,
    ' movimientos cancelados, documentos del turno, devoluciones,
    ' formas de pago, desglose del efectivo que se entrega, faltante
    ' y pagare, y autorizaciones de supervisor.
    '==============================================================
    Public Function ConstruirTextoCorte(cajaSesionId As Long) As String
        ' The object from AlcanceAncho, built from this session's width, stays alive until the
        ' ticket is finished. Every helper that formats to AnchoTicket runs before it is disposed,
        ' including Separador, ColumnaDobleAlineada, the label-length checks and AjustarAlAncho.
        Using AlcanceAncho(AnchoDeCajaSesion(cajaSesionId))
        ' Every query below shares this one connection. Each data reader is disposed before the
        ' next command runs on it.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim sb As New StringBuilder()

            '---- Datos del corte ----------------------------------
            Dim sucursal As String
            Dim caja As String
            Dim cajero As String
            Dim entrego As String
            Dim abrio As DateTime
            Dim cerro As DateTime?
            Dim fondo As Decimal
            Dim esperado As Decimal
            Dim contado As Decimal
            Dim diferencia As Decimal
            Dim observaciones As String
            ' Set from cierre_automatico. It prints a warning because the recorded difference is
            ' then the system's expectation, not a count.
            Dim cerradoSoloSistema As Boolean = False
            Dim aperturaAutomatica As Boolean = False
            '---- Arqueo: efectivo contado a mano por un auditor, su diferencia,
            '     quien lo conto y cuando.
            Dim contadoManual As Decimal? = Nothing
            Dim diferenciaAuditada As Decimal = 0
            Dim auditadoPor As String = ""
            Dim fechaAuditoria As DateTime? = Nothing

            '---- Usuario y numero de empleado de quien abrio ------------
            Dim cajaUsuario As String = ""
            Dim cajaEmpleado As String = ""
            ' The reader below reads columns by position, so adding or reordering a column in this
            ' SELECT means renumbering every Get call. The caja column falls back to "--" when the
            ' session has no cash box row, and the closer's name falls back to an empty string.
            Using cmd As New NpgsqlCommand(
                "SELECT s.nombre, CASE WHEN c.id IS NULL THEN '--' ELSE CONCAT(c.codigo,' - ',c.descripcion) END, ua.nombre, COALESCE(uc.nombre,''), cs.fecha_apertura, cs.fecha_cierre, " &
                "cs.fondo_inicial, COALESCE(cs.efectivo_esperado,0), COALESCE(cs.efectivo_contado,0), COALESCE(cs.diferencia,0), COALESCE(cs.observaciones_cierre,''), " &
                "COALESCE(cs.cierre_automatico,false), COALESCE(cs.apertura_automatica,false), " &
                "cs.efectivo_auditado, COALESCE(cs.diferencia_auditada,0), COALESCE(uaud.nombre,''), cs.fecha_auditoria, ua.usuario::text, COALESCE(e.numero_empleado::text,'')" & vbCrLf &
                "FROM ven_caja_sesiones cs" & vbCrLf &
                "INNER JOIN sis_sucursales s ON s.id = cs.sucursal_id" & vbCrLf &
                "INNER JOIN sis_usuarios ua ON ua.id = cs.usuario_apertura_id" & vbCrLf &
                "LEFT JOIN nom_empleados e ON e.id = ua.empleado_id" & vbCrLf &
                "LEFT JOIN sis_usuarios uc ON uc.id = cs.usuario_cierre_id LEFT JOIN sis_usuarios uaud ON uaud.id = cs.auditado_por_usuario_id" & vbCrLf &
                "LEFT JOIN cat_cajas c ON c.id = cs.caja_id" & vbCrLf &
                "WHERE cs.id=@id", cn)
                cmd.Parameters.AddWithValue("@id", cajaSesionId)
                Using r As NpgsqlDataReader = cmd.ExecuteReader()
                    ' An unknown session id stops the build here, before any text is produced.
                    If Not r.Read() Then Throw New InvalidOperationException("Sesion de caja no encontrada: " & cajaSesionId)
                    sucursal = r.GetString(0)
                    caja = r.GetString(1)
                    cajero = r.GetString(2)
                    entrego = r.GetString(3)
                    abrio = r.GetDateTime(4)
                    ' A session that is still open has no closing date, so cerro stays Nothing and
                    ' prints as "--".
                    cerro = If(Not r.IsDBNull(5), CType(r.GetDateTime(5), DateTime?), Nothing)
                    fondo = r.GetDecimal(6)
                    esperado = r.GetDecimal(7)
                    contado = r.GetDecimal(8)
                    diferencia = r.GetDecimal(9)
                    observaciones = r.GetString(10)
                    cerradoSoloSistema = r.GetBoolean(11)
                    aperturaAutomatica = r.GetBoolean(12)
                    ' efectivo_auditado is the only header column read as nullable here. Whether
                    ' it has a value decides both the audit block and which difference feeds the
                    ' shortfall.
                    If Not r.IsDBNull(13) Then contadoManual = r.GetDecimal(13)
                    diferenciaAuditada = r.GetDecimal(14)
                    auditadoPor = r.GetString(15)
                    If Not r.IsDBNull(16) Then fechaAuditoria = r.GetDateTime(16)
                    cajaUsuario = r.GetString(17)
                    cajaEmpleado = r.GetString(18)
                End Using
            End Using

            ' Item1 is used below as the allowed-shortfall amount given to LlevaPagare. Item2
            ' holds the section keys this configuration hides.
            Dim cfgCorte = CorteTicketConfigPos.DeSesion(cn, cajaSesionId)
            ' Returns True when the section key is not in the hidden list. For example,
            ' Que("DESGLOSE") is False when Item2 contains "DESGLOSE", so that section is not
            ' printed.
            Dim Que = New Func(Of String, Boolean)(Function(s) Not cfgCorte.Item2.Contains(s))

            '---- Donde empieza cada seccion del texto, para armar los
            '     bloques de la plantilla diseñada.
            Dim sec As New List(Of (Clave As String, Linea As Integer))

            '---- Encabezado ---------------------------------------
            sb.AppendLine(sucursal.ToUpperInvariant())
            sb.AppendLine(Separador("="c))
            sb.AppendLine("CORTE DE CAJA #" & cajaSesionId)
            sb.AppendLine(Separador("="c))
            sb.AppendLine("Caja: " & caja)
            sb.AppendLine("CAJERO: " & cajero.ToUpperInvariant())
            ' The employee number is appended only when the join found one. Without it, only the
            ' user name is printed.
            sb.AppendLine("Usuario: " & cajaUsuario & If(String.IsNullOrWhiteSpace(cajaEmpleado), "", "   No. empleado: " & cajaEmpleado))
            sb.AppendLine("Abrio: " & abrio.ToString("dd/MM/yyyy HH:mm"))
            ' " por <name>" is added only when someone other than the cashier closed the session.
            ' If the closer is blank or equals the cashier, nothing is added.
            sb.AppendLine("Cerro: " & If(cerro.HasValue, cerro.Value.ToString("dd/MM/yyyy HH:mm"), "--") &
                          If(String.IsNullOrWhiteSpace(entrego) OrElse entrego = cajero, "", " por " & entrego))
            sb.AppendLine(Separador("-"c))
            sb.AppendLine(ColumnaDobleAlineada("Fondo inicial:", fondo.ToString("N2")))
            sb.AppendLine(ColumnaDobleAlineada("Efectivo esperado:", esperado.ToString("N2")))
            sb.AppendLine(ColumnaDobleAlineada("Efectivo contado:", contado.ToString("N2")))
            sb.AppendLine(ColumnaDobleAlineada("Diferencia:", diferencia.ToString("N2")))

            ' sec stores character offsets into sb, not line numbers. Each entry marks where a
            ' block begins, and the next entry marks where it ends. The header lines before this
            ' point belong to no block; the template gets them as separate variables instead.
            sec.Add(("estado", sb.Length))

            ' The zero difference of a system-only close is explained in words, so the reader does
            ' not take it as a balanced drawer.
            If cerradoSoloSistema Then
                sb.AppendLine(Separador("-"c))
                sb.AppendLine("** CERRADO SOLO POR EL SISTEMA **")
                sb.AppendLine("NADIE CONTO EL EFECTIVO.")
                sb.AppendLine("La diferencia en 0.00 no es un cuadre:")
                sb.AppendLine("es lo que el sistema esperaba tener.")
                sb.AppendLine("Cuenta el cajon y registra el arqueo.")
            End If

            '---- Apertura automatica y arqueo ----------------------
            '     Si hubo arqueo, se muestra quien conto, el efectivo contado
            '     y la diferencia real.
            If aperturaAutomatica Then sb.AppendLine("(Turno abierto solo por el sistema.)")

            ' A manual count adds a second, audited difference. Below zero prints FALTANTE and
            ' above zero prints SOBRANTE; exactly zero prints neither.
            If contadoManual.HasValue Then
                sb.AppendLine(Separador("-"c))
                sb.AppendLine("CONTADO POR " & auditadoPor.ToUpperInvariant())
                If fechaAuditoria.HasValue Then sb.AppendLine("el " & fechaAuditoria.Value.ToString("dd/MM/yyyy HH:mm"))
                sb.AppendLine(ColumnaDobleAlineada("Efectivo contado:", contadoManual.Value.ToString("N2")))
                sb.AppendLine(ColumnaDobleAlineada("Diferencia real:", diferenciaAuditada.ToString("N2")))
                If diferenciaAuditada < 0 Then sb.AppendLine("** FALTANTE **")
                If diferenciaAuditada > 0 Then sb.AppendLine("** SOBRANTE **")
            End If

            '---- Movimientos de caja (ingresos y retiros) ------------
            sec.Add(("movimientos", sb.Length))
            ' The offset for this block is recorded even when the section is hidden. The block
            ' then comes out empty because no text is appended.
            If Que("MOVIMIENTOS") Then
                sb.AppendLine(Separador("-"c))
                sb.AppendLine("Movimientos de efectivo:")
                '---- Los retiros se separan por categoria (prestamo a empleado,
                '     gasto de caja u otro tipo de movimiento), cada uno con su
                '     detalle y, para los gastos, una nota debajo.
                Dim movs As New List(Of (Categoria As String, Fecha As DateTime, Importe As Decimal, Detalle As String, Nota As String))
                ' A RETIRO becomes PRESTAMO_EMPLEADO when a loan points to it, GASTO_CAJA when it
                ' has an expense concept, and keeps its own type otherwise. Amounts are signed:
                ' INGRESO stays positive and everything else is negated. The initial float,
                ' cancelled rows and rows that cancel another movement are left out. Ordering by
                ' category keeps each group's rows together and in date order.
                Using cmd As New NpgsqlCommand(
                    "SELECT CASE WHEN m.tipo_movimiento='RETIRO' AND EXISTS (SELECT 1 FROM nom_prestamos p WHERE p.caja_movimiento_id = m.id) THEN 'PRESTAMO_EMPLEADO' " &
                    "WHEN m.tipo_movimiento='RETIRO' AND m.concepto_gasto_id IS NOT NULL THEN 'GASTO_CAJA' ELSE m.tipo_movimiento END categoria, m.fecha, " &
                    "CASE WHEN m.naturaleza='INGRESO' THEN m.importe ELSE -m.importe END, COALESCE(m.concepto,''), " &
                    "COALESCE(pr.nombre, cl.nombre, TRIM(pe.nombre || ' ' || pe.apellido), ''), COALESCE(d.folio::text,''), COALESCE(cg.nombre,'') " &
                    "FROM ven_caja_movimientos m LEFT JOIN ven_documentos d ON d.id = m.documento_id " &
                    "LEFT JOIN LATERAL (SELECT e.nombre, e.apellido FROM nom_prestamos p JOIN nom_empleados e ON e.id = p.empleado_id WHERE p.caja_movimiento_id = m.id ORDER BY p.id LIMIT 1) pe ON TRUE " &
                    "LEFT JOIN cat_conceptos_gasto cg ON cg.id = m.concepto_gasto_id " &
                    "LEFT JOIN cat_proveedores pr ON pr.id = d.proveedor_id LEFT JOIN cat_clientes cl ON cl.id = d.cliente_id " &
                    "WHERE m.caja_sesion_id=@id AND m.tipo_movimiento<>'FONDO_INICIAL' AND COALESCE(m.estatus,'VIGENTE')<>'CANCELADO' AND m.movimiento_cancelado_id IS NULL " &
                    "ORDER BY categoria, m.fecha, m.id", cn)
                    cmd.Parameters.AddWithValue("@id", cajaSesionId)
                    Using rm As NpgsqlDataReader = cmd.ExecuteReader()
                        While rm.Read()
                            ' The counterpart name falls back from supplier, to customer, to the
                            ' borrowing employee, to an empty string, so one column serves every
                            ' category.
                            Dim det = CorteDetallePos.TextoPagoDiverso(rm.GetString(0), rm.GetString(3), rm.GetString(4), rm.GetString(6))
                            '---- El prefijo se quita: la etiqueta de la categoria ya lo dice ----
                            For Each pre In {"PAGO A PROVEEDOR ", "GASTO: ", "PRESTAMO: "}
                                ' Only the first matching prefix is removed, by ordinal
                                ' comparison. For example, "GASTO: Papeleria" becomes "Papeleria",
                                ' while "Gasto: Papeleria" stays unchanged.
                                If det.StartsWith(pre, StringComparison.Ordinal) Then
                                    det = det.Substring(pre.Length)
                                    Exit For
                                End If
                            Next
                            '---- El gasto: la categoria como detalle y la nota aparte ----
                            Dim nota = ""
                            ' For cash expenses, the stripped text is replaced entirely. The
                            ' detail becomes the expense category, and the free text goes to the
                            ' note printed beneath it.
                            If rm.GetString(0) = "GASTO_CAJA" Then
                                Dim det2 = CorteDetallePos.CategoriaGasto(rm.GetString(6), rm.GetString(3))
                                nota = CorteDetallePos.NotaGasto(rm.GetString(6), rm.GetString(3))
                                det = det2
                            End If
                            movs.Add((rm.GetString(0), rm.GetDateTime(1), rm.GetDecimal(2), det, nota))
                        End While
                    End Using
                End Using

                '---- Un renglon de total por categoria y, debajo, el detalle de
                '     cada movimiento ----
                For Each g In movs.GroupBy(Function(x) x.Categoria)
                    ' GroupBy keeps the order in which categories first appear, which is the SQL
                    ' category order. For example, three withdrawals of 100, 50 and 25 print one
                    ' total line "(3):" with -175.00, then three detail lines.
                    sb.AppendLine(ColumnaDobleAlineada(EtiquetaMovimientoCorte(g.Key) & " (" & g.Count() & "):", g.Sum(Function(x) x.Importe).ToString("N2")))
                    '---- Las ventas en efectivo solo van como total, sin detalle ----
                    If g.Key <> "VENTA_EFECTIVO" Then
                        For Each m In g
                            sb.AppendLine(LineaDetalleCorte(m.Fecha, m.Detalle, m.Importe))
                            For Each lin In LineasNotaCorte(m.Nota) : sb.AppendLine(lin) : Next
                        Next
                    End If
                Next
                ' Printed when no movement matched at all. Groups cannot be empty, so this is the
                ' only empty case.
                If movs.Count = 0 Then sb.AppendLine("(ninguno)")
            End If

            '---- Prestamos a empleados --------------------------------
            'Cada prestamo que salio de la caja, con su monto y en cuantas
            'nominas se descuenta.
            Dim prestamos As New List(Of (Empleado As String, Importe As Decimal, Nominas As Integer, Fecha As DateTime))
            ' The payroll count is the loan total divided by the per-payroll discount, rounded up.
            ' For example, 1000 / 300 = 3.33, which becomes 4. A zero discount gives 1. Both the
            ' movement and the loan must be non-cancelled.
            Using cmd As New NpgsqlCommand(
                "SELECT TRIM(e.nombre || ' ' || e.apellido), m.importe, " &
                "CASE WHEN p.monto_descuento > 0 THEN CEIL(p.monto_total / p.monto_descuento)::int ELSE 1 END, m.fecha " &
                "FROM ven_caja_movimientos m INNER JOIN nom_prestamos p ON p.caja_movimiento_id = m.id " &
                "INNER JOIN nom_empleados e ON e.id = p.empleado_id " &
                "WHERE m.caja_sesion_id=@id AND COALESCE(m.estatus,'VIGENTE')<>'CANCELADO' AND p.estado<>'CANCELADO' ORDER BY m.fecha", cn)
                cmd.Parameters.AddWithValue("@id", cajaSesionId)
                Using rp As NpgsqlDataReader = cmd.ExecuteReader()
                    While rp.Read()
                        prestamos.Add((rp.GetString(0), rp.GetDecimal(1), rp.GetInt32(2), rp.GetDateTime(3)))
                    End While
                End Using
            End Using
            ' This block has no Que switch. It prints whenever the session has at least one loan.
            sec.Add(("prestamos", sb.Length))
            If prestamos.Count > 0 Then
                sb.AppendLine(Separador("-"c))
                sb.AppendLine("Prestamos a empleados (" & prestamos.Count & "):")
                For Each p In prestamos
                    sb.AppendLine(ColumnaDobleAlineada(p.Fecha.ToString("HH:mm") & " " & p.Empleado, p.Importe.ToString("N2")))
                    sb.AppendLine("  se descuenta en " & p.Nominas & " nomina(s)")
                Next
                sb.AppendLine("(salieron de la caja; regresan por nomina)")
            End If

            '---- Movimientos cancelados -------------
            '     Se quedan listados en el turno, pero ya no cambian el efectivo
            '     esperado ni el depositado: volvieron a la caja.
            Dim cancelados As New List(Of (Concepto As String, Importe As Decimal, Detalle As String, Fecha As DateTime, CanceladoPor As String, CanceladoEn As DateTime?, Motivo As String))
            ' The concept becomes "Gasto: <name>" for expense withdrawals, "Retiro" for other
            ' withdrawals and "Deposito" for everything else. The amount is the stored, unsigned
            ' importe, unlike the signed amounts in the movements section.
            Using cmd As New NpgsqlCommand(
                "SELECT CASE WHEN m.tipo_movimiento='RETIRO' AND m.concepto_gasto_id IS NOT NULL THEN 'Gasto: ' || COALESCE(g.nombre,'') " &
                "WHEN m.tipo_movimiento='RETIRO' THEN 'Retiro' ELSE 'Deposito' END, " &
                "m.importe, COALESCE(m.concepto,''), m.fecha, COALESCE(uc.nombre,''), m.cancelado_en, COALESCE(m.motivo_cancelacion,'') " &
                "FROM ven_caja_movimientos m " &
                "LEFT JOIN cat_conceptos_gasto g ON g.id=m.concepto_gasto_id " &
                "LEFT JOIN sis_usuarios uc ON uc.id=m.cancelado_por_usuario_id " &
                "WHERE m.caja_sesion_id=@id AND m.estatus='CANCELADO' ORDER BY m.fecha", cn)
                cmd.Parameters.AddWithValue("@id", cajaSesionId)
                Using rc As NpgsqlDataReader = cmd.ExecuteReader()
                    While rc.Read()
                        cancelados.Add((rc.GetString(0), rc.GetDecimal(1), rc.GetString(2), rc.GetDateTime(3),
                                        rc.GetString(4), If(Not rc.IsDBNull(5), CType(rc.GetDateTime(5), DateTime?), Nothing), rc.GetString(6)))
                    End While
                End Using
            End Using
            sec.Add(("cancelados", sb.Length))
            If cancelados.Count > 0 Then
                sb.AppendLine(Separador("-"c))
                sb.AppendLine("Movimientos cancelados (" & cancelados.Count & "):")
                For Each x In cancelados
                    sb.AppendLine(ColumnaDobleAlineada(x.Concepto & " " & x.Fecha.ToString("HH:mm"), x.Importe.ToString("N2")))
                    If x.Detalle <> "" Then sb.AppendLine("  " & x.Detalle)
                    ' The time and the canceller's name are each added only when present. With
                    ' neither, the line reads just "Cancelado".
                    sb.AppendLine("  Cancelado" & If(x.CanceladoEn.HasValue, " " & x.CanceladoEn.Value.ToString("HH:mm"), "") _
                        & If(x.CanceladoPor <> "", " por " & x.CanceladoPor, ""))
                    If x.Motivo <> "" Then sb.AppendLine("  Motivo: " & x.Motivo)
                Next
                sb.AppendLine("(no cambian el efectivo: se regresaron en este turno)")
            End If

            '---- Documentos del turno (ventas y cancelaciones) --------
            Dim docsDia As New List(Of Tuple(Of String, Integer, Integer, Decimal))
            ' For each document type, this counts active and cancelled documents separately and
            ' sums only the active totals. Types are ordered by active count, largest first.
            Using cmd As New NpgsqlCommand(
                "SELECT t.nombre, COUNT(*) FILTER (WHERE COALESCE(d.estatus,'')<>'CANCELADO')::int, " &
                "COUNT(*) FILTER (WHERE d.estatus='CANCELADO')::int, " &
                "COALESCE(SUM(d.total) FILTER (WHERE COALESCE(d.estatus,'')<>'CANCELADO'),0) " &
                "FROM ven_documentos d JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id " &
                "WHERE d.caja_sesion_id=@id GROUP BY t.nombre ORDER BY 2 DESC, t.nombre", cn)
                cmd.Parameters.AddWithValue("@id", cajaSesionId)
                Using rv As NpgsqlDataReader = cmd.ExecuteReader()
                    While rv.Read()
                        docsDia.Add(Tuple.Create(rv.GetString(0), rv.GetInt32(1), rv.GetInt32(2), rv.GetDecimal(3)))
                    End While
                End Using
            End Using
            sec.Add(("documentos", sb.Length))
            If docsDia.Count > 0 AndAlso Que("DOCUMENTOS") Then
                sb.AppendLine(Separador("-"c))
                sb.AppendLine("Documentos del turno:")
                For Each t In docsDia
                    ' A type whose documents were all cancelled gets no line here. Its
                    ' cancellations still add to the "Cancelados" count below.
                    If t.Item2 > 0 Then sb.AppendLine(ColumnaDobleAlineada(t.Item1 & " (" & t.Item2 & "):", t.Item4.ToString("N2")))
                Next
                Dim canc = docsDia.Sum(Function(t) t.Item3)
                If canc > 0 Then sb.AppendLine("Cancelados: " & canc)
            End If

            '---- Ventas sin servidor del turno ---------------------
            sec.Add(("sin_servidor", sb.Length))
            ' Offline sales are active documents whose series matches a contingency terminal. The
            ' third column counts those that still have an unreviewed revision row. This section
            ' has no Que switch.
            Using cmd As New NpgsqlCommand(
                "SELECT COUNT(*)::int, COALESCE(SUM(d.total),0), " &
                "COUNT(*) FILTER (WHERE EXISTS (SELECT 1 FROM ven_documentos_revision r WHERE r.documento_id=d.id AND r.revisado_en IS NULL))::int " &
                "FROM ven_documentos d JOIN ven_terminales_contingencia tc ON tc.serie = d.serie " &
                "WHERE d.caja_sesion_id=@id AND COALESCE(d.estatus,'')<>'CANCELADO'", cn)
                cmd.Parameters.AddWithValue("@id", cajaSesionId)
                Using rsv As NpgsqlDataReader = cmd.ExecuteReader()
                    ' An aggregate query without GROUP BY always returns one row. The count check
                    ' alone decides whether anything is printed.
                    If rsv.Read() AndAlso rsv.GetInt32(0) > 0 Then
                        sb.AppendLine(Separador("-"c))
                        sb.AppendLine(ColumnaDobleAlineada("Ventas sin servidor (" & rsv.GetInt32(0) & "):", rsv.GetDecimal(1).ToString("N2")))
                        If rsv.GetInt32(2) > 0 Then sb.AppendLine("  " & rsv.GetInt32(2) & " por revisar")
                    End If
                End Using
            End Using

            '---- Devoluciones de clientes del turno -------------------
            '     Por cada una: total devuelto, efectivo entregado, lo abonado
            '     a la cuenta del cliente y lo que queda por devolver en terminal.
            Dim devsDia As New List(Of (Concepto As String, Factura As String, Total As Decimal, Efectivo As Decimal, Cuenta As Decimal, Motivo As String))
            ' Selects active customer returns only, since supplier returns are excluded by the
            ' null proveedor_id. Cash given back is the sum of EGRESO movements tied to the
            ' return. Credited amount is the sum of receivable applications where the return is
            ' the paying document. Total uses ABS, so negative totals print as positive.
            Using cmd As New NpgsqlCommand(
                "SELECT COALESCE(d.serie,''), d.folio, COALESCE(o.serie,''), o.folio, " &
                "ABS(d.total), COALESCE((SELECT SUM(m.importe) FROM ven_caja_movimientos m WHERE m.documento_id=d.id AND m.naturaleza='EGRESO'),0), " &
                "COALESCE((SELECT SUM(a.importe_aplicado) FROM cxc_documentos_aplicaciones a WHERE a.documento_pago_id=d.id),0), " &
                "COALESCE(d.observaciones,''), o.fecha " &
                "FROM ven_documentos d JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id LEFT JOIN ven_documentos o ON o.id = d.documento_referencia_id " &
                "WHERE d.caja_sesion_id=@id AND t.genero='DEVOLUCION' AND d.proveedor_id IS NULL AND COALESCE(d.estatus,'') <> 'CANCELADO' ORDER BY d.id", cn)
                cmd.Parameters.AddWithValue("@id", cajaSesionId)
                Using rdv As NpgsqlDataReader = cmd.ExecuteReader()
                    While rdv.Read()
                        Dim obs = rdv.GetString(7)
                        ' The reason is whatever follows the first "Motivo:" found without regard
                        ' to case; 7 is that marker's length. For example, "Cliente molesto.
                        ' Motivo: talla" gives "talla", and text without the marker gives an empty
                        ' reason.
                        Dim mi = obs.IndexOf("Motivo:", StringComparison.OrdinalIgnoreCase)
                        '---- Si la venta original es de otro dia, se agrega su fecha ----
                        Dim dev = If(rdv.IsDBNull(3), "--", FolioDocumento.Formatear(rdv.GetString(2), rdv.GetInt64(3)))
                        ' A return of a sale from another day shows the original sale's day and
                        ' month after its folio. Without a referenced sale, "--" is shown.
                        If Not rdv.IsDBNull(8) AndAlso rdv.GetDateTime(8).Date <> abrio.Date _
                            Then dev &= " (" & rdv.GetDateTime(8).ToString("dd/MM") & ")"
                        devsDia.Add((FolioDocumento.Formatear(rdv.GetString(0), rdv.GetInt64(1)), dev,
                                     rdv.GetDecimal(4), rdv.GetDecimal(5), rdv.GetDecimal(6), If(mi >= 0, obs.Substring(mi + 7).Trim(), "")))
                    End While
                End Using
            End Using
            sec.Add(("devoluciones", sb.Length))
            If devsDia.Count > 0 AndAlso Que("DEVOLUCIONES") Then
                sb.AppendLine(Separador("-"c))
                sb.AppendLine("Devoluciones del turno (" & devsDia.Count & "):")
                Dim enTerminalTot As Decimal = 0
                For Each d In devsDia
                    ' What was neither paid in cash nor credited is left to refund through the
                    ' terminal, and never goes below zero. For example, a total of 500 with 200
                    ' cash and 100 credited leaves 200.
                    Dim enTerminal = Math.Max(0D, d.Total - d.Efectivo - d.Cuenta)
                    enTerminalTot += enTerminal
                    sb.AppendLine(ColumnaDobleAlineada(d.Concepto & " de " & d.Factura, d.Total.ToString("N2")))
                    If d.Efectivo > 0 Then sb.AppendLine(ColumnaDobleAlineada("  Efectivo entregado:", d.Efectivo.ToString("N2")))
                    If d.Cuenta > 0 Then sb.AppendLine(ColumnaDobleAlineada("  Abonado a su cuenta:", d.Cuenta.ToString("N2")))
                    ' Remainders of half a cent or less print no terminal line, here or in the
                    ' grand total.
                    If enTerminal > 0.005D Then sb.AppendLine(ColumnaDobleAlineada("  Devolver en terminal:", enTerminal.ToString("N2")))
                    If d.Motivo <> "" Then sb.AppendLine("  Motivo: " & d.Motivo)
                Next
                sb.AppendLine(ColumnaDobleAlineada("Total devuelto:", devsDia.Sum(Function(x) x.Total).ToString("N2")))
                sb.AppendLine(ColumnaDobleAlineada("Efectivo entregado:", devsDia.Sum(Function(x) x.Efectivo).ToString("N2")))
                If devsDia.Any(Function(x) x.Cuenta > 0) Then sb.AppendLine(ColumnaDobleAlineada("Abonado a cuentas:", devsDia.Sum(Function(x) x.Cuenta).ToString("N2")))
                If enTerminalTot > 0.005D Then sb.AppendLine(ColumnaDobleAlineada("DEVOLVER EN TERMINAL:", enTerminalTot.ToString("N2")))
            End If

            '---- Formas de pago (ventas y cobros) ----
            Dim pagos = CajaPos.VentasPorFormaPago(cn, cajaSesionId)
            '---- Vouchers de tarjeta que se entregan ----
            Dim voucherTotal = pagos.Where(Function(x) x.Codigo = "TDC" OrElse x.Codigo = "TDD").Sum(Function(x) x.Operaciones)
            sec.Add(("formas", sb.Length))
            ' voucherTotal was computed before this check, but it is printed only inside this
            ' section. It counts operations, not amounts, across the TDC and TDD methods.
            If Que("FORMAS_PAGO") Then
                sb.AppendLine(Separador("-"c))
                sb.AppendLine("Formas de pago (ventas y cobros):")
                If pagos.Count = 0 Then sb.AppendLine("(sin ventas ni cobros)")

                '---- Bajo cada forma de pago salen las ventas que se cobraron
                '     con ella: hora, folio y cliente. El efectivo no, para no
                '     repetir cada venta de mostrador. ----
                Dim rPagos As New List(Of (Clave As String, Fecha As DateTime, Folio As String, Cliente As String, Total As Decimal))
                ' Non-cash payments on active documents of this session. Each row is later printed
                ' under the payment method whose code matches. Cash ("EFE") is excluded so that
                ' counter sales are not listed one by one.
                Using cmd As New NpgsqlCommand(
                    "SELECT fp.codigo, d.fecha, d.folio::text, COALESCE(cl.nombre,'Publico en general'), dp.importe " &
                    "FROM ven_documentos_pagos dp JOIN ven_documentos d ON d.id = dp.documento_id JOIN cat_formas_pago fp ON fp.id = dp.forma_pago_id " &
                    "LEFT JOIN cat_clientes cl ON cl.id = d.cliente_id WHERE d.caja_sesion_id=@id AND COALESCE(d.estatus,'') <> 'CANCELADO' AND fp.codigo <> 'EFE' ORDER BY d.fecha, d.id", cn)
                    cmd.Parameters.AddWithValue("@id", cajaSesionId)
                    Using rPag As NpgsqlDataReader = cmd.ExecuteReader()
                        While rPag.Read()
                            rPagos.Add((rPag.GetString(0), rPag.GetDateTime(1), rPag.GetString(2), rPag.GetString(3), rPag.GetDecimal(4)))
                        End While
                    End Using
                End Using

                For Each p In pagos
                    ' Card methods are labelled with voucher counts and all others with operation
                    ' counts. "1 voucher" and "1 op." use the singular.
                    Dim enc = If(p.Codigo = "TDC" OrElse p.Codigo = "TDD",
                        p.Operaciones & If(p.Operaciones = 1, " voucher", " vouchers"),
                        p.Operaciones & If(p.Operaciones = 1, " op.", " ops."))
                    ' If the label, a space and the amount exceed the ticket width, the count word
                    ' is dropped. For example, at width 32, "Tarjeta de credito (12 vouchers):"
                    ' plus "12,345.00" needs 43 columns, so it becomes "Tarjeta de credito (12):".
                    Dim rengl = p.Forma & " (" & enc & "):"
                    '---- Si no cabe, el "voucher" es el primero en caer ----
                    If rengl.Length + p.Total.ToString("N2").Length + 1 > AnchoTicket Then rengl = p.Forma & " (" & p.Operaciones & "):"
                    sb.AppendLine(ColumnaDobleAlineada(rengl, p.Total.ToString("N2")))
                    ' A method with no non-cash payment rows, such as cash, prints only its total
                    ' line.
                    For Each v In rPagos.Where(Function(x) x.Clave = p.Codigo)
                        sb.AppendLine(LineaDetalleCorte(v.Fecha, "#" & v.Folio & " " & v.Cliente, v.Total))
                    Next
                Next
                ' Credit sales are shown as a method but left out of the amount actually received.
                If pagos.Count > 0 Then sb.AppendLine(ColumnaDobleAlineada("Total recibido:", pagos.Where(Function(x) x.Codigo <> "CRED").Sum(Function(x) x.Total).ToString("N2")))
                sb.AppendLine(Separador("-"c))
                sb.AppendLine("VOUCHERS A ENTREGAR: " & voucherTotal)
            End If

            '---- Efectivo que se entrega ---------------------------------
            Dim conDesglose As Boolean = False
            Dim entregadoReal As Decimal = 0
            sec.Add(("desglose", sb.Length))
            ' The denomination query runs only when this section is shown. conDesglose and
            ' entregadoReal therefore stay False and zero when it is hidden.
            If Que("DESGLOSE") Then
                sb.AppendLine(Separador("-"c))
                sb.AppendLine("Efectivo que se entrega:")
                ' Zero-quantity rows are skipped. Rows are ordered by type in descending text
                ' order, then largest denomination first.
                Using cmd As New NpgsqlCommand(
                    "SELECT tipo, denominacion, cantidad, subtotal FROM ven_caja_sesiones_denominaciones " &
                    "WHERE caja_sesion_id=@id AND cantidad > 0 ORDER BY tipo DESC, denominacion DESC", cn)
                    cmd.Parameters.AddWithValue("@id", cajaSesionId)
                    Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                        While rd.Read()
                            conDesglose = True
                            Dim tipo = rd.GetString(0)
                            Dim denom = rd.GetDecimal(1)
                            Dim cant = rd.GetInt32(2)
                            Dim st = rd.GetDecimal(3)
                            ' The total adds the stored subtotals rather than recomputing quantity
                            ' times denomination. Any type other than "BILLETE" is labelled
                            ' "moneda".
                            entregadoReal += st
                            '---- Cantidad, tipo y denominacion, con su subtotal ----
                            Dim det = cant.ToString() & " x " & If(tipo = "BILLETE", "billete", "moneda") & " $" & denom.ToString("0.00")
                            sb.AppendLine(ColumnaDobleAlineada(det, st.ToString("N2")))
                        End While
                    End Using
                End Using
                ' With no captured breakdown, the counted cash from the header is shown as
                ' declared instead.
                If conDesglose Then
                    sb.AppendLine(ColumnaDobleAlineada("Total entregado:", entregadoReal.ToString("N2")))
                Else
                    sb.AppendLine("(no se capturo el desglose)")
                    sb.AppendLine(ColumnaDobleAlineada("Total declarado:", contado.ToString("N2")))
                End If
            End If

            '---- Faltante y pagare ---------------------------------
            Dim faltanteR As Decimal = -If(contadoManual.HasValue, diferenciaAuditada, diferencia)
            ' The shortfall is the negated difference, using the audited difference when a manual
            ' count exists. For example, a difference of -150.00 gives a shortfall of 150.00,
            ' while a surplus gives a negative value and prints nothing.
            sec.Add(("faltante", sb.Length))
            If faltanteR > 0 Then
                sb.AppendLine(Separador("-"c))
                sb.AppendLine("** FALTANTE: $ " & FormatoPos.Moneda(faltanteR) & " **")
                ' LlevaPagare compares the shortfall with the configured allowance in Item1. When
                ' no promissory note is required, that allowance amount is printed.
                If CorteTicketConfigPos.LlevaPagare(faltanteR, cfgCorte.Item1) Then
                    sb.AppendLine("Se firma PAGARE por esa cantidad.")
                Else
                    sb.AppendLine("Menor al faltante permitido")
                    sb.AppendLine("($ " & FormatoPos.Moneda(cfgCorte.Item1) & "): no lleva pagare.")
                End If
            End If

            sec.Add(("observaciones", sb.Length))
            ' Closing notes that are empty or only whitespace print no section.
            If Not String.IsNullOrWhiteSpace(observaciones) Then
                sb.AppendLine(Separador("-"c))
                sb.AppendLine("Observaciones: " & observaciones)
            End If

            '---- Autorizaciones de supervisor --------------------------
            Dim autorsDelTurno = If(Que("AUTORIZACIONES"), AutorizacionesReportePos.DelTurno(cajaSesionId), New List(Of AutorizacionesReportePos.AutorizacionTurnoDTO)())
            ' Authorizations are queried only when the section is shown. Otherwise an empty list
            ' skips the block, and its offset still marks an empty block.
            sec.Add(("autorizaciones", sb.Length))
            If autorsDelTurno.Count > 0 Then
                sb.AppendLine(Separador("-"c))
                sb.AppendLine("AUTORIZACIONES DEL TURNO (" & autorsDelTurno.Count & ")")
                For Each au In autorsDelTurno
                    sb.AppendLine(au.Fecha.ToString("HH:mm") & " " & au.Operacion)
                    ' "NEGADA" shows the requester if present, and "SIN SUPERVISOR" always shows
                    ' the requester. Any other result shows who authorized.
                    If au.Resultado = "NEGADA" Then
                        sb.AppendLine("  NEGADA" & If(String.IsNullOrWhiteSpace(au.Solicito), "", ": " & au.Solicito))
                    ElseIf au.Resultado = "SIN SUPERVISOR" Then
                        sb.AppendLine("  Sin supervisor (kiosco): " & au.Solicito)
                    Else
                        sb.AppendLine("  Autorizo: " & au.Autorizo)
                    End If
                    ' The before-and-after line appears when either value is non-blank. A missing
                    ' side prints as an empty string around the arrow.
                    If Not String.IsNullOrWhiteSpace(au.ValorOriginal) OrElse Not String.IsNullOrWhiteSpace(au.ValorNuevo) Then
                        sb.AppendLine("  " & au.ValorOriginal & " -> " & au.ValorNuevo)
                    End If
                Next
            End If

            '---- Firmas --------------------------------------------
            sec.Add(("fin", sb.Length))
            sb.AppendLine(Separador("-"c))
            'Espacio para firmar. ----
            sb.AppendLine("")
            sb.AppendLine("")
            ' Signature lines are two columns short of the width but never under 20 characters.
            ' For example, width 40 gives 38 underscores, and width 20 gives 20.
            sb.AppendLine(New String("_"c, Math.Max(20, AnchoTicket - 2)))
            sb.AppendLine("Entrega: " & cajero)
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine(New String("_"c, Math.Max(20, AnchoTicket - 2)))
            sb.AppendLine("Recibe (nombre y firma)")
            sb.AppendLine(Separador("="c))

            '---- Plantilla diseñada, si la empresa tiene una ----
            Dim ptCorte = PlantillaTicketPos.Obtener("CORTE_CAJA", Sesion.EmpresaActivaId)
            ' The template is looked up by ticket type and the active company. Without one, the
            ' plain text is returned below.
            If ptCorte IsNot Nothing Then
                '---- Con plantilla, cada seccion del texto y los datos del
                '     encabezado llegan como variables ----
                Dim textoLayout = sb.ToString()
                Dim bloques As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                ' The loop stops one entry early because the last entry, "fin", only marks where
                ' the previous block ends. The signature area after it belongs to no block.
                For i = 0 To sec.Count - 2
                    Dim ini = sec(i).Linea, fin2 = sec(i + 1).Linea
                    ' Only trailing CR and LF characters are trimmed, so each block ends on its
                    ' last text line. Blocks of hidden or empty sections become empty strings.
                    bloques(sec(i).Clave) = textoLayout.Substring(ini, fin2 - ini).TrimEnd(ControlChars.CrLf.ToCharArray())
                Next
                bloques("sucursal") = sucursal.ToUpperInvariant()
                bloques("sesion") = cajaSesionId.ToString()
                bloques("caja") = caja
                bloques("cajero") = cajero.ToUpperInvariant()
                ' The "usuario" and "cerro" variables rebuild the same text as the header lines,
                ' so template and plain ticket agree.
                bloques("usuario") = cajaUsuario & If(String.IsNullOrWhiteSpace(cajaEmpleado), "", "   No. empleado: " & cajaEmpleado)
                bloques("abrio") = abrio.ToString("dd/MM/yyyy HH:mm")
                bloques("cerro") = (If(cerro.HasValue, cerro.Value.ToString("dd/MM/yyyy HH:mm"), "--") &
                          If(String.IsNullOrWhiteSpace(entrego) OrElse entrego = cajero, "", " por " & entrego))
                bloques("fondo") = fondo.ToString("N2")
                bloques("esperado") = esperado.ToString("N2")
                bloques("contado") = contado.ToString("N2")
                bloques("diferencia") = diferencia.ToString("N2")
                bloques("cajero_nombre") = cajero
                ' The template result is returned without AjustarAlAncho. Fitting to the width is
                ' left to the template output.
                Return PlantillaTicketPos.Render(ptCorte, bloques, Nothing)
            End If

            ' Without a template, the complete text is fitted to the ticket width while the width
            ' scope opened at the top is still active.
            Return AjustarAlAncho(sb.ToString())
        End Using
        End Using
    End Function

#End Region

End Module
