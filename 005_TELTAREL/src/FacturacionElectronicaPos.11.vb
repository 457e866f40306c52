' Builds and records the withholding (retention) side of a sales document's CFDI and assembles the
' pre-stamping preview. RegistrarRetencionesTimbradas runs on the caller's connection and
' transaction. It retires the document's current withholding rows and saves the new total. It then
' resolves the charge document behind each line, credits each charge's balance through
' CobranzaOperacionesPos when allowed, and inserts one row per withholding linked to that credit.
' LlenarPrevia copies header and lines into a PreviaCfdiDTO and accumulates its totals. PreviaCfdi
' checks the document's stamping state, delegates the build to TimbrarDocumentoSinCorreo with the
' preview object, then adds folio, cancellation, warning and per-line observation data.
Imports Npgsql
Imports NpgsqlTypes

Partial Public Module FacturacionElectronicaPos

    ''' <summary>Registra las retenciones del CFDI timbrado y, cuando corresponde, abona al cliente (Ajuste de saldo) lo retenido en cada
    ''' documento CARGO al que se amarra la retencion de renglon (cargo_id). El IVA e ISR retenidos los entera el cliente, no el cajero.
    ''' Si el cargo no tiene saldo suficiente se avisa: lo que falta queda como saldo a favor del cliente. Concepto DS0501.
    ''' Las retenciones sin cargo amarrable se registran sin ajuste.</summary>
    Private Sub RegistrarRetencionesTimbradas(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction, ByVal documentoId As Long, ByVal cfdiType As String,
                                              ByVal renglones As List(Of RenglonCfdiDTO), ByVal retencionTotal As Decimal,
                                              ByVal resultado As ResultadoTimbradoDTO, ByVal usuarioId As Integer)
        ' to_regclass returns NULL when the table is absent. Without the table, a positive
        ' withholding aborts with an error, while a document with no withholding returns quietly
        ' so stamping it is not blocked.
        Using c As New NpgsqlCommand("SELECT to_regclass('fis_retenciones_cfdi') IS NOT NULL", cn, tx)
            If Not CBool(c.ExecuteScalar()) Then
                If retencionTotal > 0 Then Throw New InvalidOperationException("Falta la tabla fis_retenciones_cfdi: reinicia el servidor para que la cree antes de timbrar con retencion.")
                Return
            End If
        End Using
        Dim retenidoAntes As Decimal
        ' Adds what the adjustment documents recorded on any earlier row of this document (current
        ' or retired) applied to receivables. That is the amount a previous stamping already
        ' credited, and it drives every branch below.
        Using c As New NpgsqlCommand("SELECT COALESCE(SUM(a.importe_aplicado),0) FROM cxc_documentos_aplicaciones a " &
             "WHERE a.documento_pago_id IN (SELECT DISTINCT ajuste_documento_id FROM fis_retenciones_cfdi WHERE documento_id=@id AND ajuste_documento_id IS NOT NULL)", cn, tx)
            c.Parameters.AddWithValue("@id", documentoId)
            retenidoAntes = Convert.ToDecimal(c.ExecuteScalar())
        End Using
        ' Runs even when the new total is zero. A re-stamp without withholdings therefore leaves
        ' no current rows and stores 0 on the document.
        Using c As New NpgsqlCommand("UPDATE fis_retenciones_cfdi SET vigente=false WHERE documento_id=@id AND vigente; UPDATE ven_documentos SET retencion_total=@r WHERE id=@id", cn, tx)
            c.Parameters.AddWithValue("@id", documentoId)
            c.Parameters.AddWithValue("@r", retencionTotal)
            c.ExecuteNonQuery()
        End Using
        ' An earlier credit is never reversed here; the caller only gets a warning to check the
        ' customer's balance.
        If retencionTotal <= 0 Then
            If retenidoAntes > 0 Then resultado.Avisos.Add("El CFDI anterior tenia retencion abonada (" & retenidoAntes.ToString("N2") & ") y este ya no: revisa el saldo del cliente.")
            Return
        End If
        Dim retInc As Boolean
        ' When the document says the withholding is already inside its total, no credit is posted
        ' (see the first branch at 57).
        Using c As New NpgsqlCommand("SELECT COALESCE(retencion_incluida_en_total,false) FROM ven_documentos WHERE id=@id", cn, tx)
            c.Parameters.AddWithValue("@id", documentoId)
            retInc = CBool(c.ExecuteScalar())
        End Using
        ' retPorCargo accumulates withheld amounts per charge document. cargoPorDet keeps the
        ' charge resolved for each line, so the insert loop reuses it without querying again.
        Dim retPorCargo As New Dictionary(Of Long, Decimal)
        Dim cargoPorDet As New Dictionary(Of Long, Long)
        For Each rg In renglones.Where(Function(x) x.Retenciones.Count > 0)
            Dim cargoId As Long
            ' Charge resolution: a line that references another line belongs to that line's
            ' document. Otherwise the charge is this document when its type is CARGO, or else the
            ' document it references. NULL becomes 0, meaning no charge.
            Using c As New NpgsqlCommand("SELECT COALESCE(rf.documento_id, CASE WHEN t.naturaleza='CARGO' THEN d.id ELSE d.documento_referencia_id END) " &
                 "FROM ven_documentos_detalle dd JOIN ven_documentos d ON d.id = dd.documento_id JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id " &
                 "LEFT JOIN ven_documentos_detalle rf ON rf.id = dd.detalle_referencia_id WHERE dd.id=@det", cn, tx)
                c.Parameters.AddWithValue("@det", rg.DetalleId)
                Dim obj = c.ExecuteScalar()
                cargoId = If(obj Is Nothing OrElse IsDBNull(obj), 0L, Convert.ToInt64(obj))
            End Using
            cargoPorDet(rg.DetalleId) = cargoId
            ' Item4 is the withheld amount (it is stored as importe below). Example: two lines on
            ' charge 15 withholding 10.67 and 5.33 give retPorCargo(15) = 16.00.
            If cargoId > 0 Then retPorCargo(cargoId) = If(retPorCargo.ContainsKey(cargoId), retPorCargo(cargoId), 0D) +
                rg.Retenciones.Sum(Function(x) x.Item4)
        Next
        Dim retDiff = retencionTotal - retenidoAntes
        Dim abonoPorCargo As New Dictionary(Of Long, Long)
        ' Only one branch runs. If the withholding is included, only a warning. If a previous
        ' credit exists and the amount changed, only a warning, with no automatic adjustment. A
        ' credit per charge is posted only when nothing was credited before. If the previous
        ' credit equals the new total, nothing is posted and the rows reuse the earlier adjustment
        ' (see 104).
        If retInc Then
            resultado.Avisos.Add("La retencion (" & retencionTotal.ToString("N2") & ") va dentro del total de siempre: lo que debe el cliente no cambia, no se abona.")
        ElseIf retenidoAntes > 0 AndAlso retDiff <> 0 Then
            resultado.Avisos.Add("La retencion cambio respecto al CFDI anterior (" & retenidoAntes.ToString("N2") & " -> " & retencionTotal.ToString("N2") & "): el saldo del cliente NO se ajusto solo, revisalo en cobranza.")
        ElseIf retenidoAntes = 0 Then
            For Each k In retPorCargo
                Dim saldoRet As Decimal
                Dim cliIdRet, sucIdRet As Integer
                Dim folioRet As String = ""
                Dim abiertoRet As Boolean
                Using c As New NpgsqlCommand("SELECT d.saldo, COALESCE(d.cliente_id,0), d.sucursal_id, COALESCE(d.serie,'') || ' ' || d.folio, " &
                     "(d.estatus='ABIERTO' AND t.naturaleza='CARGO' AND t.afecta_cxc_cxp) " &
                     "FROM ven_documentos d JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id WHERE d.id=@id", cn, tx)
                    c.Parameters.AddWithValue("@id", k.Key)
                    Using rd = c.ExecuteReader()
                        ' A charge that no longer exists is skipped; Continue For leaves both
                        ' Using blocks, disposing the reader and command.
                        If Not rd.Read() Then Continue For
                        saldoRet = rd.GetDecimal(0)
                        cliIdRet = rd.GetInt32(1)
                        sucIdRet = rd.GetInt32(2)
                        folioRet = rd.GetString(3).Trim()
                        abiertoRet = rd.GetBoolean(4)
                    End Using
                End Using
                ' The credit is capped at the charge's balance and is zero unless the charge is
                ' open, of CARGO nature and affects receivables. Example: 16.00 withheld against a
                ' balance of 12.00 credits 12.00 and warns about 4.00.
                Dim abonoRet = Math.Min(k.Value, If(abiertoRet, saldoRet, 0D))
                ' A charge without a customer (cliente_id coalesced to 0) receives no credit.
                If abonoRet > 0 AndAlso cliIdRet > 0 Then
                    Dim concepto = "IVA/ISR retenido por el cliente (LIVA 1o.-A / LISR) en el CFDI " & resultado.Uuid & ". Lo entera el cliente al SAT; no es dinero recibido."
                    ' The returned adjustment document id is kept per charge so each inserted
                    ' withholding row can point to it.
                    abonoPorCargo(k.Key) = CobranzaOperacionesPos.RegistrarBonificacionEnTransaccion(cn, tx, FamiliaCobranza.Cliente, cliIdRet, sucIdRet, usuarioId,
                        k.Key, abonoRet, concepto, Nothing, "DS0501")
                End If
                ' The warning also covers charges that got zero because they were closed or not
                ' receivable. It does not fire for a charge whose only obstacle was a missing
                ' customer, since abonoRet still equals the withheld amount there.
                If abonoRet < k.Value Then resultado.Avisos.Add("Del documento " & folioRet & " solo se pudo abonar " & abonoRet.ToString("N2") & " de " & k.Value.ToString("N2") & " retenidos (no tenia saldo suficiente): lo que falta es saldo a favor del cliente, revisalo en cobranza.")
            Next
        End If
        ' Every withholding of every line gets a row, including lines with no charge; their
        ' cargo_id is stored as NULL through NULLIF.
        For Each rg In renglones
            For Each r In rg.Retenciones
                Dim cargoRet = If(cargoPorDet.ContainsKey(rg.DetalleId), cargoPorDet(rg.DetalleId), 0L)
                Using c As New NpgsqlCommand("INSERT INTO fis_retenciones_cfdi (documento_id, detalle_id, cfdi_uuid, regla_codigo, impuesto, tasa, base, importe, cargo_id, ajuste_documento_id) " &
                     "VALUES (@doc,@det,@uuid,@regla,@imp,@tasa,@base,@importe,NULLIF(@cargo,0),@aj)", cn, tx)
                    c.Parameters.AddWithValue("@doc", documentoId)
                    c.Parameters.AddWithValue("@det", rg.DetalleId)
                    c.Parameters.AddWithValue("@uuid", resultado.Uuid)
                    c.Parameters.AddWithValue("@regla", r.Item5)
                    c.Parameters.AddWithValue("@imp", r.Item1)
                    c.Parameters.AddWithValue("@tasa", r.Item2)
                    c.Parameters.AddWithValue("@base", r.Item3)
                    c.Parameters.AddWithValue("@importe", r.Item4)
                    c.Parameters.AddWithValue("@cargo", cargoRet)
                    Dim prevAjuste As Object = DBNull.Value
                    ' A credit from this call wins. Otherwise, when earlier credits exist, the
                    ' newest adjustment recorded for the same charge is reused. IS NOT DISTINCT
                    ' FROM lets a NULL charge match NULL rows. This keeps the new rows tied to
                    ' that adjustment, so the next re-stamp's retenidoAntes still finds it.
                    If abonoPorCargo.ContainsKey(cargoRet) Then
                        prevAjuste = abonoPorCargo(cargoRet)
                    ElseIf retenidoAntes > 0 Then
                        Using ca As New NpgsqlCommand("SELECT MAX(ajuste_documento_id) FROM fis_retenciones_cfdi WHERE documento_id=@doc AND cargo_id IS NOT DISTINCT FROM NULLIF(@cargo,0)", cn, tx)
                            ca.Parameters.AddWithValue("@doc", documentoId)
                            ca.Parameters.AddWithValue("@cargo", cargoRet)
                            Dim o = ca.ExecuteScalar()
                            If o IsNot Nothing AndAlso Not IsDBNull(o) Then prevAjuste = o
                        End Using
                    End If
                    ' The type is given explicitly because the value may be DBNull, from which
                    ' Npgsql cannot infer a type.
                    c.Parameters.AddWithValue("@aj", NpgsqlDbType.Bigint, prevAjuste)
                    c.ExecuteNonQuery()
                End Using
            Next
        Next
    End Sub

    ''' <summary>Llena la previa con los datos del comprobante, el JSON y los conceptos, y acumula sus totales.</summary>
    Private Sub LlenarPrevia(p As PreviaCfdiDTO, documentoId As Long, cfdiType As String, folio As String,
                             metodoPago As String, formaPago As String, moneda As String, condiciones As String,
                             receptor As String, rfc As String, regimen As String, cp As String, uso As String,
                             tipoRelacion As String, uuids As List(Of String), renglones As List(Of RenglonCfdiDTO),
                             payload As String)
        ' Header data is copied as given except for two changes: name and RFC are uppercased, and
        ' a missing relation type or UUID list becomes empty.
        p.DocumentoId = documentoId
        p.TipoComprobante = cfdiType
        p.Folio = folio
        p.MetodoPago = metodoPago
        p.FormaPago = formaPago
        p.Moneda = moneda
        p.CondicionesPago = condiciones
        p.ReceptorNombre = receptor.ToUpperInvariant()
        p.ReceptorRfc = rfc.ToUpperInvariant()
        p.ReceptorRegimen = regimen
        p.ReceptorCp = cp
        p.UsoCfdi = uso
        p.TipoRelacion = If(tipoRelacion, "")
        p.UuidsRelacionados = If(uuids, New List(Of String)())
        p.Payload = payload
        For Each rg In renglones
            ' The concept amount is Subtotal plus Descuento, i.e. before discount. Example:
            ' Subtotal 90, Descuento 10, Cantidad 3 gives Importe 100 and ValorUnitario 33.333333.
            ' A zero quantity falls back to PrecioUnitario instead of dividing.
            Dim importeSinImp As Decimal = Math.Round(rg.Subtotal + rg.Descuento, 2, MidpointRounding.AwayFromZero)
            Dim c As New PreviaConceptoDTO With {
                .ClaveSat = rg.ClaveProdServSat,
                .Cantidad = rg.Cantidad,
                .Unidad = rg.ClaveUnidadSat,
                .Descripcion = rg.Descripcion,
                .ValorUnitario = If(rg.Cantidad <> 0, Math.Round(importeSinImp / rg.Cantidad, 6, MidpointRounding.AwayFromZero), rg.PrecioUnitario),
                .Importe = importeSinImp,
                .ObjetoImpuesto = rg.ObjetoImpuesto
            }
            ' Totals are added with +=, so p must arrive with zero totals and this must run once
            ' per preview or amounts double.
            p.Subtotal += importeSinImp
            p.Descuento += Math.Round(rg.Descuento, 2, MidpointRounding.AwayFromZero)
            ' Only lines with ObjetoImpuesto "02" carry transferred or withheld taxes. Any other
            ' line adds to Subtotal and Descuento but to neither tax total.
            If rg.ObjetoImpuesto = "02" Then
                For Each t In rg.Impuestos
                    ' An "Exento" entry is listed with importe 0. IVA uses the line's BaseIva as
                    ' base, while any other tax uses Subtotal.
                    Dim exento As Boolean = String.Equals(t.Item5, "Exento", StringComparison.OrdinalIgnoreCase)
                    Dim esIvaI1 As Boolean = String.Equals(t.Item4, "IVA", StringComparison.OrdinalIgnoreCase)
                    Dim impTr = If(exento, 0D, Math.Round(t.Item3, 2, MidpointRounding.AwayFromZero))
                    c.Impuestos.Add(New PreviaImpuestoDTO With {.Retencion = False, .Impuesto = t.Item1,
                        .Base = Math.Round(If(esIvaI1, rg.BaseIva, rg.Subtotal), 2, MidpointRounding.AwayFromZero),
                        .Tasa = t.Item2, .Importe = impTr})
                    p.TotalTrasladados += impTr
                Next
                ' Withholdings are copied unrounded, with their rule code, and summed into
                ' TotalRetenidos.
                For Each rt In rg.Retenciones
                    c.Impuestos.Add(New PreviaImpuestoDTO With {.Retencion = True, .Impuesto = rt.Item1, .Base = rt.Item3,
                        .Tasa = rt.Item2, .Importe = rt.Item4, .Regla = rt.Item5})
                    p.TotalRetenidos += rt.Item4
                Next
            End If
            p.Conceptos.Add(c)
        Next
        ' Example: 100 − 10 + 14.40 − 9.60 = 94.80.
        p.Total = p.Subtotal - p.Descuento + p.TotalTrasladados - p.TotalRetenidos
    End Sub

    ''' <summary>Previa del CFDI que va a generar un documento, para revisar antes de timbrar: el JSON y los totales, con las observaciones
    ''' de cada partida. Con sustituir se arma como correccion del CFDI vigente (relacionado 04) y se describe la cancelacion del anterior;
    ''' si se piden cambios de partidas o una correccion, se arma sobre una copia.</summary>
    Public Function PreviaCfdi(ByVal documentoId As Long, ByVal usuarioId As Integer, ByVal sustituir As Boolean,
                               Optional observacionesPartidas As List(Of ObservacionPartidaDTO) = Nothing,
                               Optional correccion As CorreccionCfdiDTO = Nothing) As PreviaCfdiDTO
        ' Replacement with line changes or a correction is handled entirely by PreviaConCopia;
        ' nothing below runs for it.
        If sustituir AndAlso PideCopia(observacionesPartidas, correccion) Then Return PreviaConCopia(documentoId, usuarioId, observacionesPartidas, correccion)
        Dim p As New PreviaCfdiDTO
        Dim cfdiUuidActual As String = ""
        Dim cfdiEstatus As String = ""
        Dim cfdiXml_ As String = ""
        Dim porQueMismoFolio As String = ""
        Dim serieActual As String = ""
        Dim partidas As New List(Of (Renglon As Integer, Observaciones As String))
        Dim r As ResultadoTimbradoDTO
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' FolioDocumento.FragmentoSql supplies the series/folio text shown in the folio
            ' warnings; a missing document stops here.
            Using c As New NpgsqlCommand("SELECT COALESCE(cfdi_uuid,''), COALESCE(cfdi_estatus,''), COALESCE(cfdi_xml,''), " & FolioDocumento.FragmentoSql("d") & " FROM ven_documentos d WHERE id=@id", cn)
                c.Parameters.AddWithValue("@id", documentoId)
                Using rd = c.ExecuteReader()
                    If Not rd.Read() Then Throw New InvalidOperationException("Documento no encontrado.")
                    cfdiUuidActual = rd.GetString(0) : cfdiEstatus = rd.GetString(1) : cfdiXml_ = rd.GetString(2) : serieActual = rd.GetString(3)
                End Using
            End Using
            ' Lines are read in renglon, id order because the loop at 224 pairs them with the
            ' built concepts by position.
            Using c As New NpgsqlCommand("SELECT renglon, COALESCE(observaciones,'') FROM ven_documentos_detalle WHERE documento_id=@id ORDER BY renglon, id", cn)
                c.Parameters.AddWithValue("@id", documentoId)
                Using rd = c.ExecuteReader()
                    While rd.Read() : partidas.Add((rd.GetInt32(0), rd.GetString(1))) : End While
                End Using
            End Using
            If sustituir Then
                ' Si no hay motivo para conservar el mismo folio, la sustitucion nace con el folio nuevo previsto.
                porQueMismoFolio = PorQueSustituyeMismoFolio(cn, Nothing, documentoId)
                If porQueMismoFolio = "" Then p.FolioNuevo = FolioNuevoPrevisto(cn, documentoId)
            End If
        End Using
        ' Every requested observation must name an existing line, checked before anything is
        ' built.
        For Each op In (If(observacionesPartidas, New List(Of ObservacionPartidaDTO)))
            If Not partidas.Any(Function(x) x.Renglon = op.Renglon) Then Throw New InvalidOperationException("La factura no tiene la partida " & op.Renglon & ".")
        Next
        ' Replacing requires a current, stamped CFDI; a plain preview requires no UUID at all, so
        ' each mode rejects the other's state.
        If sustituir AndAlso (cfdiUuidActual = "" OrElse cfdiEstatus <> "TIMBRADO") Then Throw New InvalidOperationException("Solo se sustituye un CFDI vigente: este documento esta " & If(cfdiEstatus = "", "sin timbrar", cfdiEstatus) & ".")
        If Not sustituir AndAlso cfdiUuidActual <> "" Then Throw New InvalidOperationException("Este documento ya esta timbrado (UUID " & cfdiUuidActual & "): la previa de una correccion se pide con sustituir.")
        ' The current UUID is passed only when replacing, and the preview object goes along with
        ' the call.
        r = TimbrarDocumentoSinCorreo(documentoId, usuarioId, If(sustituir, cfdiUuidActual, Nothing), p)
        If r Is Nothing OrElse Not r.Exitoso Then Throw New InvalidOperationException(If(r Is Nothing, "Sin respuesta del armado del CFDI.", r.MensajeError))
        If sustituir Then
            ' Takes the Total attribute from the current XML using the invariant culture. If it is
            ' missing or unparsable, TryParse leaves 0, which selects the no-acceptance text.
            ' Example: Total="1160.00" exceeds 1000, so the receiver must accept.
            Decimal.TryParse(Text.RegularExpressions.Regex.Match(cfdiXml_, "<cfdi:Comprobante[^>]*\sTotal=""([^""]+)""").Groups(1).Value, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, p.TotalCfdiVigente)
            p.Cancelacion = "Se cancela el CFDI " & cfdiUuidActual & " con motivo 01 (comprobante emitido con errores con relacion), apuntando al UUID nuevo. Orden: primero se timbra el nuevo relacionado (04) y despues se cancela el anterior. " & If(p.TotalCfdiVigente > 1000, "El receptor tiene que aceptar la cancelacion en el buzon del SAT (72 horas; si no contesta, se cancela sola), salvo que se cancele dentro de las 24 horas de su emision.", "Total hasta $1,000: no requiere aceptacion del receptor.")
        End If
        If p.TotalRetenidos > 0 Then p.Avisos.Add("Lleva retenciones por " & p.TotalRetenidos.ToString("N2") & ": al timbrar, la deuda del cliente baja en esa cantidad (abono 'Ajuste de saldo' aplicado al cargo).")
        ' Pairing stops at the shorter list. A caller-supplied observation overrides the stored
        ' one (trimmed, null as empty); otherwise the stored text is kept.
        For i = 0 To Math.Min(p.Conceptos.Count, partidas.Count) - 1
            Dim rn = partidas(i).Renglon
            p.Conceptos(i).Renglon = rn
            Dim op = (If(observacionesPartidas, New List(Of ObservacionPartidaDTO))).FirstOrDefault(Function(x) x.Renglon = rn)
            p.Conceptos(i).Observaciones = If(op IsNot Nothing, (If(op.Texto, "")).Trim(), partidas(i).Observaciones)
        Next
        If sustituir Then
            ' Inserting at position 0 puts the folio warning first, and the preview shows the new
            ' folio instead of the current one.
            If p.FolioNuevo <> "" Then
                p.Avisos.Insert(0, "Nace con FOLIO NUEVO " & p.FolioNuevo & " (el siguiente consecutivo); la " & serieActual & " queda cancelada en el sistema, ligada a la nueva.")
                p.Folio = p.FolioNuevo
            Else
                p.Avisos.Insert(0, "Se retimbra sobre el mismo folio " & serieActual & ": " & porQueMismoFolio & ".")
            End If
        End If
        ' The document-level observations are read on a fresh connection after the build, so they
        ' reflect the stored value at that point.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using c As New NpgsqlCommand("SELECT COALESCE(observaciones,'') FROM ven_documentos WHERE id=@id", cn)
                c.Parameters.AddWithValue("@id", documentoId)
                p.ObservacionesDocumento = Convert.ToString(c.ExecuteScalar())
            End Using
        End Using
        ' The text summary is built last so it covers every field and warning set above.
        p.Texto = TextoPrevia(p)
        Return p
    End Function

End Module
