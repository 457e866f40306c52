' Learns transport catalogs from stamped carta porte XML and imports those cartas. ImportarXml
' reads each file with LeerXml and keeps those with a UUID. It loads units, operators and
' shipments from the current origin, then processes the cartas oldest first, each in its own
' connection and transaction. For each new UUID it calls Aprender, which upserts trailers, the
' vehicle, the driver, locations, routes, the receiver and goods and writes the resulting ids onto
' the DTO. It then links a shipment and calls Guardar before committing. A newer-or-equal carta
' refreshes a row's fields, while an older carta can at most fill fields that are still null,
' apart from use counters and last-use dates.
Imports Npgsql

Partial Public NotInheritable Class CartaPortePos

    ''' <summary>
    ''' APRENDE de una carta porte timbrada: alimenta todas las tablas log de
    ''' transporte con los datos reales. NUNCA captura, sólo registra lo que ya
    ''' viaja timbrado. Corre dentro de la transaccion (tx) para que sea atomico.
    ''' </summary>
    Private Shared Sub Aprender(ByVal cn As NpgsqlConnection,
        ByVal tx As NpgsqlTransaction, ByVal cp As CartaPorteDTO,
        ByVal unidadesKepler As IDictionary(Of String, String),
        ByVal operadoresKepler As IDictionary(Of String, String))
        ' Only the date part is stored as last use, so two cartas of the same day compare equal,
        ' and the one processed later wins under the <= checks below.
        Dim hoy As Date = cp.Fecha.Date
        ' Remolques: registro unico por placa, aprendiendo los subtipos.
        Dim idsRem As New List(Of Integer)
        ' Trailers with an empty plate are skipped. On conflict the subtype follows the date rule:
        ' with a stored last use of day 10 and this carta on day 8, the stored subtype stays
        ' unless it is null, and GREATEST keeps ultimo_uso at day 10.
        For Each remolque In cp.Remolques.Where(Function(x) x.Placa <> "")
            Dim r = Escalar(cn, tx, "INSERT INTO log_remolques (placa, subtipo_clave, ultimo_uso, updated_at) " &
                "VALUES (@p, @s, @f, CURRENT_TIMESTAMP) " &
                "ON CONFLICT (placa) DO UPDATE SET " &
                "subtipo_clave = CASE WHEN log_remolques.ultimo_uso IS NULL OR " &
                "log_remolques.ultimo_uso <= EXCLUDED.ultimo_uso THEN " &
                "COALESCE(EXCLUDED.subtipo_clave, log_remolques.subtipo_clave) " &
                "ELSE COALESCE(log_remolques.subtipo_clave, EXCLUDED.subtipo_clave) END, " &
                "ultimo_uso = GREATEST(COALESCE(log_remolques.ultimo_uso, EXCLUDED.ultimo_uso)," &
                " EXCLUDED.ultimo_uso), updated_at = CURRENT_TIMESTAMP RETURNING id",
                "@p", remolque.Placa, "@s", Nulo(remolque.Subtipo), "@f", hoy)
            ' Ids follow the carta's trailer order, and only the first one is linked to the
            ' vehicle below.
            idsRem.Add(Convert.ToInt32(r))
        Next

        ' Unidad: carga el eco de Kepler. La placa es la llave.
        If cp.Placa <> "" Then
            Dim eco As String = Nothing
            ' The economic number comes from the units dictionary keyed by plate; with no
            ' dictionary or no match, eco stays Nothing.
            If unidadesKepler IsNot Nothing Then unidadesKepler.TryGetValue(cp.Placa, eco)
            ' Los datos de la unidad solo se refrescan si la carta es mas
            ' reciente que el ultimo uso.
            Dim condPeso = "(log_vehiculos.ultimo_uso_cp IS NULL OR log_vehiculos.ultimo_uso_cp" &
                " <= EXCLUDED.ultimo_uso_cp)"
            ' Builds one SET clause for a column: a newer-or-equal carta replaces the value unless
            ' the new one is null, and an older carta keeps the stored value, filling it only when
            ' it is null.
            Dim asignarVeh = Function(col As String) col & " = CASE WHEN " & condPeso &
                " THEN COALESCE(EXCLUDED." & col & ", log_vehiculos." & col & ")" &
                " ELSE COALESCE(log_vehiculos." & col & ", EXCLUDED." & col & ") END"
            ' numero_economico ignores dates: once stored it is never replaced, and a later value
            ' only fills a null. Gross weight changes only for a newer-or-equal carta with a
            ' weight above zero, so a zero never erases a known weight.
            Dim v = Escalar(cn, tx, "INSERT INTO log_vehiculos (placa, numero_economico," &
                " anio, aseguradora, numero_poliza, config_vehicular_clave, " &
                "permiso_sct_tipo, permiso_sct_numero, peso_bruto_vehicular," &
                " aplica_carta_porte, remolque_id, ultimo_uso_cp, updated_at) VALUES " &
                "(@p, @e, @a, @as, @po, @cv, @pt, @pn, @pb, TRUE, @r, @f, CURRENT_TIMESTAMP) " &
                "ON CONFLICT (placa) DO UPDATE SET " &
                "numero_economico = COALESCE(log_vehiculos.numero_economico," &
                " EXCLUDED.numero_economico), " &
                asignarVeh("anio") & ", " & asignarVeh("aseguradora") & ", " &
                asignarVeh("numero_poliza") & ", " &
                asignarVeh("config_vehicular_clave") & ", " &
                asignarVeh("permiso_sct_tipo") & ", " &
                asignarVeh("permiso_sct_numero") & ", " &
                asignarVeh("remolque_id") & ", " &
                "peso_bruto_vehicular = CASE WHEN " & condPeso &
                " AND EXCLUDED.peso_bruto_vehicular > 0 THEN " &
                "EXCLUDED.peso_bruto_vehicular ELSE log_vehiculos.peso_bruto_vehicular END," &
                " aplica_carta_porte = TRUE, " &
                "ultimo_uso_cp = GREATEST(COALESCE(log_vehiculos.ultimo_uso_cp," &
                " EXCLUDED.ultimo_uso_cp), EXCLUDED.ultimo_uso_cp)," &
                " updated_at = CURRENT_TIMESTAMP RETURNING id",
                "@p", cp.Placa, "@e", Nulo(eco),
                "@a", If(cp.AnioModelo > 0, CObj(cp.AnioModelo), DBNull.Value),
                "@as", Nulo(cp.Aseguradora), "@po", Nulo(cp.Poliza),
                "@cv", Nulo(cp.ConfigVehicular), "@pt", Nulo(cp.PermSct),
                "@pn", Nulo(cp.NumPermisoSct), "@pb", cp.PesoBrutoVehicular,
                "@r", If(idsRem.Count > 0, CObj(idsRem(0)), DBNull.Value), "@f", hoy)
            ' The id is written back onto the DTO, as ChoferId, UbicacionId and MercanciaId are
            ' below, before ImportarXml hands the carta to Guardar.
            cp.VehiculoId = Convert.ToInt32(v)
        End If

        ' Chofer: LLAVE POR RFC, igual que Kepler. Nunca dos choferes con el
        ' mismo RFC.
        If cp.ChoferRfc <> "" Then
            ' This is select-then-insert, not an upsert; when several rows share the RFC, the
            ' lowest id is used. A Nothing result is treated as no driver yet.
            Dim cid = Escalar(cn, tx, "SELECT id FROM log_choferes WHERE rfc=@r ORDER BY id LIMIT 1",
                "@r", cp.ChoferRfc)
            If cid Is Nothing Then
                Dim codKep As String = Nothing
                If operadoresKepler IsNot Nothing Then operadoresKepler.TryGetValue(cp.ChoferRfc, codKep)
                Dim codigo = codKep
                ' El codigo de Kepler solo se adopta si no esta en uso; si no, el RFC.
                If String.IsNullOrWhiteSpace(codigo) OrElse
                        Escalar(cn, tx, "SELECT 1 FROM log_choferes WHERE codigo=@c", "@c", codigo) IsNot Nothing Then
                    codigo = cp.ChoferRfc
                End If
                ' New drivers always get tipo_figura_clave '01', and they get the RFC as their
                ' name when the carta carries none.
                cid = Escalar(cn, tx, "INSERT INTO log_choferes (codigo, nombre, rfc," &
                    " licencia_numero, tipo_figura_clave, ultimo_uso_cp, updated_at) VALUES " &
                    "(@c, @n, @r, @l, '01', @f, CURRENT_TIMESTAMP) RETURNING id",
                    "@c", codigo,
                    "@n", If(cp.ChoferNombre = "", cp.ChoferRfc, cp.ChoferNombre),
                    "@r", cp.ChoferRfc, "@l", Nulo(cp.ChoferLicencia), "@f", hoy)
            Else
                ' NULLIF turns an empty name or licence into null, so a blank value from a newer
                ' carta never clears what is stored. An older carta leaves the name as it is and
                ' only fills a null licence.
                Using up As New NpgsqlCommand("UPDATE log_choferes SET nombre = CASE WHEN ultimo_uso_cp IS NULL OR ultimo_uso_cp <= @f THEN COALESCE(NULLIF(@n,''), nombre) ELSE nombre END, licencia_numero = CASE WHEN ultimo_uso_cp IS NULL OR ultimo_uso_cp <= @f THEN COALESCE(NULLIF(@l,''), licencia_numero) ELSE COALESCE(licencia_numero, NULLIF(@l,'')) END, ultimo_uso_cp = GREATEST(COALESCE(ultimo_uso_cp, @f), @f), updated_at = CURRENT_TIMESTAMP WHERE id=@id", cn, tx)
                    up.Parameters.AddWithValue("@f", hoy)
                    up.Parameters.AddWithValue("@n", cp.ChoferNombre)
                    up.Parameters.AddWithValue("@l", cp.ChoferLicencia)
                    up.Parameters.AddWithValue("@id", Convert.ToInt32(cid))
                    up.ExecuteNonQuery()
                End Using
            End If
            cp.ChoferId = Convert.ToInt32(cid)
        End If

        ' Ubicaciones (libreta por CP) y rutas aprendidas por distancia
        Dim origenId As Integer = 0
        ' Locations need both an RFC and a postal code, which together form the conflict key; any
        ' other location is not learned and gets no UbicacionId.
        For Each ub In cp.Ubicaciones.Where(Function(x) x.Rfc <> "" AndAlso x.CodigoPostal <> "")
            Dim condUb = "(log_ubicaciones_cp.ultimo_uso IS NULL OR log_ubicaciones_cp.ultimo_uso <= EXCLUDED.ultimo_uso)"
            Dim asignarUb = Function(col As String) col & " = CASE WHEN " & condUb &
                " THEN COALESCE(EXCLUDED." & col & ", log_ubicaciones_cp." & col & ")" &
                " ELSE COALESCE(log_ubicaciones_cp." & col & ", EXCLUDED." & col & ") END"
            ' usos counts every carta that mentions the location. The name follows the date rule
            ' without COALESCE, but the inserted value is never empty because it falls back to the
            ' RFC.
            Dim uid = Escalar(cn, tx, "INSERT INTO log_ubicaciones_cp (rfc, nombre, " &
                "codigo_postal, estado, municipio, localidad, colonia, calle, " &
                "numero_exterior, usos, ultimo_uso, updated_at) VALUES " &
                "(@r, @n, @cp, @e, @m, @l, @co, @ca, @ne, 1, @f, CURRENT_TIMESTAMP) " &
                "ON CONFLICT (rfc, codigo_postal) DO UPDATE SET " &
                asignarUb("estado") & ", " & asignarUb("municipio") & ", " &
                asignarUb("localidad") & ", " & asignarUb("colonia") & ", " &
                asignarUb("calle") & ", " & asignarUb("numero_exterior") & ", " &
                "nombre = CASE WHEN " & condUb & " THEN EXCLUDED.nombre " &
                "ELSE log_ubicaciones_cp.nombre END, " &
                "usos = log_ubicaciones_cp.usos + 1, " &
                "ultimo_uso = GREATEST(COALESCE(log_ubicaciones_cp.ultimo_uso," &
                " EXCLUDED.ultimo_uso), EXCLUDED.ultimo_uso), " &
                "updated_at = CURRENT_TIMESTAMP RETURNING id",
                "@r", ub.Rfc, "@n", If(ub.Nombre = "", ub.Rfc, ub.Nombre),
                "@cp", ub.CodigoPostal, "@e", Nulo(ub.Estado), "@m", Nulo(ub.Municipio),
                "@l", Nulo(ub.Localidad), "@co", Nulo(ub.Colonia), "@ca", Nulo(ub.Calle),
                "@ne", Nulo(ub.NumeroExterior), "@f", hoy)
            ub.UbicacionId = Convert.ToInt32(uid)
            ' Only the first location whose Tipo starts with O becomes the route origin. Routes
            ' run from that origin to each later location with positive Km, not between
            ' consecutive stops. Origin A, then B with 120 and C with 300, gives A to B 120 and A
            ' to C 300, and locations listed before the origin get no route.
            If ub.Tipo.StartsWith("O", StringComparison.OrdinalIgnoreCase) Then
                If origenId = 0 Then origenId = ub.UbicacionId
            ElseIf origenId > 0 AndAlso ub.Km > 0 Then
                ' De una carta porte se aprende la distancia real; gana la carta
                ' mas reciente.
                Using rt As New NpgsqlCommand(
                    "INSERT INTO log_rutas_cp (origen_id, destino_id, km, usos, " &
                    "ultimo_uso) VALUES (@o, @d, @k, 1, @f) ON CONFLICT (origen_id," &
                    " destino_id) DO UPDATE SET " &
                    "km = CASE WHEN log_rutas_cp.ultimo_uso IS NULL OR " &
                    "log_rutas_cp.ultimo_uso <= EXCLUDED.ultimo_uso THEN EXCLUDED.km" &
                    " ELSE log_rutas_cp.km END, " &
                    "usos = log_rutas_cp.usos + 1, " &
                    "ultimo_uso = GREATEST(COALESCE(log_rutas_cp.ultimo_uso," &
                    " EXCLUDED.ultimo_uso), EXCLUDED.ultimo_uso)", cn, tx)
                    rt.Parameters.AddWithValue("@o", origenId)
                    rt.Parameters.AddWithValue("@d", ub.UbicacionId)
                    rt.Parameters.AddWithValue("@k", ub.Km)
                    rt.Parameters.AddWithValue("@f", hoy)
                    rt.ExecuteNonQuery()
                End Using
            End If
        Next

        ' Receptor (el destinatario de la mercancia)
        If cp.ReceptorRfc <> "" AndAlso cp.ReceptorRfc <> cp.EmisorRfc AndAlso
                cp.ReceptorRfc <> "XAXX010101000" Then
            ' Libreta por RFC: el mas reciente gana.
            Using rc As New NpgsqlCommand(
                "INSERT INTO log_receptores_cp (rfc, nombre, regimen_fiscal," &
                " cp_fiscal, uso_cfdi, usos, ultimo_uso, updated_at) VALUES (@r," &
                " @n, @g, @c, @u, 1, @f, CURRENT_TIMESTAMP) ON CONFLICT (rfc) DO UPDATE SET " &
                "nombre = CASE WHEN log_receptores_cp.ultimo_uso IS NULL OR " &
                "log_receptores_cp.ultimo_uso <= EXCLUDED.ultimo_uso THEN EXCLUDED.nombre " &
                "ELSE log_receptores_cp.nombre END, " &
                "regimen_fiscal = CASE WHEN log_receptores_cp.ultimo_uso IS NULL OR " &
                "log_receptores_cp.ultimo_uso <= EXCLUDED.ultimo_uso THEN " &
                "COALESCE(EXCLUDED.regimen_fiscal, log_receptores_cp.regimen_fiscal) " &
                "ELSE COALESCE(log_receptores_cp.regimen_fiscal, EXCLUDED.regimen_fiscal) END, " &
                "cp_fiscal = CASE WHEN log_receptores_cp.ultimo_uso IS NULL OR " &
                "log_receptores_cp.ultimo_uso <= EXCLUDED.ultimo_uso THEN " &
                "COALESCE(EXCLUDED.cp_fiscal, log_receptores_cp.cp_fiscal) " &
                "ELSE COALESCE(log_receptores_cp.cp_fiscal, EXCLUDED.cp_fiscal) END, " &
                "uso_cfdi = CASE WHEN log_receptores_cp.ultimo_uso IS NULL OR " &
                "log_receptores_cp.ultimo_uso <= EXCLUDED.ultimo_uso THEN " &
                "COALESCE(EXCLUDED.uso_cfdi, log_receptores_cp.uso_cfdi) " &
                "ELSE COALESCE(log_receptores_cp.uso_cfdi, EXCLUDED.uso_cfdi) END, " &
                "usos = log_receptores_cp.usos + 1, " &
                "ultimo_uso = GREATEST(COALESCE(log_receptores_cp.ultimo_uso," &
                " EXCLUDED.ultimo_uso), EXCLUDED.ultimo_uso), updated_at = " &
                "CURRENT_TIMESTAMP", cn, tx)
                ' This runs only for a receiver RFC that is non-empty, differs from the issuer and
                ' is not the excluded literal. Regimen, postal code and use follow the
                ' fill-or-replace date rule, while a newer-or-equal carta replaces the name
                ' outright.
                rc.Parameters.AddWithValue("@r", cp.ReceptorRfc)
                rc.Parameters.AddWithValue("@n",
                    If(cp.ReceptorNombre = "", cp.ReceptorRfc, cp.ReceptorNombre))
                rc.Parameters.AddWithValue("@g", Nulo(cp.ReceptorRegimen))
                rc.Parameters.AddWithValue("@c", Nulo(cp.ReceptorCp))
                rc.Parameters.AddWithValue("@u", Nulo(cp.ReceptorUsoCfdi))
                rc.Parameters.AddWithValue("@f", hoy)
                rc.ExecuteNonQuery()
            End Using
        End If

        ' Mercancias (catalogo aprendido: detalles y clave SAT)
        For Each m In cp.Mercancias.Where(Function(x) x.ClaveSat <> "" AndAlso x.Descripcion <> "")
            ' On conflict only usos and ultimo_uso change, so unit, hazardous-material data and
            ' packaging stay as first learned whatever later cartas carry. An empty unit key is
            ' stored as KGM.
            Dim mid = Escalar(cn, tx, "INSERT INTO log_mercancias_cp (clave_sat, " &
                "descripcion, clave_unidad, material_peligroso, clave_material_peligroso," &
                " embalaje, usos, ultimo_uso) VALUES (@c, @d, @u, @mp, @cm, @em, 1, @f) " &
                "ON CONFLICT (clave_sat, descripcion) DO UPDATE SET " &
                "usos = log_mercancias_cp.usos + 1, " &
                "ultimo_uso = GREATEST(COALESCE(log_mercancias_cp.ultimo_uso," &
                " EXCLUDED.ultimo_uso), EXCLUDED.ultimo_uso) " &
                "RETURNING id", "@c", m.ClaveSat, "@d", m.Descripcion,
                "@u", If(m.ClaveUnidad = "", "KGM", m.ClaveUnidad),
                "@mp", m.MaterialPeligroso, "@cm", Nulo(m.ClaveMaterialPeligroso),
                "@em", Nulo(m.Embalaje), "@f", hoy)
            ' Only goods with both a key and a description receive an id here.
            m.MercanciaId = Convert.ToInt32(mid)
        Next
    End Sub

    ' --- Importacion de XML timbrados a TELTAREL ----------------------------
    ' Recibe XML timbrados, los guarda como Cartas Porte (UUID propio) y
    ' APRENDE en las tablas de entidades que normalmente se llenan con el uso:
    '   log_vehiculos, log_remolques, log_choferes, log_ubicaciones_cp,
    '   log_receptores_cp, log_mercancias_cp, log_rutas_cp
    ' Se procesan de la mas antigua a la mas reciente.
    ''' <summary>
    ''' Lee XML de carta porte y los guarda en TELTAREL con su UUID (los repetidos
    ''' solo se cuentan y, si vienen cancelados, se marcan CANCELADA), ligando
    ''' cada uno a su embarque de Kepler cuando puede y aprendiendo.
    ''' </summary>
    Public Shared Function ImportarXml(ByVal archivos As IList(Of ArchivoXmlDTO),
        ByVal usuarioId As Integer) As ResultadoImportacionCartaPorteDTO
        ' Counters and errors accumulate in res, and an empty or missing list returns it
        ' untouched.
        Dim res As New ResultadoImportacionCartaPorteDTO()
        If archivos Is Nothing OrElse archivos.Count = 0 Then Return res

        Dim unidades As IDictionary(Of String, String) = Nothing
        Dim operadores As IDictionary(Of String, String) = Nothing
        Dim embarques As List(Of (String, Date, String)) = Nothing
        Dim origen As ICartaPorteOrigen = CartaPorteOrigen.Actual
        Try
            ' If the origin fails, the dictionaries stay Nothing, or only unidades is set when the
            ' operator call alone throws. Aprender then learns without economic numbers or
            ' operator codes, and shipments are not fetched when unidades is Nothing.
            unidades = origen.UnidadesPorPlaca()
            operadores = origen.OperadoresPorRfc()
        Catch ex As Exception
            res.Errores.Add(CartaPorteOrigen.Actual.Nombre & " no contesto; se importa sin ligar unidades ni embarques: " & ex.Message)
        End Try

        ' Lectura de los XML: solo pasan los que traen timbre
        Dim leidos As New List(Of (Nombre As String, Xml As String, Carta As CartaPorteDTO))
        For Each arch In archivos
            Try
                ' A Nothing result counts as a file without carta porte rather than as an error. A
                ' carta without a UUID is reported and dropped, and any exception is recorded for
                ' that file while the loop goes on.
                Dim carta = LeerXml(arch.Contenido)
                If carta Is Nothing Then
                    res.SinCartaPorte += 1
                ElseIf carta.Uuid = "" Then
                    res.Errores.Add(arch.Nombre & ": no trae timbre (UUID).")
                Else
                    carta.ArchivoOrigen = arch.Nombre
                    ' The input file's cancelled flag marks the DTO, so the repeated-UUID branch
                    ' can cancel the stored row, or a new carta reaches Guardar with that status.
                    If arch.Cancelado Then
                        carta.Estatus = "CANCELADA"
                    End If
                    leidos.Add((arch.Nombre, arch.Contenido, carta))
                End If
            Catch ex As Exception
                res.Errores.Add(arch.Nombre & ": " & ex.Message)
            End Try
        Next
        If leidos.Count = 0 Then Return res

        ' Embarques de Kepler en el rango de fechas de los XML (+/- 3 dias)
        If unidades IsNot Nothing Then
            Try
                ' One query covers all files, from the earliest date minus 3 days to the latest
                ' plus 3. Each tuple is read below as shipment id, date and plate.
                embarques = origen.EmbarquesPorPlaca(leidos.Min(Function(x) x.Carta.Fecha).AddDays(-3),
                    leidos.Max(Function(x) x.Carta.Fecha).AddDays(3))
            Catch ex As Exception
                res.Errores.Add("No se pudieron leer los embarques de " & CartaPorteOrigen.Actual.Nombre & ": " & ex.Message)
            End Try
        End If

        ' Each file runs oldest first in its own connection and transaction, so a failed file
        ' rolls back only its own learning and save while earlier commits stand.
        For Each item In leidos.OrderBy(Function(x) x.Carta.Fecha)
            Using cnx As NpgsqlConnection = Conexion.ObtenerConexion()
                cnx.Open()
                Using trx As NpgsqlTransaction = cnx.BeginTransaction()
                    Try
                        ' A UUID that already exists is counted as repeated and nothing is learned
                        ' from it. It is only switched to CANCELADA when the stored row is
                        ' TIMBRADA and its origen_dato is not 'TELTAREL'.
                        If Escalar(cnx, trx, "SELECT 1 FROM log_cartas_porte WHERE uuid=@u", "@u", item.Carta.Uuid) IsNot Nothing Then
                            res.Repetidas += 1
                            If item.Carta.Estatus = "CANCELADA" Then
                                Using up As New NpgsqlCommand("UPDATE log_cartas_porte SET estatus='CANCELADA', updated_at=CURRENT_TIMESTAMP WHERE uuid=@u AND origen_dato<>'TELTAREL' AND estatus='TIMBRADA'", cnx, trx)
                                    up.Parameters.AddWithValue("@u", item.Carta.Uuid)
                                    up.ExecuteNonQuery()
                                End Using
                            End If
                            ' Committing here keeps the possible cancellation before the loop
                            ' skips to the next file.
                            trx.Commit()
                            Continue For
                        End If
                        ' Aprender and Guardar share one transaction, so an error in either undoes
                        ' both.
                        Aprender(cnx, trx, item.Carta, unidades, operadores)
                        ' Liga al embarque de la misma placa con la fecha de salida mas cercana
                        If embarques IsNot Nothing AndAlso item.Carta.Placa <> "" Then
                            ' The departure date is the first origin location's FechaHora. With no
                            ' origin the carta date is used, and an unset FechaHora of
                            ' Date.MinValue falls back the same way.
                            Dim fechaSalida As Date = If(item.Carta.Ubicaciones.FirstOrDefault(
                                Function(u) u.Tipo.StartsWith("O", StringComparison.OrdinalIgnoreCase))?.FechaHora,
                                item.Carta.Fecha).Date
                            If fechaSalida = Date.MinValue Then
                                fechaSalida = item.Carta.Fecha.Date
                            End If
                            ' This picks the closest shipment with the same plate by absolute day
                            ' difference. Departure on day 5 with shipments on days 3 and 6 gives
                            ' differences 2 and 1, so day 6 wins, and ties keep list order. With
                            ' no match, FirstOrDefault yields the default tuple, whose Item1 is
                            ' Nothing.
                            Dim emb = embarques.Where(Function(x) x.Item3 = item.Carta.Placa).
                                OrderBy(Function(x) Math.Abs((x.Item2.Date - fechaSalida).TotalDays)).FirstOrDefault()
                            If emb.Item1 IsNot Nothing Then
                                item.Carta.EmbarqueOrigen = emb.Item1
                                res.LigadasAEmbarque += 1
                            End If
                        End If
                        Guardar(cnx, trx, item.Carta, item.Xml, usuarioId)
                        trx.Commit()
                        res.Nuevas += 1
                    Catch ex As Exception
                        Try
                            ' A failing rollback is swallowed so that the file's original error is
                            ' still recorded.
                            trx.Rollback()
                        Catch
                        End Try
                        res.Errores.Add(item.Nombre & ": " & ex.Message)
                    End Try
                End Using
            End Using
        Next

        ' The log entry is written only when something new was saved, and its entity id is 0
        ' because it covers the whole batch.
        If res.Nuevas > 0 Then
            Bitacora.RegistrarBitacora("IMPORTAR", "log_cartas_porte", 0,
                "Cartas porte importadas: " & res.Nuevas & " nuevas, " & res.Repetidas &
                " repetidas, " & res.LigadasAEmbarque & " ligadas a su embarque")
        End If
        Return res
    End Function

    ''' <summary>
    ''' Resume la lista con nombres distintos, separados por " / ".
    ''' </summary>
    Private Shared Function Resumen(ByVal lista As IEnumerable(Of String),
        ByVal largo As Integer) As String
        ' Blank entries are dropped and duplicates removed with the default case-sensitive
        ' comparison before joining, then the result is cut to largo characters. For example, A,
        ' blank, B, A with largo 3 gives A / B, which is cut to A /.
        Dim s = String.Join(" / ", lista.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Distinct())
        Return If(s.Length <= largo, s, s.Substring(0, largo))
    End Function

End Class
