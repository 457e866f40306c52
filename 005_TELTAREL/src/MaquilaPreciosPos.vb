' Stores and looks up each maquilador's maquila prices in maq_precios, one row per article and
' presentation, where an empty presentation serves as the article's general price. Single saves
' and whole-sheet saves both go through GuardarRenglon, an upsert on that key, and each successful
' write is then logged with RegistrarBitacora. ResolverPrecioMaquila reads the same rows to pick
' the active price and falls back to the maquilador's default cost in maq_maquiladores.
Imports Npgsql

''' <summary>
''' One row of the rate sheet; Codigo and Articulo come from cat_articulos and are only filled when
''' listing.
''' </summary>
Public Class PrecioMaquilaDTO
    Public Property Id As Integer
    Public Property MaquiladorId As Integer
    Public Property ArticuloId As Integer
    Public Property Codigo As String = ""
    Public Property Articulo As String = ""
    Public Property Presentacion As String = ""
    Public Property Precio As Decimal
    Public Property Observaciones As String = ""
    Public Property Activo As Boolean = True
End Class

Public Class PrecioMaquilaResueltoDTO
    Public Property Encontrado As Boolean
    Public Property Precio As Decimal
    Public Property Presentacion As String = ""
    Public Property Origen As String = ""   ' LISTA / DEFAULT
End Class

