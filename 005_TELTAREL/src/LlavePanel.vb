Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Cryptography
Imports System.Security.Principal

''' <summary>Llave compartida entre el Panel (agente del servicio, proceso
''' SYSTEM) y la aplicación. Ambos corren bajo permisos distintos, por lo que
''' la llave vive en un archivo de la carpeta compartida del equipo, accesible
''' sólo por SYSTEM y Administradores.</summary>
Public NotInheritable Class LlavePanel
    ''' <summary>
    ''' Header name under which the shared key is presented; Coincide checks its value.
    ''' </summary>
    Public Const Encabezado As String = "X-TELTAREL-Panel"

    ''' <summary>
    ''' Set only by Asegurar. While it is Nothing, Coincide rejects every key.
    ''' </summary>
    Private Shared _llave As Byte()

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Archivo As String
        Get
            Return CarpetaMaquina.Archivo("panel.llave")
        End Get
    End Property

    ''' <summary>El agente (servicio) crea la llave si no existe y le restringe
    ''' el acceso. Corre como SYSTEM: tiene permiso para reparar el ACL.</summary>
    Public Shared Sub Asegurar()
        Try
            Directory.CreateDirectory(Path.GetDirectoryName(Archivo))
            ' A file that a user left there before the service created it is not kept: a new key
            ' replaces it.
            If File.Exists(Archivo) AndAlso Not DeConfianza() Then File.Delete(Archivo)
            If Not File.Exists(Archivo) Then
                ' 32 random bytes are stored as base64, which is 44 characters. An existing key is
                ' kept. The file is created with its restricted access already in place, so the key
                ' is never written where others can read it.
                Dim texto = Encoding.ASCII.GetBytes(Convert.ToBase64String(Net48Compat.GetBytes(32)))
                Using nuevo = CrearRestringido()
                    nuevo.Write(texto, 0, texto.Length)
                End Using
            End If

            ' The ACL calls are Windows-only; elsewhere the key file is readable and writable by its
            ' owner alone (0600).
            If Net48Compat.IsWindows() Then
                ' Reapplied on every call.
                Call New FileInfo(Archivo).SetAccessControl(AccesoRestringido())
#If Not NETFRAMEWORK Then
            Else
                File.SetUnixFileMode(Archivo, UnixFileMode.UserRead Or UnixFileMode.UserWrite)
#End If
            End If

            ' Read back from disk so the key in memory matches what Leer returns to the
            ' application.
            _llave = Convert.FromBase64String(File.ReadAllText(Archivo).Trim())
        Catch ex As Exception
            _llave = Nothing
            Console.Error.WriteLine("LlavePanel: no se pudo asegurar la llave -- " & ex.Message)
        End Try
    End Sub

    ''' <summary>On Windows, whether the key file belongs to SYSTEM, Administrators or this
    ''' process's user, the only ones whose file the service keeps. Elsewhere the owner is not
    ''' checked.</summary>
    Private Shared Function DeConfianza() As Boolean
        If Not Net48Compat.IsWindows() Then Return True
        Dim dueno = CType(New FileInfo(Archivo).GetAccessControl().GetOwner(GetType(SecurityIdentifier)), SecurityIdentifier)
        Return dueno.IsWellKnown(WellKnownSidType.LocalSystemSid) OrElse dueno.IsWellKnown(WellKnownSidType.BuiltinAdministratorsSid) OrElse
            dueno.Equals(WindowsIdentity.GetCurrent().User)
    End Function

    ''' <summary>The key file's access on Windows: SYSTEM and Administrators only.</summary>
    Private Shared Function AccesoRestringido() As FileSecurity
        Dim seguridad As New FileSecurity()
        ' Drops inherited entries so only SYSTEM and Administrators keep access.
        seguridad.SetAccessRuleProtection(True, False)
        seguridad.AddAccessRule(New FileSystemAccessRule(New SecurityIdentifier(WellKnownSidType.LocalSystemSid, Nothing),
                                                         FileSystemRights.FullControl, AccessControlType.Allow))
        seguridad.AddAccessRule(New FileSystemAccessRule(New SecurityIdentifier(WellKnownSidType.BuiltinAdministratorsSid, Nothing),
                                                         FileSystemRights.FullControl, AccessControlType.Allow))
        Return seguridad
    End Function

    ''' <summary>Creates the key file, which must not exist yet, with the access Asegurar gives it:
    ''' on Windows SYSTEM and Administrators only, elsewhere its owner alone (0600).</summary>
    Private Shared Function CrearRestringido() As FileStream
        If Net48Compat.IsWindows() Then
            Dim seguridad = AccesoRestringido()
#If NETFRAMEWORK Then
            Return New FileStream(Archivo, FileMode.CreateNew, FileSystemRights.Write, FileShare.None, 4096, FileOptions.None, seguridad)
#Else
            Return New FileInfo(Archivo).Create(FileMode.CreateNew, FileSystemRights.Write, FileShare.None, 4096, FileOptions.None, seguridad)
#End If
        End If
#If NETFRAMEWORK Then
        Return New FileStream(Archivo, FileMode.CreateNew, FileAccess.Write)
#Else
        Return New FileStream(Archivo, New FileStreamOptions With {.Mode = FileMode.CreateNew, .Access = FileAccess.Write,
                                                                   .UnixCreateMode = UnixFileMode.UserRead Or UnixFileMode.UserWrite})
#End If
    End Function

    Public Shared Function Leer() As String
        Try
            ' Returns the base64 text undecoded, or Nothing when the file is absent or unreadable.
            If File.Exists(Archivo) Then Return File.ReadAllText(Archivo).Trim()
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>Comparación en tiempo constante de la llave presentada.</summary>
    Public Shared Function Coincide(presentada As String) As Boolean
        If _llave Is Nothing OrElse String.IsNullOrWhiteSpace(presentada) Then Return False
        Dim bytes As Byte()
        Try
            bytes = Convert.FromBase64String(presentada.Trim())
        Catch
            Return False
        End Try
        ' Only the byte comparison runs in constant time.
        Return bytes.Length = _llave.Length AndAlso Net48Compat.FixedTimeEquals(bytes, _llave)
    End Function
End Class
