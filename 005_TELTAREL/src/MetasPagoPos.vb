' Manages supplier payment goals: rows of fin_pagos_programados with origin PROVEEDOR, each
' linking payable invoices to dated instalments. Every read path goes through Leer, which loads
' the goal, its invoices and instalments, and derives how much is paid, how much is missing and
' the status of each instalment. Guardar checks a request and then rewrites the goal, its invoice
' links and its instalments in one transaction. Abonar locks the goal and rereads it inside that
' transaction, spreads the amount over the invoices, and books a supplier payment. It then reloads
' the goal to build a message. The session's allowed branches filter the listings and guard the
' writes.
Imports Npgsql
Imports NpgsqlTypes

Public Module MetasPagoPos

    ''' <summary>
    ''' Every query filters or stamps rows with this origin, so only supplier goals are read or
    ''' changed. FrecuenciaParcial is written only when a goal is inserted.
    ''' </summary>
    Public Const OrigenProveedor As String = "PROVEEDOR"
    Public Const FrecuenciaParcial As String = "PARCIAL"

    ''' <summary>
    ''' Builds a WHERE fragment from the session's branch list. It is empty when the session sees
    ''' all branches. With an empty list it becomes " AND 1=0", so the query returns no rows instead
    ''' of building an empty IN (). With branches {3,7} it gives " AND p.sucursal_id IN (3,7)".
    ''' </summary>
    Private Function FiltroSucursales(columna As String) As String
        If Sesion.AccesoTodasSucursales Then Return ""
        If Sesion.SucursalesPermitidas.Count = 0 Then Return " AND 1=0"
        Return " AND " & columna & " IN (" & String.Join(",", Sesion.SucursalesPermitidas) & ")"
    End Function

    ''' <summary>
    ''' sucursalId 0 means any branch, still subject to the session filter. Ids are collected and
    ''' the reader is closed before Leer runs on the same connection, because Npgsql cannot run a
    ''' second command while a reader is open. Without incluirCumplidas, inactive goals are dropped
    ''' in SQL and goals with nothing missing are dropped after Leer.
    ''' </summary>
    Public Function Listar(sucursalId As Integer, incluirCumplidas As Boolean) As List(Of MetaPagoDTO)
        Dim ids As New List(Of Integer)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT p.id FROM fin_pagos_programados p WHERE p.origen=@o AND (@s = 0 OR p.sucursal_id=@s)" &
                                           If(incluirCumplidas, "", " AND p.activo") & FiltroSucursales("p.sucursal_id") & " ORDER BY p.id DESC", cn)
                cmd.Parameters.AddWithValue("@o", OrigenProveedor)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read() : ids.Add(dr.GetInt32(0)) : End While
                End Using
            End Using
            Dim lista As New List(Of MetaPagoDTO)
            For Each id In ids
                ' conPagos False skips the payment-history query, which a listing does not need.
                Dim m = Leer(cn, Nothing, id, Date.Today, False)
                If m IsNot Nothing AndAlso (incluirCumplidas OrElse m.Falta > 0) Then lista.Add(m)
            Next
            ' Sorts by the date of the next pending instalment. Goals with no pending instalment
            ' get Date.MaxValue and end up last.
            Return lista.OrderBy(Function(x) If(x.Proxima Is Nothing, Date.MaxValue, x.Proxima.Fecha)).ToList()
        End Using
    End Function

    ''' <summary>
    ''' The branch comes from the cash session's row through the join, not from the session's
    ''' allowed list. Only active goals marked junta_en_caja that still owe something are returned.
    ''' </summary>
    Public Function ParaCaja(cajaSesionId As Long) As List(Of MetaPagoDTO)
        Dim lista As New List(Of MetaPagoDTO)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim ids As New List(Of Integer)
            Using cmd As New NpgsqlCommand("SELECT p.id FROM fin_pagos_programados p JOIN ven_caja_sesiones s ON s.sucursal_id = p.sucursal_id
                                             WHERE s.id=@s AND p.activo AND p.junta_en_caja AND p.origen=@o", cn)
                cmd.Parameters.AddWithValue("@s", cajaSesionId)
                cmd.Parameters.AddWithValue("@o", OrigenProveedor)
                Using dr = cmd.ExecuteReader() : While dr.Read() : ids.Add(dr.GetInt32(0)) : End While : End Using
            End Using
            For Each id In ids
                Dim m = Leer(cn, Nothing, id, Date.Today, False)
                If m IsNot Nothing AndAlso m.Falta > 0 Then lista.Add(m)
            Next
        End Using
        Return lista.OrderBy(Function(x) If(x.Proxima Is Nothing, Date.MaxValue, x.Proxima.Fecha)).ToList()
    End Function

    ''' <summary>
    ''' Loads the goal with its payment history. The branch permission is checked after loading, so
    ''' a missing goal and a forbidden one give different messages.
    ''' </summary>
    Public Function Obtener(metaId As Integer) As MetaPagoDTO
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim m = Leer(cn, Nothing, metaId, Date.Today, True)
            If m Is Nothing Then Throw New InvalidOperationException("Esa meta de pago no existe.")
            If Not Sesion.AccesoTodasSucursales AndAlso Not Sesion.SucursalesPermitidas.Contains(m.SucursalId) Then
                Throw New InvalidOperationException("Esa sucursal no la tienes asignada.")
            End If
            Return m
        End Using
    End Function

    ''' <summary>
    ''' Runs on the caller's connection and transaction. Each result pairs a goal with its
    ''' instalment dated fecha. Leer gets fecha as "today", so that instalment reads HOY unless it
    ''' is already covered, and covered instalments are still returned. recortar decides whether the
    ''' session's branch filter applies.
    ''' </summary>
    Friend Function ParcialidadesDelDia(cn As NpgsqlConnection, tx As NpgsqlTransaction, fecha As Date,
                                        sucursalId As Integer, recortar As Boolean) As List(Of (Meta As MetaPagoDTO, Parcial As MetaParcialidadDTO))
        Dim ids As New List(Of Integer)
        Using cmd As New NpgsqlCommand("SELECT DISTINCT p.id FROM fin_pagos_programados p JOIN fin_pagos_programados_parcialidades x ON x.programado_id = p.id
                                         WHERE p.activo AND p.origen=@o AND x.fecha=@f AND (@s = 0 OR p.sucursal_id=@s)" & If(recortar, FiltroSucursales("p.sucursal_id"), ""), cn, tx)
            cmd.Parameters.AddWithValue("@o", OrigenProveedor)
            cmd.Parameters.AddWithValue("@f", fecha.Date)
            cmd.Parameters.AddWithValue("@s", sucursalId)
            Using dr = cmd.ExecuteReader() : While dr.Read() : ids.Add(dr.GetInt32(0)) : End While : End Using
        End Using
        Dim lista As New List(Of (MetaPagoDTO, MetaParcialidadDTO))
        For Each id In ids
            Dim m = Leer(cn, tx, id, fecha, False)
            If m Is Nothing Then Continue For
            ' Both sides are plain dates, because Leer truncates instalment dates and fecha is
            ' truncated here.
            Dim dd = m.Parcialidades.FirstOrDefault(Function(x) x.Fecha = fecha.Date)
            If dd IsNot Nothing Then lista.Add((m, dd))
        Next
        Return lista
    End Function

    ''' <summary>
    ''' Returns the ids of invoices linked to any active supplier goal. The set removes duplicates
    ''' when an id comes back more than once.
    ''' </summary>
    Friend Function DocumentosEnMetas(cn As NpgsqlConnection, tx As NpgsqlTransaction) As HashSet(Of Long)
        Dim s As New HashSet(Of Long)
        Using cmd As New NpgsqlCommand("SELECT d.documento_id FROM fin_pagos_programados_documentos d JOIN fin_pagos_programados p ON p.id = d.programado_id WHERE p.activo AND p.origen=@o", cn, tx)
            cmd.Parameters.AddWithValue("@o", OrigenProveedor)
            Using dr = cmd.ExecuteReader() : While dr.Read() : s.Add(dr.GetInt64(0)) : End While : End Using
        End Using
        Return s
    End Function

    ''' <summary>
    ''' Returns Nothing when no row has this id with the supplier origin. Because of the inner join
    ''' on sis_sucursales, a goal whose branch row is missing also returns Nothing. Three queries
    ''' run one after another on the connection, and each reader closes before the next starts.
    ''' </summary>
    Private Function Leer(cn As NpgsqlConnection, tx As NpgsqlTransaction, metaId As Integer, hoy As Date, conPagos As Boolean) As MetaPagoDTO
        Dim meta As MetaPagoDTO = Nothing
        ' The goal's creation timestamp, later used as the lower bound of its payment history.
        Dim creada As Date
        Using cmd As New NpgsqlCommand("SELECT p.id, p.sucursal_id, COALESCE(s.nombre,''), COALESCE(p.proveedor_id,0), COALESCE(pr.nombre,''), p.concepto, p.junta_en_caja, p.activo, p.created_at
                                          FROM fin_pagos_programados p JOIN sis_sucursales s ON s.id = p.sucursal_id
                                          LEFT JOIN cat_proveedores pr ON pr.id = p.proveedor_id
                                         WHERE p.id=@id AND p.origen=@o", cn, tx)
            cmd.Parameters.AddWithValue("@id", metaId)
            cmd.Parameters.AddWithValue("@o", OrigenProveedor)
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then Return Nothing
                meta = New MetaPagoDTO With {.Id = dr.GetInt32(0), .SucursalId = dr.GetInt32(1), .Sucursal = dr.GetString(2),
                    .ProveedorId = dr.GetInt32(3), .Proveedor = dr.GetString(4), .Concepto = dr.GetString(5),
                    .JuntaEnCaja = dr.GetBoolean(6), .Activo = dr.GetBoolean(7)}
                creada = dr.GetDateTime(8)
            End Using
        End Using
        ' Invoices are ordered by due date, falling back to the issue date, then by id. Abonar
        ' pays them in this order. A cancelled invoice reads a balance of 0.
        Using cmd As New NpgsqlCommand("SELECT d.id, COALESCE(d.serie,'') || COALESCE(d.folio::text,''), d.fecha, d.fecha_vencimiento, d.total, x.saldo_al_ligar,
                                               CASE WHEN d.estatus = 'CANCELADO' THEN 0 ELSE d.saldo END
                                          FROM fin_pagos_programados_documentos x JOIN ven_documentos d ON d.id = x.documento_id
                                         WHERE x.programado_id=@id ORDER BY COALESCE(d.fecha_vencimiento, d.fecha::date), d.id", cn, tx)
            cmd.Parameters.AddWithValue("@id", metaId)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    meta.Documentos.Add(New MetaDocumentoDTO With {.DocumentoId = dr.GetInt64(0), .Folio = dr.GetString(1), .Fecha = dr.GetDateTime(2),
                        .Vence = If(dr.IsDBNull(3), CType(Nothing, Date?), dr.GetDateTime(3)), .Total = dr.GetDecimal(4),
                        .SaldoAlLigar = dr.GetDecimal(5), .Saldo = Math.Round(dr.GetDecimal(6), 2)})
                End While
            End Using
        End Using
        Using cmd As New NpgsqlCommand("SELECT fecha, monto FROM fin_pagos_programados_parcialidades WHERE programado_id=@id ORDER BY fecha", cn, tx)
            cmd.Parameters.AddWithValue("@id", metaId)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    ' Truncated to a date so the equality checks against hoy.Date and fecha.Date
                    ' match.
                    meta.Parcialidades.Add(New MetaParcialidadDTO With {.Fecha = dr.GetDateTime(0).Date, .Monto = dr.GetDecimal(1)})
                End While
            End Using
        End Using
        ' The target is the sum of instalment amounts. SaldoFacturas is what the linked invoices
        ' owe now.
        meta.Objetivo = meta.Parcialidades.Sum(Function(x) x.Monto)
        meta.SaldoFacturas = meta.Documentos.Sum(Function(x) x.Saldo)
        ' Per invoice, paid is how far the balance fell since it was linked, never negative. A
        ' cancelled invoice reads a balance of 0, so its whole linked balance counts as paid. For
        ' example, linked at 800 and now 300 gives 500.
        Dim pagado = meta.Documentos.Sum(Function(x) Math.Max(0D, x.SaldoAlLigar - x.Saldo))
        ' Paid is capped at the target, so paying an invoice beyond the goal does not overshoot
        ' it.
        meta.Pagado = Math.Min(meta.Objetivo, Math.Round(pagado, 2))
        ' Missing is what remains of the target, capped by what the invoices still owe. Example:
        ' target 1000, paid 300, invoices owe 500, so missing is min(700,500) = 500.
        meta.Falta = Math.Max(0D, Math.Min(meta.Objetivo - meta.Pagado, meta.SaldoFacturas))
        Dim lleva = meta.Pagado
        ' First pass: the paid amount covers instalments from the earliest date onward. With
        ' instalments of 400 then 600 and 300 paid, the first gets 300 applied and the second 0.
        For Each p In meta.Parcialidades
            p.Aplicado = Math.Min(p.Monto, lleva)
            lleva -= p.Aplicado
        Next
        ' This is the part of the target the invoices can no longer absorb: 1000 − 300 − 500 = 200
        ' in the example. The reverse pass marks it as applied starting from the last instalment.
        ' Here the 600 instalment gets 200, leaving 100 and 400 missing, which adds up to Falta =
        ' 500.
        Dim faltaFac = meta.Objetivo - meta.Pagado - meta.Falta
        For Each p In meta.Parcialidades.AsEnumerable().Reverse()
            If faltaFac <= 0 Then Exit For
            Dim px = Math.Min(p.Monto - p.Aplicado, faltaFac)
            p.Aplicado += px : faltaFac -= px
        Next
        For Each p In meta.Parcialidades
            p.Falta = Math.Max(0D, p.Monto - p.Aplicado)
            ' A covered instalment wins over any date comparison. Otherwise the state is VENCIDA
            ' before today, HOY on today and PROXIMA after.
            p.Estado = If(p.Falta <= 0, "CUBIERTA", If(p.Fecha < hoy.Date, "VENCIDA", If(p.Fecha = hoy.Date, "HOY", "PROXIMA")))
        Next
        ' Instalments are read in date order, so this is the earliest one still missing money.
        meta.Proxima = meta.Parcialidades.FirstOrDefault(Function(x) x.Falta > 0)
        ' Skipped when there are no invoices, since ANY over an empty array would match nothing.
        If conPagos AndAlso meta.Documentos.Count > 0 Then
            ' One row per non-cancelled payment document and application date, summing what it
            ' applied to this goal's invoices. SalioDe is "Caja " plus the register code when the
            ' payment has a cash session. Otherwise it is the first treasury movement's repository
            ' name, or empty.
            Using cmd As New NpgsqlCommand("SELECT pg.id, COALESCE(pg.serie,'') || COALESCE(pg.folio::text,''), a.fecha, SUM(a.importe_aplicado),
                                                   COALESCE((SELECT 'Caja ' || c.codigo FROM ven_caja_sesiones cs JOIN cat_cajas c ON c.id = cs.caja_id WHERE cs.id = pg.caja_sesion_id),
                                                            (SELECT r.nombre FROM tes_movimientos_tesoreria t JOIN tes_repositorios_financieros r ON r.id = t.repositorio_id
                                                              WHERE t.documento_id = pg.id ORDER BY t.id LIMIT 1), ''),
                                                   COALESCE(u.nombre,'')
                                              FROM cxp_documentos_aplicaciones a JOIN ven_documentos pg ON pg.id = a.documento_pago_id
                                              LEFT JOIN sis_usuarios u ON u.id = pg.usuario_id
                                             WHERE a.documento_cargo_id = ANY(@docs) AND pg.estatus <> 'CANCELADO' AND a.fecha >= @c
                                             GROUP BY pg.id, pg.serie, pg.folio, a.fecha, pg.caja_sesion_id, u.nombre
                                             ORDER BY a.fecha DESC", cn, tx)
                cmd.Parameters.AddWithValue("@docs", meta.Documentos.Select(Function(x) x.DocumentoId).ToArray())
                ' Applications dated before the goal was created are left out, so earlier payments
                ' to the same invoices do not show.
                cmd.Parameters.AddWithValue("@c", creada)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        meta.Pagos.Add(New MetaPagoHechoDTO With {.DocumentoId = dr.GetInt64(0), .Folio = dr.GetString(1), .Fecha = dr.GetDateTime(2),
                            .Importe = Math.Round(dr.GetDecimal(3), 2), .SalioDe = dr.GetString(4), .Usuario = dr.GetString(5)})
                    End While
                End Using
            End Using
        End If
        Return meta
    End Function

    ''' <summary>
    ''' Creates a goal when req.Id is 0 or less and updates it otherwise, returning its id.
    ''' Request-only checks run before any connection opens. Invoice ids are kept only if positive
    ''' and are deduplicated. Instalments drop null entries, must be positive and must fall on
    ''' distinct calendar days.
    ''' </summary>
    Public Function Guardar(req As GuardarMetaPagoRequestDTO) As Integer
        If req Is Nothing Then Throw New InvalidOperationException("Falta la meta de pago.")
        If req.SucursalId <= 0 Then Throw New InvalidOperationException("Elige la sucursal que paga.")
        If req.ProveedorId <= 0 Then Throw New InvalidOperationException("Elige el proveedor.")
        Dim docsIn = If(req.Documentos, New List(Of Long)()).Where(Function(d) d > 0).Distinct().ToList()
        If docsIn.Count = 0 Then Throw New InvalidOperationException("Elige al menos una factura por pagar.")
        Dim dias = If(req.Parcialidades, New List(Of MetaParcialidadDTO)()).Where(Function(p) p IsNot Nothing).ToList()
        If dias.Count = 0 Then Throw New InvalidOperationException("Pon al menos un dia de pago con su monto.")
        If dias.Any(Function(p) p.Monto <= 0) Then Throw New InvalidOperationException("Cada dia de pago lleva un monto mayor a cero.")
        If dias.Select(Function(p) p.Fecha.Date).Distinct().Count <> dias.Count Then
            Throw New InvalidOperationException("Hay dos parcialidades el mismo dia: juntalas en una.")
        End If
        If Not Sesion.AccesoTodasSucursales AndAlso Not Sesion.SucursalesPermitidas.Contains(req.SucursalId) Then
            Throw New InvalidOperationException("Esa sucursal no la tienes asignada.")
        End If
        ' Amounts are rounded before summing, the same way they are rounded when inserted, so the
        ' stored target equals the sum of the stored instalments.
        Dim objetivo = dias.Sum(Function(p) Math.Round(p.Monto, 2))
        Dim metaId As Integer
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                ' Locks the existing goal row for the whole transaction. The stored branch must
                ' also be allowed, on top of req.SucursalId, so moving a goal needs both branches.
                If req.Id > 0 Then
                    Using cmd As New NpgsqlCommand("SELECT origen FROM fin_pagos_programados WHERE id=@id FOR UPDATE", cn, tx)
                        cmd.Parameters.AddWithValue("@id", req.Id)
                        Dim o = cmd.ExecuteScalar()
                        If o Is Nothing OrElse Convert.ToString(o) <> OrigenProveedor Then Throw New InvalidOperationException("Esa meta de pago no existe.")
                        ' Reuses the command and its @id parameter with a different query.
                        cmd.CommandText = "SELECT sucursal_id FROM fin_pagos_programados WHERE id=@id"
                        If Not Sesion.AccesoTodasSucursales AndAlso Not Sesion.SucursalesPermitidas.Contains(Convert.ToInt32(cmd.ExecuteScalar())) Then
                            Throw New InvalidOperationException("Esa sucursal no la tienes asignada.")
                        End If
                    End Using
                End If
                ' Existing links with the balance each had when linked. Those links are kept as
                ' they are, so the baseline for "paid" survives edits.
                Dim ligadasAntes As New Dictionary(Of Long, Decimal)
                If req.Id > 0 Then
                    Using cmd As New NpgsqlCommand("SELECT documento_id, saldo_al_ligar FROM fin_pagos_programados_documentos WHERE programado_id=@id", cn, tx)
                        cmd.Parameters.AddWithValue("@id", req.Id)
                        Using dr = cmd.ExecuteReader()
                            While dr.Read() : ligadasAntes(dr.GetInt64(0)) = dr.GetDecimal(1) : End While
                        End Using
                    End Using
                End If
                Dim valida As New Dictionary(Of Long, Decimal)
                ' Locks the chosen invoices until commit. The subquery names another active goal
                ' that already holds the invoice. For a new goal @meta is 0. Each invoice must
                ' belong to the supplier and be a payable charge. Newly added invoices must also
                ' be ABIERTO with a positive balance. Already-linked ones skip that check, so a
                ' goal whose invoice was paid can still be edited.
                Using cmd As New NpgsqlCommand("SELECT d.id, COALESCE(d.proveedor_id,0), d.estatus, d.saldo, (td.afecta_cxc_cxp AND td.naturaleza='CARGO'), COALESCE(d.serie,'') || COALESCE(d.folio::text,''),
                                                       (SELECT p.concepto FROM fin_pagos_programados_documentos x JOIN fin_pagos_programados p ON p.id = x.programado_id
                                                         WHERE x.documento_id = d.id AND p.activo AND p.id <> @meta LIMIT 1)
                                                  FROM ven_documentos d JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id WHERE d.id = ANY(@docs) FOR UPDATE OF d", cn, tx)
                    cmd.Parameters.AddWithValue("@docs", docsIn.ToArray())
                    cmd.Parameters.AddWithValue("@meta", req.Id)
                    Using dr = cmd.ExecuteReader()
                        While dr.Read()
                            Dim folio As String = dr.GetString(5)
                            If dr.GetInt32(1) <> req.ProveedorId Then Throw New InvalidOperationException("La factura " & folio & " es de otro proveedor.")
                            If Not dr.GetBoolean(4) Then Throw New InvalidOperationException("El documento " & folio & " no es una cuenta por pagar.")
                            If Not dr.IsDBNull(6) Then Throw New InvalidOperationException("La factura " & folio & " ya esta en la meta '" & dr.GetString(6) & "'.")
                            If Not ligadasAntes.ContainsKey(dr.GetInt64(0)) AndAlso
                               (dr.GetString(2) <> "ABIERTO" OrElse dr.GetDecimal(3) <= 0) Then
                                Throw New InvalidOperationException("La factura " & folio & " ya no tiene saldo por pagar.")
                            End If
                            ' Current balance per invoice, taken as 0 when cancelled. It is also
                            ' the saldo_al_ligar stored for new links.
                            valida(dr.GetInt64(0)) = Math.Round(If(dr.GetString(2) = "CANCELADO", 0D, dr.GetDecimal(3)), 2)
                        End While
                    End Using
                End Using
                ' docsIn is distinct, so a shorter dictionary means some ids matched no document.
                If valida.Count <> docsIn.Count Then Throw New InvalidOperationException("Alguna de las facturas elegidas ya no existe.")
                ' Adds back what already-linked invoices have been paid since linking, so the
                ' target is compared with what the invoices owed when linked. Example: one invoice
                ' linked at 1000 now owes 400, plus a new one owing 500. That gives 900 + 600 =
                ' 1500, and 0.005 absorbs rounding.
                Dim pagadoAntes = ligadasAntes.Where(Function(kv) valida.ContainsKey(kv.Key)).Sum(Function(kv) Math.Max(0D, kv.Value - valida(kv.Key)))
                Dim saldosAhora = valida.Values.Sum() + pagadoAntes
                If objetivo > saldosAhora + 0.005D Then
                    Throw New InvalidOperationException("Los dias de pago suman " & FormatoPos.MonedaConSigno(objetivo) &
                        " y las facturas deben " & FormatoPos.MonedaConSigno(saldosAhora) & ": sobran " &
                        FormatoPos.MonedaConSigno(objetivo - saldosAhora) & ".")
                End If
                ' A blank concept defaults to "Pago a" plus the supplier's name.
                Dim concepto = (If(req.Concepto, "")).Trim()
                If concepto = "" Then
                    Using cmd As New NpgsqlCommand("SELECT nombre FROM cat_proveedores WHERE id=@p", cn, tx)
                        cmd.Parameters.AddWithValue("@p", req.ProveedorId)
                        concepto = "Pago a " & Convert.ToString(cmd.ExecuteScalar())
                    End Using
                End If
                ' fecha_unica stores the earliest instalment date.
                Dim fechaUnica = dias.Min(Function(p) p.Fecha.Date)
                Dim sql = If(req.Id > 0,
                    "UPDATE fin_pagos_programados SET sucursal_id=@s, concepto=@c, proveedor_id=@pr, monto_aproximado=@m, fecha_unica=@fu, junta_en_caja=@j, activo=@a, usuario_id=@u, updated_at=now() WHERE id=@id RETURNING id",
                    "INSERT INTO fin_pagos_programados (sucursal_id, concepto, origen, proveedor_id, monto_aproximado, frecuencia, fecha_unica, junta_en_caja, activo, usuario_id)
                     VALUES (@s,@c,@o,@pr,@m,@f,@fu,@j,@a,@u) RETURNING id")
                Using cmd As New NpgsqlCommand(sql, cn, tx)
                    cmd.Parameters.AddWithValue("@id", req.Id)
                    cmd.Parameters.AddWithValue("@s", req.SucursalId)
                    ' The concept is cut to 120 characters.
                    cmd.Parameters.AddWithValue("@c", Left(concepto, 120))
                    cmd.Parameters.AddWithValue("@o", OrigenProveedor)
                    cmd.Parameters.AddWithValue("@pr", req.ProveedorId)
                    cmd.Parameters.AddWithValue("@m", objetivo)
                    cmd.Parameters.AddWithValue("@f", FrecuenciaParcial)
                    cmd.Parameters.Add(New NpgsqlParameter("@fu", NpgsqlDbType.Date) With {.Value = fechaUnica})
                    cmd.Parameters.AddWithValue("@j", req.JuntaEnCaja)
                    cmd.Parameters.AddWithValue("@a", req.Activo)
                    cmd.Parameters.AddWithValue("@u", req.UsuarioId)
                    metaId = Convert.ToInt32(cmd.ExecuteScalar())
                End Using
                ' Drops links to invoices no longer chosen and all instalments. Kept links stay
                ' untouched, so the loop below inserts only new links and then rewrites every
                ' instalment.
                Using cmd As New NpgsqlCommand("DELETE FROM fin_pagos_programados_documentos WHERE programado_id=@id AND NOT (documento_id = ANY(@docs));
                                                DELETE FROM fin_pagos_programados_parcialidades WHERE programado_id=@id;", cn, tx)
                    cmd.Parameters.AddWithValue("@id", metaId)
                    cmd.Parameters.AddWithValue("@docs", docsIn.ToArray())
                    cmd.ExecuteNonQuery()
                End Using
                For Each docId In docsIn
                    If ligadasAntes.ContainsKey(docId) Then Continue For
                    Using cmd As New NpgsqlCommand("INSERT INTO fin_pagos_programados_documentos (programado_id, documento_id, saldo_al_ligar) VALUES (@id,@d,@s)", cn, tx)
                        cmd.Parameters.AddWithValue("@id", metaId)
                        cmd.Parameters.AddWithValue("@d", docId)
                        cmd.Parameters.AddWithValue("@s", valida(docId))
                        cmd.ExecuteNonQuery()
                    End Using
                Next
                For Each d In dias
                    Using cmd As New NpgsqlCommand("INSERT INTO fin_pagos_programados_parcialidades (programado_id, fecha, monto) VALUES (@id,@f,@m)", cn, tx)
                        cmd.Parameters.AddWithValue("@id", metaId)
                        cmd.Parameters.Add(New NpgsqlParameter("@f", NpgsqlDbType.Date) With {.Value = d.Fecha.Date})
                        cmd.Parameters.AddWithValue("@m", Math.Round(d.Monto, 2))
                        cmd.ExecuteNonQuery()
                    End Using
                Next
                ' If anything fails before this line, the transaction is disposed without commit
                ' and nothing is saved.
                tx.Commit()
            End Using
        End Using
        ' The log entry is written after commit and outside the transaction, so it cannot undo the
        ' save.
        Bitacora.RegistrarBitacora(If(req.Id > 0, "ACTUALIZAR", "ALTA"), "fin_pagos_programados", metaId,
            "Meta de pago proveedor " & req.ProveedorId & ": " & docsIn.Count & " factura(s), " & dias.Count & " dia(s), objetivo " & FormatoPos.MonedaConSigno(objetivo) &
            If(req.Activo, "", " (desactivada)") & " (usuario " & req.UsuarioId & ")")
        Return metaId
    End Function

    ''' <summary>
    ''' The money comes from a cash session or a repository. When both are given, the cash session
    ''' wins.
    ''' </summary>
    Public Function Abonar(req As AbonarMetaPagoRequestDTO) As AbonoMetaPagoResultadoDTO
        If req Is Nothing OrElse req.MetaId <= 0 Then Throw New InvalidOperationException("Falta la meta de pago.")
        Dim imp = Math.Round(req.Importe, 2)
        If imp <= 0 Then Throw New InvalidOperationException("Captura cuanto se abona.")
        If req.CajaSesionId.GetValueOrDefault() <= 0 AndAlso req.RepositorioId.GetValueOrDefault() <= 0 Then
            Throw New InvalidOperationException("Elige de donde sale el dinero.")
        End If
        Dim m As MetaPagoDTO
        Dim documentoId As Long
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                ' The row lock makes concurrent payments to the same goal wait for each other, so
                ' Leer below sees balances no other payment can change before commit. The goal
                ' must also be active.
                Using cmd As New NpgsqlCommand("SELECT activo FROM fin_pagos_programados WHERE id=@id AND origen=@o FOR UPDATE", cn, tx)
                    cmd.Parameters.AddWithValue("@id", req.MetaId)
                    cmd.Parameters.AddWithValue("@o", OrigenProveedor)
                    Dim o = cmd.ExecuteScalar()
                    If o Is Nothing Then Throw New InvalidOperationException("Esa meta de pago no existe.")
                    If Not Convert.ToBoolean(o) Then Throw New InvalidOperationException("Esa meta de pago esta desactivada.")
                End Using
                m = Leer(cn, tx, req.MetaId, Date.Today, False)
                ' The branch permission is checked only for repository payments. A cash payment
                ' instead requires the session to belong to the goal's branch and the turn to
                ' belong to the user.
                If req.CajaSesionId.GetValueOrDefault() <= 0 AndAlso Not Sesion.AccesoTodasSucursales AndAlso Not Sesion.SucursalesPermitidas.Contains(m.SucursalId) Then
                    Throw New InvalidOperationException("Esa sucursal no la tienes asignada.")
                End If
                If req.CajaSesionId.GetValueOrDefault() > 0 Then
                    Using cmd As New NpgsqlCommand("SELECT sucursal_id FROM ven_caja_sesiones WHERE id=@s", cn, tx)
                        cmd.Parameters.AddWithValue("@s", req.CajaSesionId.Value)
                        Dim o = cmd.ExecuteScalar()
                        If o Is Nothing OrElse Convert.ToInt32(o) <> m.SucursalId Then
                            Throw New InvalidOperationException("Esta meta la paga la sucursal " & m.Sucursal & ": se abona desde una caja de esa sucursal.")
                        End If
                    End Using
                    If Not MotorDocumentosPos.TurnoEsDe(cn, tx, req.CajaSesionId.Value, req.UsuarioId) Then
                        Throw New InvalidOperationException("Ese turno de caja no es tuyo: se abona desde tu propio turno.")
                    End If
                End If
                If m.Falta <= 0 Then Throw New InvalidOperationException("La meta '" & m.Concepto & "' ya esta cubierta.")
                ' The amount may not exceed what the goal is missing.
                If imp > m.Falta Then Throw New InvalidOperationException("El abono (" & FormatoPos.MonedaConSigno(imp) &
                    ") es mayor a lo que falta de la meta (" & FormatoPos.MonedaConSigno(m.Falta) & ").")
                ' Spreads the amount over invoices that still owe, in Leer's due-date order.
                ' Example: 700 against balances 400 and 500 gives 400 to the first and 300 to the
                ' second.
                Dim aAplicar As New List(Of Tuple(Of Long, Decimal))
                Dim lleva = imp
                For Each d In m.Documentos.Where(Function(x) x.Saldo > 0)
                    If lleva <= 0 Then Exit For
                    Dim v = Math.Min(lleva, d.Saldo)
                    aAplicar.Add(Tuple.Create(d.DocumentoId, v))
                    lleva -= v
                Next
                If lleva > 0 Then Throw New InvalidOperationException("Las facturas de la meta ya no deben tanto: falta pagar " & FormatoPos.MonedaConSigno(imp - lleva) & ".")
                ' Passes the repository only for non-cash payments and the cash session only for
                ' cash ones.
                documentoId = CxPPos.RegistrarPagoProveedorEnTransaccion(cn, tx, m.ProveedorId, m.SucursalId,
                    If(req.CajaSesionId.GetValueOrDefault() > 0, Nothing, req.RepositorioId), req.UsuarioId, aAplicar,
                    "Meta: " & m.Concepto, Nothing,
                    If(req.CajaSesionId.GetValueOrDefault() > 0, req.CajaSesionId, Nothing),
                    Nothing, False, Nothing, False, False)
                tx.Commit()
            End Using
        End Using
        ' Logs after commit, then reloads the goal on a fresh connection with history. It finds
        ' this payment by its document id to say where the money came from, what is still missing
        ' and which instalment is next.
        Bitacora.RegistrarBitacora("PAGO_PROVEEDOR", "documentos", documentoId, "Abono a la meta " & req.MetaId & " (" & m.Concepto & ") " & FormatoPos.MonedaConSigno(imp))
        Dim m2 As MetaPagoDTO
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            m2 = Leer(cn, Nothing, req.MetaId, Date.Today, True)
        End Using
        Dim hecho = m2.Pagos.FirstOrDefault(Function(x) x.DocumentoId = documentoId)
        Dim msg = "Abono de " & FormatoPos.MonedaConSigno(imp) & " a " & m2.Concepto &
            If(hecho IsNot Nothing AndAlso hecho.SalioDe <> "", Environment.NewLine & "Salio de " & hecho.SalioDe & ".", "") &
            Environment.NewLine & If(m2.Falta <= 0, "La meta quedo cubierta.",
            "Falta " & FormatoPos.MonedaConSigno(m2.Falta) & If(m2.Proxima IsNot Nothing,
                " (proximo dia: " & FormatoPos.Fecha(m2.Proxima.Fecha) & ", " & FormatoPos.MonedaConSigno(m2.Proxima.Falta) & ")", "") & ".")
        Return New AbonoMetaPagoResultadoDTO With {.DocumentoPagoId = documentoId, .Mensaje = msg, .Meta = m2}
    End Function

End Module
