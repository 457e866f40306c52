' Keeps this machine's client settings in one JSON file: plain keys, a terminal id, the last
' login, a list of known servers and scale settings. Raiz caches the parsed root object and parses
' again only when the file's last-write time differs from the one recorded. Each writer changes
' the cached tree and then calls Escribir. Escribir writes the whole tree and records the new
' time, so the module's own writes do not cause a reread.
Imports System.Text.Json.Nodes

Public Module ConfigCliente
    Public ReadOnly Property Ruta As String
        Get
            Return CarpetaMaquina.Archivo("cliente.json")
        End Get
    End Property

    Public Const ModoAccesoCaja As String = "CAJA"
    Public Const ModoAccesoUsuario As String = "USUARIO"

    Private _raiz As JsonObject = Nothing
    ''' <summary>
    ''' UTC last-write time of the file when it was last read or written by this module.
    ''' </summary>
    Private _leidoEn As Date = Nothing

    Private Function Raiz() As JsonObject
        If _raiz IsNot Nothing Then
            Dim cambio As Boolean = False
            Try
                ' If the file is gone or its time cannot be read, the cached tree is kept.
                cambio = IO.File.Exists(Ruta) AndAlso (IO.File.GetLastWriteTimeUtc(Ruta) <> _leidoEn)
            Catch
            End Try
            If Not cambio Then Return _raiz
            _raiz = Nothing
        End If
        Dim lecturaFallida As Boolean = False
        If IO.File.Exists(Ruta) Then
            Try
                _leidoEn = IO.File.GetLastWriteTimeUtc(Ruta)
                ' Non-IO failures, such as invalid JSON or a top level that is not an object,
                ' leave _raiz Nothing, so the block below starts an empty object and writes it to
                ' the file.
                _raiz = TryCast(JsonNode.Parse(IO.File.ReadAllText(Ruta)), JsonObject)
            Catch ex As IO.IOException
                lecturaFallida = True
            Catch
            End Try
        End If
        ' A file that exists but cannot be read right now is left untouched and read again on the
        ' next call.
        If lecturaFallida Then Return New JsonObject
        If _raiz Is Nothing Then
            _raiz = New JsonObject
            Try
                ' A missing file is created holding an empty object; a failed write here is
                ' ignored and the empty tree is still used.
                Escribir()
            Catch
            End Try
        End If
        Return _raiz
    End Function

    Private Sub Escribir()
        ' Raiz could not read the file: what it holds is not overwritten.
        If _raiz Is Nothing Then Throw New IO.IOException("No se pudo leer " & Ruta & ".")
        Dim carpeta = IO.Path.GetDirectoryName(Ruta)
        If Not String.IsNullOrEmpty(carpeta) AndAlso Not IO.Directory.Exists(carpeta) Then IO.Directory.CreateDirectory(carpeta)
        IO.File.WriteAllText(Ruta, _raiz.ToJsonString(New Text.Json.JsonSerializerOptions With {.WriteIndented = True}))
        ' Recording the time of this write keeps Raiz from reparsing the file just written.
        _leidoEn = IO.File.GetLastWriteTimeUtc(Ruta)
    End Sub

    Public Function Leer(clave As String) As String
        Dim nodo = Raiz()(clave)
        ' A missing key gives ""; values that are not strings come back as JSON text, e.g. the
        ' number 5 gives "5".
        Return If(nodo Is Nothing, "", nodo.ToString().Trim())
    End Function

    Public Sub Guardar(clave As String, valor As String)
        ' Nothing is stored as ""; errors from Escribir reach the caller.
        Raiz()(clave) = If(valor, "")
        Escribir()
    End Sub

    Public Function LeerBascula(clave As String) As String
        Dim b = TryCast(Raiz()("Bascula"), JsonObject)
        If b Is Nothing Then Return ""
        Dim nodo = b(clave)
        ' GuardarBascula stores every value as a string, e.g. baud rate 9600 as "9600".
        Return If(nodo Is Nothing, "", nodo.ToString().Trim())
    End Function

    Private _terminalId As String = Nothing

    Public Function TerminalId() As String
        ' The id is created once as 32 hex digits without dashes; if saving fails, it still serves
        ' this process, but a new one is made next run.
        If _terminalId IsNot Nothing Then Return _terminalId
        Dim id As String = Leer("TerminalId")
        If id = "" Then
            id = Guid.NewGuid().ToString("N")
            Try
                Guardar("TerminalId", id)
            Catch
            End Try
        End If
        _terminalId = id
        Return id
    End Function

    Public Class UltimoAccesoTerminal
        Public Property Modo As String = ""
        Public Property Usuario As String = ""
        Public Property Esquema As String = ""
        Public ReadOnly Property EsCaja As Boolean
            Get
                Return String.Equals(Modo, ModoAccesoCaja, StringComparison.OrdinalIgnoreCase)
            End Get
        End Property
    End Class

    Public Function LeerUltimoAcceso() As UltimoAccesoTerminal
        Dim r As New UltimoAccesoTerminal
        Dim obj = TryCast(Raiz()("UltimoAcceso"), JsonObject)
        ' Fields that are absent come back as "".
        If obj Is Nothing Then Return r
        r.Modo = If(obj("Modo")?.ToString(), "").Trim()
        r.Usuario = If(obj("Usuario")?.ToString(), "").Trim()
        r.Esquema = If(obj("Esquema")?.ToString(), "").Trim()
        Return r
    End Function

    Public Sub GuardarUltimoAcceso(modo As String, usuario As String, esquema As String)
        Dim obj As New JsonObject
        obj("Modo") = If(modo, "")
        obj("Usuario") = If(usuario, "").Trim()
        obj("Esquema") = If(esquema, "")
        ' Fecha is written, but LeerUltimoAcceso does not read it.
        obj("Fecha") = Date.Now.ToString("yyyy-MM-dd HH:mm:ss")
        Raiz()("UltimoAcceso") = obj
        Escribir()
    End Sub

    Public Class ServidorConocido
        Public Property Url As String = ""
        Public Property Nombre As String = ""
        Public Property Fecha As String = ""
        Public Overrides Function ToString() As String
            Return If(Nombre <> "", Nombre & "   ·   " & Url, Url)
        End Function
    End Class

    Public Function LeerServidores() As List(Of ServidorConocido)
        Dim lista As New List(Of ServidorConocido)
        Dim arr = TryCast(Raiz()("Servidores"), JsonArray)
        If arr Is Nothing Then Return lista
        For Each nodo In arr
            Dim obj = TryCast(nodo, JsonObject)
            If obj Is Nothing Then Continue For
            ' URLs are trimmed and lose trailing slashes; entries without a URL are skipped.
            Dim url = If(obj("Url")?.ToString(), "").Trim().TrimEnd("/"c)
            If url = "" Then Continue For
            lista.Add(New ServidorConocido With {
                .Url = url, .Nombre = If(obj("Nombre")?.ToString(), "").Trim(), .Fecha = If(obj("Fecha")?.ToString(), "")})
        Next
        Return lista
    End Function

    ''' <summary>
    ''' Moves a server to the front of the list. With list [A, B, C], calling with "b/" gives url
    ''' "b", which matches B ignoring case; B is removed and "b" is put first, keeping B's name if
    ''' none is given: [b, A, C].
    ''' </summary>
    Public Sub RecordarServidor(url As String, nombre As String)
        url = If(url, "").Trim().TrimEnd("/"c)
        If url = "" Then Return
        Dim lista = LeerServidores()
        Dim viejo = lista.FirstOrDefault(Function(s) String.Equals(s.Url, url, StringComparison.OrdinalIgnoreCase))
        If viejo IsNot Nothing Then
            lista.Remove(viejo)
            If String.IsNullOrWhiteSpace(nombre) Then nombre = viejo.Nombre
        End If
        lista.Insert(0, New ServidorConocido With {.Url = url, .Nombre = If(nombre, "").Trim(), .Fecha = Date.Now.ToString("yyyy-MM-dd HH:mm:ss")})
        ' Only the 12 most recently remembered servers are kept.
        While lista.Count > 12
            lista.RemoveAt(lista.Count - 1)
        End While
        Dim arr As New JsonArray
        For Each s In lista
            Dim o As New JsonObject
            o("Url") = s.Url : o("Nombre") = s.Nombre : o("Fecha") = s.Fecha
            arr.Add(o)
        Next
        Raiz()("Servidores") = arr
        Escribir()
    End Sub

    Public Sub OlvidarServidor(url As String)
        ' Matching uses the same normalising and ignores case; the list is rewritten even when
        ' nothing matches.
        url = If(url, "").Trim().TrimEnd("/"c)
        Dim arr As New JsonArray
        For Each s In LeerServidores()
            If String.Equals(s.Url, url, StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim o As New JsonObject
            o("Url") = s.Url : o("Nombre") = s.Nombre : o("Fecha") = s.Fecha
            arr.Add(o)
        Next
        Raiz()("Servidores") = arr
        Escribir()
    End Sub

    Public Sub GuardarBascula(puerto As String, baudRate As Integer, protocolo As String)
        Dim b As New JsonObject
        b("Puerto") = If(puerto, "")
        b("BaudRate") = baudRate.ToString()
        b("Protocolo") = If(protocolo, "")
        ' The whole Bascula object is replaced, so keys not written here are dropped.
        Raiz()("Bascula") = b
        Escribir()
    End Sub
End Module
