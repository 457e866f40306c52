Option Strict On
Option Explicit On

Imports System.IO.Ports
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' One parsed scale reading; Estable is False when the frame carried a "U" or "M".
''' </summary>
Public Class LecturaBascula
    Public Property Peso As Decimal
    Public Property Estable As Boolean
End Class

''' <summary>
''' Module-level state allows one connection at a time, either TCP or serial, never both, since
''' Conectar disconnects first.
''' </summary>
Public Module BasculaPos

    Public Enum ProtocoloBascula
        Torrey = 0
        Rhino = 1
    End Enum

    Private Puerto As SerialPort
    Private Tcp As TcpClient
    Private Flujo As NetworkStream

    Public Event PesoRecibido(peso As Decimal, estable As Boolean)
    Public Event ErrorConexion(mensaje As String)

    Private ReadOnly bufferEntrada As New List(Of Byte)
    Private ReadOnly bloqueo As New Object
    Private ReadOnly bloqueoLectura As New Object

    ''' <summary>
    ''' TCP takes precedence over serial. TcpClient.Connected reflects the last socket
    ''' operation, so a dropped bridge can still read True until a read or write fails.
    ''' </summary>
    Public ReadOnly Property Conectado As Boolean
        Get
            If Tcp IsNot Nothing Then Return Tcp.Connected
            Return Puerto IsNot Nothing AndAlso Puerto.IsOpen
        End Get
    End Property

    Public Function EsDestinoDeRed(destino As String) As Boolean
        If String.IsNullOrWhiteSpace(destino) Then Return False
        Dim d As String = destino.Trim
        If d.StartsWith("/") Then Return False ' Ruta de archivo 
        If d.StartsWith("COM", StringComparison.OrdinalIgnoreCase) Then Return False ' Puerto serie de Windows 
        Return d.Contains(":") OrElse d.StartsWith("tcp://", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Sub PartirDestino(destino As String, ByRef host As String, ByRef puertoTcp As Integer)
        Dim d As String = destino.Trim
        If d.StartsWith("tcp://", StringComparison.OrdinalIgnoreCase) Then
            d = d.Substring(6)
        End If
        puertoTcp = 8899
        Dim i As Integer = d.LastIndexOf(":"c)
        Dim p As Integer
        If i > 0 AndAlso Integer.TryParse(d.Substring(i + 1), p) AndAlso p > 0 AndAlso p < 65536 Then
            puertoTcp = p
            d = d.Substring(0, i)
        End If
        host = d
    End Sub

    Public Function ListarPuertosDisponibles() As String()
        Dim lista As New List(Of String)

        ' En Windows (y via .NET) trae los COM
        Try
            lista.AddRange(SerialPort.GetPortNames())
        Catch
        End Try

        If Not Net48Compat.IsWindows() Then
            AgregarSiHay(lista, "/dev/serial/by-id", "*")
            AgregarSiHay(lista, "/dev", "ttyUSB*")
            AgregarSiHay(lista, "/dev", "ttyACM*")
            AgregarSiHay(lista, "/dev", "ttyS*")
        End If

        ' The same device can come from GetPortNames and from the /dev scan, so duplicates are
        ' removed by exact text.
        Return lista.Distinct(StringComparer.Ordinal).ToArray()
    End Function

    ''' <summary>
    ''' Any IO or permission error leaves the list as it was instead of failing the whole
    ''' listing.
    ''' </summary>
    Private Sub AgregarSiHay(lista As List(Of String), carpeta As String, patron As String)
        Try
            If Not IO.Directory.Exists(carpeta) Then Exit Sub
            For Each ruta In IO.Directory.GetFileSystemEntries(carpeta, patron)
                If Not lista.Contains(ruta, StringComparer.Ordinal) Then lista.Add(ruta)
            Next
        Catch
        End Try
    End Sub


    Public Sub Conectar(puertoCom As String, baudRate As Integer, protocolo As ProtocoloBascula)
        ' Closes any previous connection and clears leftover serial bytes before opening a new
        ' one.
        Desconectar()

        ' baudRate applies only to the serial branch. A network destination ignores it.
        If EsDestinoDeRed(puertoCom) Then
            Dim hostTcp As String = ""
            Dim puertoTcp As Integer = 0
            PartirDestino(puertoCom, hostTcp, puertoTcp)
            Dim cliente As New TcpClient With {.NoDelay = True}
            Dim tarea = cliente.ConnectAsync(hostTcp, puertoTcp)

            ' ConnectAsync has no timeout of its own, so the wait bounds the attempt at 3
            ' seconds; it does not throw, so a refused connection reaches IsFaulted below.
            If Not CType(tarea, IAsyncResult).AsyncWaitHandle.WaitOne(3000) Then
                Try
                    cliente.Dispose()
                Catch : End Try

                Throw New TimeoutException($"El puente de la bascula en {hostTcp}:{puertoTcp} no contesto en 3 segundos.")
            End If

            If tarea.IsFaulted Then
                Try
                    cliente.Dispose()
                Catch : End Try
                Throw tarea.Exception.GetBaseException()
            End If

            Tcp = cliente
            Flujo = cliente.GetStream()
            Return
        End If

        Puerto = New SerialPort(puertoCom, baudRate, Parity.None, 8, StopBits.One)
        ' El DataReceived por interrupcion solo funciona bien en Windows. En 
        ' Linux usamos lectura directa (mas abajo) y el evento ni se enlaza.
        If Net48Compat.IsWindows() Then
            AddHandler Puerto.DataReceived, AddressOf DatosRecibidos
        End If
        Puerto.Open()
    End Sub


    ''' <summary>
    ''' Each close step has its own Try so one failure does not skip the rest. Nulling the
    ''' fields makes Conectado False and makes repeated calls harmless.
    ''' </summary>
    Public Sub Desconectar()
        If Tcp IsNot Nothing Then
            Try : Flujo?.Close() : Catch : End Try
            Try : Tcp.Close() : Catch : End Try
            Try : Tcp.Dispose() : Catch : End Try
            Flujo = Nothing
            Tcp = Nothing
        End If

        If Puerto IsNot Nothing Then
            Try
                If Net48Compat.IsWindows() Then
                    RemoveHandler Puerto.DataReceived, AddressOf DatosRecibidos
                End If
                If Puerto.IsOpen Then Puerto.Close()
            Catch
            End Try
            Puerto.Dispose()
            Puerto = Nothing
            ' Taken under bloqueo because DatosRecibidos can be appending on another thread.
            SyncLock bloqueo
                bufferEntrada.Clear()
            End SyncLock
        End If
    End Sub


    ''' <summary>
    ''' Sends the single ASCII request "P". Failures are reported through ErrorConexion, not
    ''' thrown, and it returns silently when nothing is connected.
    ''' </summary>
    Public Sub SolicitarPeso()
        Try
            If Tcp IsNot Nothing Then
                If Not Tcp.Connected Then Return
                Dim solicitud() As Byte = Encoding.ASCII.GetBytes("P")
                Flujo.Write(solicitud, 0, solicitud.Length)
                Flujo.Flush()
                Return
            End If

            If Puerto Is Nothing OrElse Not Puerto.IsOpen Then
                Return
            End If
            Puerto.Write("P")
        Catch ex As Exception
            RaiseEvent ErrorConexion(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Returns Nothing when not connected or when no complete frame arrives within timeoutMs.
    ''' </summary>
    Public Function LeerPesoSincrono(Optional timeoutMs As Integer = 2000) As LecturaBascula
        If Not Conectado Then Return Nothing

        ' Solo una lectura a la vez 
        SyncLock bloqueoLectura
            Return LeerPesoUnaVez(timeoutMs)
        End SyncLock
    End Function


    Private Function LeerPesoUnaVez(timeoutMs As Integer) As LecturaBascula
        ' Segun el sistema operativo, la lectura del puerto es
        ' diferente: en Windows se usa el evento DataReceived del puerto;
        ' en Linux se lee directamente del puerto serie.

        If Tcp IsNot Nothing Then Return LeerDirectoRed(timeoutMs)
        If Not Net48Compat.IsWindows() Then Return LeerDirecto(timeoutMs)

        ' El vaciado del buffer y el solicitar el peso. Si vaciaran 
        ' un buffer que Leer esta llenando en otro hilo, la lectura perderia bytes 
        ' o se quedaria sin tramas en 250 milisegundos.
        SyncLock bloqueo
            bufferEntrada.Clear()
        End SyncLock
        Try : Puerto.DiscardInBuffer() : Catch : End Try

        ' The Windows path relies on DatosRecibidos raising PesoRecibido. An ErrorConexion
        ' also releases the wait, leaving resultado as Nothing.
        Dim hecho As New Threading.ManualResetEventSlim(False)
        Dim resultado As LecturaBascula = Nothing
        Dim alRecibir As PesoRecibidoEventHandler =
                Sub(pRecibido, eEstable)
                    resultado = New LecturaBascula With {.Peso = pRecibido, .Estable = eEstable}
                    hecho.Set()
                End Sub

        Dim alError As ErrorConexionEventHandler =
                Sub()
                    hecho.Set()
                End Sub

        ' Se suscribe ANTES de pedir el peso y siempre se desuscribe

        AddHandler PesoRecibido, alRecibir
        AddHandler ErrorConexion, alError
        Try
            SolicitarPeso()
            ' The Wait result is ignored, so a timeout shows up only as a Nothing result.
            hecho.Wait(timeoutMs)
        Finally
            RemoveHandler PesoRecibido, alRecibir
            RemoveHandler ErrorConexion, alError
        End Try

        Return resultado
    End Function


    'Lectura manual para linux

    Private Function LeerDirecto(timeoutMs As Integer) As LecturaBascula
        Dim bufferLocal As New List(Of Byte)
        Try
            Try : Puerto.DiscardInBuffer() : Catch : End Try
            ' A short per-read timeout lets the loop recheck the overall deadline. The total
            ' wait can overshoot timeoutMs by up to about 250 ms.
            Puerto.ReadTimeout = 250
            SolicitarPeso()

            Dim limite As DateTime = DateTime.UtcNow.AddMilliseconds(timeoutMs)
            Dim lectura(511) As Byte

            While DateTime.UtcNow < limite
                Dim leidos As Integer = 0
                Try
                    leidos = Puerto.Read(lectura, 0, lectura.Length)
                Catch Timeout As TimeoutException
                    ' El tiempo de espera de la lectura es muy corto, 
                    ' 250 milisegundos asi que se reintenta la lectura hasta que se agote el tiempo total
                End Try

                If leidos > 0 Then
                    For i As Integer = 0 To leidos - 1
                        bufferLocal.Add(lectura(i))
                    Next

                    ' ExtraerTramas trims bufferLocal, so a partial frame stays and is
                    ' completed by later reads.
                    Dim tramas As List(Of LecturaBascula) = ExtraerTramas(bufferLocal)
                    If tramas.Count > 0 Then
                        ' Nos quedamos con el peso mas reciente de las lecturas
                        Dim pesoMasReciente As LecturaBascula = tramas(tramas.Count - 1)
                        ' Raised here too so PesoRecibido subscribers also see readings taken
                        ' without the DataReceived handler.
                        RaiseEvent PesoRecibido(pesoMasReciente.Peso, pesoMasReciente.Estable)
                        Return pesoMasReciente
                    End If
                End If
            End While
        Catch ex As Exception
            RaiseEvent ErrorConexion(ex.Message)
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Drains stale bytes the bridge already sent, so the reply to the next request is not
    ''' mixed with old frames. It stops after 60 ms without data or 400 ms in total. It leaves
    ''' ReadTimeout at 20, so callers must set their own.
    ''' </summary>
    Private Sub VaciarHastaElSilencio()
        Dim lectura(511) As Byte
        Flujo.ReadTimeout = 20
        Dim limite As DateTime = DateTime.UtcNow.AddMilliseconds(400)
        Dim ultimoDato As DateTime = DateTime.UtcNow
        While DateTime.UtcNow < limite
            Dim leidos As Integer = 0
            Try
                leidos = Flujo.Read(lectura, 0, lectura.Length)
            Catch
                leidos = 0
            End Try
            If leidos > 0 Then
                ultimoDato = DateTime.UtcNow
            ElseIf (DateTime.UtcNow - ultimoDato).TotalMilliseconds >= 60 Then
                Exit While
            End If
        End While
    End Sub

    Private Function LeerDirectoRed(timeoutMs As Integer) As LecturaBascula
        Dim bufferLocal As New List(Of Byte)
        Try
            VaciarHastaElSilencio()
            Flujo.ReadTimeout = 250
            SolicitarPeso()

            Dim limite As DateTime = DateTime.UtcNow.AddMilliseconds(timeoutMs)
            Dim lectura(511) As Byte

            While DateTime.UtcNow < limite
                Dim leidos As Integer = 0
                Try
                    leidos = Flujo.Read(lectura, 0, lectura.Length)
                Catch ioTimeout As IO.IOException
                    ' Tiempo de espera de esta lectura corto: se sigue reintentando
                End Try

                ' Zero bytes with the socket no longer connected means the bridge closed the
                ' connection. Waiting longer would only burn the timeout.
                If leidos = 0 AndAlso Not Tcp.Connected Then
                    RaiseEvent ErrorConexion("El puente de la bascula cerro la conexion.")
                    Return Nothing
                End If

                If leidos > 0 Then
                    For i As Integer = 0 To leidos - 1
                        bufferLocal.Add(lectura(i))
                    Next
                    Dim tramas As List(Of LecturaBascula) = ExtraerTramas(bufferLocal)
                    If tramas.Count > 0 Then
                        Dim pesoMasReciente As LecturaBascula = tramas(tramas.Count - 1)
                        RaiseEvent PesoRecibido(pesoMasReciente.Peso, pesoMasReciente.Estable)
                        Return pesoMasReciente
                    End If
                End If
            End While
        Catch ex As Exception
            RaiseEvent ErrorConexion(ex.Message)
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Runs on a serial-port worker thread. Events are raised after leaving bloqueo, so
    ''' subscribers never run while the lock is held.
    ''' </summary>
    Private Sub DatosRecibidos(sender As Object, e As SerialDataReceivedEventArgs)
        Try
            ' Solo lee lo que ya llego al buffer, asi no se bloquea 
            ' el hilo en un Read
            Dim cantidad As Integer = Puerto.BytesToRead
            If cantidad = 0 Then Exit Sub
            Dim lectura(cantidad - 1) As Byte
            Puerto.Read(lectura, 0, cantidad)

            Dim tramas As List(Of LecturaBascula)
            SyncLock bloqueo
                bufferEntrada.AddRange(lectura)
                tramas = ExtraerTramas(bufferEntrada)
            End SyncLock

            For Each trama In tramas
                RaiseEvent PesoRecibido(trama.Peso, trama.Estable)
            Next

        Catch ex As Exception
            RaiseEvent ErrorConexion(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Mutates buffer, removing everything up to the end of the last matched frame.
    ''' Unterminated trailing text is kept for the next call. For example, "ST,+012.50kg\r\n+0"
    ''' yields one frame and keeps "+0".
    ''' </summary>
    Private Function ExtraerTramas(buffer As List(Of Byte)) As List(Of LecturaBascula)
        Dim resultado As New List(Of LecturaBascula)

        ' Se saca el contenido del buffer como ASCII para poder usar expresion regular / regex
        Dim texto As String = Encoding.ASCII.GetString(buffer.ToArray())

        ' El patron soporta dos tipos de trama:
        'El que termina en retorno de carro (CR/LF) muy común
        'El encapsulado entre STX/ETX (tambien muy comun en basculas)
        Dim patron As New Regex("[\x02]([^\x02\x03]*)[\x03]|([^\r\n]*)[\r\n]+")

        Dim posicionUltimoCierre As Integer = 0

        For Each coincidencia As Match In patron.Matches(texto)
            ' Capturamos el contenido y lo interpretamos
            Dim contenido As String = If(coincidencia.Groups(1).Success, coincidencia.Groups(1).Value, coincidencia.Groups(2).Value)
            Dim lectura = InterpretarContenido(contenido)
            If lectura IsNot Nothing Then resultado.Add(lectura)
            ' A matched frame whose content does not parse is still consumed and dropped.
            posicionUltimoCierre = coincidencia.Index + coincidencia.Length
        Next

        ' Los bytes ya procesados se eliminan y se guardan los bytes restantes
        If posicionUltimoCierre > 0 Then
            Dim restantes() As Byte = Encoding.ASCII.GetBytes(texto.Substring(posicionUltimoCierre))
            buffer.Clear()
            buffer.AddRange(restantes)
        ElseIf buffer.Count > 4096 Then
            ' No se tiene tramas completas y el buffer creció sin control se libera espacio
            buffer.Clear()
        End If

        Return resultado
    End Function

    ''' <summary>
    ''' Only the first number in the text counts, sign included. For example, "ST,GS,+012.50kg"
    ''' gives 12.50. A value too large for Decimal returns Nothing.
    ''' </summary>
    Private Function InterpretarContenido(contenido As String) As LecturaBascula
        If String.IsNullOrWhiteSpace(contenido) Then Return Nothing

        Dim mAuto As Match = Regex.Match(contenido, "[+-]?\d+(\.\d+)?")
        If Not mAuto.Success Then Return Nothing

        Dim peso As Decimal
        If Not Decimal.TryParse(mAuto.Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, peso) Then
            Return Nothing
        End If

        ' Se verifica el estado de estabilidad del peso, el cual es preciso para obtener una buena lectura de la 
        ' bascula
        Dim estable As Boolean = Not contenido.Contains("U") AndAlso Not contenido.Contains("M")

        Return New LecturaBascula With {.Peso = peso, .Estable = estable}
    End Function

End Module
