' Builds the plain-text tickets for two documents: a receipt for a customer collection or a
' supplier payment, and an employee loan voucher. Each function opens one PostgreSQL connection
' and reads the record by id. It then writes a fixed-layout ticket into a StringBuilder and, line
' for line, fills a case-insensitive dictionary of named fields with the same text; the receipt
' also builds named row lists. At the end it asks PlantillaTicketPos for a template by code and
' active company. If one exists, the fields are rendered through it; otherwise the fixed ticket is
' returned. The receipt runs entirely inside the Using scope from AlcanceAncho, fed by
' AnchoDeCajaSesionDeDocumento for the document.
Imports Npgsql

Partial Public Module TicketServerPos

    ' ==================== RECIBO DE COBRANZA / PAGO A PROVEEDOR ====================

    '''<summary>Recibo de un cobro a cliente (formas de pago + efectivo) o de un
    '''pago a proveedor: encabezado, documentos que abona con "Saldo anterior / Pagado /
    '''Saldo nuevo", importes, saldo actual (documentos de cargo con saldo), banner
    '''de cancelado con el destino del dinero, firma o "Gracias por su pago".</summary>
    Public Function ConstruirTextoReciboCobranza(documentoId As Long) As String
        ' The scope is disposed only after either Return below has produced its text, so every
        ' Separador, ColumnaDobleAlineada and AjustarAlAncho call in this function runs while it
        ' is open.
        Using AlcanceAncho(AnchoDeCajaSesionDeDocumento(documentoId))
            Using conn = Conexion.ObtenerConexion()
            conn.Open()
            Dim s As New System.Text.StringBuilder
            Dim sucursalId As Integer, sucursalNombre As String, atendio As String
            Dim folio As String, total As Decimal, fechaDoc As Date
            Dim clienteId As Integer?, proveedorId As Integer?, contraparte As String
            Dim cajaSesion As Long?, genero As String, naturaleza As String
            Dim tdNombre As String, ordenProceso As Integer, saldoPadre As Decimal
            Dim estatus As String, observaciones As String, sobreDato As String
            ' One row per document, read by ordinal, so column order must match the reads below.
            ' The counterparty is the client's "codigo - nombre", else the supplier's, else empty.
            ' The last column is the referenced document's folio and total formatted by to_char,
            ' or empty when there is no reference.
            Using cmd As New Npgsql.NpgsqlCommand("SELECT d.sucursal_id, s.nombre, u.nombre, " & FolioDocumento.FragmentoSql("d") & ", d.fecha, d.total, d.cliente_id, d.proveedor_id,
       COALESCE(c.codigo || ' - ' || c.nombre, p.codigo || ' - ' || p.nombre, ''), d.caja_sesion_id,
       COALESCE(td.genero,''), COALESCE(td.naturaleza,''), td.nombre, COALESCE(td.orden_proceso,0), d.saldo, d.estatus, COALESCE(d.observaciones,''),
       COALESCE((SELECT (" & FolioDocumento.FragmentoSql("r") & ") || '  $' || to_char(r.total, 'FM999,999,990.00') FROM ven_documentos r WHERE r.id = d.documento_referencia_id), '')
FROM ven_documentos d
INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
INNER JOIN sis_sucursales s ON s.id = d.sucursal_id
INNER JOIN sis_usuarios u ON u.id = d.usuario_id
LEFT JOIN cat_clientes c ON c.id = d.cliente_id
LEFT JOIN cat_proveedores p ON p.id = d.proveedor_id
WHERE d.id=@id", conn)
                cmd.Parameters.AddWithValue("@id", documentoId)
                Using dr = cmd.ExecuteReader()
                    ' An unknown id raises instead of printing an empty receipt.
                    If Not dr.Read() Then Throw New InvalidOperationException("Documento no encontrado: " & documentoId)
                    sucursalId = dr.GetInt32(0) : sucursalNombre = dr.GetString(1) : atendio = dr.GetString(2)
                    folio = dr.GetString(3) : fechaDoc = dr.GetDateTime(4) : total = dr.GetDecimal(5)
                    ' cliente_id, proveedor_id and caja_sesion_id are nullable; this If form keeps
                    ' Nothing instead of turning NULL into 0.
                    clienteId = If(dr.IsDBNull(6), CType(Nothing, Integer?), dr.GetInt32(6))
                    proveedorId = If(dr.IsDBNull(7), CType(Nothing, Integer?), dr.GetInt32(7))
                    contraparte = dr.GetString(8)
                    cajaSesion = If(dr.IsDBNull(9), CType(Nothing, Long?), dr.GetInt64(9))
                    genero = dr.GetString(10) : naturaleza = dr.GetString(11) : tdNombre = dr.GetString(12)
                    ' orden_proceso is COALESCEd to 0, and Convert.ToInt32 accepts whatever
                    ' integer type the column yields.
                    ordenProceso = Convert.ToInt32(dr.GetValue(13)) : saldoPadre = dr.GetDecimal(14)
                    estatus = dr.GetString(15) : observaciones = dr.GetString(16) : sobreDato = dr.GetString(17)
                End Using
            End Using
            ' Supplier mode needs a supplier and no client. A document with both is treated as a
            ' client document: it reads cxc applications and prints "Cliente:".
            Dim aplicoProveedor As Boolean = proveedorId.HasValue AndAlso Not clienteId.HasValue
            Dim tablaAplic As String = If(aplicoProveedor, "cxp_documentos_aplicaciones", "cxc_documentos_aplicaciones")
            ' This flag is true only for an ABONO whose genero is COBRANZA or PAGO with
            ' orden_proceso 1. It chooses the title, "Pagado" versus "Aplicado", "TOTAL PAGADO"
            ' versus "IMPORTE", and the footer. Any other abono is shown as a generic credit with
            ' Sobre, Concepto and CREDITO POR APLICAR.
            Dim esAbono As Boolean = naturaleza = "ABONO" AndAlso
                (genero = "COBRANZA" OrElse genero = "PAGO") AndAlso ordenProceso = 1
            ' afD holds scalar template fields. afL maps the list names "documentos" and "pagos"
            ' to afDocs and afPagos, which the loops below fill by reference.
            Dim afD As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim afL As New Dictionary(Of String, List(Of Dictionary(Of String, String))) _
                (StringComparer.OrdinalIgnoreCase)
            Dim afDocs = New List(Of Dictionary(Of String, String))
            Dim afPagos = New List(Of Dictionary(Of String, String))
            afL("documentos") = afDocs : afL("pagos") = afPagos
            ' Optional keys are pre-set to "", so a template that names a section which does not
            ' apply renders it blank.
            For Each k0 In {"empresa", "sucursal", "rfc", "sobre", "concepto", "total", "credito",
                            "saldo_actual", "saldo_raya", "cancelado", "cancelado_raya", "donde", "firma", "gracias"}
                afD(k0) = ""
            Next
            ' Empresa (nombre/RFC) y sucursal del recibo: la empresa de la sucursal
            ' y, si no tiene datos, la configuracion general.
            Using cfg As New Npgsql.NpgsqlCommand("SELECT COALESCE(NULLIF(e.nombre,''), c.nombre, ''), COALESCE(NULLIF(e.rfc,''), c.rfc, '') FROM sis_empresa_configuracion c LEFT JOIN tes_empresas e ON e.id = (SELECT empresa_id FROM sis_sucursales WHERE id=@suc) LIMIT 1", conn)
                cfg.Parameters.AddWithValue("@suc", sucursalId)
                Using dr = cfg.ExecuteReader()
                    If dr.Read() Then
                        If dr.GetString(0) <> "" Then
                            s.AppendLine(dr.GetString(0).ToUpperInvariant())
                            afD("empresa") = dr.GetString(0).ToUpperInvariant()
                        End If
                        ' SucursalParaImprimir's result only decides whether the branch line
                        ' appears; the printed text is always the branch name itself.
                        If SucursalParaImprimir(dr.GetString(0), sucursalNombre) <> "" Then
                            s.AppendLine(sucursalNombre.ToUpperInvariant())
                            afD("sucursal") = sucursalNombre.ToUpperInvariant()
                        End If
                        If RfcParaImprimir(dr.GetString(1)) <> "" Then
                            s.AppendLine("RFC: " & RfcParaImprimir(dr.GetString(1)))
                            afD("rfc") = "RFC: " & RfcParaImprimir(dr.GetString(1))
                        End If
                    Else
                        ' With no configuration row, the branch name is the only header line.
                        s.AppendLine(sucursalNombre.ToUpperInvariant())
                        afD("sucursal") = sucursalNombre.ToUpperInvariant()
                    End If
                End Using
            End Using
            ' Non-abono documents use their document type name as the title.
            Dim tituloR As String = If(esAbono, If(aplicoProveedor, "COMPROBANTE DE PAGO A PROVEEDOR", "RECIBO DE COBRO"), tdNombre.ToUpperInvariant())
            afD("titulo") = tituloR : afD("folio") = folio : afD("fecha") = fechaDoc.ToString("dd/MM/yyyy HH:mm")
            afD("atendio") = atendio
            afD("contraparte") = If(aplicoProveedor, "Proveedor: ", "Cliente: ") & contraparte
            s.AppendLine(Separador("="c))
            s.AppendLine(tituloR)
            s.AppendLine(Separador("="c))
            s.AppendLine("Folio: " & folio)
            s.AppendLine("Fecha: " & fechaDoc.ToString("dd/MM/yyyy HH:mm"))
            s.AppendLine("Atendio: " & atendio)
            s.AppendLine((If(aplicoProveedor, "Proveedor: ", "Cliente: ") & contraparte))
            ' Sobre and Concepto lines appear only on documents that are not plain payments.
            If Not esAbono Then
                If sobreDato <> "" Then s.AppendLine("Sobre: " & sobreDato) : afD("sobre") = "Sobre: " & sobreDato
                If observaciones <> "" Then s.AppendLine("Concepto: " & observaciones) : afD("concepto") = "Concepto: " & observaciones
            End If
            s.AppendLine(Separador("-"c))
            ' Documentos que abona
            Using cmd As New Npgsql.NpgsqlCommand("SELECT " & FolioDocumento.FragmentoSql("c") & ", c.fecha, a.importe_aplicado,
       c.saldo + COALESCE((SELECT SUM(a2.importe_aplicado) FROM " & tablaAplic & " a2
                            WHERE a2.documento_cargo_id = a.documento_cargo_id AND a2.documento_pago_id > a.documento_pago_id), 0) saldo_despues
FROM " & tablaAplic & " a
INNER JOIN ven_documentos c ON c.id = a.documento_cargo_id
WHERE a.documento_pago_id=@id
ORDER BY c.fecha, c.id", conn)
                cmd.Parameters.AddWithValue("@id", documentoId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        Dim imp As Decimal = dr.GetDecimal(2), sd As Decimal = dr.GetDecimal(3)
                        s.AppendLine("Doc. " & dr.GetString(0) & "  " & dr.GetDateTime(1).ToString("dd/MM/yyyy"))
                        ' The previous balance is rebuilt as balance-after plus this application:
                        ' 300 + 300 = 600 in the example above.
                        s.AppendLine(ColumnaDobleAlineada("  Saldo anterior:", (sd + imp).ToString("N2")))
                        s.AppendLine(ColumnaDobleAlineada(If(esAbono, "  Pagado:", "  Aplicado:"), imp.ToString("N2")))
                        s.AppendLine(ColumnaDobleAlineada("  Saldo nuevo:", sd.ToString("N2")))
                        ' Each row stores the same four formatted lines, so a template shows
                        ' exactly what the fixed ticket prints.
                        afDocs.Add(New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                            {"doc", "Doc. " & dr.GetString(0) & "  " & dr.GetDateTime(1).ToString("dd/MM/yyyy")},
                            {"anterior", ColumnaDobleAlineada("  Saldo anterior:", (sd + imp).ToString("N2"))},
                            {"pagado", ColumnaDobleAlineada(If(esAbono, "  Pagado:", "  Aplicado:"), imp.ToString("N2"))},
                            {"nuevo", ColumnaDobleAlineada("  Saldo nuevo:", sd.ToString("N2"))}})
                    End While
                End Using
            End Using
            s.AppendLine(Separador("-"c))
            ' A payment always shows TOTAL PAGADO, even at 0. Other documents show IMPORTE only
            ' when the total is non-zero.
            If esAbono Then
                s.AppendLine(ColumnaDobleAlineada("TOTAL PAGADO:", total.ToString("N2")))
                afD("total") = ColumnaDobleAlineada("TOTAL PAGADO:", total.ToString("N2"))
            ElseIf total <> 0 Then
                s.AppendLine(ColumnaDobleAlineada("IMPORTE:", total.ToString("N2")))
                afD("total") = ColumnaDobleAlineada("IMPORTE:", total.ToString("N2"))
            End If
            Dim huboFp As Boolean = False
            Using cmd As New Npgsql.NpgsqlCommand(
                "SELECT fp.nombre, dp.importe FROM ven_documentos_pagos dp INNER JOIN cat_formas_pago fp ON fp.id = dp.forma_pago_id WHERE dp.documento_id=@id", conn)
                cmd.Parameters.AddWithValue("@id", documentoId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        ' Each form of payment becomes its own line, and any row found marks that
                        ' forms of payment exist.
                        s.AppendLine(ColumnaDobleAlineada(dr.GetString(0) & ":", dr.GetDecimal(1).ToString("N2")))
                        afPagos.Add(New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                            {"linea", ColumnaDobleAlineada(dr.GetString(0) & ":", dr.GetDecimal(1).ToString("N2"))}})
                        huboFp = True
                    End While
                End Using
            End Using
            ' With no form-of-payment rows, an ABONO tied to a cash session shows its whole total
            ' as cash; a total of 500 prints "Efectivo (caja): 500.00".
            If Not huboFp AndAlso cajaSesion.HasValue AndAlso naturaleza = "ABONO" Then
                s.AppendLine(ColumnaDobleAlineada("Efectivo (caja):", total.ToString("N2")))
                afPagos.Add(New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                    {"linea", ColumnaDobleAlineada("Efectivo (caja):", total.ToString("N2"))}})
            End If
            ' For a credit that is not a plain payment, a remaining saldo above 0 is printed as
            ' the amount still to apply.
            If Not esAbono AndAlso naturaleza = "ABONO" AndAlso saldoPadre > 0 Then
                s.AppendLine(ColumnaDobleAlineada("CREDITO POR APLICAR:", saldoPadre.ToString("N2")))
                afD("credito") = ColumnaDobleAlineada("CREDITO POR APLICAR:", saldoPadre.ToString("N2"))
            End If
            ' Saldo actual de la contraparte
            Dim colR As String = If(aplicoProveedor, "proveedor_id", "cliente_id")
            Dim entR = If(aplicoProveedor, proveedorId, clienteId)
            ' The current balance is skipped entirely when the counterparty id for the chosen mode
            ' is null.
            If entR.HasValue Then
                ' Sums the open balances (saldo > 0) of non-cancelled CARGO documents whose type
                ' affects receivables or payables for this counterparty. SUM over no rows is NULL,
                ' so COALESCE yields 0.
                Using cmd As New Npgsql.NpgsqlCommand(
                    "SELECT COALESCE(SUM(d.saldo),0) FROM ven_documentos d INNER JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id
WHERE d." & colR & "=@e AND t.afecta_cxc_cxp AND t.naturaleza='CARGO' AND d.estatus <> 'CANCELADO' AND d.saldo > 0", conn)
                    cmd.Parameters.AddWithValue("@e", entR.Value)
                    s.AppendLine(Separador("-"c))
                    Dim salR = ColumnaDobleAlineada("SALDO ACTUAL:", Convert.ToDecimal(cmd.ExecuteScalar()).ToString("N2"))
                    s.AppendLine(salR)
                    ' The separator is stored apart so a template can drop it together with the
                    ' balance line.
                    afD("saldo_raya") = Separador("-"c)
                    afD("saldo_actual") = salR
                End Using
            End If
            s.AppendLine(Separador("="c))
            If estatus = "CANCELADO" Then
                ' Banner de cancelado con el destino del dinero (donde quedo el dinero)
                s.AppendLine("*** DOCUMENTO CANCELADO ***")
                ' The money-destination text goes into its own builder, so the same text can be
                ' appended to the ticket and also stored, with trailing CR/LF trimmed, as the
                ' "donde" field.
                Dim so As New System.Text.StringBuilder
                AgregarDondeQuedoElDinero(so, TesoreriaPos.DondeQuedoElDinero(documentoId))
                s.Append(so.ToString())
                afD("cancelado") = "*** DOCUMENTO CANCELADO ***"
                afD("cancelado_raya") = Separador("="c)
                afD("donde") = so.ToString().TrimEnd(ChrW(13), ChrW(10))
                s.AppendLine(Separador("="c))
            End If
            ' Supplier payments and all non-payment documents get a signature block. Client
            ' collection receipts end with a thank-you line instead.
            If aplicoProveedor OrElse Not esAbono Then
                s.AppendLine("") : s.AppendLine("") : s.AppendLine("______________________________")
                ' "Recibi de conformidad" appears only on supplier payments; every other signed
                ' document says "Firma de conformidad".
                s.AppendLine(If(esAbono, "Recibi de conformidad", "Firma de conformidad"))
                ' The template field uses bare LF breaks where the fixed ticket uses AppendLine.
                afD("firma") = ControlChars.Lf & ControlChars.Lf & "______________________________" & ControlChars.Lf &
                    If(esAbono, "Recibi de conformidad", "Firma de conformidad")
            Else
                s.AppendLine("Gracias por su pago")
                afD("gracias") = "Gracias por su pago"
            End If
            ' Plantilla: RECIBO_COBRANZA (si no hay, ticket fijo)
            Dim plAf = PlantillaTicketPos.Obtener("RECIBO_COBRANZA", Sesion.EmpresaActivaId)
            ' The template result is returned as rendered; only the fixed ticket passes through
            ' AjustarAlAncho.
            If plAf IsNot Nothing Then Return PlantillaTicketPos.Render(plAf, afD, afL)
            Return AjustarAlAncho(s.ToString())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Loan voucher: reads one loan with its employee, delivery branch, capturing user and concept.
    ''' It fills the fixed ticket and the field dictionary, then renders the VALE_PRESTAMO template
    ''' if present. Unlike the receipt, it opens no width scope and does not call AjustarAlAncho on
    ''' the fixed text.
    ''' </summary>
    Public Function ConstruirTextoValePrestamo(prestamoId As Integer) As String
        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            Dim s As New System.Text.StringBuilder
            Dim a As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            ' The payment count is CEIL(total / per-payment discount) when the discount is
            ' positive, else 1. For example, 1000 with 300 per payment gives CEIL(3.33) = 4
            ' payments. Optional joins are COALESCEd to ''.
            Using cmd As New Npgsql.NpgsqlCommand(
                "SELECT TRIM(e.nombre || ' ' || e.apellido), COALESCE(e.numero_empleado::text,''), p.monto_total, p.monto_descuento,
       CASE WHEN p.monto_descuento > 0 THEN CEIL(p.monto_total / p.monto_descuento)::int ELSE 1 END, p.fecha_prestamo, p.entrega,
       COALESCE(se.nombre,''), p.estado, COALESCE(u.nombre,''), COALESCE(p.observaciones,''), COALESCE(nc.nombre,'')
FROM nom_prestamos p INNER JOIN nom_empleados e ON e.id = p.empleado_id
LEFT JOIN sis_sucursales se ON se.id = p.sucursal_entrega_id
LEFT JOIN sis_usuarios u ON u.id = p.capturado_por
LEFT JOIN nom_conceptos nc ON nc.id = p.concepto_id
WHERE p.id=@id", conn)
                cmd.Parameters.AddWithValue("@id", prestamoId)
                Using dr = cmd.ExecuteReader()
                    If Not dr.Read() Then Throw New InvalidOperationException("Prestamo no encontrado: " & prestamoId)
                    Dim nombre = dr.GetString(0), numEmp = dr.GetString(1), importe = dr.GetDecimal(2), descPer = dr.GetDecimal(3), pagos = dr.GetInt32(4), fechaP = dr.GetDateTime(5), entrega = dr.GetString(6), sucEntrega = dr.GetString(7), estat = dr.GetString(8), capturo = dr.GetString(9), obs = dr.GetString(10), conceptoP = dr.GetString(11)
                    a("folio") = prestamoId.ToString() : a("fecha") = fechaP.ToString("dd/MM/yyyy")
                    ' An empty employee number leaves just the name, with no leading space.
                    a("empleado") = If(numEmp = "", "", numEmp & " ") & nombre : a("empleado_nombre") = nombre
                    a("importe") = importe.ToString("N2") : a("pagos") = pagos.ToString() : a("por_pago") = descPer.ToString("N2")
                    a("concepto") = If(conceptoP <> "", "Concepto: " & conceptoP, "")
                    a("donde") = If(entrega = "CAJA", "SE PAGA EN LA CAJA DE:", "SE ENTREGA POR TESORERIA")
                    ' The delivery branch field is filled only for CAJA delivery; an unnamed
                    ' branch prints "(sucursal)".
                    a("sucursal_entrega") = If(entrega = "CAJA", If(sucEntrega = "", "(sucursal)", sucEntrega.ToUpperInvariant()), "")
                    ' Cancelled wins. Otherwise "(ya pagado)" appears when the loan has left
                    ' POR_ENTREGAR and is paid at the cash register; this mirrors the two separate
                    ' checks on the fixed ticket below.
                    a("estatus") = If(estat = "CANCELADO", "*** VALE CANCELADO ***", If(estat <> "POR_ENTREGAR" AndAlso entrega = "CAJA", "(ya pagado)", ""))
                    a("observaciones") = obs : a("capturo") = If(capturo = "", "--", capturo)
                    s.AppendLine(Separador("="c)) : s.AppendLine("VALE DE PRESTAMO #" & prestamoId) : s.AppendLine(Separador("="c))
                    s.AppendLine("Fecha: " & fechaP.ToString("dd/MM/yyyy")) : s.AppendLine("Empleado: " & If(numEmp = "", "", numEmp & " ") & nombre)
                    s.AppendLine(Separador("-"c))
                    s.AppendLine(ColumnaDobleAlineada("Importe:", importe.ToString("N2")))
                    ' pagos is the count computed in the query, so a loan without a per-payment
                    ' discount reads "1 pago(s)".
                    s.AppendLine("Se descuenta en nomina en " & pagos & " pago(s)")
                    s.AppendLine(ColumnaDobleAlineada("de:", descPer.ToString("N2")))
                    If conceptoP <> "" Then s.AppendLine("Concepto: " & conceptoP)
                    s.AppendLine(Separador("-"c))
                    If entrega = "CAJA" Then
                        s.AppendLine("SE PAGA EN LA CAJA DE:")
                        s.AppendLine(If(sucEntrega = "", "(sucursal)", sucEntrega.ToUpperInvariant()))
                    Else
                        s.AppendLine("SE ENTREGA POR TESORERIA")
                    End If
                    If estat = "CANCELADO" Then s.AppendLine("*** VALE CANCELADO ***")
                    If estat <> "POR_ENTREGAR" AndAlso estat <> "CANCELADO" AndAlso entrega = "CAJA" Then s.AppendLine("(ya pagado)")
                    If obs <> "" Then s.AppendLine(obs)
                    s.AppendLine(Separador("-"c))
                    ' Las dos firmas: quien autoriza y el empleado
                    s.AppendLine("") : s.AppendLine("")
                    s.AppendLine("_______________________________")
                    s.AppendLine("Autoriza (Recursos Humanos)")
                    s.AppendLine(If(capturo = "", "--", capturo))
                    s.AppendLine("") : s.AppendLine("")
                    s.AppendLine("_______________________________")
                    s.AppendLine("Firma del empleado (acepta descuento)")
                    s.AppendLine(nombre)
                End Using
            End Using
            ' Plantilla: VALE_PRESTAMO (si no hay, ticket fijo).
            Dim plV = PlantillaTicketPos.Obtener("VALE_PRESTAMO", Sesion.EmpresaActivaId)
            ' The voucher template gets only scalar fields; no row lists are passed.
            If plV IsNot Nothing Then Return PlantillaTicketPos.Render(plV, a, Nothing)
            Return s.ToString()
        End Using
    End Function

End Module
