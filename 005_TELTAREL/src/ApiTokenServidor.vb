' Issues, revokes and checks API tokens kept as a JSON list in a per-machine file, storing only
' lowercase SHA-256 hex hashes so the plaintext exists only in Generar's return value. Every call
' reloads the whole list from disk and, if it changes anything, rewrites the whole file. Generar,
' Revocar, Validar and Identificar run under one shared lock so their load-modify-save cycles
' cannot interleave and lose each other's writes. Listar and HayVigente only read and take no
' lock.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json

Public NotInheritable Class ApiTokenServidor
    Public Const Encabezado As String = "X-TELTAREL-Api-Token"

    ''' <summary>
    ''' Serializes the load-modify-save cycles across threads in this process only.
    ''' </summary>
    Private Shared ReadOnly _candado As New Object()

    ''' <summary>
    ''' Private so the class cannot be instantiated; all members are Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' One persisted token record: Hash holds the token's digest, and a RevocadoEn of Nothing marks
    ''' it as active.
    ''' </summary>
    Public Class TokenInfo
        Public Property Id As String = ""
        Public Property Etiqueta As String = ""
        Public Property Hash As String = ""
        Public Property CreadoEn As DateTime
        Public Property UltimoUsoEn As DateTime?
        Public Property UltimoUsoIp As String = ""
        Public Property RevocadoEn As DateTime?
    End Class

    Public Shared ReadOnly Property Archivo As String
        Get
            Return CarpetaMaquina.Archivo("api_tokens.json")
        End Get
    End Property

    ''' <summary>
    ''' A missing, unreadable or malformed file yields an empty list, so all tokens then fail
    ''' validation. For Generar and Revocar (paraGuardar) an unreadable or malformed file throws
    ''' instead, so Guardar never overwrites the tokens it holds.
    ''' </summary>
    Private Shared Function Cargar(Optional paraGuardar As Boolean = False) As List(Of TokenInfo)
        Try
            If File.Exists(Archivo) Then
                Dim lista = JsonSerializer.Deserialize(Of List(Of TokenInfo))(File.ReadAllText(Archivo))
                ' A file containing JSON null deserializes to Nothing and falls through to an
                ' empty list.
                If lista IsNot Nothing Then Return lista
            End If
        Catch When Not paraGuardar
        End Try
        Return New List(Of TokenInfo)()
    End Function

    Private Shared Sub Guardar(lista As List(Of TokenInfo))
        Directory.CreateDirectory(Path.GetDirectoryName(Archivo))
        ' Overwrites the entire file with the full list.
        File.WriteAllText(Archivo, JsonSerializer.Serialize(lista, New JsonSerializerOptions With {.WriteIndented = True}))
    End Sub

    Private Shared Function Hashear(token As String) As String
        Using sha As SHA256 = SHA256.Create()
            ' Lowercase hex keeps stored and computed hashes comparable by plain string equality.
            Return Net48Compat.ToHexString(sha.ComputeHash(Encoding.UTF8.GetBytes(token))).ToLowerInvariant()
        End Using
    End Function

    Public Shared Function Generar(etiqueta As String) As String
        SyncLock _candado
            ' If GetBytes yields 30 bytes, Base64 gives 40 characters with no '=' padding;
            ' removing '+' and '/' can leave fewer.
            Dim token As String = Convert.ToBase64String(Net48Compat.GetBytes(30)).Replace("+", "").Replace("/", "").Replace("=", "")
            Dim lista = Cargar(True)
            ' The Id is the first 8 hex characters of a new GUID and is not checked for
            ' duplicates.
            lista.Add(New TokenInfo With {
                .Id = Guid.NewGuid().ToString("N").Substring(0, 8),
                .Etiqueta = If(etiqueta, "").Trim(),
                .Hash = Hashear(token),
                .CreadoEn = DateTime.UtcNow
            })
            Guardar(lista)
            Return token
        End SyncLock
    End Function

    Public Shared Function Revocar(id As String) As Boolean
        SyncLock _candado
            Dim lista = Cargar(True)
            ' Unknown or already revoked ids return False, so the first RevocadoEn is never
            ' overwritten.
            Dim t = lista.FirstOrDefault(Function(x) x.Id = id AndAlso Not x.RevocadoEn.HasValue)
            If t Is Nothing Then Return False
            t.RevocadoEn = DateTime.UtcNow
            Guardar(lista)
            Return True
        End SyncLock
    End Function

    Public Shared Function Listar() As List(Of TokenInfo)
        Dim lista = Cargar()
        For Each t In lista
            ' Blanks hashes only on this freshly loaded copy; nothing is saved, so the file keeps
            ' them.
            t.Hash = ""
        Next
        Return lista
    End Function

    Public Shared Function Validar(token As String, ip As String) As Boolean
        If String.IsNullOrWhiteSpace(token) Then Return False
        SyncLock _candado
            ' Trimming lets a token with surrounding whitespace still match.
            Dim h = Hashear(token.Trim())
            Dim lista = Cargar()
            Dim t = lista.FirstOrDefault(Function(x) x.Hash = h AndAlso Not x.RevocadoEn.HasValue)
            If t Is Nothing Then Return False
            t.UltimoUsoEn = DateTime.UtcNow
            t.UltimoUsoIp = If(ip, "")
            ' A failed usage write is ignored, so a valid token still passes.
            Try
                Guardar(lista)
            Catch
            End Try
            Return True
        End SyncLock
    End Function

    Public Shared Function Identificar(token As String, ip As String) As TokenInfo
        If String.IsNullOrWhiteSpace(token) Then Return Nothing
        SyncLock _candado
            Dim h = Hashear(token.Trim())
            Dim lista = Cargar()
            Dim t = lista.FirstOrDefault(Function(x) x.Hash = h AndAlso Not x.RevocadoEn.HasValue)
            If t Is Nothing Then Return Nothing
            t.UltimoUsoEn = DateTime.UtcNow
            t.UltimoUsoIp = If(ip, "")
            Try
                Guardar(lista)
            Catch
            End Try
            ' Unlike Listar, the returned record still carries its Hash.
            Return t
        End SyncLock
    End Function

    Public Shared Function HayVigente() As Boolean
        Dim lista = Cargar()
        ' An unreadable file gives an empty list, so this returns False.
        Return lista.Any(Function(x) Not x.RevocadoEn.HasValue)
    End Function
End Class
