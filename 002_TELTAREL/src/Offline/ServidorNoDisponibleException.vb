' Defines an exception for an unreachable server and tests whether an exception, or any exception
' nested inside it, is this type, an HTTP or socket failure, or a cancelled task.
Imports System.Net.Http
Imports System.Net.Sockets

Namespace Offline
Public Class ServidorNoDisponibleException
    Inherits InvalidOperationException

    Public Sub New(ByVal mensaje As String)
        MyBase.New(mensaje)
    End Sub

    Public Shared Function Es(ByVal ex As Exception) As Boolean
        Dim actual = ex
        ' Follows InnerException links until Nothing, so a wrapped network error still counts;
        ' passing Nothing returns False.
        While actual IsNot Nothing
            If TypeOf actual Is ServidorNoDisponibleException _
                OrElse TypeOf actual Is HttpRequestException _
                OrElse TypeOf actual Is SocketException _
                OrElse TypeOf actual Is TaskCanceledException Then
                Return True
            End If
            actual = actual.InnerException
        End While
        Return False
    End Function
End Class
End Namespace
