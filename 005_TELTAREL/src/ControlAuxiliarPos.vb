Imports Npgsql

''' <summary>Helper para capturar y validar el desglose de inventario
''' auxiliar (serie / lote / pedimento / ubicacion / talla / modelo /
''' color) desde el Punto de Venta.</summary>
''' <remarks>Cuando un articulo tiene cualquiera de sus 4 control_xxx activado en
''' <c>cat_articulos</c>, el cliente debe mandar la lista completa de
''' piezas (<see cref="DesgloseAuxiliarDTO"/>) que componen la cantidad
''' vendida. El backend valida que:
'''     1) la suma del desglose = cantidad del renglon (tolerancia
'''        0.0005),
'''     2) nunca dupliquemos una misma serie,
'''     3) no re-entremos una serie que ya tiene existencia (etiqueta
'''        unica),
'''     4) en salidas, haya existencia suficiente en la combinacion
'''        completa (serie + lote + pedimento + ubicacion + talla +
'''        modelo + color).</remarks>
Public Module ControlAuxiliarPos

    ''' <summary>Determina si un articulo requiere captura de
    ''' desglose (al menos 1 de los 4 control_xxx esta en TRUE).</summary>
    Public Function RequiereControlAuxiliar(cn As NpgsqlConnection, tx As NpgsqlTransaction, articuloId As Integer) As Boolean
        ' The four flags are the only trigger. A NULL in any of them makes Convert.ToBoolean throw
        ' instead of reading as False.
        Using cmd As New NpgsqlCommand("SELECT controla_serie, controla_lote, controla_ubicacion, controla_talla_modelo_color FROM cat_articulos WHERE id=@a", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@a", articuloId)
            Using rd = cmd.ExecuteReader()
                ' An article id with no row counts as not controlled, so ValidarYAplicar returns
                ' without checking or writing anything.
                If Not rd.Read() Then Return False
                Return Convert.ToBoolean(rd.GetValue(0)) OrElse
                       Convert.ToBoolean(rd.GetValue(1)) OrElse
                       Convert.ToBoolean(rd.GetValue(2)) OrElse
                       Convert.ToBoolean(rd.GetValue(3))
            End Using
        End Using
    End Function

    ''' <summary>Atajo que abre su propia conexion.</summary>
    Public Function RequiereControlAuxiliar(articuloId As Integer) As Boolean
        ' This runs outside any caller transaction, so it cannot see uncommitted changes to
        ' cat_articulos made in another transaction.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Return RequiereControlAuxiliar(cn, Nothing, articuloId)
        End Using
    End Function

    ''' <summary>Valida y aplica el desglose auxiliar al existente:
    ''' primero verificamos que el total del desglose cuadre con
    ''' <paramref name="cantidadLinea"/>, que no existan series duplicadas,
    ''' y luego tocamos cada pieza.</summary>
    ''' <param name="cn">Conexion abierta (misma que usa la transaccion).</param>
    ''' <param name="tx">Transaccion activa.</param>
    ''' <param name="articuloId">Articulo del renglon (ID en
    ''' <c>cat_articulos</c>).</param>
    ''' <param name="almacenId">Almacen que va a salir o entrar.</param>
    ''' <param name="documentoDetalleId">ID del renglon
    ''' <c>ven_documentos_detalle</c> ya insertado.</param>
    ''' <param name="cantidadLinea">Cantidad del renglon (debe coincidir
    ''' con la suma del desglose).</param>
    ''' <param name="desglose">Lista de piezas. Puede ser Nothing cuando
    ''' el articulo no lo requiere.</param>
    ''' <param name="esEntrada">True en entradas (sumamos existencia);
    ''' False en salidas (restamos, falla si no alcanza).</param>
    Public Sub ValidarYAplicar(cn As NpgsqlConnection,
                               tx As NpgsqlTransaction,
                               articuloId As Integer,
                               almacenId As Integer,
                               documentoDetalleId As Long,
                               cantidadLinea As Decimal,
                               desglose As List(Of DesgloseAuxiliarDTO),
                               esEntrada As Boolean)
        ' Articles without control ignore the desglose completely, even when one is sent, and no
        ' auxiliary rows are written.
        If Not RequiereControlAuxiliar(cn, tx, articuloId) Then Return

        If desglose Is Nothing OrElse desglose.Count = 0 Then
            Throw New InvalidOperationException(
                "Este articulo requiere capturar serie/lote/ubicacion/talla-modelo-color -- " &
                "agrega el desglose antes de guardar.")
        End If

        ' (1) La suma del desglose debe coincidir con la cantidad del
        ' renglon. Tolerancia 0.0005 para tolerar redondeo de decimales.
        Dim sumaDesglose = desglose.Sum(Function(d) d.Cantidad)
        ' Example: a line of 2.000 accepts a sum of 1.9996 (difference 0.0004) but rejects 1.999
        ' (difference 0.001).
        If Math.Abs(sumaDesglose - cantidadLinea) > 0.0005D Then
            Throw New InvalidOperationException(
                "El desglose de control auxiliar (" & sumaDesglose.ToString("N3") &
                ") no coincide con la cantidad del renglon (" & cantidadLinea.ToString("N3") & ").")
        End If

        ' (2) Una serie no se puede capturar dos veces en la misma linea.
        '     Hay que agrupar -- el PostgreSQL citext haria case-insensitive,
        '     asi que comparamos normalizando el texto aqui.
        Dim series = desglose.Where(Function(d) Not String.IsNullOrEmpty(d.Serie)) _
                              .GroupBy(Function(d) d.Serie.Trim().ToUpperInvariant())
        ' Only the first repeated serie is reported, and the message shows it as the client sent
        ' it, before trimming.
        Dim dup = series.FirstOrDefault(Function(g) g.Count() > 1)
        If dup IsNot Nothing Then
            Throw New InvalidOperationException(
                "La serie '" & dup.First().Serie & "' esta capturada mas de una vez en el renglon.")
        End If

        ' Checks and writes are interleaved per piece, so a failure on a later piece leaves
        ' earlier rows written in tx. The caller must roll back.
        For Each d In desglose
            ' This is needed besides the sum check, because pieces of 3 and -1 would total 2 and
            ' pass it.
            If d.Cantidad <= 0D Then
                Throw New InvalidOperationException(
                    "Cada renglon de control auxiliar debe tener cantidad mayor a cero.")
            End If
            ' Each serie is one unit, so a line of quantity 3 for a serialised article needs three
            ' separate series.
            If Not String.IsNullOrEmpty(d.Serie) AndAlso d.Cantidad <> 1D Then
                Throw New InvalidOperationException(
                    "El numero de serie '" & d.Serie & "' debe capturarse con cantidad 1.")
            End If

            ' Persistimos el detalle auxiliar.
            Using cmd As New NpgsqlCommand(
                "INSERT INTO ven_documentos_detalle_auxiliar " &
                "(documento_detalle_id, serie, lote, pedimento, ubicacion, talla, modelo, color, cantidad) " &
                "VALUES (@det,@ser,@lot,@ped,@ubi,@tal,@mod,@col,@cant)", cn)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@det", documentoDetalleId)
                cmd.Parameters.AddWithValue("@ser", d.Serie)
                cmd.Parameters.AddWithValue("@lot", d.Lote)
                cmd.Parameters.AddWithValue("@ped", d.Pedimento)
                cmd.Parameters.AddWithValue("@ubi", d.Ubicacion)
                cmd.Parameters.AddWithValue("@tal", d.Talla)
                cmd.Parameters.AddWithValue("@mod", d.Modelo)
                cmd.Parameters.AddWithValue("@col", d.Color)
                cmd.Parameters.AddWithValue("@cant", d.Cantidad)
                cmd.ExecuteNonQuery()
            End Using

            ' En entradas con serie, valida la unicidad global: si la serie
            ' ya aparece en inv_existencia_auxiliar en este almacen con
            ' cantidad > 0, no puede volver a entrar.
            If esEntrada AndAlso Not String.IsNullOrEmpty(d.Serie) Then
                ' This sums every combination of lote, ubicacion and the other attributes in this
                ' warehouse, and citext makes the match case-insensitive, so a serie differing
                ' only in case still counts as present.
                Using chk As New NpgsqlCommand(
                    "SELECT COALESCE(SUM(cantidad),0) FROM inv_existencia_auxiliar " &
                    "WHERE articulo_id=@art AND almacen_id=@alm AND serie=@ser::citext", cn)
                    chk.Transaction = tx
                    chk.Parameters.AddWithValue("@art", articuloId)
                    chk.Parameters.AddWithValue("@alm", almacenId)
                    chk.Parameters.AddWithValue("@ser", d.Serie)
                    Dim existenciaSerie = Convert.ToDecimal(chk.ExecuteScalar())
                    If existenciaSerie > 0D Then
                        Throw New InvalidOperationException(
                            "La serie '" & d.Serie & "' ya tiene existencia en este almacen: " &
                            "no puede volver a entrar.")
                    End If
                End Using
            End If

            ' Aplica al inventario auxiliar (existencia de las piezas).
            If esEntrada Then
                ' ON CONFLICT needs a unique constraint on exactly these nine columns. Non-serial
                ' pieces with the same attributes accumulate into one row. A serial piece only
                ' gets here when its stock is zero, so its row ends at 1.
                Using cmdInv As New NpgsqlCommand(
                    "INSERT INTO inv_existencia_auxiliar " &
                    "(articulo_id, almacen_id, serie, lote, pedimento, ubicacion, talla, modelo, color, cantidad) " &
                    "VALUES (@art,@alm,@ser,@lot,@ped,@ubi,@tal,@mod,@col,@cant)" & vbCrLf &
                    "ON CONFLICT (articulo_id,almacen_id,serie,lote,pedimento,ubicacion,talla,modelo,color) " &
                    "DO UPDATE SET cantidad = inv_existencia_auxiliar.cantidad + EXCLUDED.cantidad", cn)
                    cmdInv.Transaction = tx
                    cmdInv.Parameters.AddWithValue("@art", articuloId)
                    cmdInv.Parameters.AddWithValue("@alm", almacenId)
                    cmdInv.Parameters.AddWithValue("@ser", d.Serie)
                    cmdInv.Parameters.AddWithValue("@lot", d.Lote)
                    cmdInv.Parameters.AddWithValue("@ped", d.Pedimento)
                    cmdInv.Parameters.AddWithValue("@ubi", d.Ubicacion)
                    cmdInv.Parameters.AddWithValue("@tal", d.Talla)
                    cmdInv.Parameters.AddWithValue("@mod", d.Modelo)
                    cmdInv.Parameters.AddWithValue("@col", d.Color)
                    cmdInv.Parameters.AddWithValue("@cant", d.Cantidad)
                    cmdInv.ExecuteNonQuery()
                End Using
            Else
                ' Stock never goes negative, because the cantidad >= @cant guard makes a short row
                ' match nothing. Serie compares case-insensitively, and the other six attributes
                ' must match exactly, blanks included.
                Using cmdInv As New NpgsqlCommand(
                    "UPDATE inv_existencia_auxiliar SET cantidad = cantidad - @cant " &
                    "WHERE articulo_id=@art AND almacen_id=@alm " &
                    "AND serie=@ser::citext AND lote=@lot AND pedimento=@ped " &
                    "AND ubicacion=@ubi AND talla=@tal AND modelo=@mod AND color=@col " &
                    "AND cantidad >= @cant", cn)
                    cmdInv.Transaction = tx
                    cmdInv.Parameters.AddWithValue("@art", articuloId)
                    cmdInv.Parameters.AddWithValue("@alm", almacenId)
                    cmdInv.Parameters.AddWithValue("@ser", d.Serie)
                    cmdInv.Parameters.AddWithValue("@lot", d.Lote)
                    cmdInv.Parameters.AddWithValue("@ped", d.Pedimento)
                    cmdInv.Parameters.AddWithValue("@ubi", d.Ubicacion)
                    cmdInv.Parameters.AddWithValue("@tal", d.Talla)
                    cmdInv.Parameters.AddWithValue("@mod", d.Modelo)
                    cmdInv.Parameters.AddWithValue("@col", d.Color)
                    cmdInv.Parameters.AddWithValue("@cant", d.Cantidad)
                    Dim afectadas = cmdInv.ExecuteNonQuery()
                    ' Zero rows means either the combination does not exist or it holds less than
                    ' the piece, and both cases get the same message.
                    If afectadas <> 1 Then
                        ' Only non-blank serie, lote and ubicacion go into the message; pedimento,
                        ' talla, modelo and color are left out of it.
                        Dim combo = String.Join("/", {d.Serie, d.Lote, d.Ubicacion}.Where(Function(s) Not String.IsNullOrEmpty(s)))
                        Throw New InvalidOperationException(
                            "No hay existencia suficiente en la combinacion '" & combo &
                            "' de este articulo en el almacen seleccionado.")
                    End If
                End Using
            End If
        Next
    End Sub
End Module
