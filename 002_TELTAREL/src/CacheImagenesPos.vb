''' <summary>
''' Imagenes de los articulos para los botones del punto de venta: se bajan una vez del servidor
''' (GET /api/cache-imagenes/contenido) y se guardan en esta maquina con su hash, de modo que solo
''' se vuelven a bajar cuando la imagen cambia.
''' </summary>
Public Module CacheImagenesPos

    Private ReadOnly enMemoria As New Dictionary(Of String, Image)()

    Private Function Carpeta() As String
        Dim ruta = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TELTAREL", "imagenes")
        Directory.CreateDirectory(ruta)
        Return ruta
    End Function

    ''' <summary>La imagen del articulo a lado x lado, o Nothing si no hay o no se pudo leer.</summary>
    Public Function ObtenerImagenArticuloCacheada(articuloId As Integer, hash As String, lado As Integer) As Image
        Dim llave = articuloId & "_" & hash & "_" & lado
        Dim lista As Image = Nothing
        If enMemoria.TryGetValue(llave, lista) Then Return lista
        Try
            Dim archivo = Path.Combine(Carpeta(), "art_" & articuloId & "_" & String.Concat(hash.Where(Function(c) Char.IsLetterOrDigit(c))) & ".img")
            Dim bytes As Byte()
            If File.Exists(archivo) Then
                bytes = File.ReadAllBytes(archivo)
            Else
                bytes = ClienteApi.DescargarContenidoImagen("cat_articulos", articuloId)
                If bytes Is Nothing OrElse bytes.Length = 0 Then Return Nothing
                File.WriteAllBytes(archivo, bytes)
            End If
            Using ms As New MemoryStream(bytes), original = Image.FromStream(ms)
                Dim escala = Math.Min(lado / CDbl(original.Width), lado / CDbl(original.Height))
                Dim ajustada As New Bitmap(lado, lado)
                Using g = Graphics.FromImage(ajustada)
                    Dim w = CInt(original.Width * escala), h = CInt(original.Height * escala)
                    g.DrawImage(original, (lado - w) \ 2, (lado - h) \ 2, w, h)
                End Using
                enMemoria(llave) = ajustada
                Return ajustada
            End Using
        Catch
            ' Sin imagen el boton lleva su icono de texto.
            Return Nothing
        End Try
    End Function

End Module
