' Encrypts and decrypts strings with AES, and marks encrypted values with a fixed prefix so they
' can be told apart from plain text. Cifrar draws a fresh IV on each call and returns the prefix
' plus Base64 of the IV followed by the ciphertext. Descifrar strips the prefix, takes the first
' 16 bytes as the IV and decrypts the rest with the same derived key. Both rely on
' EsContenidoCifrado, so Descifrar hands back unprefixed or empty text unchanged.
Imports System.IO
Imports System.Security.Cryptography

Public Module Cifrado

    Private Const Prefijo As String = "ENC1:"
    ''' <summary>
    ''' Key material that is never used as it stands: DerivarClave256 hashes it into the 32-byte AES
    ''' key.
    ''' </summary>
    Private ReadOnly Clave As Byte() = System.Text.Encoding.UTF8.GetBytes("REEMPLAZAR-CON-CLAVE-DE-CIFRADO")

    Public Function Cifrar(texto As String) As String
        If String.IsNullOrEmpty(texto) Then Return texto
        Using algoritmo As Aes = Aes.Create()
            algoritmo.Key = DerivarClave256()
            algoritmo.GenerateIV()
            Using enc As ICryptoTransform = algoritmo.CreateEncryptor()
                Dim datos As Byte() = System.Text.Encoding.UTF8.GetBytes(texto)
                Dim bytesCifrados As Byte() = enc.TransformFinalBlock(datos, 0, datos.Length)
                ' The IV and the ciphertext go into one buffer, IV first. For example, 4 UTF-8
                ' bytes pad to one 16-byte block, giving 16 + 16 = 32 bytes and 44 Base64
                ' characters after the prefix.
                Dim salida As Byte() = New Byte(algoritmo.IV.Length + bytesCifrados.Length - 1) {}
                Buffer.BlockCopy(algoritmo.IV, 0, salida, 0, algoritmo.IV.Length)
                Buffer.BlockCopy(bytesCifrados, 0, salida, algoritmo.IV.Length, bytesCifrados.Length)
                Return Prefijo & Convert.ToBase64String(salida)
            End Using
        End Using
    End Function

    Public Function Descifrar(textoCifrado As String) As String
        If Not EsContenidoCifrado(textoCifrado) Then Return textoCifrado
        Dim todo As Byte() = Convert.FromBase64String(textoCifrado.Substring(Prefijo.Length))
        Using algoritmo As Aes = Aes.Create()
            algoritmo.Key = DerivarClave256()
            Dim iv(15) As Byte
            Buffer.BlockCopy(todo, 0, iv, 0, 16)
            algoritmo.IV = iv
            Using dec As ICryptoTransform = algoritmo.CreateDecryptor()
                Dim cuerpo(todo.Length - 17) As Byte
                Buffer.BlockCopy(todo, 16, cuerpo, 0, cuerpo.Length)
                Dim plano As Byte() = dec.TransformFinalBlock(cuerpo, 0, cuerpo.Length)
                Return System.Text.Encoding.UTF8.GetString(plano)
            End Using
        End Using
    End Function

    Public Function EsContenidoCifrado(texto As String) As Boolean
        Return Not String.IsNullOrEmpty(texto) AndAlso texto.StartsWith(Prefijo)
    End Function

    ''' <summary>
    ''' SHA-256 always yields 32 bytes, so the key selects AES-256 whatever the length of Clave.
    ''' </summary>
    Private Function DerivarClave256() As Byte()
        Using sha As SHA256 = SHA256.Create()
            Return sha.ComputeHash(Clave)
        End Using
    End Function

End Module
