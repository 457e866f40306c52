' Builds the JSON body that Facturama stamps as a CFDI 4.0 with the Carta Porte 3.1 complement,
' and discards or cancels the carta porte rows kept in log_cartas_porte. ConstruirJson assembles
' nested dictionaries for locations, goods and the vehicle, wraps them in one complement shared by
' the Traslado and Ingreso branches, passes the root through ConRelacion and serializes it.
' Descartar changes only the database. CancelarSat reads the row, calls FacturacionElectronicaPos
' to cancel at the SAT, then writes the new status on a second connection. Both record to Bitacora
' and return a fresh Detalle(id).
Imports System.Text.Json
Imports Npgsql
Imports NpgsqlTypes

Partial Public NotInheritable Class CartaPortePos

    ' ------------------------------------------------------------------
    '  Body JSON para la CFDI 4.0 (Traslado o Ingreso) con complemento
    '  Carta Porte 3.1, para timbrar en Facturama.
    ' ------------------------------------------------------------------
    Public Shared Function ConstruirJson(cp As CartaPorteDTO, empresaId As Integer,
        Optional conDomicilioOperador As Boolean = True) As String
        ' Item1 is used as the RFC, Item2 as the name, Item3 as the fiscal regime and Item4 as the
        ' postal code for ExpeditionPlace and TaxZipCode.
        Dim emisor = FacturacionElectronicaPos.EmisorCartaPorte(empresaId, cp.EmisorId)
        ' The result is discarded: First throws InvalidOperationException when no location has
        ' Tipo "Origen", so a list without an origin stops the build here.
        cp.Ubicaciones.First(Function(u) u.Tipo = "Origen")

        ' --- Ubicaciones: Origen y Destino con IDs OR/DE + 6 digitos ----
        Dim iOrigen = 0, iDestino = 0
        Dim ubicaciones As New List(Of Object)
        For Each u In cp.Ubicaciones
            ' Any Tipo other than "Origen" is emitted as a destination.
            Dim esOrigen = (u.Tipo = "Origen")
            Dim domicilio As New Dictionary(Of String, Object) From {
                {"Estado", u.Estado},
                {"Pais", "MEX"},
                {"CodigoPostal", u.CodigoPostal}
            }
            ' In VB, comparing Nothing with "" is True, so both null and empty optional address
            ' fields are left out of the node.
            If u.Municipio <> "" Then domicilio("Municipio") = u.Municipio
            If u.Localidad <> "" Then domicilio("Localidad") = u.Localidad
            If u.Colonia <> "" Then domicilio("Colonia") = u.Colonia
            If u.Calle <> "" Then domicilio("Calle") = u.Calle
            If u.NumeroExterior <> "" Then domicilio("NumeroExterior") = u.NumeroExterior

            Dim nodo As New Dictionary(Of String, Object) From {
                {"TipoUbicacion", If(esOrigen, "Origen", "Destino")},
                {"IDUbicacion", If(esOrigen, "OR", "DE") &
                    If(esOrigen, Threading.Interlocked.Increment(iOrigen),
                                 Threading.Interlocked.Increment(iDestino)).ToString("000000")},
                {"RFCRemitenteDestinatario", u.Rfc},
                {"NombreRemitenteDestinatario", u.Nombre},
                {"FechaHoraSalidaLlegada", u.FechaHora.ToString("yyyy-MM-ddTHH:mm:ss")},
                {"Domicilio", domicilio}
            }
            ' Only destinations carry DistanciaRecorrida. TotalDistRec sums the same Km values, so
            ' destinations of 120.456 and 80.1 km emit 120.46 and 80.1, and the total is
            ' Round(200.556, 2) = 200.56.
            If Not esOrigen Then
                nodo("DistanciaRecorrida") = Math.Round(u.Km, 2)
            End If
            ubicaciones.Add(nodo)
        Next

        ' --- Mercancias (clave SAT, con datos de material peligroso) -------
        Dim mercancias As List(Of Object) =
            cp.Mercancias.Select(Function(m) As Object
                                     ' Cantidad and PesoEnKg are rounded to 3 decimals; an empty
                                     ' unit key falls back to KGM, the same default the Traslado
                                     ' items use.
                                     Dim nodoMercancia As New Dictionary(Of String, Object) From {
                                         {"BienesTransp", m.ClaveSat},
                                         {"Descripcion", m.Descripcion},
                                         {"Cantidad", Math.Round(m.Cantidad, 3)},
                                         {"ClaveUnidad", If(m.ClaveUnidad = "", "KGM", m.ClaveUnidad)},
                                         {"PesoEnKg", Math.Round(m.PesoKg, 3)}
                                     }
                                     ' The hazardous-material fields are added only when the item
                                     ' is flagged; the key and the packaging are each included
                                     ' only when captured.
                                     If m.MaterialPeligroso Then
                                         nodoMercancia("MaterialPeligroso") = "Sí"
                                         If m.ClaveMaterialPeligroso <> "" Then
                                             nodoMercancia("CveMaterialPeligroso") = m.ClaveMaterialPeligroso
                                         End If
                                         If m.Embalaje <> "" Then
                                             nodoMercancia("Embalaje") = m.Embalaje
                                         End If
                                     End If
                                     Return nodoMercancia
                                 End Function).ToList()

        ' --- Autotransporte Federal: peso vehicular en toneladas ------------
        Dim autotransporte As New Dictionary(Of String, Object) From {
            {"PermSCT", cp.PermSct},
            {"NumPermisoSCT", cp.NumPermisoSct},
            {"IdentificacionVehicular", New Dictionary(Of String, Object) From {
                {"ConfigVehicular", cp.ConfigVehicular},
                {"PesoBrutoVehicular", PesoVehicularToneladas(cp.PesoBrutoVehicular)},
                {"PlacaVM", cp.Placa},
                {"AnioModeloVM", cp.AnioModelo}}},
            {"Seguros", New Dictionary(Of String, Object) From {
                {"AseguraRespCivil", cp.Aseguradora},
                {"PolizaRespCivil", cp.Poliza}}}
        }

        ' Los remolques solo se mandan si la config vehicular los lleva.
        If cp.Remolques.Count > 0 AndAlso LlevaRemolque(cp.ConfigVehicular) Then
            ' Each trailer becomes a node with only SubTipoRem and Placa, and the list sits inside
            ' Autotransporte.
            autotransporte("Remolques") =
                cp.Remolques.Select(Function(r) CObj(New Dictionary(Of String, Object) From {
                    {"SubTipoRem", r.Subtipo},
                    {"Placa", r.Placa}})).ToList()
        End If

        ' --- Complemento Carta Porte 3.1 -----------------------------------
        Dim carta As New Dictionary(Of String, Object) From {
            {"IdCCP", If(cp.IdCcp = "", NuevoIdCcp(), cp.IdCcp)},
            {"TranspInternac", "No"},
            {"TotalDistRec", Math.Round(
                (From u In cp.Ubicaciones Where u.Tipo = "Destino" Select u.Km).Sum(), 2)},
            {"Ubicaciones", ubicaciones},
            {"Mercancias", New Dictionary(Of String, Object) From {
                {"PesoBrutoTotal", Math.Round(cp.Mercancias.Sum(Function(m) m.PesoKg), 3)},
                {"UnidadPeso", "KGM"},
                {"NumTotalMercancias", cp.Mercancias.Count},
                {"Mercancia", mercancias},
                {"Autotransporte", autotransporte}
            }},
            {"FiguraTransporte", New List(Of Object) From {
                FiguraOperador(cp, conDomicilioOperador)
            }}
        }

        ' The same complement instance is placed in whichever payload is built below.
        Dim complemento = New Dictionary(Of String, Object) From {
            {"CartaPorte31", carta}
        }

        ' --- CFDI raiz: Traslado (T) o Ingreso (I, prestacion con IVA) -----
        If cp.Tipo = "T" Then
            ' Traslado: un concepto por mercancia, con importes en cero; el
            ' receptor es el mismo emisor.
            Dim conceptosT = (From m In cp.Mercancias
                              Select CObj(New Dictionary(Of String, Object) From {
                                  {"ProductCode", m.ClaveSat},
                                  {"Description", m.Descripcion},
                                  {"UnitCode", If(m.ClaveUnidad = "", "KGM", m.ClaveUnidad)},
                                  {"Quantity", Math.Round(m.Cantidad, 3)},
                                  {"UnitPrice", 0D},
                                  {"Subtotal", 0D},
                                  {"TaxObject", "01"},
                                  {"Total", 0D}})).ToList()
            ' Every Traslado item has zero amounts and TaxObject 01, and the issuer is repeated as
            ' the receiver with use S01. ConRelacion adds the substitution relation when one is
            ' set.
            Dim payloadT = ConRelacion(cp, New Dictionary(Of String, Object) From {
                {"CfdiType", "T"},
                {"Folio", cp.Folio},
                {"Serie", cp.Serie},
                {"ExpeditionPlace", emisor.Item4},
                {"Exportation", "01"},
                {"Currency", "MXN"},
                {"Issuer", New Dictionary(Of String, Object) From {
                    {"FiscalRegime", emisor.Item3},
                    {"Rfc", emisor.Item1},
                    {"Name", emisor.Item2.ToUpperInvariant()}}},
                {"Receiver", New Dictionary(Of String, Object) From {
                    {"Rfc", emisor.Item1},
                    {"Name", emisor.Item2.ToUpperInvariant()},
                    {"FiscalRegime", emisor.Item3},
                    {"CfdiUse", "S01"},
                    {"TaxZipCode", emisor.Item4}}},
                {"Items", conceptosT},
                {"Complemento", complemento}})
            ' The Traslado branch returns here, so no Ingreso-only fields such as PaymentForm
            ' reach its payload.
            Return JsonSerializer.Serialize(payloadT)
        End If

        ' --- Ingreso: cargo por el traslado de la carga, un solo concepto
        '      con el articulo configurado y el complemento completo. -------
        Dim cfg = Configuracion()
        ' Flujos de IVA en el cargo de la porte:
        '   RET = articulo con retencion de IVA.
        '   02  = objeto de impuesto: se declaran IVA y, si aplica, retencion.
        '   01  = no objeto de IVA: no se grava ni retiene.
        Dim ivaRet = (ArticuloEfectivo(cp, cfg) = "RET")
        ' Amounts come straight from the DTO: one unit at the subtotal price, with Total first set
        ' to the captured total.
        Dim conceptoI As New Dictionary(Of String, Object)
        conceptoI("ProductCode") = If(ivaRet, cfg.ArticuloRetSat, cfg.ArticuloIvaSat)
        conceptoI("IdentificationNumber") =
                    If(ivaRet, cfg.ArticuloRetClave, cfg.ArticuloIvaClave)
        conceptoI("Description") =
                    If(ivaRet, cfg.ArticuloRetDescripcion, cfg.ArticuloIvaDescripcion)
        conceptoI("Unit") = "No aplica"
        conceptoI("UnitCode") = "E48"
        conceptoI("Quantity") = 1D
        conceptoI("UnitPrice") = cp.Subtotal
        conceptoI("Subtotal") = cp.Subtotal
        conceptoI("Total") = cp.Total
        ' An explicit ObjetoImp wins. Otherwise any IVA or retention gives "02", and neither gives
        ' "01". For example, Iva 0 and IvaRetenido 0 yield "01" and no Taxes node.
        Dim objIvaI As String = If(cp.ObjetoImp <> "", cp.ObjetoImp,
            If(cp.Iva > 0 OrElse cp.IvaRetenido > 0, "02", "01"))
        If objIvaI = "02" Then
            conceptoI("TaxObject") = "02"
            ' Retencion: la tasa capturada o, sin ella, 4%.
            Dim tasaBase As Decimal = If(ivaRet,
                If(cp.TasaRetencion > 0, cp.TasaRetencion, 0.04D), 0D)
            ' This mutates the caller's DTO: with a non-RET article, a captured retention is
            ' dropped. Subtotal 1000, Iva 160 and IvaRetenido 40 become IvaRetenido 0 and Total
            ' 1160.
            If Not ivaRet AndAlso cp.IvaRetenido > 0 Then
                cp.IvaRetenido = 0D
                cp.Total = cp.Subtotal + cp.Iva
            End If
            conceptoI("Total") = cp.Total
            ' Sin importe capturado, el impuesto se calcula sobre el subtotal.
            Dim ivaImporte As Decimal = If(cp.Iva > 0, cp.Iva,
                Math.Round(cp.Subtotal * 0.16D, 6))
            ' With the RET article and no captured rate or amount, 1000 × 0.04 gives 40. A non-RET
            ' article always yields 0 here.
            Dim retImporte As Decimal = If(cp.IvaRetenido > 0, cp.IvaRetenido,
                Math.Round(cp.Subtotal * tasaBase, 6))
            ' Sin IVA capturado, el total del concepto se recalcula con el
            ' IVA y la retencion.
            If cp.Iva = 0 Then
                ' With the RET article, Subtotal 1000 and nothing captured, the total is 1000 +
                ' 160 − 40 = 1120. When IVA was captured, the DTO total set above is kept as is.
                conceptoI("Total") = Math.Round(cp.Subtotal + ivaImporte - retImporte, 6)
            End If
            Dim taxesArr As New List(Of Object) From {
                New Dictionary(Of String, Object) From {
                    {"Name", "IVA"},
                    {"Base", cp.Subtotal},
                    {"Rate", 0.16D},
                    {"Total", ivaImporte},
                    {"IsRetention", False},
                    {"IsQuota", False}}}
            ' A withholding line is added only when a retention rate applies, and it uses the same
            ' base as the transferred IVA.
            If tasaBase > 0 Then
                taxesArr.Add(New Dictionary(Of String, Object) From {
                    {"Name", "IVA"},
                    {"Base", cp.Subtotal},
                    {"Rate", tasaBase},
                    {"Total", retImporte},
                    {"IsRetention", True},
                    {"IsQuota", False}})
            End If
            conceptoI("Taxes") = taxesArr
        Else
            ' Any object code other than "02" is sent as is, with no Taxes node.
            conceptoI("TaxObject") = objIvaI
        End If

        ' The receiver comes from the DTO. Empty payment form, payment method and CFDI use fall
        ' back to 99, PPD and G03.
        Dim payloadI = ConRelacion(cp, New Dictionary(Of String, Object) From {
            {"CfdiType", "I"},
            {"Folio", cp.Folio},
            {"Serie", cp.Serie},
            {"ExpeditionPlace", emisor.Item4},
            {"PaymentForm", If(cp.FormaPago = "", "99", cp.FormaPago)},
            {"PaymentMethod", If(cp.MetodoPago = "", "PPD", cp.MetodoPago)},
            {"Exportation", "01"},
            {"Currency", "MXN"},
            {"Issuer", New Dictionary(Of String, Object) From {
                {"FiscalRegime", emisor.Item3},
                {"Rfc", emisor.Item1},
                {"Name", emisor.Item2.ToUpperInvariant()}}},
            {"Receiver", New Dictionary(Of String, Object) From {
                {"Rfc", cp.ReceptorRfc},
                {"Name", cp.ReceptorNombre.ToUpperInvariant()},
                {"FiscalRegime", cp.ReceptorRegimen},
                {"CfdiUse", If(cp.ReceptorUsoCfdi = "", "G03", cp.ReceptorUsoCfdi)},
                {"TaxZipCode", cp.ReceptorCp}}},
            {"Items", New List(Of Object) From {conceptoI}},
            {"Complemento", complemento}})
        Return JsonSerializer.Serialize(payloadI)
    End Function

    ''' <summary>
    ''' Mutates the given dictionary and returns it. A blank or whitespace-only SustituyeUuid leaves
    ''' it untouched; otherwise a type 04 relation is added with the trimmed, uppercased UUID.
    ''' </summary>
    Private Shared Function ConRelacion(cp As CartaPorteDTO,
                                        payload As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        If String.IsNullOrWhiteSpace(cp.SustituyeUuid) Then Return payload
        payload("Relations") = New Dictionary(Of String, Object) From {
            {"Type", "04"},
            {"Cfdis", New List(Of Object) From {
                New Dictionary(Of String, Object) From {
                    {"Uuid", cp.SustituyeUuid.Trim().ToUpperInvariant()}}}}}
        Return payload
    End Function

    ' ------------------------------------------------------------------
    '  Descartar un borrador: marca su log CANCELADA, sin tocar el SAT
    '  (nunca tuvo UUID).
    ' ------------------------------------------------------------------
    Public Shared Function Descartar(id As Long, motivo As String, usuarioId As Integer) As CartaPorteDTO
        ' A null reason becomes empty, and the reason must be at least 3 characters after
        ' trimming.
        motivo = If(motivo, "").Trim()
        If motivo.Length < 3 Then
            Throw New InvalidOperationException("Escribe el motivo para descartar el borrador.")
        End If
        Dim afectadas As Integer
        Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
            conn.Open()
            ' The status, empty-UUID and draft checks run in the same UPDATE as the change, so a
            ' row that was stamped or cancelled in the meantime is never touched.
            Using cmd As New NpgsqlCommand("UPDATE log_cartas_porte " &
                "SET estatus='CANCELADA', error=@m, updated_at=CURRENT_TIMESTAMP " &
                "WHERE id=@id AND estatus='BORRADOR' AND COALESCE(uuid,'')=''", conn)
                cmd.Parameters.AddWithValue("@id", id)
                cmd.Parameters.AddWithValue("@m", "Borrador descartado: " & motivo)
                afectadas = cmd.ExecuteNonQuery()
            End Using
            If afectadas = 0 Then
                ' Runs only to explain the zero-row case. NULLIF turns an empty UUID into NULL,
                ' the concatenation then becomes NULL, and COALESCE drops the suffix, giving just
                ' the status or the status followed by " (UUID …)".
                Dim est = Escalar(conn, Nothing,
                    "SELECT estatus || COALESCE(' (UUID ' || NULLIF(uuid,'') || ')','') " &
                    "FROM log_cartas_porte WHERE id=@id", "@id", id)
                ' Nothing or DBNull is treated as a missing row; any other value means the row
                ' exists in another state.
                If est Is Nothing OrElse IsDBNull(est) Then
                    Throw New InvalidOperationException("No existe la carta porte " & id & ".")
                End If
                Throw New InvalidOperationException(
                    "Solo se descarta un borrador sin timbrar; esta carta porte esta " & CStr(est) & ".")
            End If
        End Using
        ' Logged only after the update succeeded and the connection has closed.
        Bitacora.RegistrarBitacora("CANCELAR_MOVIMIENTO", "log_cartas_porte", id,
            "Borrador de carta porte descartado (usuario " & usuarioId & "). Motivo: " & motivo)
        ' Reloads the row so the caller sees the CANCELADA status and the stored reason.
        Return Detalle(id)
    End Function

    ' ------------------------------------------------------------------
    '  Cancelar ante el SAT una carta porte ya timbrada, via Facturama.
    '  Motivos validos: 01, 02, 03, 04; el 01 exige el UUID de la carta
    '  porte que la sustituye.
    ' ------------------------------------------------------------------
    Public Shared Function CancelarSat(id As Long, motivoSat As String, uuidSustitucion As String,
                                       nota As String, usuarioId As Integer,
                                       empresaId As Integer) As CartaPorteDTO
        motivoSat = If(motivoSat, "").Trim()
        ' The substitution UUID is trimmed and uppercased, so the later length check and the log
        ' both use that form.
        uuidSustitucion = If(uuidSustitucion, "").Trim().ToUpperInvariant()
        nota = If(nota, "").Trim()
        If Not {"01", "02", "03", "04"}.Contains(motivoSat) Then
            Throw New InvalidOperationException("Motivo de cancelacion invalido (01, 02, 03 o 04).")
        End If
        ' Only the length is checked: any value of 32 or more characters is accepted for reason
        ' 01.
        If motivoSat = "01" AndAlso uuidSustitucion.Length < 32 Then
            Throw New InvalidOperationException(
                "El motivo 01 exige el UUID de la carta porte que sustituye a esta.")
        End If

        Dim facturamaId As String
        Dim estatus As String
        Dim uuid As String
        Dim origen As String
        Dim emisorRfc As String
        Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
            conn.Open()
            ' COALESCE turns null UUID, Facturama ID and RFC into "", which the checks below rely
            ' on.
            Dim dt = Consultar(conn, Nothing, "SELECT estatus, COALESCE(uuid,'') uuid, " &
                "COALESCE(facturama_id,'') facturama_id, origen_dato, COALESCE(emisor_rfc,'') emisor_rfc " &
                "FROM log_cartas_porte WHERE id=@id", "@id", id)
            If dt.Rows.Count = 0 Then
                Throw New InvalidOperationException("No existe la carta porte " & id & ".")
            End If
            estatus = Txt(dt.Rows(0), "estatus")
            uuid = Txt(dt.Rows(0), "uuid")
            facturamaId = Txt(dt.Rows(0), "facturama_id")
            origen = Txt(dt.Rows(0), "origen_dato")
            emisorRfc = Txt(dt.Rows(0), "emisor_rfc")
        End Using

        ' Checked in this order: draft, already cancelled, no UUID, and no Facturama ID. The last
        ' case means the CFDI was stamped elsewhere and has to be cancelled there.
        If estatus = "BORRADOR" Then
            Throw New InvalidOperationException(
                "Esta carta porte no se timbro: se descarta, no se cancela ante el SAT.")
        End If
        If estatus = "CANCELADA" Then
            Throw New InvalidOperationException("Esta carta porte ya esta cancelada.")
        End If
        If uuid = "" Then
            Throw New InvalidOperationException("Esta carta porte no tiene UUID: no hay CFDI que cancelar.")
        End If
        If facturamaId = "" Then
            Throw New InvalidOperationException("Esta carta porte se timbro fuera de TELTAREL (" & origen &
                "): cancelala donde se timbro y vuelve a importar su XML.")
        End If
        ' Detalle is read only for EmisorId, which the cancel call needs along with the stored
        ' RFC.
        Dim emisor = Detalle(id)
        Dim resultado = FacturacionElectronicaPos.CancelarCfdiCartaPorte(
            empresaId, emisor.EmisorId, emisorRfc, facturamaId, motivoSat,
            If(motivoSat = "01", uuidSustitucion, Nothing))
        ' A failure is logged with the remote message and then thrown, and the row's status is
        ' left unchanged.
        If Not resultado.Exitoso Then
            Bitacora.RegistrarBitacora("CANCELAR_CFDI_FALLO", "log_cartas_porte", id,
                "UUID " & uuid & " motivo " & motivoSat & ": " & resultado.MensajeError)
            Throw New InvalidOperationException(
                If(resultado.MensajeError, "Facturama no cancelo."))
        End If
        ' On success, a MensajeError of "pending" (in any case) means the receiver still has to
        ' accept, which maps to CANCELACION_PENDIENTE; anything else maps to CANCELADA.
        Dim estatusNuevo As String = If(String.Equals(resultado.MensajeError, "pending",
            StringComparison.OrdinalIgnoreCase), "CANCELACION_PENDIENTE", "CANCELADA")
        Dim msg As String = "Cancelada ante el SAT, motivo " & motivoSat &
            If(motivoSat = "01", " (la sustituye " & uuidSustitucion & ")", "") &
            If(nota <> "", ": " & nota, "") &
            If(estatusNuevo = "CANCELACION_PENDIENTE", " -- pendiente de que el receptor la acepte (72 h)", "")
        ' This is a new connection opened after the remote call. The row is updated by id alone,
        ' without rechecking its status.
        Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
            conn.Open()
            Using cmd As New NpgsqlCommand("UPDATE log_cartas_porte " &
                "SET estatus=@e, error=@m, updated_at=CURRENT_TIMESTAMP WHERE id=@id", conn)
                cmd.Parameters.AddWithValue("@e", estatusNuevo)
                ' The stored message is cut to its first 2000 characters.
                cmd.Parameters.AddWithValue("@m", If(msg.Length > 2000, msg.Substring(0, 2000), msg))
                cmd.Parameters.AddWithValue("@id", id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' The audit entry repeats the UUID, reason, substitution, new status, user and note.
        Bitacora.RegistrarBitacora("CANCELAR_CFDI", "log_cartas_porte", id,
            "Carta porte UUID " & uuid & " motivo " & motivoSat &
            If(motivoSat = "01" AndAlso uuidSustitucion <> "", " (la sustituye el UUID " &
                uuidSustitucion & ")", "") & " -> " & estatusNuevo &
            " (usuario " & usuarioId & ")" & If(nota <> "", ". " & nota, ""))
        ' Returns the row as it is now stored, with the new status and message.
        Return Detalle(id)
    End Function

End Class
