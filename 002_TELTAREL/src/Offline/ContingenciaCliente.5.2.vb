Imports System.Collections.Concurrent
Imports System.Security.Cryptography

Namespace Offline
    Partial Public NotInheritable Class ContingenciaCliente

        ''' <summary>
        ''' Ingreso sin servidor: verifica el usuario contra lo guardado local
        ''' y deja el punto de venta listo para vender. Prueba la empresa
        ''' recien elegida y la ultima donde se conecto la caja.
        ''' </summary>
        Public Shared Function LoginLocal(
                urlServidor As String, empresa As String, usuario As String,
                password As String, ByRef mensaje As String) As String
            mensaje = Nothing
            Dim fallo As String = Nothing
            Dim candidatas As New List(Of String)
            If Not String.IsNullOrEmpty(empresa) Then candidatas.Add(empresa)
            ' If reading the last access fails, the chosen company stays the only candidate.
            Try
                Dim alta = ConfigCliente.LeerUltimoAcceso()
                Dim ultima = alta.Esquema
                ' This skips adding the last-used schema when it is already the chosen company, so
                ' it is not tried twice.
                If Not String.IsNullOrEmpty(ultima) AndAlso Not candidatas.Contains(ultima) Then candidatas.Add(ultima)
            Catch
            End Try
            ' This keeps the loop to one attempt even when no schema is known.
            If candidatas.Count = 0 Then candidatas.Add("")
            For Each esquema In candidatas
                Try
                    If Not OfflineStore.Abrir(urlServidor, esquema, Nothing) Then Continue For
                    Dim rows = OfflineStore.Filas(
                        "SELECT verificador, contexto, actualizado FROM usuarios WHERE usuario=@u",
                        ("@u", CObj(usuario.ToLowerInvariant())))
                    If rows.Count = 0 Then Continue For
                    ' La verificacion local caduca: despues de 30 dias sin
                    ' entrar con servidor el usuario debe volver a conectar
                    ' el servidor.
                    Dim ultimo As DateTime
                    ' The refusal needs TotalDays above 30, so 30.5 days is refused and exactly
                    ' 30.0 still passes. An expired user stops the whole login, not just this
                    ' schema.
                    If DateTime.TryParse(
                            System.Convert.ToString(rows(0)(2)), _inv,
                            Globalization.DateTimeStyles.RoundtripKind, ultimo) AndAlso
                            (DateTime.UtcNow - ultimo.ToUniversalTime()).TotalDays > 30 Then
                        mensaje = "Hace mas de 30 dias que este usuario no entra con servidor. Conecta el servidor una vez para volver a habilitarlo."
                        Return Nothing
                    End If
                    ' The stored verifier is "iterations:salt:hash", with salt and hash in Base64.
                    ' A malformed value throws, is logged, and the next schema is tried.
                    Dim partes = System.Convert.ToString(rows(0)(0)).Split(":"c)
                    Dim esperado = System.Convert.FromBase64String(partes(2))
                    Dim calculado = Huella(password,
                        System.Convert.FromBase64String(partes(1)), Integer.Parse(partes(0), _inv))
                    ' The comparison takes the same time wherever the bytes differ. A wrong
                    ' password returns at once without trying the other schemas.
                    If Not Net48Compat.FixedTimeEquals(calculado, esperado) Then
                        mensaje = "Usuario o contrasena incorrectos."
                        Return Nothing
                    End If
                    _terminal = ConfigCliente.TerminalId()
                    CargarDeDisco()
                    ' Solo si ya trabajaba sin servidor en esta terminal:
                    ' si no, no hay cola, ni llave, ni catalogo local que usar.
                    If Not ModoOffline.Habilitada Then
                        mensaje = "Esta caja no esta preparada para trabajar sin servidor. Entra una vez con el servidor conectado."
                        Return Nothing
                    End If
                    ModoOffline.Sonda = AddressOf ClienteApi.OffSonda
                    ModoOffline.AlVolver = AddressOf Entregar
                    ModoOffline.Iniciar(5000)
                    ModoOffline.Forzar(True)
                    IniciarReloj()
                    ' The queue and its writer thread are created once per process and reused by
                    ' later logins. Add blocks while 500 items are pending.
                    If _cola Is Nothing Then
                        _cola = New BlockingCollection(Of (Canal As String, Datos As String))(
                            New ConcurrentQueue(Of (String, String)), 500)
                        Dim t As New Threading.Thread(AddressOf EscribirEspejo) With {
                            .IsBackground = True, .Name = "TELTAREL-espejo"}
                        t.Start()
                    End If
                    Return System.Convert.ToString(rows(0)(1))
                Catch ex As Exception
                    Nota("ingreso sin servidor: " & ex.Message)
                    fallo = ex.Message
                End Try
            Next
            ' The mensaje is still Nothing only when no schema had this user or every attempt
            ' threw; a thrown error is reported instead of the never-logged-in text.
            If mensaje Is Nothing AndAlso fallo IsNot Nothing Then mensaje = "No se puede entrar sin servidor: error al leer los datos locales (" & fallo & ")."
            If mensaje Is Nothing Then mensaje = "No se puede entrar sin servidor: este usuario no ha entrado antes en esta terminal."
            Return Nothing
        End Function

        Public Class RechazadaLocal
            Public Property Seq As Long
            Public Property Tipo As String = ""
            Public Property Folio As String = ""
            Public Property Total As Decimal?
            Public Property Creado As String = ""
            Public Property Motivo As String = ""
        End Class

    End Class
End Namespace
