''' <summary>
''' Checks whether a cash session's shift is still current. When the server reports it expired, the
''' code warns the user, opens the closing form modally and returns False so the caller can stop.
''' </summary>
Public Module TurnoCaja

    Public Function Vigente(ByVal duenio As IWin32Window, ByVal sesion As CajaSesionDTO) As Boolean
        ' A null session, a failed lookup or a null result all count as current, so an unreachable
        ' server never blocks work.
        If sesion Is Nothing Then Return True

        Dim vigencia As VigenciaTurnoDTO
        Try
            vigencia = ClienteApi.VigenciaTurno(sesion.Id)
        Catch
            Return True
        End Try
        If vigencia Is Nothing OrElse Not vigencia.Vencido Then Return True

        MessageBox.Show(duenio, vigencia.Mensaje, "Turno de caja vencido", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Using corte As New CajaCierreForm(sesion, False)
            corte.ShowDialog(duenio)
        End Using
        ' False is returned whatever the closing dialog's outcome.
        Return False
    End Function

End Module
