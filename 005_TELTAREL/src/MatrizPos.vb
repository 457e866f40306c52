Imports Npgsql

''' <summary>
''' Acomodo manual de los productos de una linea en la MATRIZ de venta (3d.6b).
''' Muestra el orden que ve el cliente (manual arriba sin huecos; resto por ranking
''' empresarial) y deja mover un producto uno a uno.
''' </summary>
Public Module MatrizPos

    ''' <summary>Orden que ve el cliente en la matriz: manual primero; el resto despues.</summary>
    Public Const OrdenAcomodado As String =
        "CASE WHEN COALESCE(a.orden_pos,0) > 0 THEN 0 ELSE 1 END, COALESCE(a.orden_pos,0)"
    ''' <summary>Ranking de la empresa (suma de las veces vendidas en todos los almacenes).</summary>
    Private Const RankingEmpresa As String =
        "COALESCE((SELECT SUM(v.veces) FROM ven_mas_vendidos v WHERE v.articulo_id = a.id), 0) DESC"
    ''' <summary>Universo de productos de la linea en la matriz (3d.6c).</summary>
    Private Const FiltroMatriz As String = " FROM cat_articulos a WHERE a.activo = true AND a.linea_id = @linea"

    ''' <summary>Productos activos de la linea en el orden que ve el cliente.</summary>
    Public Function ObtenerProductosDeLinea(lineaId As Integer) As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter(
                "SELECT a.id, a.codigo, a.descripcion, COALESCE(a.nombre_corto,'') nombre_corto, " _
                & PreciosPos.SqlPrecioPublicoTile("a") & " precio_venta1, COALESCE(a.imagen_hash,'') imagen_hash, COALESCE(a.orden_pos,0) orden_pos" _
                & FiltroMatriz & Sesion.FragmentoFiltroEmpresa("a.empresa_id") _
                & " ORDER BY " & OrdenAcomodado & ", " & RankingEmpresa & ", a.descripcion, a.id", cn)
                da.SelectCommand.Parameters.AddWithValue("@linea", lineaId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Lista de ids del acomodo en el orden exacto en que salen los productos (el mismo de la carga).</summary>
    Private Function IdsEnOrden(cn As NpgsqlConnection, tx As NpgsqlTransaction, lineaId As Integer) As List(Of Integer)
        Dim ids As New List(Of Integer)
        ' Must keep the same ORDER BY as ObtenerProductosDeLinea, so a product's index here
        ' matches the place the user sees. The final a.id makes the order total.
        Using cmd As New NpgsqlCommand(
            "SELECT a.id" & FiltroMatriz & Sesion.FragmentoFiltroEmpresa("a.empresa_id") _
            & " ORDER BY " & OrdenAcomodado & ", " & RankingEmpresa & ", a.descripcion, a.id", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@linea", lineaId)
            Using dr = cmd.ExecuteReader
                While dr.Read
                    ids.Add(dr.GetInt32(0))
                End While
            End Using
        End Using
        Return ids
    End Function

    ''' <summary>Mueve un producto "<paramref name="desplazamiento"/>" lugares intercambiandolo con el vecino. Renumera TODA la linea (1..n). Devuelve el id del vecino desplazado (0 si no hay vecino).</summary>
    Public Function MoverProducto(articuloId As Integer, desplazamiento As Integer) As Integer
        Dim vecinoId As Integer = 0
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Dim lineaId As Integer
                ' The company filter makes a product from another company look missing, so it
                ' throws instead of moving.
                Using cmd As New NpgsqlCommand("SELECT a.linea_id FROM cat_articulos a WHERE a.id=@id" & Sesion.FragmentoFiltroEmpresa("a.empresa_id"), cn, tx)
                    cmd.Parameters.AddWithValue("@id", articuloId)
                    Dim linea = cmd.ExecuteScalar
                    If linea Is Nothing OrElse IsDBNull(linea) Then Throw New InvalidOperationException("No existe el articulo " & articuloId & ".")
                    lineaId = Convert.ToInt32(linea)
                End Using

                Dim ids = IdsEnOrden(cn, tx, lineaId)
                Dim i = ids.IndexOf(articuloId)
                If i < 0 Then Throw New InvalidOperationException("El articulo " & articuloId & " no sale en la matriz (esta inactivo).")

                Dim j = i + desplazamiento
                ' A zero displacement or a move past either end changes nothing. It returns 0 and
                ' writes no log entry.
                If desplazamiento = 0 OrElse j < 0 OrElse j >= ids.Count Then
                    tx.Commit()
                    Return 0
                End If

                vecinoId = ids(j)
                ids(j) = articuloId
                ids(i) = vecinoId
                ' Every product in the line gets 1..n, so after one swap the whole line is manual.
                ' Example: moving the 3rd of 5 up by one stores orden_pos 1..5 with the two
                ' swapped.
                Renumerar(cn, tx, ids)
                tx.Commit()
            End Using
        End Using

        ' Logged only after a committed swap.
        Bitacora.RegistrarBitacora("MOVER_PRODUCTO_POS", "cat_articulos", articuloId, "Intercambio con " & vecinoId)
        Return vecinoId
    End Function

    ''' <summary>Escribe el orden total (1..n) de la linea. Solo toca los productos cuyo orden cambio.</summary>
    Private Sub Renumerar(cn As NpgsqlConnection, tx As NpgsqlTransaction, ids As List(Of Integer))
        For i As Integer = 0 To ids.Count - 1
            ' The inequality skips rows already in place, so updated_at changes only for products
            ' whose position moved.
            Using cmd As New NpgsqlCommand("UPDATE cat_articulos SET orden_pos=@o, updated_at=CURRENT_TIMESTAMP WHERE id=@id AND COALESCE(orden_pos,0) <> @o", cn, tx)
                cmd.Parameters.AddWithValue("@o", i + 1)
                cmd.Parameters.AddWithValue("@id", ids(i))
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>Quita el acomodo manual de la linea (orden_pos = 0): la matriz vuelve al orden de mas vendidos. Devuelve los productos afectados.</summary>
    Public Function VolverAAutomatico(lineaId As Integer) As Integer
        Dim podados As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Only rows not already at 0 are counted and returned.
            Using cmd As New NpgsqlCommand("UPDATE cat_articulos a SET orden_pos=0, updated_at=CURRENT_TIMESTAMP WHERE a.linea_id=@linea AND COALESCE(a.orden_pos,0) <> 0" & Sesion.FragmentoFiltroEmpresa("a.empresa_id"), cn)
                cmd.Parameters.AddWithValue("@linea", lineaId)
                podados = cmd.ExecuteNonQuery()
            End Using
        End Using
        Bitacora.RegistrarBitacora("MATRIZ_POS_AUTOMATICO", "cat_lineas_articulo", lineaId, podados & " productos vuelven a lo mas vendido")
        Return podados
    End Function

End Module
