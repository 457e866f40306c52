' Manages image and video ads for one branch's turn screen: Agregar checks the extension, writes
' the stream to a new uniquely named file in the shared folder, checks its size and inserts a
' tur_publicidad row. Listar reads a branch's rows, Cambiar edits a row's metadata and Eliminar
' removes the row and then its file. RutaArchivo links the stored names to files on disk.
Imports System.IO
Imports Npgsql

' Publicidad (slides/videos) de la pantalla de turnos de una sucursal. El archivo
' se guarda en la carpeta compartida (CarpetaMaquina).
Public Class TurnoPublicidadDTO
    Public Property Id As Integer
    Public Property SucursalId As Integer
    Public Property Archivo As String = ""
    Public Property Titulo As String = ""
    Public Property Tipo As String = "IMAGEN"
    Public Property Segundos As Integer = 10
    Public Property Orden As Integer
    Public Property Activo As Boolean = True
End Class

Public Module TurnosPublicidadPos
    Public Const CarpetaArchivos As String = "turnos-publicidad"
    ''' <summary>
    ''' 60 × 1024 × 1024 = 62,914,560 bytes; Agregar checks this only after the whole stream has
    ''' been written.
    ''' </summary>
    Public Const TopeBytes As Long = 60 * 1024 * 1024
    ''' <summary>
    ''' TipoMime maps this same set of extensions; any other extension gets
    ''' application/octet-stream.
    ''' </summary>
    Private ReadOnly Extensiones() As String = {".jpg", ".jpeg", ".png", ".gif", ".webp", ".mp4", ".webm"}

    Public Function RutaArchivo(archivo As String) As String
        ' Only the file-name part of the argument is kept, so "x\y\a.png" resolves to a.png inside
        ' the ads folder.
        Return Path.Combine(CarpetaMaquina.Asegurar(CarpetaArchivos), Path.GetFileName(archivo))
    End Function

    Public Function TipoMime(archivo As String) As String
        Select Case Path.GetExtension(archivo).ToLowerInvariant()
            Case ".jpg", ".jpeg" : Return "image/jpeg"
            Case ".png" : Return "image/png"
            Case ".gif" : Return "image/gif"
            Case ".webp" : Return "image/webp"
            Case ".mp4" : Return "video/mp4"
            Case ".webm" : Return "video/webm"
            Case Else : Return "application/octet-stream"
        End Select
    End Function

    Public Function Listar(sucursalId As Integer, Optional soloActivos As Boolean = False) As List(Of TurnoPublicidadDTO)
        Dim lista As New List(Of TurnoPublicidadDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The soloActivos filter is fixed SQL text. Ties in orden are ordered by id.
            Using cmd As New NpgsqlCommand("SELECT id, sucursal_id, archivo, titulo, tipo, segundos, orden, activo " &
                        "FROM tur_publicidad WHERE sucursal_id = @s" & If(soloActivos, " AND activo", "") &
                        " ORDER BY orden, id", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        lista.Add(New TurnoPublicidadDTO With {
                            .Id = dr.GetInt32(0), .SucursalId = dr.GetInt32(1), .Archivo = dr.GetString(2),
                            .Titulo = dr.GetString(3), .Tipo = dr.GetString(4), .Segundos = dr.GetInt32(5),
                            .Orden = dr.GetInt32(6), .Activo = dr.GetBoolean(7)
                        })
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ' Guarda el archivo (stream) en la carpeta compartida y lo registra. Devuelve el id.
    Public Function Agregar(sucursalId As Integer, nombreOriginal As String, contenido As Stream,
            titulo As String, segundos As Integer) As Integer
        ' A null name becomes "", and a name with no extension gives "", which fails the check
        ' below.
        Dim ext = Path.GetExtension(If(nombreOriginal, "")).ToLowerInvariant()
        If Not Extensiones.Contains(ext) Then
            Throw New Exception("Solo se aceptan imagenes (jpg, png, gif, webp) y videos (mp4, webm).")
        End If
        ' A GUID in "N" format is 32 hex digits, and CreateNew fails rather than overwrite if the
        ' name already exists.
        Dim nombre = Guid.NewGuid().ToString("N") & ext
        Dim destino = RutaArchivo(nombre)
        Try
            Using fs As New FileStream(destino, FileMode.CreateNew, FileAccess.Write)
                contenido.CopyTo(fs)
            End Using
            ' The size is read from the written file, so an empty or oversized upload is caught
            ' only after copying.
            Dim tam = New FileInfo(destino).Length
            If tam = 0 Then Throw New Exception("No llego ningun archivo.")
            If tam > TopeBytes Then Throw New Exception("El archivo pesa mas de " & (TopeBytes \ (1024 * 1024)) & " MB.")
        Catch
            Try
                If File.Exists(destino) Then File.Delete(destino)
            Catch
            End Try
            Throw
        End Try
        Dim tipo = If(ext = ".mp4" OrElse ext = ".webm", "VIDEO", "IMAGEN")
        ' A blank title falls back to the uploaded name without its extension, e.g. "promo.mp4"
        ' gives "promo".
        Dim t = If(String.IsNullOrWhiteSpace(titulo), Path.GetFileNameWithoutExtension(nombreOriginal), titulo.Trim())
        ' A title over 80 characters is cut to its first 80.
        If t.Length > 80 Then t = t.Substring(0, 80)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' orden is the branch's current MAX(orden) + 1, or 0 when the branch has no ads yet.
            Using cmd As New NpgsqlCommand("INSERT INTO tur_publicidad " &
                    "(sucursal_id, archivo, titulo, tipo, segundos, orden) VALUES (@s, @a, @t, @tp, @seg, " &
                    "COALESCE((SELECT MAX(orden) + 1 FROM tur_publicidad WHERE sucursal_id = @s), 0)) RETURNING id", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                cmd.Parameters.AddWithValue("@a", nombre)
                cmd.Parameters.AddWithValue("@t", t)
                cmd.Parameters.AddWithValue("@tp", tipo)
                ' Seconds are clamped to 2..120, and zero or a negative value means 10: for
                ' example 0 gives 10, 1 gives 2 and 500 gives 120.
                cmd.Parameters.AddWithValue("@seg", Math.Max(2, Math.Min(120, If(segundos <= 0, 10, segundos))))
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    Public Sub Cambiar(d As TurnoPublicidadDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("UPDATE tur_publicidad SET titulo = @t, segundos = @seg, orden = @o, " &
                        "activo = @act WHERE id = @id", cn)
                cmd.Parameters.AddWithValue("@t", If(d.Titulo, "").Trim())
                ' This is the same clamp as Agregar, so edited and new ads keep the same range.
                cmd.Parameters.AddWithValue("@seg", Math.Max(2, Math.Min(120, If(d.Segundos <= 0, 10, d.Segundos))))
                cmd.Parameters.AddWithValue("@o", d.Orden)
                cmd.Parameters.AddWithValue("@act", d.Activo)
                cmd.Parameters.AddWithValue("@id", d.Id)
                ' Zero affected rows means the id does not exist.
                If cmd.ExecuteNonQuery() <> 1 Then Throw New Exception("No existe ese anuncio.")
            End Using
        End Using
    End Sub

    Public Sub Eliminar(id As Integer)
        Dim archivo As String = Nothing
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' RETURNING gives the stored file name; when no row matches, the scalar is not a
            ' String and archivo stays Nothing.
            Using cmd As New NpgsqlCommand("DELETE FROM tur_publicidad WHERE id = @id RETURNING archivo", cn)
                cmd.Parameters.AddWithValue("@id", id)
                archivo = TryCast(cmd.ExecuteScalar(), String)
            End Using
        End Using
        If archivo Is Nothing Then Throw New Exception("No existe ese anuncio.")
        ' The row is already deleted here, so a failure to delete the file is ignored and the row
        ' deletion stands.
        Try
            File.Delete(RutaArchivo(archivo))
        Catch
        End Try
    End Sub
End Module
