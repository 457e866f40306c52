Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' Envuelve el SDK COM de ZKTeco (zkemkeeper) para hablar con los checadores:
''' lectura de checadas, usuarios, fotos, serial y hora del equipo.
'''
''' Detalles del SDK que hay que tener presentes:
'''   * Es una libreria de 32 bits: quien la use debe correr en x86 (no AnyCPU/x64).
'''   * Se llama por tiempo de ejecucion (CreateInstance + InvokeMember o llamadas
'''     tardias sobre el objeto COM).
'''
''' Convencion de los metodos Llamar(...): los argumentos van en "args" y en "porRef"
''' se listan los indices de los que se pasan por referencia; el SDK deja en el
''' array los valores que regresa.
''' </summary>
Public Class RelojZKTeco
    Implements IDisposable

    ''' <summary>
    ''' Calls such as zk.Connect_Net are late-bound, which compiles only with Option Strict Off in
    ''' this file.
    ''' </summary>
    Private zk As Object
    ''' <summary>
    ''' Only Conectar sets this to True; the read methods check it before touching zk.
    ''' </summary>
    Private conectado As Boolean

    Public Property Diagnostico As String = ""

    ''' <summary>Llama un metodo del SDK por tiempo de ejecucion. En "porRef" van los
    ''' indices (base 0) de los argumentos que se pasan por referencia.</summary>
    Private Function Llamar(nombre As String, args() As Object, ParamArray porRef() As Integer) As Object
        ' Each index in porRef must be below args.Length, or setting the modifier throws.
        Dim modif As New System.Reflection.ParameterModifier(args.Length)
        For Each i As Integer In porRef
            modif(i) = True
        Next
        ' InvokeMember writes by-reference results back into args, so callers read their outputs
        ' from the same array afterwards.
        Return zk.GetType.InvokeMember(nombre, System.Reflection.BindingFlags.InvokeMethod, Nothing, zk, args, New System.Reflection.ParameterModifier() {modif}, Nothing, Nothing)
    End Function

    ''' <summary>Ultimo codigo de error del SDK; 0 si no hubo o no se pudo leer.</summary>
    Public Function CodigoError() As Integer
        Try
            ' The error code comes back through the by-reference slot; if the call fails, the
            ' catch returns 0.
            Dim err() As Object = {0}
            Llamar("GetLastError", err, 0)
            Return CInt(err(0))
        Catch
            Return 0
        End Try
    End Function

    Public ReadOnly Property EstaConectado As Boolean
        Get
            Return conectado
        End Get
    End Property

    Public Shared ReadOnly Property AyudaSdkNoRegistrado As String
        Get
            Return "No se encontro el SDK de ZKTeco en esta computadora." & Environment.NewLine &
                   "Hay que copiar las DLL del SDK a SysWOW64 y correr regsvr32 sobre zkemkeeper.dll (es lo que hace Register_SDK.bat del propio SDK; el instalador lo automatiza)." & Environment.NewLine &
                   "Ojo: el SDK es de 32 bits, asi que el programa tiene que correr en x86."
        End Get
    End Property

    ''' <summary>Conecta por TCP. Tira InvalidOperationException si el SDK
    ''' no esta registrado en esta computadora.</summary>
    Public Function Conectar(ip As String, puerto As Integer) As Boolean
        Try
            Try
                zk = CreateObject("zkemkeeper.ZKEM")
            Catch ex As Exception
                Throw New InvalidOperationException(AyudaSdkNoRegistrado, ex)
            End Try
            ' A new COM instance is created on every call.
            conectado = zk.Connect_Net(ip, puerto)
            Return conectado
        Catch ex As COMException
            ' Any COMException, whether from creating the object or from Connect_Net, is reported
            ' with the registration help text and kept as the inner exception.
            Throw New InvalidOperationException(AyudaSdkNoRegistrado, ex)
        End Try
    End Function

    Public Sub Desconectar()
        Try
            ' Errors are swallowed and the Finally always clears the flag, so Dispose can still
            ' run after a broken connection.
            If zk IsNot Nothing AndAlso conectado Then zk.Disconnect()
        Catch
        Finally
            conectado = False
        End Try
    End Sub

    ''' <summary>
    ''' Descarga el registro del reloj (ReadGeneralLogData / SSR_GetGeneralLogData) y
    ''' regresa solo las checadas desde fechaCorte, que son las que hay que subir.
    ''' El SDK las entrega todas. Deja en Diagnostico un resumen (cuantas hay y cual es
    ''' la mas reciente) para el log.
    ''' </summary>
    Public Function LeerChecadas(relojId As Integer, machineNumber As Integer, fechaCorte As Date) As List(Of LecturaRelojDTO)
        If Not conectado Then Throw New InvalidOperationException("No hay conexion con el checador.")
        LeerChecadas = New List(Of LecturaRelojDTO)
        Diagnostico = ""

        ' Cuantos registros dice tener el reloj, solo para el resumen.
        Dim tiene As Integer = 0
        Try
            Dim st() As Object = {machineNumber, 6, 0}
            Llamar("GetDeviceStatus", st, 2)
            ' If this call fails, tiene stays 0; it only feeds the summary.
            tiene = CInt(st(2))
        Catch
        End Try

        ' ReadGeneralLogData must succeed first, because the SSR_GetGeneralLogData loop reads from
        ' what it loads; on failure the caller gets an empty list and a reason in Diagnostico.
        If Not CBool(zk.ReadGeneralLogData(machineNumber)) Then
            Dim codigo As Integer = CodigoError()
            Diagnostico = "El reloj no entrego su registro (codigo " & codigo & "); dice tener " & tiene & " registros."
            Exit Function
        End If

        Dim total As Integer = 0
        ' Nothing here is Date.MinValue, so the first valid punch replaces it; it is printed only
        ' when total > 0.
        Dim masReciente As Date = Nothing
        Do
            ' A fresh array on each pass keeps one record's values from leaking into the next.
            ' Slot 0 is input only, and slots 1 to 10 are filled by the SDK.
            Dim registro() As Object = {machineNumber, "", 0, 0, 0, 0, 0, 0, 0, 0, 0}
            ' A False result ends the loop; the end of data and a read error look the same here.
            If Not CBool(Llamar("SSR_GetGeneralLogData", registro, 1, 2, 3, 4, 5, 6, 7, 8, 9, 10)) Then Exit Do
            Dim numero As String = CStr(registro(1))
            Dim verifyMode As Integer = CInt(registro(2))
            Dim tipoMarca As Integer = CInt(registro(3))
            Dim anos As Integer = CInt(registro(4))
            Dim meses As Integer = CInt(registro(5))
            Dim dias As Integer = CInt(registro(6))
            Dim horas As Integer = CInt(registro(7))
            Dim minutos As Integer = CInt(registro(8))
            Dim segundos As Integer = CInt(registro(9))
            Dim workCode As Integer = CInt(registro(10))
            Try
                ' Out-of-range parts throw and land in the empty Catch, so that record is skipped
                ' and not counted in total.
                Dim fecha As Date = New Date(anos, meses, dias, horas, minutos, segundos)
                total += 1
                If fecha > masReciente Then masReciente = fecha
                ' The cutoff is inclusive and compares full date and time, so a cutoff with a time
                ' part drops earlier punches from that same day.
                If fecha >= fechaCorte Then
                    LeerChecadas.Add(New LecturaRelojDTO With {
                        .RelojId = relojId, .NumeroChecada = numero, .FechaHora = fecha,
                        .TipoMarca = tipoMarca, .VerifyMode = verifyMode, .WorkCode = workCode})
                End If
            Catch
            End Try
        Loop

        Diagnostico = "El reloj entrego " & total & " registros (dice tener " & tiene & ")" &
                      If(total > 0, "; la marca mas reciente es del " & masReciente.ToString("dd/MM/yyyy HH:mm"), "") &
                      "; desde " & fechaCorte.ToString("dd/MM/yyyy") & ": " & LeerChecadas.Count & "."
    End Function

    ''' <summary>Los usuarios que hay en el reloj (numero, nombre y si esta activo).</summary>
    Public Function LeerEmpleados(machineNumber As Integer) As List(Of EmpleadoRelojDTO)
        If Not conectado Then Throw New InvalidOperationException("No hay conexion con el checador.")
        LeerEmpleados = New List(Of EmpleadoRelojDTO)

        ' If the user list cannot be loaded, the result is an empty list with no diagnostic.
        If Not CBool(zk.ReadAllUserID(machineNumber)) Then Exit Function

        Do
            Dim usuario() As Object = {machineNumber, "", "", "", 0, False}
            If Not CBool(Llamar("SSR_GetAllUserInfo", usuario, 1, 2, 3, 4, 5)) Then Exit Do
            Dim numeroEntero As Integer
            ' Non-numeric numbers are skipped silently, and leading zeros are lost, so "007"
            ' becomes 7.
            If Integer.TryParse(If(CStr(usuario(1)), "").Trim(), numeroEntero) Then
                LeerEmpleados.Add(New EmpleadoRelojDTO With {.NumeroChecada = numeroEntero, .Nombre = If(CStr(usuario(2)), "").Trim(), .Activo = CBool(usuario(5))})
            End If
        Loop
    End Function

    ''' <summary>Resumen de la ultima descarga de fotos, para el log.</summary>
    Public Property DiagnosticoFotos As String = ""

    ''' <summary>Descarga las fotos de los usuarios pedidos.
    ''' No todos los checadores soportan el mismo camino, asi que se prueban varios y
    ''' se queda con el primero que funcione.</summary>
    Public Function LeerFotos(machineNumber As Integer, numeros As List(Of String)) As List(Of FotoRelojDTO)
        If Not conectado Then Throw New InvalidOperationException("No hay conexion con el checador.")
        LeerFotos = New List(Of FotoRelojDTO)
        DiagnosticoFotos = ""
        If numeros Is Nothing OrElse numeros.Count = 0 Then Exit Function

        ' A GUID folder per call keeps parallel downloads from mixing files; the Finally deletes
        ' it.
        Dim carpeta As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "teltarel_fotos_" & Guid.NewGuid().ToString("N"))
        Try
            IO.Directory.CreateDirectory(carpeta)
            ' Primer camino rapido (descarga directo a la carpeta temporal); algunos
            ' equipos no lo soportan, asi que lo intentamos sin preocuparnos si falla.
            Try : zk.GetAllUserPhoto(machineNumber, carpeta & "\") : Catch : End Try
            ' The methods are tried in order, and the first non-empty result wins; an empty file
            ' counts as a miss.
            For Each numero As String In numeros
                Dim bytes As Byte() = Nothing
                ' Lo descargado por archivo
                Dim archivo As String = BuscarFotoDescargada(carpeta, numero)
                If archivo <> "" Then bytes = IO.File.ReadAllBytes(archivo)
                ' DownloadUserPhoto (foto por archivo)
                If bytes Is Nothing OrElse bytes.Length = 0 Then bytes = FotoAArchivo(machineNumber, numero, carpeta)
                ' Imagen en base64
                If bytes Is Nothing OrElse bytes.Length = 0 Then bytes = FotoBase64(machineNumber, numero)
                ' Lector por nombre de archivo
                If bytes Is Nothing OrElse bytes.Length = 0 Then bytes = FotoPorNombre(machineNumber, numero)
                If bytes IsNot Nothing AndAlso bytes.Length > 0 Then
                    LeerFotos.Add(New FotoRelojDTO With {.NumeroChecada = numero, .Datos = bytes})
                End If
            Next
            DiagnosticoFotos = "Fotos: " & LeerFotos.Count & " de " & numeros.Count & " pedidas"
            ' Extra device counts are gathered only when no photo was found at all.
            If LeerFotos.Count = 0 Then
                ' A ver que sabe el reloj, para diagnosticar un equipo nuevo
                Dim info As New List(Of String)
                Try
                    Dim pc() As Object = {machineNumber, 0, 0}
                    If CBool(Llamar("GetPhotoCount", pc, 1)) Then info.Add("fotos flag 0: " & CInt(pc(1)))
                    Dim pc2() As Object = {machineNumber, 0, 1}
                    If CBool(Llamar("GetPhotoCount", pc2, 1)) Then info.Add("fotos flag 1: " & CInt(pc2(1)))
                    Dim pr() As Object = {machineNumber, 0}
                    If CBool(Llamar("GetUserFacePhotoCount", pr, 1)) Then info.Add("fotos rostro: " & CInt(pr(1)))
                Catch : End Try
                ' This file count shows whether the bulk GetAllUserPhoto download wrote anything.
                Try : info.Add("archivos descargados: " & IO.Directory.GetFiles(carpeta).Length) : Catch : End Try
                If info.Count > 0 Then DiagnosticoFotos &= " (" & String.Join("; ", info) & ")"
            End If
        Finally
            Try
                ' Cleanup errors are ignored, so they never replace the result or an exception
                ' already in flight.
                If IO.Directory.Exists(carpeta) Then IO.Directory.Delete(carpeta, True)
            Catch
            End Try
        End Try
    End Function

    Private Shared Function BuscarFotoDescargada(carpeta As String, numero As String) As String
        ' Exact names are checked first. The scan then also accepts names ending in "-" or "_"
        ' plus the number, so for "15", "0012_15.jpg" matches but "115.jpg" does not. The first
        ' match in GetFiles order is returned.
        Dim ext() As String = {".jpg", ".jpeg", ".bmp"}
        For Each e In ext
            Dim c As String = System.IO.Path.Combine(carpeta, numero & e)
            If IO.File.Exists(c) Then Return c
        Next
        For Each archivo As String In IO.Directory.GetFiles(carpeta)
            Dim extn As String = System.IO.Path.GetExtension(archivo).ToLowerInvariant()
            Dim nombre As String = System.IO.Path.GetFileNameWithoutExtension(archivo).Trim()
            If extn = ".jpg" OrElse extn = ".jpeg" OrElse extn = ".bmp" Then
                If String.Equals(nombre, numero, StringComparison.OrdinalIgnoreCase) OrElse
                   nombre.EndsWith("-" & numero, StringComparison.OrdinalIgnoreCase) OrElse
                   nombre.EndsWith("_" & numero, StringComparison.OrdinalIgnoreCase) Then
                    Return archivo
                End If
            End If
        Next
        Return ""
    End Function

    Private Function FotoAArchivo(machineNumber As Integer, numero As String, carpeta As String) As Byte()
        For Each ext In {".jpg", ".jpeg", ".bmp"}
            Dim nombreFoto As String = numero & ext
            Try
                ' A True result is not enough; the file must also exist under the expected name.
                If CBool(zk.DownloadUserPhoto(machineNumber, nombreFoto, carpeta & "\")) Then
                    Dim ruta As String = System.IO.Path.Combine(carpeta, nombreFoto)
                    If IO.File.Exists(ruta) Then Return IO.File.ReadAllBytes(ruta)
                End If
            Catch
            End Try
        Next
        Return Nothing
    End Function

    Private Function FotoBase64(machineNumber As Integer, numero As String) As Byte()
        For Each ext In {".jpg", ".jpeg", ".bmp"}
            Dim nombreFoto As String = numero & ext
            Try
                Dim args() As Object = {machineNumber, nombreFoto, "", 0}
                Dim textoBase64 As String = ""
                ' An empty string or invalid base64 moves on to the next extension.
                If CBool(Llamar("DownloadUserPhotoDataStr", args, 2, 3)) Then textoBase64 = CStr(args(2))
                If textoBase64 <> "" Then
                    Try : Return Convert.FromBase64String(textoBase64) : Catch : End Try
                End If
            Catch
            End Try
        Next
        Return Nothing
    End Function

    Private Function FotoPorNombre(machineNumber As Integer, numero As String) As Byte()
        For Each nombre In {numero & ".jpg", numero & ".jpeg", numero & ".bmp"}
            Try
                ' The 512 * 1024 = 524288-byte buffer is passed by reference, and slot 3 returns
                ' the real size; only that many bytes are copied.
                Dim args() As Object = {machineNumber, nombre, New Byte(512 * 1024 - 1) {}, 0}
                If CBool(Llamar("GetPhotoByName", args, 2, 3)) AndAlso CInt(args(3)) > 0 Then
                    Dim datos(CInt(args(3)) - 1) As Byte
                    Array.Copy(CType(args(2), Byte()), datos, datos.Length)
                    Return datos
                End If
            Catch
            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>Serial leido en vivo del reloj. Regresa "" si no se pudo leer.</summary>
    Public Function LeerSerial(machineNumber As Integer) As String
        If Not conectado Then Return ""
        Try
            Dim args(1) As Object : args(0) = machineNumber : args(1) = ""
            If Not CBool(Llamar("GetSerialNumber", args, 1)) Then Return ""
            ' Null characters are removed along with surrounding whitespace.
            Return CStr(args(1)).Replace(vbNullChar, "").Trim()
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>Fecha y hora del reloj. Regresa Nothing si no se pudo leer.</summary>
    Public Function LeerHora(machineNumber As Integer) As Date?
        If Not conectado Then Return Nothing
        Try
            Dim args() As Object = {machineNumber, 0, 0, 0, 0, 0, 0}
            If Not CBool(Llamar("GetDeviceTime", args, 1, 2, 3, 4, 5, 6)) Then Return Nothing
            ' Invalid date parts throw, and the Catch turns that into Nothing.
            Return New Date(CInt(args(1)), CInt(args(2)), CInt(args(3)), CInt(args(4)), CInt(args(5)), CInt(args(6)))
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>Pone la fecha y hora del reloj con las de la computadora.</summary>
    Public Function SincronizarHora(machineNumber As Integer) As Boolean
        If Not conectado Then Return False
        Try
            ' The local computer time is sent at one-second precision.
            Dim ahora As Date = Date.Now
            Return CBool(zk.SetDeviceTime2(machineNumber, ahora.Year, ahora.Month, ahora.Day, ahora.Hour, ahora.Minute, ahora.Second))
        Catch
            Return False
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Desconectar()
        ' FinalReleaseComObject drops every reference to the COM object; setting zk to Nothing
        ' makes a second Dispose a no-op.
        If zk IsNot Nothing Then
            Try : Marshal.FinalReleaseComObject(zk) : Catch : End Try
            zk = Nothing
        End If
        GC.SuppressFinalize(Me)
    End Sub
End Class
