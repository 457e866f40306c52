Imports System.Text.Json.Nodes
Imports System.Threading
Imports System.Security.Cryptography
Imports Microsoft.Data.Sqlite

Namespace Offline
Partial Public NotInheritable Class ContingenciaCliente

    ''' <summary>Deja al cliente trabajar sin servidor con las credenciales dadas. Exige que este usuario
    ''' ya haya entrado con servidor en esta terminal en los últimos 30 días: si es así se entra en modo
    ''' offline y se devuelve el contexto con el que opera luego en contingencia; si no, devuelve Nothing
    ''' y el mensaje de por qué. Se prueba la empresa dada y la del último acceso.</summary>
    Public Shared Function LoginLocal(urlServidor As String, empresa As String, usuario As String, password As String, ByRef mensaje As String) As String
        mensaje = Nothing
        Dim fallo As String = Nothing
        Dim empresas As New List(Of String)
        If Not String.IsNullOrEmpty(empresa) Then empresas.Add(empresa)
        Try
            Dim esquema = ConfigCliente.LeerUltimoAcceso().Esquema
            ' A failure reading the last access is ignored, and a company already listed is not
            ' added twice.
            If Not String.IsNullOrEmpty(esquema) AndAlso Not empresas.Contains(esquema) Then empresas.Add(esquema)
        Catch
        End Try
        If empresas.Count = 0 Then empresas.Add("")
        For Each emp In empresas
            Try
                ' solo los esquemas ya guardados en esta máquina
                If Not OfflineStore.Abrir(urlServidor, emp, Nothing) Then Continue For
                ' The lookup uses the lowercased user name, so sign-in ignores case only if rows
                ' were stored lowercased.
                Dim f = OfflineStore.Filas("SELECT verificador, contexto, actualizado FROM usuarios WHERE usuario=@u", ("@u", CObj(usuario.ToLowerInvariant())))
                If f.Count = 0 Then Continue For
                Dim act As Date
                ' An unparseable date does not block sign-in. Only a date parsed as older than 30
                ' days refuses, and it returns at once without trying the remaining companies.
                If Date.TryParse(Convert.ToString(f(0)(2)), _inv, Globalization.DateTimeStyles.RoundtripKind, act) AndAlso (Date.UtcNow - act.ToUniversalTime()).TotalDays > 30 Then
                    mensaje = "Hace mas de 30 dias que este usuario no entra con servidor. Conecta el servidor una vez para volver a habilitarlo."
                    Return Nothing
                End If
                Dim p = Convert.ToString(f(0)(0)).Split(":"c)
                Dim esperado = Convert.FromBase64String(p(2))
                ' The verifier is stored as "iterations:salt:hash", with the salt and hash in
                ' Base64. A malformed value throws, is logged below, and the next company is
                ' tried. The constant-time comparison keeps the check from returning earlier on a
                ' mismatch in the first bytes.
                If Not Net48Compat.FixedTimeEquals(Huella(password, Convert.FromBase64String(p(1)), Integer.Parse(p(0), _inv)), esperado) Then
                    mensaje = "Usuario o contrasena incorrectos."
                    Return Nothing
                End If
                ' entrar en contingencia
                _terminal = ConfigCliente.TerminalId()
                CargarDeDisco()
                If Not ModoOffline.Habilitada Then
                    mensaje = "Esta caja no esta preparada para trabajar sin servidor. Entra una vez con el servidor conectado."
                    Return Nothing
                End If
                ModoOffline.Sonda = AddressOf ClienteApi.OffSonda
                ModoOffline.AlVolver = AddressOf Entregar
                ModoOffline.Iniciar(5000)
                ModoOffline.Forzar(True)
                IniciarReloj()
                ' The queue and its writer thread are created only once, even across repeated
                ' sign-ins. Adding blocks while 500 items are pending.
                If _cola Is Nothing Then
                    _cola = New Collections.Concurrent.BlockingCollection(Of (Metodo As String, Cuerpo As String))(New Collections.Concurrent.ConcurrentQueue(Of (Metodo As String, Cuerpo As String)), 500)
                    Dim th As New Thread(AddressOf EscribirEspejo) With {.IsBackground = True, .Name = "TELTAREL-espejo"}
                    th.Start()
                End If
                Return Convert.ToString(f(0)(1))
            Catch ex As Exception
                ' Any error here skips to the next company; the last one is reported if none lets
                ' the user in.
                Nota("ingreso sin servidor: " & ex.Message)
                fallo = ex.Message
            End Try
        Next
        If mensaje Is Nothing AndAlso fallo IsNot Nothing Then mensaje = "No se puede entrar sin servidor: error al leer los datos locales (" & fallo & ")."
        If mensaje Is Nothing Then mensaje = "No se puede entrar sin servidor: este usuario no ha entrado antes en esta terminal."
        Return Nothing
    End Function

    ''' <summary>Operación rechazada localmente.</summary>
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
