Imports System.Threading

Namespace Offline
''' <summary>
''' El interruptor del sistema. Decide si el capullo esta funcionando con el
''' servidor o por su cuenta; el motor de contingencia solo hace su trabajo
''' cuando el interruptor esta prendido.
'''
''' Hay dos caminos para prenderlo. Uno sano: un latido que cada tanto
''' pregunta si el servidor responde; si se cae dos veces seguidas lo
''' prende, y cuando vuelve lo baja. El otro duro: cuando una venta no pudo
''' llegar al servidor, ahi mismo lo prende, sin esperar.
'''
''' Volverse al servidor ya tiene su propio cuidado: hay una tarea aparte,
''' del motor, que entrega las acumuladas y libera las recien hechas.
''' </summary>
Public NotInheritable Class ModoOffline
    Private Sub New()
    End Sub

    Private Shared _activo As Boolean
    Private Shared _habilitada As Boolean
    Private Shared _fallas As Integer
    Private Shared _enLatido As Integer
    Private Shared _reloj As Threading.Timer
    Private Shared ReadOnly _cerrojo As New Object()

    Public Shared Event Cambio(activo As Boolean)

    ''' <summary>
    ''' Quien dice si el servidor responde. Lo pone quien use esto (la
    ''' terminal), asi esta clase no ata a ningun modo de hablar con el
    ''' servidor.
    ''' </summary>
    Public Shared Sonda As Func(Of Boolean)

    ''' <summary>
    ''' Que hacer al volver (entregar las acumuladas y liberar las recien
    ''' hechas). Lo pone el motor; va aparte para que el latido no se
    ''' entrelace con la entrega.
    ''' </summary>
    Public Shared AlVolver As Action

    ''' <summary>
    ''' Si el sistema de contingencia esta prendido. Apagado, nada de esto
    ''' actua. Apagarlo manda.
    ''' </summary>
    Public Shared Property Habilitada As Boolean
        Get
            Return Volatile.Read(_habilitada)
        End Get
        Set(value As Boolean)
            Volatile.Write(_habilitada, value)
            ' Disabling while active leaves the mode without running AlVolver.
            If Not value AndAlso Activo Then Apagar(False)
        End Set
    End Property

    ''' <summary>
    ''' Si hoy estamos operando en modo contingencia. La venta, el corte y el
    ''' arranque se lo preguntan para decidir por donde tirar.
    ''' </summary>
    Public Shared ReadOnly Property Activo As Boolean
        Get
            Return Volatile.Read(_activo)
        End Get
    End Property

    ''' <summary>Apagada: sin contingencia; SinConexion: lista para trabajar sin servidor; EnContingencia: trabajando sin el.</summary>
    Public Enum Estado
        Apagada
        SinConexion
        EnContingencia
    End Enum

    Public Shared ReadOnly Property EstadoActual As Estado
        Get
            Return If(Activo, Estado.EnContingencia, If(Habilitada, Estado.SinConexion, Estado.Apagada))
        End Get
    End Property

    Public Shared Sub Iniciar(Optional cadaMs As Integer = 5000)
        ' A second call is ignored, and the first period stays.
        If _reloj IsNot Nothing Then Return
        _reloj = New Threading.Timer(AddressOf Latido, Nothing, cadaMs, cadaMs)
    End Sub

    Public Shared Sub Detener()
        Dim r = _reloj
        _reloj = Nothing
        If r IsNot Nothing Then r.Dispose()
        _fallas = 0
        _caidoDesde = Nothing
        ' Stopping clears the mode without raising Cambio or logging the return.
        Volatile.Write(_activo, False)
    End Sub

    ''' <summary>
    ''' Lo prende al instante, sin esperar al latido: lo llama quien acaba
    ''' de descubrir que el servidor no responde. Dos fallas seguidas como
    ''' si fuera lo de siempre.
    ''' </summary>
    Public Shared Sub EntrarPorFalla()
        SyncLock _cerrojo
            If Not Habilitada OrElse Activo Then Return
            ' Setting the counter to the heartbeat's threshold keeps both paths in the same state. The
            ' next live probe resets it.
            _fallas = 2
            Volatile.Write(_activo, True)
        End SyncLock
        Avisar(True)
    End Sub

    ''' <summary>
    ''' Pone el interruptor a mano. Avisa adentro, como cada cambio.
    ''' </summary>
    Public Shared Sub Forzar(activo As Boolean)
        If Volatile.Read(_activo) = activo Then Return
        Volatile.Write(_activo, activo)
        _fallas = If(activo, 2, 0)
        Avisar(activo)
    End Sub

    Private Shared Sub Latido(estado As Object)
        ' Exchange makes a tick that lands while a slow probe is still running skip instead of
        ' overlapping it. The Finally below always clears the flag.
        If Not Habilitada OrElse Interlocked.Exchange(_enLatido, 1) = 1 Then Exit Sub
        Try
            Dim vivo As Boolean = False
            Try
                ' A probe that is not assigned, or one that throws, counts as a miss.
                vivo = (Sonda IsNot Nothing AndAlso Sonda())
            Catch
                vivo = False
            End Try
            If vivo Then
                _fallas = 0
                If Activo Then Apagar(True)
            Else
                Dim entra As Boolean
                SyncLock _cerrojo
                    _fallas += 1
                    ' Two misses in a row are needed. With the default 5000 ms period, contingency
                    ' starts about 10 s after the server stops answering.
                    entra = _fallas >= 2 AndAlso Not Activo
                    If entra Then Volatile.Write(_activo, True)
                End SyncLock
                If entra Then Avisar(True)
            End If
        Finally
            Volatile.Write(_enLatido, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Cierra el modo y avisa. Si se pide entregar, entrega al final.
    ''' </summary>
    Private Shared Sub Apagar(entregar As Boolean)
        ' The flag is cleared before notifying, so listeners already read Activo as false.
        ' Delivery runs last and its errors are swallowed.
        Volatile.Write(_activo, False)
        _fallas = 0
        Avisar(False)
        If entregar AndAlso AlVolver IsNot Nothing Then
            Try
                AlVolver()
            Catch
            End Try
        End If
    End Sub

    Private Shared Sub Avisar(activo As Boolean)
        ' Each step has its own Try, so a failed log write still raises the event.
        Try
            RegistrarCaida(activo)
        Catch
        End Try
        Try
            RaiseEvent Cambio(activo)
        Catch
        End Try
    End Sub

    Private Shared _caidoDesde As Date?

    ''' <summary>
    ''' Deja la marca en un txt: cuando se cae y cuando vuelve, y cuantos
    ''' segundos estuvo fuera.
    ''' </summary>
    Private Shared Sub RegistrarCaida(activo As Boolean)
        If activo Then
            ' Only the first activation stamps the start, so a repeated entry does not shorten the
            ' outage measured.
            If Not _caidoDesde.HasValue Then
                _caidoDesde = Date.Now
                Escribir("SIN SERVIDOR")
            End If
        ElseIf _caidoDesde.HasValue Then
            Dim desde = _caidoDesde.Value
            _caidoDesde = Nothing
            ' Clamped at zero in case the clock went back. Down at 12:00:00 and back at 12:01:30
            ' gives 90.
            Dim segundos = CInt(Math.Max(0, (Date.Now - desde).TotalSeconds))
            Escribir("VOLVIO tras " & segundos & " s (desde " & desde.ToString("HH:mm:ss") & ")")
            ' Reported on the thread pool so the caller does not wait on the server.
            Threading.ThreadPool.QueueUserWorkItem(Sub(o) ClienteApi.ReportarCaidaConexion(desde, segundos))
        End If
    End Sub

    Private Shared Sub Escribir(texto As String)
        Try
            Dim carpeta = IO.Path.GetDirectoryName(OfflineStore.Ruta)
            IO.File.AppendAllText(IO.Path.Combine(carpeta, "caidas_conexion.txt"),
                Date.Now.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "  " & texto & vbCrLf)
        Catch
        End Try
    End Sub
End Class
End Namespace
