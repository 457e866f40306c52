' Stateless shared helpers giving both build targets one call each for hashing, HMAC, random bytes
' and integers, constant-time comparison, PBKDF2, a steady millisecond clock, file moves and
' modes, killing processes, blocking HTTP sends, AES-GCM, PKCS#8 import and zlib reading. Methods
' with an #If NETFRAMEWORK branch pick their body at compile time. On that target the AES-GCM and
' encrypted PKCS#8 methods only throw PlatformNotSupportedException, so callers there must avoid
' them or catch it.
Imports System.Net.Http
Imports System.Security.Cryptography

''' <summary>
''' The .NET 5+ members that the files call and .NET Framework 4.8 lacks, one member each, named
''' after the member it stands for. Every part (net48 and net10.0) calls these in place of the
''' originals, so one call works on both.
''' </summary>
Public NotInheritable Class Net48Compat
    ''' <summary>
    ''' A private constructor with no other constructors means the class is used only through its
    ''' Shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>OperatingSystem.IsWindows()</summary>
    Public Shared Function IsWindows() As Boolean
        Return Environment.OSVersion.Platform = PlatformID.Win32NT
    End Function

    ''' <summary>Convert.ToHexString: upper-case hex, no separators.</summary>
    Public Shared Function ToHexString(datos As Byte()) As String
        ' BitConverter writes "AB-01-FF"; dropping the dashes gives "AB01FF", the same upper-case
        ' form as Convert.ToHexString.
        Return BitConverter.ToString(datos).Replace("-", "")
    End Function

    ''' <summary>SHA256.HashData</summary>
    Public Shared Function SHA256HashData(datos As Byte()) As Byte()
        Using h = SHA256.Create()
            Return h.ComputeHash(datos)
        End Using
    End Function

    ''' <summary>
    ''' This overload hashes from the stream's current position to its end and does not rewind or
    ''' close the stream.
    ''' </summary>
    Public Shared Function SHA256HashData(datos As Stream) As Byte()
        Using h = SHA256.Create()
            Return h.ComputeHash(datos)
        End Using
    End Function

    ''' <summary>MD5.HashData</summary>
    Public Shared Function MD5HashData(datos As Byte()) As Byte()
        Using h = MD5.Create()
            Return h.ComputeHash(datos)
        End Using
    End Function

    ''' <summary>HMACSHA256.HashData</summary>
    Public Shared Function HMACSHA256HashData(llave As Byte(), datos As Byte()) As Byte()
        Using h As New HMACSHA256(llave)
            Return h.ComputeHash(datos)
        End Using
    End Function

    ''' <summary>RandomNumberGenerator.Fill</summary>
    Public Shared Sub Fill(datos As Byte())
        Using r = RandomNumberGenerator.Create()
            r.GetBytes(datos)
        End Using
    End Sub

    ''' <summary>RandomNumberGenerator.GetBytes(count)</summary>
    Public Shared Function GetBytes(cuantos As Integer) As Byte()
        ' VB array bounds are upper indexes, so cuantos - 1 gives exactly cuantos bytes; zero
        ' gives an empty array.
        Dim datos(cuantos - 1) As Byte
        Fill(datos)
        Return datos
    End Function

    ''' <summary>RandomNumberGenerator.GetInt32(toExclusive)</summary>
    Public Shared Function GetInt32(hasta As Integer) As Integer
        Return GetInt32(0, hasta)
    End Function

    ''' <summary>RandomNumberGenerator.GetInt32(fromInclusive, toExclusive), without bias.</summary>
    Public Shared Function GetInt32(desde As Integer, hasta As Integer) As Integer
        If hasta <= desde Then Throw New ArgumentOutOfRangeException(NameOf(hasta))
        ' The width is computed in Long so extreme bounds do not overflow: Integer.MinValue to
        ' Integer.MaxValue gives 4294967295.
        Dim rango As ULong = CULng(CLng(hasta) - desde)
        ' tope is the largest multiple of rango not above 2^32, and draws at or above it are
        ' rejected so every residue is equally likely. With rango 6, tope is 4294967292: the four
        ' values from there to 4294967295 are redrawn, leaving each of 0..5 with 715827882
        ' sources.
        Dim tope As ULong = (4294967296UL \ rango) * rango
        Dim b(3) As Byte, v As ULong
        Do
            Fill(b)
            v = BitConverter.ToUInt32(b, 0)
        Loop While v >= tope
        ' The offset is added in Long and only then narrowed, so the result lies in
        ' desde..hasta-1.
        Return CInt(desde + CLng(v Mod rango))
    End Function

    ''' <summary>CryptographicOperations.FixedTimeEquals</summary>
    Public Shared Function FixedTimeEquals(a As Byte(), b As Byte()) As Boolean
        ' Null or unequal-length inputs return False at once, so only the length, never the
        ' contents, can shorten the call.
        If a Is Nothing OrElse b Is Nothing OrElse a.Length <> b.Length Then Return False
        Dim dif As Integer = 0
        For i = 0 To a.Length - 1
            ' Every byte pair is visited and differences are OR-ed together with no early exit, so
            ' the time depends on length alone.
            dif = dif Or (CInt(a(i)) Xor CInt(b(i)))
        Next
        Return dif = 0
    End Function

    ''' <summary>Rfc2898DeriveBytes.Pbkdf2</summary>
    Public Shared Function Pbkdf2(clave As Byte(), sal As Byte(), iteraciones As Integer, algoritmo As HashAlgorithmName, largo As Integer) As Byte()
        Using d As New Rfc2898DeriveBytes(clave, sal, iteraciones, algoritmo)
            Return d.GetBytes(largo)
        End Using
    End Function

    Public Shared Function Pbkdf2(clave As String, sal As Byte(), iteraciones As Integer, algoritmo As HashAlgorithmName, largo As Integer) As Byte()
        ' A string password is turned into bytes as UTF-8 before derivation.
        Return Pbkdf2(Encoding.UTF8.GetBytes(clave), sal, iteraciones, algoritmo, largo)
    End Function

    ''' <summary>Encoding.Latin1</summary>
    Public Shared ReadOnly Property Latin1 As Encoding
        Get
            ' Code page 28591 is ISO-8859-1 (Latin-1).
            Return Encoding.GetEncoding(28591)
        End Get
    End Property

    ''' <summary>Environment.TickCount64: milliseconds of a steady clock, for measuring intervals.</summary>
    Public Shared ReadOnly Property TickCount64 As Long
        Get
            ' Ticks divided by ticks-per-millisecond: with a frequency of 10,000,000 each
            ' millisecond is 10,000 ticks. Only differences between readings are meaningful.
            Return Stopwatch.GetTimestamp() \ (Stopwatch.Frequency \ 1000)
        End Get
    End Property

    ''' <summary>File.Move(source, destination, overwrite)</summary>
    Public Shared Sub Move(origen As String, destino As String, sobrescribir As Boolean)
        ' Overwriting is done in two steps, delete then move. If the move then fails, the old
        ' destination is already gone.
        If sobrescribir AndAlso File.Exists(destino) Then File.Delete(destino)
        File.Move(origen, destino)
    End Sub

    ''' <summary>File.SetUnixFileMode(path, UserRead Or UserWrite): only the owner reads and writes.</summary>
    Public Shared Sub SetUnixFileModeOwnerOnly(ruta As String)
