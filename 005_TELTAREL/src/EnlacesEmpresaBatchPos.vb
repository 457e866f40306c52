' Finds paid ('PAG') sales documents from branches other than the installation's own that were not
' generated by a link and have no pending row yet, and passes each one to
' EnlacesEmpresaPos.EvaluarDocumento.
Imports Npgsql

Public Module EnlacesEmpresaBatchPos
    Public Sub EvaluarDocumentosPendientes(usuarioId As Integer)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Excluye los documentos de la sucursal de la instalacion local.
            Dim cmdPendientes As New NpgsqlCommand("SELECT d.id FROM ven_documentos d inner join conf_instalacion i on 1=1 WHERE d.sucursal_id <> coalesce(i.SUCURSAL_ID,-1) and d.estatus = 'PAG' and d.enlace_origen_documento_id is null and not exists (                
                SELECT 1
                FROM sis_enlaces_pendientes p
                WHERE p.documento_origen_id = d.id
            ) ;", cn)
            Dim reader = cmdPendientes.ExecuteReader

            While reader.Read
                ' EvaluarDocumento opens its own connections and logs its own errors, so one
                ' failing document does not stop the loop.
                EnlacesEmpresaPos.EvaluarDocumento(reader.GetInt64(0), usuarioId)
            End While

            reader.Close
        End Using
    End Sub

End Module
