Imports Npgsql

''' <summary>
''' Conciliacion del estado de cuenta contra los movimientos de tesoreria
''' registrados por fecha.
''' 
''' Lo que el banco ve:
'''   - Los DEPOSITOS de tarjeta: una venta con tarjeta se acredita neta
'''     (monto menos comision). Para conciliar, los movimientos de venta con
'''     tarjeta y los reversos se agrupan por dia en un unico abono neto
'''     (suma algebraica segun la naturaleza de cada movimiento).
'''   - El resto de los movimientos se revisa linea por linea, cada uno con
'''     su naturaleza (ingreso o egreso).
''' 
''' Dos fases:
'''   1. Agrupar y sugerir pareja: monto identico (+/- 1 peso) y dias de
'''      desfase dentro del limite indicado.
'''   2. Confirmacion.
''' </summary>
Public Module ConciliacionBancariaPos

    ''' <summary>Dias de desfase permitidos por defecto entre la fecha del
    ''' movimiento y la fecha de la linea del banco.</summary>
    Public Const DiasDesfaseDefault As Integer = 3

    ''' <summary>Tolerancia de importe para aceptar una pareja: un peso.</summary>
    Public Const ToleranciaImporte As Decimal = 1D

    ''' <summary>
    ''' Agrupa, por dia dentro del rango, los movimientos pendientes de tarjeta
    ''' en un unico abono neto por dia (venta menos comision). Los demas
    ''' movimientos se devuelven uno por uno para conciliarlos contra el estado
    ''' de cuenta.
    ''' </summary>
    Public Function ObtenerGrupos(repositorioId As Integer, desde As DateTime, hasta As DateTime) As List(Of GrupoConciliacionDTO)
        Dim lista As New List(Of GrupoConciliacionDTO)
        Using conexion As NpgsqlConnection = ObtenerConexion()
            conexion.Open()

            ' The range is half-open on the timestamp, so every movement on the day of hasta is
            ' included, up to but not including midnight of the next day. Only movements not yet
            ' reconciled are listed, so confirmed ones drop out of later runs.
            Dim rangos As String = " AND m.fecha >= @desde AND m.fecha < (@hasta + INTERVAL '1 DAY')" &
                                   " AND m.repositorio_id = @rep AND m.conciliado = false"

            ' 1) Depositos de tarjeta: agrupados por dia, neto. Se acumula en un
            ' diccionario para sumar reversos que caigan el mismo dia.
            Dim netoPorDia As New Dictionary(Of Date, (Neto As Decimal, Cuenta As Integer, Ids As List(Of Long)))
            Using cmd As New NpgsqlCommand("SELECT DATE(m.fecha) dia, m.id, m.tipo_movimiento, m.naturaleza, m.importe" & vbCrLf &
                                           "FROM tes_movimientos_tesoreria m" & vbCrLf &
                                           "WHERE m.tipo_movimiento IN ('VENTA_NO_EFECTIVO','REVERSO_VENTA_NO_EFECTIVO','COMISION_TERMINAL','REVERSO_COMISION_TERMINAL')" & rangos & vbCrLf &
                                           "ORDER BY m.fecha, m.id", conexion)
                cmd.Parameters.AddWithValue("@rep", repositorioId)
                cmd.Parameters.AddWithValue("@desde", desde.Date)
                cmd.Parameters.AddWithValue("@hasta", hasta.Date)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader(CommandBehavior.Default)
                    While dr.Read()
                        Dim dia As Date = dr.GetDateTime(0).Date
                        ' Any naturaleza other than "INGRESO" is counted as an outflow.
                        Dim signo As Decimal = If(dr.GetString(3) = "INGRESO", 1D, -1D)
                        If Not netoPorDia.ContainsKey(dia) Then
                            netoPorDia(dia) = (0D, 0, New List(Of Long))
                        End If
                        Dim acum = netoPorDia(dia)
                        acum.Ids.Add(dr.GetInt64(1))
                        ' The tuple is a value type, so the updated copy must be written back to
                        ' the dictionary. Ids is a shared list, so the Add above already applies.
                        ' Example: a sale of 1000 INGRESO and a commission of 30 EGRESO on the
                        ' same day give a net of 970 over 2 movements.
                        netoPorDia(dia) = (acum.Neto + dr.GetDecimal(4) * signo, acum.Cuenta + 1, acum.Ids)
                    End While
                End Using
            End Using

            For Each par In netoPorDia
                If par.Value.Neto = 0 AndAlso par.Value.Cuenta = 0 Then Continue For
                lista.Add(New GrupoConciliacionDTO With {
                    .Tipo = "DEPOSITO_TARJETA",
                    .Fecha = par.Key,
                    .Importe = par.Value.Neto,
                    .Movimientos = par.Value.Cuenta,
                    .Descripcion = "Deposito neto de tarjeta del " & par.Key.ToString(FormatoPos.FormatoFecha) & " (" & par.Value.Cuenta & " movimiento(s), bruto menos comision)",
                    .MovimientoIds = par.Value.Ids})
            Next

            ' 2) Resto de movimientos: cada uno es su propio renglon a verificar
            ' contra el estado de cuenta, positivo si ingresa y negativo si sale.
            Using cmd As New NpgsqlCommand("SELECT m.id, DATE(m.fecha), m.tipo_movimiento, m.naturaleza, m.importe, COALESCE(m.concepto,'')" & vbCrLf &
                                           "FROM tes_movimientos_tesoreria m" & vbCrLf &
                                           "WHERE m.tipo_movimiento NOT IN ('VENTA_NO_EFECTIVO','REVERSO_VENTA_NO_EFECTIVO','COMISION_TERMINAL','REVERSO_COMISION_TERMINAL')" & rangos & vbCrLf &
                                           "ORDER BY m.fecha, m.id", conexion)
                cmd.Parameters.AddWithValue("@rep", repositorioId)
                cmd.Parameters.AddWithValue("@desde", desde.Date)
                cmd.Parameters.AddWithValue("@hasta", hasta.Date)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader(CommandBehavior.Default)
                    While dr.Read()
                        Dim signo As Decimal = If(dr.GetString(3) = "INGRESO", 1D, -1D)
                        Dim g As New GrupoConciliacionDTO With {
                            .Tipo = "MOVIMIENTO",
                            .Fecha = dr.GetDateTime(1).Date,
                            .Importe = dr.GetDecimal(4) * signo,
                            .Movimientos = 1,
                            .Descripcion = dr.GetString(2) & If(dr.GetString(5) = "", "", " - " & dr.GetString(5))}
                        g.MovimientoIds.Add(dr.GetInt64(0))
                        lista.Add(g)
                    End While
                End Using
            End Using
        End Using

        ' This order matters for matching. On the same day, card deposits come before single
        ' movements. Within equal keys the stable sort keeps the query order (fecha, id).
        ' Emparejar gives ties to the lowest index, so this order decides which group wins a tie.
        Return lista.OrderBy(Function(g) g.Fecha).ThenBy(Function(g) g.Tipo).ToList()
    End Function

    ''' <summary>Version tabular de ObtenerGrupos, para presentar la lista.
    ''' Columnas: tipo, fecha, descripcion, movimientos, importe.</summary>
    Public Function ObtenerGruposTabla(repositorioId As Integer, desde As DateTime, hasta As DateTime) As DataTable
        Dim tabla As New DataTable()
        tabla.Columns.Add("tipo", GetType(String))
        tabla.Columns.Add("fecha", GetType(Date))
        tabla.Columns.Add("descripcion", GetType(String))
        tabla.Columns.Add("movimientos", GetType(Integer))
        tabla.Columns.Add("importe", GetType(Decimal))

        For Each g In ObtenerGrupos(repositorioId, desde, hasta)
            tabla.Rows.Add(g.Tipo, g.Fecha, g.Descripcion, g.Movimientos, g.Importe)
        Next

        Return tabla
    End Function

    ''' <summary>
    ''' Fase 1 de la conciliacion: empareja los grupos contra las lineas del
    ''' estado de cuenta por monto identico (tolerancia un peso) y menor desfase.
    ''' NO escribe nada en la base: presenta las parejas encontradas y deja la
    ''' confirmacion a la fase siguiente.
    ''' </summary>
    Public Function Emparejar(repositorioId As Integer, desde As DateTime, hasta As DateTime,
                              lineas As List(Of LineaEstadoCuentaDTO), Optional diasDesfase As Integer = DiasDesfaseDefault) As ResultadoEmparejadoDTO
        Dim res As New ResultadoEmparejadoDTO()
        Dim grupos As List(Of GrupoConciliacionDTO) = ObtenerGrupos(repositorioId, desde, hasta)
        ' This holds indexes into grupos, so each group can pair with at most one bank line.
        Dim gruposOcupados As New HashSet(Of Integer)

        ' A null list of lines is treated as empty. Lines are taken in date order, and the first
        ' one to claim a group keeps it. Later lines cannot take that group back.
        For Each linea In If(lineas, New List(Of LineaEstadoCuentaDTO)()).OrderBy(Function(l) l.Fecha)
            Dim mejorIndice As Integer = -1
            Dim mejorDesfase As Integer = Integer.MaxValue
            For i As Integer = 0 To grupos.Count - 1
                If gruposOcupados.Contains(i) Then Continue For
                ' This is positive when the bank line is dated after the movement. A bank line
                ' dated before its group is never paired.
                Dim despues As Integer = CInt((linea.Fecha.Date - grupos(i).Fecha.Date).TotalDays)
                ' Both limits are inclusive. For example, with the default of 3 days and 1 peso, a
                ' 1000 group pairs with a 999.00 line posted 3 days later. The strict < keeps the
                ' first group found when two have the same offset.
                If despues >= 0 AndAlso despues <= diasDesfase AndAlso
                   Math.Abs(grupos(i).Importe - linea.Importe) <= ToleranciaImporte AndAlso
                   despues < mejorDesfase Then
                    mejorIndice = i
                    mejorDesfase = despues
                End If
            Next

            If mejorIndice >= 0 Then
                gruposOcupados.Add(mejorIndice)
                res.Emparejados.Add(New ParejaConciliacionDTO With {
                    .Grupo = grupos(mejorIndice),
                    .Linea = linea,
                    .Diferencia = linea.Importe - grupos(mejorIndice).Importe,
                    .DiasDesfase = mejorDesfase})
                ' This adds the bank amount, not the system amount. The difference between the two
                ' is kept per pair.
                res.ImporteEmparejado += linea.Importe
                res.MovimientosConciliados += grupos(mejorIndice).Movimientos
            Else
                res.LineasSinPareja.Add(linea)
            End If
        Next

        For i As Integer = 0 To grupos.Count - 1
            If Not gruposOcupados.Contains(i) Then
                res.GruposSinPareja.Add(grupos(i))
            End If
        Next

        Return res
    End Function

    ''' <summary>
    ''' Fase 2 (confirmacion): inserta en tes_conciliaciones cada pareja con su
    ''' diferencia y referencia del banco, en una sola transaccion, y marca sus
    ''' movimientos como conciliados. Devuelve el resultado del emparejado.
    ''' </summary>
    Public Function EmparejarYConciliar(repositorioId As Integer, desde As DateTime, hasta As DateTime,
                                        lineas As List(Of LineaEstadoCuentaDTO), usuarioId As Integer,
                                        Optional diasDesfase As Integer = DiasDesfaseDefault) As ResultadoEmparejadoDTO

        ' Matching is run again against the movements pending now. The confirmed pairs are those
        ' computed at this moment, not an earlier preview.
        Dim resultado As ResultadoEmparejadoDTO = Emparejar(repositorioId, desde, hasta, lineas, diasDesfase)
        ' When nothing matched, no transaction is opened and no log entry is written.
        If resultado.Emparejados.Count = 0 Then Return resultado

        Using conexion As NpgsqlConnection = ObtenerConexion()
            conexion.Open()
            Using tx As NpgsqlTransaction = conexion.BeginTransaction()
                Try
                    For Each par In resultado.Emparejados
                        Dim conciliacionId As Integer
                        Using cmd As New NpgsqlCommand("INSERT INTO tes_conciliaciones (repositorio_id, tipo_grupo, fecha_grupo, importe_sistema, importe_banco, diferencia, referencia_banco, movimientos, usuario_id)" &
                                                       " VALUES (@rep,@tipo,@fecha,@sis,@ban,@dif,@ref,@movs,@usr)", conexion)
                            ' Every command is bound to tx, so all inserts and updates commit or
                            ' roll back together.
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@rep", repositorioId)
                            cmd.Parameters.AddWithValue("@tipo", par.Grupo.Tipo)
                            cmd.Parameters.AddWithValue("@fecha", par.Grupo.Fecha.Date)
                            cmd.Parameters.AddWithValue("@sis", par.Grupo.Importe)
                            cmd.Parameters.AddWithValue("@ban", par.Linea.Importe)
                            cmd.Parameters.AddWithValue("@dif", par.Diferencia)
                            cmd.Parameters.AddWithValue("@ref", If(String.IsNullOrWhiteSpace(par.Linea.Referencia), DirectCast(DBNull.Value, Object), par.Linea.Referencia))
                            cmd.Parameters.AddWithValue("@movs", par.Grupo.Movimientos)
                            cmd.Parameters.AddWithValue("@usr", usuarioId)
                            cmd.ExecuteNonQuery()
                            ' This id links the movements updated below to this conciliation row.
                            conciliacionId = Convert.ToInt32(CompatibilidadPg.LastInsertedId(cmd))
                        End Using

                        For Each movId In par.Grupo.MovimientoIds
                            Using cmd As New NpgsqlCommand("UPDATE tes_movimientos_tesoreria SET conciliado=true, fecha_conciliacion=NOW(), conciliacion_id=@conc" &
                                                           " WHERE id=@id AND conciliado=false", conexion)
                                cmd.Transaction = tx
                                cmd.Parameters.AddWithValue("@conc", conciliacionId)
                                cmd.Parameters.AddWithValue("@id", movId)
                                cmd.ExecuteNonQuery()
                            End Using
                        Next
                    Next
                    ' The commit happens only after every pair is written. Any exception undoes
                    ' all of them.
                    tx.Commit()
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using

        ' The log is written after the commit and outside the transaction. If logging fails, the
        ' reconciliation stays committed.
        RegistrarBitacora("CONCILIAR_BANCO", "tes_conciliaciones", repositorioId, resultado.Emparejados.Count & " grupo(s) conciliado(s), " & resultado.MovimientosConciliados & " movimiento(s), " & resultado.LineasSinPareja.Count & " renglon(es) del banco sin pareja")
        Return resultado
    End Function

    ''' <summary>
    ''' Deshace una conciliacion: libera los movimientos que conciliaba y borra
    ''' el registro, de modo que vuelven a aparecer pendientes.
    ''' </summary>
    Public Sub Deshacer(conciliacionId As Integer, usuarioId As Integer)
        Using conexion As NpgsqlConnection = ObtenerConexion()
            conexion.Open()
            Using tx As NpgsqlTransaction = conexion.BeginTransaction()
                Try
                    ' Both statements share one transaction, so movements are never left pointing
                    ' at a deleted conciliation. An unknown id affects zero rows without error,
                    ' and the log entry is still written.
                    Using cmd As New NpgsqlCommand("UPDATE tes_movimientos_tesoreria SET conciliado=false, fecha_conciliacion=NULL, conciliacion_id=NULL WHERE conciliacion_id=@id", conexion)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", conciliacionId)
                        cmd.ExecuteNonQuery()
                    End Using
                    Using cmd As New NpgsqlCommand("DELETE FROM tes_conciliaciones WHERE id=@id", conexion)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", conciliacionId)
                        cmd.ExecuteNonQuery()
                    End Using
                    tx.Commit()
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using

        ' The logged entity is the conciliation id. The user appears only in the text.
        RegistrarBitacora("DESHACER_CONCILIACION", "tes_conciliaciones", conciliacionId, "Usuario " & usuarioId)
    End Sub

    ''' <summary>Grupos conciliados dentro de la sucursal y el rango.</summary>
    Public Function ObtenerHistorial(repositorioId As Integer, desde As DateTime, hasta As DateTime) As DataTable
        Dim dt As New DataTable()
        Using conexion As NpgsqlConnection = ObtenerConexion()
            conexion.Open()
            ' BETWEEN includes both ends. fecha_grupo is stored as a date only, so the whole day
            ' of hasta is included. The LEFT JOIN keeps rows whose user no longer exists, with an
            ' empty name.
            Using da As New NpgsqlDataAdapter("SELECT c.id, c.fecha_grupo, c.tipo_grupo, c.movimientos, c.importe_sistema, c.importe_banco, c.diferencia," & vbCrLf &
                                              "       COALESCE(c.referencia_banco,'') referencia, COALESCE(u.nombre,'') usuario, c.fecha conciliado_el" & vbCrLf &
                                              "FROM tes_conciliaciones c LEFT JOIN sis_usuarios u ON u.id = c.usuario_id" & vbCrLf &
                                              "WHERE c.repositorio_id = @rep AND c.fecha_grupo BETWEEN @desde AND @hasta" & vbCrLf &
                                              "ORDER BY c.fecha_grupo, c.id", conexion)
                da.SelectCommand.Parameters.AddWithValue("@rep", repositorioId)
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function
End Module
