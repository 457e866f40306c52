' Fetches the transfers awaiting receipt on a background thread and shows a notice only when at
' least one transfer Id is new; the busy flag, reset in Finally even on early returns, stops
' overlapping runs.
Imports System.Drawing.Printing
Imports System.Threading.Tasks
Imports Microsoft.VisualBasic.Devices
Imports System.Windows.Forms

Partial Public Class PrincipalForm
    Inherits Form


    Private Async Sub AvisarDineroPorRecibir()
        If avisandoDineroPorRecibir Then
            Return
        End If
        avisandoDineroPorRecibir = True

        Try
            Dim enviosPorRecibir As List(Of EnvioDineroDTO)

            Try
                enviosPorRecibir = Await Task.Run(Function() ClienteApi.ObtenerEnviosPorRecibir())
            Catch
                Return
            End Try

            ' If every pending Id was already announced, a repeated poll stays silent; a single
            ' new Id causes the whole list to be shown again.
            If Me.IsDisposed OrElse enviosPorRecibir.Count = 0 OrElse enviosPorRecibir.All(Function(e) enviosAvisados.Contains(e.Id)) Then
                Return
            End If

            For Each envio In enviosPorRecibir
                enviosAvisados.Add(envio.Id)
            Next

            MostrarAvisoDineroPorRecibir(enviosPorRecibir)
        Finally
            avisandoDineroPorRecibir = False
        End Try
    End Sub


End Class
