' Builds a preview of the CFDI that would replace an already stamped sales document, without
' modifying the original. PreviaConCopia reads the current CFDI and the next folio of its series,
' then checks that the document can be substituted. It writes the new CFDI onto a committed copy,
' optionally reprices that copy to keep the old total, and runs the stamping path without email to
' fill the preview DTO. It then reads line observations and remission links from the copy and
' deletes the copy in a Finally block. TextoPrevia renders the filled DTO as readable text.
' ConstruirJsonCfdi serializes the stamping request body from issuer, receiver and line data.
Imports System.Globalization
Imports System.Text
Imports System.Text.Json
Imports Npgsql

Partial Public Module FacturacionElectronicaPos


#Region "Previa y sustitucion de CFDI (preseleccionar, modificar, sustituir antes de timbrar)"

    ''' <summary>Previa con COPIA: escribe el nuevo CFDI sobre una copia, la timbra sin correo para leer la previa y la devuelve; la copia se borra al terminar (try/finally), el original no se toca.</summary>
    Private Function PreviaConCopia(documentoId As Long, usuarioId As Integer, obs As List(Of ObservacionPartidaDTO), correccion As CorreccionCfdiDTO) As PreviaCfdiDTO
        ' Datos del CFDI vigente y el siguiente consecutivo de la serie, que es el folio con que nacera el CFDI nuevo.
        Dim emUuid As String = "", emEstatus As String = "", emXml As String = "", nFolio As String = "", timError As String = "", vFolio As String = ""
        ' Next folio comes from the last folio of the same branch, document type and series, plus
        ' one. For example, ultimo_folio 120 gives 121, and a series with no folio row gives 1.
        Dim nFolioNuevo As Long
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Columns are UUID, status, XML, formatted folio, series and next folio. All but the
            ' last are read with GetString, so each must come back as text; the COALESCEs turn
            ' NULLs into empty strings.
            Using cm As New NpgsqlCommand("SELECT COALESCE(cfdi_uuid,''), COALESCE(cfdi_estatus,''), COALESCE(cfdi_xml,''), " & FolioDocumento.FragmentoSql("d") & ", COALESCE(serie::text,''),
  COALESCE((SELECT f.ultimo_folio FROM ven_documentos_folios f WHERE f.sucursal_id=d.sucursal_id AND f.tipo_documento_id=d.tipo_documento_id AND f.serie=d.serie),0) + 1
FROM ven_documentos d WHERE id=@id", cn)
                cm.Parameters.AddWithValue("@id", documentoId)
                Using rd As NpgsqlDataReader = cm.ExecuteReader()
                    If Not rd.Read() Then Throw New InvalidOperationException("Documento no encontrado.")
                    emUuid = rd.GetString(0)
                    emEstatus = rd.GetString(1)
                    emXml = rd.GetString(2)
                    nFolio = rd.GetString(3)
                    vFolio = rd.GetString(4)
                    ' Read through GetValue and Convert.ToInt64, so the exact numeric type
                    ' Postgres returns for the sum does not matter.
                    nFolioNuevo = Convert.ToInt64(rd.GetValue(5))
                End Using
            End Using
            ' Computed on the same open connection without a transaction. Any non-empty reason
            ' stops the preview at the check further down, before a copy is created.
            timError = PorQueSustituyeMismoFolio(cn, Nothing, documentoId)
        End Using
        ' Only a document with a UUID and status TIMBRADO proceeds. An empty status yields the
        ' message text "sin timbrar".
        If emUuid = "" OrElse emEstatus <> "TIMBRADO" Then Throw New InvalidOperationException("Solo se sustituye un CFDI vigente: este documento esta " & If(emEstatus = "", "sin timbrar", emEstatus) & ".")
        If timError <> "" Then Throw New InvalidOperationException("Cambiar la remision, la observacion del documento o conservar el total solo se hace con folio nuevo, y esta factura se retimbra sobre el mismo folio: " & timError & ".")
        Dim idCopia As Long = 0 ' ID de la COPIA sobre la que se arma el CFDI nuevo; se borra al terminar (try/finally).
        ' PrepararCopia receives this list; when it comes back non-empty, the remission-change
        ' notice is added to the preview.
        Dim remisionesCopia As New List(Of Long)
        Dim p As New PreviaCfdiDTO
        Dim nObsDoc As String = ""
        Dim avisoConserva As String = ""
        ' Collects "partida N -> remision F" lines for that notice.
        Dim txt As New List(Of String)
        Try
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                ' The copy is committed in its own transaction because the later steps receive
                ' only its id, not this connection or transaction. If PrepararCopia throws, the
                ' transaction is disposed uncommitted and idCopia stays 0, so the Finally block
                ' deletes nothing.
                Using tx As NpgsqlTransaction = cn.BeginTransaction()
                    idCopia = PrepararCopia(cn, tx, documentoId, nFolioNuevo, usuarioId, obs, correccion, False, remisionesCopia) ' Escribe el CFDI nuevo sobre la copia, sin timbrar.
                    tx.Commit()
                End Using
            End Using
            If correccion IsNot Nothing AndAlso correccion.ConservarTotal Then ' Conservar el total: el precio se ajusta sobre la COPIA. Referencia: el total del CFDI vigente.
                ' The reference total is parsed from the current CFDI's XML, not from database
                ' columns. Zero or a negative value is treated as unreadable.
                Dim totalCfdiConservado As Decimal = TotalDelXml(emXml)
                If totalCfdiConservado <= 0D Then Throw New InvalidOperationException("No se pudo leer el total del CFDI vigente.")
                avisoConserva = AjustarAlTotal(idCopia, totalCfdiConservado, usuarioId, emUuid)
            End If
            ' Arma el CFDI de la COPIA sin correo y llena la previa.
            Dim res As ResultadoTimbradoDTO = TimbrarDocumentoSinCorreo(idCopia, usuarioId, emUuid, p)
            ' A missing result and a failed result both abort, and the Finally block still removes
            ' the copy.
            If res Is Nothing OrElse Not res.Exitoso Then Throw New InvalidOperationException(If(res Is Nothing, "Sin respuesta del armado del CFDI.", res.MensajeError))
            ' Observaciones de las partidas y del documento de la COPIA, y las remisiones que ampara cada partida.
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                ' Each copy line with its observations and the folio of the remission whose line
                ' it references. The LEFT JOINs keep unreferenced lines, whose folio becomes ''.
                ' The order by renglon, id must match the order of p.Conceptos, since rows are
                ' paired by position.
                Using cd As New NpgsqlCommand("SELECT dd.renglon, COALESCE(dd.observaciones,''), COALESCE(r.folio::text,'') FROM ven_documentos_detalle dd
LEFT JOIN ven_documentos_detalle rd ON rd.id=dd.detalle_referencia_id LEFT JOIN ven_documentos r ON r.id=rd.documento_id
WHERE dd.documento_id=@id ORDER BY dd.renglon, dd.id", cn)
                    cd.Parameters.AddWithValue("@id", idCopia)
                    Using rd As NpgsqlDataReader = cd.ExecuteReader()
                        Dim i As Integer = 0
                        While rd.Read()
                            ' The i-th row is paired with the i-th concept; rows beyond the
                            ' concept count only contribute remission text.
                            If i < p.Conceptos.Count Then
                                p.Conceptos(i).Renglon = rd.GetInt32(0)
                                p.Conceptos(i).Observaciones = rd.GetString(1)
                            End If
                            If rd.GetString(2) <> "" Then txt.Add("partida " & rd.GetInt32(0) & " -> remision " & rd.GetString(2))
                            i += 1
                        End While
                    End Using
                End Using
                Using cd As New NpgsqlCommand("SELECT COALESCE(observaciones,'') FROM ven_documentos WHERE id=@id", cn)
                    cd.Parameters.AddWithValue("@id", idCopia)
                    ' Convert.ToString turns a missing row (Nothing) into an empty string.
                    nObsDoc = Convert.ToString(cd.ExecuteScalar())
                End Using
            End Using
        Finally
            ' Runs on success and on every exception after the copy exists, so the copy never
            ' outlives the preview.
            If idCopia > 0 Then BorrarCopia(idCopia, documentoId, 0, 0, "", 0L) ' Borra la COPIA, dejando solo el CFDI original.
        End Try
        ' The copy is already gone at this point; only emXml and the values already in p are used
        ' from here on.
        p.TotalCfdiVigente = TotalDelXml(emXml)
        p.FolioNuevo = FolioDocumento.Formatear(vFolio, nFolioNuevo)
        p.Folio = p.FolioNuevo
        p.ObservacionesDocumento = nObsDoc
        ' The receiver-acceptance wording depends on the current total. For example, 1,500.00
        ' gives the buzon/72-hour text, and 1,000.00 exactly gives the no-acceptance text.
        p.Cancelacion = "Se cancela el CFDI " & emUuid & " con motivo 01 (comprobante emitido con errores con relacion), apuntando al UUID nuevo. Orden: primero se timbra el nuevo relacionado (04) y despues se cancela el anterior. " & If(p.TotalCfdiVigente > 1000D, "El receptor tiene que aceptar la cancelacion en el buzon del SAT (72 horas; si no contesta, se cancela sola), salvo que se cancele dentro de las 24 horas de su emision.", "Total hasta $1,000: no requiere aceptacion del receptor.")
        ' nFolio is the current document's formatted folio, which is shown as cancelled and linked
        ' to the new one.
        p.Avisos.Add("Nace con FOLIO NUEVO " & p.FolioNuevo & " (el siguiente consecutivo); la " & nFolio & " queda cancelada en el sistema, ligada a la nueva.")
        If remisionesCopia.Count > 0 Then p.Avisos.Add("Cambia la remision que ampara: " & String.Join("; ", txt) & ". La remision anterior queda libre (sin factura).")
        ' Only one of the two notices is added. The retention-debt notice appears only when the
        ' total is not being kept and retentions are positive.
        If correccion IsNot Nothing AndAlso correccion.ConservarTotal Then
            p.Avisos.Add("Conserva el total del CFDI vigente: el precio se ajusta para que con IVA y retencion de " & p.TotalRetenidos.ToString("N2") & " de el mismo total; lo que debe el cliente no cambia (la retencion no se abona)." & If(avisoConserva <> "", " " & avisoConserva, ""))
        ElseIf p.TotalRetenidos > 0D Then
            p.Avisos.Add("Lleva retenciones por " & p.TotalRetenidos.ToString("N2") & ": al timbrar, la deuda del cliente baja en esa cantidad (abono 'Ajuste de saldo' aplicado al cargo).")
        End If
        ' Built last so that every notice added above appears in the text.
        p.Texto = TextoPrevia(p)
        Return p
    End Function

    ''' <summary>Texto legible de la previa.</summary>
    Private Function TextoPrevia(p As PreviaCfdiDTO) As String
        ' Amounts use es-MX formatting. Rates use the invariant culture with six decimals, so 0.16
        ' prints as "0.160000".
        Dim es As CultureInfo = CultureInfo.GetCultureInfo("es-MX")
        Dim t As New StringBuilder()
        t.AppendLine("PREVIA -- NO TIMBRADA").AppendLine()
        t.AppendLine("Folio " & p.Folio & " | Tipo " & p.TipoComprobante & " | " & p.MetodoPago & " / forma " & p.FormaPago & " | " & p.Moneda & If(p.CondicionesPago <> "", " | " & p.CondicionesPago, ""))
        t.AppendLine("Receptor: " & p.ReceptorNombre & " | RFC " & p.ReceptorRfc & " | regimen " & p.ReceptorRegimen & " | CP " & p.ReceptorCp & " | uso " & p.UsoCfdi)
        If p.TipoRelacion <> "" Then t.AppendLine("Relacion " & p.TipoRelacion & ": " & String.Join(", ", p.UuidsRelacionados))
        t.AppendLine()
        For Each c As PreviaConceptoDTO In p.Conceptos
            ' Quantity shows up to four decimals without trailing zeros, so 2.5 prints "2.5" and 3
            ' prints "3".
            t.AppendLine(c.ClaveSat & "  " & c.Cantidad.ToString("0.####", es) & " " & c.Unidad & "  " & c.Descripcion & "  " & c.Importe.ToString("N2", es) & "  (objeto " & c.ObjetoImpuesto & ")")
            For Each im As PreviaImpuestoDTO In c.Impuestos
                t.AppendLine("    " & If(im.Retencion, "Retencion ", "Traslado  ") & im.Impuesto & "  base " & im.Base.ToString("N2", es) & "  tasa " & im.Tasa.ToString("0.000000", CultureInfo.InvariantCulture) & "  = " & im.Importe.ToString("N2", es) & If(im.Regla <> "", "  [" & im.Regla & "]", ""))
            Next
            If c.Observaciones <> "" Then t.AppendLine("    Observaciones (PDF): " & c.Observaciones)
        Next
        t.AppendLine()
        ' Discount appears only when non-zero.
        t.AppendLine("Subtotal " & p.Subtotal.ToString("N2", es) & If(p.Descuento = 0D, "", " | Descuento " & p.Descuento.ToString("N2", es)) & " | Trasladados " & p.TotalTrasladados.ToString("N2", es) & " | Retenidos " & p.TotalRetenidos.ToString("N2", es))
        ' The current CFDI's total is appended only when it is non-zero, which lets the two totals
        ' be compared side by side.
        t.AppendLine("TOTAL " & p.Total.ToString("N2", es) & If(p.TotalCfdiVigente = 0D, "", "   (el CFDI vigente dice " & p.TotalCfdiVigente.ToString("N2", es) & ")"))
        If Not String.IsNullOrEmpty(p.ObservacionesDocumento) Then t.AppendLine("Observaciones del documento (PDF): " & p.ObservacionesDocumento)
        If p.Cancelacion <> "" Then t.AppendLine().AppendLine(p.Cancelacion)
        ' Each notice is preceded by a blank line and a "* " bullet.
        For Each av As String In p.Avisos : t.AppendLine().Append("* ").AppendLine(av) : Next
        ' TrimEnd drops the final line break left by AppendLine.
        Return t.ToString().TrimEnd()
    End Function

    ''' <summary>True si el documento original o alguna de las remisiones que amparaba esta ABIERTO con saldo pendiente.</summary>
    Private Function ReferenciaConSaldo(cn As NpgsqlConnection, tx As NpgsqlTransaction, documentoId As Long) As Boolean
        ' Two sources feed the IN list: the header's documento_referencia_id, and the documents
        ' owning the lines that this document's lines reference. UNION removes duplicates, and a
        ' match counts only if it is ABIERTO with saldo above zero.
        Using cm As New NpgsqlCommand("SELECT EXISTS (SELECT 1 FROM ven_documentos o WHERE o.estatus='ABIERTO' AND o.saldo > 0 AND o.id IN (  SELECT documento_referencia_id FROM ven_documentos WHERE id=@id AND documento_referencia_id IS NOT NULL  UNION SELECT r.documento_id FROM ven_documentos_detalle dd JOIN ven_documentos_detalle r ON r.id = dd.detalle_referencia_id WHERE dd.documento_id=@id))", cn)
            cm.Transaction = tx : cm.Parameters.AddWithValue("@id", documentoId)
            Return CBool(cm.ExecuteScalar())
        End Using
    End Function

#End Region

    ''' <summary>Arma el JSON del CFDI que se manda a Facturama.</summary>
    Private Function ConstruirJsonCfdi(cfdiType As String, emisor As DatosEmisorDTO, clienteNombre As String, clienteRfc As String, clienteRegimenFiscal As String, clienteCpFiscal As String, clienteUsoCfdi As String, metodoPago As String, formaPagoSat As String, renglones As List(Of RenglonCfdiDTO), uuidsRelacionados As List(Of String), tipoRelacion As String, esFacturaGlobal As Boolean, fechaDocumento As Date, nodoCartaPorte As Object, monedaCodigo As String, tipoCambio As Decimal, folio As Long, serie As String, Optional condicionesPago As String = Nothing) As String
        Dim items As New List(Of Object)
        For Each renglon In renglones
            ' (IvaExento) El desglose exento va con el nombre "IVA Exento", sin tasa.
            Dim impuestosItem As New List(Of Object)
            Dim totalImpuestos As Decimal = 0D
            For Each impuesto In renglon.Impuestos
                ' Tax tuples as used here: Item1 name, Item2 rate, Item3 amount, Item4 tax code,
                ' Item5 factor type. Matching is case-insensitive.
                Dim esExento As Boolean = String.Equals(impuesto.Item5, "Exento", StringComparison.OrdinalIgnoreCase)
                Dim esCuota As Boolean = String.Equals(impuesto.Item5, "Cuota", StringComparison.OrdinalIgnoreCase) ' Cuota fija por unidad: la base es la cantidad de la partida.
                Dim esIva As Boolean = String.Equals(impuesto.Item4, "IVA", StringComparison.OrdinalIgnoreCase) ' El IVA se calcula sobre la base neta con IVA.
                ' Base redondeada a 6 decimales en cuotas y a 2 en el resto.
                Dim baseImp As Decimal = If(esCuota, renglon.Cantidad, If(esIva, renglon.BaseIva, renglon.Subtotal))
                ' Exempt taxes send Total 0 and Rate 0 under the exempt name; all others have
                ' their amount rounded half away from zero to 2 decimals.
                Dim totalImp As Decimal = If(esExento, 0D, Math.Round(impuesto.Item3, 2, MidpointRounding.AwayFromZero))
                totalImpuestos += totalImp
                impuestosItem.Add(New With {.Name = If(esExento, NombreFacturamaIvaExento, impuesto.Item1), .Base = Math.Round(baseImp, If(esCuota, 6, 2), MidpointRounding.AwayFromZero), .Rate = If(esExento, 0D, impuesto.Item2), .Total = totalImp, .IsRetention = False, .IsQuota = esCuota})
            Next
            Dim retencionesTotal As Decimal = 0D
            ' Retentions are sent only for tax object "02"; Item3 is rounded as the base, while
            ' Item4 is summed and sent unrounded.
            If renglon.ObjetoImpuesto = "02" Then
                For Each rt In renglon.Retenciones
                    retencionesTotal += rt.Item4
                    ' The serializer writes dictionaries and anonymous objects with the same keys,
                    ' so both shapes sit in one list.
                    impuestosItem.Add(New Dictionary(Of String, Object) From {{"Name", rt.Item1}, {"Base", Math.Round(rt.Item3, 2, MidpointRounding.AwayFromZero)}, {"Rate", rt.Item2}, {"Total", rt.Item4}, {"IsRetention", True}, {"IsQuota", False}}) ' Retencion del concepto: valor positivo.
                Next
            End If
            ' Unitario a 6 decimales sobre el importe bruto; subtotal y descuento a 2 decimales.
            Dim bruto As Decimal = renglon.Subtotal + renglon.Descuento
            ' Example: subtotal 90, discount 10, quantity 3 gives a gross of 100, a unit price of
            ' 33.333333, Subtotal 100.00 and Discount 10.00. With quantity 0, the stored
            ' PrecioUnitario is sent instead.
            Dim unit As Decimal = If(renglon.Cantidad <> 0D, Math.Round(bruto / renglon.Cantidad, 6, MidpointRounding.AwayFromZero), renglon.PrecioUnitario)
            Dim st As Decimal = Math.Round(bruto, 2, MidpointRounding.AwayFromZero)
            Dim desc As Decimal = Math.Round(renglon.Descuento, 2, MidpointRounding.AwayFromZero)
            ' Continuing the example with 14.40 of IVA and no retentions gives a Total of 104.40.
            ' Lines not under "02" get a net amount with no Taxes node.
            Dim totalConcepto As Decimal = (st - desc) + If(renglon.ObjetoImpuesto = "02", totalImpuestos - retencionesTotal, 0D)
            Dim concepto As New Dictionary(Of String, Object) From {
                {"Quantity", renglon.Cantidad},
                {"ProductCode", renglon.ClaveProdServSat},
                {"UnitCode", renglon.ClaveUnidadSat},
                {"Description", renglon.Descripcion},
                {"UnitPrice", unit},
                {"Subtotal", st},
                {"Total", totalConcepto},
                {"TaxObject", renglon.ObjetoImpuesto}}
            ' Discount is omitted entirely when it is zero.
            If renglon.Descuento <> 0D Then concepto("Discount") = desc
            If renglon.ObjetoImpuesto = "02" Then concepto("Taxes") = impuestosItem
            items.Add(concepto)
        Next
        Dim datos As New Dictionary(Of String, Object) From {
            {"CfdiType", cfdiType},
            {"Folio", FolioCfdi(serie, folio)},
            {"ExpeditionPlace", emisor.CodigoPostal},
            {"PaymentForm", formaPagoSat},
            {"PaymentMethod", metodoPago},
            {"Exportation", FormaEfectivoSat},
            {"Currency", monedaCodigo},
            {"Issuer", IssuerFacturama(emisor)},
            {"Receiver", New With {.Name = clienteNombre.ToUpperInvariant(), .Rfc = clienteRfc.ToUpperInvariant(), .FiscalRegime = clienteRegimenFiscal, .CfdiUse = clienteUsoCfdi, .TaxZipCode = clienteCpFiscal}},
            {"Items", items}}
        ' Exchange rate is added only for a non-MXN currency, compared case-insensitively.
        If Not String.Equals(monedaCodigo, "MXN", StringComparison.OrdinalIgnoreCase) Then datos("CurrencyExchangeRate") = tipoCambio
        ' Condiciones de pago: se pasan tal cual cuando vienen capturadas.
        If Not String.IsNullOrWhiteSpace(condicionesPago) Then datos("PaymentConditions") = condicionesPago
        ' Relations are sent only when there is at least one UUID and a non-blank type; otherwise
        ' no Relations node is written.
        If uuidsRelacionados IsNot Nothing AndAlso uuidsRelacionados.Count > 0 AndAlso Not String.IsNullOrWhiteSpace(tipoRelacion) Then
            datos("Relations") = New With {.Type = tipoRelacion, .Cfdis = uuidsRelacionados.Select(Function(u) CObj(New With {.Uuid = u})).ToArray()}
        End If
        ' Month and year come from the document date, for example March gives "03".
        If esFacturaGlobal Then datos("GlobalInformation") = New With {.Periodicity = "04", .Months = fechaDocumento.Month.ToString("00"), .Year = fechaDocumento.Year}
        ' Carta Porte 3.1: si el documento trae complemento, va en el mismo timbrado.
        If nodoCartaPorte IsNot Nothing Then datos("CartaPorte31") = nodoCartaPorte
        ' With default options, property names are written exactly as given, in PascalCase.
        Return JsonSerializer.Serialize(datos)
    End Function

End Module
