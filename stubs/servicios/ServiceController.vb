' STAND-IN for the Windows service manager (System.ServiceProcess.ServiceController), which Mono
' does not implement. Compiled into the panel off Windows only: inside the panel's namespace it
' takes the place of the real class, so ServicioRp's calls stay as written. A service is a program
' run as a background process: stubs/servicios/sc.exe records "<name>.ruta" (its binPath) in the
' folder named by TELTAREL_SERVICIOS (default: teltarel-servicios in the temp folder); this class
' lists those services, starts one, keeps its process id in "<name>.pid", tells its state and stops it.
Imports System.ServiceProcess

Public Class ServiceController
    Implements IDisposable

    Public ReadOnly Property ServiceName As String
    Public ReadOnly Property StartType As ServiceStartMode = ServiceStartMode.Automatic
    Public ReadOnly Property CanStop As Boolean = True

    Public Sub New(nombre As String)
        ServiceName = nombre
    End Sub

    Private Shared ReadOnly Property Carpeta As String
        Get
            Dim c = Environment.GetEnvironmentVariable("TELTAREL_SERVICIOS")
            Return If(String.IsNullOrEmpty(c), Path.Combine(Path.GetTempPath(), "teltarel-servicios"), c)
        End Get
    End Property

    Public Shared Function GetServices() As ServiceController()
        If Not Directory.Exists(Carpeta) Then Return New ServiceController() {}
        Return Directory.GetFiles(Carpeta, "*.ruta").Select(Function(f) New ServiceController(Path.GetFileNameWithoutExtension(f))).ToArray()
    End Function

    Private Function Archivo(extension As String) As String
        Return Path.Combine(Carpeta, ServiceName & extension)
    End Function

    Private Function Proceso() As Process
        Try
            Dim p = Process.GetProcessById(CInt(File.ReadAllText(Archivo(".pid"))))
            Return If(p.HasExited, Nothing, p)
        Catch
            Return Nothing
        End Try
    End Function

    Public ReadOnly Property Status As ServiceControllerStatus
        Get
            If Not File.Exists(Archivo(".ruta")) Then Throw New InvalidOperationException("El servicio " & ServiceName & " no existe.")
            Return If(Proceso() Is Nothing, ServiceControllerStatus.Stopped, ServiceControllerStatus.Running)
        End Get
    End Property

    Public Sub Start()
        Dim ruta = File.ReadAllText(Archivo(".ruta")).Trim().Trim(""""c)
        Dim p = Process.Start(New ProcessStartInfo(ruta) With {.UseShellExecute = False, .WorkingDirectory = Path.GetDirectoryName(ruta)})
        File.WriteAllText(Archivo(".pid"), p.Id.ToString())
    End Sub

    Public Sub [Stop]()
        Dim p = Proceso()
        If p IsNot Nothing Then p.Kill()
    End Sub

    Public Sub WaitForStatus(deseado As ServiceControllerStatus, espera As TimeSpan)
        Dim limite = DateTime.Now + espera
        Do Until Status = deseado
            If DateTime.Now > limite Then Throw New System.ServiceProcess.TimeoutException("El servicio " & ServiceName & " no llego a " & deseado.ToString() & " a tiempo.")
            Threading.Thread.Sleep(250)
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
