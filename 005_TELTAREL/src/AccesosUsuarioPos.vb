' Reads and writes each user's customized bars per desktop in sis_usuario_accesos. Obtener returns
' every stored row for the user, sorted by desktop code, and turns the three text-array columns
' into lists. Guardar first normalizes the lists with Limpia. It then upserts the row, or deletes
' it when all three lists come out empty, so an empty customization leaves no row behind.
Imports Npgsql

Public Class AccesosUsuarioDTO
    Public Property Escritorio As String = ""
    Public Property Quitados As New List(Of String)
    Public Property Agregados As New List(Of String)
    Public Property Orden As New List(Of String)
End Class

''' <summary>
''' Accesos personalizados por usuario (sis_usuario_accesos): qué barras quita
''' o agrega el administrador a cada usuario por escritorio. Aquí solo se guarda y carga la capa personalizada.
''' </summary>
Public Module AccesosUsuarioPos
    ''' <summary>
    ''' Returns an empty list when the user has no rows. Each array column is read as a String(), so
    ''' the read expects every row to hold an array in all three columns.
    ''' </summary>
    Public Function Obtener(usuarioId As Integer) As List(Of AccesosUsuarioDTO)
        Dim lista As New List(Of AccesosUsuarioDTO)
        Using cn = ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT escritorio, quitados, agregados, orden FROM sis_usuario_accesos WHERE usuario_id=@u ORDER BY escritorio", cn)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        lista.Add(New AccesosUsuarioDTO With {
                            .Escritorio = dr.GetString(0),
                            .Quitados = dr.GetFieldValue(Of String())(1).ToList(),
                            .Agregados = dr.GetFieldValue(Of String())(2).ToList(),
                            .Orden = dr.GetFieldValue(Of String())(3).ToList()
                        })
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>Quita vacíos y duplicados (ignora mayúsculas) para que la BD quede limpia.</summary>
    Private Function Limpia(lista As List(Of String)) As String()
        ' A null list counts as empty. Blank entries are dropped, and entries that differ only in
        ' case collapse into one, so {" ", "Ventas", "ventas", "Caja"} becomes two entries.
        Return If(lista, New List(Of String)()).
            Where(Function(s) Not String.IsNullOrWhiteSpace(s)).
            Distinct(StringComparer.OrdinalIgnoreCase).ToArray
    End Function

    Public Sub Guardar(usuarioId As Integer, dto As AccesosUsuarioDTO)
        If dto Is Nothing Then Throw New ArgumentException("No llego la barra que guardar.")
        Dim escritorio = If(dto.Escritorio, "").Trim
        ' The 40-character limit is checked after trimming. An empty or null desktop code passes
        ' and is stored as "".
        If escritorio.Length > 40 Then Throw New ArgumentException("El codigo del escritorio pasa de 40 caracteres.")
        Dim quitados = Limpia(dto.Quitados), agregados = Limpia(dto.Agregados), orden = Limpia(dto.Orden)
        Using cn = ObtenerConexion()
            cn.Open()
            ' When nothing is left to customize, the row is removed instead of stored with three
            ' empty arrays. The upsert needs a unique constraint on (usuario_id, escritorio) for
            ' ON CONFLICT to apply, and it refreshes actualizado only on update.
            Dim sql =
                If(quitados.Length = 0 AndAlso agregados.Length = 0 AndAlso orden.Length = 0,
                   "DELETE FROM sis_usuario_accesos WHERE usuario_id=@u AND escritorio=@e",
                   "INSERT INTO sis_usuario_accesos (usuario_id, escritorio, quitados, agregados, orden) VALUES (@u, @e, @q, @a, @r)
                 ON CONFLICT (usuario_id, escritorio) DO UPDATE SET quitados=EXCLUDED.quitados, agregados=EXCLUDED.agregados,
                 orden=EXCLUDED.orden, actualizado=CURRENT_TIMESTAMP")
            Using cmd As New NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                cmd.Parameters.AddWithValue("@e", escritorio)
                cmd.Parameters.AddWithValue("@q", quitados)
                cmd.Parameters.AddWithValue("@a", agregados)
                cmd.Parameters.AddWithValue("@r", orden)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Module
