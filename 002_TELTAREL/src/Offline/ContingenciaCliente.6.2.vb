' Keeps a shared flag for whether the client is working offline. Once Iniciar starts the timer,
' Latido runs Sonda on each tick: two failed probes in a row turn offline mode on, and one good
' probe turns it off and runs AlVolver. EntrarPorFalla and Forzar change the state directly, and
' turning Habilitada off leaves offline mode without running AlVolver. Every change raises Cambio.
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Data.Sqlite

Namespace Offline
Partial Public NotInheritable Class ContingenciaCliente

End Class

#Region "Estado del modo offline"

Public NotInheritable Class ModoOffline

    Private Shared _activo As Boolean
    Private Shared _habilitada As Boolean
    Private Shared _fallas As Integer
    Private Shared _enLatido As Integer
    Private Shared _reloj As Threading.Timer

    Public Shared Sonda As Func(Of Boolean)

    Public Shared AlVolver As Action

    Public Shared Event Cambio(activo As Boolean)

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Activo As Boolean
        Get
            Return Threading.Volatile.Read(_activo)
        End Get
    End Property

    Public Shared Property Habilitada As Boolean
        Get
            Return Threading.Volatile.Read(_habilitada)
        End Get
        Set(value As Boolean)
            Threading.Volatile.Write(_habilitada, value)
            If Not value AndAlso Activo Then Apagar(entregar:=False)
        End Set
    End Property

    Public Shared Sub Iniciar(Optional cadaMs As Integer = 5000)
        ' Only the first call creates the timer, so a later call with another cadaMs keeps the
        ' first interval.
        If _reloj Is Nothing Then _reloj = New Threading.Timer(AddressOf Latido, Nothing, cadaMs, cadaMs)
    End Sub

    Public Shared Sub Detener()
        Dim reloj = _reloj
        _reloj = Nothing
        reloj?.Dispose()
        _fallas = 0
        Threading.Volatile.Write(_activo, False)
    End Sub

    Public Shared Sub EntrarPorFalla()
        If Habilitada AndAlso Not Activo Then
            ' Sets the count to the threshold Latido uses, as if two probes had already failed.
            _fallas = 2
            Threading.Volatile.Write(_activo, True)
            Avisar(True)
        End If
    End Sub

    Public Shared Sub Forzar(activo As Boolean)
        If Threading.Volatile.Read(_activo) <> activo Then
            Threading.Volatile.Write(_activo, activo)
            _fallas = If(activo, 2, 0)
            Avisar(activo)
        End If
    End Sub

    Private Shared Sub Latido(estado As Object)
        If Not Habilitada Then Exit Sub
        ' Exchange returns the previous flag, so a tick that fires while another probe is still
        ' running exits at once.
        If Threading.Interlocked.Exchange(_enLatido, 1) = 1 Then Exit Sub
        Try
            Dim ok = False
            ' A missing Sonda, or one that throws, counts as a failed probe.
            Try : ok = Sonda IsNot Nothing AndAlso Sonda() : Catch : ok = False : End Try
            If ok Then
                _fallas = 0
                If Activo Then Apagar(entregar:=True)
            Else
                _fallas += 1
                ' For example, the first failed probe raises the count to 1 and nothing changes;
                ' the second raises it to 2 and turns offline mode on.
                If _fallas >= 2 AndAlso Not Activo Then
                    Threading.Volatile.Write(_activo, True)
                    Avisar(True)
                End If
            End If
        Finally
            Threading.Volatile.Write(_enLatido, 0)
        End Try
    End Sub

    Private Shared Sub Apagar(entregar As Boolean)
        Threading.Volatile.Write(_activo, False)
        _fallas = 0
        Avisar(False)
        If entregar AndAlso AlVolver IsNot Nothing Then
            ' An exception from AlVolver is swallowed, so it cannot escape the timer thread.
            Try : AlVolver() : Catch : End Try
        End If
    End Sub

    Private Shared Sub Avisar(activo As Boolean)
        Try : RaiseEvent Cambio(activo) : Catch : End Try
    End Sub

End Class

#End Region

End Namespace
