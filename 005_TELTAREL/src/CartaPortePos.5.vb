' Stores carta porte records in the log_cartas_porte table and reads them back for the list,
' detail, PDF and XML views. Guardar writes a row of summary columns plus the whole DTO as jsonb,
' using the caller's connection and transaction. Detalle rebuilds the DTO from that jsonb,
' overlays the column values, derives the cancel and replace flags, and loads the activity trail.
' The trail lives in sis_bitacora_sistema, which RegistrarPdf writes to and which SqlConteoRastro
' and LeerRastro read back. entidad_id there is matched against the carta id as text.
Imports Npgsql
Imports NpgsqlTypes
Imports System.Text.Json

Partial Public NotInheritable Class CartaPortePos

    ''' <summary>
    ''' Inserts when cp.Id is 0 and otherwise updates the row with that id. Both branches return the
    ''' id through RETURNING, write it into cp.Id and return it. Commit or rollback is left to
    ''' whoever owns tx. If an update matches no row, ExecuteScalar yields Nothing and
    ''' Convert.ToInt64 turns that into 0.
    ''' </summary>
    Private Shared Function Guardar(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                    cp As CartaPorteDTO, xmlCfdi As String, usuarioId As Integer) As Long

        ' A location whose Tipo starts with "O" in any case counts as an origin, and only the
        ' first one is kept; every other location is a destination. For example, "Origen",
        ' "Destino", "destino" gives one origin and two destinations.
        Dim ubi = cp.Ubicaciones.FirstOrDefault(Function(u) u.Tipo.StartsWith("O", StringComparison.OrdinalIgnoreCase))
        Dim destinos = cp.Ubicaciones.Where(Function(u) Not u.Tipo.StartsWith("O", StringComparison.OrdinalIgnoreCase)).ToList()

        ' Rastro and the SustituidaPor fields are cleared before serializing, so the jsonb
        ' snapshot never holds them. Detalle recomputes them from other rows on each load. They
        ' are put back afterwards so the caller's object looks unchanged.
        Dim rastro = cp.Rastro
        Dim sustId = cp.SustituidaPorId
        Dim sustFolio = cp.SustituidaPorFolio
        cp.Rastro = New List(Of RastroCartaPorteDTO)()
        cp.SustituidaPorId = 0L
        cp.SustituidaPorFolio = ""
        Dim detalleJson = JsonSerializer.Serialize(cp, OpcionesJson)
        cp.Rastro = rastro
        cp.SustituidaPorId = sustId
        cp.SustituidaPorFolio = sustFolio

        ' These are 33 columns. The INSERT VALUES list and the UPDATE tuple must name the
        ' parameters in exactly this order; a mismatch would shift values into the wrong columns.
        Dim cols =
            "origen_dato, estatus, tipo_cfdi, clase, serie, folio, fecha, uuid, id_ccp, emisor_rfc, receptor_rfc, " &
            "receptor_nombre, subtotal, iva, iva_retenido, total, km, peso_kg, vehiculo_id, chofer_id, placa, " &
            "remolques, chofer, origen, destinos, mercancia, embarque_origen, salida, detalle, xml, error, " &
            "archivo_origen, usuario_id"

        Using cmd As New NpgsqlCommand("", cn, tx)
            If cp.Id = 0 Then
                cmd.CommandText = $"INSERT INTO log_cartas_porte ({cols}) VALUES (@od, @es, @ti, @cl, @se, @fo, @fe, @uu, @ic, @er, @rr, " &
                                  $"@rn, @su, @iv, @ir, @to, @km, @pk, @ve, @ch, @pl, @re, @cn, @or, @de, @me, @em, @sa, @dt, @xm, @err, @ar, @us) RETURNING id"
            Else
                ' The row-valued SET appends updated_at as one extra column, set to
                ' CURRENT_TIMESTAMP.
                cmd.CommandText = $"UPDATE log_cartas_porte SET ({cols}, updated_at) = (@od, @es, @ti, @cl, @se, @fo, @fe, @uu, @ic, @er, @rr, " &
                                  $"@rn, @su, @iv, @ir, @to, @km, @pk, @ve, @ch, @pl, @re, @cn, @or, @de, @me, @em, @sa, @dt, @xm, @err, @ar, @us, CURRENT_TIMESTAMP) " &
                                  $"WHERE id=@id RETURNING id"
                cmd.Parameters.AddWithValue("@id", cp.Id)
            End If
            cmd.Parameters.AddWithValue("@od", cp.OrigenDato)
            cmd.Parameters.AddWithValue("@es", cp.Estatus)
            cmd.Parameters.AddWithValue("@ti", cp.Tipo)
            cmd.Parameters.AddWithValue("@cl", cp.Clase)
            cmd.Parameters.AddWithValue("@se", Nulo(cp.Serie))
            cmd.Parameters.AddWithValue("@fo", Nulo(cp.Folio))
            cmd.Parameters.AddWithValue("@fe", cp.Fecha)
            cmd.Parameters.AddWithValue("@uu", Nulo(cp.Uuid))
            cmd.Parameters.AddWithValue("@ic", Nulo(cp.IdCcp))
            cmd.Parameters.AddWithValue("@er", Nulo(cp.EmisorRfc))
            cmd.Parameters.AddWithValue("@rr", Nulo(cp.ReceptorRfc))
            cmd.Parameters.AddWithValue("@rn", Nulo(cp.ReceptorNombre))
            cmd.Parameters.AddWithValue("@su", cp.Subtotal)
            cmd.Parameters.AddWithValue("@iv", cp.Iva)
            cmd.Parameters.AddWithValue("@ir", cp.IvaRetenido)
            cmd.Parameters.AddWithValue("@to", cp.Total)
            ' Only destination kilometres are added up; the origin's Km is ignored. Destinations
            ' of 120 and 80 give km = 200.
            cmd.Parameters.AddWithValue("@km", destinos.Sum(Function(u) u.Km))
            cmd.Parameters.AddWithValue("@pk", cp.Mercancias.Sum(Function(m) m.PesoKg))
            ' A vehicle or driver id of zero or less is stored as NULL rather than as the number.
            cmd.Parameters.AddWithValue("@ve", If(cp.VehiculoId > 0, CObj(cp.VehiculoId), DBNull.Value))
            cmd.Parameters.AddWithValue("@ch", If(cp.ChoferId > 0, CObj(cp.ChoferId), DBNull.Value))
            cmd.Parameters.AddWithValue("@pl", Nulo(cp.Placa))
            cmd.Parameters.AddWithValue("@re", Nulo(Resumen(cp.Remolques.Select(Function(r) r.Placa), 100)))
            cmd.Parameters.AddWithValue("@cn", Nulo(cp.ChoferNombre))
            ' With no origin location, an empty name goes to Nulo.
            cmd.Parameters.AddWithValue("@or", Nulo(If(ubi?.Nombre, "")))
            cmd.Parameters.AddWithValue("@de", Nulo(Resumen(destinos.Select(Function(u) u.Nombre), 1000)))
            cmd.Parameters.AddWithValue("@me", Nulo(Resumen(cp.Mercancias.Select(Function(m) m.Descripcion), 1000)))
            cmd.Parameters.AddWithValue("@em", Nulo(cp.EmbarqueOrigen))

            ' The departure time is the origin's FechaHora. It becomes NULL when there is no
            ' origin or the value is still Date.MinValue.
            cmd.Parameters.AddWithValue("@sa", If(ubi IsNot Nothing AndAlso ubi.FechaHora > Date.MinValue, CObj(ubi.FechaHora), DBNull.Value))

            ' The type is set explicitly to Jsonb so the serialized string is stored as jsonb
            ' rather than sent as plain text.
            cmd.Parameters.Add(New NpgsqlParameter("@dt", NpgsqlDbType.Jsonb) With {.Value = detalleJson})
            cmd.Parameters.AddWithValue("@xm", Nulo(xmlCfdi))
            cmd.Parameters.AddWithValue("@err", Nulo(If(cp.Falla, "")))
            cmd.Parameters.AddWithValue("@ar", Nulo(cp.ArchivoOrigen))
            cmd.Parameters.AddWithValue("@us", If(usuarioId > 0, CObj(usuarioId), DBNull.Value))

            cp.Id = Convert.ToInt64(cmd.ExecuteScalar())
            Guardar = cp.Id
        End Using
    End Function

    Public Shared Function Listado(desde As Date, hasta As Date, texto As String, origen As String) As DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim sql = "SELECT id, fecha, CASE WHEN origen_dato='ASPEL' THEN 'IMPORTADA' ELSE origen_dato END AS origen, " &
                      "estatus, tipo_cfdi AS tipo, clase, COALESCE(serie,'') || COALESCE(folio,'') AS folio, uuid, " &
                      "receptor_nombre AS receptor, destinos, placa, remolques, chofer, mercancia, peso_kg, km, " &
                      "total, embarque_origen AS embarque, COALESCE(b.impresa,0) AS impresa, COALESCE(b.correos,0) AS correos, " &
                      "COALESCE(b.enviada_a,'') AS enviada_a " &
                      "FROM log_cartas_porte LEFT JOIN (" & SqlConteoRastro() & ") b ON b.carta = log_cartas_porte.id::text " &
                      "WHERE fecha >= @d AND fecha < @h"
            ' The origin parameter is trimmed and upper-cased before the comparison.
            If Not String.IsNullOrWhiteSpace(origen) Then sql &= " AND origen_dato = @o"
            ' Each text field is matched as a case-insensitive substring ('%text%');
            ' embarque_origen alone must equal the trimmed text exactly.
            If Not String.IsNullOrWhiteSpace(texto) Then sql &= " AND (COALESCE(serie,'')||COALESCE(folio,'') ILIKE @t " &
                                                                     "OR uuid::text ILIKE @t OR receptor_nombre ILIKE @t OR destinos ILIKE @t " &
                                                                     "OR placa ILIKE @t OR chofer ILIKE @t OR mercancia ILIKE @t OR embarque_origen = @e)"
            ' id DESC breaks ties between rows with the same fecha.
            sql &= " ORDER BY fecha DESC, id DESC"
            Listado = Consultar(cn, Nothing, sql,
                "@d", desde.Date, "@h", hasta.Date.AddDays(1), "@o", If(origen, "").Trim.ToUpperInvariant,
                "@t", "%" & If(texto, "").Trim & "%", "@e", If(texto, "").Trim)
        End Using
    End Function

    ''' <summary>
    ''' Returns Nothing for an unknown id. The DTO comes from the jsonb snapshot, and the status,
    ''' UUID, error, serie, folio and fecha columns then replace the snapshot values.
    ''' </summary>
    Public Shared Function Detalle(id As Long) As CartaPorteDTO
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim dt = Consultar(cn, Nothing, "SELECT id, estatus, uuid, detalle::text AS detalle, error, serie, folio, fecha, emisor_rfc " &
                                            "FROM log_cartas_porte WHERE id=@id", "@id", id)
            If dt.Rows.Count = 0 Then Return Nothing

            Dim r = dt.Rows(0)
            Dim cp = JsonSerializer.Deserialize(Of CartaPorteDTO)(Txt(r, "detalle"))
            cp.Id = id
            cp.Estatus = Txt(r, "estatus")
            cp.Uuid = Txt(r, "uuid")
            cp.Falla = Txt(r, "error")
            cp.Serie = Txt(r, "serie")
            cp.Folio = Txt(r, "folio")
            cp.Fecha = CDate(r("fecha"))
            ' The RFC column replaces the snapshot value only when it is not empty.
            If Txt(r, "emisor_rfc") <> "" Then cp.EmisorRfc = Txt(r, "emisor_rfc")
            ' When the issuer name is missing, the company with the matching RFC and the lowest id
            ' supplies its fiscal name, or its plain name if the fiscal name is blank. If that
            ' also gives nothing, the name is read from the stored CFDI XML.
            If cp.EmisorNombre = "" AndAlso cp.EmisorRfc <> "" Then
                cp.EmisorNombre = CStr(If(Escalar(cn, Nothing, "SELECT COALESCE(NULLIF(trim(nombre_fiscal),''), nombre) " &
                                                               "FROM tes_empresas WHERE upper(rfc)=upper(@r) ORDER BY id LIMIT 1",
                                                  "@r", cp.EmisorRfc), ""))
                If cp.EmisorNombre = "" Then
                    Dim xmlG = CStr(If(Escalar(cn, Nothing, "SELECT xml FROM log_cartas_porte WHERE id=@id", "@id", id), ""))
                    If xmlG <> "" Then cp.EmisorNombre = LeerXml(xmlG).EmisorNombre
                End If
            End If

            ' Drafts go through Validar on every load.
            If cp.Estatus = "BORRADOR" Then Validar(cp, Nothing)
            ' Cancelling requires TIMBRADA or CANCELACION_PENDIENTE status, a UUID, and a
            ' non-empty facturama_id on the row.
            cp.CancelableSat = (cp.Estatus = "TIMBRADA" OrElse cp.Estatus = "CANCELACION_PENDIENTE") AndAlso cp.Uuid <> "" AndAlso
                (CStr(If(Escalar(cn, Nothing, "SELECT COALESCE(facturama_id,'') FROM log_cartas_porte WHERE id=@id", "@id", id), "")) <> "")

            ' Finds the newest live carta whose snapshot SustituyeId points at this one.
            Dim sust = Consultar(cn, Nothing, "SELECT id, estatus, COALESCE(serie,'')||COALESCE(folio,'') folio " &
                                              "FROM log_cartas_porte WHERE (detalle->>'SustituyeId')::bigint = @id " &
                                              "AND estatus IN ('BORRADOR','TIMBRADA','CANCELACION_PENDIENTE') " &
                                              "ORDER BY id DESC LIMIT 1", "@id", id)
            If sust.Rows.Count > 0 Then
                cp.SustituidaPorId = Convert.ToInt64(sust.Rows(0)("id"))
                ' A replacement with no serie or folio yet is labelled with its id, for example
                ' "borrador 57".
                cp.SustituidaPorFolio = If(Txt(sust.Rows(0), "folio") <> "", Txt(sust.Rows(0), "folio"),
                                           "borrador " & cp.SustituidaPorId)
            End If
            ' Replacing requires a cancellable TIMBRADA carta with either no live replacement or
            ' only a draft one. A TIMBRADA replacement makes this False.
            cp.Sustituible = cp.CancelableSat AndAlso cp.Estatus = "TIMBRADA" AndAlso
                (sust.Rows.Count <= 0 OrElse Txt(sust.Rows(0), "estatus") = "BORRADOR")

            ' Runs last because it reads cp.Id and cp.SustituyeId, which are set by this point.
            LeerRastro(cn, cp)
            Detalle = cp
        End Using
    End Function

    ''' <summary>
    ''' Returns Nothing when no XML is stored. Any exception from the main PDF generator falls back
    ''' to FormatoImpresoPos with the same XML.
    ''' </summary>
    Public Shared Function Pdf(id As Long) As Byte()
        Dim xmlCfdi = Xml(id)
        If String.IsNullOrWhiteSpace(xmlCfdi) Then Return Nothing
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Try
                Return GenerarPdfCfdi.Generar(cn, xmlCfdi, 0)
            Catch
                Return FormatoImpresoPos.PdfDeCfdiArchivado(cn, xmlCfdi, 0)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Returns an empty string when Escalar yields Nothing.
    ''' </summary>
    Public Shared Function Xml(id As Long) As String
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Xml = CStr(If(Escalar(cn, Nothing, "SELECT xml FROM log_cartas_porte WHERE id=@id", "@id", id), ""))
        End Using
    End Function

    ' Conteo por carta desde la bitacora del sistema: impresa=impresiones, correos=envios exitosos,
    ' enviada_a=el ultimo destinatario, tomado del sufijo " a <mail>: enviada" del detalle del envio.
    Public Shared Function SqlConteoRastro() As String
        ' Groups entries by carta. array_agg is ordered newest first and [1] takes its first
        ' element, so enviada_a holds the newest recipient. The greedy (.+) captures everything
        ' between " a " and the final ": enviada".
        Return "SELECT entidad_id AS carta, " &
               "count(*) FILTER (WHERE accion='" & AccionImprimir & "') AS impresa, " &
               "count(*) FILTER (WHERE accion='" & AccionCorreo & "' AND detalle LIKE '%: enviada') AS correos, " &
               "(array_agg(substring(detalle from ' UUID \S* a (.+): enviada$') ORDER BY fecha DESC) " &
               "FILTER (WHERE accion='" & AccionCorreo & "' AND detalle LIKE '%: enviada'))[1] AS enviada_a " &
               "FROM sis_bitacora_sistema " &
               "WHERE entidad='log_cartas_porte' AND accion IN ('" & AccionImprimir & "','" & AccionCorreo & "') " &
               "GROUP BY entidad_id"
    End Function

    ' Lee el rastro de la carta desde la bitacora del sistema. Cada accion se reduce a una etiqueta y,
    ' en el caso del correo, se extrae el destinatario y el resultado que se registra como
    ' "UUID <uuid> a <mail>: enviada" o "UUID <uuid> a <mail>: fallo: <causa>".
    Private Shared Sub LeerRastro(cn As NpgsqlConnection, cp As CartaPorteDTO)
        ' The trail is rebuilt from scratch on each call. The query sorts newest first, so the
        ' later FirstOrDefault picks the most recent entry.
        cp.Rastro = New List(Of RastroCartaPorteDTO)()
        Dim bit = Consultar(cn, Nothing,
            "SELECT fecha, COALESCE(usuario,'') usuario, accion, COALESCE(detalle,'') detalle FROM sis_bitacora_sistema " &
            "WHERE entidad='log_cartas_porte' AND entidad_id=@id AND accion IN (" &
            "'TIMBRAR','" & AccionImprimir & "','" & AccionVerPdf & "','" & AccionCorreo & "','" & AccionSustituir & "'," &
            "'CANCELAR_CFDI','CANCELAR_CFDI_FALLO') ORDER BY fecha DESC, id DESC", "@id", cp.Id.ToString)

        For Each r As DataRow In bit.Rows
            Dim det = Txt(r, "detalle")
            Dim it As New RastroCartaPorteDTO With {.Fecha = CDate(r("fecha")), .Usuario = Txt(r, "usuario"), .Detalle = det}
            Select Case Txt(r, "accion")
                Case "TIMBRAR" : it.Que = "TIMBRADA"
                Case AccionImprimir : it.Que = "IMPRESA"
                Case AccionVerPdf : it.Que = "PDF"
                Case AccionSustituir : it.Que = "SUSTITUCION"
                Case "CANCELAR_CFDI" : it.Que = "CANCELACION"
                ' A failed cancellation is shown under the same label as a successful one and is
                ' told apart only by Exito = False.
                Case "CANCELAR_CFDI_FALLO" : it.Que = "CANCELACION" : it.Exito = False
                Case AccionCorreo
                    it.Que = "CORREO"
                    ' The lazy group stops at the first ": " that is followed by "enviada" or
                    ' "fallo". Exito is True only for exactly "enviada"; a failure keeps "fallo:
                    ' <causa>" as its detail. If the text does not match, the raw detail stays and
                    ' Para and Exito are not set.
                    Dim m = Text.RegularExpressions.Regex.Match(det, " UUID \S* a (.+?): (enviada|fallo: .*)$")
                    If m.Success Then
                        it.Para = m.Groups(1).Value
                        it.Exito = (m.Groups(2).Value = "enviada")
                        it.Detalle = If(it.Exito, "enviada", m.Groups(2).Value)
                    End If
            End Select
            cp.Rastro.Add(it)
        Next

        ' Impresiones counts every print entry; Correos counts only successful sends.
        cp.Impresiones = cp.Rastro.Where(Function(x) x.Que = "IMPRESA").Count()
        cp.Correos = cp.Rastro.Where(Function(x) x.Que = "CORREO" AndAlso x.Exito).Count()
        ' Because the list is newest first, this is the latest address that received the carta
        ' successfully.
        cp.CorreoSugerido = If(cp.Rastro.FirstOrDefault(Function(x) x.Que = "CORREO" AndAlso x.Exito AndAlso x.Para <> "")?.Para, "")
        ' Si esta carta sustituye a otra, sugiere el ultimo correo al que se envio la carta sustituida.
        ' El envio registra "UUID <uuid> a <mail>: enviada"; se toma el destinatario de ese sufijo.
        If cp.CorreoSugerido = "" AndAlso cp.SustituyeId > 0 Then
            Dim correoSustituida = Escalar(cn, Nothing, "SELECT substring(detalle from ' UUID \S* a (.+): enviada$') FROM sis_bitacora_sistema WHERE entidad='log_cartas_porte' AND entidad_id=@id AND accion='" & AccionCorreo & "' AND detalle LIKE '%: enviada' ORDER BY fecha DESC, id DESC LIMIT 1", "@id", cp.SustituyeId.ToString)
            ' A missing log entry leaves the suggestion empty.
            cp.CorreoSugerido = If(correoSustituida Is Nothing, "", CStr(correoSustituida))
        End If
    End Sub

    ' Registra en la bitacora cada apertura del PDF de la carta (imprimir o solo ver).
    Public Shared Sub RegistrarPdf(id As Long, imprimir As Boolean)
        ' Any exception, whether from the folio lookup or from Bitacora, is discarded, so a
        ' logging failure never reaches the caller. An unknown id is still logged, with an empty
        ' folio in the text.
        Try
            Dim fol = ""
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                fol = CStr(If(Escalar(cn, Nothing, "SELECT COALESCE(serie,'')||COALESCE(folio,'') FROM log_cartas_porte WHERE id=@id", "@id", id), ""))
            End Using
            Bitacora.RegistrarBitacora(If(imprimir, AccionImprimir, AccionVerPdf), "log_cartas_porte", id, "Carta porte " & fol & If(imprimir, " impresa", ": PDF abierto"))
        Catch
        End Try
    End Sub

End Class
