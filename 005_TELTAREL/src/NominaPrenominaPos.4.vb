Imports Npgsql

Partial Public Module NominaPrenominaPos
#Region "Guardar (crear o actualizar)"
    ' Clave de la casilla "elegir de donde sale el dinero": mismo valor de CasillasInicialesPos, para ver/cambiar el default.

    ' Guarda la prenómina del rango (upsert por rango: si ya existe se actualiza). Para cerrar
    ' se requiere una sola sucursal y un periodo ya concluido.
    Public Function Guardar(periodoId As Integer, sucursalId As Integer, inicio As Date, fin As Date,
                            cerrar As Boolean, Optional fuentes As List(Of FuentePagoNominaDTO) = Nothing) As PrenominaCalculoDTO
        ' A sucursalId of zero or less means "Todas".
        If cerrar AndAlso sucursalId <= 0 Then
            Throw New InvalidOperationException("Para cerrar prenomina hay que elegir una sucursal especifica: no se puede cerrar con 'Todas'.")
        End If
        ' Cerrar solo se acepta con el periodo ya concluido (guardar avances sí, con un rango corriente).
        If cerrar AndAlso fin > Date.Today AndAlso
           Not NominaPeriodoPos.PeriodoConcluido(inicio, fin, SucursalAbreDomingo(sucursalId), Date.Today) Then
            Throw New InvalidOperationException("No se puede cerrar un periodo que todavia no termina (termina el " & fin.ToString(FormatoPos.FormatoFecha) & "). Puedes guardar el avance mientras tanto.")
        End If

        Using cn = Conexion.ObtenerConexion()
            cn.Open()

            ' Re-valida el rango contra el periodo real y el ancla de la sucursal: una prenómina con
            ' otro rango descuadra adelantos/préstamos.
            If sucursalId > 0 Then
                Dim periodoDesc As String = ""
                Using cmdPeriodo As New NpgsqlCommand("SELECT descripcion FROM nom_periodos WHERE id=@p", cn)
                    cmdPeriodo.Parameters.AddWithValue("@p", periodoId)
                    Dim dr = cmdPeriodo.ExecuteScalar()
                    ' A missing period or a NULL description leaves periodoDesc as "".
                    If dr IsNot Nothing AndAlso Not Convert.IsDBNull(dr) Then periodoDesc = dr.ToString()
                End Using
                Dim motivoRango As String = NominaPeriodoPos.MotivoRangoInvalido(periodoDesc,
                    ObtenerConfiguracionPeriodo(cn, sucursalId).Item2, inicio, fin)
                If motivoRango <> "" Then
                    Throw New InvalidOperationException(motivoRango & " No se guarda: un periodo con otro rango descuadra los adelantos y prestamos de la sucursal.")
                End If
            End If

            ' The range check above runs outside the transaction, before any row is touched.
            Using tx = cn.BeginTransaction()
                Dim prenominaId = ObtenerPrenominaId(cn, tx, periodoId, sucursalId, inicio, fin)
                ' A new prenómina has no row to lock yet. A concurrent first save on the same
                ' range lands on the ON CONFLICT upsert instead.
                If prenominaId > 0 AndAlso cerrar Then
                    ' Cerrar exige una prenómina ya existente: se bloquea la fila para que dos
                    ' cierres simultáneos no dupliquen abonos.
                    Using lock As New NpgsqlCommand("SELECT id FROM nom_prenominas WHERE id=@id FOR UPDATE", cn, tx)
                        lock.Parameters.AddWithValue("@id", prenominaId)
                        lock.ExecuteScalar()
                    End Using
                End If
                ' The state is read after the FOR UPDATE. Under PostgreSQL's default
                ' read-committed isolation, a close committed by another transaction while this
                ' one waited is therefore seen here and rejected.
                If prenominaId > 0 AndAlso
                   ObtenerEstado(cn, tx, prenominaId).Equals("CERRADA", StringComparison.OrdinalIgnoreCase) Then
                    Throw New InvalidOperationException("Esta prenomina ya esta cerrada. No se puede modificar.")
                End If

                ' The calculation runs inside the transaction, after the lock and the state check.
                Dim calculo = Calcular(cn, tx, periodoId, sucursalId, inicio, fin)
                ' Bloqueo duro: lo marcas como pagado y lo descontado no es realidad. Ej. hay alguien sin
                ' percepción por faltas (no debería estar aquí). Sin empleados no hay nada que guardar.
                If calculo.Bloqueo <> "" Then Throw New InvalidOperationException(calculo.Bloqueo)
                If calculo.Empleados.Count = 0 Then
                    Throw New InvalidOperationException("No hay empleados en esta prenomina.")
                End If
                ' Los gastos que salen del guardado se registran en la bitácora cuando el COMMIT
                ' ya escribió.
                Dim bitacoraGastos As New List(Of Tuple(Of Long, String))
                ' bitacoraGastos is filled only by PagarDesdeFuentes. The treasury-bridge and
                ' por-pagar paths add nothing to it.
                Dim prenominaFinalId = GuardarEncabezado(cn, tx, prenominaId, periodoId, sucursalId, inicio, fin, calculo, cerrar, fuentes, bitacoraGastos)
                GuardarDetalle(cn, tx, prenominaFinalId, calculo)

                If cerrar Then
                    ' Al cerrar se aplican las deducciones del cierre, para que no se descuente otra
                    ' vez en la siguiente nómina lo que ya se descontó aquí.
                    AplicarDeduccionesCierre(cn, tx, prenominaFinalId, calculo, inicio, fin)
                End If

                ' Bitácora entries are written only after the commit succeeds, so a rolled-back
                ' close leaves no GASTO entries. If the bitácora write fails afterwards, the data
                ' is already saved.
                tx.Commit()
                ' Los retiros ya son normales (se sabe ahora que el COMMIT ganó): reportables,
                ' no cuentan para el balance.
                For Each movGasto In bitacoraGastos
                    Bitacora.RegistrarBitacora("GASTO", "documentos", movGasto.Item1, movGasto.Item2)
                Next
                ' This runs after the commit and is not given the connection or transaction.
                If cerrar Then calculo.DondeSalioElDinero = DondeSalioLaNomina(prenominaFinalId)
                Bitacora.RegistrarBitacora(If(cerrar, "CERRAR_PRENOMINA", "GUARDAR_AVANCE_PRENOMINA"), "nom_prenominas", prenominaFinalId,
                    (If(cerrar, "Cierre", "Guardado de avance") & " de prenomina. Periodo: " & inicio.ToString(FormatoPos.FormatoFecha) & " - " & fin.ToString(FormatoPos.FormatoFecha) & ", empleados: " & calculo.Empleados.Count & ", neto: " & calculo.TotalNeto.ToString("N2")))

                calculo.PrenominaId = prenominaFinalId
                calculo.Estado = If(cerrar, "CERRADA", "ABIERTA")
                Return calculo
            End Using
        End Using
    End Function

    ' Inserta/actualiza el encabezado (upsert por rango) con los totales del cálculo. Si la
    ' prenómina se cierra, registra el gasto del pago (salida de tesorería) dentro de la misma
    ' transacción: si algo falla, no se cierra ni se paga nada a medias. Si vienen fuentes elegidas,
    ' parte (o todo) del pago sale de varios repositorios y se registra aparte por cada uno.
    ' bitacoraGastos recibe los retiros para que quien llama los reporte DESPUÉS del COMMIT.
    Private Function GuardarEncabezado(cn As NpgsqlConnection, tx As NpgsqlTransaction, prenominaId As Integer,
                                       periodoId As Integer, sucursalId As Integer, inicio As Date, fin As Date,
                                       calculo As PrenominaCalculoDTO, cerrar As Boolean,
                                       fuentes As List(Of FuentePagoNominaDTO),
                                       bitacoraGastos As List(Of Tuple(Of Long, String))) As Integer
        Dim usuarioId As Integer = Sesion.Actual.UsuarioActualID
        Dim usuarioNombre As String = Sesion.Actual.NombreUsuarioActual
        ' ON CONFLICT needs a unique constraint on (periodo_id, sucursal_id, fecha_inicio,
        ' fecha_fin). On update, saving progress overwrites cerrado_usuario_id, cerrado_usuario
        ' and cerrado_at with NULL.
        Dim sql As String =
            "INSERT INTO nom_prenominas (periodo_id, sucursal_id, fecha_inicio, fecha_fin, estado, empleados," &
            " total_sueldo_base, total_bonos, total_deducciones, total_neto, usuario_id, usuario," &
            " cerrado_usuario_id, cerrado_usuario, cerrado_at)" &
            " VALUES (@per,@suc,@ini,@fin,@estado,@emp,@base,@bonos,@ded,@neto,@uid,@usr," &
            If(cerrar, "@uid,@usr,now())", "NULL,NULL,NULL)") &
            " ON CONFLICT (periodo_id, sucursal_id, fecha_inicio, fecha_fin) DO UPDATE SET" &
            " estado=EXCLUDED.estado, empleados=EXCLUDED.empleados, total_sueldo_base=EXCLUDED.total_sueldo_base," &
            " total_bonos=EXCLUDED.total_bonos, total_deducciones=EXCLUDED.total_deducciones, total_neto=EXCLUDED.total_neto," &
            " usuario_id=EXCLUDED.usuario_id, usuario=EXCLUDED.usuario, cerrado_usuario_id=EXCLUDED.cerrado_usuario_id," &
            " cerrado_usuario=EXCLUDED.cerrado_usuario, cerrado_at=EXCLUDED.cerrado_at" &
            " WHERE UPPER(COALESCE(nom_prenominas.estado,'')) <> 'CERRADA'" &
            " RETURNING id"
        Using cmd As New NpgsqlCommand(sql, cn, tx)
            cmd.Parameters.AddWithValue("@per", periodoId)
            cmd.Parameters.AddWithValue("@suc", sucursalId)
            cmd.Parameters.AddWithValue("@ini", inicio)
            cmd.Parameters.AddWithValue("@fin", fin)
            cmd.Parameters.AddWithValue("@estado", If(cerrar, "CERRADA", "ABIERTA"))
            cmd.Parameters.AddWithValue("@emp", calculo.Empleados.Count)
            cmd.Parameters.AddWithValue("@base", calculo.TotalSueldoBase)
            cmd.Parameters.AddWithValue("@bonos", calculo.TotalBonos)
            cmd.Parameters.AddWithValue("@ded", calculo.TotalDeducciones)
            cmd.Parameters.AddWithValue("@neto", calculo.TotalNeto)
            ' A user id of zero or less is stored as NULL, and so is an empty user name.
            cmd.Parameters.AddWithValue("@uid", If(usuarioId > 0, CObj(usuarioId), DBNull.Value))
            cmd.Parameters.AddWithValue("@usr", If(Not String.IsNullOrEmpty(usuarioNombre), CObj(usuarioNombre), DBNull.Value))
            ' RETURNING id yields the id whether the row was inserted or updated, and no row when it was already closed.
            Dim idObj = cmd.ExecuteScalar()
            If idObj Is Nothing OrElse Convert.IsDBNull(idObj) Then
                Throw New InvalidOperationException("Esta prenomina ya esta cerrada. No se puede modificar.")
            End If
            Dim id As Integer = Convert.ToInt32(idObj)

            If cerrar Then
                Dim concepto As String = "Nomina " & inicio.ToString(FormatoPos.FormatoFecha) & " - " & fin.ToString(FormatoPos.FormatoFecha) & " (" & calculo.Empleados.Count & " empleados)"

                ' Dos casillas deciden cómo se cierra:
                ' "dejar por pagar" (no paga, abona después) o elegir fuentes (el modal SÍ sale).
                ' Para pagar "de un jalón" al cerrar hay que desmarcar las dos.
                Dim elegirFuentes As Boolean = CasillasInicialesPos.ValorInicial(ClaveElegirFuentes)
                ' Si se eligen fuentes con importes, son una elección explícita del usuario:
                ' tienen precedencia.
                Dim hayFuentesCapturadas As Boolean = fuentes IsNot Nothing AndAlso fuentes.Any(Function(f) f.Importe > 0D)

                ' Without tesorería the close records no gasto, no pago row and no por-pagar flag,
                ' so the nómina never shows up in NominasPorPagarDeSesion.
                If PuenteOperativoPos.HayTesoreria() Then
                    ' Con tesorería, cerrar prenómina es salida de tesorería (gasto).
                    ' Opción "dejar por pagar": la prenómina sí se cierra pero NO se registra
                    ' ningún gasto: los abonos se capturan después (CERRADA - POR PAGAR).
                    If CasillasInicialesPos.ValorInicial(ClaveDejarPorPagar) Then
                        Using cmdPend As New NpgsqlCommand("UPDATE nom_prenominas SET cerrada_por_pagar=TRUE WHERE id=@id", cn, tx)
                            cmdPend.Parameters.AddWithValue("@id", id)
                            cmdPend.ExecuteNonQuery()
                        End Using
                    ElseIf Not elegirFuentes AndAlso Not hayFuentesCapturadas Then
                        ' Todo de efectivo en sucursal: no sale el modal, se usa el puente.
                        PuenteOperativoPos.RegistrarSalidaTesoreria(cn, tx, calculo.TotalNeto, concepto, usuarioId, Nothing)
                    Else
                        ' This branch is also reached when the choose-sources box is on but no
                        ' amounts were captured. PagarDesdeFuentes then throws, and the whole
                        ' close rolls back, including the header.
                        PagarDesdeFuentes(cn, tx, id, sucursalId, calculo.TotalNeto, concepto, usuarioId, fuentes, bitacoraGastos)
                    End If
                End If
            End If
            Return id
        End Using
    End Function

    ' Registra el pago del cierre saliendo de una o varias fuentes de pago. Cada fuente genera su
    ' propio gasto ligado a su repositorio y el pago queda registrado en nom_prenomina_pagos.
    ' Sin fuentes con importe no se puede cerrar; la suma debe ser el neto de la nómina.
    Private Sub PagarDesdeFuentes(cn As NpgsqlConnection, tx As NpgsqlTransaction, prenominaId As Integer, sucursalId As Integer,
                                  neto As Decimal, concepto As String, usuarioId As Integer,
                                  fuentes As List(Of FuentePagoNominaDTO),
                                  bitacoraGastos As List(Of Tuple(Of Long, String)))
        ' A zero or negative neto closes without any payment and without requiring sources.
        If neto <= 0D Then Exit Sub
        If fuentes Is Nothing OrElse Not fuentes.Any(Function(f) f.Importe > 0D) Then
            Throw New InvalidOperationException("Para cerrar la nomina elige de donde sale el dinero (" & FormatoPos.Moneda(neto) & ").")
        End If

        ' Consolidar por repositorio (el pago sale en UN gasto por fuente) y validar la suma.
        Dim porRepositorio As New SortedDictionary(Of Integer, Decimal)
        For Each f In fuentes
            If f.Importe > 0D Then
                Dim imp As Decimal = Math.Round(f.Importe, 2)
                ' Lines for the same repository accumulate into one entry. The SortedDictionary
                ' then writes the gastos in ascending repository id order.
                porRepositorio(f.RepositorioId) = If(porRepositorio.ContainsKey(f.RepositorioId), porRepositorio(f.RepositorioId), 0D) + imp
            End If
        Next
        Dim sumaFuentes As Decimal = porRepositorio.Values.Sum()
        Dim netoRedondeado As Decimal = Math.Round(neto, 2)
        ' Both sides are rounded to cents and must match exactly, so there is no tolerance.
        ' Example: a neto of 1500.004 rounds to 1500.00. Sources of 1000 + 500 pass, but 1000 +
        ' 499.99 throws with "faltan 0.01".
        If sumaFuentes <> netoRedondeado Then
            Throw New InvalidOperationException("El dinero elegido (" & FormatoPos.Moneda(sumaFuentes) & ") no es el neto de la nomina (" & FormatoPos.Moneda(netoRedondeado) & "): " & If(sumaFuentes < netoRedondeado, "faltan ", "sobran ") & FormatoPos.Moneda(Math.Abs(netoRedondeado - sumaFuentes)) & ".")
        End If

        Dim conceptoGastoId As Integer = ConceptoGastoPagoNomina(cn, tx)
        For Each kv In porRepositorio
            Dim docMsg As String = ""
            ' Each repository gets its own gasto document, and its id is stored on the pago row.
            ' The message comes back through docMsg and is logged after the commit.
            Dim gastoDocId As Long = GastosPos.RegistrarGastoEnTransaccion(cn, tx, conceptoGastoId, kv.Key, sucursalId, usuarioId, kv.Value, "Nomina", concepto, docMsg, Nothing, Nothing, False, CasillasInicialesPos.ValorInicial(ClavePagarDeCualquierRepositorio))
            Using cmd As New NpgsqlCommand("INSERT INTO nom_prenomina_pagos (prenomina_id, repositorio_id, documento_id, importe, usuario_id) VALUES (@p,@r,@d,@i,@u)", cn, tx)
                cmd.Parameters.AddWithValue("@p", prenominaId)
                cmd.Parameters.AddWithValue("@r", kv.Key)
                cmd.Parameters.AddWithValue("@d", gastoDocId)
                cmd.Parameters.AddWithValue("@i", kv.Value)
                cmd.Parameters.AddWithValue("@u", If(usuarioId > 0, CObj(usuarioId), DBNull.Value))
                cmd.ExecuteNonQuery()
            End Using
            bitacoraGastos.Add(Tuple.Create(gastoDocId, docMsg))
        Next
    End Sub
