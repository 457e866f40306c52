''' <summary>La letra y los titulos de las pantallas se cargan antes de abrir la primera caja.</summary>
Public Module SonidosYFuentes

    ''' <summary>
    ''' Crea y mide una vez las fuentes del tema, para que la primera pantalla que las use no se
    ''' dibuje con otra letra mientras se cargan.
    ''' </summary>
    Public Sub PrecargarFuenteYTitulos()
        Try
            Using bmp As New Bitmap(1, 1), g = Graphics.FromImage(bmp)
                g.MeasureString("Punto de venta  0123456789", TemaVisual.FuenteBase)
                g.MeasureString("Punto de venta  0123456789", TemaVisual.FuenteNegrita)
            End Using
        Catch
            ' Sin fuentes del sistema la pantalla usa la de omision.
        End Try
    End Sub

End Module
