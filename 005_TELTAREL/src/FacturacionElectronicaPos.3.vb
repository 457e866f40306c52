' Stamps CFDI payment complements (type "P") for saved collections through Facturama, lists
' stamped documents and collections still waiting for a complement, and validates CFDI use keys
' against the SAT catalog. TimbrarComplementoPago locks the collection row, reads its single
' payment form and its applied invoices that already carry a UUID, builds one related document per
' application with partiality number, balances and proportional taxes, and hands them to
' ConstruirJsonComplementoPago. The JSON is sent to Facturama before the database UPDATE, so a
' stamp can exist even when the later write fails. RescatarTimbre then saves that stamp in a fresh
' transaction. The listing functions open their own connections, while ValidarUsoCfdi works on the
' caller's connection and transaction.
Imports System.Text.Json

Partial Public Module FacturacionElectronicaPos
    ' Clave SAT "01" -- usada como TaxObject en pagos sin impuesto trasladado.
    ' Nombre del impuesto que usa Facturama para el IVA Exento en pagos.

    ''' <summary>Fallback: cuando la transaccion normal falla despues de que
    ''' Facturama ya timbro, guarda el UUID/XML/PDF en una transaccion nueva (solo
    ''' si el documento no tiene UUID o tiene el UUID que se sustituye) y registra
    ''' el movimiento fiscal.</summary>
    Private Function RescatarTimbre(documentoId As Long, r As ResultadoTimbradoDTO, usuarioId As Integer,
                                    Optional sustituyeUuid As String = Nothing) As Boolean
        ' Any failure here returns False instead of throwing, because this method is called from
        ' inside TimbrarComplementoPago's Catch block, where a new exception would hide the
        ' original error.
        Try
            ' A new connection and transaction are used because the caller's transaction has
            ' already been rolled back when this runs.
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                Using tx = cn.BeginTransaction()
                    Dim filas As Integer
                    ' The COALESCE guard matches only when the document has no UUID or still holds
                    ' the UUID being replaced. For example, with sustituyeUuid left as Nothing,
                    ' @viejo becomes "" and only documents whose cfdi_uuid is null or empty are
                    ' updated.
                    Using cmd As New Npgsql.NpgsqlCommand("UPDATE ven_documentos SET cfdi_uuid=@uuid, cfdi_facturama_id=@facid, cfdi_estatus='TIMBRADO', cfdi_fecha_timbrado=NOW(), cfdi_xml=@xml, cfdi_pdf=@pdf WHERE id=@id AND COALESCE(cfdi_uuid,'') IN ('', @viejo)", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@viejo", If(sustituyeUuid, ""))
                        cmd.Parameters.AddWithValue("@uuid", r.Uuid)
                        cmd.Parameters.AddWithValue("@facid", r.FacturamaId)
                        cmd.Parameters.AddWithValue("@xml", r.Xml)
                        ' The PDF is decoded from base64 only when Facturama returned one;
                        ' otherwise DBNull is stored. The CType to Object gives both branches of
                        ' If a common type.
                        cmd.Parameters.AddWithValue("@pdf", If(Not String.IsNullOrEmpty(r.PdfBase64), Convert.FromBase64String(r.PdfBase64), CType(DBNull.Value, Object)))
                        cmd.Parameters.AddWithValue("@id", documentoId)
                        filas = cmd.ExecuteNonQuery()
                    End Using
                    ' Zero affected rows means the id does not exist or the guard above rejected
                    ' it, so no fiscal movement is registered and nothing is committed.
                    If filas <> 1 Then
                        ' El documento ya tiene otro UUID (o no existe): no se toca.
                        Return False
                    End If
                    ' The voucher type is read from the stamped XML by regex. When the attribute
                    ' is missing, the empty match makes the movement below record "I".
                    Dim tipoComprobante = System.Text.RegularExpressions.Regex.Match(If(r.Xml, ""), "TipoDeComprobante=""([^""]+)""").Groups(1).Value
                    Dim totalXmlR As Decimal = 0
                    ' The total is parsed with invariant culture. If the attribute is absent or
                    ' unparsable, TryParse leaves totalXmlR at 0, and that 0 is what gets
                    ' recorded.
                    Decimal.TryParse(System.Text.RegularExpressions.Regex.Match(If(r.Xml, ""), "<cfdi:Comprobante[^>]*\sTotal=""([^""]+)""").Groups(1).Value,
                                     Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, totalXmlR)
                    ' The fiscal movement shares the transaction with the UPDATE, so both are
                    ' committed together or neither is.
                    IntegridadModulosPos.RegistrarMovimientoFiscal(cn, tx, documentoId, "TIMBRADO", r.Uuid, r.FacturamaId, If(tipoComprobante = "", "I", tipoComprobante), "TIMBRADO", totalXmlR, Nothing, Nothing, r.Xml, usuarioId)
                    tx.Commit()
                End Using
            End Using
            ' Log failures are swallowed, so a stamp that has already been committed is still
            ' reported as rescued.
            Try
                Bitacora.RegistrarBitacora("TIMBRAR_CFDI", "ven_documentos", documentoId, "UUID " & r.Uuid & " (rescatado: la transaccion normal fallo)")
            Catch
            End Try
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>Genera y timbra un CFDI de tipo Pago (REP, Tipo "P") para un
    ''' cobro ya guardado (DE0101 CXC_COBRO) que tiene facturas aplicadas con
    ''' CFDI timbrado. Soporta UNA sola forma de pago por complemento -- retorna
    ''' un error claro si el cobro usa mas de una forma de pago distinta.</summary>
    Public Function TimbrarComplementoPago(documentoCobroId As Long, usuarioId As Integer) As ResultadoTimbradoDTO
        ' Every read, the final UPDATE and the fiscal movement run on this one connection and
        ' transaction.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                ' Declared outside the Try so the Catch block can see whether Facturama already
                ' issued a stamp before the exception.
                Dim resultado As ResultadoTimbradoDTO = Nothing
                Try
                    ' 1) Leer el cobro y validar que tenga qué complementar, y
                    ' traer tambien empresa/cliente/fecha/serie/folio para el JSON.
                    Dim empresaId As Integer
                    Dim clienteId As Integer
                    Dim fechaCobro As DateTime
                    Dim monedaId As Integer
                    Dim folioCobro As Long
                    Dim uuidExistenteCobro As String
                    Dim serieCobro As String
                    ' FOR UPDATE holds the collection row for the whole transaction. A concurrent
                    ' call for the same collection waits here, then sees the UUID written by the
                    ' first call and stops at the check below.
                    Using cmd As New Npgsql.NpgsqlCommand("SELECT s.empresa_id, d.cliente_id, d.fecha, d.moneda_id, d.folio, d.cfdi_uuid, td.codigo, COALESCE(d.serie,'') FROM ven_documentos d INNER JOIN sis_sucursales s ON s.id=d.sucursal_id INNER JOIN ven_tipos_documento td ON td.id=d.tipo_documento_id WHERE d.id=@id FOR UPDATE", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", documentoCobroId)
                        Using r = cmd.ExecuteReader()
                            If Not r.Read() Then Throw New InvalidOperationException("Cobro no encontrado.")
                            ' Only documents whose type code is DE0101 are accepted as
                            ' collections.
                            If r.GetString(6) <> "DE0101" Then Throw New InvalidOperationException("Este documento no es un cobro (CXC_COBRO) -- no se puede generar complemento de pago.")
                            empresaId = r.GetInt32(0)
                            If r.IsDBNull(1) Then Throw New InvalidOperationException("Este cobro no tiene cliente asociado.")
                            clienteId = r.GetInt32(1)
                            fechaCobro = r.GetDateTime(2)
                            monedaId = r.GetInt32(3)
                            folioCobro = r.GetInt64(4)
                            uuidExistenteCobro = If(r.IsDBNull(5), Nothing, r.GetString(5))
                            serieCobro = r.GetString(7)
                        End Using
                    End Using
                    ' A collection can carry only one complement, so any existing UUID aborts
                    ' before anything is sent to Facturama.
                    If Not String.IsNullOrWhiteSpace(uuidExistenteCobro) Then
                        Throw New InvalidOperationException("Este cobro ya tiene un complemento de pago timbrado (UUID " & uuidExistenteCobro & ").")
                    End If

                    ' 2) Forma de pago SAT del cobro (numerario) -- si hay mas de
                    ' una forma de pago distinta en el mismo cobro, no soportado.
                    Dim formasDistintas As New List(Of String)
                    Using cmd As New Npgsql.NpgsqlCommand("SELECT DISTINCT fp.clave_sat FROM ven_documentos_pagos dp INNER JOIN cat_formas_pago fp ON fp.id=dp.forma_pago_id WHERE dp.documento_id=@id", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", documentoCobroId)
                        Using r = cmd.ExecuteReader()
                            While r.Read()
                                ' A payment form without a SAT key is counted as "99". DISTINCT is
                                ' applied in SQL before this mapping takes place.
                                formasDistintas.Add(If(r.IsDBNull(0), "99", r.GetString(0)))
                            End While
                        End Using
                    End Using
                    ' Exactly one distinct SAT key is required, because the complement emits a
                    ' single Payments entry with one PaymentForm.
                    If formasDistintas.Count = 0 Then Throw New InvalidOperationException("Este cobro no tiene formas de pago capturadas.")
                    If formasDistintas.Count > 1 Then Throw New InvalidOperationException("Este cobro usa mas de una forma de pago -- timbrar complemento de pago con formas de pago mixtas todavia no esta soportado.")
                    Dim formaPagoSat = formasDistintas(0)

                    ' 3) Facturas aplicadas a este cobro que ya estan timbradas.
                    Dim aplicaciones As New List(Of (Id As Long, DocumentoCargoId As Long, Uuid As String, Folio As String, Aplicado As Decimal, CargoTotal As Decimal, CargoImpuestoTotal As Decimal, CargoSubtotal As Decimal))
                    ' Applications are ordered by id, so related documents follow the order in
                    ' which they were applied. Rows whose invoice has no UUID are skipped by the
                    ' IsDBNull check.
                    Using cmd As New Npgsql.NpgsqlCommand("SELECT a.id, a.documento_cargo_id, d.cfdi_uuid, d.folio, a.importe_aplicado, d.total, d.impuesto_total, d.subtotal, td.codigo, COALESCE(d.serie,'') FROM cxc_documentos_aplicaciones a INNER JOIN ven_documentos d ON d.id=a.documento_cargo_id INNER JOIN ven_tipos_documento td ON td.id=d.tipo_documento_id WHERE a.documento_pago_id=@id ORDER BY a.id", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", documentoCobroId)
                        Using r = cmd.ExecuteReader()
                            While r.Read()
                                If Not r.IsDBNull(2) Then
                                    ' The folio is built from the invoice's serie (column 9) and
                                    ' folio number through FolioDocumento.Formatear.
                                    aplicaciones.Add((r.GetInt64(0), r.GetInt64(1), r.GetString(2), FolioDocumento.Formatear(r.GetString(9), r.GetInt64(3)), r.GetDecimal(4), r.GetDecimal(5), r.GetDecimal(6), r.GetDecimal(7)))
                                End If
                            End While
                        End Using
                    End Using
                    ' If all applied invoices are unstamped, the list is empty and the method
                    ' stops before any Facturama call.
                    If aplicaciones.Count = 0 Then Throw New InvalidOperationException("Ninguna de las facturas aplicadas en este cobro tiene CFDI timbrado -- no hay nada que complementar.")

                    ' 4) Nombres de casilla de impuesto del renglon para Facturama.
                    ' El IVA Exento se mapea al nombre "IVA Exento".
                    Dim nombresImp = ObtenerNombresCasillasImpuesto(cn, tx, empresaId)

                    ' 5) JSON del complemento -- un Related por aplicacion.
                    Dim hayRetencionesEnFacturas As Boolean
                    ' to_regclass yields NULL when the table does not exist, so all retention
                    ' handling below depends on fis_retenciones_cfdi being present in this
                    ' database.
                    Using cmdR As New Npgsql.NpgsqlCommand("SELECT to_regclass('fis_retenciones_cfdi') IS NOT NULL", cn, tx)
                        hayRetencionesEnFacturas = CBool(cmdR.ExecuteScalar())
                    End Using
                    ' When the retention table exists, payment documents registered there as
                    ' ajuste_documento_id are excluded from the partiality count. Only the
                    ' partiality query uses this filter, not the accumulated amount.
                    Dim filtroAjusteFecha As String = If(hayRetencionesEnFacturas, " AND a2.documento_pago_id NOT IN (SELECT ajuste_documento_id FROM fis_retenciones_cfdi WHERE ajuste_documento_id IS NOT NULL)", "")

                    Dim relatedDocuments As New List(Of Object)()
                    Dim sumaMontos As Decimal = 0

                    ' Each application becomes its own related document, even when two
                    ' applications point to the same invoice.
                    For Each ap In aplicaciones
                        ' 5.1) NumParcialidad -- cuenta los *cobros* distintos (todas
                        ' las aplicaciones que compartan mismo cobro y factura cuentan
                        ' como una sola parcialidad) desde el inicio.
                        Dim numParcialidad As Integer
                        ' Counts distinct payment documents for this invoice among applications
                        ' with id up to and including this one. Example: applications 10
                        ' (collection A), 15 (collection B) and 20 (collection B) give partiality
                        ' 2 for application 20.
                        Using cmd As New Npgsql.NpgsqlCommand("SELECT COUNT(DISTINCT a2.documento_pago_id) FROM cxc_documentos_aplicaciones a2 WHERE a2.documento_cargo_id=@f AND a2.id<=@id" & filtroAjusteFecha, cn)
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@f", ap.DocumentoCargoId)
                            cmd.Parameters.AddWithValue("@id", ap.Id)
                            numParcialidad = Convert.ToInt32(cmd.ExecuteScalar())
                        End Using
                        ' 5.2) Acumulado de cobros ANTERIORES (aplicaciones previas a
                        ' esta en la misma factura).
                        Dim acumuladoPrevio As Decimal
                        ' Sums only strictly earlier applications on the same invoice, with no
                        ' adjustment filter. Example: earlier applications of 300 and 200 give an
                        ' accumulated 500.
                        Using cmd As New Npgsql.NpgsqlCommand("SELECT COALESCE(SUM(a2.importe_aplicado),0) FROM cxc_documentos_aplicaciones a2 WHERE a2.documento_cargo_id=@f AND a2.id<@id", cn)
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@f", ap.DocumentoCargoId)
                            cmd.Parameters.AddWithValue("@id", ap.Id)
                            acumuladoPrevio = Convert.ToDecimal(cmd.ExecuteScalar())
                        End Using
                        ' 5.3) Retenciones vigentes de la factura, agrupadas por
                        ' impuesto y tasa.
                        Dim retParc As New List(Of (Impuesto As String, Tasa As Decimal, Base As Decimal, Importe As Decimal))
                        If hayRetencionesEnFacturas Then
                            ' Only rows marked vigente are used. Base and amount are summed per
                            ' tax and rate, so repeated lines collapse into one retention entry.
                            Using cmd As New Npgsql.NpgsqlCommand("SELECT impuesto, tasa, SUM(base), SUM(importe) FROM fis_retenciones_cfdi WHERE documento_id=@f AND vigente GROUP BY impuesto, tasa ORDER BY impuesto, tasa", cn, tx)
                                cmd.Parameters.AddWithValue("@f", ap.DocumentoCargoId)
                                Using r = cmd.ExecuteReader()
                                    While r.Read()
                                        retParc.Add((r.GetString(0), r.GetDecimal(1), r.GetDecimal(2), r.GetDecimal(3)))
                                    End While
                                End Using
                            End Using
                        End If
                        ' 5.4) DebtBalance -- saldo de la factura *antes* de este
                        ' pago: total menos los cobros anteriores. La proporcion de
                        ' impuestos se calcula sobre el total menos las retenciones.
                        Dim sumaRetParc As Decimal = retParc.Sum(Function(x) x.Importe)
                        ' Example: an invoice total of 1160 with 40 in retentions gives 1120,
                        ' which is the denominator for the tax proportion.
                        Dim saldoConRetenciones As Decimal = ap.CargoTotal - sumaRetParc
                        ' Example: 1160 total minus 500 previously applied gives a previous
                        ' balance of 660. Retentions are not subtracted here.
                        Dim debtBalance As Decimal = ap.CargoTotal - acumuladoPrevio
                        ' Example: 660 minus a current application of 300 leaves an unpaid balance
                        ' of 360. A negative result is reported as 0 when the JSON is built.
                        Dim impSaldoInsoluto As Decimal = debtBalance - ap.Aplicado

                        ' Every amount is rounded to two decimals and formatted with invariant
                        ' culture, so Facturama always receives a dot as the decimal separator.
                        ' Currency and payment method are fixed for every related document.
                        Dim doc As New Dictionary(Of String, Object) From {
                            {"Uuid", ap.Uuid},
                            {"Folio", ap.Folio},
                            {"Currency", "MXN"},
                            {"PaymentMethod", "PPD"},
                            {"PartialityNumber", numParcialidad.ToString()},
                            {"PreviousBalanceAmount", Math.Round(debtBalance, 2).ToString("F2", Globalization.CultureInfo.InvariantCulture)},
                            {"AmountPaid", Math.Round(ap.Aplicado, 2).ToString("F2", Globalization.CultureInfo.InvariantCulture)},
                            {"ImpSaldoInsoluto", Math.Round(Math.Max(0D, impSaldoInsoluto), 2).ToString("F2", Globalization.CultureInfo.InvariantCulture)}
                        }

                        ' A nonzero transferred tax on the invoice selects TaxObject "02" with a
                        ' tax breakdown. Otherwise the document gets no Taxes list, and retentions
                        ' are not emitted for it either.
                        If ap.CargoImpuestoTotal <> 0 Then
                            ' Caso IVA normal: hay impuesto trasladado en el cargo.
                            doc("TaxObject") = "02"
                            ' Proportion is the applied amount over total minus retentions, or
                            ' over the total when that difference is 0. Example: 300 / 1120 ≈
                            ' 0.267857.
                            Dim proporcion As Decimal = ap.Aplicado / If(saldoConRetenciones <> 0, saldoConRetenciones, ap.CargoTotal)
                            Dim impuestos As New List(Of Object)
                            ' Desglose por casilla de impuesto del renglon (1 a 5) --
                            ' bases e importes proporcionales a lo que representa el
                            ' pago respecto al saldo del cargo. Las retenciones siguen
                            ' aparte, abajo.
                            Dim sqlOtrosImp As String = SqlOtrosTrasladadosRenglon("dd")
                            ' Each invoice line has up to five tax slots. Slot 1 uses unsuffixed
                            ' columns such as impuesto_importe, and slots 2 to 5 use
                            ' impuesto2_importe through impuesto5_importe.
                            For n As Integer = 1 To 5
                                Dim importeImp As Decimal = 0, tasaImp As Decimal = 0, baseImp As Decimal = 0, catTipoI As String = "", catTipoFI As String = "Tasa"
                                ' For one slot, this sums tax amounts and net line amounts across
                                ' the invoice lines that use that slot. For IVA slots, the
                                ' SqlOtrosTrasladadosRenglon expression is added to the base, with
                                ' the joins from SqlJoinsImpuestosRenglon. The highest absolute
                                ' rate stands in for the slot's rate.
                                Using cmdI As New Npgsql.NpgsqlCommand("SELECT COALESCE(SUM(dd.impuesto" & If(n = 1, "", n.ToString) & "_importe),0), COALESCE(MAX(ABS(dd.impuesto" & If(n = 1, "", n.ToString) & "_tasa)),0), COALESCE(SUM(dd.importe_neto + CASE WHEN ic.tipo='IVA' THEN " & sqlOtrosImp & " ELSE 0 END),0), COALESCE(MAX(ic.tipo),''), COALESCE(MAX(ic.tipo_factor),'Tasa') FROM ven_documentos_detalle dd LEFT JOIN cat_impuestos ic ON ic.id = dd.impuesto" & If(n = 1, "", n.ToString) & "_id " & SqlJoinsImpuestosRenglon("dd") & " WHERE dd.documento_id=@id AND dd.impuesto" & If(n = 1, "", n.ToString) & "_id IS NOT NULL", cn)
                                    cmdI.Transaction = tx
                                    cmdI.Parameters.AddWithValue("@id", ap.DocumentoCargoId)
                                    Using r = cmdI.ExecuteReader()
                                        ' The aggregate always returns one row. When no line uses
                                        ' the slot, the COALESCE defaults leave zeros and factor
                                        ' "Tasa", so the slot is skipped below.
                                        If r.Read() Then
                                            importeImp = r.GetDecimal(0)
                                            tasaImp = r.GetDecimal(1)
                                            baseImp = r.GetDecimal(2)
                                            catTipoI = r.GetString(3)
                                            catTipoFI = r.GetString(4)
                                        End If
                                    End Using
                                End Using
                                Dim esExentoImp = String.Equals(catTipoFI, "Exento", StringComparison.OrdinalIgnoreCase)
                                ' A slot is emitted when it has a tax amount, or when it is exempt
                                ' but still has a base.
                                If importeImp <> 0 OrElse (esExentoImp AndAlso baseImp <> 0) Then
                                    Dim esCuotaImp = String.Equals(catTipoFI, "Cuota", StringComparison.OrdinalIgnoreCase)
                                    ' Exempt slots always report amount 0 and rate 0 under
                                    ' NombreFacturamaIvaExento. Other slots take their name from
                                    ' nombresImp, which is zero-based, hence n - 1. Example: an
                                    ' amount of 160 at proportion 0.267857 gives 42.86.
                                    Dim importeP = If(esExentoImp, 0D, Math.Round(importeImp * proporcion, 2))
                                    Dim baseP = Math.Round(baseImp * proporcion, 2)
                                    impuestos.Add(New With {Key .Total = importeP, Key .Name = If(esExentoImp, NombreFacturamaIvaExento, nombresImp(n - 1)), Key .Base = baseP, Key .Rate = If(esExentoImp, 0D, tasaImp), Key .IsRetention = False, Key .IsQuota = esCuotaImp})
                                End If
                            Next
                            ' Retentions are scaled by the same proportion for base and amount,
                            ' but their rate is passed unchanged. Example: a retention of 40 at
                            ' proportion 0.267857 gives 10.71.
                            For Each ret In retParc
                                impuestos.Add(New Dictionary(Of String, Object) From {
                                    {"Total", Math.Round(ret.Importe * proporcion, 2)},
                                    {"Name", ret.Impuesto},
                                    {"Base", Math.Round(ret.Base * proporcion, 2)},
                                    {"Rate", ret.Tasa},
                                    {"IsRetention", True},
                                    {"IsQuota", False}
                                })
                            Next
                            doc("Taxes") = impuestos
                        Else
                            ' Invoices without transferred tax get TaxObject from the
                            ' FormaEfectivoSat constant and carry no Taxes entry.
                            doc("TaxObject") = FormaEfectivoSat
                        End If

                        relatedDocuments.Add(doc)
                        ' The running sum of applied amounts becomes the payment Amount in the
                        ' JSON and the total of the fiscal movement.
                        sumaMontos += ap.Aplicado
                    Next

                    ' 6) Emisor y receptor -- datos fiscales de la empresa y
                    ' RFC/regimen/CP del cliente.
                    Dim emisor = ObtenerDatosEmisor(cn, tx, empresaId)
                    ' Facturama credentials are added to the issuer data, which EnviarAFacturama
                    ' receives along with the JSON.
                    CompletarCredencialesFacturama(cn, tx, emisor)

                    Dim clienteNombre As String
                    Dim clienteRfc As String
                    Dim clienteRegimenFiscal As String
                    Dim clienteCpFiscal As String
                    Using cmd As New Npgsql.NpgsqlCommand("SELECT COALESCE(razon_social, nombre), rfc, regimen_fiscal, cp_fiscal FROM cat_clientes WHERE id=@c", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@c", clienteId)
                        Using r = cmd.ExecuteReader()
                            If Not r.Read() Then Throw New InvalidOperationException("Cliente no encontrado.")
                            clienteNombre = r.GetString(0)
                            clienteRfc = If(r.IsDBNull(1), "", r.GetString(1))
                            clienteRegimenFiscal = If(r.IsDBNull(2), "", r.GetString(2))
                            clienteCpFiscal = If(r.IsDBNull(3), "", r.GetString(3))
                        End Using
                    End Using
                    ' RFC, fiscal regime and fiscal postal code are each required; any one of them
                    ' blank aborts before the Facturama call.
                    If String.IsNullOrWhiteSpace(clienteRfc) OrElse String.IsNullOrWhiteSpace(clienteRegimenFiscal) OrElse String.IsNullOrWhiteSpace(clienteCpFiscal) Then
                        Throw New InvalidOperationException("El cliente no tiene RFC/regimen fiscal/CP fiscal completos (Catalogos > Clientes > Datos fiscales CFDI).")
                    End If

                    ' The collection's date, serie and folio identify the payment, and sumaMontos
                    ' is its amount.
                    Dim jsonComplemento = ConstruirJsonComplementoPago(emisor, clienteNombre, clienteRfc, clienteRegimenFiscal, clienteCpFiscal, formaPagoSat, fechaCobro, sumaMontos, relatedDocuments, folioCobro, serieCobro)
                    ' Stamping happens before the UPDATE and commit. A failure after a successful
                    ' stamp rolls back the UPDATE, and the issued stamp is then saved through
                    ' RescatarTimbre.
                    resultado = EnviarAFacturama(cn, emisor, jsonComplemento, 0L)
                    ' Only a successful stamp is persisted. The UPDATE needs no UUID guard here
                    ' because the row lock and the earlier check already ensured the UUID was
                    ' empty.
                    If resultado.Exitoso Then
                        Using cmd As New Npgsql.NpgsqlCommand("UPDATE ven_documentos SET cfdi_uuid=@uuid, cfdi_facturama_id=@facid, cfdi_estatus='TIMBRADO', cfdi_fecha_timbrado=NOW(), cfdi_xml=@xml, cfdi_pdf=@pdf WHERE id=@id", cn)
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@uuid", resultado.Uuid)
                            cmd.Parameters.AddWithValue("@facid", resultado.FacturamaId)
                            cmd.Parameters.AddWithValue("@xml", resultado.Xml)
                            cmd.Parameters.AddWithValue("@pdf", If(Not String.IsNullOrEmpty(resultado.PdfBase64), Convert.FromBase64String(resultado.PdfBase64), CType(DBNull.Value, Object)))
                            cmd.Parameters.AddWithValue("@id", documentoCobroId)
                            cmd.ExecuteNonQuery()
                        End Using
                        ' The movement is recorded as type "P" with the total of applied amounts,
                        ' inside the same transaction as the UUID write.
                        IntegridadModulosPos.RegistrarMovimientoFiscal(cn, tx, documentoCobroId, "TIMBRADO", resultado.Uuid, resultado.FacturamaId, "P", "TIMBRADO", sumaMontos, Nothing, Nothing, resultado.Xml, usuarioId)
                        tx.Commit()
                        ' Log failures after the commit are ignored, so they cannot turn a
                        ' committed stamp into an error result.
                        Try
                            Bitacora.RegistrarBitacora("TIMBRAR_COMPLEMENTO_PAGO", "ven_documentos", documentoCobroId, "UUID " & resultado.Uuid & " (" & aplicaciones.Count & " factura(s))")
                        Catch
                        End Try
                    Else
                        ' A rejected stamp writes nothing, and Facturama's result, including its
                        ' error, is returned as is.
                        tx.Rollback()
                    End If
                    Return resultado
                Catch ex As Exception
                    tx.Rollback()
                    ' RescatarTimbre is called without a UUID to replace, so it writes the stamp
                    ' only when the collection still has no UUID. When it succeeds, the successful
                    ' result is returned despite the exception.
                    If resultado IsNot Nothing AndAlso resultado.Exitoso AndAlso RescatarTimbre(documentoCobroId, resultado, usuarioId) Then Return resultado
                    ' Without a stamp to rescue, the exception message becomes the returned error
                    ' instead of propagating.
                    Return New ResultadoTimbradoDTO() With {.Exitoso = False, .MensajeError = ex.Message}
                End Try
            End Using
        End Using
    End Function

    ' Folio del CFDI -- con serie cuando la hay; sin serie queda solo el numero.
    Private Function FolioCfdi(serie As String, folio As Long) As String
        ' Delegates to FolioDocumento.Formatear, which produces the same folio format the listing
        ' queries build in SQL.
        Return FolioDocumento.Formatear(serie, folio)
    End Function

    ''' <summary>Construye el JSON de Facturama (Type "P", complemento de pago)
    ''' a partir de los datos traidos de la BD.</summary>
    Private Function ConstruirJsonComplementoPago(emisor As DatosEmisorDTO, clienteNombre As String, clienteRfc As String, clienteRegimenFiscal As String, clienteCpFiscal As String, formaPagoSat As String, fechaPago As DateTime, montoPago As Decimal, relatedDocuments As List(Of Object), folio As Long, serie As String) As String
        ' The payment date is written in ISO form without a time-zone offset, and the amount is
        ' rounded to two decimals with invariant culture.
        Dim pago As New Dictionary(Of String, Object) From {
            {"Date", fechaPago.ToString("yyyy-MM-ddTHH:mm:ss")},
            {"PaymentForm", formaPagoSat},
            {"Amount", Math.Round(montoPago, 2).ToString("F2", Globalization.CultureInfo.InvariantCulture)},
            {"Currency", "MXN"},
            {"RelatedDocuments", relatedDocuments}
        }

        ' The receiver's name and RFC are upper-cased, its CFDI use is fixed to "CP01", and the
        ' complement holds exactly one payment.
        Dim cfdi As New Dictionary(Of String, Object) From {
            {"CfdiType", "P"},
            {"Folio", FolioCfdi(serie, folio)},
            {"ExpeditionPlace", emisor.CodigoPostal},
            {"Issuer", IssuerFacturama(emisor)},
            {"Receiver", New With {.Name = clienteNombre.ToUpperInvariant(), .Rfc = clienteRfc.ToUpperInvariant(), .FiscalRegime = clienteRegimenFiscal, .CfdiUse = "CP01", .TaxZipCode = clienteCpFiscal}},
            {"Complemento", New Dictionary(Of String, Object) From {
                {"Payments", New Object() {pago}}
            }}
        }

        ' Anonymous types and dictionaries serialize with their property names or keys as JSON
        ' field names.
        Return JsonSerializer.Serialize(cfdi)
    End Function

    ''' <summary>Consulta de CFDI por rango de fecha de timbrado -- solo incluye
    ''' documentos que intentaron timbrarse (cfdi_estatus no nulo).</summary>
    Public Function ObtenerConsultaCfdi(sucursalId As Integer?, estatus As String, desde As DateTime, hasta As DateTime, Optional cajaId As Integer? = Nothing) As DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim dt As New DataTable()
            ' The reported total subtracts retentions, and DE0101 rows are labelled as payment
            ' complements. The date window ends before hasta plus one day, so the whole last day
            ' is included; for example desde = hasta = day D covers D 00:00 up to, but not
            ' including, D+1 00:00.
            Dim sql = "SELECT d.id, d.cfdi_fecha_timbrado, " & _
                "CASE WHEN td.codigo='DE0101' THEN 'Complemento de Pago' ELSE td.nombre END tipo, " & FolioDocumento.FragmentoSql("d") & " folio, " & _
                "s.nombre sucursal, COALESCE(c.nombre,'Publico en general') cliente, " & _
                "d.total - COALESCE(d.retencion_total,0) AS total, d.cfdi_uuid, d.cfdi_estatus" & ImpresionesCfdiPos.ColumnasSql("d") & vbCrLf & _
                "FROM ven_documentos d" & vbCrLf & _
                "INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id" & vbCrLf & _
                "INNER JOIN sis_sucursales s ON s.id = d.sucursal_id" & vbCrLf & _
                "LEFT JOIN cat_clientes c ON c.id = d.cliente_id" & vbCrLf & _
                "WHERE d.cfdi_estatus IS NOT NULL AND d.cfdi_fecha_timbrado >= @desde AND d.cfdi_fecha_timbrado < (@hasta + INTERVAL '1 DAY')"
            ' Any branch value, including 0, filters by branch here. Each optional filter adds its
            ' parameter below under the same condition, so the two must be changed together.
            If sucursalId.HasValue Then sql &= " AND d.sucursal_id=@s"
            ' A cash register filter of 0 or less means all registers.
            If cajaId.HasValue AndAlso cajaId.Value > 0 Then sql &= " AND d.caja_sesion_id IN (SELECT id FROM ven_caja_sesiones WHERE caja_id=@caja)"
            If Not String.IsNullOrEmpty(estatus) Then sql &= " AND d.cfdi_estatus=@estatus"
            ' Adds the company restriction from the current session on top of the branch join.
            sql &= Sesion.FragmentoFiltroEmpresa("s.empresa_id", False)
            sql &= " ORDER BY d.cfdi_fecha_timbrado DESC"
            Using da As New Npgsql.NpgsqlDataAdapter(sql, cn)
                ' Only the date parts are passed, so any time component of the arguments is
                ' ignored.
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                If cajaId.HasValue AndAlso cajaId.Value > 0 Then da.SelectCommand.Parameters.AddWithValue("@caja", cajaId.Value)
                If sucursalId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@s", sucursalId.Value)
                If Not String.IsNullOrEmpty(estatus) Then da.SelectCommand.Parameters.AddWithValue("@estatus", estatus)
                da.Fill(dt)
            End Using
            Return dt
        End Using
    End Function

    ''' <summary>Cobros (CXC_COBRO) elegibles para timbrar complemento de pago --
    ''' solo los que todavia NO tienen UUID (cfdi_uuid nulo), no estan cancelados
    ''' y tienen al menos una factura aplicada ya timbrada.</summary>
    Public Function ObtenerCobrosPorComplementarPago(sucursalId As Integer?, desde As DateTime, hasta As DateTime) As DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim dt As New DataTable()
            ' Eligible collections are DE0101 documents without a UUID, not cancelled, and with at
            ' least one applied invoice that already has a UUID, which is the same condition
            ' TimbrarComplementoPago requires.
            Dim sql = "SELECT d.id, d.fecha, " & FolioDocumento.FragmentoSql("d") & " folio, s.nombre sucursal, COALESCE(c.nombre,'') cliente, d.total" & vbCrLf &
                "FROM ven_documentos d" & vbCrLf &
                "INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id" & vbCrLf &
                "INNER JOIN sis_sucursales s ON s.id = d.sucursal_id" & vbCrLf &
                "LEFT JOIN cat_clientes c ON c.id = d.cliente_id" & vbCrLf &
                "WHERE td.codigo='DE0101' AND d.cfdi_uuid IS NULL AND d.estatus <> 'CANCELADO'" & vbCrLf &
                "AND EXISTS (SELECT 1 FROM cxc_documentos_aplicaciones a INNER JOIN ven_documentos fac ON fac.id=a.documento_cargo_id WHERE a.documento_pago_id=d.id AND fac.cfdi_uuid IS NOT NULL)" & vbCrLf &
                "AND d.fecha >= @desde AND d.fecha < (@hasta + INTERVAL '1 DAY')"
            ' Unlike the CFDI query, a branch value of 0 here means all branches.
            If sucursalId.HasValue AndAlso sucursalId.Value > 0 Then sql &= " AND d.sucursal_id=@s"
            sql &= Sesion.FragmentoFiltroEmpresa("s.empresa_id", False)
            sql &= " ORDER BY d.fecha DESC"
            Using da As New Npgsql.NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                If sucursalId.HasValue AndAlso sucursalId.Value > 0 Then da.SelectCommand.Parameters.AddWithValue("@s", sucursalId.Value)
                da.Fill(dt)
            End Using
            Return dt
        End Using
    End Function

    ''' <summary>Catalogo de uso de CFDI (c_UsoCFDI) -- valida que la clave exista
    ''' y esté activa, y que el permiso fiscal coincida con el tipo de personalidad
    ''' del receptor (fisica/moral por longitud de RFC). Retorna la clave normalizada
    ''' (en mayusculas, como se guarda en BD).</summary>
    Public Function ValidarUsoCfdi(cn As Npgsql.NpgsqlConnection, tx As Npgsql.NpgsqlTransaction, usoCfdi As String, clienteId As Integer?) As String
        ' The key is trimmed and upper-cased before lookup. An empty or Nothing key returns "" at
        ' once, with no catalog or client check.
        Dim clave = (If(usoCfdi, "")).Trim().ToUpperInvariant()
        If clave = "" Then Return "" ' opcional -- si queda vacio se guarda vacio.

        Dim descripcion As String
        Dim aplicaFisica As Boolean
        Dim aplicaMoral As Boolean
        ' Only active catalog keys are found. The key is read back as text, so the returned value
        ' is the one stored in the catalog.
        Using cmd As New Npgsql.NpgsqlCommand("SELECT clave::text, descripcion, aplica_fisica, aplica_moral FROM cat_sat_uso_cfdi WHERE clave=@c AND activo=true", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@c", clave)
            Using r = cmd.ExecuteReader()
                If Not r.Read() Then Throw New InvalidOperationException("El uso de CFDI """ & clave & """ no existe en el catalogo del SAT (o esta inactivo).")
                clave = r.GetString(0)
                descripcion = r.GetString(1)
                aplicaFisica = r.GetBoolean(2)
                aplicaMoral = r.GetBoolean(3)
            End Using
        End Using

        ' The personality check runs only for a given client and a key that applies to at least
        ' one kind of taxpayer.
        If clienteId.HasValue Then
            If aplicaFisica OrElse aplicaMoral Then
                Dim rfc As String
                Using cmd As New Npgsql.NpgsqlCommand("SELECT COALESCE(rfc,'') FROM cat_clientes WHERE id=@c", cn)
                    cmd.Transaction = tx
                    cmd.Parameters.AddWithValue("@c", clienteId.Value)
                    ' ExecuteScalar yields Nothing when the client does not exist, and
                    ' Convert.ToString turns that into "", which passes both length checks below.
                    rfc = Convert.ToString(cmd.ExecuteScalar()).Trim()
                End Using
                ' A 12-character RFC is treated as a legal entity and a 13-character one as an
                ' individual. Any other length, including empty, passes without an error.
                If rfc.Length = 12 AndAlso Not aplicaMoral Then
                    Throw New InvalidOperationException("El uso " & clave & " (" & descripcion & ") no aplica a personas morales, y el RFC del cliente (" & rfc & ") es de persona moral.")
                ElseIf rfc.Length = 13 AndAlso Not aplicaFisica Then
                    Throw New InvalidOperationException("El uso " & clave & " (" & descripcion & ") no aplica a personas fisicas, y el RFC del cliente (" & rfc & ") es de persona fisica.")
                End If
            End If
        End If

        ' Returns the catalog's form of the key, so callers store exactly what the catalog holds.
        Return clave
    End Function

End Module