#End Region

#Region "Estado del pago"
    ' Resumen del pago de una prenómina: lo cerrado (neto), lo desembolsado (suma de abonos no
    ' cancelados) y por pagar (neto - pagado). La BD da los montos; la presentación la pone el frente.
    Public Function EstadoPago(prenominaId As Integer) As PagoNominaDTO
        ' EstadoPago opens its own connection and transaction-free reads, so it must not be called
        ' expecting to see uncommitted pagos.
        Dim dto As New PagoNominaDTO With {.PrenominaId = prenominaId}
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT estado, total_neto FROM nom_prenominas WHERE id=@p", cn)
                cmd.Parameters.AddWithValue("@p", prenominaId)
                Using dr = cmd.ExecuteReader
                    If Not dr.Read Then Throw New InvalidOperationException("La prenomina no existe.")
                    dto.Estado = dr.GetString(0)
                    dto.Neto = Math.Round(dr.GetDecimal(1), 2)
                End Using
            End Using
            ' In PostgreSQL, || with NULL yields NULL. If the caja join finds nothing, the whole
            ' "Caja …" label becomes NULL and the outer COALESCE falls back to ''. Repository
            ' payments show the repository name; caja payments show the caja code and turno.
            Using cmd As New NpgsqlCommand("SELECT p.id, COALESCE(r.nombre, 'Caja ' || COALESCE(cc.codigo, '') || ' (turno #' || cm.caja_sesion_id || ')', ''), p.importe, p.cancelado, p.created_at, COALESCE(u.nombre,'') FROM nom_prenomina_pagos p " &
                                           " LEFT JOIN tes_repositorios_financieros r ON r.id = p.repositorio_id " &
                                           " LEFT JOIN ven_caja_movimientos cm ON cm.id = p.caja_movimiento_id " &
                                           " LEFT JOIN ven_caja_sesiones cs ON cs.id = cm.caja_sesion_id " &
                                           " LEFT JOIN cat_cajas cc ON cc.id = cs.caja_id" &
                                           " LEFT JOIN sis_usuarios u ON u.id = p.usuario_id WHERE p.prenomina_id=@p ORDER BY p.id DESC", cn)
                cmd.Parameters.AddWithValue("@p", prenominaId)
                Using dr = cmd.ExecuteReader
                    While dr.Read
                        Dim ab As New AbonoNominaDTO With {.Id = dr.GetInt32(0), .Repositorio = dr.GetString(1),
                            .Importe = dr.GetDecimal(2), .Cancelado = dr.GetBoolean(3), .Fecha = dr.GetDateTime(4),
                            .Usuario = dr.GetString(5)}
                        dto.Abonos.Add(ab)
                        ' Cancelled abonos are still listed but are not added to Pagado.
                        If Not ab.Cancelado Then dto.Pagado += dr.GetDecimal(2)
                    End While
                End Using
            End Using
        End Using
        dto.Pagado = Math.Round(dto.Pagado, 2)
        ' Solo una nómina cerrada tiene saldo por pagar (una abierta se sigue capturando).
        dto.PorPagar = If(dto.Estado.Equals("CERRADA", StringComparison.OrdinalIgnoreCase),
                          Math.Max(0D, dto.Neto - dto.Pagado), 0D)
        Return dto
    End Function

    ' Registra un pago (en abono o el total) desde el módulo de Nóminas: la contraparte de
    ' "dejar por pagar". Cada repositorio elegido genera su propio gasto. Valida contra lo que
    ' la nómina dice que falta: no sobrepagar.
    Public Function PagarNomina(prenominaId As Integer, fuentes As List(Of FuentePagoNominaDTO),
                                usuarioId As Integer) As PagoNominaDTO
        ' At least one positive amount is required. Zero and negative lines are ignored below.
        If fuentes Is Nothing OrElse Not fuentes.Any(Function(f) f.Importe > 0D) Then
            Throw New InvalidOperationException("Elige de donde sale el dinero y cuanto.")
        End If
        Dim bitacoraGastos As New List(Of Tuple(Of Long, String))
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Dim sucursalId As Integer, fin As Date, inicio As Date, empleados As Integer
                Dim estado As String, neto As Decimal, pagado As Decimal, porPagar As Decimal, quedoPorPagar As Boolean
                ' FOR UPDATE serializes this with other abonos, closes and ValidarPagoDesdeCaja on
                ' the same row, so the sum of pagos read below stays valid until commit.
                Using cmd As New NpgsqlCommand("SELECT estado, total_neto, sucursal_id, fecha_inicio, fecha_fin, empleados, COALESCE(cerrada_por_pagar,false) FROM nom_prenominas WHERE id=@p FOR UPDATE", cn, tx)
                    cmd.Parameters.AddWithValue("@p", prenominaId)
                    Using dr = cmd.ExecuteReader
                        If Not dr.Read Then Throw New InvalidOperationException("La prenomina no existe.")
                        estado = dr.GetString(0)
                        neto = Math.Round(dr.GetDecimal(1), 2)
                        sucursalId = dr.GetInt32(2)
                        inicio = dr.GetDateTime(3)
                        fin = dr.GetDateTime(4)
                        empleados = dr.GetInt32(5)
                        quedoPorPagar = dr.GetBoolean(6)
                    End Using
                End Using
                If Not estado.Equals("CERRADA", StringComparison.OrdinalIgnoreCase) Then
                    Throw New InvalidOperationException("Solo se paga una nomina cerrada.")
                End If
                If Not quedoPorPagar Then
                    Throw New InvalidOperationException("Esa nomina no quedo por pagar al cerrarse (se pago al cerrar): no se registran abonos.")
                End If
                Using cmd As New NpgsqlCommand("SELECT COALESCE(SUM(importe),0) FROM nom_prenomina_pagos WHERE prenomina_id=@p AND NOT cancelado", cn, tx)
                    cmd.Parameters.AddWithValue("@p", prenominaId)
                    pagado = Convert.ToDecimal(cmd.ExecuteScalar())
                End Using
                ' Pagado comes from the sum as stored. Only the difference is rounded before the
                ' comparison.
                porPagar = Math.Round(neto - pagado, 2)
                ' Zero or a negative remainder means fully paid. Any new abono is refused.
                If porPagar <= 0D Then
                    Throw New InvalidOperationException("Esta nomina ya esta pagada completa.")
                End If

                Dim porRepositorio As New SortedDictionary(Of Integer, Decimal)
                For Each f In fuentes
                    If f.Importe > 0D Then
                        ' Each amount is rounded to cents before summing, and duplicate
                        ' repositories merge into one gasto. 200 + 300 for the same repository
                        ' becomes a single 500.
                        porRepositorio(f.RepositorioId) = If(porRepositorio.ContainsKey(f.RepositorioId), porRepositorio(f.RepositorioId), 0D) + Math.Round(f.Importe, 2)
                    End If
                Next
                Dim abonoTotal As Decimal = porRepositorio.Values.Sum()
                ' Only an upper bound is enforced, so partial abonos are allowed. Example: neto
                ' 1000, pagado 600. An abono of 400 is accepted, 400.01 is rejected.
                If abonoTotal > porPagar Then
                    Throw New InvalidOperationException("El abono (" & FormatoPos.Moneda(abonoTotal) & ") es mayor a lo que falta por pagar (" & FormatoPos.Moneda(porPagar) & ").")
                End If
                Dim concepto As String = "Nomina " & inicio.ToString(FormatoPos.FormatoFecha) & " - " & fin.ToString(FormatoPos.FormatoFecha) & " (" & empleados & " empleados) abono"
                Dim conceptoGastoId As Integer = ConceptoGastoPagoNomina(cn, tx)
                For Each kv In porRepositorio
                    Dim docMsg As String = ""
                    Dim gastoDocId As Long = GastosPos.RegistrarGastoEnTransaccion(cn, tx, conceptoGastoId, kv.Key, sucursalId, usuarioId, kv.Value, "Nomina", concepto, docMsg, Nothing, Nothing, False, CasillasInicialesPos.ValorInicial(ClavePagarDeCualquierRepositorio))
                    Using cmd As New NpgsqlCommand("INSERT INTO nom_prenomina_pagos (prenomina_id, repositorio_id, documento_id, importe, usuario_id) VALUES (@p,@r,@d,@i,@u)", cn, tx)
                        cmd.Parameters.AddWithValue("@p", prenominaId)
                        cmd.Parameters.AddWithValue("@r", kv.Key)
                        cmd.Parameters.AddWithValue("@d", gastoDocId)
                        cmd.Parameters.AddWithValue("@i", kv.Value)
                        cmd.Parameters.AddWithValue("@u", If(usuarioId > 0, CObj(usuarioId), DBNull.Value))
                        cmd.ExecuteNonQuery()
                    End Using
                    bitacoraGastos.Add(Tuple.Create(gastoDocId, docMsg))
                Next
                tx.Commit()
            End Using
        End Using
        ' Los cobros ya son retiros normales: reportables, no cuentan para el balance.
        For Each movGasto In bitacoraGastos
            Bitacora.RegistrarBitacora("GASTO", "documentos", movGasto.Item1, movGasto.Item2)
        Next
        ' The summary is read on a new connection after the commit, so it reflects the abonos just
        ' written.
        Return EstadoPago(prenominaId)
    End Function

    ' Las cerradas-por-pagar de la caja del turno: la caja "recibe" estas nóminas y las paga.
    ' Solo las de la sucursal del turno (o matriz). Se calculan en vivo: se pagan con varios tickets.
    Public Function NominasPorPagarDeSesion(cajaSesionId As Long) As List(Of NominaPorPagarDTO)
        NominasPorPagarDeSesion = New List(Of NominaPorPagarDTO)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Joining on the session means an unknown cajaSesionId returns an empty list.
            ' Prenóminas with sucursal 0 or NULL appear in every caja.
            Using cmd As New NpgsqlCommand("SELECT p.id, p.fecha_inicio, p.fecha_fin, p.empleados, p.total_neto," &
                                           "        COALESCE((SELECT SUM(g.importe) FROM nom_prenomina_pagos g WHERE g.prenomina_id = p.id AND NOT g.cancelado),0)" &
                                           " FROM nom_prenominas p JOIN ven_caja_sesiones s ON s.id = @s" &
                                           " WHERE p.estado = 'CERRADA' AND COALESCE(p.cerrada_por_pagar,false)" &
                                           "   AND (p.sucursal_id = s.sucursal_id OR COALESCE(p.sucursal_id,0) = 0)" &
                                           " ORDER BY p.fecha_fin DESC, p.id DESC", cn)
                cmd.Parameters.AddWithValue("@s", cajaSesionId)
                Using dr = cmd.ExecuteReader
                    While dr.Read
                        Dim n As New NominaPorPagarDTO With {.PrenominaId = dr.GetInt32(0),
                            .FechaInicio = dr.GetDateTime(1), .FechaFin = dr.GetDateTime(2),
                            .Empleados = dr.GetInt32(3), .Neto = Math.Round(dr.GetDecimal(4), 2),
                            .Pagado = Math.Round(dr.GetDecimal(5), 2)}
                        ' Neto and pagado are rounded to cents before the subtraction, and the
                        ' result is clamped at zero.
                        n.PorPagar = Math.Max(0D, n.Neto - n.Pagado)
                        n.Periodo = n.FechaInicio.ToString(FormatoPos.FormatoFecha) & " - " & n.FechaFin.ToString(FormatoPos.FormatoFecha)
                        ' Fully paid nóminas are filtered out here rather than in the SQL, since
                        ' pagado is computed per row.
                        If n.PorPagar > 0D Then NominasPorPagarDeSesion.Add(n)
                    End While
                End Using
            End Using
        End Using
    End Function

    ' Valida que una prenómina siga pagable desde la caja del turno y arma la nota del gasto.
    ' Bloquea la fila para cubrir la condición de carrera: un admin la puede reabrir mientras
    ' la caja la está pagando. Se llama DENTRO de la transacción que registra el egreso, y el
    ' importe no puede pasar de lo que falta por pagar.
    Friend Function ValidarPagoDesdeCaja(cn As NpgsqlConnection, tx As NpgsqlTransaction, prenominaId As Integer,
                                         sucursalTurno As Integer, importe As Decimal, nota As String) As String
        Dim estado As String, neto As Decimal, sucursalId As Integer
        Dim inicio As Date, fin As Date, empleados As Integer, porPagar As Boolean
        Using cmd As New NpgsqlCommand("SELECT estado, total_neto, COALESCE(sucursal_id,0), fecha_inicio, fecha_fin, empleados, COALESCE(cerrada_por_pagar,false) FROM nom_prenominas WHERE id=@p FOR UPDATE", cn, tx)
            cmd.Parameters.AddWithValue("@p", prenominaId)
            Using dr = cmd.ExecuteReader
                If Not dr.Read Then Throw New InvalidOperationException("La nomina elegida ya no existe.")
                estado = dr.GetString(0)
                neto = Math.Round(dr.GetDecimal(1), 2)
                sucursalId = dr.GetInt32(2)
                inicio = dr.GetDateTime(3)
                fin = dr.GetDateTime(4)
                empleados = dr.GetInt32(5)
                porPagar = dr.GetBoolean(6)
            End Using
        End Using
        If Not estado.Equals("CERRADA", StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("Esa nomina ya no esta cerrada (la reabrieron): no se paga hasta que la vuelvan a cerrar.")
        End If
        If Not porPagar Then
            Throw New InvalidOperationException("Esa nomina no quedo por pagar al cerrarse (se pago al cerrar): desde la caja no se paga.")
        End If
        ' A nómina with sucursal 0 can be paid from any caja. Otherwise the turno must belong to
        ' the same sucursal.
        If sucursalId <> 0 AndAlso sucursalId <> sucursalTurno Then
            Throw New InvalidOperationException("Esa nomina es de otra sucursal: se paga desde una caja de esa sucursal.")
        End If

        Dim pagado As Decimal
        Using cmd As New NpgsqlCommand("SELECT COALESCE(SUM(importe),0) FROM nom_prenomina_pagos WHERE prenomina_id=@p AND NOT cancelado", cn, tx)
            cmd.Parameters.AddWithValue("@p", prenominaId)
            pagado = Convert.ToDecimal(cmd.ExecuteScalar())
        End Using
        Dim porPagarDec As Decimal = Math.Round(neto - pagado, 2)
        If porPagarDec <= 0D Then
            Throw New InvalidOperationException("Esa nomina ya esta pagada completa.")
        End If
        ' The importe is compared after rounding to cents. Example: porPagar 1000.00 with importe
        ' 1000.004 passes, but 1000.01 is rejected.
        If Math.Round(importe, 2) > porPagarDec Then
            Throw New InvalidOperationException("Le faltan " & FormatoPos.MonedaConSigno(porPagarDec) & " a esa nomina: no se puede pagar " & FormatoPos.MonedaConSigno(importe) & ".")
        End If
        ' Partial payments note the remainder. Example: porPagar 1000 and importe 400 give "abono,
        ' quedan" 600. An exact payment adds nothing.
        Dim msg As String = "Nomina " & inicio.ToString(FormatoPos.FormatoFecha) & " - " & fin.ToString(FormatoPos.FormatoFecha) & " (" & empleados & " empleados)" & If(Math.Round(importe, 2) < porPagarDec, " abono, quedan " & FormatoPos.MonedaConSigno(porPagarDec - Math.Round(importe, 2)), "")
        If Not String.IsNullOrWhiteSpace(nota) Then msg &= ": " & nota.Trim()
        ' The note is cut to its first 200 characters.
        Return Left(msg, 200)
    End Function

    ' El puente del cobro desde caja: el egreso ya registrado (dentro de la misma transacción)
    ' queda ligado a la prenómina como un pago.
    Friend Sub LigarPagoDesdeCaja(cn As NpgsqlConnection, tx As NpgsqlTransaction, prenominaId As Integer,
                                  movimientoId As Long, importe As Decimal, usuarioId As Integer)
        ' Must run inside the same transaction as ValidarPagoDesdeCaja, whose row lock keeps the
        ' validated balance current. Repository and documento are NULL, and only
        ' caja_movimiento_id links the pago to the caja egreso, which is how EstadoPago labels it.
        Using cmd As New NpgsqlCommand("INSERT INTO nom_prenomina_pagos (prenomina_id, repositorio_id, documento_id, caja_movimiento_id, importe, usuario_id) VALUES (@p, NULL, NULL, @m, @i, @u)", cn, tx)
            cmd.Parameters.AddWithValue("@p", prenominaId)
            cmd.Parameters.AddWithValue("@m", movimientoId)
            cmd.Parameters.AddWithValue("@i", Math.Round(importe, 2))
            cmd.Parameters.AddWithValue("@u", If(usuarioId > 0, CObj(usuarioId), DBNull.Value))
            cmd.ExecuteNonQuery()
        End Using
    End Sub
#End Region

End Module
