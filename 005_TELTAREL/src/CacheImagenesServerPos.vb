Imports System.Security.Cryptography
Imports Npgsql

Public Module CacheImagenesServerPos

    ' Whitelist de tablas permitidas para evitar inyección SQL en el identificador de tabla.
    Private ReadOnly TablasPermitidas As New System.Collections.Generic.HashSet(Of String) From {
        "cat_lineas_articulo",
        "cat_articulos"
    }

    ''' <summary>
    ''' Descarga el contenido binario de la imagen desde la BD.
    ''' Si la tabla no está en la whitelist o la imagen no existe devuelve Nothing.
    ''' </summary>
    Public Function DescargarContenidoImagen(ByVal tabla As String, ByVal id As Integer) As Byte()
        ' The table name is concatenated into the SQL text, so only names in TablasPermitidas may
        ' reach the query. An unlisted name returns Nothing instead of throwing.
        If Not TablasPermitidas.Contains(tabla) Then Return Nothing

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT imagen_contenido FROM " & tabla & " WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id)
                Dim o As Object = cmd.ExecuteScalar()
                ' No matching row gives Nothing and a NULL column gives DBNull. Both are reported
                ' as Nothing.
                If o Is Nothing OrElse IsDBNull(o) Then Return Nothing
                Return CType(o, Byte())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Guarda el contenido binario y calcula su MD5 automáticamente.
    ''' Requiere que la tabla esté en la whitelist (lanza ArgumentException en caso contrario).
    ''' </summary>
    Public Sub GuardarImagen(ByVal tabla As String, ByVal id As Integer, ByVal contenido As Byte())
        If Not TablasPermitidas.Contains(tabla) Then
            Throw New ArgumentException("Tabla no permitida: " & tabla)
        End If
        ' The hash is taken from the same bytes that are stored, so imagen_hash always describes
        ' imagen_contenido.
        Dim hash As String = CalcularHash(contenido)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                    "UPDATE " & tabla & " SET imagen_contenido=@c, imagen_hash=@h WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@c", contenido)
                cmd.Parameters.AddWithValue("@h", hash)
                cmd.Parameters.AddWithValue("@id", id)
                ' An id with no row updates nothing and raises no error.
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Function CalcularHash(ByVal contenido As Byte()) As String
        Using algoritmo As MD5 = System.Security.Cryptography.MD5.Create()
            ' MD5 yields 16 bytes, which become 32 lowercase hex characters.
            Return Net48Compat.ToHexString(algoritmo.ComputeHash(contenido)).ToLowerInvariant()
        End Using
    End Function

End Module
