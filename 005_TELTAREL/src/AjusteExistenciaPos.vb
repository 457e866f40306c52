' Applies a physical inventory count to one warehouse. BuscarArticulos builds rows with the system
' stock, and UnidadesDeArticulo supplies the unit id and equivalence to base a row may be counted
' in. Aplicar converts each counted quantity to base units and posts only the difference through
' InventarioPos. All rows go through one transaction, and the log entry is written once it
' commits.
Imports Npgsql

''' <summary>
''' Ajuste de existencia (inventario fisico). Compara lo capturado contra la
''' existencia del sistema y aplica SOLO la diferencia como movimiento: entrada
''' si faltaba mercancia, salida si hay de mas.
''' </summary>
Public Module AjusteExistenciaPos

    ''' <summary>Busca articulos activos y los arma como renglon de ajuste.</summary>
    Public Function BuscarArticulos(almacenId As Integer, filtro As String, Optional tope As Integer = 200) As List(Of AjusteRenglonDTO)
        Dim lista As New List(Of AjusteRenglonDTO)
        ' Wrapping the filter in % makes ILIKE a substring match; a null or blank filter becomes
        ' "%%", which matches any article whose code or description is not null.
        Dim f = "%" & (If(filtro, "")).Trim() & "%"
        Using cn = ObtenerConexion()
            cn.Open()
            ' The stock subquery falls back to 0 when the article has no row for this warehouse,
            ' and a null activo counts as active; at most tope rows come back, ordered by
            ' description.
            Using cmd As New NpgsqlCommand(
                "SELECT a.id, COALESCE(a.codigo,''), COALESCE(a.descripcion,''), " &
                "       COALESCE((SELECT e.existencia FROM cat_existencias_articulo e " &
                "WHERE e.articulo_id=a.id AND e.almacen_id=@alm),0) " &
                "  FROM cat_articulos a " &
                " WHERE COALESCE(a.activo,true) " &
                "   AND (a.codigo ILIKE @f OR a.descripcion ILIKE @f) " &
                " ORDER BY a.descripcion LIMIT @tope", cn)
                cmd.Parameters.AddWithValue("@alm", almacenId)
                cmd.Parameters.AddWithValue("@f", f)
                cmd.Parameters.AddWithValue("@tope", tope)
                Using rd = cmd.ExecuteReader
                    While rd.Read
                        ' ExistenciaReal starts equal to the system stock and Equivalencia keeps
                        ' its default of 1, so a row left untouched gives a zero difference in
                        ' Aplicar and moves nothing.
                        lista.Add(New AjusteRenglonDTO With {
                            .ArticuloId = rd.GetInt32(0),
                            .Codigo = rd.GetString(1),
                            .Descripcion = rd.GetString(2),
                            .ExistenciaSistema = rd.GetDecimal(3),
                            .ExistenciaReal = rd.GetDecimal(3)
                        })
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>Las unidades de captura de un articulo: siempre incluye la base (equivalencia 1); la alterna si esta configurada.</summary>
    Public Function UnidadesDeArticulo(articuloId As Integer) As List(Of AjusteRenglonDTO)
        Dim lista As New List(Of AjusteRenglonDTO)
        Using cn = ObtenerConexion()
            cn.Open()
            ' The LEFT JOINs keep the article row even when either unit id has no match, so base
            ' and alternate descriptions fall back to 'Base' and '' respectively.
            Using cmd As New NpgsqlCommand(
                "SELECT COALESCE(ub.descripcion, ub.codigo, 'Base') base_desc, a.unidad_base_id, " &
                "       a.unidad_alterna_id, COALESCE(ua.descripcion, ua.codigo, '') alt_desc, " &
                "       COALESCE(a.presentacion_factor, 0) factor " &
                "  FROM cat_articulos a " &
                "  LEFT JOIN cat_unidades_medida ub ON ub.id = a.unidad_base_id " &
                "  LEFT JOIN cat_unidades_medida ua ON ua.id = a.unidad_alterna_id " &
                " WHERE a.id=@a", cn)
                cmd.Parameters.AddWithValue("@a", articuloId)
                Using rd = cmd.ExecuteReader
                    If rd.Read Then
                        lista.Add(New AjusteRenglonDTO With {.ArticuloId = articuloId, .UnidadId = If(rd.IsDBNull(1), Nothing, CType(rd.GetInt32(1), Integer?)), .Unidad = rd.GetString(0), .Equivalencia = 1D})
                        ' The alternate unit is offered only when it is set and its factor is
                        ' positive; a null factor becomes 0 and is skipped. With a factor of 12,
                        ' one alternate unit equals 12 base units.
                        If Not rd.IsDBNull(2) AndAlso rd.GetDecimal(4) > 0 Then
                            lista.Add(New AjusteRenglonDTO With {.ArticuloId = articuloId, .UnidadId = CType(rd.GetInt32(2), Integer?), .Unidad = rd.GetString(3), .Equivalencia = rd.GetDecimal(4)})
                        End If
                    End If
                End Using
            End Using
        End Using
        ' An unknown article id still yields one Base option with no unit id and equivalence 1.
        If lista.Count = 0 Then lista.Add(New AjusteRenglonDTO With {.ArticuloId = articuloId, .Unidad = "Base", .Equivalencia = 1D})
        Return lista
    End Function

    ''' <summary>
    ''' Compara renglon a renglon lo capturado (en su unidad) contra el sistema
    ''' (en base) y aplica SOLO la diferencia: entrada si faltaba, salida si de
    ''' mas. Lo que ya cuadra no mueve nada. Todo en una transaccion y en la
    ''' bitacora.
    ''' </summary>
    Public Function Aplicar(almacenId As Integer, renglones As List(Of AjusteRenglonDTO),
                             concepto As String, usuarioId As Integer) As List(Of AjusteResultadoDTO)
        Dim resultados As New List(Of AjusteResultadoDTO)
        ' Empty or null input returns an empty list without opening a connection or writing the
        ' log.
        If renglones Is Nothing OrElse renglones.Count = 0 Then Return resultados
        Dim conc = If(String.IsNullOrWhiteSpace(concepto), "Ajuste de existencia", concepto.Trim())

        Using cn = ObtenerConexion()
            cn.Open()
            Using trans = cn.BeginTransaction()
                Try
                    For Each r In renglones
                        ' A zero or negative equivalence is treated as 1 so the conversion never
                        ' zeroes or flips the count.
                        Dim factor = If(r.Equivalencia <= 0, 1D, r.Equivalencia)
                        ' Example: 3 counted at equivalence 12 against system 30 gives 36 - 30 =
                        ' 6, an entry of 6; 2 counted gives 24 - 30 = -6, an exit of 6.
                        Dim diferenciaBase = r.ExistenciaReal * factor - r.ExistenciaSistema
                        Dim res As New AjusteResultadoDTO With {.Codigo = r.Codigo, .Diferencia = diferenciaBase}

                        If diferenciaBase > 0 Then
                            res.DocumentoId = InventarioPos.RegistrarEntrada(cn, trans, r.ArticuloId,
                                almacenId, diferenciaBase, 0, "IE0301", Nothing, Nothing,
                                conc, usuarioId, r.UnidadId, r.ExistenciaReal, True, Nothing)
                            res.Movimiento = "ENTRADA"
                        ElseIf diferenciaBase < 0 Then
                            ' The difference is negated so the exit quantity is passed as a
                            ' positive number.
                            res.DocumentoId = InventarioPos.RegistrarSalida(cn, trans, r.ArticuloId,
                                almacenId, -diferenciaBase, "IS0301", Nothing, Nothing,
                                conc, usuarioId, r.UnidadId, r.ExistenciaReal, True, Nothing, False)
                            res.Movimiento = "SALIDA"
                        End If
                        resultados.Add(res)
                    Next
                    ' Commit runs only after every row posts; any failure rolls back all
                    ' movements, so no row is applied alone.
                    trans.Commit()
                Catch
                    trans.Rollback()
                    Throw
                End Try
            End Using
        End Using

        Dim ajustados = resultados.Where(Function(x) x.Movimiento <> "SIN_CAMBIO").Count
        ' The log entry is written after the commit, so an error here reaches the caller while the
        ' movements stay applied.
        RegistrarBitacora("AJUSTE_EXISTENCIA", "inv_movimientos", almacenId,
            renglones.Count & " articulo(s) revisados, " & ajustados & " ajustado(s). " & conc)
        Return resultados
    End Function

End Module
