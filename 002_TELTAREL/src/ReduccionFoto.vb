Imports System.IO
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

''' <summary>
''' Optimiza las fotos antes de guardarlas en la BD. Reescala la imagen
''' manteniendo la proporcion y la vuelve a comprimir a JPG.
''' </summary>
Public NotInheritable Class ReduccionFoto

    ' Lado maximo de la foto reducida.
    Public Const LadoMaximoFoto As Integer = 512

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Devuelve los bytes (JPG) de la foto optimizada para guardar. Si ya
    ''' esta chica se devuelve igual. Nunca rompe la carga: ante cualquier
    ''' error o caso que no conviene recomprimir, devuelve el original.
    ''' </summary>
    Public Shared Function ReducirParaGuardar(ByVal contenido As Byte()) As Byte()
        If contenido Is Nothing OrElse contenido.Length = 0 Then Return contenido
        Try
            Using original As Image = Image.FromStream(New MemoryStream(contenido))
                Dim ladoMayor = Math.Max(original.Width, original.Height)
                ' Ya chica y liviana: no hay nada para optimizar.
                If ladoMayor <= LadoMaximoFoto AndAlso contenido.Length <= 120 * 1024 Then
                    Return contenido
                End If

                ' Scale is capped at 1 so an image within 512 px but over 120 KB is only
                ' re-encoded, never enlarged. For example, 2048x1536 gives 0.25 and becomes
                ' 512x384.
                Dim escala As Double = Math.Min(1.0, LadoMaximoFoto / ladoMayor)
                ' Very thin images would round to zero pixels. For example, 5000x1 scales to 0.1
                ' on the short side, so the floor of 1 keeps the bitmap valid.
                Dim nuevoAncho As Integer = Math.Max(1, CInt(original.Width * escala))
                Dim nuevoAlto As Integer = Math.Max(1, CInt(original.Height * escala))

                Using reducida As New Bitmap(nuevoAncho, nuevoAlto)
                    Using g = Graphics.FromImage(reducida)
                        g.CompositingQuality = CompositingQuality.HighQuality
                        g.InterpolationMode = InterpolationMode.HighQualityBicubic
                        g.SmoothingMode = SmoothingMode.HighQuality
                        ' JPEG has no alpha, so transparent areas are painted white first.
                        g.Clear(Color.White)
                        g.DrawImage(original, New Rectangle(0, 0, nuevoAncho, nuevoAlto))
                    End Using

                    Dim encoderJpg = ImageCodecInfo.GetImageEncoders().
                        FirstOrDefault(Function(c) c.MimeType = "image/jpeg")
                    If encoderJpg Is Nothing Then Return contenido

                    Using parametros As New EncoderParameters(1)
                        parametros.Param(0) = New EncoderParameter(Encoder.Quality, 82L)
                        Using salida As New MemoryStream()
                            reducida.Save(salida, encoderJpg, parametros)
                            ' Solo se usa si de verdad quedo mas chico que el original.
                            If salida.Length < contenido.Length Then Return salida.ToArray()
                            Return contenido
                        End Using
                    End Using
                End Using
            End Using
        Catch
            ' Undecodable data or encoder failures keep the upload unchanged.
            Return contenido
        End Try
    End Function

End Class
