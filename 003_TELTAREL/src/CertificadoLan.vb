Option Strict On
Option Explicit On

Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.RegularExpressions
Imports Serilog

Namespace TELTAREL

''' <summary>
''' Certificado HTTPS del Servidor REST TELTAREL para escuchar en la LAN.
'''
''' El certificado que usa el servidor es un tercer nivel firmado por una
''' <b>raiz privada de TELTAREL</b> guardada junto a el (<c>teltarel-raiz.pfx</c>);
''' hay que instalarla <b>una sola vez</b> en la confianza de la maquina de
''' cada tableta. Su parte publica se obtiene con <see cref="RaizPublica"/>
''' para facilitarsela a las tabletas. Asi la confianza de las tabletas no
''' caduca: el certificado LAN se reemite siempre firmado por la misma raiz.
''' </summary>
Public Module CertificadoLan

    ''' <summary>Puerto HTTPS por defecto del Servidor REST TELTAREL.</summary>
    Public Const PuertoHttps As Integer = 5443

    ''' <summary>
    ''' Puerto HTTPS efectivo del Servidor REST TELTAREL. Se fija por la
    ''' variable de entorno <c>TELTAREL_PUERTO_HTTPS</c>; si no esta o no es un
    ''' puerto valido, se cae a <see cref="PuertoHttps"/>.
    ''' </summary>
    Public Function PuertoHttpsEfectivo() As Integer
        Dim v = Environment.GetEnvironmentVariable("TELTAREL_PUERTO_HTTPS")
        Dim p As Integer
        If Not String.IsNullOrWhiteSpace(v) AndAlso Integer.TryParse(v, p) AndAlso
           p > 0 AndAlso p < 65536 Then Return p
        Return PuertoHttps
    End Function

    ''' <summary>
    ''' Devuelve el certificado TLS <c>teltarel-lan.pfx</c> en
    ''' <paramref name="rutaCarpeta"/>. Si no existe o esta proximo a vencer,
    ''' lo crea firmado con la raiz TELTAREL (que siempre se reutiliza).
    ''' </summary>
    Public Function ObtenerOCrear(rutaCarpeta As String) As X509Certificate2
        Dim rutaPfx = IO.Path.Combine(rutaCarpeta, "teltarel-lan.pfx")
        Dim raiz = ObtenerOCrearRaiz(rutaCarpeta)

        ' Si ya existe pero caduca pronto, no merece la pena reutilizarlo.
        If IO.File.Exists(rutaPfx) Then
            Try
                Dim existente = AbrirPfx(rutaPfx, rutaCarpeta)
                ' Reutilizar solo si esta valido y cubre todas las
                ' direcciones con las que se sirve (un IP nuevo en la LAN
                ' obliga a reemitirlo, o la tableta falla).
                ' Ademas, un certificado autofirmado (sin raiz) no esta
                ' firmado por nuestra raiz y no lo acepta ninguna tableta:
                ' en ese caso se vuelve a emitir ya firmado por la raiz.
                Dim vigente = existente.NotAfter > DateTime.Now.AddDays(30)
                Dim firmadoPorRaiz = String.Equals(existente.Issuer, raiz.Subject, StringComparison.Ordinal) AndAlso
                    Not String.Equals(existente.Subject, existente.Issuer, StringComparison.Ordinal) AndAlso
                    FirmadoPor(existente, raiz)
                If vigente AndAlso firmadoPorRaiz AndAlso CubreDirecciones(existente) Then
                    Return existente
                End If
                Log.Information("Certificado LAN: se vuelve a emitir (vence {Vence}, firmado por la raiz: {Firmado}).", existente.NotAfter, firmadoPorRaiz)
            Catch ex As Exception
                Log.Warning(ex, "No se pudo leer el certificado LAN guardado; se vuelve a emitir.")
            End Try
        End If

        Dim nuevo = Emitir(raiz)
        Try
            IO.Directory.CreateDirectory(rutaCarpeta)
            IO.File.WriteAllBytes(rutaPfx, nuevo.Export(X509ContentType.Pfx, ClavePfx(rutaCarpeta)))
        Catch ex As Exception
            Log.Warning(ex, "No se pudo guardar el certificado LAN en {Ruta}", rutaPfx)
        End Try
        Return nuevo
    End Function

    ''' <summary>
    ''' Devuelve la raiz privada de TELTAREL (<c>teltarel-raiz.pfx</c>) en
    ''' <paramref name="rutaCarpeta"/>. Si no existe la crea: es un
    ''' certificado raiz autofirmado de 20 anos, y con el se firman los
    ''' certificados del servidor LAN. Debe instalarse como confiable una
    ''' sola vez en cada tableta.
    ''' </summary>
    Public Function ObtenerOCrearRaiz(rutaCarpeta As String) As X509Certificate2
        Dim rutaPfx = IO.Path.Combine(rutaCarpeta, "teltarel-raiz.pfx")

        If IO.File.Exists(rutaPfx) Then
            Try
                Return AbrirPfx(rutaPfx, rutaCarpeta)
            Catch ex As Exception
                Log.Warning(ex, "No se pudo leer la raiz TELTAREL guardada; se emite otra (las tabletas tendran que instalarla de nuevo).")
            End Try
        End If

        ' Raiz: CA que firma el tercer nivel; 20 anos y sin nombres.
        Dim nueva As X509Certificate2
        Using claveRsa = RSA.Create(3072)
            Dim req As New CertificateRequest(
                "CN=TELTAREL Raiz " & Dns.GetHostName(),
                claveRsa, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            req.CertificateExtensions.Add(
                New X509BasicConstraintsExtension(certificateAuthority:=True,
                    hasPathLengthConstraint:=False, pathLengthConstraint:=0, critical:=True))
            req.CertificateExtensions.Add(
                New X509KeyUsageExtension(
                    X509KeyUsageFlags.KeyCertSign Or X509KeyUsageFlags.CrlSign, critical:=True))
            req.CertificateExtensions.Add(
                New X509SubjectKeyIdentifierExtension(req.PublicKey, critical:=False))

            Dim firmada = req.CreateSelfSigned(
                DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddYears(20))
            ' Re-import marcando la clave como exportable (necesario para
            ' guardarlo en PFX y solo entonces crear tercer nivel).
            nueva = New X509Certificate2(
                firmada.Export(X509ContentType.Pfx, "tmp"), "tmp",
                X509KeyStorageFlags.Exportable)
        End Using

        Try
            IO.Directory.CreateDirectory(rutaCarpeta)
            IO.File.WriteAllBytes(rutaPfx, nueva.Export(X509ContentType.Pfx, ClavePfx(rutaCarpeta)))
        Catch ex As Exception
            Log.Warning(ex, "No se pudo guardar la raiz TELTAREL en {Ruta}", rutaPfx)
        End Try
        Return nueva
    End Function

    ''' <summary>
    ''' Clave de los .pfx de <paramref name="rutaCarpeta"/>: una al azar por instalacion,
    ''' guardada junto a ellos (<c>teltarel-pfx.clave</c>) cifrada con la llave maestra
    ''' del servidor (<see cref="SecretosServidor"/>), como la clave de la e.firma.
    ''' </summary>
    Private Function ClavePfx(rutaCarpeta As String) As String
        Dim ruta = IO.Path.Combine(rutaCarpeta, "teltarel-pfx.clave")
        If IO.File.Exists(ruta) Then Return Text.Encoding.UTF8.GetString(SecretosServidor.Descifrar(IO.File.ReadAllBytes(ruta), "teltarel-pfx"))
        Dim clave = Convert.ToBase64String(RandomNumberGenerator.GetBytes(32))
        IO.Directory.CreateDirectory(rutaCarpeta)
        IO.File.WriteAllBytes(ruta, SecretosServidor.Cifrar(Text.Encoding.UTF8.GetBytes(clave), "teltarel-pfx"))
        Return clave
    End Function

    ''' <summary>
    ''' Abre un .pfx con <see cref="ClavePfx"/>. Uno guardado antes con la clave fija
    ''' anterior se abre con ella y se vuelve a guardar con la de la instalacion: es el
    ''' mismo certificado (la raiz que ya confian las tabletas).
    ''' </summary>
    Private Function AbrirPfx(rutaPfx As String, rutaCarpeta As String) As X509Certificate2
        Dim clave = ClavePfx(rutaCarpeta)
        Try
            Return New X509Certificate2(rutaPfx, clave, X509KeyStorageFlags.Exportable)
        Catch ex As CryptographicException
            Dim anterior As New X509Certificate2(rutaPfx, "teltarel", X509KeyStorageFlags.Exportable)
            IO.File.WriteAllBytes(rutaPfx, anterior.Export(X509ContentType.Pfx, clave))
            Return anterior
        End Try
    End Function

    ''' <summary>Parte publica de la raiz TELTAREL en formato DER (.cer) para servir por REST.</summary>
    Public Function RaizPublica(rutaCarpeta As String) As Byte()
        Using raiz = ObtenerOCrearRaiz(rutaCarpeta)
            Return raiz.Export(X509ContentType.Cert)
        End Using
    End Function

    Private Function FirmadoPor(cert As X509Certificate2, raiz As X509Certificate2) As Boolean
        Using cadena As New X509Chain()
            cadena.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck
            cadena.ChainPolicy.VerificationFlags = X509VerificationFlags.AllowUnknownCertificateAuthority
            cadena.ChainPolicy.ExtraStore.Add(raiz)
            Return cadena.Build(cert) AndAlso cadena.ChainElements.Count > 1 AndAlso
                String.Equals(cadena.ChainElements(cadena.ChainElements.Count - 1).Certificate.Thumbprint,
                    raiz.Thumbprint, StringComparison.OrdinalIgnoreCase)
        End Using
    End Function

    ''' <summary>
    ''' Comprueba que el certificado cubre el equipo y todas las direcciones
    ''' IPv4 actuales con los que se sirve el servidor, para reutilizarlo.
    ''' La comprobacion es <b>estricta en el IP</b> (bordes no numericos en
    ''' la lista de SAN) para evitar falsos positivos por coincidencia de
    ''' subcadena (p.ej. <c>1.2.3.4</c> dentro de <c>11.2.3.4</c>).
    ''' </summary>
    Private Function CubreDirecciones(cert As X509Certificate2) As Boolean
        Dim sanExt = cert.Extensions.Cast(Of X509Extension)().FirstOrDefault(
            Function(x) x.Oid IsNot Nothing AndAlso x.Oid.Value = "2.5.29.17")
        If sanExt Is Nothing Then Return False
        Dim sanTexto = New AsnEncodedData(sanExt.Oid, sanExt.RawData).Format(True)

        ' El nombre de equipo debe ir en los SAN.
        If sanTexto.IndexOf(Dns.GetHostName(), StringComparison.OrdinalIgnoreCase) < 0 Then Return False

        For Each ip In DireccionesLocales()
            Dim patron = "(?<![\d.])" & Regex.Escape(ip.ToString()) & "(?![\d.])"
            If Not Regex.IsMatch(sanTexto, patron) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Emite (firma y devuelve con clave privada exportable) el certificado
    ''' TLS de tercer nivel, de 800 dias, firmado por <paramref name="raiz"/>.
    ''' </summary>
    Private Function Emitir(raiz As X509Certificate2) As X509Certificate2
        Dim sanBuilder As New SubjectAlternativeNameBuilder()
        sanBuilder.AddDnsName("localhost")
        sanBuilder.AddIpAddress(IPAddress.Loopback)
        Dim nombreEquipo = Dns.GetHostName()
        sanBuilder.AddDnsName(nombreEquipo)
        Dim ips = DireccionesLocales()
        For Each ip In ips
            sanBuilder.AddIpAddress(ip)
        Next

        Log.Information("Certificado LAN para: {Equipo}, {Ips}", nombreEquipo,
            String.Join(", ", ips.Select(Function(i) i.ToString())))

        Using claveRsa = RSA.Create(2048)
            Dim req As New CertificateRequest(
                "CN=TELTAREL LAN",
                claveRsa, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            ' Tercer nivel (no-CA), firmado por la raiz privada.
            req.CertificateExtensions.Add(
                New X509BasicConstraintsExtension(certificateAuthority:=False,
                    hasPathLengthConstraint:=False, pathLengthConstraint:=0, critical:=False))
            req.CertificateExtensions.Add(
                New X509KeyUsageExtension(
                    X509KeyUsageFlags.DigitalSignature Or X509KeyUsageFlags.KeyEncipherment,
                    critical:=False))
            req.CertificateExtensions.Add(
                New X509EnhancedKeyUsageExtension(
                    New OidCollection From {New Oid("1.3.6.1.5.5.7.3.1")}, critical:=False))
            req.CertificateExtensions.Add(sanBuilder.Build(critical:=False))

            Dim serie(15) As Byte
            RandomNumberGenerator.Fill(serie)
            serie(0) = CByte(serie(0) And &H7F)

            Dim firmado = req.Create(
                raiz, DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddDays(800), serie)
            Dim conClave = firmado.CopyWithPrivateKey(claveRsa)
            ' Re-import marcando la clave como exportable (necesario para
            ' guardarlo en PFX y servirlo a Kestrel).
            Return New X509Certificate2(conClave.Export(X509ContentType.Pfx, "tmp"),
                "tmp", X509KeyStorageFlags.Exportable)
        End Using
    End Function

    ''' <summary>
    ''' Lista las direcciones IPv4 activas no loopback (ni de enlace local)
    ''' de los adaptadores de red.
    ''' </summary>
    Public Function DireccionesLocales() As List(Of IPAddress)
        Dim direcciones As New List(Of IPAddress)
        Try
            For Each adaptador In NetworkInterface.GetAllNetworkInterfaces()
                If adaptador.OperationalStatus = OperationalStatus.Up AndAlso
                   adaptador.NetworkInterfaceType <> NetworkInterfaceType.Loopback Then

                    For Each ip In adaptador.GetIPProperties.UnicastAddresses
                        If ip.Address.AddressFamily = AddressFamily.InterNetwork AndAlso
                           Not ip.Address.ToString.StartsWith("169.254.") AndAlso
                           Not direcciones.Any(Function(x) x.Equals(ip.Address)) Then
                            direcciones.Add(ip.Address)
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
            Log.Warning(ex, "No se pudieron enumerar las direcciones locales")
        End Try
        Return direcciones
    End Function

End Module

End Namespace
