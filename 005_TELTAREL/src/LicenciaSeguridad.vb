' Builds license requests and validates signed license text bound to this machine. A request
' carries the company and the system version as base64, plus a machine id that is hashed once and
' then persisted so later calls reuse the stored value. To validate a license, the text is parsed
' into key=value pairs and each field is AES-decrypted. The machine id must then match, and the
' fields are rebuilt into a canonical text for the license's format, whose RSA SHA-256 signature
' must verify against an embedded public key. VerificarFirmaBD sends plain server-supplied fields
' through the same canonical and signature path, and format-3 licenses add a module list that is
' expanded with implied sub-modules.
Imports System.IO
Imports System.Security.Cryptography

Public Module LicenciaSeguridad
    Private Const CabeceraSolicitud As String = "TELTAREL-REQUEST-1"
    Private Const CabeceraLicencia As String = "TELTAREL-LICENSE-1"
    Private Const CabeceraLicenciaV2 As String = "TELTAREL-LICENSE-2"
    Private Const CabeceraLicenciaV3 As String = "TELTAREL-LICENSE-3"
    ''' <summary>
    ''' Formats below this value carry no module list; LicenciaFirmada.TechoAbierto compares against
    ''' it.
    ''' </summary>
    Public Const FormatoConModulos As Integer = 3

    ' ── Llaves públicas para verificar la firma ─────────────────────────────
    Private ReadOnly ClavesPublicas As String() = {
        "<RSAKeyValue><Modulus>rwuoN5ss1B+KQagnk7H38cn47LVoZGnA2VgNCxhoJwfzBsRU6vHRWVhEbc7BqIZqinYukfCUWglZybJ6SBs9qCtKtVrRWZQpC20QcaBZbiMS7T7/WmUtD1A3LEox+U1sHMhF6JUwFtOMDetR+HndRgbsqql9XdtG7mg5j+2XViZ2Ce6yKdHnj47FlHfKHqv+HNHHaKusuamOuspscoI30pOIfY1Qaa559TsPQt4Bj87PAC9XauCnmZLdQEQllvUTymyHA7DeyrCERmxjyPMOhcoJf2VxMMcuon7jtNdWfa6gyDWR1HWdBO2OG95jMEoBEuWVL/peERyRqbsc6cYfzQ==</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>",
        "<RSAKeyValue><Modulus>wqCoi0JOR2ZfHehAjRhnV3SJeWLoDSIqMyw+yuCAGzQ5UmLJYo9DULbdoUlHgSx4TGveWjXSmXoYh7PXSQf3EQiyCz69QYHVqsx7vPsjGKV+MKAJ33ftGrY71Qzz4o1QsV8uCjrfBLaZN9zE+1hHmYnNeqWjcZ6XBd0VrbuyyTJAP2BNzGjSoIomeSaPJROtOW2IkNR1vOn63Tjn/2l96OKE4o6AF4tze3f+xuLnAfJCC7gr4MDYrAWZODoCjsk9bLroNMh2bCiB3Z3DW/gkU+pVKS3w/UMzBR1a68asRyyUd9S1qvH0zkvT7ZPiQyzjVaZGQA4Sz7bzYlsT65YOKQ==</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"
    }

    ''' <summary>
    ''' Succeeds when any embedded public key verifies the signature over the UTF-8 bytes of the
    ''' canonical text with SHA-256. Keys are tried in array order and the first match returns True.
    ''' A malformed base64 signature throws here, and the callers catch it.
    ''' </summary>
    Private Function FirmaValida(canonico As String, firmaBase64 As String) As Boolean
        Dim datos = System.Text.Encoding.UTF8.GetBytes(canonico)
        Dim sellos = Convert.FromBase64String(firmaBase64)
        For Each clave In ClavesPublicas
            Using rsa As New RSACryptoServiceProvider()
                rsa.FromXmlString(clave)
                If rsa.VerifyData(datos, "SHA256", sellos) Then Return True
            End Using
        Next
        Return False
    End Function

    ' Llave AES para descifrar los campos de la licencia
    Private ReadOnly LicAesKey As Byte() =
        System.Text.Encoding.UTF8.GetBytes("PLACEHOLDER_LICENSE_AES_KEY_0032") ' 32 bytes

    ' ── Módulos implicados ───────────────────────────────────────────────────
    ' Al recibir el módulo padre en una licencia, se infiere que tiene
    ' acceso también a sus sub-módulos.
    Private ReadOnly ModulosImplicados As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase) _
        From {
            {"INVENTARIOS", {"INV_BASICO", "INV_FISICO", "MULTIALMACEN"}},
            {"VENTAS", {"VENTAS_DOC"}}
        }

    ''' <summary>Los nombres de subordinados del diccionario ModulosImplicados.</summary>
    Private ReadOnly ModulosHijos As New HashSet(Of String)(ModulosImplicados.Values.SelectMany(Function(v) v), StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Returns the stored id when a valid one exists. Otherwise it computes the id and tries to
    ''' persist it, so the value stays fixed even if the machine name or OS version later change, as
    ''' long as the file survives.
    ''' </summary>
    Public Function ObtenerIdEquipo() As String
        Dim guardado = LeerIdGuardado()
        If guardado <> "" Then Return guardado

        Dim id = CalcularIdEquipo()
        GuardarIdEquipo(id)
        Return id
    End Function

    Private Function CalcularIdEquipo() As String
        Using sha As SHA256 = SHA256.Create()
            ' The machine name is trimmed and uppercased so that case differences don't change the
            ' hash; the OS version string is included as is.
            Dim datos = Environment.MachineName.Trim.ToUpperInvariant & "|" & Environment.OSVersion.VersionString
            Dim bytes = sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(datos))
            ' Produces 64 uppercase hex characters (32 hash bytes, two characters each, hyphens
            ' removed), which is the exact shape LeerIdGuardado accepts.
            Return BitConverter.ToString(bytes).Replace("-", "")
        End Using
    End Function

    ''' <summary>Ruta compartida del id de equipo (sobrevive reinstalaciones y
    ''' recargas del sistema; no contiene secretos).</summary>
    Public ReadOnly Property RutaIdEquipo As String
        Get
            Return CarpetaMaquina.Archivo("equipo.id")
        End Get
    End Property

    Private Function LeerIdGuardado() As String
        Try
            If Not File.Exists(RutaIdEquipo) Then Return ""

            Dim id = File.ReadAllText(RutaIdEquipo).Trim.ToUpperInvariant
            ' Anything that isn't exactly 64 hex characters after trimming and uppercasing is
            ' treated as absent, which makes ObtenerIdEquipo compute the id again.
            If id.Length <> 64 Then Return ""
            For Each caracter In id
                If Not ((caracter >= "0"c AndAlso caracter <= "9"c) OrElse (caracter >= "A"c AndAlso caracter <= "F"c)) Then Return ""
            Next
            Return id
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>Guarda el id de equipo sólo si aún no existe (valor inmutable).</summary>
    Private Sub GuardarIdEquipo(valor As String)
        ' Errors while creating the folder or writing the file are swallowed; the caller still
        ' uses the computed id.
        Try
            Dim carpeta = Path.GetDirectoryName(RutaIdEquipo)
            If Not Directory.Exists(carpeta) Then Directory.CreateDirectory(carpeta)
            ' An existing file is not overwritten, even when LeerIdGuardado rejected its content;
            ' in that case the computed id is returned but not stored.
            If File.Exists(RutaIdEquipo) Then Return
            File.WriteAllText(RutaIdEquipo, valor)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Request text: the header line, then company and system version as base64 of UTF-8 so that
    ''' line breaks in them cannot split the key=value lines, then the machine id as hex.
    ''' </summary>
    Public Function CrearSolicitud(empresa As String, versionSistema As String) As String
        Return CabeceraSolicitud & Environment.NewLine &
            "empresa=" & ConvertirBase64(empresa) & Environment.NewLine &
            "equipo=" & ObtenerIdEquipo() & Environment.NewLine &
            "version_sistema=" & ConvertirBase64(versionSistema)
    End Function

    ''' <summary>
    ''' File errors are reported through mensaje instead of being thrown; parsing and validation are
    ''' left to TryLeerContenido.
    ''' </summary>
    Public Function TryLeerLicencia(ruta As String, ByRef licencia As LicenciaFirmada, ByRef mensaje As String) As Boolean
        Try
            Return TryLeerContenido(File.ReadAllLines(ruta), licencia, mensaje)
        Catch ex As Exception
            mensaje = "No fue posible leer el archivo de licencia: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>Valida y carga la licencia desde su texto completo. Este punto
    ''' de entrada permite activarla sin depender de que exista un archivo
    ''' independiente sobre la carpeta del sistema.</summary>
    Public Function TryLeerContenido(lineas() As String, ByRef licencia As LicenciaFirmada, ByRef mensaje As String) As Boolean
        Try
            Dim valores = LeerLineas(lineas)
            ' A missing header gives empty text, which FormatoDeCabecera maps to 0.
            Dim cabecera As String = If(valores.ContainsKey("cabecera"), valores("cabecera"), "")
            Dim formato = FormatoDeCabecera(cabecera)
            If formato = 0 Then
                mensaje = "El archivo no es una licencia valida de TELTAREL."
                Return False
            End If

            ' This list is both the set of required fields and the set decrypted below. Format 2
            ' adds fiscal and rh, and format 3 adds modulos. Example: format 1 needs 11 fields and
            ' format 3 needs 14, each plus firma.
            Dim campos As New List(Of String) From {"empresa", "equipo", "version_sistema", "edicion", "estado", "limite", "movil"}
            If formato >= 2 Then campos.AddRange({"fiscal", "rh"})
            If formato >= 3 Then campos.Add("modulos")
            campos.AddRange({"serie", "fecha_inicio", "limite_usuarios", "duracion_dias"})
            Dim requeridos As New List(Of String)(campos)
            ' The signature is required but is not decrypted, so it stays out of campos.
            requeridos.Add("firma")

            For Each campo In requeridos
                If Not valores.ContainsKey(campo) Then
                    mensaje = "La licencia no incluye el campo " & campo & "."
                    Return False
                End If
            Next

            ' Descifrar los campos cifrados en base64
            Dim vd As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each c In campos
                ' Each field must be base64 of a 16-byte IV followed by AES ciphertext; a bad
                ' value throws and ends in the catch below.
                vd(c) = DescifrarCampo(valores(c))
            Next
            ' The decrypted equipo must equal this machine's uppercase hex id, compared
            ' case-sensitively.
            If vd("equipo") <> ObtenerIdEquipo() Then
                mensaje = "La licencia fue emitida para otro equipo."
                Return False
            End If

            ' The signature covers the decrypted values, so the canonical text is rebuilt from vd
            ' in the layout of the detected format.
            If Not FirmaValida(CanonicoDeFormato(formato, vd), valores("firma")) Then
                mensaje = "La firma digital de la licencia no es valida."
                Return False
            End If

            ' After decryption, empresa and version_sistema are still base64 and are decoded once
            ' more here. Numeric fields go through CInt and the start date must be exactly
            ' yyyy-MM-dd; any failure lands in the catch. Each flag is true only for the text 1.
            licencia = New LicenciaFirmada With {
                .Empresa = ConvertirTexto(vd("empresa")),
                .Equipo = vd("equipo"),
                .VersionSistema = ConvertirTexto(vd("version_sistema")),
                .Edicion = vd("edicion"),
                .Estado = vd("estado"),
                .LimiteEmpleados = CInt(vd("limite")),
                .MovilHabilitado = vd("movil") = "1",
                .FiscalHabilitado = formato >= 2 AndAlso vd("fiscal") = "1",
                .RhHabilitado = formato >= 2 AndAlso vd("rh") = "1",
                .ModulosCrudo = If(formato >= 3, vd("modulos"), ""),
                .FormatoLicencia = formato,
                .Serie = vd("serie"),
                .Firma = valores("firma"),
                .FechaInicio = Date.ParseExact(vd("fecha_inicio"), "yyyy-MM-dd", Nothing),
                .LimiteUsuarios = CInt(vd("limite_usuarios")),
                .DuracionDias = CInt(vd("duracion_dias"))
            }
            Return True
        Catch ex As Exception
            ' Decryption, base64, number and date errors all surface here as a failed validation.
            mensaje = "No fue posible validar la licencia: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>Verifica la firma de una licencia emitida por el servidor. Los
    ''' campos llegan en texto plano junto con la firma, de modo que el equipo
    ''' verifique la autenticidad antes de activarla.</summary>
    Public Function VerificarFirmaBD(empresa As String, equipo As String, versionSistema As String,
                                     edicion As String, estado As String, limite As Integer,
                                     movil As Boolean, serie As String,
                                     fechaInicio As String, limiteUsuarios As Integer,
                                     duracionDias As Integer, firma As String,
                                     Optional fiscal As Boolean = False, Optional rh As Boolean = False,
                                     Optional formatoLicencia As Integer = 1, Optional modulos As String = "") As Boolean
        Try
            ' A blank equipo or firma is rejected without trying any key.
            If String.IsNullOrWhiteSpace(equipo) OrElse String.IsNullOrWhiteSpace(firma) Then Return False
            ' Rebuilds the values as they look after decryption in a license file: company and
            ' version as base64, booleans as 1 or 0, numbers in ToString form. A matching server
            ' record therefore yields the same canonical text. Formats that don't sign fiscal, rh
            ' or modulos ignore those keys.
            Dim vd As New Dictionary(Of String, String) From {
                {"empresa", ConvertirBase64(empresa)},
                {"equipo", equipo},
                {"version_sistema", ConvertirBase64(versionSistema)},
                {"edicion", edicion},
                {"estado", estado},
                {"limite", limite.ToString()},
                {"movil", If(movil, "1", "0")},
                {"fiscal", If(fiscal, "1", "0")},
                {"rh", If(rh, "1", "0")},
                {"modulos", If(modulos, "")},
                {"serie", serie},
                {"fecha_inicio", fechaInicio},
                {"limite_usuarios", limiteUsuarios.ToString()},
                {"duracion_dias", duracionDias.ToString()}
            }
            Dim canonico = CanonicoDeFormato(formatoLicencia, vd)
            Return FirmaValida(canonico, firma)
        Catch
            ' Any exception, including a malformed signature, counts as not verified.
            Return False
        End Try
    End Function

    ''' <summary>Convierte el texto de módulos de una licencia en su conjunto
    ''' efectivo de códigos, expandiendo los subordinados implicados.</summary>
    Public Function ModulosDeTexto(modulos As String) As HashSet(Of String)
        Dim conjunto As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Null, empty or blank text gives an empty set.
        If String.IsNullOrWhiteSpace(modulos) Then Return conjunto

        ' Codes are split on commas, trimmed and uppercased, and empty pieces are skipped.
        ' Example: ' ventas , ,inventarios' gives VENTAS and INVENTARIOS, and expansion then adds
        ' VENTAS_DOC and the three inventory sub-modules.
        For Each parte In modulos.Split(","c)
            Dim codigo = parte.Trim.ToUpperInvariant
            If codigo.Length > 0 Then conjunto.Add(codigo)
        Next

        ' Si la licencia ya lista subordinados, se respeta tal cual
        If conjunto.Any(Function(c) ModulosHijos.Contains(c)) Then Return conjunto

        ' Licencia que sólo incluye al padre: se infieren sus subordinados
        ' en tiempo de validación
        For Each padre In ModulosImplicados.Keys
            ' Expansion is reached only when no sub-module is listed at all. For example,
            ' INVENTARIOS,VENTAS_DOC returns just those two codes, without INV_BASICO.
            If conjunto.Contains(padre) Then
                For Each hijo In ModulosImplicados(padre)
                    conjunto.Add(hijo)
                Next
            End If
        Next
        Return conjunto
    End Function

    ''' <summary>
    ''' Needs an exact, case-sensitive match of the trimmed first line; any other header returns 0,
    ''' which callers treat as not a license.
    ''' </summary>
    Private Function FormatoDeCabecera(cabecera As String) As Integer
        Select Case cabecera
            Case CabeceraLicencia
                Return 1
            Case CabeceraLicenciaV2
                Return 2
            Case CabeceraLicenciaV3
                Return 3
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Formats above 3 also use the V3 layout, and any value below 2 uses the format-1 layout.
    ''' VerificarFirmaBD relies on this because its format comes from the caller.
    ''' </summary>
    Private Function CanonicoDeFormato(formato As Integer, valores As Dictionary(Of String, String)) As String
        If formato >= 3 Then Return ContenidoFirmadoV3(valores)
        If formato = 2 Then Return ContenidoFirmadoV2(valores)
        Return ContenidoFirmado(valores)
    End Function

    Private Function LeerLineas(lineas() As String) As Dictionary(Of String, String)
        Dim valores As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If lineas.Length > 0 Then valores("cabecera") = lineas(0).Trim()
        For i = 1 To lineas.Length - 1
            Dim separador = lineas(i).IndexOf("="c)
            If separador > 0 Then valores(lineas(i).Substring(0, separador).Trim()) = lineas(i).Substring(separador + 1).Trim()
        Next
        Return valores
    End Function

    ''' <summary>
    ''' Signed layout of format 1: the header, then the fields joined by LF (Chr(10)) with no
    ''' trailing newline. Any change to order, separators or spelling makes previously issued
    ''' signatures fail. A missing key throws KeyNotFoundException.
    ''' </summary>
    Private Function ContenidoFirmado(valores As Dictionary(Of String, String)) As String
        Return "TELTAREL-LICENSE-1" & Chr(10) &
            "empresa=" & valores("empresa") & Chr(10) &
            "equipo=" & valores("equipo") & Chr(10) &
            "version_sistema=" & valores("version_sistema") & Chr(10) &
            "edicion=" & valores("edicion") & Chr(10) &
            "estado=" & valores("estado") & Chr(10) &
            "limite=" & valores("limite") & Chr(10) &
            "movil=" & valores("movil") & Chr(10) &
            "serie=" & valores("serie") & Chr(10) &
            "fecha_inicio=" & valores("fecha_inicio") & Chr(10) &
            "limite_usuarios=" & valores("limite_usuarios") & Chr(10) &
            "duracion_dias=" & valores("duracion_dias")
    End Function

    ''' <summary>
    ''' Same as format 1, with fiscal and rh inserted after movil.
    ''' </summary>
    Private Function ContenidoFirmadoV2(valores As Dictionary(Of String, String)) As String
        Return "TELTAREL-LICENSE-2" & Chr(10) &
            "empresa=" & valores("empresa") & Chr(10) &
            "equipo=" & valores("equipo") & Chr(10) &
            "version_sistema=" & valores("version_sistema") & Chr(10) &
            "edicion=" & valores("edicion") & Chr(10) &
            "estado=" & valores("estado") & Chr(10) &
            "limite=" & valores("limite") & Chr(10) &
            "movil=" & valores("movil") & Chr(10) &
            "fiscal=" & valores("fiscal") & Chr(10) &
            "rh=" & valores("rh") & Chr(10) &
            "serie=" & valores("serie") & Chr(10) &
            "fecha_inicio=" & valores("fecha_inicio") & Chr(10) &
            "limite_usuarios=" & valores("limite_usuarios") & Chr(10) &
            "duracion_dias=" & valores("duracion_dias")
    End Function

    ''' <summary>
    ''' Format 2 plus modulos after rh; the module text is signed as stored, before any expansion.
    ''' </summary>
    Private Function ContenidoFirmadoV3(valores As Dictionary(Of String, String)) As String
        Return "TELTAREL-LICENSE-3" & Chr(10) &
            "empresa=" & valores("empresa") & Chr(10) &
            "equipo=" & valores("equipo") & Chr(10) &
            "version_sistema=" & valores("version_sistema") & Chr(10) &
            "edicion=" & valores("edicion") & Chr(10) &
            "estado=" & valores("estado") & Chr(10) &
            "limite=" & valores("limite") & Chr(10) &
            "movil=" & valores("movil") & Chr(10) &
            "fiscal=" & valores("fiscal") & Chr(10) &
            "rh=" & valores("rh") & Chr(10) &
            "modulos=" & valores("modulos") & Chr(10) &
            "serie=" & valores("serie") & Chr(10) &
            "fecha_inicio=" & valores("fecha_inicio") & Chr(10) &
            "limite_usuarios=" & valores("limite_usuarios") & Chr(10) &
            "duracion_dias=" & valores("duracion_dias")
    End Function

    ''' <summary>Descifra un campo individual de la licencia (AES-256 CBC + IV)</summary>
    Private Function DescifrarCampo(valor As String) As String
        ' Example: 48 decoded bytes give a 16-byte IV and a 32-byte ciphertext of two AES blocks.
        ' A value shorter than 16 bytes throws on the copy.
        Dim crudo = Convert.FromBase64String(valor)
        Using cifrador = Aes.Create()
            ' Aes.Create defaults to CBC with PKCS7 padding, so a wrong key or altered data
            ' usually fails at TransformFinalBlock.
            cifrador.Key = LicAesKey
            ' El IV se lee de los primeros 16 bytes
            Dim iv = New Byte(15) {}
            Buffer.BlockCopy(crudo, 0, iv, 0, 16)
            cifrador.IV = iv
            ' El resto son los datos cifrados
            Dim datos = New Byte(crudo.Length - 17) {}
            Buffer.BlockCopy(crudo, 16, datos, 0, crudo.Length - 16)
            Using decryptor = cifrador.CreateDecryptor()
                Return System.Text.Encoding.UTF8.GetString(
                    decryptor.TransformFinalBlock(datos, 0, datos.Length))
            End Using
        End Using
    End Function

    Public Function ConvertirBase64(texto As String) As String
        ' Nothing is encoded as empty text, which gives an empty base64 string.
        Return Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(If(texto, "")))
    End Function

    ''' <summary>
    ''' Inverse of ConvertirBase64; it throws on invalid base64.
    ''' </summary>
    Private Function ConvertirTexto(base64 As String) As String
        Return System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(base64))
    End Function
End Module

''' <summary>
''' Holds the validated values that TryLeerContenido builds; Firma keeps the base64 signature
''' exactly as read.
''' </summary>
Public Class LicenciaFirmada
    Public Property Empresa As String
    Public Property Equipo As String
    Public Property VersionSistema As String
    Public Property Edicion As String
    Public Property Estado As String
    Public Property LimiteEmpleados As Integer
    Public Property MovilHabilitado As Boolean
    Public Property FiscalHabilitado As Boolean
    Public Property RhHabilitado As Boolean
    ''' <summary>
    ''' Empty for formats 1 and 2, where module checks are skipped.
    ''' </summary>
    Public Property ModulosCrudo As String = ""
    Public Property FormatoLicencia As Integer = 1
    Public Property Serie As String
    Public Property Firma As String
    Public Property FechaInicio As Date
    Public Property LimiteUsuarios As Integer
    Public Property DuracionDias As Integer

    ''' <summary>Las licencias previas al formato 3 no incluyen listado de
    ''' módulos: se reconocen con todos los módulos disponibles.</summary>
    Public ReadOnly Property TechoAbierto As Boolean
        Get
            ' Formats 1 and 2 are open, so IncluyeModulo returns true for any code.
            Return FormatoLicencia < FormatoConModulos
        End Get
    End Property

    Public ReadOnly Property Modulos As HashSet(Of String)
        Get
            ' Recomputed from ModulosCrudo on every access, so each call builds a new set and
            ' changes to ModulosCrudo take effect immediately.
            Return LicenciaSeguridad.ModulosDeTexto(ModulosCrudo)
        End Get
    End Property

    Public Function IncluyeModulo(codigo As String) As Boolean
        ' For format 3 the lookup is case-insensitive and includes implied sub-modules; an empty
        ' module list then admits nothing.
        Return TechoAbierto OrElse Modulos.Contains(codigo)
    End Function
End Class