Public Module MaquilaPreciosPos

    ''' <summary>Tarifario canonico del maquilador: un renglon por producto + presentacion.</summary>
    Public Function ListarPreciosMaquila(maquiladorId As Integer,
                                         Optional soloActivos As Boolean = False) As List(Of PrecioMaquilaDTO)
        Dim lista As New List(Of PrecioMaquilaDTO)
        Using cn = ObtenerConexion()
            cn.Open()
            ' The article name is nombre_corto unless it is empty, then descripcion; NULL
            ' observaciones come back as '' so GetString never sees NULL there. Rows are sorted by
            ' that displayed name, then presentation.
            Dim sql = "SELECT p.id, p.maquilador_id, p.articulo_id, a.codigo,
COALESCE(NULLIF(a.nombre_corto,''), a.descripcion), p.presentacion, p.precio, COALESCE(p.observaciones,''), p.activo
FROM maq_precios p
INNER JOIN cat_articulos a ON a.id = p.articulo_id
WHERE p.maquilador_id=@m" & If(soloActivos, " AND p.activo=true", "") & "
ORDER BY COALESCE(NULLIF(a.nombre_corto,''), a.descripcion), p.presentacion"
            Using cmd As New NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@m", maquiladorId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        lista.Add(New PrecioMaquilaDTO With {
                            .Id = dr.GetInt32(0),
                            .MaquiladorId = dr.GetInt32(1),
                            .ArticuloId = dr.GetInt32(2),
                            .Codigo = dr.GetString(3),
                            .Articulo = dr.GetString(4),
                            .Presentacion = dr.GetString(5),
                            .Precio = dr.GetDecimal(6),
                            .Observaciones = dr.GetString(7),
                            .Activo = dr.GetBoolean(8)
                        })
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    Public Function GuardarPrecioMaquila(maquiladorId As Integer,
                                         articuloId As Integer,
                                         presentacion As String,
                                         precio As Decimal,
                                         observaciones As String,
                                         activo As Boolean) As Integer
        ' All checks run before a connection is opened, so a rejected call writes nothing and logs
        ' nothing.
        If maquiladorId <= 0 Then Throw New ArgumentException("Selecciona el maquilador.")
        If articuloId <= 0 Then Throw New ArgumentException("Selecciona el producto.")
        If precio < 0 Then Throw New ArgumentException("El precio de maquila no puede ser negativo.")
        ' Null and blank become "", which is the general row that ResolverPrecioMaquila falls back
        ' to; the 60-character limit is measured after trimming.
        presentacion = If(presentacion, "").Trim()
        If presentacion.Length > 60 Then Throw New ArgumentException("La presentacion admite hasta 60 caracteres.")

        Using cn = ObtenerConexion()
            cn.Open()
            ' Nothing means no transaction, so the upsert commits on its own before the log entry
            ' is written.
            Dim id = GuardarRenglon(cn, Nothing, maquiladorId, articuloId, presentacion, precio, observaciones, activo)
            ' The log uses the id RETURNING gave back, whether the row was inserted or updated; a
            ' price of 12.5 is written as 12.5000.
            RegistrarBitacora("PRECIO_MAQUILA", "maq_precios", id,
                "Maquilador " & maquiladorId & ", articulo " & articuloId &
                If(presentacion <> "", " (" & presentacion & ")", "") & " = " & precio.ToString("N4"))
            Return id
        End Using
    End Function

    ''' <summary>Guarda el tarifario completo en una transaccion (hoja editable de golpe).</summary>
    Public Function GuardarListaPreciosMaquila(maquiladorId As Integer,
                                               renglones As List(Of PrecioMaquilaDTO)) As Integer
        ' Every row is checked before the connection opens, so one bad row rejects the whole sheet
        ' with nothing saved.
        If maquiladorId <= 0 Then Throw New ArgumentException("Selecciona el maquilador.")
        If renglones Is Nothing OrElse renglones.Count = 0 Then Throw New ArgumentException("No hay renglones que guardar.")
        For Each r In renglones
            If r.ArticuloId <= 0 Then Throw New ArgumentException("Hay un renglon sin producto.")
            If r.Precio < 0 Then Throw New ArgumentException("El precio de maquila no puede ser negativo.")
            If (If(r.Presentacion, "")).Trim().Length > 60 Then Throw New ArgumentException("La presentacion admite hasta 60 caracteres.")
        Next

        Using cn = ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    ' Rows are matched by maquilador, article and presentation, not by the DTO's
                    ' Id or MaquiladorId; if two rows share a key, the later one's values win.
                    For Each r In renglones
                        GuardarRenglon(cn, tx, maquiladorId, r.ArticuloId,
                                       (If(r.Presentacion, "")).Trim(), r.Precio, r.Observaciones, r.Activo)
                    Next
                    tx.Commit()
                Catch
                    ' Any failing upsert undoes every row saved earlier in this batch, and the
                    ' exception goes on to the caller without a log entry.
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
        ' Logged against the maquilador id rather than a price row, and only after the commit.
        RegistrarBitacora("PRECIOS_MAQUILA", "maq_precios", maquiladorId, renglones.Count & " renglones guardados")
        ' This counts rows sent, not rows stored: two rows with the same article and presentation
        ' return 2 but leave one row.
        Return renglones.Count
    End Function

    Private Function GuardarRenglon(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                    maquiladorId As Integer, articuloId As Integer,
                                    presentacion As String, precio As Decimal,
                                    observaciones As String, activo As Boolean) As Integer
        ' ON CONFLICT needs a unique constraint on (maquilador_id, articulo_id, presentacion); on
        ' a match only price, notes and active flag change, and RETURNING gives the id either way.
        Using cmd As New NpgsqlCommand("INSERT INTO maq_precios (maquilador_id, articulo_id, presentacion, precio, observaciones, activo)
VALUES (@m,@a,@p,@pr,@o,@act)
ON CONFLICT (maquilador_id, articulo_id, presentacion)
DO UPDATE SET precio=EXCLUDED.precio, observaciones=EXCLUDED.observaciones, activo=EXCLUDED.activo
RETURNING id", cn)
            ' tx is Nothing for single saves and the open batch transaction for
            ' GuardarListaPreciosMaquila.
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@m", maquiladorId)
            cmd.Parameters.AddWithValue("@a", articuloId)
            cmd.Parameters.AddWithValue("@p", presentacion)
            cmd.Parameters.AddWithValue("@pr", precio)
            ' Blank notes are stored as NULL; ListarPreciosMaquila turns them back into "".
            cmd.Parameters.AddWithValue("@o", If(Not String.IsNullOrWhiteSpace(observaciones), observaciones.Trim(), DirectCast(DBNull.Value, Object)))
            cmd.Parameters.AddWithValue("@act", activo)
            Return Convert.ToInt32(cmd.ExecuteScalar())
        End Using
    End Function

    Public Sub EliminarPrecioMaquila(id As Integer)
        Using cn = ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("DELETE FROM maq_precios WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id)
                ' Zero rows affected means the id no longer exists; the throw also skips the log
                ' entry.
                If cmd.ExecuteNonQuery() = 0 Then
                    Throw New InvalidOperationException("Ese renglon ya no existe.")
                End If
            End Using
        End Using
        RegistrarBitacora("ELIMINAR_PRECIO_MAQUILA", "maq_precios", id, "")
    End Sub

    ''' <summary>Resuelve el precio vigente: renglon exacto, renglon sin presentacion y, como ultimo
    ''' recurso, el costo de maquila del maquilador.</summary>
    Public Function ResolverPrecioMaquila(maquiladorId As Integer,
                                          articuloId As Integer,
                                          presentacion As String) As PrecioMaquilaResueltoDTO
        ' Trimmed the same way as on save, so "1 kg " matches a stored "1 kg".
        presentacion = If(presentacion, "").Trim()
        Using cn = ObtenerConexion()
            cn.Open()
            ' Only active rows for the exact presentation or the general "" row qualify, and the
            ' exact match sorts first. With "1 kg" at 10.00 and "" at 8.00, asking for "1 kg"
            ' gives 10.00 and asking for "500 g" gives 8.00 with Presentacion "".
            Using cmd As New NpgsqlCommand("SELECT precio, presentacion FROM maq_precios
WHERE maquilador_id=@m AND articulo_id=@a AND activo=true AND (presentacion=@p OR presentacion='')
ORDER BY (presentacion=@p) DESC, presentacion DESC LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@m", maquiladorId)
                cmd.Parameters.AddWithValue("@a", articuloId)
                cmd.Parameters.AddWithValue("@p", presentacion)
                Using dr = cmd.ExecuteReader()
                    If dr.Read() Then
                        Return New PrecioMaquilaResueltoDTO With {
                            .Encontrado = True,
                            .Precio = dr.GetDecimal(0),
                            .Presentacion = dr.GetString(1),
                            .Origen = "LISTA"
                        }
                    End If
                End Using
            End Using

            ' Reached only when no active list row exists. A missing maquilador or a NULL default
            ' gives 0, and 0 counts as not found with Origen "", while a list row priced at 0
            ' still counts as found.
            Using cmd As New NpgsqlCommand("SELECT costo_maquila_default FROM maq_maquiladores WHERE id=@m", cn)
                cmd.Parameters.AddWithValue("@m", maquiladorId)
                Dim valor = cmd.ExecuteScalar()
                Dim costo As Decimal = If(valor Is Nothing OrElse IsDBNull(valor), 0D, Convert.ToDecimal(valor))
                Return New PrecioMaquilaResueltoDTO With {
                    .Encontrado = (costo > 0D),
                    .Precio = costo,
                    .Origen = If(costo > 0D, "DEFAULT", "")
                }
            End Using
        End Using
    End Function

    ''' <summary>Presentaciones ya capturadas para el autocompletado de la captura rapida.</summary>
    Public Function PresentacionesMaquila(maquiladorId As Integer) As List(Of String)
        Dim lista As New List(Of String)
        Using cn = ObtenerConexion()
            cn.Open()
            ' Includes presentations from inactive rows; the general "" row is left out.
            Using cmd As New NpgsqlCommand("SELECT DISTINCT presentacion FROM maq_precios WHERE maquilador_id=@m AND presentacion<>'' ORDER BY 1", cn)
                cmd.Parameters.AddWithValue("@m", maquiladorId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read() : lista.Add(dr.GetString(0)) : End While
                End Using
            End Using
        End Using
        Return lista
    End Function

End Module
