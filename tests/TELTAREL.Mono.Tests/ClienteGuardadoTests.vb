Imports System.Windows.Forms

' 002: every POST that the client makes notes the save for the floating confirmation
' (ConfirmacionGuardado.Anotar). Under Mono there is no user32/kernel32: noting a save must not fail,
' and only writing routes are noted.
Public Class ClienteGuardadoTests
    <Fact>
    Public Sub Anotar_SinUser32NoFallaYSoloAnotaLasRutasQueEscriben()
        Dim anterior = Threading.SynchronizationContext.Current
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Try
            TELTAREL.ConfirmacionGuardado.Anotar("/api/clientes/guardar")
        Finally
            Threading.SynchronizationContext.SetSynchronizationContext(anterior)
        End Try
        Assert.False(TELTAREL.ConfirmacionGuardado.EsSoloLectura("/api/clientes/guardar"))
        Assert.True(TELTAREL.ConfirmacionGuardado.EsSoloLectura("/api/ventas/calcular-detalle?sucursalId=1"))
        Assert.True(TELTAREL.ConfirmacionGuardado.EsSoloLectura("/api/sesion/login"))
    End Sub
End Class
