''' <summary>
''' Preferencia de columnas de una rejilla, guardada POR USUARIO.
''' </summary>
Public Class ColumnasUsuarioDTO
    ''' <summary>
    ''' Clave identifies the grid and, with the user id, forms the conflict key of the upsert in
    ''' Guardar, which rejects it when blank or longer than 300 characters.
    ''' </summary>
    Public Property Clave As String = ""
    ''' <summary>Columnas marcadas para OCULTAR.</summary>
    Public Property Ocultas As New List(Of String)
    ''' <summary>Columnas marcadas para MOSTRAR.</summary>
    Public Property Mostradas As New List(Of String)
    ''' <summary>Orden de las columnas pedido por el usuario.</summary>
    Public Property Orden As New List(Of String)
    ''' <summary>Anchos pedidos por el usuario.</summary>
    Public Property Anchos As New List(Of String)
End Class

Public Module ColumnasUsuarioPos

    ''' <summary>
    ''' Reads every saved grid preference of one user, ordered by clave, turning each stored text
    ''' array into a list; a user with no rows gets an empty list.
    ''' </summary>
    Public Function Obtener(ByVal usuarioId As Integer) As List(Of ColumnasUsuarioDTO)
        Dim lista As New List(Of ColumnasUsuarioDTO)

        Using cn As Npgsql.NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New Npgsql.NpgsqlCommand(
                "SELECT clave, ocultas, mostradas, orden, anchos FROM sis_usuario_columnas WHERE usuario_id=@u ORDER BY clave", cn)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                Using dr As Npgsql.NpgsqlDataReader = cmd.ExecuteReader()
                    While dr.Read()
                        lista.Add(New ColumnasUsuarioDTO With {
                            .Clave = dr.GetString(0),
                            .Ocultas = dr.GetFieldValue(Of String())(1).ToList(),
                            .Mostradas = dr.GetFieldValue(Of String())(2).ToList(),
                            .Orden = dr.GetFieldValue(Of String())(3).ToList(),
                            .Anchos = dr.GetFieldValue(Of String())(4).ToList()
                        })
                    End While
                End Using
            End Using
        End Using

        Return lista
    End Function

    ''' <summary>
    ''' A null list counts as empty; blank entries are dropped and case-insensitive repeats removed,
    ''' keeping the first spelling in its original position, so {"Nombre", " ", "nombre", "Total"}
    ''' becomes {"Nombre", "Total"}.
    ''' </summary>
    Private Function Limpia(ByVal lista As List(Of String)) As String()
        Dim origen = If(lista, New List(Of String))
        Return origen.Where(Function(s) Not String.IsNullOrWhiteSpace(s)).
                      Distinct(StringComparer.OrdinalIgnoreCase).ToArray()
    End Function

    ''' <summary>
    ''' Validates the key, cleans the four lists with Limpia, then either deletes the user's row for
    ''' that grid or inserts/updates it in a single statement.
    ''' </summary>
    Public Sub Guardar(ByVal usuarioId As Integer, ByVal dto As ColumnasUsuarioDTO)
        If dto Is Nothing OrElse String.IsNullOrWhiteSpace(dto.Clave) Then
            Throw New ArgumentException("Falta la clave de la rejilla.")
        End If
        If dto.Clave.Length > 300 Then
            Throw New ArgumentException("La clave de la rejilla pasa de 300 caracteres.")
        End If

        Dim ocultas = Limpia(dto.Ocultas)
        Dim mostradas = Limpia(dto.Mostradas)
        Dim orden = Limpia(dto.Orden)
        Dim anchos = Limpia(dto.Anchos)

        Using cn As Npgsql.NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()

            ' Si todo quedo vacio, el registro sobra.
            Dim sql As String
            ' Emptiness is checked after cleaning, so a list holding only blanks or whitespace
            ' still leads to the DELETE.
            If ocultas.Length = 0 AndAlso mostradas.Length = 0 AndAlso orden.Length = 0 AndAlso anchos.Length = 0 Then
                sql = "DELETE FROM sis_usuario_columnas WHERE usuario_id=@u AND clave=@c"
            Else
                ' On a clash with the (usuario_id, clave) pair, all four arrays are replaced
                ' wholesale rather than merged, and actualizado is refreshed.
                sql = "INSERT INTO sis_usuario_columnas (usuario_id, clave, ocultas, mostradas, orden, anchos) VALUES (@u, @c, @o, @m, @r, @a)
                 ON CONFLICT (usuario_id, clave) DO UPDATE SET ocultas=EXCLUDED.ocultas, mostradas=EXCLUDED.mostradas,
                 orden=EXCLUDED.orden, anchos=EXCLUDED.anchos, actualizado=CURRENT_TIMESTAMP"
            End If

            Using cmd As New Npgsql.NpgsqlCommand(sql, cn)
                ' The same parameter set is bound for both statements; the DELETE references only
                ' @u and @c.
                cmd.Parameters.AddWithValue("@u", usuarioId)
                cmd.Parameters.AddWithValue("@c", dto.Clave)
                cmd.Parameters.AddWithValue("@o", ocultas)
                cmd.Parameters.AddWithValue("@m", mostradas)
                cmd.Parameters.AddWithValue("@r", orden)
                cmd.Parameters.AddWithValue("@a", anchos)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Module
