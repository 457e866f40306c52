Imports Npgsql

''' <summary>Vista del canal de sincronizacion con la hermana: los pendientes
''' con ERROR destinados a una hermana se pueden reenviar (con el canal
''' prendido) o descartar, sin que bloquee el trabajo de hoy.
'''
''' ALCANCE - SOLO LA HERMANA: lo unico que toca es la salida "esquema_destino"
''' de una empresa enlazada (sis_enlaces_empresa) con sitio remoto configurado.
'''
'''   - Reenviar: vuelve a correr la subida de lo atorado desde una fecha.
'''   - Descartar: saca de circulacion lo atorado antes de una fecha. El motivo
'''     queda escrito en cada pendiente y en la bitacora.</summary>
Public Module CanalHermanaPos

    Public Const PermisoCanal = "sisHermanas"

    Public Class CanalHermanaEstadoDTO
        Public Property Prendido As Boolean
        Public Property Atorados As Integer
        Public Property MasViejo As DateTime?
        Public Property MasNuevo As DateTime?
        Public Property Atorado As New List(Of CanalHermanaAtoradoDTO)
        ''' <summary>Fecha desde la que se sube a la hermana.</summary>
        Public Property SubidaDesde As DateTime?
    End Class

    Public Class CanalHermanaAtoradoDTO
        Public Property PendienteId As Long
        Public Property Fecha As DateTime
        Public Property Folio As String = ""
        Public Property Total As Decimal
        Public Property Esquema As String = ""
        Public Property Mensaje As String = ""
    End Class

    Public Class CanalHermanaFechaDTO
        Public Property Fecha As DateTime
        Public Property Motivo As String = ""
    End Class

    Public Class CanalHermanaResultadoDTO
        Public Property Procesados As Integer
        Public Property Enviados As Integer
        Public Property ConError As Integer
        Public Property Mensaje As String = ""
    End Class

    ''' <summary>Lo que muestra el panel: si el canal va prendido, cuantos pendientes
    ''' quedaron atorados y desde cuando, y el listado de cada uno.</summary>
    Public Function Estado() As CanalHermanaEstadoDTO
        Dim e As New CanalHermanaEstadoDTO
        e.Prendido = AjustesServidorPos.LeerCanalHermanaRemota()
        e.SubidaDesde = HermanasSubidaPos.LeerDesde()
        e.Atorado = Atorados(Nothing, Nothing)
        e.Atorados = e.Atorado.Count
        ' Min and Max throw on an empty list, so the oldest and newest dates stay null when
        ' nothing is stuck.
        If e.Atorados > 0 Then e.MasViejo = e.Atorado.Min(Function(a) a.Fecha) : e.MasNuevo = e.Atorado.Max(Function(a) a.Fecha)
        Return e
    End Function

    Public Function Prender(valor As Boolean, usuarioNombre As String) As CanalHermanaEstadoDTO
        ' The setting is stored as "1" or "0". Estado() is then read again, so the panel shows
        ' what was saved.
        AjustesServidorPos.Guardar("canal_hermana_remota", If(valor, "1", "0"), usuarioNombre)
        Bitacora.RegistrarBitacora("CANAL_HERMANA", "sis_ajustes_servidor", 0, If(valor, "Prendido", "Apagado") & " por " & usuarioNombre)
        Return Estado()
    End Function

    ''' <summary>Pendientes con ERROR destinados a una hermana (esquema_destino)
    ''' que tenga sitio remoto configurado. Excluye todo lo que no sea hermana.</summary>
    Public Function Atorados(desde As DateTime?, antesDe As DateTime?) As List(Of CanalHermanaAtoradoDTO)
        Dim res As New List(Of CanalHermanaAtoradoDTO)
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            ' Case-insensitive keys merge schema names that differ only in case. Each value starts
            ' False until its remote site is checked.
            Dim remotos As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
            Using cmd As New NpgsqlCommand("SELECT DISTINCT COALESCE(esquema_destino,'') FROM sis_enlaces_empresa WHERE COALESCE(esquema_destino,'') <> ''", cn)
                Using r = cmd.ExecuteReader
                    While r.Read
                        remotos(r.GetString(0)) = False
                    End While
                End Using
            End Using
            ' The keys are copied first because the loop writes values back into the same
            ' dictionary.
            For Each esq In remotos.Keys.ToList
                remotos(esq) = EnlacesEmpresaPos.SitioRemotoDe(cn, Nothing, esq).HasValue
            Next
            Dim esquemas As String() = remotos.Where(Function(kv) kv.Value).Select(Function(kv) kv.Key).ToArray
            ' With no schema that has a remote site, the pending table is never queried and the
            ' result is empty.
            If esquemas.Length = 0 Then Return res
            ' The left join keeps jobs whose source document is gone; these show an empty folio
            ' and a total of 0.
            Dim sql = "SELECT p.id, p.created_at, COALESCE(d.serie,'') || COALESCE(d.folio::text,''), COALESCE(d.total,0), e.esquema_destino, COALESCE(p.mensaje,'')
  FROM sis_enlaces_pendientes p
  JOIN sis_enlaces_empresa e ON e.id = p.enlace_id
  LEFT JOIN ven_documentos d ON d.id = p.documento_origen_id
 WHERE p.estado = 'ERROR' AND e.esquema_destino = ANY(@esq)"
            ' Both bounds are cut to the day. The start is inclusive from midnight, and the end is
            ' exclusive at that day's midnight. Jobs created on the "before" date itself are
            ' therefore never discarded.
            If desde.HasValue Then sql &= " AND p.created_at >= @desde"
            If antesDe.HasValue Then sql &= " AND p.created_at < @antes"
            ' Newest first is for the panel; ReenviarDesde sorts oldest first again.
            sql &= " ORDER BY p.created_at DESC"
            Using cmd As New NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@esq", esquemas)
                If desde.HasValue Then cmd.Parameters.AddWithValue("@desde", desde.Value.Date)
                If antesDe.HasValue Then cmd.Parameters.AddWithValue("@antes", antesDe.Value.Date)
                Using r = cmd.ExecuteReader
                    While r.Read
                        res.Add(New CanalHermanaAtoradoDTO With {
                            .PendienteId = r.GetInt64(0), .Fecha = r.GetDateTime(1), .Folio = r.GetString(2),
                            .Total = r.GetDecimal(3), .Esquema = r.GetString(4), .Mensaje = r.GetString(5)})
                    End While
                End Using
            End Using
        End Using
        Return res
    End Function

    ''' <summary>Reenvia lo atorado desde una fecha en adelante, del mas viejo al
    ''' mas nuevo (siempre que el canal este prendido).</summary>
    Public Function ReenviarDesde(fecha As DateTime, usuarioId As Integer) As CanalHermanaResultadoDTO
        ' Resending while the channel is off would only put the jobs back in ERROR, so it is
        ' refused.
        If Not AjustesServidorPos.LeerCanalHermanaRemota() Then Throw New InvalidOperationException("Primero prende el canal: apagado, lo reenviado volveria a quedar en ERROR.")
        Dim res As New CanalHermanaResultadoDTO
        For Each a In Atorados(fecha, Nothing).OrderBy(Function(x) x.Fecha)
            res.Procesados += 1
            Dim r = EnlacesEmpresaPos.GenerarDestino(a.PendienteId, usuarioId)
            ' A null result counts as an error.
            If r IsNot Nothing AndAlso r.Exito Then res.Enviados += 1 Else res.ConError += 1
        Next
        Bitacora.RegistrarBitacora("CANAL_HERMANA_REENVIAR", "sis_enlaces_pendientes", 0, "Desde " & fecha.ToString("yyyy-MM-dd") & ": " & res.Procesados & " procesados, " & res.Enviados & " enviados, " & res.ConError & " con error")
        res.Mensaje = If(res.Procesados = 0, "No habia nada atorado desde esa fecha.",
                         res.Enviados & " de " & res.Procesados & " enviados a la hermana" &
                         If(res.ConError > 0, "; " & res.ConError & " siguen en ERROR (su motivo esta en el pendiente).", "."))
        Return res
    End Function

    ''' <summary>Descarta lo atorado antes de una fecha: pasa a DESCARTADO y ya no
    ''' llega a la hermana. El motivo queda en cada pendiente y en la bitacora.</summary>
    Public Function DescartarAntesDe(fecha As DateTime, motivo As String, usuarioId As Integer) As CanalHermanaResultadoDTO
        Dim m = If(motivo, "").Trim
        ' The reason is trimmed, and null counts as empty; it must keep at least 5 characters.
        If m.Length < 5 Then Throw New ArgumentException("Escribe el motivo (al menos 5 letras): queda en cada pendiente y en la bitacora.")
        ' Candidates come from Atorados, so only ERROR jobs for sisters with a remote site can be
        ' discarded.
        Dim ids As Long() = Atorados(Nothing, fecha).Select(Function(a) a.PendienteId).ToArray
        Dim res As New CanalHermanaResultadoDTO With {.Procesados = ids.Length}
        If ids.Length > 0 Then
            Using cn = Conexion.ObtenerConexion
                cn.Open()
                ' The estado = 'ERROR' guard skips jobs that changed after they were listed.
                ' Enviados holds the rows actually discarded and can be lower than Procesados.
                Using cmd As New NpgsqlCommand("UPDATE sis_enlaces_pendientes SET estado='DESCARTADO', usuario_procesa_id=@u, procesado_en=CURRENT_TIMESTAMP,
       mensaje = 'Descartado: ' || @m || ' (antes: ' || COALESCE(mensaje,'') || ')'
 WHERE id = ANY(@ids) AND estado = 'ERROR'", cn)
                    cmd.Parameters.AddWithValue("@u", usuarioId)
                    cmd.Parameters.AddWithValue("@m", m)
                    cmd.Parameters.AddWithValue("@ids", ids)
                    res.Enviados = cmd.ExecuteNonQuery()
                End Using
            End Using
        End If
        ' The log entry is written even when nothing was discarded.
        Bitacora.RegistrarBitacora("CANAL_HERMANA_DESCARTAR", "sis_enlaces_pendientes", 0, "Antes de " & fecha.ToString("yyyy-MM-dd") & ": " & res.Enviados & " descartados. Motivo: " & m)
        res.Mensaje = If(res.Enviados = 0, "No habia nada atorado antes de esa fecha.", res.Enviados & " pendiente(s) descartado(s); no llegaran a la hermana.")
        Return res
    End Function

End Module