#If NETFRAMEWORK Then
        If IsWindows() Then Return
        ' The path is wrapped in double quotes so spaces survive, and the wait ensures the mode is
        ' applied before the caller goes on.
        Using p = Process.Start(New ProcessStartInfo("chmod", "600 """ & ruta & """") With {.UseShellExecute = False})
            p.WaitForExit()
        End Using
#Else
        File.SetUnixFileMode(ruta, UnixFileMode.UserRead Or UnixFileMode.UserWrite)
#End If
    End Sub

    ''' <summary>Process.Kill(True). .NET Framework ends only the process itself.</summary>
    Public Shared Sub KillTree(proceso As Process)
#If NETFRAMEWORK Then
        proceso.Kill()
#Else
        proceso.Kill(True)
#End If
    End Sub

    ''' <summary>HttpClient.Send(request)</summary>
    Public Shared Function Send(cliente As HttpClient, solicitud As HttpRequestMessage) As HttpResponseMessage
#If NETFRAMEWORK Then
        ' Blocking on the task lets exceptions surface directly rather than wrapped in an
        ' AggregateException.
        Return cliente.SendAsync(solicitud).GetAwaiter().GetResult()
#Else
        Return cliente.Send(solicitud)
#End If
    End Function

    ''' <summary>New AesGcm(key, 16).Encrypt. .NET Framework has no AES-GCM.</summary>
    Public Shared Sub AesGcmEncrypt(llave As Byte(), nonce As Byte(), texto As Byte(), cifrado As Byte(), tag As Byte(), aad As Byte())
#If NETFRAMEWORK Then
        Throw New PlatformNotSupportedException("AES-GCM no existe en .NET Framework.")
#Else
        ' The tag size comes from the tag buffer's length, so the caller's buffer decides it.
        Using g As New AesGcm(llave, tag.Length)
            g.Encrypt(nonce, texto, cifrado, tag, aad)
        End Using
#End If
    End Sub

    ''' <summary>New AesGcm(key, 16).Decrypt. .NET Framework has no AES-GCM.</summary>
    Public Shared Sub AesGcmDecrypt(llave As Byte(), nonce As Byte(), cifrado As Byte(), tag As Byte(), texto As Byte(), aad As Byte())
#If NETFRAMEWORK Then
        Throw New PlatformNotSupportedException("AES-GCM no existe en .NET Framework.")
#Else
        Using g As New AesGcm(llave, tag.Length)
            ' Decrypt throws when the tag does not match, and no plaintext should be used after
            ' that.
            g.Decrypt(nonce, cifrado, tag, texto, aad)
        End Using
#End If
    End Sub

    ''' <summary>rsa.ImportEncryptedPkcs8PrivateKey(password, key, read). .NET Framework has no PKCS#8 import.</summary>
    Public Shared Sub ImportEncryptedPkcs8PrivateKey(llave As RSA, contrasena As Byte(), datos As Byte())
#If NETFRAMEWORK Then
        Throw New PlatformNotSupportedException("La llave PKCS#8 cifrada no se abre en .NET Framework.")
#Else
        llave.ImportEncryptedPkcs8PrivateKey(contrasena, datos, 0)
#End If
    End Sub

    ''' <summary>New ZLibStream(s, CompressionMode.Decompress): on net48 the 2-byte zlib header is skipped
    ''' and the deflate data read with DeflateStream (the trailing checksum is not checked).</summary>
    Public Shared Function ZLibStream(datos As Stream, modo As System.IO.Compression.CompressionMode) As Stream
#If NETFRAMEWORK Then
        If modo <> System.IO.Compression.CompressionMode.Decompress Then Throw New PlatformNotSupportedException("ZLibStream")
        ' The two header bytes are consumed from the caller's stream before the DeflateStream
        ' reads the rest.
        datos.ReadByte() : datos.ReadByte()
        Return New System.IO.Compression.DeflateStream(datos, modo)
#Else
        Return New System.IO.Compression.ZLibStream(datos, modo)
#End If
    End Function
End Class
