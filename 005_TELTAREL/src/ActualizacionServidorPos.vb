''' <summary>
''' Actualizacion del propio servidor: consulta el portal, baja el paquete de
''' este sistema, lo verifica y lo instala. No se duplica HTTP ni la huella
''' sha256: se reutiliza ActualizacionPos (Consultar / HayVersionNueva /
''' HashDeArchivo). Lo propio de esta clase es lo especifico del servidor:
'''  - el Producto es distinto ("TELTAREL Servidor[ Linux]");
'''  - Windows: se baja un .exe y se ejecuta el instalador silencioso elevado
'''    (el operador acepta el UAC).
'''  - Linux: se baja un .tar.gz; si existe la carpeta de actualizacion de la
'''    maquina se entrega ahi como pendiente.tar.gz, si no se extrae y se corre
'''    instalar.sh en un proceso desligado del servidor.
'''  El reinicio del servicio es aparte (<b>ReiniciarServicio</b>).
''' </summary>
Public Module ActualizacionServidorPos

    ''' <summary>
    ''' The portal publishes Windows and Linux server packages under different product names, so
    ''' this decides which package is offered.
    ''' </summary>
    Public ReadOnly Property Producto As String
        Get
            If Not Net48Compat.IsWindows() Then Return "TELTAREL Servidor Linux"
            Return "TELTAREL Servidor"
        End Get
    End Property

    ''' <summary>Consulta si hay una version nueva de este servidor en el portal.
    ''' Devuelve Nothing si no hay nada publicado.</summary>
    Public Function Consultar() As ActualizacionPos.InfoActualizacion
        Return ActualizacionPos.Consultar(Producto)
    End Function

    ''' <summary>Si la version publicada es mas nueva que la que esta corriendo.</summary>
    Public Function HayVersionNueva(info As ActualizacionPos.InfoActualizacion) As Boolean
        Return ActualizacionPos.HayVersionNueva(info)
    End Function

    ''' <summary>Version publicada que se descargo por ultima vez; se anota como
    ''' destino de la actualizacion al instalar. Es "" si no se ha descargado nada.</summary>
    Public Property VersionPublicadaEnCurso As String = ""

    ''' <summary>Baja el paquete de la actualizacion (instalador .exe en Windows,
    ''' .tar.gz en Linux) a la carpeta temporal, con avance, y verifica su
    ''' huella (sha256). Antes borra de esa carpeta los paquetes viejos (.exe y
    ''' .gz). Devuelve la ruta del paquete verificado.</summary>
    Public Function Descargar(info As ActualizacionPos.InfoActualizacion,
            Optional avance As Action(Of Integer) = Nothing) As String
        If info Is Nothing Then Throw New InvalidOperationException("No hay ninguna version publicada para este servidor.")
        ' Only a blank hash is rejected here. Any other value is judged solely by the comparison
        ' after the download.
        If String.IsNullOrWhiteSpace(info.Sha256) Then
            Throw New InvalidOperationException("La version publicada no trae SHA-256. No se instala nada que no se pueda verificar.")
        End If

        'Se fija antes de bajar para que la marca de la actualizacion lleve la
        'version que se va a instalar
        VersionPublicadaEnCurso = If(info.Version, "")

        'Que el paquete sea de este mismo sistema: un .exe en Windows y un
        '.tar.gz en Linux. Asi el operador recibe un mensaje claro en el momento
        'en lugar de un fallo posterior.
        Dim esperados = If(Net48Compat.IsWindows(),
            New String() {".exe"}, New String() {".tar.gz", ".tgz", ".gz"})
        ' A plain ".gz" is accepted, but it is still saved with a ".tar.gz" name and later
        ' extracted with tar xzf.
        If Not esperados.Any(Function(e) info.Url.EndsWith(e, StringComparison.OrdinalIgnoreCase)) Then
            Throw New InvalidOperationException(
                "Lo publicado para " & Producto & " no es un paquete de este sistema (" & info.Url & "). " &
                "Se esperaba " & String.Join(" o ", esperados) &
                ". Revisa que se haya publicado el paquete del producto correcto.")
        End If

        Dim ext = If(Net48Compat.IsWindows(), ".exe", ".tar.gz")
        ' One file per version, for example "TELTAREL-Servidor-Linux-3.800.tar.gz".
        Dim destino = System.IO.Path.Combine(System.IO.Path.GetTempPath(),
            "teltarel-actualizacion", Producto.Replace(" ", "-") & "-" & info.Version & ext)
        System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(destino))

        'Los paquetes de antes (.exe o .gz) se borran para no dejarlos tirados
        Try
            ' Every other .exe or .gz in the folder is removed, whatever its version. The current
            ' destination is kept and overwritten by FileMode.Create. The first failure ends the
            ' cleanup silently.
            For Each f In System.IO.Directory.GetFiles(System.IO.Path.GetDirectoryName(destino))
                If Not String.Equals(f, destino, StringComparison.OrdinalIgnoreCase) _
                   AndAlso (f.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) OrElse
                            f.EndsWith(".gz", StringComparison.OrdinalIgnoreCase)) Then
                    System.IO.File.Delete(f)
                End If
            Next
        Catch
            'Si no se puede borrar un paquete viejo no pasa nada: la huella de
            'abajo verifica el que se baja
        End Try

        'Se baja por bloques al disco, con avance, y se verifica la huella
        Using hc As New Net.Http.HttpClient() With {.Timeout = TimeSpan.FromMinutes(15)}
            Using resp = hc.GetAsync(info.Url, Net.Http.HttpCompletionOption.ResponseHeadersRead).GetAwaiter().GetResult()
                resp.EnsureSuccessStatusCode()
                Dim total = If(resp.Content.Headers.ContentLength, info.TamanoBytes)
                Using origen = resp.Content.ReadAsStreamAsync().GetAwaiter().GetResult(),
                      salida = New System.IO.FileStream(destino, System.IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.None)
                    Dim bloque(80 * 1024 - 1) As Byte
                    Dim leidos As Integer
                    Dim acumulado As Long = 0
                    Do
                        leidos = origen.Read(bloque, 0, bloque.Length)
                        If leidos <= 0 Then Exit Do
                        salida.Write(bloque, 0, leidos)
                        acumulado += leidos
                        If avance IsNot Nothing AndAlso total > 0 Then
                            ' Reported on every block, so the same percentage repeats. A 100 MB
                            ' package gives about 1280 calls.
                            avance(CInt(Math.Min(100, acumulado * 100 \ total)))
                        End If
                    Loop
                End Using
            End Using
        End Using
        ' Only whitespace is trimmed; OrdinalIgnoreCase accepts a hash published in uppercase.
        If Not String.Equals(ActualizacionPos.HashDeArchivo(destino), info.Sha256.Trim(), StringComparison.OrdinalIgnoreCase) Then
            Try : System.IO.File.Delete(destino) : Catch : End Try
            Throw New InvalidOperationException("El paquete descargado NO coincide con su huella publicada. No se instalo nada.")
        End If

        Return destino
    End Function

    ''' <summary>Instala el paquete descargado. Antes anota la marca de
    ''' actualizacion en curso (ver ActualizacionVerificadaPos).
    ''' - Windows: instalador .exe silencioso y elevado.
    ''' - Linux: si existe la carpeta de actualizacion de la maquina, el paquete
    '''   se entrega ahi como pendiente.tar.gz; si no, un guion lo extrae y
    '''   corre instalar.sh desligado del proceso actual.</summary>
    Public Sub Instalar(rutaPaquete As String)
        ' Expects the path returned by Descargar. The package's hash is not checked again here.
        If Not System.IO.File.Exists(rutaPaquete) Then
            Throw New InvalidOperationException("No se encuentra el paquete descargado.")
        End If

        'Se anota la marca antes de aplicar: si el servidor nuevo no confirma su
        'arranque, queda constancia de la version previa y la buscada
        ActualizacionVerificadaPos.Anotar("3.760", VersionPublicadaEnCurso)

        ' Process.Start returns as soon as the elevated installer starts. A cancelled UAC prompt
        ' throws, and by then the marker is already written.
        If Net48Compat.IsWindows() Then
            'Instalador silencioso y elevado (el operador acepta el UAC)
            Dim startInfo As New ProcessStartInfo(rutaPaquete, ActualizacionPos.ArgumentosInstalador) With {
                .UseShellExecute = True,
                .Verb = "runas"
            }
            Process.Start(startInfo)
            Return
        End If

        Dim raiz = CarpetaMaquina.Carpeta("actualizacion")
        Dim entrega = System.IO.Path.Combine(raiz, "pendiente.tar.gz")
        ' When this folder exists the package is only delivered. Nothing is executed from here.
        If System.IO.Directory.Exists(raiz) Then
            'Se copia primero como "subiendo.tmp" en la misma carpeta y luego se
            'mueve, para que nunca se vea un pendiente.tar.gz a medias.
            Dim rutaSubiendo = System.IO.Path.Combine(raiz, "subiendo.tmp")
            ' File.Move without overwrite throws if the target exists, hence the deletes. Staging
            ' in the same folder keeps the final step a rename.
            If System.IO.File.Exists(rutaSubiendo) Then System.IO.File.Delete(rutaSubiendo)
            System.IO.File.Copy(rutaPaquete, rutaSubiendo, True)
            If System.IO.File.Exists(entrega) Then System.IO.File.Delete(entrega)
            System.IO.File.Move(rutaSubiendo, entrega)
            Return
        End If

        'Sin carpeta de entrega: un guion extrae el paquete y corre instalar.sh.
        'Se lanza con setsid y la salida a un log para que siga vivo aunque el
        'proceso del servidor muera durante la instalacion.
        Dim tmp = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "teltarel-actualizacion")
        Dim carpeta = System.IO.Path.Combine(tmp, "paquete")
        Dim rutaGuion = System.IO.Path.Combine(tmp, "aplicar.sh")
        ' set -e stops at the first failing step, so instalar.sh never runs after a failed
        ' extraction. The package must contain teltarel-linux/instalar.sh at its top level. The
        ' paquete folder is wiped on every run.
        Dim guion = "#!/bin/sh" & vbLf &
            "set -e" & vbLf &
            "rm -rf " & ComillasSh(carpeta) & vbLf &
            "mkdir -p " & ComillasSh(carpeta) & vbLf &
            "tar xzf " & ComillasSh(rutaPaquete) & " -C " & ComillasSh(carpeta) & vbLf &
            "cd " & ComillasSh(carpeta) & "/teltarel-linux" & vbLf &
            "chmod +x ./instalar.sh" & vbLf &
            "./instalar.sh" & vbLf
        System.IO.File.WriteAllText(rutaGuion, guion.Replace(vbCrLf, vbLf))
        ' setsid puts the script in a new session, and the trailing & lets sh -c return at once.
        ' Output goes to /tmp/teltarel-actualizacion.log.
        Dim arranque As New ProcessStartInfo("/bin/sh",
            "-c ""setsid sh '" & rutaGuion & "' >/tmp/teltarel-actualizacion.log 2>&1 &""") With {
            .UseShellExecute = False, .RedirectStandardOutput = False
        }
        Process.Start(arranque)
    End Sub

    'Entrecomilla un valor para sh: dentro de comillas simples nada se expande
    Private Function ComillasSh(valor As String) As String
        ' Each quote closes, escapes and reopens the string: it's becomes 'it'\''s'.
        Return "'" & valor.Replace("'", "'\''") & "'"
    End Function

    ''' <summary>Reinicia el servicio del servidor despues de aplicar el paquete,
    ''' para que el motor nuevo arranque. En Windows crea y ejecuta una tarea
    ''' programada que corre como SYSTEM (Restart-Service), asi el proceso del
    ''' servidor no necesita permiso para detener el servicio. En Linux el
    ''' servicio es del sistema (systemctl) y requiere root, asi que no se
    ''' reinicia desde aqui.</summary>
    Public Sub ReiniciarServicio()
        If Net48Compat.IsWindows() Then
            Dim nombre = "TELTAREL reiniciar servicio"
            ' schtasks requires a start time for /SC ONCE; the task is started right away by /Run
            ' below. /F replaces a task left by an earlier call.
            Dim crear As New ProcessStartInfo("schtasks.exe",
                "/Create /F /TN """ & nombre & """ /SC ONCE /ST " & DateTime.Now.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture) & " /RU SYSTEM /RL HIGHEST " &
                "/TR ""powershell.exe -NoProfile -Command Restart-Service TELTARELServer -Force""") With {
                .UseShellExecute = False, .CreateNoWindow = True,
                .RedirectStandardOutput = True, .RedirectStandardError = True
            }
            Using p = Process.Start(crear)
                p.WaitForExit(15000)
                ' If schtasks has not exited within 15 s, reading ExitCode throws
                ' InvalidOperationException.
                If p.ExitCode <> 0 Then
                    Throw New InvalidOperationException("No se pudo programar el reinicio del servicio: " & p.StandardError.ReadToEnd().Trim())
                End If
            End Using
            Dim correr As New ProcessStartInfo("schtasks.exe", "/Run /TN """ & nombre & """") With {
                .UseShellExecute = False, .CreateNoWindow = True
            }
            ' The /Run result is not inspected. The method returns once schtasks ends or after 15
            ' s.
            Using p2 = Process.Start(correr) : p2.WaitForExit(15000) : End Using
            Return
        End If
        'Linux: servicio del sistema, requiere root; se reinicia a mano
        '(systemctl restart).
        Throw New InvalidOperationException("En Linux el reinicio del servicio necesita root (systemctl restart); hazlo en la caja.")
    End Sub

End Module
