' Rebuilds a company's money history (customer and supplier advances, collections, supplier
' payments and discounts) in the TELTAREL database from movement rows in k95.kdm1, which are read
' over a second Npgsql connection. ImportarHistoriaDinero loads code-to-id maps from the target
' and reads the source movements and their applications. It turns each movement into a dated
' event, sorts the events and replays them through the CobranzaOperacionesPos, CxCPos and CxPPos
' operations. The helpers read source headers and movement lists, map application keys to target
' document ids, load catalogs and create the reconstruction repositories on demand.
' LedgerCobranzaPos.ModoReconstruccionMasiva stays on during the replay, and both ledgers are
' rebuilt once it is switched off, also when an exception escapes.
Imports TELTAREL.NegociosPos
Imports Npgsql

Partial Public Module ImportacionesServerPos

    ''' <summary>
    ''' Returns a failed result without writing anything when the branch key, an active user or the
    ''' warehouse is missing. Otherwise it returns Exitoso = True even if individual events fail,
    ''' and reports the counts in Mensaje. Missing dates widen the range to 1900-01-01 through
    ''' 2999-01-01.
    ''' </summary>
    Private Function ImportarHistoriaDinero(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection, empresaId As Integer,
                                            desde As Date?, hasta As Date?) As ResultadoImportacionDTO
        Dim suc As String = ClaveKeplerEmpresa(cnMy, empresaId)
        If suc = "" Then
            Return New ResultadoImportacionDTO() With {.Exitoso = False, .Mensaje = "La empresa no tiene sucursal de Kepler declarada en kep_equivalencias."}
        End If
        Dim fDesde As Date = If(desde.HasValue, desde.Value, New Date(1900, 1, 1))
        Dim fHasta As Date = If(hasta.HasValue, hasta.Value, New Date(2999, 1, 1))
        Dim usuarioId As Integer = PrimerUsuarioActivo(cnMy)
        If usuarioId = 0 Then
            Return New ResultadoImportacionDTO() With {.Exitoso = False, .Mensaje = "No hay usuarios activos."}
        End If
        Dim almacenId As Integer = 0
        Dim sucursalId As Integer = 0
        ' The warehouse is looked up by the branch key plus "-1"; only sucursalId is used after
        ' this point.
        If Not ResolverAlmacen(cnMy, suc & "-1", almacenId, sucursalId) Then
            Return New ResultadoImportacionDTO() With {.Exitoso = False, .Mensaje = "No hay almacen equivalente para la sucursal " & suc & "."}
        End If

        ' The flag is set before the Try so the outer Catch can tell whether the final ledger
        ' rebuild still has to run. The early returns above happen before this line and need no
        ' cleanup.
        LedgerCobranzaPos.ModoReconstruccionMasiva = True
        Try
        Dim familias As Dictionary(Of String, FamiliaDinero) = ClasificarFamiliasDinero(cnPg, suc)
        ' Each repository is created once per company code and reused on later runs. The event
        ' loop sends a movement to the cash repository when its family is cash, otherwise to the
        ' bank one.
        Dim repoEfectivo As Integer = AsegurarRepositorioReconstruccion(cnMy, empresaId, sucursalId, "REC-EFE", "Efectivo (reconstruccion Kepler)", "CAJA_EFECTIVO_SUCURSAL")
        Dim repoBanco As Integer = AsegurarRepositorioReconstruccion(cnMy, empresaId, sucursalId, "REC-BAN", "Banco (reconstruccion Kepler)", "BANCO")

        ' Maps trimmed form-of-payment codes to ids, case-insensitively. A code absent here makes
        ' formasPago(...) throw KeyNotFoundException inside the per-event Try, which is counted in
        ' fallidos.
        Dim formasPago As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Using cmdFp As New NpgsqlCommand("SELECT codigo, id FROM cat_formas_pago WHERE empresa_id=@e", cnMy)
            cmdFp.Parameters.AddWithValue("@e", empresaId)
            Using drFp = cmdFp.ExecuteReader(System.Data.CommandBehavior.Default)
                Do While drFp.Read()
                    formasPago(drFp.GetString(0).Trim()) = drFp.GetInt32(1)
                Loop
            End Using
        End Using

        ' Maps the text after the "Reconstruido de Kepler " prefix of earlier reconstructed sales
        ' documents to their ids, so source application keys can become target document ids. For
        ' example, observaciones "Reconstruido de Kepler ABC" gives key "ABC"; when keys repeat,
        ' the last row read wins.
        Dim docPorClave As New Dictionary(Of String, Long)(StringComparer.OrdinalIgnoreCase)
        Using cmdDoc As New NpgsqlCommand("SELECT d.observaciones, d.id FROM ven_documentos d JOIN sis_sucursales s ON s.id = d.sucursal_id WHERE s.empresa_id=@e AND d.observaciones LIKE 'Reconstruido de Kepler %'", cnMy)
            cmdDoc.Parameters.AddWithValue("@e", empresaId)
            Using drDoc = cmdDoc.ExecuteReader(System.Data.CommandBehavior.Default)
                Do While drDoc.Read()
                    docPorClave(drDoc.GetString(0).Substring("Reconstruido de Kepler ".Length).Trim()) = drDoc.GetInt64(1)
                Loop
            End Using
        End Using

        Dim clientes As Dictionary(Of String, Integer) = CatalogoTercero(cnMy, empresaId, "cat_clientes")
        Dim proveedores As Dictionary(Of String, Integer) = CatalogoTercero(cnMy, empresaId, "cat_proveedores")
        ' Holds the id returned by RegistrarAnticipo for each customer-advance clave. ANT events
        ' fill it and APL events read it, so an advance must be replayed before its application.
        Dim anticiposCliente As New Dictionary(Of String, Long)(StringComparer.OrdinalIgnoreCase)
        Dim anticiposCli As Integer = 0
        Dim cobros As Integer = 0
        Dim pagos As Integer = 0
        Dim aplicados As Integer = 0
        Dim bonificaciones As Integer = 0
        Dim anticiposProv As Integer = 0
        Dim sinFamilia As Integer = 0
        Dim sinCargo As Integer = 0
        Dim fallidos As Integer = 0
        Dim primerError As String = ""

        Dim anticipos As New Dictionary(Of String, MovimientoDinero)(StringComparer.OrdinalIgnoreCase)
        ' Cancelled advances stay in this map but produce no ANT event. Their applications are
        ' still classed as APL and end up in sinCargo, because no advance was ever registered for
        ' them.
        For Each mov In LeerMovimientosDinero(cnPg, suc, "U", "A", 40, fDesde, fHasta)
            anticipos(mov.Clave) = mov
        Next

        ' Each value is a list of (document key, amount) pairs keyed by movement clave; these
        ' calls pass no date range.
        Dim aplCobro = LeerAplicaciones(cnPg, "kduf", suc, False)
        Dim aplPago = LeerAplicaciones(cnPg, "kdxf", suc, True)
        Dim encabezados As New Dictionary(Of String, MovimientoDinero)(StringComparer.OrdinalIgnoreCase)
        ' Each event is (date, kind, clave), where kind is one of ANT, APL, COB, BON, ANTP or PAG.
        ' The kind selects the branch of the Select Case below.
        Dim eventos As New List(Of Tuple(Of Date, String, String))()

        For Each kv In anticipos
            If Not kv.Value.Cancelado Then eventos.Add(Tuple.Create(kv.Value.Fecha, "ANT", kv.Key))
        Next

        For Each kv In aplCobro
            ' The family key is the clave without its last segment: "U|A|40|3|F12" gives
            ' "U|A|40|3".
            Dim claveFam As String = kv.Key.Substring(0, kv.Key.LastIndexOf("|"c))
            Dim enc As MovimientoDinero = LeerEncabezadoDinero(cnPg, suc, kv.Key)
            ' A missing or cancelled header yields no event and is not counted. Order matters: a
            ' clave that is also a customer advance becomes APL even if its family is money, known
            ' non-money families become BON, and unknown families only raise sinFamilia.
            If enc IsNot Nothing AndAlso Not enc.Cancelado Then
                encabezados(kv.Key) = enc
                If anticipos.ContainsKey(kv.Key) Then
                    eventos.Add(Tuple.Create(enc.Fecha, "APL", kv.Key))
                ElseIf familias.ContainsKey(claveFam) AndAlso familias(claveFam).EsDinero Then
                    eventos.Add(Tuple.Create(enc.Fecha, "COB", kv.Key))
                ElseIf familias.ContainsKey(claveFam) Then
                    eventos.Add(Tuple.Create(enc.Fecha, "BON", kv.Key))
                Else
                    sinFamilia += 1
                End If
            End If
        Next

        For Each mov In LeerMovimientosDinero(cnPg, suc, "X", "D", 50, fDesde, fHasta)
            ' Supplier movements that have applications are left to the PAG loop. Only unapplied,
            ' positive, non-cancelled movements in money families become standalone ANTP events;
            ' the others are skipped without counting.
            If Not mov.Cancelado AndAlso mov.Importe > 0 AndAlso Not aplPago.ContainsKey(mov.Clave) Then
                Dim claveFam As String = mov.Clave.Substring(0, mov.Clave.LastIndexOf("|"c))
                If familias.ContainsKey(claveFam) AndAlso familias(claveFam).EsDinero Then
                    encabezados(mov.Clave) = mov
                    eventos.Add(Tuple.Create(mov.Fecha, "ANTP", mov.Clave))
                End If
            End If
        Next

        For Each kv In aplPago
            Dim claveFam As String = kv.Key.Substring(0, kv.Key.LastIndexOf("|"c))
            ' Unlike collections, supplier applications in a non-money family are counted in
            ' sinFamilia instead of becoming discounts.
            If Not familias.ContainsKey(claveFam) OrElse Not familias(claveFam).EsDinero Then
                sinFamilia += 1
            Else
                Dim enc As MovimientoDinero = LeerEncabezadoDinero(cnPg, suc, kv.Key)
                If enc IsNot Nothing AndAlso Not enc.Cancelado Then
                    encabezados(kv.Key) = enc
                    eventos.Add(Tuple.Create(enc.Fecha, "PAG", kv.Key))
                End If
            End If
        Next

        ' Orden cronologico; a igual fecha, los anticipos van primero.
        eventos.Sort(Function(a, b)
                         Dim cmp As Integer = a.Item1.CompareTo(b.Item1)
                         If cmp <> 0 Then Return cmp
                         ' On the same date, ANT ranks 0 and every other kind ranks 1, so an
                         ' advance exists before its APL looks it up. List.Sort is not stable, so
                         ' ties among the other kinds have no guaranteed order.
                         Return If(a.Item2 = "ANT", 0, 1).CompareTo(If(b.Item2 = "ANT", 0, 1))
                     End Function)

        For Each ev In eventos
            Dim clave As String = ev.Item3
            Dim claveFam As String = clave.Substring(0, clave.LastIndexOf("|"c))
            ' ANT and APL events are never filtered by family, so they may have none here. They
            ' then fall back to cash with form "EFE", which must exist in formasPago.
            Dim fam As FamiliaDinero = If(Not familias.ContainsKey(claveFam),
                                          New FamiliaDinero() With {.EsEfectivo = True, .FormaPago = "EFE"},
                                          familias(claveFam))
            Dim repo As Integer = If(fam.EsEfectivo, repoEfectivo, repoBanco)
            ' Each event runs in its own Try, so a failure is counted and the rest still replay,
            ' keeping only the first message. Skips through Continue For are not counted as
            ' failures.
            Try
                Select Case ev.Item2
                    Case "ANT"
                        Dim mov As MovimientoDinero = anticipos(clave)
                        ' An advance for an unknown customer, or with a zero or negative amount,
                        ' is skipped silently, so a later APL for this clave lands in sinCargo.
                        If Not clientes.ContainsKey(mov.Tercero) OrElse mov.Importe <= 0 Then Continue For
                        anticiposCliente(clave) = CobranzaOperacionesPos.RegistrarAnticipo(FamiliaCobranza.Cliente, clientes(mov.Tercero), sucursalId, usuarioId,
                            mov.Importe, "Reconstruido de Kepler " & clave, formasPago(fam.FormaPago), Nothing, repo, mov.Fecha)
                        anticiposCli += 1
                    Case "ANTP"
                        Dim mov As MovimientoDinero = encabezados(clave)
                        If Not proveedores.ContainsKey(mov.Tercero) Then Continue For
                        CobranzaOperacionesPos.RegistrarAnticipo(FamiliaCobranza.Proveedor, proveedores(mov.Tercero), sucursalId, usuarioId,
                            mov.Importe, "Reconstruido de Kepler " & clave, formasPago(fam.FormaPago), Nothing, repo, mov.Fecha)
                        anticiposProv += 1
                    Case "BON"
                        Dim mov As MovimientoDinero = encabezados(clave)
                        If Not clientes.ContainsKey(mov.Tercero) Then Continue For
                        ' Each resolved application becomes its own discount for its amount, and
                        ' unresolved ones add to sinCargo. The header amount is not used.
                        For Each apl In aplCobro(clave)
                            If Not docPorClave.ContainsKey(apl.Item1) Then
                                sinCargo += 1
                            Else
                                CobranzaOperacionesPos.RegistrarBonificacion(FamiliaCobranza.Cliente, clientes(mov.Tercero), sucursalId, usuarioId,
                                    docPorClave(apl.Item1), apl.Item2, "Reconstruido de Kepler " & clave, mov.Fecha, Nothing)
                                bonificaciones += 1
                            End If
                        Next
                    Case "APL", "COB"
                        ' ResolverAplicaciones adds to sinCargo for every unresolved document, so
                        ' one event can raise the counter here and again below.
                        Dim aplicaciones As List(Of Tuple(Of Long, Decimal)) = ResolverAplicaciones(aplCobro(clave), docPorClave, sinCargo)
                        If aplicaciones.Count = 0 Then Continue For
                        If ev.Item2 = "APL" Then
                            If Not anticiposCliente.ContainsKey(clave) Then
                                sinCargo += 1
                                Continue For
                            End If
                            CobranzaOperacionesPos.AplicarAnticipo(FamiliaCobranza.Cliente, anticiposCliente(clave), usuarioId, aplicaciones)
                            aplicados += 1
                        Else
                            Dim mov As MovimientoDinero = encabezados(clave)
                            If Not clientes.ContainsKey(mov.Tercero) Then Continue For
                            ' The payment equals the sum of the resolved applications, not the
                            ' header amount. Applications of 100 and 50, where the 50 document is
                            ' unknown, give a single payment of 100.
                            Dim total As Decimal = aplicaciones.Sum(Function(x) x.Item2)
                            Dim pagosCobro As New List(Of PagoDTO) From {
                                New PagoDTO() With {.FormaPagoId = formasPago(fam.FormaPago), .Importe = total}
                            }
                            CxCPos.RegistrarCobro(clientes(mov.Tercero), sucursalId, usuarioId, pagosCobro, aplicaciones, Nothing, repo, Nothing,
                                mov.Fecha, Nothing, False, 0, False)
                            cobros += 1
                        End If
                    Case "PAG"
                        Dim aplicaciones As List(Of Tuple(Of Long, Decimal)) = ResolverAplicaciones(aplPago(clave), docPorClave, sinCargo)
                        If aplicaciones.Count = 0 Then Continue For
                        Dim mov As MovimientoDinero = encabezados(clave)
                        If Not proveedores.ContainsKey(mov.Tercero) Then Continue For
                        CxPPos.RegistrarPagoProveedor(proveedores(mov.Tercero), sucursalId, repo, usuarioId, aplicaciones,
                            "Reconstruido de Kepler " & clave, Nothing, Nothing, mov.Fecha, True, Nothing, False)
                        pagos += 1
                        ' Any excess of the header over the resolved applications becomes a
                        ' supplier advance: a header of 1000 with applications of 600 and 300
                        ' leaves 100. Amounts of unresolved documents also land in this leftover,
                        ' and 0.005 or less is ignored.
                        Dim sobrante As Decimal = mov.Importe - aplicaciones.Sum(Function(x) x.Item2)
                        If sobrante > 0.005D Then
                            CobranzaOperacionesPos.RegistrarAnticipo(FamiliaCobranza.Proveedor, proveedores(mov.Tercero), sucursalId, usuarioId,
                                sobrante, "Sobrante no aplicado de Kepler " & clave, formasPago(fam.FormaPago), Nothing, repo, mov.Fecha)
                            anticiposProv += 1
                        End If
                End Select
            Catch ex As Exception
                fallidos += 1
                If primerError = "" Then primerError = ev.Item2 & " " & clave & ": " & ex.Message
            End Try
        Next

        ' Mass mode is switched off before both ledgers are rebuilt over everything replayed. If a
        ' rebuild throws, the outer Catch finds the mode already off and does not repeat it.
        LedgerCobranzaPos.ModoReconstruccionMasiva = False
        LedgerCobranzaPos.ReconstruirTodo(FamiliaCobranza.Cliente)
        LedgerCobranzaPos.ReconstruirTodo(FamiliaCobranza.Proveedor)

        Dim mensaje As String = anticiposCli & " anticipo(s) de cliente, " & anticiposProv & " anticipo(s) a proveedor, " &
            cobros & " cobro(s), " & pagos & " pago(s) y " & bonificaciones & " bonificacion(es) reconstruidos; " &
            aplicados & " anticipo(s) aplicados a sus remisiones."
        If sinCargo > 0 Then
            mensaje = mensaje & " " & sinCargo & " aplicacion(es) apuntan a un documento que no existe en TELTAREL."
        End If
        ' At most six unconfirmed money families are named, but the count shows all of them.
        Dim sinConfirmar As List(Of FamiliaDinero) = familias.Values.Where(Function(f) f.EsDinero AndAlso Not f.RutaConfirmada).ToList()
        If sinConfirmar.Count > 0 Then
            mensaje = mensaje & " " & sinConfirmar.Count & " familia(s) SIN POLIZA en Kepler entraron por efectivo con ruta NO CONFIRMADA: " &
                String.Join(", ", sinConfirmar.Select(Function(f) f.Nombre & " [" & f.Clave & "]").Take(6)) & "."
        End If
        If sinFamilia > 0 Then
            mensaje = mensaje & " " & sinFamilia & " movimiento(s) sin familia declarada (quedan sin reconstruir)."
        End If
        If fallidos > 0 Then
            mensaje = mensaje & " " & fallidos & " fallaron; el primero: " & primerError
        End If
        ' FilasProcesadas counts only customer advances, collections and supplier payments.
        ' Supplier advances, applications and discounts appear only in the message.
        Return New ResultadoImportacionDTO() With {.Exitoso = True, .Mensaje = mensaje, .FilasProcesadas = anticiposCli + cobros + pagos}
        Catch
            ' Resets and rebuilds only when the failure happened before the normal rebuild, then
            ' rethrows the original exception.
            If LedgerCobranzaPos.ModoReconstruccionMasiva Then
                LedgerCobranzaPos.ModoReconstruccionMasiva = False
                LedgerCobranzaPos.ReconstruirTodo(FamiliaCobranza.Cliente)
                LedgerCobranzaPos.ReconstruirTodo(FamiliaCobranza.Proveedor)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Keeps the order of origen and drops applications whose document key has no target id. Each
    ''' drop is counted in the caller's sinCargo through ByRef, and an empty result tells the caller
    ''' to skip the event.
    ''' </summary>
    Private Function ResolverAplicaciones(origen As List(Of Tuple(Of String, Decimal)), docPorClave As Dictionary(Of String, Long),
                                          ByRef sinCargo As Integer) As List(Of Tuple(Of Long, Decimal))
        Dim resultado As New List(Of Tuple(Of Long, Decimal))()
        For Each apl In origen
            If docPorClave.ContainsKey(apl.Item1) Then
                resultado.Add(Tuple.Create(docPorClave(apl.Item1), apl.Item2))
            Else
                sinCargo += 1
            End If
        Next
        Return resultado
    End Function

    ''' <summary>
    ''' Builds a trimmed, case-insensitive code-to-id map from the table named by tabla, which is
    ''' concatenated into the SQL; the calls shown pass "cat_clientes" and "cat_proveedores". For
    ''' codes that repeat after trimming, the last row read wins.
    ''' </summary>
    Private Function CatalogoTercero(cnMy As NpgsqlConnection, empresaId As Integer, tabla As String) As Dictionary(Of String, Integer)
        Dim catalogo As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Using cmd As New NpgsqlCommand("SELECT codigo, id FROM " & tabla & " WHERE empresa_id=@e", cnMy)
            cmd.Parameters.AddWithValue("@e", empresaId)
            Using dr = cmd.ExecuteReader(System.Data.CommandBehavior.Default)
                Do While dr.Read()
                    catalogo(dr.GetString(0).Trim()) = dr.GetInt32(1)
                Loop
            End Using
        End Using
        Return catalogo
    End Function

    Private Function AsegurarRepositorioReconstruccion(cnMy As NpgsqlConnection, empresaId As Integer, sucursalId As Integer,
                                                       codigo As String, nombre As String, tipo As String) As Integer
        ' Inserts only when the company has no repository with this code, using a zero balance and
        ' the currency with the lowest id; an existing repository keeps its branch, type and name.
        ' The id is then read back by company and code, so repeated runs reuse the same row.
        Dim sql = "
            INSERT INTO tes_repositorios_financieros (empresa_id, sucursal_id, tipo, codigo, nombre, moneda_id, saldo_actual, activo)
            SELECT @e, @s, @t, @c, @n, (SELECT id FROM sis_monedas ORDER BY id LIMIT 1), 0, true
            WHERE NOT EXISTS (SELECT 1 FROM tes_repositorios_financieros WHERE empresa_id=@e AND codigo=@c)"
        Using cmdIns As New NpgsqlCommand(sql, cnMy)
            cmdIns.Parameters.AddWithValue("@e", empresaId)
            cmdIns.Parameters.AddWithValue("@s", sucursalId)
            cmdIns.Parameters.AddWithValue("@t", tipo)
            cmdIns.Parameters.AddWithValue("@c", codigo)
            cmdIns.Parameters.AddWithValue("@n", nombre)
            cmdIns.ExecuteNonQuery()
        End Using
        Using cmdId As New NpgsqlCommand("SELECT id FROM tes_repositorios_financieros WHERE empresa_id=@e AND codigo=@c", cnMy)
            cmdId.Parameters.AddWithValue("@e", empresaId)
            cmdId.Parameters.AddWithValue("@c", codigo)
            Return Convert.ToInt32(cmdId.ExecuteScalar())
        End Using
    End Function

    Private Function LeerEncabezadoDinero(cnPg As NpgsqlConnection, suc As String, clave As String) As MovimientoDinero
        ' Splits the gen|nat|grupo|tipo|folio clave built by LeerMovimientosDinero back into query
        ' parameters. grupo and tipo are sent as Decimal, matching how the list query reads them
        ' with GetDecimal.
        Dim partes = clave.Split("|"c)
        Dim sql As String
        sql = "
            SELECT c9, c10, c16, c43 FROM k95.kdm1
            WHERE c1=@suc AND c2=@gen AND c3=@nat AND c4=@gru AND c5=@tip AND c6=@fol"
        Using cmdHea As New NpgsqlCommand(sql, cnPg)
            cmdHea.Parameters.AddWithValue("@suc", suc)
            cmdHea.Parameters.AddWithValue("@gen", partes(0))
            cmdHea.Parameters.AddWithValue("@nat", partes(1))
            cmdHea.Parameters.AddWithValue("@gru", CDec(partes(2)))
            cmdHea.Parameters.AddWithValue("@tip", CDec(partes(3)))
            cmdHea.Parameters.AddWithValue("@fol", partes(4))
            Using drHea = cmdHea.ExecuteReader(System.Data.CommandBehavior.Default)
                ' Returns Nothing when the header is missing, and only the first matching row is
                ' read. A null party or amount becomes "" or 0.
                If Not drHea.Read() Then Return Nothing
                Return New MovimientoDinero() With {
                    .Clave = clave,
                    .Fecha = drHea.GetDateTime(0),
                    .Tercero = If(drHea.IsDBNull(1), "", drHea.GetString(1).Trim()),
                    .Importe = If(drHea.IsDBNull(2), 0D, drHea.GetDecimal(2)),
                    .Cancelado = (If(drHea.IsDBNull(3), "", drHea.GetString(3).Trim()) = "C")
                }
            End Using
        End Using
    End Function


    ' Lee del estado de cuenta los movimientos de dinero genericos
    ' (general, naturaleza y grupo recibidos) dentro del rango de fechas,
    ' incluidos los cancelados (c43='C'), que se marcan como tales.
    Private Function LeerMovimientosDinero(cnPg As NpgsqlConnection, suc As String, gen As String,
                                           nat As String, grupo As Integer, desde As Date, hasta As Date) _
        As List(Of MovimientoDinero)
        Dim lista As New List(Of MovimientoDinero)()
        ' The date filter is half-open, so a movement dated exactly hasta is excluded.
        Dim sql = "
            SELECT c4, c5, c6, c9, c10, c16, c43 FROM k95.kdm1
            WHERE c1=@suc AND c2=@gen AND c3=@nat AND c4=@gru AND c9 >= @d AND c9 < @h"
        Using cmd As New NpgsqlCommand(sql, cnPg)
            cmd.Parameters.AddWithValue("@suc", suc)
            cmd.Parameters.AddWithValue("@gen", gen)
            cmd.Parameters.AddWithValue("@nat", nat)
            cmd.Parameters.AddWithValue("@gru", CDec(grupo))
            cmd.Parameters.AddWithValue("@d", desde)
            cmd.Parameters.AddWithValue("@h", hasta)
            Using dr = cmd.ExecuteReader(System.Data.CommandBehavior.Default)
                Do While dr.Read()
                    ' The clave joins gen, nat, CInt of c4 and c5, and the trimmed c6. For
                    ' example, gen "U", nat "A", c4 = 40, c5 = 3 and c6 = "F12 " give
                    ' "U|A|40|3|F12", the form LeerEncabezadoDinero splits.
                    lista.Add(New MovimientoDinero() With {
                        .Clave = gen & "|" & nat & "|" & CInt(dr.GetDecimal(0)) & "|" & CInt(dr.GetDecimal(1)) & "|" & dr.GetString(2).Trim(),
                        .Fecha = dr.GetDateTime(3),
                        .Tercero = If(dr.IsDBNull(4), "", dr.GetString(4).Trim()),
                        .Importe = If(dr.IsDBNull(5), 0D, dr.GetDecimal(5)),
                        .Cancelado = (If(dr.IsDBNull(6), "", dr.GetString(6).Trim()) = "C")
                    })
                Loop
            End Using
        End Using
        Return lista
    End Function

End Module
