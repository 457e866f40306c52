''' <summary>
''' Trae del servidor si hay aviso sobre el respaldo automático diario y
''' lo muestra.
''' </summary>
Public Module AvisoRespaldoDiario

    ''' <summary>
    ''' Muestra el aviso del servidor si lo hay. Falla con calma: sin
    ''' conexión no se muestra nada.
    ''' </summary>
    Public Sub Mostrar(owner As System.Windows.Forms.IWin32Window)
        Dim aviso As TELTAREL.RespaldoNubePos.AvisoRespaldoDiarioDTO
        ' Any failure while fetching the notice ends the call without showing anything.
        Try
            aviso = ClienteApi.ObtenerAvisoRespaldoDiario()
        Catch
            Return
        End Try
        If aviso Is Nothing OrElse Not aviso.Mostrar Then Return
        ' The icon follows Exito, information on success and error otherwise.
        MessageBox.Show(owner, aviso.Texto, aviso.Titulo, MessageBoxButtons.OK,
                        If(aviso.Exito, MessageBoxIcon.Information, MessageBoxIcon.Error))
        ' The notice is marked as seen only after the box is closed. A failure here is ignored.
        Try
            ClienteApi.MarcarAvisoRespaldoDiarioVisto()
        Catch
        End Try
    End Sub

End Module
