' Takes the panel's ServicioRp helper through install, start, restart, stop and uninstall of a
' server. It puts the service manager from stubs/servicios first on PATH and uses a fresh temp
' folder named in TELTAREL_SERVICIOS. For the server it writes a shell script that only sleeps.
' The state is checked with Existe and Estado after each step.
Imports TELTAREL.Panel

' 004: the panel installs, starts and stops the server as a service (ServicioRp). Off Windows the
' service manager is the stand-in in stubs/servicios, found on PATH as the panel finds sc.exe.
Public Class ServicioPanelTests
    ''' <summary>
    ''' CallerFilePath fills in the compile-time path of this source file. That lets the repository
    ''' root be found from the source tree rather than from the build output.
    ''' </summary>
    Private Shared Function Fuente(<Runtime.CompilerServices.CallerFilePath> Optional ruta As String = "") As String
        Return ruta
    End Function

    <Fact>
    Public Sub ServicioRp_InstalaArrancaDetieneYQuitaElServidor()
        ' Two levels up from tests/TELTAREL.Mono.Tests is the repository root, which holds stubs.
        Dim raiz = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(Fuente()), "..", ".."))
        ' The ':' separator is the Unix PATH form. Prepending the folder makes its tools win over
        ' any others of the same name.
        Environment.SetEnvironmentVariable("PATH", Path.Combine(raiz, "stubs", "servicios") & ":" & Environment.GetEnvironmentVariable("PATH"))
        Dim carpeta = Path.Combine(Path.GetTempPath(), "servicios_" & Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("TELTAREL_SERVICIOS", carpeta)
        Dim servidor = Path.Combine(Path.GetTempPath(), "servidor_" & Guid.NewGuid().ToString("N") & ".sh")
        ' The script sleeps for 120 seconds so that the service stays Running through the checks.
        ' exec lets sleep replace the shell process.
        File.WriteAllText(servidor, "#!/bin/sh" & vbLf & "exec sleep 120" & vbLf)
        ' Without the execute bit, the service manager could not launch the script.
        Process.Start("chmod", "+x " & servidor).WaitForExit()

        Assert.False(ServicioRp.Existe())
        ServicioRp.Instalar(servidor, 5083)
        Assert.True(ServicioRp.Existe())
        Assert.Equal(ServiceProcess.ServiceControllerStatus.Stopped, ServicioRp.Estado())
        ServicioRp.Iniciar(10)
        Assert.Equal(ServiceProcess.ServiceControllerStatus.Running, ServicioRp.Estado())
        ServicioRp.Reiniciar(10)
        Assert.Equal(ServiceProcess.ServiceControllerStatus.Running, ServicioRp.Estado())
        ServicioRp.Detener(10)
        Assert.Equal(ServiceProcess.ServiceControllerStatus.Stopped, ServicioRp.Estado())
        ServicioRp.Desinstalar()
        Assert.False(ServicioRp.Existe())
        Directory.Delete(carpeta, True)
        File.Delete(servidor)
    End Sub
End Class
