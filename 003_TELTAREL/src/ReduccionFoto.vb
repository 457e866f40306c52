Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO

Namespace TELTAREL
''' <summary>
''' Reduccion de fotos de cliente (crecimiento de BD) calcada de RPN 1.0.
'''
''' Al guardar/actualizar una foto se re-codifica una sola vez: el lado mayor se
''' escala a <see cref="LadoMaximoFoto"/> px (pasandola a JPEG, que para las fotos
''' sin transparencia ya guardadas `image/jpeg` pesa mucho menos). Se devuelve UNA
''' sola variante (~512 px, calidad 82) — en el desktop se muestra a ~40 px, asi
''' que una miniatura adicional seria peso sin valor. Interpolacion de alta calidad
''' (HighQualityBicubic + SmoothingMode HighQuality), igual que el helper del cliente.
''' </summary>
Public NotInheritable Class ReduccionFoto

    ''' <summary>Lado maximo (en pixeles) de la UNICA variante conservada.</summary>
    Public Const LadoMaximoFoto As Integer = 512

    Private Sub New()

    End Sub

    ''' <summary>
    ''' Devuelve el contenido re-codificado a JPEG, reducido de forma que su lado
    ''' mayor mida a lo sumo <see cref="LadoMaximoFoto"/>. Si ya cabe en el limite,
    ''' no lo agranda: lo deja como esta o re-codifica sin reescalar (siempre cuando
    ''' el re-enconder a JPEG ahorre peso). Ante cualquier fallo devuelve la foto
    ''' original (mejor conservar la imagen que perderla).
    ''' </summary>
    Public Shared Function ReducirParaGuardar(contenido As Byte()) As Byte()
        ' Null and empty input are returned as they are.
        If contenido Is Nothing OrElse contenido.Length = 0 Then Return contenido
        Try
            ' Photos that fit the limit but weigh more than 120 KB still go on, with a scale of 1,
            ' and are only re-encoded.
            Using original = Image.FromStream(New MemoryStream(contenido))
                Dim ladoOriginal As Integer = Math.Max(original.Width, original.Height)
                ' ya cabe en el limite: no agrandamos. Solo re-codificamos si pesa
                ' mas de ~120 KB (para no ensuciar la BD con fotos ya pequenias).
                If ladoOriginal <= LadoMaximoFoto AndAlso contenido.Length <= 122880 Then Return contenido

                ' escala a lo sumo 1:1 para que el lado mayor quepa en el limite.
                Dim escala As Double = Math.Min(1.0, CDbl(LadoMaximoFoto) / ladoOriginal)
                ' Worked example: 2000x1500 gives a scale of 0.256 and a 512x384 result. Math.Max
                ' keeps a very thin side at 1 px instead of letting it round to 0, which would
                ' make the Bitmap constructor throw.
                Dim ancho As Integer = Math.Max(1, CInt(original.Width * escala))
                Dim alto As Integer = Math.Max(1, CInt(original.Height * escala))

                Using mapa As New Bitmap(ancho, alto)
                    Using g = Graphics.FromImage(mapa)
                        g.CompositingQuality = CompositingQuality.HighQuality
                        g.InterpolationMode = InterpolationMode.HighQualityBicubic
                        g.SmoothingMode = SmoothingMode.HighQuality
                        ' lienzo blanco por si la foto tuviera transparencia, asi el
                        ' JPEG no queda con fondo negro.
                        g.Clear(Color.White)
                        g.DrawImage(original, New Rectangle(0, 0, ancho, alto))
                    End Using
                    ' Without a JPEG encoder on the platform, the original is returned unchanged.
                    Dim codecJpeg = ImageCodecInfo.GetImageEncoders().FirstOrDefault(Function(c) c.MimeType = "image/jpeg")
                    If codecJpeg Is Nothing Then Return contenido
                    Using calidad As New EncoderParameters(1)
                        ' The JPEG encoder expects the quality as a Long, hence 82L.
                        calidad.Param(0) = New EncoderParameter(Encoder.Quality, 82L)
                        Using ms As New MemoryStream()
                            mapa.Save(ms, codecJpeg, calidad)
                            ' si el re-codificado no pesa menos, conserva el original.
                            Return If(ms.Length < contenido.Length, ms.ToArray(), contenido)
                        End Using
                    End Using
                End Using
            End Using
        Catch
            ' Bytes that are not a readable image, or any drawing or encoding failure, end here
            ' and keep the original.
            Return contenido
        End Try
    End Function

End Class
End Namespace
