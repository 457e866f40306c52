Imports System
Imports System.Collections.Generic
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Reflection
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports Npgsql

Partial Public Module FacturacionElectronicaPos

    '═══════════════════════════════════════════════════════════════
    '  FACTURA CORREGIDA CON FOLIO NUEVO (SUSTITUCION CON NUMERO NUEVO)
    '  La forma normal y segura de corregir un CFDI timbrado: se prepara
    '  una copia en BORRADOR (folio nuevo, lo corregido ya aplicado), se
    '  timbra por la ruta normal; APENAS el SAT da el UUID, en el MISMO
    '  instante cambia de sitio todo lo vigente —la remision que amparaba,
    '  la percepcion de nomina, y el campo Sustituye del cliente—, se
    '  cancela la factura vieja en el SAT y el documento viejo pasa a
    '  CANCELADO en el sistema. Si algo falla antes de timbrar, no se toco
    '  nada: se borra el borrador y se libera su folio.
    '═══════════════════════════════════════════════════════════════

    ''' <summary>Las columnas de la tabla que se copian tal cual, menos las nombradas, separadas
    ''' por coma y entre comillas, en el orden de la tabla.</summary>
    Private Function ColsTransfer(cn As NpgsqlConnection, tx As NpgsqlTransaction, tabla As String, ParamArray excluir() As String) As String
        Using cmd As New NpgsqlCommand("SELECT string_agg(quote_ident(attname), ', ' ORDER BY attnum) FROM pg_attribute" &
                " WHERE attrelid = to_regclass(@t) AND attnum > 0 AND NOT attisdropped AND NOT (attname = ANY(@x))", cn, tx)
            cmd.Parameters.AddWithValue("@t", tabla)
            cmd.Parameters.AddWithValue("@x", excluir)
            Return Convert.ToString(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' Clona un documento en borrador con folio nuevo, aplicando las
    ''' correcciones de partida/total/observaciones y, si se pidio,
    ''' conservando el total —redondeando el subtotal hasta que el total
    ''' nuevo quede exacto. Devuelve el id del borrador; las remisiones
    ''' tocadas salen en remisionesTocadas para recalcularlas.
    ''' </summary>
    Private Function PrepararCopia(cn As NpgsqlConnection, tx As NpgsqlTransaction, documentoId As Long, folioNum As Long, usuarioId As Integer,
                                   obs As List(Of ObservacionPartidaDTO), correccion As CorreccionCfdiDTO, moverRetenciones As Boolean, ByRef remisionesTocadas As List(Of Long)) As Long
        Dim nuevoId As Long
        ' Every column named here is left out of the copied list. The last five are supplied
        ' explicitly in the INSERT, so taking one of them off this list would name the column
        ' twice. The CFDI, sync and linkage columns are dropped so the copy starts unstamped and
        ' unlinked.
        Dim colsDoc = ColsTransfer(cn, tx, "ven_documentos", "id", "folio", "usuario_id", "intento_id",
            "uid", "created_at", "updated_at",
            "cfdi_uuid", "cfdi_estatus", "cfdi_fecha_timbrado", "cfdi_ultimo_error", "cfdi_error_fecha",
            "cfdi_intentos", "cfdi_xml", "cfdi_pdf", "cfdi_facturama_id",
            "veces_impreso", "orden_remota_uid", "sync_version", "retencion_total", "sustituido_por_id",
            "sustituye_a_id", "enlace_origen_esquema", "enlace_origen_documento_id", "enlace_origen_folio",
            "estatus", "retencion_incluida_en_total")
        Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos (" & colsDoc & ", folio, usuario_id, sustituye_a_id, estatus, retencion_incluida_en_total) " &
                "SELECT " & colsDoc & ", @folio, @u, id, 'ABIERTO', @incl FROM ven_documentos WHERE id=@id RETURNING id", cn, tx)
            cmd.Parameters.AddWithValue("@folio", folioNum)
            cmd.Parameters.AddWithValue("@u", usuarioId)
            cmd.Parameters.AddWithValue("@id", documentoId)
            cmd.Parameters.AddWithValue("@incl", correccion IsNot Nothing AndAlso correccion.ConservarTotal)
            nuevoId = Convert.ToInt64(cmd.ExecuteScalar())
        End Using
        Dim colsDet = ColsTransfer(cn, tx, "ven_documentos_detalle", "id", "documento_id", "uid", "created_at", "sync_version")
        Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos_detalle (" & colsDet & ", documento_id) " &
                "SELECT " & colsDet & ", @n FROM ven_documentos_detalle WHERE documento_id=@id ORDER BY renglon, id", cn, tx)
            cmd.Parameters.AddWithValue("@n", nuevoId)
            cmd.Parameters.AddWithValue("@id", documentoId)
            cmd.ExecuteNonQuery()
        End Using
        ' Lo corregido se aplica sobre la copia: aquí la factura queda ya con todo lo nuevo.
        AplicarObservacionesPartidas(cn, tx, nuevoId, obs)
        remisionesTocadas = AplicarRemisiones(cn, tx, documentoId, nuevoId, obs)
        If correccion IsNot Nothing AndAlso correccion.ObservacionesDocumento IsNot Nothing Then
            ' A blank correction after trimming clears the observations. A Nothing correction
            ' keeps the copied text.
            Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET observaciones=NULLIF(@o,'') WHERE id=@n", cn, tx)
                cmd.Parameters.AddWithValue("@o", correccion.ObservacionesDocumento.Trim())
                cmd.Parameters.AddWithValue("@n", nuevoId)
                cmd.ExecuteNonQuery()
            End Using
        End If
        ' Para que el timbrado del borrador no genere y deje como vigente una
        ' percepcion "nueva", las que amparaba el folio vigente se reasignan al
        ' borrador; si después se cancela la sustitución, BorrarCopia las regresa.
        If moverRetenciones Then
            Using cmd As New NpgsqlCommand("UPDATE fis_retenciones_cfdi SET documento_id=@n WHERE documento_id=@id", cn, tx)
                cmd.Parameters.AddWithValue("@n", nuevoId)
                cmd.Parameters.AddWithValue("@id", documentoId)
                cmd.ExecuteNonQuery()
            End Using
        End If
        Return nuevoId
    End Function

    ''' <summary>
    ''' Recalcula el documento para que el subtotal quede exactamente en el
    ''' valor pedido —escalando los importes de los renglones, que arrastra
    ''' IVA y total, y absorbiendo el redondeo en el último renglón— y lo
    ''' persiste para que el CFDI salga a ese subtotal.
    ''' </summary>
    Private Sub PonerSubtotal(docId As Long, sNuevo As Decimal)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Dim sActual As Decimal
                Using cmd As New NpgsqlCommand("SELECT COALESCE(SUM(importe_neto),0) FROM ven_documentos_detalle WHERE documento_id=@d", cn, tx)
                    cmd.Parameters.AddWithValue("@d", docId)
                    sActual = Convert.ToDecimal(cmd.ExecuteScalar())
                End Using
                ' A zero sum would make the scale factor divide by zero, and an invoice with no
                ' amount has no total to keep.
                If sActual = 0 Then Throw New InvalidOperationException("La factura no tiene importe: no se puede conservar el total.")
                ' Scale factor for every amount column. Example: lines summing 100.00 and a target
                ' of 116.00 give k = 1.16, so a 40.00 line becomes 46.40. Each column is rounded
                ' to 4 decimals, and the statement after the scaling absorbs the rounding
                ' leftover.
                Dim k = sNuevo / sActual
                Using cmd As New NpgsqlCommand(
                    "UPDATE ven_documentos_detalle SET precio_unitario=round(precio_unitario*@k,4), importe_neto=round(importe_neto*@k,4)," & vbCrLf &
                    "  descuento_importe=round(COALESCE(descuento_importe,0)*@k,4), impuesto_importe=round(COALESCE(impuesto_importe,0)*@k,4), impuesto2_importe=round(COALESCE(impuesto2_importe,0)*@k,4)," & vbCrLf &
                    "  impuesto3_importe=round(COALESCE(impuesto3_importe,0)*@k,4), impuesto4_importe=round(COALESCE(impuesto4_importe,0)*@k,4), impuesto5_importe=round(COALESCE(impuesto5_importe,0)*@k,4)," & vbCrLf &
                    "  total_linea=round(total_linea*@k,4) WHERE documento_id=@d;" & vbCrLf &
                    "UPDATE ven_documentos_detalle SET importe_neto=importe_neto + (@s - (SELECT SUM(importe_neto) FROM ven_documentos_detalle WHERE documento_id=@d))," & vbCrLf &
                    "  total_linea=total_linea + (@s - (SELECT SUM(importe_neto) FROM ven_documentos_detalle WHERE documento_id=@d)) * (1 + COALESCE(impuesto_tasa,0))," & vbCrLf &
                    "  impuesto_importe=COALESCE(impuesto_importe,0) + (@s - (SELECT SUM(importe_neto) FROM ven_documentos_detalle WHERE documento_id=@d)) * COALESCE(impuesto_tasa,0)" & vbCrLf &
                    "WHERE id=(SELECT id FROM ven_documentos_detalle WHERE documento_id=@d ORDER BY renglon DESC, id DESC LIMIT 1);" & vbCrLf &
                    "UPDATE ven_documentos d SET subtotal=x.s, impuesto_total=x.i, total=x.t FROM (SELECT SUM(importe_neto) s," & vbCrLf &
                    "  SUM(COALESCE(impuesto_importe,0)+COALESCE(impuesto2_importe,0)+COALESCE(impuesto3_importe,0)+COALESCE(impuesto4_importe,0)+COALESCE(impuesto5_importe,0)) i," & vbCrLf &
                    "  SUM(total_linea) t FROM ven_documentos_detalle WHERE documento_id=@d) x WHERE d.id=@d", cn, tx)
                    cmd.Parameters.AddWithValue("@k", k)
                    cmd.Parameters.AddWithValue("@s", sNuevo)
                    cmd.Parameters.AddWithValue("@d", docId)
                    cmd.ExecuteNonQuery()
                End Using
                ' This commits on its own connection, so each trial subtotal is stored before the
                ' next CFDI is built from the database.
                tx.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Ajusta el redondeo del SAT para que el total facturado sea exactamente
    ''' el objetivo. El CFDI impreso por el SAT redondea cada renglón a
    ''' centavos, así que el total depende del subtotal entero y no es lineal:
    ''' hay que probar, programa el subtotal, timbra y ver el total que queda.
    ''' Devuelve un aviso si no se pudo lograr (por la granularidad, queda lo
    ''' más cercano posible).
    ''' </summary>
    Private Function AjustarAlTotal(docId As Long, objetivo As Decimal, usuarioId As Integer, sustituyeUuid As String) As String
        ' Se busca la mejor opción POSIBLE, no la primera que aparezca: la
        ' granularidad del SAT (0.01 × tasa de IVA por renglón) hace que muchos
        ' resultados ni siquiera sean alcanzables; afinar hasta cero puede
        ' acercar al total exacto y, a mitad de un rango inalcanzable,
        ' dispararse al doble del objetivo. Se guardan todos los intentos y,
        ' al final, el mejor; y se evita reintentar un valor que ya no cambia
        ' el subtotal porque no va a cambiar nada del SAT.
        Dim mejorS = 0D, mejorDif As Decimal = Decimal.MaxValue, mejorTotal = 0D
        Dim probados As New HashSet(Of Decimal)
        ' There are at most 8 trials, and each one builds a full CFDI through
        ' TimbrarDocumentoSinCorreo. Any failed build throws, and the caller then deletes the
        ' copy.
        For intento = 1 To 8
            Dim prev As New PreviaCfdiDTO
            Dim r = TimbrarDocumentoSinCorreo(docId, usuarioId, sustituyeUuid, prev)
            If r Is Nothing OrElse Not r.Exitoso Then
                Throw New InvalidOperationException("No se pudo armar el CFDI para conservar el total: " & If(r Is Nothing, "sin respuesta", r.MensajeError))
            End If
            ' El subtotal que se programó realmente: el del archivo quitaría de
            ' más el descuento, que es independiente del subtotal.
            Dim sFijado = Math.Round(prev.Subtotal - prev.Descuento, 2, MidpointRounding.AwayFromZero)
            probados.Add(sFijado)
            Dim resto = objetivo - prev.Total
            ' mejorDif starts at Decimal.MaxValue, so the first trial is always recorded as the
            ' best so far.
            If Math.Abs(resto) < mejorDif Then
                mejorDif = Math.Abs(resto) : mejorS = sFijado : mejorTotal = prev.Total
            End If
            If resto = 0 Then Return ""
            ' A zero subtotal would divide by zero, so a 1:1 ratio is assumed instead.
            Dim k = If(sFijado <> 0, prev.Total / sFijado, 1D)
            ' Next subtotal, estimated from the ratio the last trial produced. Example: target
            ' 1160.00, trial total 1159.98, subtotal 1000.00. That gives k = 1.15998 and a
            ' remainder of 0.02, so the next subtotal is round(1000 + 0.0172, 2) = 1000.02.
            Dim sNuevo = Math.Round(sFijado + resto / k, 2, MidpointRounding.AwayFromZero)
            If probados.Contains(sNuevo) Then
                ' El mismo subtotal se trabajaría igual: se fuerza un centavo
                ' para que el SAT redondee distinto, procurando no meterse en
                ' el rango inalcanzable (al alza si el total se quedó corto).
                sNuevo = sFijado + If(resto > 0, 0.01D, -0.01D)
            End If
            ' Both the estimate and the one-cent nudge were already tried, so no untried value is
            ' left and the search stops early.
            If probados.Contains(sNuevo) Then Exit For
            PonerSubtotal(docId, sNuevo)
        Next
        ' Se deja el mejor subtotal encontrado.
        PonerSubtotal(docId, mejorS)
        ' This warning is returned whenever no trial hit the target exactly, even if the best
        ' total is only a cent away.
        Return "Por el redondeo del SAT el total no puede ser exactamente " & objetivo.ToString("N2") & ": queda en " & mejorTotal.ToString("N2") & "."
    End Function

    ''' <summary>
    ''' Borra el documento borrador y su detalle y libera el folio reservado
    ''' —solo si sigue siendo el último, para no pisar un folio más nuevo
    ''' que alguien más haya tomado—, y regresa las percepciones de nómina
    ''' que se le movieron para el timbrado.
    ''' </summary>
    Private Sub BorrarCopia(nuevoId As Long, viejoId As Long,
                            Optional sucursalId As Integer = 0, Optional tipoId As Integer = 0,
                            Optional serie As String = "", Optional folioNum As Long = 0)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Using cmd As New NpgsqlCommand(
                    "UPDATE fis_retenciones_cfdi SET documento_id=@id WHERE documento_id=@n;" & vbCrLf &
                    "DELETE FROM ven_documentos_detalle WHERE documento_id=@n AND EXISTS (SELECT 1 FROM ven_documentos WHERE id=@n AND cfdi_uuid IS NULL);" & vbCrLf &
                    "DELETE FROM ven_documentos WHERE id=@n AND cfdi_uuid IS NULL;" & vbCrLf &
                    "UPDATE ven_documentos_folios SET ultimo_folio=ultimo_folio-1 WHERE @f>0 AND sucursal_id=@s AND tipo_documento_id=@t AND serie=@serie::citext AND ultimo_folio=@f", cn, tx)
                    cmd.Parameters.AddWithValue("@id", viejoId)
                    cmd.Parameters.AddWithValue("@n", nuevoId)
                    cmd.Parameters.AddWithValue("@s", sucursalId)
                    cmd.Parameters.AddWithValue("@t", tipoId)
                    cmd.Parameters.AddWithValue("@serie", serie)
                    cmd.Parameters.AddWithValue("@f", folioNum)
                    cmd.ExecuteNonQuery()
                End Using
                tx.Commit()
            End Using
        End Using
    End Sub

    Private Function TotalDelXml(xml As String) As Decimal
        Dim v As Decimal
        ' The required whitespace before Total keeps SubTotal from matching. A missing or
        ' unparsable value leaves v at 0, and the caller treats anything at or below 0 as
        ' unreadable. Parsing uses the invariant culture because the XML always uses a dot for
        ' decimals.
        Decimal.TryParse(Regex.Match(If(xml, ""), "<cfdi:Comprobante[^>]*\sTotal=""([^""]+)""").Groups(1).Value, NumberStyles.Number, CultureInfo.InvariantCulture, v)
        Return v
    End Function

    ''' <summary>
    ''' Corrige un CFDI timbrado amerita cambios que modifican su estructura:
    ''' clona el documento con folio nuevo y timbra ese clon; solo ya con el
    ''' UUID y lo corregido vigente sobre el folio nuevo, la remision que amparaba,
    ''' la percepcion de nomina y el Sustituye saltan al timbrado nuevo,
    ''' se cancela la factura vieja motivo 01 y el documento viejo queda CANCELADO.
    ''' 
    ''' No toca nada hasta tener el UUID: si antes falla (timbrado o lo
    ''' que sea), borra el clon y libera su folio, y el documento vigente sigue
    ''' intacto con su mismo folio, timbrable.
    ''' </summary>
    Private Function SustituirConFolioNuevo(documentoId As Long, uuidAnterior As String, usuarioId As Integer,
                                            obs As List(Of ObservacionPartidaDTO), correccion As CorreccionCfdiDTO) As SustitucionCfdiResultadoDTO
        Dim rp As New SustitucionCfdiResultadoDTO With {.UuidAnterior = uuidAnterior}
        Dim nuevoId As Long, folioNum As Long, sucursalId As Integer, tipoId As Integer
        Dim serie As String = "", folio As String = "", xmlAnterior As String = ""
        Dim remisionesTocadas As New List(Of Long)

        ' Se toma el folio y se crea el clon en un mismo candado de consecutivo,
        ' y en una misma transaccion: un clon a medio hacer huerfano, o el folio
        ' perdiendo al otro en la cola del candado, son escenarios potenciales
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    ' FOR UPDATE holds the original row until commit or rollback. The folio and
                    ' the copy are created in this same transaction, so a rollback undoes both.
                    Using cmd As New NpgsqlCommand("SELECT sucursal_id, tipo_documento_id, COALESCE(serie::text,''), " & FolioDocumento.FragmentoSql("d") & ", COALESCE(cfdi_xml,'') FROM ven_documentos d WHERE id=@id FOR UPDATE", cn, tx)
                        cmd.Parameters.AddWithValue("@id", documentoId)
                        Using dr = cmd.ExecuteReader()
                            dr.Read() : sucursalId = dr.GetInt32(0) : tipoId = dr.GetInt32(1) : serie = dr.GetString(2) : folio = dr.GetString(3) : xmlAnterior = dr.GetString(4)
                        End Using
                    End Using
                    folioNum = DocumentosPos.ObtenerSiguienteFolio(cn, tx, sucursalId, tipoId, serie)
                    nuevoId = PrepararCopia(cn, tx, documentoId, folioNum, usuarioId, obs, correccion, True, remisionesTocadas)
                    tx.Commit()
                Catch ex As Exception
                    tx.Rollback()
                    rp.Mensaje = "No se pudo preparar la factura con folio nuevo: " & ex.Message & ". No se toco nada."
                    Return rp
                End Try
            End Using
        End Using
        rp.DocumentoIdNuevo = nuevoId : rp.FolioNuevo = FolioDocumento.Formatear(serie, folioNum)

        ' Se timbra el clon —borrador— con todo lo vigente corregido:
        ' de aquí sale el UUID y la fecha nueva.
        Dim av As String = ""
        Dim rn As ResultadoTimbradoDTO
        Try
            If correccion IsNot Nothing AndAlso correccion.ConservarTotal Then
                ' The total to keep is read from the stamped XML, not from the table, because the
                ' SAT's per-line rounding is what the customer received.
                Dim totalVigente = TotalDelXml(xmlAnterior)
                If totalVigente <= 0 Then Throw New InvalidOperationException("No se pudo leer el total del CFDI vigente.")
                av = AjustarAlTotal(nuevoId, totalVigente, usuarioId, uuidAnterior)
            End If
            rn = TimbrarDocumentoSinCorreo(nuevoId, usuarioId, uuidAnterior, Nothing)
        Catch ex As Exception
            rn = New ResultadoTimbradoDTO With {.Exitoso = False, .MensajeError = ex.Message}
        End Try
        If rn Is Nothing OrElse Not rn.Exitoso Then
            ' El clon no timbro: la factura vigente queda como estaba —con su
            ' UUID, su folio y todo— y se deshace el clon, incluyendo las
            ' percepciones que se le reasignaron y el folio que se le aparto.
            BorrarCopia(nuevoId, documentoId, sucursalId, tipoId, serie, folioNum)
            rp.DocumentoIdNuevo = 0 : rp.FolioNuevo = ""
            rp.Mensaje = "No se timbro la factura corregida: " & If(rn Is Nothing, "sin respuesta", rn.MensajeError) &
                        ". La " & folio & " sigue vigente y no se toco."
            Return rp
        End If
        AnotarResultadoTimbrado(nuevoId, rn)
        rp.UuidNuevo = rn.Uuid

        ' El clon ya es donde viven las cosas que se movieron: el documento viejo
        ' queda CANCELADO y el Sustituye ya le apunta; lo que amparaba la
        ' remision o el complemento de nomina antes, se recalcula
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                ' The old document is marked CANCELADO locally before the SAT cancellation is
                ' sent. If that cancellation fails, this mark stays in place, and
                ' CancelarCfdiSustituido can be run again later without stamping again.
                Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET estatus='CANCELADO', sustituido_por_id=@n WHERE id=@id", cn, tx)
                    cmd.Parameters.AddWithValue("@n", nuevoId)
                    cmd.Parameters.AddWithValue("@id", documentoId)
                    cmd.ExecuteNonQuery()
                End Using
                RecalcularReferenciadas(cn, tx, remisionesTocadas)
                tx.Commit()
            End Using
        End Using
        Bitacora.RegistrarBitacora("SUSTITUIR_CFDI", "ven_documentos", documentoId, "La " & folio & " (UUID " & uuidAnterior & ") se sustituye por la " & rp.FolioNuevo & " (UUID " & rn.Uuid & ")" & If(remisionesTocadas.Count > 0, "; cambia la remision que ampara", "") & If(correccion IsNot Nothing AndAlso correccion.ConservarTotal, "; conserva el total", ""))

        Dim r = CancelarCfdiSustituido(documentoId, uuidAnterior, usuarioId)
        rp.EstatusAnterior = r.EstatusAnterior
        ' Exitoso reflects only the SAT cancellation. By this point the new invoice is already
        ' stamped and linked either way.
        rp.Exitoso = r.Exitoso
        rp.Mensaje = "Factura corregida " & rp.FolioNuevo & " (UUID " & rp.UuidNuevo & "). La " & folio & " queda cancelada en el sistema. " & r.Mensaje
        If av <> "" Then rp.Mensaje &= " " & av
        If rn.Avisos IsNot Nothing AndAlso rn.Avisos.Count > 0 Then rp.Mensaje &= " " & String.Join(" ", rn.Avisos)
        ' La factura con folio nuevo va al cliente; si el correo falla, la
        ' sustitucion ya quedo hecha.
        Try
            CorreoSalidaPos.EnviarAutomatico(nuevoId, usuarioId)
        Catch
        End Try
        Return rp
    End Function

    ' ──────────────────────────────────────────────────────────────
    '  Cancela el CFDI anterior —ya sustituido por uno nuevo en el
    '  trabajo normal de sustituir; ademas sirve para limpiar lo que
    '  un fallo, caida o cierre a media correccion deje defasado—, y
    '  el documento anterior queda CANCELADO en el sistema.
    '  Se manda la cancelacion al SAT con el folio nuevo y el motivo
    '  01; la cancelacion es inmediata o pendiente de aceptacion y
    '  las dos quedan registradas, como el formulario de cancelar.
    ' ──────────────────────────────────────────────────────────────
    Public Function CancelarCfdiSustituido(documentoId As Long, uuidAnterior As String, usuarioId As Integer) As SustitucionCfdiResultadoDTO
        Dim rs As New SustitucionCfdiResultadoDTO With {.UuidAnterior = uuidAnterior}
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    Dim uuidNuevo As String
                    Dim sucursalId As Integer
                    Dim sustituidoPorId As Long = 0
                    ' The replacing UUID comes from the document named in sustituido_por_id.
                    ' Without one, it falls back to the document's own current UUID, which equals
                    ' uuidAnterior when nothing has replaced it yet.
                    Using cmd As New NpgsqlCommand("SELECT COALESCE(CASE WHEN d.sustituido_por_id IS NOT NULL THEN (SELECT n.cfdi_uuid FROM ven_documentos n WHERE n.id=d.sustituido_por_id) ELSE d.cfdi_uuid END,''), s.empresa_id, COALESCE(d.sustituido_por_id,0) " &
                            "FROM ven_documentos d INNER JOIN sis_sucursales s ON s.id = d.sucursal_id WHERE d.id=@id FOR UPDATE OF d", cn, tx)
                        cmd.Parameters.AddWithValue("@id", documentoId)
                        Using dr = cmd.ExecuteReader()
                            If Not dr.Read() Then Throw New InvalidOperationException("Documento no encontrado.")
                            uuidNuevo = dr.GetString(0) : sucursalId = dr.GetInt32(1) : sustituidoPorId = dr.GetInt64(2)
                        End Using
                    End Using
                    ' Los dos UUID a la vista en el candado: la cancelacion se
                    ' manda con el folio nuevo, sin poder moverse a media tirada; y
                    ' si el anterior es el vigente no hay nada que sustituir, pues se
                    ' le da la vuelta a cancelar la factura vigente.
                    If uuidNuevo = "" OrElse String.Equals(uuidNuevo, uuidAnterior, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("El CFDI " & uuidAnterior & " todavia es el vigente del documento: primero se timbra el que lo sustituye.")
                    rs.UuidNuevo = uuidNuevo
                    ' Mismo primitivo que cancelar: la identificacion interna de
                    ' Facturama del CFDI anterior, la del ultimo movimiento con ella
                    Dim facturamaId As String = Nothing
                    ' The latest movement carrying this UUID is used first. The document row is
                    ' used only while it still holds the old UUID.
                    Using cmd As New NpgsqlCommand("SELECT cfdi_facturama_id FROM fis_movimientos_cfdi WHERE documento_id=@id AND cfdi_uuid=@u AND COALESCE(cfdi_facturama_id,'')<>'' ORDER BY id DESC LIMIT 1", cn, tx)
                        cmd.Parameters.AddWithValue("@id", documentoId) : cmd.Parameters.AddWithValue("@u", uuidAnterior)
                        Dim v = cmd.ExecuteScalar()
                        If v IsNot Nothing AndAlso Not IsDBNull(v) Then facturamaId = v.ToString()
                    End Using
                    If String.IsNullOrWhiteSpace(facturamaId) Then
                        Using cmd As New NpgsqlCommand("SELECT cfdi_facturama_id FROM ven_documentos WHERE id=@id AND cfdi_uuid=@u", cn, tx)
                            cmd.Parameters.AddWithValue("@id", documentoId) : cmd.Parameters.AddWithValue("@u", uuidAnterior)
                            Dim v = cmd.ExecuteScalar()
                            If v IsNot Nothing AndAlso Not IsDBNull(v) Then facturamaId = v.ToString()
                        End Using
                    End If
                    If String.IsNullOrWhiteSpace(facturamaId) Then Throw New InvalidOperationException("No se encontro el identificador de Facturama del CFDI " & uuidAnterior & ".")
                    Dim emisor = ObtenerDatosEmisor(cn, tx, sucursalId)
                    ' The row lock is held across the remote cancellation call. A second run for
                    ' the same document waits until this one commits or rolls back.
                    CompletarCredencialesFacturama(cn, tx, emisor)
                    ' Motivo 01 - Comprobantes emitidos con errores con relacion.
                    ' El folio nuevo declarado al sat es el del comprobante que sustituye a este
                    Dim rcan = EnviarCancelacionAFacturama(emisor, facturamaId, FormaEfectivoSat, uuidNuevo)
                    If Not rcan.Exitoso Then
                        ' A rejected cancellation records nothing, so a retry starts from the same
                        ' state.
                        tx.Rollback()
                        rs.Mensaje = "El anterior (" & uuidAnterior & ") NO se cancelo: " & rcan.MensajeError & ". Se reintenta sin volver a timbrar."
                        Return rs
                    End If
                    ' The remote call reports a pending cancellation through MensajeError set to
                    ' "pending". Any other successful reply counts as an immediate cancellation.
                    rs.EstatusAnterior = If(rcan.MensajeError = "pending", "CANCELACION_PENDIENTE", "CANCELADO")
                    IntegridadModulosPos.RegistrarMovimientoFiscal(cn, tx, documentoId, "CANCELADO", uuidAnterior, facturamaId, Nothing, rs.EstatusAnterior, Nothing, FormaEfectivoSat, uuidNuevo, Nothing, usuarioId)
                    If sustituidoPorId > 0 Then
                        ' This only writes when the document was replaced and still carries the
                        ' old UUID. The document's current CFDI status is never overwritten with
                        ' the old one's.
                        Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET cfdi_estatus=@e WHERE id=@id AND cfdi_uuid=@u", cn, tx)
                            cmd.Parameters.AddWithValue("@e", rs.EstatusAnterior) : cmd.Parameters.AddWithValue("@id", documentoId) : cmd.Parameters.AddWithValue("@u", uuidAnterior)
                            cmd.ExecuteNonQuery()
                        End Using
                    End If
                    tx.Commit()
                    Bitacora.RegistrarBitacora("CANCELAR_CFDI", "ven_documentos", documentoId, "UUID " & uuidAnterior & " motivo 01, sustituido por " & uuidNuevo)
                    rs.Exitoso = True
                    rs.Mensaje = If(rs.EstatusAnterior = "CANCELADO", "El anterior (" & uuidAnterior & ") quedo cancelado.", "La cancelacion del anterior (" & uuidAnterior & ") quedo PENDIENTE: el cliente tiene que aceptarla en el SAT.")
                    Return rs
                Catch ex As Exception
                    ' Rollback is wrapped because an exception thrown after Commit would make
                    ' Rollback itself throw.
                    Try : tx.Rollback() : Catch : End Try
                    rs.Mensaje = ex.Message : Return rs
                End Try
            End Using
        End Using
        Return rs
    End Function

    ' ──────────────────────────────────────────────────────────────
    '  Cancelación pendiente: el cliente tiene que entrar a Buzón Tributario
    '  y aceptarla en el SAT para que procese. El sistema no se entera del
    '  SAT; se consulta más tarde y cambia a Cancelado cuando el cliente ya la aceptó.
    '  Es consulta a Facturama (Facturama recibe la aceptación del SAT y la
    '  refleja); una cancelación hecha directo ante el SAT, sin pasar por el
    '  sistema, este aviso no la conoce.
    ' ──────────────────────────────────────────────────────────────
    Public Function VerificarEstatusCancelacion(documentoId As Long) As ResultadoTimbradoDTO
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    Dim uuid As String, facturamaId As String, estatus As String, sucursalId As Integer
                    Using cmd As New NpgsqlCommand("SELECT d.cfdi_uuid, d.cfdi_facturama_id, d.cfdi_estatus, s.empresa_id FROM ven_documentos d INNER JOIN sis_sucursales s ON s.id = d.sucursal_id WHERE d.id=@id FOR UPDATE", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", documentoId)
                        Using dr = cmd.ExecuteReader()
                            If Not dr.Read() Then Throw New InvalidOperationException("Documento no encontrado.")
                            uuid = If(dr.IsDBNull(0), Nothing, dr.GetString(0))
                            facturamaId = If(dr.IsDBNull(1), Nothing, dr.GetString(1))
                            estatus = If(dr.IsDBNull(2), Nothing, dr.GetString(2))
                            sucursalId = dr.GetInt32(3)
                        End Using
                    End Using
                    ' Only documents whose CFDI status is CANCELACION_PENDIENTE are checked. A
                    ' NULL status also fails here, and is reported as not stamped.
                    If estatus <> "CANCELACION_PENDIENTE" Then Throw New InvalidOperationException("Este documento no tiene una cancelacion pendiente por verificar (estatus actual: " & If(estatus, "sin timbrar") & ").")
                    If String.IsNullOrWhiteSpace(facturamaId) Then Throw New InvalidOperationException("Este CFDI no tiene el identificador interno de Facturama guardado (se timbro con una version anterior del sistema).")
                    Dim emisor = ObtenerDatosEmisor(cn, tx, sucursalId)
                    CompletarCredencialesFacturama(cn, tx, emisor)
                    Dim r = ConsultarEstatusEnFacturama(emisor, facturamaId)
                    If r.Exitoso Then
                        ' "canceled" maps to CANCELADO and "active" to TIMBRADO. Any other status,
                        ' including an empty one, leaves the cancellation pending and writes
                        ' nothing.
                        Dim nuevoEstatus = If(r.MensajeError = "canceled", "CANCELADO", If(r.MensajeError = "active", "TIMBRADO", "CANCELACION_PENDIENTE"))
                        If nuevoEstatus <> "CANCELACION_PENDIENTE" Then
                            Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET cfdi_estatus=@estatus WHERE id=@id", cn)
                                cmd.Transaction = tx
                                cmd.Parameters.AddWithValue("@estatus", nuevoEstatus)
                                cmd.Parameters.AddWithValue("@id", documentoId)
                                cmd.ExecuteNonQuery()
                            End Using
                            IntegridadModulosPos.RegistrarMovimientoFiscal(cn, tx, documentoId, "CAMBIO_ESTATUS", uuid, facturamaId, Nothing, nuevoEstatus, Nothing, "respuesta del SAT: " & r.MensajeError, Nothing, Nothing, Nothing)
                            tx.Commit()
                            Bitacora.RegistrarBitacora("VERIFICAR_CANCELACION_CFDI", "ven_documentos", documentoId, "UUID " & uuid & " -> " & nuevoEstatus)
                        Else
                            tx.Rollback()
                        End If
                    Else
                        tx.Rollback()
                    End If
                    ' On success, MensajeError carries the raw Facturama status, not an error.
                    Return r
                Catch ex As Exception
                    tx.Rollback()
                    Return New ResultadoTimbradoDTO With {.Exitoso = False, .MensajeError = ex.Message}
                End Try
            End Using
        End Using
    End Function

    Private Function ConsultarEstatusEnFacturama(emisor As DatosEmisorDTO, facturamaId As String) As ResultadoTimbradoDTO
        Try
            Using http As New HttpClient()
                http.BaseAddress = New Uri(ObtenerBaseUrl(emisor.FacturamaModo))
                ' HTTP Basic credentials are the user and the API key joined by a colon, encoded
                ' in Base64.
                Dim credenciales = Convert.ToBase64String(Encoding.UTF8.GetBytes(emisor.FacturamaUsuario & ":" & emisor.FacturamaApiKey))
                http.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Basic", credenciales)
                Dim resp = http.GetAsync("/api-lite/cfdis/" & Uri.EscapeDataString(facturamaId)).GetAwaiter().GetResult()
                Dim cuerpo = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                If Not resp.IsSuccessStatusCode Then Return New ResultadoTimbradoDTO With {.Exitoso = False, .MensajeError = "Facturama rechazo la consulta (" & CInt(resp.StatusCode) & "): " & cuerpo}
                Using doc = JsonDocument.Parse(cuerpo)
                    Dim raiz = doc.RootElement
                    Dim estado As JsonElement
                    ' A reply with no Status property yields an empty status, which the caller
                    ' treats as still pending.
                    Dim status = If(raiz.TryGetProperty("Status", estado), estado.GetString(), "")
                    Return New ResultadoTimbradoDTO With {.Exitoso = True, .FacturamaId = facturamaId, .MensajeError = status}
                End Using
            End Using
        Catch ex As Exception
            ' Network and JSON errors are returned as a failed result, so the caller only rolls
            ' back and never throws.
            Return New ResultadoTimbradoDTO With {.Exitoso = False, .MensajeError = "Error de comunicacion con Facturama: " & ex.Message}
        End Try
    End Function
End Module
