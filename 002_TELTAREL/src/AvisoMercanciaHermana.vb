''' <summary>
''' El aviso de la mercancia que una empresa hermana mando y espera recibirse aqui: la ventana que
''' lo inicia pregunta al servidor (que espera hasta 25 segundos a que llegue algo nuevo) y, cuando
''' aparece un envio nuevo, lo avisa con un globo en la bandeja del sistema.
''' </summary>
Public Module AvisoMercanciaHermana

    Public Sub Iniciar(ventana As Form)
        If ventana Is Nothing Then Return
        ' Lo recibe quien compra o mueve mercancia entre hermanas.
        If Not (Sesion.TienePermiso("cxpCompra") OrElse Sesion.TienePermiso("hermanasMovimientos")) Then Return
        Dim activo = True
        Dim aviso As New NotifyIcon() With {.Icon = SystemIcons.Information, .Visible = False, .Text = "Mercancía de empresas hermanas"}
        AddHandler ventana.FormClosed, Sub()
                                           activo = False
                                           aviso.Visible = False
                                           aviso.Dispose()
                                       End Sub
        AddHandler ventana.Shown, Sub() Task.Run(Sub() Escuchar(ventana, aviso, Function() activo))
    End Sub

    Private Sub Escuchar(ventana As Form, aviso As NotifyIcon, sigue As Func(Of Boolean))
        Dim generacion As Long = 0
        Dim vistos As New HashSet(Of Long)
        While sigue()
            Dim r As HermanasBandejaPos.EsperaPorRecibirDTO
            Try
                r = ClienteApi.EsperarMercanciaHermana(generacion)
            Catch
                ' Sin servidor o sin permiso se vuelve a intentar en un minuto.
                Threading.Thread.Sleep(60000)
                Continue While
            End Try
            If r Is Nothing Then Continue While
            generacion = r.Generacion
            Dim nuevos = r.Pendientes.Where(Function(p) vistos.Add(p.Id)).ToList()
            If nuevos.Count = 0 OrElse Not sigue() Then Continue While
            Dim texto = String.Join(Environment.NewLine, nuevos.Take(5).Select(Function(p) p.OrigenEmpresa & " folio " & p.OrigenFolio & ": " & p.Renglones & " renglones"))
            Try
                ventana.BeginInvoke(Sub()
                                        aviso.Visible = True
                                        aviso.ShowBalloonTip(10000, "Llegó mercancía de una empresa hermana", texto, ToolTipIcon.Info)
                                    End Sub)
            Catch
                Return
            End Try
        End While
    End Sub

End Module
