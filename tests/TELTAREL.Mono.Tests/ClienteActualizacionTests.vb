' Drives the about window's update search twice with the same button. The first click runs against
' the empty package folder, and the test waits for a recorded message. The second click runs after
' a 3.800 installer file is written into that folder. Between the two clicks, a WinForms timer
' watches for the offer window, copies its only label and closes it, so that the offer's text can
' be asserted after the click returns.
Imports System.Windows.Forms

' 002: the "Buscar actualizaciones" of AboutForm against the update portal's stand-in (stubs/actualizaciones,
' started by ServidorDelPanelConPortales): with nothing published the terminal is told it is up to date; once the
' portal publishes a newer client installer, ActualizacionDisponibleForm offers it.
Public Class ClienteActualizacionTests
    Inherits ClienteContraServidor(Of ServidorDelPanelConPortales)

    Public Sub New(s As ServidorDelPanelConPortales)
        MyBase.New(s)
    End Sub

    <Fact>
    Public Sub Acerca_SinNadaPublicadoEstaAlDia_ConUnInstaladorNuevoLoOfrece()
        Using dialogos As New Dialogos(), f As New TELTAREL.AboutForm()
            f.Show()
            Application.DoEvents()
            Dim buscar = f.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Buscar actualizaciones")
            buscar.PerformClick()
            ' Polls until the first search has recorded a message, with 20 as the limit passed to
            ' Esperar.
            PanelContraServidor.Esperar(Function() dialogos.Textos.Count > 0, 20)
            Assert.Equal("Esta terminal ya tiene la version mas reciente (" & TELTAREL.VersionPos.VersionApp & ").", dialogos.Ultimo())

            File.WriteAllText(Path.Combine(ServidorDelPanelConPortales.Paquetes, "TELTAREL-3.800.exe"), "instalador")
            Dim oferta As String = Nothing
            ' The timer is started before the second click so that its 150 ms ticks can find the
            ' offer window while the search is running and dismiss it through btnDespues.
            Using reloj As New Timer With {.Interval = 150}
                AddHandler reloj.Tick, Sub()
                                           Dim aviso = Application.OpenForms.OfType(Of TELTAREL.ActualizacionDisponibleForm)().FirstOrDefault(Function(x) x.Visible)
                                           If aviso Is Nothing Then Return
                                           oferta = aviso.Controls.OfType(Of Label)().Single().Text
                                           PanelContraServidor.Campo(Of Button)(aviso, "btnDespues").PerformClick()
                                       End Sub
                reloj.Start()
                buscar.PerformClick()
            End Using
            Assert.Equal("Hay una version nueva de TELTAREL: 3.800 (esta terminal tiene la " & TELTAREL.VersionPos.VersionApp & ").", oferta)
            ' The one recorded text is still the first search's message, so the second search
            ' showed its result only through the offer window.
            Assert.Single(dialogos.Textos)
        End Using
    End Sub
End Class
