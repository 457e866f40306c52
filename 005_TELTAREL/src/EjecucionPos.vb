Imports Npgsql

''' <summary>
''' Aqui se ejecutan las tareas pendientes de cada modulo, una por una.
''' </summary>
Public Module EjecucionPos
    Public Sub EjecutarCadaPendiente(usuarioId As Integer)

        EnlacesEmpresaBatchPos.EvaluarDocumentosPendientes(usuarioId)
        InvitacionesEmpresaPos.AplicarInvitaciones()

    End Sub

End Module
