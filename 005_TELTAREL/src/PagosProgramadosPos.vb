Imports Npgsql

''' <summary>
''' Metas del dia (Tesoreria): gastos que se repiten (nomina, servicios, rentas, proveedores) como
''' pagos programados. Cada uno tiene sucursal, monto aproximado y frecuencia; "junta en caja"
''' indica que el efectivo se debe tener listo en la sucursal.
''' Las filas a proveedor no se capturan aqui: salen del calendario (aparecen solas con su saldo y
''' vencimiento). El tablero de Del dia combina las dos fuentes y avisa en caja.
''' </summary>
Public Module PagosProgramadosPos

    Public Const PermisoConfigurar As String = "tesPagosProgramados"
    Public Const PermisoDelDia As String = "tesPagosDelDia"

    ''' <summary>
    ''' These values must match the cases in TocaEl. Any other frequency never falls on a date.
    ''' </summary>
    Private ReadOnly Frecuencias As String() = {"DIARIO", "SEMANAL", "MENSUAL", "UNA_VEZ"}

    ''' <summary>Filtro de recorte por sucursal contra una columna.</summary>
    Private Function FiltroSucursales(columna As String) As String
        ' An empty result means no restriction.
        If Sesion.AccesoTodasSucursales Then Return ""
        ' With no branches assigned, the query returns nothing. An empty "IN ()" would not be
        ' valid SQL in PostgreSQL.
        If Sesion.SucursalesPermitidas.Count = 0 Then Return " AND 1=0"
        Return " AND " & columna & " IN (" & String.Join(",", Sesion.SucursalesPermitidas) & ")"
    End Function

    ' ===== Catalogo (pantalla de configuracion) =====

    Public Function Catalogo(sucursalId As Integer) As List(Of PagoProgramadoDTO)
        Dim res As New List(Of PagoProgramadoDTO)()
        Using cn = ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT p.id, p.sucursal_id, COALESCE(s.nombre,''), p.concepto, p.origen, p.monto_aproximado, p.frecuencia, p.dia_semana, p.dia_mes,
                                                   p.fecha_unica, p.concepto_gasto_id, COALESCE(g.nombre,''), p.junta_en_caja, p.activo
                                              FROM fin_pagos_programados p
                                              JOIN sis_sucursales s ON s.id = p.sucursal_id
                                              LEFT JOIN cat_conceptos_gasto g ON g.id = p.concepto_gasto_id
                                             WHERE (@s = 0 OR p.sucursal_id = @s) AND p.origen <> 'PROVEEDOR'" & FiltroSucursales("p.sucursal_id") & "
                                             ORDER BY p.activo DESC, s.nombre, p.concepto", cn)
                ' With 0, every branch allowed by the session's filter is listed.
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        res.Add(New PagoProgramadoDTO With {
                            .Id = rd.GetInt32(0), .SucursalId = rd.GetInt32(1), .Sucursal = rd.GetString(2),
                            .Concepto = rd.GetString(3), .Origen = rd.GetString(4), .MontoAproximado = rd.GetDecimal(5),
                            .Frecuencia = rd.GetString(6),
                            .DiaSemana = If(rd.IsDBNull(7), CType(Nothing, Integer?), CType(rd.GetInt32(7), Integer?)),
                            .DiaMes = If(rd.IsDBNull(8), CType(Nothing, Integer?), CType(rd.GetInt32(8), Integer?)),
                            .FechaUnica = If(rd.IsDBNull(9), CType(Nothing, Date?), CType(rd.GetDateTime(9), Date?)),
                            .ConceptoGastoId = If(rd.IsDBNull(10), CType(Nothing, Integer?), CType(rd.GetInt32(10), Integer?)),
                            .ConceptoGasto = rd.GetString(11), .JuntaEnCaja = rd.GetBoolean(12), .Activo = rd.GetBoolean(13)})
                    End While
                End Using
            End Using
        End Using
        Return res
    End Function

    ''' <summary>Alta o edicion de un pago programado. Valida lo que el captor no debe equivocarse.</summary>
    Public Function Guardar(p As PagoProgramadoDTO) As Integer
        If p Is Nothing Then Throw New InvalidOperationException("Falta el pago programado.")
        ' Spaces are trimmed, so a concept made only of spaces counts as empty.
        Dim concepto As String = If(p.Concepto, "").Trim()
        If concepto = "" Then Throw New InvalidOperationException("Escribe el concepto del pago (por ejemplo, Nomina).")
        If p.SucursalId <= 0 Then Throw New InvalidOperationException("Elige la sucursal del pago.")
        If p.MontoAproximado <= 0 Then Throw New InvalidOperationException("Captura el monto aproximado.")
        Dim frec As String = If(p.Frecuencia, "").Trim().ToUpperInvariant()
        If Not Frecuencias.Contains(frec) Then _
            Throw New InvalidOperationException("La frecuencia debe ser DIARIO, SEMANAL, MENSUAL o UNA_VEZ.")
        If frec = "SEMANAL" AndAlso Not (p.DiaSemana.HasValue AndAlso p.DiaSemana.Value >= 1 AndAlso p.DiaSemana.Value <= 7) _
            Then Throw New InvalidOperationException("Elige el dia de la semana.")
        If frec = "MENSUAL" AndAlso Not (p.DiaMes.HasValue AndAlso p.DiaMes.Value >= 1 AndAlso p.DiaMes.Value <= 31) _
            Then Throw New InvalidOperationException("Elige el dia del mes (1 a 31).")
        If frec = "UNA_VEZ" AndAlso Not p.FechaUnica.HasValue Then Throw New InvalidOperationException("Elige la fecha del pago.")
        ' Any origin other than NOMINA is stored as PROGRAMADO. PROVEEDOR is refused below,
        ' based on the value as it arrived.
        Dim origen As String = If(String.Equals(p.Origen, "NOMINA", StringComparison.OrdinalIgnoreCase), "NOMINA", "PROGRAMADO")
        If String.Equals(p.Origen, "PROVEEDOR", StringComparison.OrdinalIgnoreCase) Then _
            Throw New InvalidOperationException("Una meta de pago a proveedor se edita en Tesoreria > Metas de pago.")
        If Not Sesion.AccesoTodasSucursales AndAlso Not Sesion.SucursalesPermitidas.Contains(p.SucursalId) Then _
            Throw New InvalidOperationException("Esa sucursal no la tienes asignada.")
        Using cn = ObtenerConexion()
            cn.Open()
            ' El origen PROVEEDOR es de la fuente (el calendario); no se captura aqui directo.
            Dim sqlG As String
            ' The WHERE clause keeps supplier rows from being overwritten. For those, or for
            ' an id that does not exist, RETURNING yields no row and ExecuteScalar returns
            ' Nothing.
            If p.Id > 0 Then
                sqlG = "UPDATE fin_pagos_programados SET sucursal_id=@s, concepto=@c, origen=@o, monto_aproximado=@m, frecuencia=@f, dia_semana=@ds, dia_mes=@dm,
                        fecha_unica=@fu, concepto_gasto_id=@g, junta_en_caja=@j, activo=@a, usuario_id=@u, updated_at=now() WHERE id=@id AND origen <> 'PROVEEDOR'" & FiltroSucursales("sucursal_id") & " RETURNING id"
            Else
                sqlG = "INSERT INTO fin_pagos_programados (sucursal_id, concepto, origen, monto_aproximado, frecuencia, dia_semana, dia_mes, fecha_unica, concepto_gasto_id,
                        junta_en_caja, activo, usuario_id) VALUES (@s,@c,@o,@m,@f,@ds,@dm,@fu,@g,@j,@a,@u) RETURNING id"
            End If
            Using cmd As New NpgsqlCommand(sqlG, cn)
                ' @id is bound for the insert too, where the statement does not use it.
                cmd.Parameters.AddWithValue("@id", p.Id)
                cmd.Parameters.AddWithValue("@s", p.SucursalId)
                cmd.Parameters.AddWithValue("@c", concepto)
                cmd.Parameters.AddWithValue("@o", origen)
                ' The amount is stored with two decimals.
                cmd.Parameters.AddWithValue("@m", Math.Round(p.MontoAproximado, 2))
                cmd.Parameters.AddWithValue("@f", frec)
                ' Each day field is stored only for its own frequency and set to null
                ' otherwise. Changing the frequency therefore clears stale values. The .Value
                ' reads are guarded by the validations above.
                cmd.Parameters.Add(New NpgsqlParameter("@ds", NpgsqlTypes.NpgsqlDbType.Integer) With {
                    .Value = If(frec = "SEMANAL", CType(p.DiaSemana.Value, Object), DBNull.Value)})
                cmd.Parameters.Add(New NpgsqlParameter("@dm", NpgsqlTypes.NpgsqlDbType.Integer) With {
                    .Value = If(frec = "MENSUAL", CType(p.DiaMes.Value, Object), DBNull.Value)})
                cmd.Parameters.Add(New NpgsqlParameter("@fu", NpgsqlTypes.NpgsqlDbType.Date) With {
                    .Value = If(frec = "UNA_VEZ", CType(p.FechaUnica.Value.Date, Object), DBNull.Value)})
                cmd.Parameters.Add(New NpgsqlParameter("@g", NpgsqlTypes.NpgsqlDbType.Integer) With {
                    .Value = If(p.ConceptoGastoId.GetValueOrDefault() > 0, CType(p.ConceptoGastoId.Value, Object), DBNull.Value)})
                cmd.Parameters.AddWithValue("@j", p.JuntaEnCaja)
                cmd.Parameters.AddWithValue("@a", p.Activo)
                cmd.Parameters.AddWithValue("@u", p.UsuarioId)
                Dim res = cmd.ExecuteScalar()
                If res Is Nothing Then Throw New InvalidOperationException("Ese pago programado no existe.")
                Dim id As Integer = Convert.ToInt32(res)
                Bitacora.RegistrarBitacora(If(p.Id > 0, "ACTUALIZAR", "ALTA"), "fin_pagos_programados", id,
                    $"{concepto} {frec} ${p.MontoAproximado:N2} sucursal {p.SucursalId} junta en caja {If(p.JuntaEnCaja, "SI", "NO")} activo {If(p.Activo, "SI", "NO")} (usuario {p.UsuarioId})")
                Return id
            End Using
        End Using
    End Function

    ' ===== Tablero de Del dia: programados + parcialidades de proveedores =====

    ''' <summary>Si una meta aplica en esa fecha, segun su frecuencia.</summary>
    Private Function TocaEl(frec As String, diaSemana As Integer?, diaMes As Integer?, fechaUnica As Date?, fecha As Date) As Boolean
        Select Case frec
            Case "DIARIO" : Return True
            ' DayOfWeek puts Sunday at 0, so Sunday becomes 7. This gives 1 = Monday through 7
            ' = Sunday, the same 1..7 range that Guardar accepts for dia_semana.
            Case "SEMANAL" : Return diaSemana.HasValue AndAlso diaSemana.Value = If(fecha.DayOfWeek = DayOfWeek.Sunday, 7, CInt(fecha.DayOfWeek))
            Case "MENSUAL"
                If Not diaMes.HasValue Then Return False
                ' A day past the end of the month falls on the month's last day. For example,
                ' dia_mes 31 in February 2023 matches the 28th, and in February 2024 it
                ' matches the 29th. The payment is never skipped.
                Return fecha.Day = Math.Min(diaMes.Value, Date.DaysInMonth(fecha.Year, fecha.Month))
            Case "UNA_VEZ" : Return fechaUnica.HasValue AndAlso fechaUnica.Value.Date = fecha.Date
            Case Else : Return False
        End Select
    End Function

    ''' <summary>
    ''' Arma el tablero de un dia: los pagos programados que calzan con la fecha y, si se
    ''' permite, los documentos de proveedores que vencen. Por cada sucursal con pagos de junta
    ''' en caja lleva el efectivo que hay en esa sucursal y lo que falta por pagar.
    ''' </summary>
    ''' <param name="sucursalId">0 = todas las sucursales permitidas; si no, esa.</param>
    Public Function DelDia(fecha As Date, sucursalId As Integer, Optional conProveedores As Boolean = True, Optional conDescartados As Boolean = False) As PagosDelDiaDTO
        ' The time is dropped so that date comparisons and the keys built from the date refer
        ' to the whole day.
        fecha = fecha.Date
        Dim res As New PagosDelDiaDTO With {.Fecha = fecha}
        Using cn = ObtenerConexion()
            cn.Open()
            res.Pagos.AddRange(ProgramadosDelDia(cn, Nothing, fecha, sucursalId, True))
            ' Only cash-box rows that are not rescheduled count toward the cash for each
            ' branch. deSucursal is never empty, because suc comes from the same filter.
            For Each suc As Integer In res.Pagos.Where(Function(x) x.JuntaEnCaja AndAlso x.Estado <> "REPROGRAMADO").Select(Function(x) x.SucursalId).Distinct()
                Dim deSucursal As List(Of PagoDelDiaDTO) = res.Pagos.Where(Function(x) x.SucursalId = suc AndAlso x.JuntaEnCaja AndAlso x.Estado <> "REPROGRAMADO").ToList()
                res.Sucursales.Add(New JuntadoSucursalDTO With {.SucursalId = suc, .Sucursal = deSucursal(0).Sucursal,
                    .Juntado = EfectivoDeLaSucursal(cn, Nothing, suc),
                    .PorPagar = deSucursal.Sum(Function(x) Math.Max(0D, x.Monto - x.Aplicado))})
            Next
        End Using
        ' Supplier rows are added after the branch totals are computed, so they never count in
        ' Juntado or PorPagar. They only appear with cxpPago permission or as profile
        ' administrator.
        If conProveedores Then
            If Sesion.TienePermiso("cxpPago") OrElse Sesion.EsAdministradorPerfil Then
                Dim crono As CronogramaDTO = CronogramaPos.Obtener("cxp", fecha, fecha, True)
                Dim enMetas As HashSet(Of Long)
                Using cn = ObtenerConexion()
                    cn.Open()
                    enMetas = MetasPagoPos.DocumentosEnMetas(cn, Nothing)
                End Using
                ' Documents already inside a payment goal are left out here because they
                ' appear as META lines from ProgramadosDelDia. Without this, they would be
                ' listed twice.
                For Each it In crono.Items.Where(Function(x) (sucursalId = 0 OrElse x.SucursalId = sucursalId) AndAlso Not enMetas.Contains(x.DocumentoId) AndAlso (conDescartados OrElse Not x.Descartado))
                    res.Pagos.Add(New PagoDelDiaDTO With {
                        .Origen = "PROVEEDOR", .DocumentoId = it.DocumentoId, .FechaOriginal = it.Efectiva,
                        .SucursalId = it.SucursalId, .Sucursal = it.Sucursal, .Concepto = it.Tercero & " · " & it.Folio,
                        .Monto = it.Saldo, .Aplicado = it.Total - it.Saldo,
                        .Estado = If(it.Descartado, "DESCARTADO", If(it.Efectiva.Date < fecha, "VENCIDO", "VENCE HOY")),
                        .Nota = If(it.Descartado OrElse it.Efectiva.Date >= fecha, it.Nota,
                            "Sin pagar desde el " & FormatoPos.Fecha(it.Efectiva) & ": reprogramar o descartar" & If(it.Nota <> "", " · " & it.Nota, ""))})
                Next
            End If
        End If
        Return res
    End Function

    ''' <summary>
    ''' Carga los programados que toca en una fecha, con sus marcas ya aplicadas (estado,
    ''' reprogramacion, monto aplicado). Comparte el calculo entre el tablero de Del dia y el
    ''' aviso en caja, para que se lean iguales.
    ''' </summary>
    Private Function ProgramadosDelDia(cn As NpgsqlConnection, tx As NpgsqlTransaction, fecha As Date, sucursalId As Integer,
            Optional recortar As Boolean = True) As List(Of PagoDelDiaDTO)
        Dim res As New List(Of PagoDelDiaDTO)()
        ' Marcas (estado y reprogramacion) de la fecha.
        Dim marcas As New Dictionary(Of String, (Estado As String, FechaNueva As Date?, Nota As String))()
        ' Marks are loaded both by their own date and by fecha_nueva. That way, rows moved
        ' into this date from another day are also found below.
        Using cmd As New NpgsqlCommand("SELECT programado_id, fecha, estado, fecha_nueva, COALESCE(nota,'') FROM fin_pagos_programados_dia WHERE fecha = @f OR fecha_nueva = @f", cn, tx)
            cmd.Parameters.AddWithValue("@f", fecha)
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    ' The key is the program id plus the original date (the fecha column),
                    ' never fecha_nueva. A mark moved into today keeps the key of the day it
                    ' came from.
                    marcas(rd.GetInt32(0) & "|" & rd.GetDateTime(1).ToString("yyyy-MM-dd")) =
                        (rd.GetString(2), If(rd.IsDBNull(3), CType(Nothing, Date?), CType(rd.GetDateTime(3), Date?)), rd.GetString(4))
                End While
            End Using
        End Using
        Using cmd As New NpgsqlCommand("SELECT p.id, p.sucursal_id, COALESCE(s.nombre,''), p.concepto, p.origen, p.monto_aproximado, p.frecuencia, p.dia_semana, p.dia_mes,
                                               p.fecha_unica, p.concepto_gasto_id, p.junta_en_caja
                                          FROM fin_pagos_programados p JOIN sis_sucursales s ON s.id = p.sucursal_id
                                         WHERE p.activo AND p.origen <> 'PROVEEDOR' AND (@s = 0 OR p.sucursal_id = @s)" &
                                 If(recortar, FiltroSucursales("p.sucursal_id"), ""), cn, tx)
            cmd.Parameters.AddWithValue("@s", sucursalId)
            ' Las filas se leen enteras antes de hacer mas consultas en la misma conexion (NpgsqlDataReader exclusivo por conn).
            Dim filas As New List(Of Object())
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    Dim fila(11) As Object
                    rd.GetValues(fila)
                    filas.Add(fila)
                End While
            End Using
            For Each fl In filas
                Dim progId As Integer = Convert.ToInt32(fl(0))
                Dim frec As String = Convert.ToString(fl(6))
                Dim diaSemana As Integer? = If(IsDBNull(fl(7)), CType(Nothing, Integer?), CType(Convert.ToInt32(fl(7)), Integer?))
                Dim diaMes As Integer? = If(IsDBNull(fl(8)), CType(Nothing, Integer?), CType(Convert.ToInt32(fl(8)), Integer?))
                Dim fechaUnica As Date? = If(IsDBNull(fl(9)), CType(Nothing, Date?), CType(Convert.ToDateTime(fl(9)), Date?))
                Dim conceptoGastoId As Integer? = If(IsDBNull(fl(10)), CType(Nothing, Integer?), CType(Convert.ToInt32(fl(10)), Integer?))
                ' b is a template, and each row added to the board is a Copia of it carrying
                ' its own original date.
                Dim b As New PagoDelDiaDTO With {.Origen = Convert.ToString(fl(4)), .ProgramadoId = progId,
                    .SucursalId = Convert.ToInt32(fl(1)), .Sucursal = Convert.ToString(fl(2)), .Concepto = Convert.ToString(fl(3)),
                    .Monto = Convert.ToDecimal(fl(5)), .JuntaEnCaja = Convert.ToBoolean(fl(11))}
                If TocaEl(frec, diaSemana, diaMes, fechaUnica, fecha) Then
                    Dim m As (Estado As String, FechaNueva As Date?, Nota As String) = Nothing
                    Dim tiene As Boolean = marcas.TryGetValue(progId & "|" & fecha.ToString("yyyy-MM-dd"), m)
                    Dim pagoHoy As PagoDelDiaDTO = Copia(b, fecha)
                    ' Si se reprogramo a otro dia, la fila dice para cuando.
                    If tiene AndAlso m.Estado = "REPROGRAMADO" AndAlso m.FechaNueva.HasValue AndAlso m.FechaNueva.Value.Date <> fecha Then
                        pagoHoy.Estado = "REPROGRAMADO"
                        pagoHoy.Nota = "Para el " & m.FechaNueva.Value.ToString(FormatoFecha) & If(m.Nota <> "", " · " & m.Nota, "")
                    Else
                        pagoHoy.Estado = If(tiene, m.Estado, "POR CONFIRMAR")
                        If tiene Then pagoHoy.Nota = m.Nota
                    End If
                    res.Add(pagoHoy)
                End If
                ' Lo reprogramado de otro dia para hoy aparece aqui como confirmado (con su dia original).
                For Each kv In marcas.Where(Function(x) x.Key.StartsWith(progId & "|") AndAlso x.Value.Estado = "REPROGRAMADO" AndAlso x.Value.FechaNueva.HasValue AndAlso x.Value.FechaNueva.Value.Date = fecha)
                    Dim fOrig As Date = Date.ParseExact(kv.Key.Split("|"c)(1), "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
                    If fOrig = fecha Then Continue For
                    Dim c As PagoDelDiaDTO = Copia(b, fOrig)
                    c.Estado = "CONFIRMADO" : c.Nota = "Reprogramado del " & fOrig.ToString(FormatoFecha) & If(kv.Value.Nota <> "", " · " & kv.Value.Nota, "")
                    res.Add(c)
                Next
                ' El aplicado se acumula desde la caja solo cuando el programado lleva concepto
                ' de gasto o es de nomina.
                If conceptoGastoId.HasValue OrElse b.Origen = "NOMINA" Then
                    Dim aplicado As Decimal = AplicadoHoy(cn, tx, b.SucursalId, conceptoGastoId, fecha)
                    For Each pd In res.Where(Function(x) x.ProgramadoId.GetValueOrDefault() = progId AndAlso x.Estado <> "REPROGRAMADO")
                        pd.Aplicado = aplicado
                        ' This uses a 5% tolerance. With Monto 1000, an applied amount of 950
                        ' or more marks the row APLICADO and overrides whatever mark it had.
                        If aplicado >= pd.Monto * 0.95D Then pd.Estado = "APLICADO"
                        aplicado = Math.Max(0D, aplicado - pd.Monto)
                    Next
                End If
            Next
        End Using
        ' Las metas de pago: una parcialidad que cae este dia es una linea mas del tablero, tal
        ' cual las programadas: avisa en caja y cuenta para la sucursal de su pago.
        For Each par In MetasPagoPos.ParcialidadesDelDia(cn, tx, fecha, sucursalId, recortar)
            ' This is the 1-based position of the instalment within its goal, shown as "n de
            ' total" only when there is more than one.
            Dim numero As Integer = par.Meta.Parcialidades.IndexOf(par.Parcial) + 1
            Dim m As (Estado As String, FechaNueva As Date?, Nota As String) = Nothing
            ' Goals share fin_pagos_programados_dia with programmed rows, keyed by the goal's
            ' id. A goal with nothing left to pay shows as APLICADO whatever its mark says.
            Dim tiene As Boolean = marcas.TryGetValue(par.Meta.Id & "|" & fecha.ToString("yyyy-MM-dd"), m)
            res.Add(New PagoDelDiaDTO With {
                .Origen = "META", .ProgramadoId = par.Meta.Id, .FechaOriginal = fecha,
                .SucursalId = par.Meta.SucursalId, .Sucursal = par.Meta.Sucursal,
                .Concepto = par.Meta.Concepto & If(par.Meta.Parcialidades.Count > 1, " (" & numero & " de " & par.Meta.Parcialidades.Count & ")", ""),
                .Monto = par.Parcial.Monto, .Aplicado = par.Parcial.Aplicado, .JuntaEnCaja = par.Meta.JuntaEnCaja,
                .Estado = If(par.Parcial.Falta <= 0, "APLICADO", If(tiene, m.Estado, "POR CONFIRMAR")),
                .Nota = "Objetivo " & MonedaConSigno(par.Meta.Objetivo) & ", pagado " & MonedaConSigno(par.Meta.Pagado) & ", falta " & MonedaConSigno(par.Meta.Falta) &
                    If(tiene AndAlso m.Nota <> "", " · " & m.Nota, "")})
        Next
        Return res
    End Function

    ' Copia de una fila programada con la fecha original dada.
    Private Function Copia(b As PagoDelDiaDTO, fechaOriginal As Date) As PagoDelDiaDTO
        Return New PagoDelDiaDTO With {.Origen = b.Origen, .ProgramadoId = b.ProgramadoId,
            .SucursalId = b.SucursalId, .Sucursal = b.Sucursal, .Concepto = b.Concepto,
            .Monto = b.Monto, .JuntaEnCaja = b.JuntaEnCaja, .FechaOriginal = fechaOriginal}
    End Function

    ''' <summary>Lo que ya se aplico ese dia en la sucursal con el concepto de gasto dado o, sin el, con los de nomina.</summary>
    Private Function AplicadoHoy(cn As NpgsqlConnection, tx As NpgsqlTransaction, sucursalId As Integer, conceptoGastoId As Integer?, fecha As Date) As Decimal
        ' Without an expense concept, payroll concepts are found by name. upper() runs first,
        ' then chr(211) is mapped to O, so the name matches with or without that accented
        ' letter.
        Dim swGasto As String = If(conceptoGastoId.HasValue, "m.concepto_gasto_id=@g",
            "m.concepto_gasto_id IN (SELECT id FROM cat_conceptos_gasto WHERE translate(upper(nombre), " &
            "chr(211), 'O') LIKE '%NOMINA%')")
        ' Los gastos se capturan en caja (movimientos EGRESO) y en documentos de gasto de la
        ' sucursal: se suman los dos.
        Dim swGasto2 As String = swGasto.Replace("m.concepto_gasto_id", "d.concepto_gasto_id")
        Using cmd As New NpgsqlCommand(
            "SELECT COALESCE((SELECT SUM(m.importe) FROM ven_caja_movimientos m JOIN ven_caja_sesiones s ON s.id = m.caja_sesion_id
                                          WHERE s.sucursal_id=@s AND " & swGasto & " AND m.naturaleza='EGRESO' AND m.estatus <> 'CANCELADO'
                                            AND m.fecha >= @f AND m.fecha < @f2),0)
                                      + COALESCE((SELECT SUM(d.total) FROM ven_documentos d WHERE d.sucursal_id=@s AND " & swGasto2 & "
                                            AND d.estatus <> 'CANCELADO' AND d.fecha >= @f AND d.fecha < @f2 AND d.total > 0),0)", cn, tx)
            cmd.Parameters.AddWithValue("@s", sucursalId)
            ' @g is always bound. It is 0 and ignored when the payroll subquery is used
            ' instead.
            cmd.Parameters.AddWithValue("@g", conceptoGastoId.GetValueOrDefault())
            cmd.Parameters.AddWithValue("@f", fecha.Date)
            ' The half-open range from @f to @f2 covers the whole day for timestamp columns
            ' without counting the next midnight.
            cmd.Parameters.AddWithValue("@f2", fecha.Date.AddDays(1))
            Return Convert.ToDecimal(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' Efectivo disponible en una sucursal: las cajas abiertas (fondo inicial aparte) y los
    ''' repositorios financieros activos que no son banco.
    ''' </summary>
    Public Function EfectivoDeLaSucursal(cn As NpgsqlConnection, tx As NpgsqlTransaction, sucursalId As Integer) As Decimal
        ' For each open session, the cash is INGRESO minus every other movement, minus the
        ' opening float. For example, 3000 in, 800 out and a float of 500 gives 1700. Closed
        ' sessions, BANCO repositories, cancelled movements and their reversals are not counted.
        Using cmd As New NpgsqlCommand("SELECT COALESCE((SELECT SUM(x.efectivo - COALESCE(s.fondo_inicial,0)) FROM ven_caja_sesiones s
                                            JOIN LATERAL (SELECT COALESCE(SUM(CASE WHEN m.naturaleza='INGRESO' THEN m.importe ELSE -m.importe END),0) efectivo
                                                            FROM ven_caja_movimientos m WHERE m.caja_sesion_id = s.id AND m.estatus <> 'CANCELADO' AND m.movimiento_cancelado_id IS NULL) x ON TRUE
                                           WHERE s.sucursal_id=@s AND s.fecha_cierre IS NULL),0)
                                      + COALESCE((SELECT SUM(r.saldo_actual) FROM tes_repositorios_financieros r
                                           WHERE r.sucursal_id=@s AND r.activo AND r.tipo <> 'BANCO'),0)", cn, tx)
            cmd.Parameters.AddWithValue("@s", sucursalId)
            Return Convert.ToDecimal(cmd.ExecuteScalar())
        End Using
    End Function

    ' ===== Marcar una fila del dia =====

    ''' <summary>
    ''' Marca una fila del dia: CONFIRMAR, APLICADO, REPROGRAMAR (con fecha nueva) o QUITAR (la
    ''' regresa a por confirmar). En una meta a proveedor, reprogramar mueve la fecha de su
    ''' parcialidad.
    ''' </summary>
    Public Sub Marcar(req As MarcarPagoDiaRequestDTO)
        Dim estado As String
        Select Case If(req.Accion, "").Trim().ToUpperInvariant()
            Case "CONFIRMAR" : estado = "CONFIRMADO"
            Case "APLICADO" : estado = "APLICADO"
            Case "REPROGRAMAR"
                If Not req.FechaNueva.HasValue Then Throw New InvalidOperationException("Elige la fecha nueva.")
                ' Rescheduling to the same day would leave the row on its own date, so it is
                ' rejected.
                If req.FechaNueva.Value.Date = req.Fecha.Date Then Throw New InvalidOperationException("La fecha nueva es la misma.")
                estado = "REPROGRAMADO"
            Case "QUITAR" : estado = ""
            Case Else : Throw New InvalidOperationException("Accion invalida.")
        End Select
        Using cn = ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                ' Bloquea el programado y revisa que su sucursal este asignada.
                Using cmd As New NpgsqlCommand("SELECT sucursal_id FROM fin_pagos_programados WHERE id=@id FOR UPDATE", cn, tx)
                    cmd.Parameters.AddWithValue("@id", req.ProgramadoId)
                    Dim resRes = cmd.ExecuteScalar()
                    If resRes Is Nothing Then Throw New InvalidOperationException("Ese pago programado no existe.")
                    Dim suc As Integer = Convert.ToInt32(resRes)
                    If Not Sesion.AccesoTodasSucursales AndAlso Not Sesion.SucursalesPermitidas.Contains(suc) Then _
                        Throw New InvalidOperationException("Esa sucursal no la tienes asignada.")
                End Using
                ' Una meta a proveedor se reprograma cambiando la fecha de su parcialidad.
                If estado = "REPROGRAMADO" Then
                    Using cmd As New NpgsqlCommand("SELECT origen FROM fin_pagos_programados WHERE id=@id", cn, tx)
                        cmd.Parameters.AddWithValue("@id", req.ProgramadoId)
                        ' A supplier goal is not marked. Its instalment date is moved instead,
                        ' and the method returns before any fin_pagos_programados_dia row or
                        ' the general log entry is written.
                        If Convert.ToString(cmd.ExecuteScalar()) = "PROVEEDOR" Then
                            ' NOT EXISTS keeps a goal to at most one instalment per date. If
                            ' there is no instalment on @f, or one already exists on @fn, zero
                            ' rows change. The transaction is then never committed and is
                            ' rolled back when it is disposed.
                            Using cmd2 As New NpgsqlCommand("UPDATE fin_pagos_programados_parcialidades SET fecha=@fn WHERE programado_id=@id AND fecha=@f
                                                               AND NOT EXISTS (SELECT 1 FROM fin_pagos_programados_parcialidades y WHERE y.programado_id=@id AND y.fecha=@fn)", cn, tx)
                                cmd2.Parameters.AddWithValue("@id", req.ProgramadoId)
                                cmd2.Parameters.Add(New NpgsqlParameter("@f", NpgsqlTypes.NpgsqlDbType.Date) With {.Value = req.Fecha.Date})
                                cmd2.Parameters.Add(New NpgsqlParameter("@fn", NpgsqlTypes.NpgsqlDbType.Date) With {.Value = req.FechaNueva.Value.Date})
                                If cmd2.ExecuteNonQuery() <> 1 Then _
                                    Throw New InvalidOperationException("Esa meta ya tiene un pago el " & Fecha(req.FechaNueva.Value) & ": cambia el monto en la meta.")
                            End Using
                            tx.Commit()
                            Bitacora.RegistrarBitacora("PAGO_PROGRAMADO_REPROGRAMADO", "fin_pagos_programados", req.ProgramadoId, "parcialidad " & Fecha(req.Fecha) & " -> " & Fecha(req.FechaNueva.Value) & " (usuario " & req.UsuarioId & ")")
                            Return
                        End If
                    End Using
                End If
                ' QUITAR deletes the mark, so the row goes back to POR CONFIRMAR on the board.
                If estado = "" Then
                    Using cmd As New NpgsqlCommand("DELETE FROM fin_pagos_programados_dia WHERE programado_id=@id AND fecha=@f", cn, tx)
                        cmd.Parameters.AddWithValue("@id", req.ProgramadoId)
                        cmd.Parameters.AddWithValue("@f", req.Fecha.Date)
                        cmd.ExecuteNonQuery()
                    End Using
                Else
                    ' There is one mark per program and original date, and a new action
                    ' overwrites the previous one. fecha_nueva is stored only for
                    ' REPROGRAMADO.
                    Using cmd As New NpgsqlCommand("INSERT INTO fin_pagos_programados_dia (programado_id, fecha, estado, fecha_nueva, usuario_id, nota)
                                                    VALUES (@id,@f,@e,@fn,@u,@n)
                                                    ON CONFLICT (programado_id, fecha) DO UPDATE SET estado=EXCLUDED.estado, fecha_nueva=EXCLUDED.fecha_nueva,
                                                        usuario_id=EXCLUDED.usuario_id, nota=EXCLUDED.nota, actualizado=now()", cn, tx)
                        cmd.Parameters.AddWithValue("@id", req.ProgramadoId)
                        cmd.Parameters.AddWithValue("@f", req.Fecha.Date)
                        cmd.Parameters.AddWithValue("@e", estado)
                        cmd.Parameters.Add(New NpgsqlParameter("@fn", NpgsqlTypes.NpgsqlDbType.Date) With {
                            .Value = If(estado = "REPROGRAMADO", CType(req.FechaNueva.Value.Date, Object), DBNull.Value)})
                        cmd.Parameters.AddWithValue("@u", req.UsuarioId)
                        cmd.Parameters.AddWithValue("@n", If(req.Nota, "").Trim())
                        cmd.ExecuteNonQuery()
                    End Using
                End If
                tx.Commit()
            End Using
        End Using
        ' The log entry is written after the commit and outside the transaction.
        Bitacora.RegistrarBitacora("PAGO_PROGRAMADO_" & If(estado = "", "QUITAR", estado), "fin_pagos_programados", req.ProgramadoId,
            "dia " & req.Fecha.ToString(FormatoFecha) & If(req.FechaNueva.HasValue, " -> " & req.FechaNueva.Value.ToString(FormatoFecha), "") &
            If(req.Nota <> "", " · " & req.Nota, "") & " (usuario " & req.UsuarioId & ")")
    End Sub

    ' ===== Aviso en caja de efectivo =====

    ''' <summary>
    ''' Dice si al solicitar un retiro hay que avisar por lo programado a pagar hoy con junta en
    ''' caja (solo efectivo: se compara contra lo disponible en la sucursal). Si no alcanza, solo
    ''' pregunta; si alcanza, indica que ya esta junto y da el texto del aviso.
    ''' </summary>
    Public Function AvisoCaja(cajaId As Integer, cajaSesionId As Long) As (Pregunta As Boolean, Integrado As Boolean, Integrar As String)
        Using cn = ObtenerConexion()
            cn.Open()
            Dim sucursalId As Integer
            Using cmd As New NpgsqlCommand("SELECT sucursal_id FROM ven_caja_sesiones WHERE id=@s", cn)
                cmd.Parameters.AddWithValue("@s", cajaSesionId)
                Dim res = cmd.ExecuteScalar()
                ' Without a session there is no branch, so there is no warning.
                If res Is Nothing OrElse IsDBNull(res) Then Return (False, False, "")
                sucursalId = Convert.ToInt32(res)
            End Using
            ' Si el esquema aun no trae la tabla de pagos programados, no hay aviso y el flujo
            ' de caja queda tal cual.
            Using cmdT As New NpgsqlCommand("SELECT to_regclass('fin_pagos_programados') IS NOT NULL", cn)
                ' to_regclass returns null when the table does not exist, so the check does
                ' not fail on that schema.
                If Not Convert.ToBoolean(cmdT.ExecuteScalar()) Then Return (False, False, "")
            End Using

            Dim hoy As Date = Date.Today
            ' Branch restriction is skipped here. The branch comes from the cash session
            ' itself, not from the user's assignments.
            Dim pagos As List(Of PagoDelDiaDTO) = ProgramadosDelDia(cn, Nothing, hoy, sucursalId, recortar:=False)
            ' Only rows that are still pending and still due today count.
            Dim aPagar As List(Of PagoDelDiaDTO) = pagos.Where(Function(p) p.JuntaEnCaja AndAlso p.Estado <> "REPROGRAMADO" AndAlso p.Estado <> "APLICADO").ToList()
            If aPagar.Count = 0 Then Return (False, False, "")
            Dim porPagar As Decimal = aPagar.Sum(Function(p) Math.Max(0D, p.Monto - p.Aplicado))
            If porPagar <= 0 Then Return (False, False, "")
            ' If the cash is short, only the question flag is returned, with no text.
            If EfectivoDeLaSucursal(cn, Nothing, sucursalId) < porPagar Then Return (True, False, "")
            Dim conceptos As String = String.Join(", ", aPagar.Select(Function(p) p.Concepto))
            Return (True, True, "Ya se junto lo de hoy para " & conceptos & " (" & MonedaConSigno(porPagar) & ")." &
                Environment.NewLine & "Aplica el gasto antes de hacer el retiro.")
        End Using
    End Function

End Module
