Imports System.Security.Cryptography
Imports System.Text

Public Module PasswordPos

    ' Formato del hash nuevo (PBKDF2-SHA256), autoexplicativo con parametros:
    '   PBKDF2$<iteraciones>$<sal_base64>$<hash_base64>
    ' Migracion: el formato legado (SHA-256 sin sal) se detecta por no llevar el
    ' prefijo; NecesitaRehash indica cuando debe re-derivarse a PBKDF2.
    Private Const Etiqueta As String = "PBKDF2"
    ''' <summary>
    ''' Stored hashes carry their own iteration count, so raising this value keeps old hashes
    ''' verifiable and makes NecesitaRehash return True for them.
    ''' </summary>
    Private Const IteracionesActuales As Integer = 210000
    Private Const BytesSal As Integer = 16
    ''' <summary>
    ''' 16 salt bytes and 32 hash bytes encode to 24 and 44 Base64 characters, giving
    ''' PBKDF2$210000$&lt;24 chars&gt;$&lt;44 chars&gt;.
    ''' </summary>
    Private Const BytesHash As Integer = 32

    ' Longitud minima impuesta por el sistema.
    Public Const MinimoCaracteres As Integer = 4

    ''' <summary>Valida la política de contraseña que impone el sistema. Lanza si la
    ''' contraseña es inaceptable (vacia, solo espacios, demasiado corta o igual al
    ''' usuario). Sin criterios de composicion, solo longitud minima y sentido.</summary>
    Public Sub ValidarPolitica(usuario As String, password As String)
        Dim p As String = If(password, "")
        ' Length is checked on the untrimmed text, so "ab  " passes with 4 characters. Only
        ' all-blank input is rejected here.
        If p.Trim().Length = 0 Then
            Throw New InvalidOperationException("La contrasena no puede quedar vacia. Escribe una de al menos " & MinimoCaracteres & " caracteres.")
        End If
        If p.Length < MinimoCaracteres Then
            Throw New InvalidOperationException("La contrasena necesita al menos " & MinimoCaracteres & " caracteres.")
        End If
        ' Both sides are trimmed and compared ignoring case. A null user becomes "" and cannot
        ' match a non-blank password.
        If String.Equals(p.Trim(), If(usuario, "").Trim(), StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("La contrasena no puede ser igual al nombre de usuario.")
        End If
    End Sub

    ''' <summary>Genera el hash PBKDF2-SHA256 de una contraseña en claro, con sal
    ''' aleatoria y las iteraciones actuales. Devuelve la cadena autoexplicativa.</summary>
    Public Function Hashear(password As String) As String
        Dim p As String = If(password, "")
        Dim sal(BytesSal - 1) As Byte
        Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
            rng.GetBytes(sal)
        End Using
        Dim hash() As Byte = Derivar(p, sal, IteracionesActuales)
        Return String.Join("$", Etiqueta, IteracionesActuales.ToString(),
                           Convert.ToBase64String(sal), Convert.ToBase64String(hash))
    End Function

    ''' <summary>Compara una contraseña en claro contra un hash guardado. Acepta el
    ''' formato PBKDF2 nuevo y el formato legado de SHA-256 sin sal (migracion).
    ''' La comparacion es en tiempo constante.</summary>
    Public Function Verificar(password As String, hashGuardado As String) As Boolean
        ' An empty stored hash never verifies.
        If String.IsNullOrWhiteSpace(hashGuardado) Then Return False
        Dim p As String = If(password, "")
        If Not EsFormatoNuevo(hashGuardado) Then
            ' Compatibilidad con el esquema legado (SHA-256 sin sal) mientras el
            ' hash no se ha re-derivado.
            Return IgualesEnTiempoConstante(Encoding.UTF8.GetBytes(Conexion.CifrarSHA256(p)),
                                            Encoding.UTF8.GetBytes(hashGuardado.Trim()))
        End If
        Try
            Dim partes() As String = hashGuardado.Split("$"c)
            If partes.Length <> 4 Then Return False
            ' Iterations come from the stored string, not from IteracionesActuales. Any malformed
            ' part, whether the count or the Base64, ends in the Catch and gives False.
            Dim iteraciones As Integer = Integer.Parse(partes(1))
            Dim sal() As Byte = Convert.FromBase64String(partes(2))
            Dim esperado() As Byte = Convert.FromBase64String(partes(3))
            Dim calculado() As Byte = Derivar(p, sal, iteraciones)
            Return IgualesEnTiempoConstante(calculado, esperado)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>Indica si el hash guardado es legado y debe re-derivarse tras un login
    ''' exitoso. Un hash nuevo con iteraciones por debajo de las actuales tambien se
    ''' re-deriva, para que la subida de costo futura se aplique con el tiempo.</summary>
    Public Function NecesitaRehash(hashGuardado As String) As Boolean
        ' Missing, legacy, malformed or lower-iteration hashes all return True.
        If String.IsNullOrWhiteSpace(hashGuardado) Then Return True
        If Not EsFormatoNuevo(hashGuardado) Then Return True
        Try
            Dim partes() As String = hashGuardado.Split("$"c)
            If partes.Length <> 4 Then Return True
            Return Integer.Parse(partes(1)) < IteracionesActuales
        Catch
            Return True
        End Try
    End Function

    Public Function EsFormatoNuevo(hashGuardado As String) As Boolean
        ' Ordinal, case-sensitive check for the "PBKDF2$" prefix.
        Return If(hashGuardado, "").StartsWith(Etiqueta & "$", StringComparison.Ordinal)
    End Function

    Private Function Derivar(password As String, sal() As Byte, iteraciones As Integer) As Byte()
        Using pbkdf2 As New Rfc2898DeriveBytes(password, sal, iteraciones, HashAlgorithmName.SHA256)
            Return pbkdf2.GetBytes(BytesHash)
        End Using
    End Function

    Private Function IgualesEnTiempoConstante(a() As Byte, b() As Byte) As Boolean
        ' Null or different-length arrays return False before FixedTimeEquals.
        If a Is Nothing OrElse b Is Nothing OrElse a.Length <> b.Length Then Return False
        Return Net48Compat.FixedTimeEquals(a, b)
    End Function

End Module
