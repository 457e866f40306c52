' Compares a company's carried-over receivables or payables (CxC/CxP) with a snapshot of rows from
' ABA, and optionally rewrites them to match. The public entry point runs one pass per side and
' joins their messages. Each pass reads the company's third parties and its live opening-charge
' documents, removes charges that already carry an applied payment, and pairs the remaining
' charges with snapshot rows by a third-party/reference/amount key. Unmatched charges are
' cancelled and unmatched rows are registered through CxCPos or CxPPos, inside one transaction per
' side. A balance check runs before the commit. In preview mode, or when there is nothing to
' change, the transaction is rolled back.
Imports Npgsql

Public Module CarteraAbaPos

    ''' <summary>La cartera migrada de ABA se carga como cargo con esta etiqueta en la
    ''' observacion; es la marca con la que se la reconoce y se la reemplaza.</summary>
    Private Const Prefijo As String = "Saldo inicial migrado -- "

    ''' <summary>
    ''' One snapshot row. Codigo is matched, trimmed and case-insensitively, against the third-party
    ''' catalog codes. Monto is rounded to two decimals wherever it is used.
    ''' </summary>
    Public Class FilaFotoCarteraDTO
        Public Property Codigo As String = ""        ' codigo del tercero en ABA
        Public Property Monto As Decimal
        Public Property Fecha As Date
        Public Property Referencia As String = ""    ' numero / folio del documento
    End Class

    ''' <summary>
    ''' Snapshot row whose code has no matching third party for the company. It is reported but
    ''' never written.
    ''' </summary>
    Public Class SinTerceroDTO
        Public Property Codigo As String = ""
        Public Property Monto As Decimal
        Public Property Referencia As String = ""
    End Class

    ''' <summary>Resultado por cada lado del reemplazo (cxc o cxp).</summary>
    Public Class ResultadoCarteraLadoDTO
        ''' <summary>
        ''' "CxC" or "CxP". It is also part of the advisory-lock key, so the two sides do not block
        ''' each other.
        ''' </summary>
        Public Property Lado As String = ""
        Public Property Aplicado As Boolean
        Public Property FilasFoto As Integer
        Public Property MontoFoto As Decimal
        Public Property SinTercero As New List(Of SinTerceroDTO)
        Public Property MontoSinTercero As Decimal
        ' Vivos antes:
        Public Property CargasVivasAntes As Integer
        Public Property MontoVivoAntes As Decimal
        ' Reconciliacion (la foto manda, salvo lo ya cobrado):
        Public Property YaIguales As Integer          ' vivas con saldo=total que ya trae ABA: nada que tocar
        Public Property ACancelar As Integer          ' vivas por alinear con la foto
        Public Property MontoACancelar As Decimal
        Public Property ARegistrar As Integer         ' renglones de la foto por crear
        Public Property MontoARegistrar As Decimal
        Public Property ConCobrosAplicados As Integer ' vivas que se conservan por su cobro en TELTAREL
        Public Property MontoConCobrosAplicados As Decimal
        Public Property Liquidadas As Integer         ' vivas con saldo=0 (ya liquidadas): nada que tocar
        Public Property OtrosAbiertos As Integer      ' abiertas que NO son carga inicial (conviven con la foto)
        Public Property MontoOtrosAbiertos As Decimal
        ' Solo tras aplicar:
        Public Property Cancelados As Integer
        Public Property Registrados As Integer
        Public Property MontoVivoDespues As Decimal
        ''' <summary>
        ''' True only if the live balance after writing matches the expected total within half a
        ''' cent. It is also true when applying found nothing to change.
        ''' </summary>
        Public Property Verificado As Boolean
        Public Property Advertencias As New List(Of String)
        Public Property Mensaje As String = ""
    End Class

    ''' <summary>Resultado del reemplazo de las dos carteras.</summary>
    Public Class ResultadoCarteraDTO
        Public Property Aplicado As Boolean
        Public Property Cxc As ResultadoCarteraLadoDTO
        Public Property Cxp As ResultadoCarteraLadoDTO
        Public Property Mensaje As String = ""
    End Class

    ''' <summary>
    ''' Working copy of a live opening charge. Total and Saldo are rounded to two decimals.
    ''' Referencia is the observation text with Prefijo removed.
    ''' </summary>
    Private Class Carga
        Public Id As Long
        Public TerceroId As Integer
        Public Referencia As String = ""
        Public Total As Decimal
        Public Saldo As Decimal
        ''' <summary>
        ''' Set once a snapshot row has been matched to this charge. Charges left unused at the end
        ''' are the ones cancelled.
        ''' </summary>
        Public Usada As Boolean
    End Class

    ''' <summary>
    ''' Alinea la cartera migrada de una empresa con la foto actual de ABA:
    ''' lo ya cobrado en TELTAREL se conserva; lo demas se reemplaza. Las cargas ya liquidadas
    ''' (saldo=0) se respetan; lo abierto de otro origen no se toca; los renglones de la foto
    ''' sin carga se registran. Se carga y cancela con el modulo vigente, en transaccion;
    ''' si la verificacion no cuadra, revierte.
    ''' </summary>
    Public Function ReemplazarCarteraConFotoAba(empresaId As Integer, usuarioId As Integer,
                                                cxc As IEnumerable(Of FilaFotoCarteraDTO),
                                                cxp As IEnumerable(Of FilaFotoCarteraDTO),
                                                aplicar As Boolean) As ResultadoCarteraDTO
        ' Checked before any side is processed, so a bad user id fails with nothing read or
        ' written.
        If usuarioId <= 0 Then
            Throw New InvalidOperationException("El reemplazo de cartera necesita un usuario a quien atribuir los documentos.")
        End If
        Dim resultado As New ResultadoCarteraDTO With {.Aplicado = aplicar}
        ' A Nothing side is skipped and its result stays Nothing. An empty list is different: Lado
        ' reports it with a warning and leaves that side untouched.
        If cxc IsNot Nothing Then
            resultado.Cxc = Lado(empresaId, usuarioId, True, cxc.ToList(), aplicar)
        End If
        If cxp IsNot Nothing Then
            ' CxP runs after CxC, on its own connection and transaction. A CxP exception therefore
            ' does not roll back a CxC commit that already happened.
            resultado.Cxp = Lado(empresaId, usuarioId, False, cxp.ToList(), aplicar)
        End If
        resultado.Mensaje = (If(aplicar, "Aplicado. ", "VISTA PREVIA, no se escribio nada. ") &
                             If(resultado.Cxc IsNot Nothing, "CxC: " & resultado.Cxc.Mensaje & " ", "") &
                             If(resultado.Cxp IsNot Nothing, "CxP: " & resultado.Cxp.Mensaje, ""))
        Return resultado
    End Function

    ''' <summary>
    ''' Processes one side. It splits snapshot rows into known and unknown third parties, then takes
    ''' the live opening charges minus fully paid ones. Charges with an applied payment are set
    ''' aside and their snapshot rows consumed. The rest are matched by key. Every count and amount
    ''' is computed before the preview exit, so the preview returns the same figures an apply run
    ''' would act on.
    ''' </summary>
    Private Function Lado(empresaId As Integer, usuarioId As Integer, esCxC As Boolean,
                          foto As List(Of FilaFotoCarteraDTO), aplicar As Boolean) _
        As ResultadoCarteraLadoDTO

        Dim res As New ResultadoCarteraLadoDTO With {.Lado = If(esCxC, "CxC", "CxP"),
                                                     .Aplicado = aplicar}
        ' An empty snapshot is treated as missing data, not as "cancel everything". The method
        ' returns before opening a connection.
        If foto.Count = 0 Then
            res.Mensaje = "la foto de ABA no trae renglones: no se toca esta cartera."
            res.Advertencias.Add("La foto de ABA no trae " &
                                 If(esCxC, "cuentas por cobrar", "cuentas por pagar") &
                                 "; no se toco nada de ese lado.")
            Return res
        End If

        ' Selects the document type code and the third-party column/table for the side. Only these
        ' fixed literals are interpolated into the SQL below.
        Dim tipoDoc = If(esCxC, "DE0401", "AS0401")
        Dim campoTercero = If(esCxC, "cliente_id", "proveedor_id")
        Dim tablaTercero = If(esCxC, "cat_clientes", "cat_proveedores")

        Using c As NpgsqlConnection = Conexion.ObtenerConexion()
            c.Open()
            ' The branch id comes from an outside helper. It is used only when registering new
            ' charges.
            Dim sucursalId As Integer = SistemaBootstrap.SucursalPrincipalDe(c, empresaId)
            ' Code-to-id map with case-insensitive keys. Codes are trimmed, so " C01" and "c01"
            ' both reach the same id. If a code appears twice, the later row wins.
            Dim terceros As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            Using cmdT As New NpgsqlCommand(
                $"SELECT codigo::text, id FROM {tablaTercero} WHERE empresa_id = @e", c)
                cmdT.Parameters.AddWithValue("@e", empresaId)
                Using rd As NpgsqlDataReader = cmdT.ExecuteReader()
                    While rd.Read()
                        terceros(rd.GetString(0).Trim()) = rd.GetInt32(1)
                    End While
                End Using
            End Using
            ' The catalog is read before the transaction begins. Everything from the lock onward
            ' shares tx, so a rollback discards every cancellation and registration of this side.
            Using tx As NpgsqlTransaction = c.BeginTransaction()
                Try
                    ' Se serializa por empresa y lado.
                    Using cmdL As New NpgsqlCommand("SELECT pg_advisory_xact_lock(hashtext(@k))", c, tx)
                        cmdL.Parameters.AddWithValue("@k", "cartera-aba|" & res.Lado & "|" & empresaId)
                        cmdL.ExecuteNonQuery()
                    End Using
                    Dim registrar As New List(Of (TerceroId As Integer, Fila As FilaFotoCarteraDTO))
                    For Each f In foto
                        res.FilasFoto += 1
                        res.MontoFoto += Math.Round(f.Monto, 2)
                        Dim terceroId As Integer
                        ' Rows with no known third party still count toward FilasFoto/MontoFoto.
                        ' They are subtracted again in the expected total during verification.
                        If Not terceros.TryGetValue(f.Codigo.Trim(), terceroId) Then
                            res.SinTercero.Add(New SinTerceroDTO With {.Codigo = f.Codigo,
                                                                       .Monto = Math.Round(f.Monto, 2),
                                                                       .Referencia = f.Referencia})
                            res.MontoSinTercero += Math.Round(f.Monto, 2)
                            Continue For
                        End If
                        registrar.Add((terceroId, f))
                    Next

                    ' Cargas iniciales vivas: documentos del tipo de carga inicial no cancelados.
                    ' La observacion del documento es la misma etiqueta + el documento de ABA.
                    Dim vivas As New List(Of Carga)
                    ' Live opening charges: rows of this document type whose status is not
                    ' CANCELADO, with positive total, in any branch of the company. They are
                    ' ordered by id, which later decides which of several identical charges is
                    ' matched first.
                    Using cmdV As New NpgsqlCommand(
                        $"SELECT d.id, COALESCE(d.{campoTercero}, 0), COALESCE(d.observaciones, ''), d.total, d.saldo " &
                        $"FROM ven_documentos d " &
                        $"JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id " &
                        $"JOIN sis_sucursales s ON s.id = d.sucursal_id " &
                        "WHERE t.codigo = @t AND s.empresa_id = @e AND d.estatus <> 'CANCELADO' " &
                        "AND d.total > 0 ORDER BY d.id", c, tx)
                        cmdV.Parameters.AddWithValue("@t", tipoDoc)
                        cmdV.Parameters.AddWithValue("@e", empresaId)
                        Using rd As NpgsqlDataReader = cmdV.ExecuteReader()
                            While rd.Read()
                                Dim obs As String = rd.GetString(2)
                                vivas.Add(New Carga With {.Id = rd.GetInt64(0),
                                                          .TerceroId = rd.GetInt32(1),
                                                          .Referencia = If(obs.StartsWith(Prefijo, StringComparison.Ordinal),
                                                                           obs.Substring(Prefijo.Length), obs),
                                                          .Total = Math.Round(rd.GetDecimal(3), 2),
                                                          .Saldo = Math.Round(rd.GetDecimal(4), 2)})
                            End While
                        End Using
                    End Using
                    ' These "before" figures include fully paid charges, which are dropped from
                    ' the list immediately afterwards.
                    res.CargasVivasAntes = vivas.Count
                    res.MontoVivoAntes = vivas.Sum(Function(v) v.Saldo)
                    ' Las cargas ya liquidadas (saldo=0) se respetan.
                    res.Liquidadas = vivas.Where(Function(x) x.Saldo = 0).Count()
                    vivas = vivas.Where(Function(x) x.Saldo <> 0).ToList()

                    ' Lo que YA tiene un cobro aplicado en TELTAREL se conserva tal cual: se avisa;
                    ' no se cancela. Solo puede tenerlo una carga cuyo saldo ya no es su total.
                    Dim bloqueadas As New List(Of Carga)
                    ' Only a charge with Saldo different from Total is queried for payments. One
                    ' still at its full total is assumed to have none.
                    Dim tocadas As List(Of Carga) = vivas.Where(Function(v) v.Saldo <> v.Total).ToList()
                    If tocadas.Count > 0 Then
                        Dim conCobro As New HashSet(Of Long)
                        Using cmdB As New NpgsqlCommand(
                            "SELECT DISTINCT ap.documento_cargo_id FROM cob_documentos_aplicaciones ap " &
                            "JOIN ven_documentos pg ON pg.id = ap.documento_pago_id " &
                            "WHERE ap.documento_cargo_id = ANY(@ids) AND pg.estatus <> 'CANCELADO'", c, tx)
                            ' The ids are sent as one array parameter and compared with ANY(@ids).
                            ' A payment document whose status is CANCELADO does not count.
                            cmdB.Parameters.AddWithValue("@ids", tocadas.Select(Function(v) v.Id).ToArray())
                            Using rd As NpgsqlDataReader = cmdB.ExecuteReader()
                                While rd.Read()
                                    conCobro.Add(rd.GetInt64(0))
                                End While
                            End Using
                        End Using
                        ' Blocked charges leave vivas, so they are never cancelled. Partly paid
                        ' charges without a live payment stay in vivas.
                        bloqueadas = tocadas.Where(Function(v) conCobro.Contains(v.Id)).ToList()
                        vivas = vivas.Where(Function(v) Not conCobro.Contains(v.Id)).ToList()
                    End If
                    Dim descontado As Decimal = 0
                    For Each b In bloqueadas
                        res.ConCobrosAplicados += 1
                        res.MontoConCobrosAplicados += b.Saldo
                        ' A blocked charge consumes at most one snapshot row: the first with the
                        ' same third party and the same trimmed reference, compared
                        ' case-insensitively. The amount is ignored. If nothing matches, the
                        ' default tuple comes back and its Fila is Nothing.
                        Dim par = registrar.FirstOrDefault(
                            Function(x) x.TerceroId = b.TerceroId AndAlso
                                        String.Equals(x.Fila.Referencia.Trim(), b.Referencia.Trim(),
                                                      StringComparison.OrdinalIgnoreCase))
                        If par.Fila IsNot Nothing Then
                            registrar.Remove(par)
                            ' descontado holds the snapshot amount of the consumed row, not the
                            ' charge's saldo. Example: the row says 500.00 and the charge owes
                            ' 350.00. Then 500.00 is discounted, 350.00 is added back in
                            ' verification, and a warning reports a difference of -150.00.
                            descontado += Math.Round(par.Fila.Monto, 2)
                            If Math.Round(par.Fila.Monto, 2) <> b.Saldo Then
                                res.Advertencias.Add($"{b.Referencia}: TELTAREL debe {b.Saldo:N2} (de {b.Total:N2}, con " &
                                                     $"{If(esCxC, "cobro", "pago")} aplicado) y ABA {par.Fila.Monto:N2}; " &
                                                     $"diferencia {b.Saldo - Math.Round(par.Fila.Monto, 2):N2}. No se toca, hay que " &
                                                     "decidirla.")
                            End If
                        Else
                            res.Advertencias.Add($"{b.Referencia}: TELTAREL debe {b.Saldo:N2} (de {b.Total:N2}, con " &
                                                 $"{If(esCxC, "cobro", "pago")} aplicado) y ABA ya no la trae. No se " &
                                                 "toca, hay que decidirla.")
                        End If
                    Next

                    ' Una carga vale por (tercero, referencia, monto): lo que ya es identico al
                    ' renglon de la foto se queda tal cual; se cancelan unicamente las cargas que
                    ' TELTAREL trae de mas o con monto distinto, y se registran los renglones de la
                    ' foto que TELTAREL no tiene.
                    Dim porClave As New Dictionary(Of String, List(Of Carga))(StringComparer.Ordinal)
                    For Each v In vivas
                        ' Only untouched charges (Saldo = Total) can be matched exactly. A partly
                        ' paid charge with no live payment stays unused, so it is cancelled and
                        ' its snapshot row is registered again as new.
                        If v.Saldo = v.Total Then
                            Dim cl As String = Clave(v.TerceroId, v.Referencia, v.Total)
                            If Not porClave.ContainsKey(cl) Then porClave(cl) = New List(Of Carga)()
                            porClave(cl).Add(v)
                        End If
                    Next
                    Dim porRegistrar As New List(Of (TerceroId As Integer, Fila As FilaFotoCarteraDTO))
                    For Each it In registrar
                        ' Example: third party 12, reference " f-10 ", amount 1500.5 give the key
                        ' "12|F-10|1500.50". The charge side builds its key from Total, which here
                        ' equals Saldo.
                        Dim cl As String = Clave(it.TerceroId, it.Fila.Referencia, Math.Round(it.Fila.Monto, 2))
                        Dim posibles As List(Of Carga) = Nothing
                        ' Each key holds a list, so duplicates pair one to one. Two identical
                        ' charges and three identical rows give two matches and one registration.
                        Dim igual As Carga = If(porClave.TryGetValue(cl, posibles),
                                                posibles.FirstOrDefault(Function(ca) Not ca.Usada), Nothing)
                        If igual IsNot Nothing Then
                            igual.Usada = True
                            res.YaIguales += 1
                        Else
                            porRegistrar.Add(it)
                        End If
                    Next
                    ' Everything still live that was neither blocked nor matched is cancelled at
                    ' its current saldo.
                    Dim acancelar As List(Of Carga) = vivas.Where(Function(v) Not v.Usada).ToList()
                    res.ACancelar = acancelar.Count
                    res.MontoACancelar = acancelar.Sum(Function(v) v.Saldo)
                    res.ARegistrar = porRegistrar.Count
                    res.MontoARegistrar = porRegistrar.Sum(Function(p) Math.Round(p.Fila.Monto, 2))

                    ' Documentos de cartera que NO son cargas iniciales: conviven con la foto.
                    Using cmdO As New NpgsqlCommand(
                        "SELECT COUNT(*), COALESCE(SUM(d.saldo), 0) FROM ven_documentos d " &
                        "JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id " &
                        "JOIN sis_sucursales s ON s.id = d.sucursal_id " &
                        "WHERE s.empresa_id = @e AND d." & campoTercero & " IS NOT NULL " &
                        "AND d.estatus <> 'CANCELADO' AND d.total > 0 AND d.saldo > 0 AND t.codigo <> @t", c, tx)
                        ' Counts open documents of other types that have a value in the side's
                        ' third-party column. These are reported only; they are never changed and
                        ' are not part of the verification total.
                        cmdO.Parameters.AddWithValue("@e", empresaId)
                        cmdO.Parameters.AddWithValue("@t", tipoDoc)
                        Using rd As NpgsqlDataReader = cmdO.ExecuteReader()
                            If rd.Read() Then
                                ' COUNT(*) comes back as a 64-bit integer and is narrowed to Int32
                                ' for the DTO.
                                res.OtrosAbiertos = Convert.ToInt32(rd.GetInt64(0))
                                res.MontoOtrosAbiertos = rd.GetDecimal(1)
                            End If
                        End Using
                    End Using

                    ' The warning lists at most 15 distinct codes and appends ", ..." when there
                    ' are more.
                    If res.SinTercero.Count > 0 Then
                        res.Advertencias.Add($"{res.SinTercero.Count} renglon(es) de la foto por " &
                                             $"{res.MontoSinTercero:N2} no tienen " &
                                             $"{If(esCxC, "cliente", "proveedor")} en TELTAREL (codigos: " &
                                             $"{String.Join(", ", res.SinTercero.Select(Function(s) s.Codigo).Distinct().Take(15))}" &
                                             $"{If(res.SinTercero.Select(Function(s) s.Codigo).Distinct().Count() > 15, ", ...", "")}): " &
                                             "no entran hasta darlos de alta.")
                    End If
                    If res.ConCobrosAplicados > 0 Then
                        ' Inserted at position 0, so this warning comes first in Advertencias,
                        ' ahead of those already added for individual charges.
                        res.Advertencias.Insert(0, $"{res.ConCobrosAplicados} carga(s) inicial(es) con " &
                            $"saldo vivo de {res.MontoConCobrosAplicados:N2} ya tienen " &
                            $"{If(esCxC, "un cobro", "un pago")} aplicado en TELTAREL: no se cancelan " &
                            "(convencion 34), se conservan tal cual.")
                    End If
                    If res.OtrosAbiertos > 0 Then
                        res.Advertencias.Add($"TELTAREL tiene {res.OtrosAbiertos} documento(s) abierto(s) " &
                                             $"por {res.MontoOtrosAbiertos:N2} que no son cargas iniciales " &
                                             $"({If(esCxC, "ventas a credito, cargos o ajustes", "compras a credito, cargos o ajustes")}): " &
                                             "no se tocan y se SUMAN a la foto.")
                    End If

                    ' Preview, or an apply with nothing to change, ends here. The rollback writes
                    ' nothing and releases the lock. "After" is reported as equal to "before".
                    If Not aplicar OrElse (res.ACancelar = 0 AndAlso res.ARegistrar = 0) Then
                        tx.Rollback()
                        res.MontoVivoDespues = res.MontoVivoAntes
                        res.Mensaje = Resumen(res)
                        If aplicar Then res.Verificado = True ' no habia nada por tocar
                        Return res
                    End If

                    ' One reason text, dated today, is passed with every cancellation of this run.
                    Dim motivo As String = "Reemplazada por la foto de ABA del " & Date.Today.ToString(FormatoPos.FormatoFecha)
                    ' Se cancela primero.
                    For Each vieja In acancelar
                        ' Cancellations run before any registration, all in the same transaction.
                        ' A refusal from the cancel helper is rethrown with the side name added.
                        ' The outer catch then rolls back everything done so far.
                        Try
                            If esCxC Then
                                CxCPos.CancelarCargoCliente(c, tx, vieja.Id, usuarioId, motivo)
                            Else
                                CxPPos.CancelarCargoProveedor(c, tx, vieja.Id, usuarioId, motivo)
                            End If
                        Catch ex As InvalidOperationException
                            Throw New InvalidOperationException($"No se reemplazo la cartera de {res.Lado}: " &
                                                                ex.Message, ex)
                        End Try
                        res.Cancelados += 1
                    Next
                    ' Each new charge stores Prefijo plus the snapshot reference in its
                    ' observation. A later run strips that prefix again and can match the charge
                    ' by key.
                    For Each nueva In porRegistrar
                        Dim obs As String = Prefijo & nueva.Fila.Referencia
                        If esCxC Then
                            CxCPos.RegistrarCargoCliente(c, tx, nueva.TerceroId, sucursalId, usuarioId,
                                                         Math.Round(nueva.Fila.Monto, 2), obs, nueva.Fila.Fecha,
                                                         "DE0401", Nothing)
                        Else
                            CxPPos.RegistrarCargoProveedor(c, tx, nueva.TerceroId, sucursalId, usuarioId,
                                                           Math.Round(nueva.Fila.Monto, 2), obs, nueva.Fila.Fecha,
                                                           "AS0401", Nothing)
                        End If
                        res.Registrados += 1
                    Next

                    ' Verificacion: lo que quedo vivo debe ser la foto, sin los renglones sin tercero
                    ' ni los que ya cubre un cargo con cobro aplicado, MAS el saldo de esos cargos
                    ' conservados.
                    Using cmdD As New NpgsqlCommand(
                        "SELECT COALESCE(SUM(d.saldo), 0) FROM ven_documentos d " &
                        "JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id " &
                        "JOIN sis_sucursales s ON s.id = d.sucursal_id " &
                        "WHERE t.codigo = @t AND s.empresa_id = @e AND d.estatus <> 'CANCELADO' AND d.total > 0", c, tx)
                        cmdD.Parameters.AddWithValue("@t", tipoDoc)
                        cmdD.Parameters.AddWithValue("@e", empresaId)
                        ' Read inside the transaction, so it already includes the uncommitted
                        ' cancellations and registrations. The query uses the same filters as the
                        ' live-charge query, fully paid charges included.
                        res.MontoVivoDespues = Convert.ToDecimal(cmdD.ExecuteScalar())
                    End Using
                    ' Example: snapshot 1,000.00, unknown third parties 100.00, snapshot rows
                    ' consumed by paid charges 200.00, saldo of those charges 150.00. The expected
                    ' total is 1000 - 100 - 200 + 150 = 850.00.
                    Dim esperado As Decimal = res.MontoFoto - res.MontoSinTercero - descontado + res.MontoConCobrosAplicados
                    ' A difference under 0.005 is accepted, since every amount was rounded to
                    ' cents.
                    res.Verificado = Math.Abs(res.MontoVivoDespues - esperado) < 0.005D
                    If Not res.Verificado Then
                        Throw New InvalidOperationException(
                            $"La verificacion de {res.Lado} no cuadro: quedaron {res.MontoVivoDespues:N2} " &
                            $"y la foto trae {esperado:N2}. No se escribio nada.")
                    End If
                    ' Commit happens only after verification passes. Any earlier exception reaches
                    ' the catch below with the transaction still open.
                    tx.Commit()
                    res.Mensaje = Resumen(res)
                Catch
                    ' The rollback is wrapped so that its own failure cannot hide the original
                    ' exception, which is rethrown unchanged.
                    Try : tx.Rollback() : Catch : End Try
                    Throw
                End Try
            End Using
        End Using
        Return res
    End Function

    ''' <summary>
    ''' The reference is trimmed and upper-cased, and the amount is formatted with two decimals in
    ''' the invariant culture. Keys therefore do not depend on case, surrounding spaces or the
    ''' machine's number format. A Nothing reference becomes empty.
    ''' </summary>
    Private Function Clave(terceroId As Integer, referencia As String, monto As Decimal) As String
        Return terceroId & "|" & If(referencia, "").Trim().ToUpperInvariant() & "|" &
               monto.ToString("0.00", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Formats the figures one side holds, using the current culture's N2 format.
    ''' </summary>
    Private Function Resumen(r As ResultadoCarteraLadoDTO) As String
        Dim t As String = $"foto {r.FilasFoto} renglon(es) por {r.MontoFoto:N2}; " &
                          $"vivas antes {r.CargasVivasAntes} por {r.MontoVivoAntes:N2}; " &
                          $"ya iguales {r.YaIguales}; " &
                          $"a cancelar {r.ACancelar} ({r.MontoACancelar:N2}); " &
                          $"a registrar {r.ARegistrar} ({r.MontoARegistrar:N2}); " &
                          $"con cobro conservadas {r.ConCobrosAplicados} ({r.MontoConCobrosAplicados:N2}); " &
                          $"liquidadas {r.Liquidadas}; sin tercero {r.SinTercero.Count} " &
                          $"({r.MontoSinTercero:N2})."
        ' The "after" balance and verification flag are added only when the run was an apply.
        ' Preview messages omit them.
        If r.Aplicado Then t &= $" Quedo vivo {r.MontoVivoDespues:N2} (verificado: {If(r.Verificado, "si", "NO")})."
        Return t
    End Function

End Module
