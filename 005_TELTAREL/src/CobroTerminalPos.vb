Imports Npgsql

''' <summary>Cobros hechos con terminal bancaria (ven_cobros_terminal) y su amarre al documento
''' que pagan: un cobro aprobado paga un solo documento.</summary>
Public Module CobroTerminalPos

    ''' <summary>Amarra el cobro aprobado al documento. Falla si el cobro no existe, no esta
    ''' aprobado o ya paga otro documento.</summary>
    Friend Sub AmarrarDocumento(cn As NpgsqlConnection, tx As NpgsqlTransaction, cobroId As Long, documentoId As Long)
        Using cmd As New NpgsqlCommand(
            "UPDATE ven_cobros_terminal SET documento_id=@d, actualizado_en=CURRENT_TIMESTAMP" &
            " WHERE id=@c AND estado='COMPLETADO' AND (documento_id IS NULL OR documento_id=@d)", cn, tx)
            cmd.Parameters.AddWithValue("@c", cobroId)
            cmd.Parameters.AddWithValue("@d", documentoId)
            If cmd.ExecuteNonQuery() = 1 Then Return
        End Using
        Throw New InvalidOperationException("El cobro con terminal #" & cobroId & " no esta aprobado o ya paga otro documento.")
    End Sub

    Public Sub AmarrarDocumento(cobroId As Long, documentoId As Long)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            AmarrarDocumento(cn, Nothing, cobroId, documentoId)
        End Using
    End Sub

End Module
