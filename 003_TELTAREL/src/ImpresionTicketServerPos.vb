Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Nodes

Namespace TELTAREL
''' <summary>
''' La impresora de tickets del servidor (y su cajon). El ticket sale en ESC/POS crudo por el
''' sistema de impresion del equipo (CUPS: lp, lpstat, cancel), o directo a la impresora de red (ip:9100) o al
''' dispositivo (/dev/usb/lp0) por ImpresionTicketRedPos. La impresora es la de la caja
''' (cat_cajas.impresora_tickets) o, si la caja no tiene, la que se guardo para el servidor en la
''' seccion "ImpresoraServidor" del archivo de configuracion propia.
''' </summary>
Public Module ImpresionTicketServerPos

    Public Class TrabajoImpresionDTO
        Public Property Impresora As String = ""
        Public Property Id As Integer
        Public Property Documento As String = ""
        Public Property Enviado As DateTime?
        Public Property Estado As String = ""
    End Class

    Public ReadOnly Property RutaConfiguracion As String
        Get
            Return Conexion.RutaConfigPropia
        End Get
    End Property

    Private Function LeerClave(clave As String) As String
        Try
            If Not File.Exists(RutaConfiguracion) Then Return ""
            Dim seccion = TryCast(TryCast(JsonNode.Parse(File.ReadAllText(RutaConfiguracion)), JsonObject)?("ImpresoraServidor"), JsonObject)
            Dim n = seccion?(clave)
            Return If(n IsNot Nothing, n.ToString().Trim(), "")
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>Guarda una clave de la seccion sin tocar el resto del archivo (escritura atomica).</summary>
    Private Sub GuardarClave(clave As String, valor As String)
        Dim raiz As JsonObject = Nothing
        If File.Exists(RutaConfiguracion) Then
            Try
                raiz = TryCast(JsonNode.Parse(File.ReadAllText(RutaConfiguracion)), JsonObject)
            Catch
            End Try
        End If
        If raiz Is Nothing Then raiz = New JsonObject
        Dim seccion = TryCast(raiz("ImpresoraServidor"), JsonObject)
        If seccion Is Nothing Then
            seccion = New JsonObject
            raiz("ImpresoraServidor") = seccion
        End If
        seccion(clave) = If(valor, "").Trim()
        Dim nuevo = RutaConfiguracion & ".nuevo"
        File.WriteAllText(nuevo, raiz.ToJsonString(New JsonSerializerOptions With {.WriteIndented = True}))
        If File.Exists(RutaConfiguracion) Then
            File.Replace(nuevo, RutaConfiguracion, Nothing)
        Else
            File.Move(nuevo, RutaConfiguracion)
        End If
    End Sub

    Public Function ImpresoraGuardada() As String
        Return LeerClave("Tickets")
    End Function

    Public Function ImpresoraHojasGuardada() As String
        Return LeerClave("Hojas")
    End Function

    Public Sub GuardarImpresora(nombre As String)
        GuardarClave("Tickets", nombre)
    End Sub

    Public Sub GuardarImpresoraHojas(nombre As String)
        GuardarClave("Hojas", nombre)
    End Sub

    ''' <summary>La impresora de la caja; sin caja o sin impresora propia, la del servidor.</summary>
    Private Function ImpresoraDe(cajaId As Integer?) As String
        Dim nombre As String = ""
        If cajaId.HasValue AndAlso cajaId.Value > 0 Then nombre = CajaPos.ObtenerImpresoraDeCaja(cajaId.Value).Trim()
        If nombre = "" Then nombre = ImpresoraGuardada()
        Return nombre
    End Function

    ''' <summary>Corre un comando de CUPS; con datos, los manda por la entrada estandar.</summary>
    Friend Function Cups(comando As String, argumentos As IEnumerable(Of String), Optional datos As Byte() = Nothing) As String
        Dim psi As New ProcessStartInfo(comando) With {
            .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True, .UseShellExecute = False}
        For Each a In argumentos
            psi.ArgumentList.Add(a)
        Next
        Dim p As Process
        Try
            p = Process.Start(psi)
        Catch ex As ComponentModel.Win32Exception
            Throw New InvalidOperationException("Este equipo no tiene el sistema de impresion (CUPS): falta el comando " & comando & ".")
        End Try
        Using p
            If datos IsNot Nothing Then p.StandardInput.BaseStream.Write(datos, 0, datos.Length)
            p.StandardInput.Close()
            Dim salida = p.StandardOutput.ReadToEnd()
            Dim errores = p.StandardError.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New InvalidOperationException(If(errores.Trim() <> "", errores.Trim(), comando & " termino con el codigo " & p.ExitCode))
            Return salida
        End Using
    End Function

    Public Function ListarImpresoras() As List(Of String)
        Return Cups("lpstat", {"-e"}).Split({vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.Trim()).Where(Function(l) l <> "").ToList()
    End Function

    Private Sub MandarCrudo(impresora As String, titulo As String, datos As Byte())
        If impresora = "" Then Throw New InvalidOperationException("No hay impresora de tickets configurada en el servidor.")
        Cups("lp", {"-d", impresora, "-t", titulo, "-o", "raw"}, datos)
    End Sub

    ''' <summary>Imprime un ticket en la impresora de la caja (o del servidor).</summary>
    Public Sub Imprimir(texto As String, cajaId As Integer?, codigoBarras As String, qr As String, abrirCajon As Boolean, qrFiscal As Boolean)
        If String.IsNullOrWhiteSpace(texto) Then Throw New InvalidOperationException("El ticket no tiene contenido que imprimir.")
        Dim imp = ImpresoraDe(cajaId)
        If ImpresionTicketRedPos.EsDestinoCrudo(imp) Then ImpresionTicketRedPos.Imprimir(texto, imp, codigoBarras, abrirCajon, qr) : Return
        MandarCrudo(imp, "Ticket TELTAREL", ImpresionTicketRedPos.ArmarEscPos(texto, codigoBarras, abrirCajon, qr))
    End Sub

    ''' <summary>Hay cajon si la caja tiene a que impresora mandar el pulso.</summary>
    Public Function CajonDisponible(cajaId As Integer?) As Boolean
        Try
            Return ImpresoraDe(cajaId) <> ""
        Catch
            Return False
        End Try
    End Function

    Public Sub AbrirCajon(cajaId As Integer)
        Dim imp = ImpresoraDe(cajaId)
        If ImpresionTicketRedPos.EsDestinoCrudo(imp) Then ImpresionTicketRedPos.AbrirCajon(imp) : Return
        MandarCrudo(imp, "Cajon TELTAREL", {&H1B, &H40, &H1B, &H70, 0, 25, 250})
    End Sub

    ''' <summary>Los trabajos que siguen en la cola (lpstat -o): "impresora-id usuario bytes fecha".</summary>
    Public Function ColaDeImpresion() As List(Of TrabajoImpresionDTO)
        Dim lista As New List(Of TrabajoImpresionDTO)
        For Each linea In Cups("lpstat", {"-o"}).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim partes = linea.Split({" "c}, 4, StringSplitOptions.RemoveEmptyEntries)
            If partes.Length = 0 Then Continue For
            Dim guion = partes(0).LastIndexOf("-"c)
            Dim t As New TrabajoImpresionDTO With {.Documento = partes(0), .Estado = "En cola"}
            If guion > 0 Then
                t.Impresora = partes(0).Substring(0, guion)
                Integer.TryParse(partes(0).Substring(guion + 1), t.Id)
            End If
            Dim fecha As Date
            If partes.Length = 4 AndAlso Date.TryParse(partes(3).Trim(), CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, fecha) Then t.Enviado = fecha
            lista.Add(t)
        Next
        Return lista
    End Function

    ''' <summary>Borra lo que no haya salido, de una impresora o de todas; devuelve cuantos trabajos eran.</summary>
    Public Function VaciarColaDeImpresion(impresora As String) As Integer
        Dim trabajos = ColaDeImpresion().Where(Function(t) impresora = "" OrElse String.Equals(t.Impresora, impresora, StringComparison.OrdinalIgnoreCase)).ToList()
        If trabajos.Count > 0 Then Cups("cancel", If(impresora = "", {"-a"}, {"-a", impresora}))
        Return trabajos.Count
    End Function

End Module
End Namespace
