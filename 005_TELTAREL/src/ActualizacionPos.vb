' Asks the portal what version of a product is published, compares it with the running version and
' downloads the published installer, checking it against the published SHA-256 before returning
' its path. Consultar turns the portal's JSON into an InfoActualizacion, or returns Nothing on a
' 404 or when the version or URL is missing. HayVersionNueva gates on EsMasNueva against the fixed
' running version "3.760". DescargarInstalador then streams the file into the temp folder and
' compares it with HashDeArchivo. UrlPortal is read once, when the module is first used.
Imports System.IO
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text.Json

''' <summary>
''' Actualizacion del cliente: consulta en el portal la ultima version publicada
''' de un producto, compara versiones y baja el instalador verificando su huella.
''' </summary>
Public Module ActualizacionPos

    ' TELTAREL_PORTAL points it at another host (a stand-in on this machine).
    Public ReadOnly UrlPortal As String = If(Environment.GetEnvironmentVariable("TELTAREL_PORTAL"), "https://portal.example")
    Public Const ProductoCliente As String = "TELTAREL"
    ''' <summary>
    ''' Silent-install switches that are passed to the installer when it is launched.
    ''' </summary>
    Public Const ArgumentosInstalador As String = "/SILENT /NORESTART /RELANZAR=si"

    ''' <summary>
    ''' This short timeout only covers the metadata query; the installer download uses its own
    ''' 15-minute client.
    ''' </summary>
    Private ReadOnly EsperaConsulta As TimeSpan = TimeSpan.FromSeconds(10)

    ''' <summary>Consulta en el portal la version publicada del producto.
    ''' Devuelve Nothing si no hay nada publicado.</summary>
    Public Function Consultar(Optional producto As String = ProductoCliente) As InfoActualizacion
        Using hc As New HttpClient() With {.Timeout = EsperaConsulta}
            ' The same version literal is the local version that HayVersionNueva compares against.
            hc.DefaultRequestHeaders.UserAgent.ParseAdd("TELTAREL/3.760")
            ' Product names can contain spaces, so they are escaped: "TELTAREL Servidor" is
            ' requested as "TELTAREL%20Servidor".
            Dim resp = hc.GetAsync(UrlPortal & "/api/actualizacion/" & Uri.EscapeDataString(producto)).GetAwaiter().GetResult()
            ' A 404 means nothing is published. Any other non-success status throws from
            ' EnsureSuccessStatusCode instead of returning Nothing.
            If resp.StatusCode = Net.HttpStatusCode.NotFound Then Return Nothing
            resp.EnsureSuccessStatusCode()
            Using doc = JsonDocument.Parse(resp.Content.ReadAsStringAsync().GetAwaiter().GetResult())
                Dim raiz = doc.RootElement
                Dim info As New InfoActualizacion With {
                    .Producto = Texto(raiz, "producto"),
                    .Version = Texto(raiz, "version"),
                    .Titulo = Texto(raiz, "titulo"),
                    .Notas = Texto(raiz, "notas"),
                    .Url = Texto(raiz, "url"),
                    .TamanoBytes = Largo(raiz, "tamano_bytes"),
                    .Sha256 = Texto(raiz, "sha256").Trim().ToLowerInvariant(),
                    .PublicadaEn = Texto(raiz, "publicada_en")
                }
                ' Texto maps a missing or non-string field to "", so a response without a usable
                ' version or URL is treated as nothing published.
                If info.Version = "" OrElse info.Url = "" Then Return Nothing
                Return info
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Never returns Nothing: a missing property, a JSON null or a non-string value all give "".
    ''' </summary>
    Private Function Texto(elemento As JsonElement, nombre As String) As String
        Dim valor As JsonElement
        If Not elemento.TryGetProperty(nombre, valor) Then Return ""
        If valor.ValueKind <> JsonValueKind.String Then Return ""
        Return If(valor.GetString(), "")
    End Function

    ''' <summary>
    ''' A missing, non-numeric, fractional or out-of-range value gives 0, which downstream means the
    ''' size is unknown.
    ''' </summary>
    Private Function Largo(elemento As JsonElement, nombre As String) As Long
        Dim valor As JsonElement
        If Not elemento.TryGetProperty(nombre, valor) Then Return 0
        Dim numero As Long
        If valor.ValueKind = JsonValueKind.Number AndAlso valor.TryGetInt64(numero) Then Return numero
        Return 0
    End Function

    ''' <summary>Si la version remota es mas nueva que la local, comparando por
    ''' partes separadas por punto (numericas cuando se puede).</summary>
    Public Function EsMasNueva(remota As String, local As String) As Boolean
        ' An empty remote version is never newer, while any remote version beats an empty local
        ' one.
        If String.IsNullOrWhiteSpace(remota) Then Return False
        If String.IsNullOrWhiteSpace(local) Then Return True
        Dim partesRemota = remota.Trim().Split("."c)
        Dim partesLocal = local.Trim().Split("."c)
        ' The shorter version is padded with "0" parts. "3.760.1" against "3.760" compares "1"
        ' with "0" and returns True, but "3.760.0" against "3.760" ends equal and returns False.
        For i = 0 To Math.Max(partesRemota.Length, partesLocal.Length) - 1
            Dim parteRemota = If(i < partesRemota.Length, partesRemota(i).Trim(), "0")
            Dim parteLocal = If(i < partesLocal.Length, partesLocal(i).Trim(), "0")
            If parteRemota = parteLocal Then Continue For
            Dim numeroRemoto, numeroLocal As Integer
            ' Parts that are both numeric compare by value: "3.800" against "3.760" gives 800 >
            ' 760, and "07" equals "7".
            If Integer.TryParse(parteRemota, numeroRemoto) AndAlso Integer.TryParse(parteLocal, numeroLocal) Then
                If numeroRemoto = numeroLocal Then Continue For
                Return numeroRemoto > numeroLocal
            End If
            ' If either part is not numeric, the fallback is an ordinal, case-insensitive text
            ' comparison. "760b" beats "760a", but "10" loses to "9a".
            Dim comparacion = String.Compare(parteRemota, parteLocal, StringComparison.OrdinalIgnoreCase)
            If comparacion <> 0 Then Return comparacion > 0
        Next
        Return False
    End Function

    ''' <summary>Si la version publicada es mas nueva que la que esta corriendo.</summary>
    Public Function HayVersionNueva(info As InfoActualizacion) As Boolean
        Return info IsNot Nothing AndAlso EsMasNueva(info.Version, "3.760")
    End Function

    ''' <summary>Baja el instalador publicado a la carpeta temporal, con avance,
    ''' y verifica su huella (sha256). Devuelve la ruta del instalador.</summary>
    Public Function DescargarInstalador(info As InfoActualizacion, avance As Action(Of Integer)) As String
        ' Only an .exe URL is accepted, because the result is meant to be launched as an
        ' installer.
        If Not info.Url.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) Then
            Throw New Exception("La version " & info.Version & " esta publicada como un archivo que no es un instalador, asi que no se puede instalar sola. Descargala a mano desde " & UrlPortal & "/Descargas")
        End If
        ' 64 is the length of a hex SHA-256. An empty or malformed hash stops the download before
        ' anything is written.
        If info.Sha256.Length <> 64 Then
            Throw New Exception("El portal no publico la huella (SHA-256) de este instalador, asi que no se puede verificar lo que se descargue. Descargalo a mano desde " & UrlPortal & "/Descargas")
        End If

        Dim carpeta = Path.Combine(Path.GetTempPath(), "TeltarelActualizacion")
        Directory.CreateDirectory(carpeta)
        Dim nombre = Path.GetFileName(New Uri(info.Url).LocalPath)
        If String.IsNullOrWhiteSpace(nombre) Then
            nombre = "TELTAREL-Cliente-" & info.Version & "-setup.exe"
        End If
        Dim destino = Path.Combine(carpeta, nombre)

        Using hc As New HttpClient() With {.Timeout = TimeSpan.FromMinutes(15)}
            hc.DefaultRequestHeaders.UserAgent.ParseAdd("TELTAREL/3.760")
            Using resp = hc.GetAsync(info.Url, HttpCompletionOption.ResponseHeadersRead).GetAwaiter().GetResult()
                resp.EnsureSuccessStatusCode()
                ' The response's Content-Length is preferred over the published size. If both are
                ' missing, total is 0 and no progress is reported.
                Dim total = If(resp.Content.Headers.ContentLength, info.TamanoBytes)
                Using origen = resp.Content.ReadAsStreamAsync().GetAwaiter().GetResult(),
                      salida = New FileStream(destino, FileMode.Create, FileAccess.Write, FileShare.None)
                    Dim bloque(80 * 1024 - 1) As Byte
                    Dim acumulado As Long = 0
                    ' Starting at -1 makes the first percentage always reported. After that, the
                    ' callback fires only on change, at most 101 times.
                    Dim ultimo As Integer = -1
                    Do
                        Dim leidos = origen.Read(bloque, 0, bloque.Length)
                        If leidos <= 0 Then Exit Do
                        salida.Write(bloque, 0, leidos)
                        acumulado += leidos
                        If avance IsNot Nothing Then
                            If total > 0 Then
                                ' Uses integer division: 40,960 of 81,920 bytes gives 50. Min caps
                                ' the value at 100 if more bytes arrive than were announced.
                                Dim porcentaje = CInt(Math.Min(100L, acumulado * 100 \ total))
                                If porcentaje <> ultimo Then
                                    ultimo = porcentaje
                                    avance(porcentaje)
                                End If
                            End If
                        End If
                    Loop
                End Using
            End Using
        End Using

        ' The hash is taken after the streams are disposed, so the whole file is on disk. On a
        ' mismatch the file is deleted, and any failure to delete it is ignored.
        If Not String.Equals(HashDeArchivo(destino), info.Sha256, StringComparison.OrdinalIgnoreCase) Then
            Try : File.Delete(destino) : Catch : End Try
            Throw New Exception("El archivo descargado no coincide con el publicado en el portal (la descarga se corto o el archivo cambio). No se instalo nada; intentalo de nuevo mas tarde.")
        End If
        Return destino
    End Function

    ''' <summary>Huella sha256 de un archivo, en hexadecimal minuscula.</summary>
    Public Function HashDeArchivo(ruta As String) As String
        Using fs As New FileStream(ruta, FileMode.Open, FileAccess.Read, FileShare.Read)
            ' Lowercased so the result matches the normalized Sha256 from Consultar.
            Return Net48Compat.ToHexString(Net48Compat.SHA256HashData(fs)).ToLowerInvariant()
        End Using
    End Function

    ''' <summary>
    ''' Every string property defaults to "", so the checks in Consultar and DescargarInstalador
    ''' never see Nothing from parsing.
    ''' </summary>
    Public Class InfoActualizacion
        Public Property Producto As String = ""
        Public Property Version As String = ""
        Public Property Titulo As String = ""
        Public Property Notas As String = ""
        Public Property Url As String = ""
        Public Property TamanoBytes As Long = 0
        Public Property Sha256 As String = ""
        Public Property PublicadaEn As String = ""

        Public ReadOnly Property TamanoLegible As String
            Get
                If TamanoBytes <= 0 Then Return ""
                ' Divides by 1024 twice, so 5,242,880 bytes shows "5.0 MB". The decimal separator
                ' follows the current culture.
                Return (TamanoBytes / 1024 / 1024).ToString("0.0") & " MB"
            End Get
        End Property
    End Class

End Module
