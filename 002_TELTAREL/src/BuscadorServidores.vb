Imports System.Net
Imports System.Net.Http
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Text.Json

''' <summary>
''' Busca servidores TELTAREL en la red de esta terminal: pregunta /api/sistema/salud a esta
''' misma maquina y a cada direccion de sus redes IPv4 (/24) en el puerto dado.
''' </summary>
Public Module BuscadorServidores

    Public Class ServidorEncontrado
        Public Property Url As String = ""
        Public Property Ip As String = ""
        Public Property Puerto As Integer
        Public Property Version As String = ""
        Public Property Empresa As String = ""
        Public Property BaseDatos As String = ""
        Public Property BdAlcanzable As Boolean
        ''' <summary>Encontrado en 127.0.0.1: la direccion no cambia al cambiar de red.</summary>
        Public Property EsLocal As Boolean

        Public Overrides Function ToString() As String
            Dim nombre = If(String.IsNullOrWhiteSpace(Empresa), BaseDatos, Empresa)
            Return If(String.IsNullOrWhiteSpace(nombre), Url, Url & "   ·   " & nombre) & If(BdAlcanzable, "", "   (sin base de datos)")
        End Function
    End Class

    ''' <summary>El puerto de la direccion escrita, o el dado si no trae uno valido.</summary>
    Public Function PuertoDe(url As String, puertoPorOmision As Integer) As Integer
        Dim u As Uri = Nothing
        Dim texto = If(url, "").Trim()
        If texto <> "" AndAlso Not texto.Contains("://") Then texto = "http://" & texto
        If Uri.TryCreate(texto, UriKind.Absolute, u) AndAlso Not u.IsDefaultPort Then Return u.Port
        Return puertoPorOmision
    End Function

    ''' <summary>Las direcciones IPv4 de las interfaces activas de esta maquina.</summary>
    Private Function DireccionesPropias() As List(Of IPAddress)
        Dim lista As New List(Of IPAddress)
        For Each nic In NetworkInterface.GetAllNetworkInterfaces()
            If nic.OperationalStatus <> OperationalStatus.Up OrElse nic.NetworkInterfaceType = NetworkInterfaceType.Loopback Then Continue For
            For Each u In nic.GetIPProperties().UnicastAddresses
                If u.Address.AddressFamily = AddressFamily.InterNetwork Then lista.Add(u.Address)
            Next
        Next
        Return lista
    End Function

    Public Function EsDeEstaMaquina(ip As String) As Boolean
        Dim d As IPAddress = Nothing
        If Not IPAddress.TryParse(If(ip, ""), d) Then Return False
        Return IPAddress.IsLoopback(d) OrElse DireccionesPropias().Any(Function(p) p.Equals(d))
    End Function

    ''' <summary>
    ''' Pregunta en paralelo a cada direccion; progreso recibe (hechas, total). Devuelve los que
    ''' contestaron como servidor TELTAREL, el de esta maquina primero.
    ''' </summary>
    Public Function Buscar(puerto As Integer, progreso As Action(Of Integer, Integer), ct As Threading.CancellationToken) As List(Of ServidorEncontrado)
        Dim candidatas As New List(Of String) From {"127.0.0.1"}
        For Each propia In DireccionesPropias()
            Dim b = propia.GetAddressBytes()
            For i = 1 To 254
                Dim ip = $"{b(0)}.{b(1)}.{b(2)}.{i}"
                If Not candidatas.Contains(ip) Then candidatas.Add(ip)
            Next
        Next
        Dim encontrados As New Concurrent.ConcurrentBag(Of ServidorEncontrado)
        Dim hechas As Integer = 0
        Dim opciones As New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}
        Using cliente As New HttpClient With {.Timeout = TimeSpan.FromMilliseconds(1500)}
            Parallel.ForEach(candidatas, New ParallelOptions With {.MaxDegreeOfParallelism = 32, .CancellationToken = ct},
                Sub(ip)
                    Try
                        Dim url = $"http://{ip}:{puerto}"
                        Using resp = cliente.GetAsync(url & "/api/sistema/salud", ct).GetAwaiter().GetResult()
                            If resp.IsSuccessStatusCode Then
                                Dim s = JsonSerializer.Deserialize(Of SaludRespuestaDTO)(resp.Content.ReadAsStringAsync().GetAwaiter().GetResult(), opciones)
                                If s IsNot Nothing AndAlso Not String.IsNullOrEmpty(s.Version) Then
                                    encontrados.Add(New ServidorEncontrado With {
                                        .Url = url, .Ip = ip, .Puerto = puerto, .Version = s.Version, .Empresa = If(s.Empresa, ""),
                                        .BaseDatos = If(s.BaseDatos, ""), .BdAlcanzable = s.BdAlcanzable, .EsLocal = ip = "127.0.0.1"})
                                End If
                            End If
                        End Using
                    Catch
                        ' Sin respuesta (o no es un servidor TELTAREL): se sigue con la siguiente.
                    End Try
                    Dim n = Threading.Interlocked.Increment(hechas)
                    If progreso IsNot Nothing Then progreso(n, candidatas.Count)
                End Sub)
        End Using
        Return encontrados.OrderByDescending(Function(s) s.EsLocal).ThenBy(Function(s) s.Ip).ToList()
    End Function

End Module
