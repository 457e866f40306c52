' STAND-IN for the ZKTeco fingerprint clock and its COM SDK (zkemkeeper.ZKEM), which exist only
' for Windows and a real device. Under Mono, CreateObject("zkemkeeper.ZKEM") finds this class by
' its ProgId. It answers from a clock's memory kept in a JSON file named by the environment
' variable TELTAREL_RELOJ_ZKTECO:
'   {"Relojes":[{"Ip":"127.0.0.1","Puerto":4370,"Serial":"...","DesfaseSegundos":0,
'     "Usuarios":[{"Numero":"1","Nombre":"Ana","Activo":true,"Foto":"<base64 jpg>"}],
'     "Checadas":[{"Numero":"1","FechaHora":"2026-12-01T08:00:00","VerifyMode":1,"TipoMarca":0,"WorkCode":0}]}]}
' Connect_Net fails for an ip/port that the file does not hold. SetDeviceTime2 writes the new
' offset back to the file. Only the members RelojZKTeco calls are here.
Imports System.Runtime.InteropServices
Imports System.Text.Json

<ProgId("zkemkeeper.ZKEM")>
Public Class ZkemSimulado

    Public Class UsuarioSimulado
        Public Property Numero As String = ""
        Public Property Nombre As String = ""
        Public Property Activo As Boolean = True
        Public Property Foto As String = ""
    End Class

    Public Class ChecadaSimulada
        Public Property Numero As String = ""
        Public Property FechaHora As DateTime
        Public Property VerifyMode As Integer
        Public Property TipoMarca As Integer
        Public Property WorkCode As Integer
    End Class

    Public Class RelojSimulado
        Public Property Ip As String = ""
        Public Property Puerto As Integer
        Public Property Serial As String = ""
        Public Property DesfaseSegundos As Double
        Public Property Usuarios As New List(Of UsuarioSimulado)
        Public Property Checadas As New List(Of ChecadaSimulada)
    End Class

    Public Class MemoriaSimulada
        Public Property Relojes As New List(Of RelojSimulado)
    End Class

    Private memoria As MemoriaSimulada
    Private reloj As RelojSimulado
    Private ultimoError As Integer
    Private posChecada As Integer = -1
    Private posUsuario As Integer = -1

    Private Shared ReadOnly Property Archivo As String
        Get
            Return If(Environment.GetEnvironmentVariable("TELTAREL_RELOJ_ZKTECO"), "")
        End Get
    End Property

    Public Function Connect_Net(ip As String, puerto As Integer) As Boolean
        reloj = Nothing
        If Archivo <> "" AndAlso File.Exists(Archivo) Then
            memoria = JsonSerializer.Deserialize(Of MemoriaSimulada)(File.ReadAllText(Archivo))
            reloj = memoria.Relojes.FirstOrDefault(Function(r) r.Ip = ip AndAlso r.Puerto = puerto)
        End If
        ultimoError = If(reloj Is Nothing, -1, 0)
        Return reloj IsNot Nothing
    End Function

    Public Sub Disconnect()
        reloj = Nothing
    End Sub

    Public Function GetLastError(ByRef codigo As Integer) As Boolean
        codigo = ultimoError
        Return True
    End Function

    ''' <summary>
    ''' Only status 6 is answered here and every other status gives False, unlike the SDK, which
    ''' also reports other counts such as users.
    ''' </summary>
    Public Function GetDeviceStatus(maquina As Integer, estado As Integer, ByRef valor As Integer) As Boolean
        ' Status 6 is the number of punches kept.
        If reloj Is Nothing OrElse estado <> 6 Then Return False
        valor = reloj.Checadas.Count
        Return True
    End Function

    Public Function ReadGeneralLogData(maquina As Integer) As Boolean
        If reloj Is Nothing Then Return False
        posChecada = 0
        Return True
    End Function

    Public Function SSR_GetGeneralLogData(maquina As Integer, ByRef numero As String, ByRef verifyMode As Integer, ByRef tipoMarca As Integer,
                                          ByRef anio As Integer, ByRef mes As Integer, ByRef dia As Integer,
                                          ByRef hora As Integer, ByRef minuto As Integer, ByRef segundo As Integer, ByRef workCode As Integer) As Boolean
        If reloj Is Nothing OrElse posChecada < 0 OrElse posChecada >= reloj.Checadas.Count Then Return False
        Dim c = reloj.Checadas(posChecada)
        posChecada += 1
        numero = c.Numero : verifyMode = c.VerifyMode : tipoMarca = c.TipoMarca : workCode = c.WorkCode
        anio = c.FechaHora.Year : mes = c.FechaHora.Month : dia = c.FechaHora.Day
        hora = c.FechaHora.Hour : minuto = c.FechaHora.Minute : segundo = c.FechaHora.Second
        Return True
    End Function

    Public Function ReadAllUserID(maquina As Integer) As Boolean
        If reloj Is Nothing Then Return False
        posUsuario = 0
        Return True
    End Function

    Public Function SSR_GetAllUserInfo(maquina As Integer, ByRef numero As String, ByRef nombre As String, ByRef clave As String,
                                       ByRef privilegio As Integer, ByRef activo As Boolean) As Boolean
        If reloj Is Nothing OrElse posUsuario < 0 OrElse posUsuario >= reloj.Usuarios.Count Then Return False
        Dim u = reloj.Usuarios(posUsuario)
        posUsuario += 1
        ' The password is always empty and the privilege always 0 here, whatever the user has,
        ' unlike the SDK, which returns the stored values.
        numero = u.Numero : nombre = u.Nombre : clave = "" : privilegio = 0 : activo = u.Activo
        Return True
    End Function

    Private Function Foto(nombreArchivo As String) As Byte()
        If reloj Is Nothing Then Return Nothing
        Dim numero = Path.GetFileNameWithoutExtension(nombreArchivo)
        Dim u = reloj.Usuarios.FirstOrDefault(Function(x) x.Numero = numero AndAlso x.Foto <> "")
        Return If(u Is Nothing, Nothing, Convert.FromBase64String(u.Foto))
    End Function

    Private Shared Function Carpeta(ruta As String) As String
        Return ruta.TrimEnd("\"c, "/"c)
    End Function

    Public Function GetAllUserPhoto(maquina As Integer, ruta As String) As Boolean
        If reloj Is Nothing Then Return False
        For Each u In reloj.Usuarios.Where(Function(x) x.Foto <> "")
            File.WriteAllBytes(Path.Combine(Carpeta(ruta), u.Numero & ".jpg"), Convert.FromBase64String(u.Foto))
        Next
        Return True
    End Function

    Public Function DownloadUserPhoto(maquina As Integer, nombreArchivo As String, ruta As String) As Boolean
        Dim datos = Foto(nombreArchivo)
        If datos Is Nothing Then Return False
        File.WriteAllBytes(Path.Combine(Carpeta(ruta), nombreArchivo), datos)
        Return True
    End Function

    Public Function DownloadUserPhotoDataStr(maquina As Integer, nombreArchivo As String, ByRef base64 As String, ByRef largo As Integer) As Boolean
        Dim datos = Foto(nombreArchivo)
        If datos Is Nothing Then Return False
        base64 = Convert.ToBase64String(datos) : largo = base64.Length
        Return True
    End Function

    Public Function GetPhotoByName(maquina As Integer, nombreArchivo As String, ByRef buffer As Byte(), ByRef largo As Integer) As Boolean
        Dim datos = Foto(nombreArchivo)
        If datos Is Nothing OrElse datos.Length > buffer.Length Then Return False
        Array.Copy(datos, buffer, datos.Length) : largo = datos.Length
        Return True
    End Function

    Public Function GetPhotoCount(maquina As Integer, ByRef cuantas As Integer, bandera As Integer) As Boolean
        If reloj Is Nothing Then Return False
        cuantas = reloj.Usuarios.Where(Function(x) x.Foto <> "").Count()
        Return True
    End Function

    Public Function GetUserFacePhotoCount(maquina As Integer, ByRef cuantas As Integer) As Boolean
        Return GetPhotoCount(maquina, cuantas, 0)
    End Function

    Public Function GetSerialNumber(maquina As Integer, ByRef serial As String) As Boolean
        If reloj Is Nothing Then Return False
        serial = reloj.Serial
        Return True
    End Function

    Public Function GetDeviceTime(maquina As Integer, ByRef anio As Integer, ByRef mes As Integer, ByRef dia As Integer,
                                  ByRef hora As Integer, ByRef minuto As Integer, ByRef segundo As Integer) As Boolean
        If reloj Is Nothing Then Return False
        Dim t = DateTime.Now.AddSeconds(reloj.DesfaseSegundos)
        anio = t.Year : mes = t.Month : dia = t.Day : hora = t.Hour : minuto = t.Minute : segundo = t.Second
        Return True
    End Function

    Public Function SetDeviceTime2(maquina As Integer, anio As Integer, mes As Integer, dia As Integer,
                                   hora As Integer, minuto As Integer, segundo As Integer) As Boolean
        If reloj Is Nothing Then Return False
        reloj.DesfaseSegundos = Math.Round((New DateTime(anio, mes, dia, hora, minuto, segundo) - DateTime.Now).TotalSeconds)
        File.WriteAllText(Archivo, JsonSerializer.Serialize(memoria))
        Return True
    End Function
End Class
