' Encrypts and decrypts byte secrets with AES-GCM under a single 32-byte machine key kept in a
' local file. Cifrar creates that key on first use, while Descifrar only reads it. Data copied
' from another server therefore fails to decrypt instead of quietly getting a new key. Output is
' laid out as nonce, then tag, then cipher text, and key and decryption failures reach callers as
' SinLlaveMaestraException.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Manejo de secretos a nivel servidor (no por empresa) con AES-256-GCM. Lo
''' usa, por ejemplo, la e.firma para no guardar las contraseñas de la llave
''' privada en claro.
''' <para>
''' La llave maestra de 32 bytes vive en un archivo local de la maquina; en
''' Windows se protege con DPAPI y en otros sistemas queda con permisos de
''' solo el dueño.
''' </para>
''' </summary>
Public NotInheritable Class SecretosServidor
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Raised for a missing or unreadable key file, a stored value too short to hold the header,
    ''' and a failed decryption.
    ''' </summary>
    Public Class SinLlaveMaestraException
        Inherits InvalidOperationException
        Public Sub New(mensaje As String, Optional inner As Exception = Nothing)
            MyBase.New(mensaje, inner)
        End Sub
    End Class

    Private Const NombreArchivo As String = "secretos.llave"
    Private Shared ReadOnly Candado As New Object()
    ''' <summary>
    ''' Passed as DPAPI entropy on both protect and unprotect; changing it makes key files written
    ''' earlier unreadable on Windows.
    ''' </summary>
    Private Shared ReadOnly Entropia As Byte() = Encoding.UTF8.GetBytes("TELTAREL-secretos-v1")

    Public Shared Function RutaLlave() As String
        Return CarpetaMaquina.Archivo(NombreArchivo)
    End Function

    Public Shared Function ExisteLlave() As Boolean
        Return File.Exists(RutaLlave())
    End Function

    ''' <summary>Cifra un secreto. Formato: nonce(12) + tag(16) + cipher.</summary>
    Public Shared Function Cifrar(texto As Byte(), aad As String) As Byte()
        Dim llave = LlaveMaestra(True)
        Dim nonce(11) As Byte
        Net48Compat.Fill(nonce)
        Dim cipher(texto.Length - 1) As Byte
        Dim tag(15) As Byte
        Net48Compat.AesGcmEncrypt(llave, nonce, texto, cipher, tag, Encoding.UTF8.GetBytes(aad))
        ' Output is 28 header bytes plus the cipher text, which is as long as the input: a 10-byte
        ' secret becomes 38 bytes.
        Dim salida(27 + cipher.Length) As Byte
        Buffer.BlockCopy(nonce, 0, salida, 0, 12)
        Buffer.BlockCopy(tag, 0, salida, 12, 16)
        Buffer.BlockCopy(cipher, 0, salida, 28, cipher.Length)
        ' The key copy is wiped once encryption no longer needs it.
        Array.Clear(llave, 0, llave.Length)
        Return salida
    End Function

    Public Shared Function Descifrar(datos As Byte(), aad As String) As Byte()
        ' 28 bytes is the nonce plus tag alone, which is the smallest valid value, produced by an
        ' empty secret.
        If datos Is Nothing OrElse datos.Length < 28 Then
            Throw New SinLlaveMaestraException("El secreto guardado esta danado. Vuelve a guardar la llave.")
        End If
        Dim llave = LlaveMaestra(False)
        Try
            Dim nonce(11) As Byte, tag(15) As Byte
            ' Cipher text length is datos.Length minus 28; exactly 28 bytes gives an empty array.
            Dim cipher(datos.Length - 29) As Byte
            Buffer.BlockCopy(datos, 0, nonce, 0, 12)
            Buffer.BlockCopy(datos, 12, tag, 0, 16)
            Buffer.BlockCopy(datos, 28, cipher, 0, cipher.Length)
            Dim plano(cipher.Length - 1) As Byte
            ' The aad must equal the one passed to Cifrar. A different aad, another key or altered
            ' bytes fail authentication and are rewrapped below.
            Net48Compat.AesGcmDecrypt(llave, nonce, cipher, tag, plano, Encoding.UTF8.GetBytes(aad))
            Return plano
        Catch ex As CryptographicException
            Throw New SinLlaveMaestraException(
                "No se pudo descifrar la llave guardada (este servidor no tiene la llave maestra con que se cifro). Vuelve a guardar la llave de la e.firma.", ex)
        Finally
            Array.Clear(llave, 0, llave.Length)
        End Try
    End Function

    Private Shared Function LlaveMaestra(crear As Boolean) As Byte()
        ' The lock keeps two first-time callers from each writing a different key.
        SyncLock Candado
            Dim ruta = RutaLlave()
            If File.Exists(ruta) Then
                Try
                    Dim crudo = File.ReadAllBytes(ruta)
                    Dim llave = If(Net48Compat.IsWindows(),
                        ProtectedData.Unprotect(crudo, Entropia, DataProtectionScope.LocalMachine), crudo)
                    ' Thrown inside the Try, so a wrong-length key is reported like any other read
                    ' failure.
                    If llave.Length <> 32 Then
                        Throw New CryptographicException("longitud invalida")
                    End If
                    Return llave
                Catch ex As Exception
                    Throw New SinLlaveMaestraException(
                        "No se pudo leer la llave maestra de este servidor. Vuelve a guardar la llave de la e.firma.", ex)
                End Try
            End If
            If Not crear Then
                Throw New SinLlaveMaestraException(
                    "Este servidor no tiene la llave maestra con que se cifro la llave de la e.firma (posiblemente se trajo una copia de la base). Vuelve a guardar la llave de la e.firma.")
            End If
            Dim nueva(31) As Byte
            Net48Compat.Fill(nueva)
            Dim dir = Path.GetDirectoryName(ruta)
            If Not String.IsNullOrEmpty(dir) AndAlso Not Directory.Exists(dir) Then
                Directory.CreateDirectory(dir)
            End If
            If Net48Compat.IsWindows() Then
                ' LocalMachine scope ties the file to this machine but lets any account on it
                ' unprotect the key.
                File.WriteAllBytes(ruta, ProtectedData.Protect(nueva, Entropia, DataProtectionScope.LocalMachine))
            Else
                ' Outside Windows the key is stored as raw bytes, and the file mode is then
                ' limited to its owner.
                File.WriteAllBytes(ruta, nueva)
                If Not Net48Compat.IsWindows() Then
                    Net48Compat.SetUnixFileModeOwnerOnly(ruta)
                End If
            End If
            Return nueva
        End SyncLock
    End Function
End Class
