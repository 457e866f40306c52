Imports System.Text.Json
Imports Npgsql
Imports Serilog

''' <summary>
''' Los mensajes que se programan solos (cumpleanos, cobranza, vencimientos, bajo
''' minimo): el barrido que se ejecuta cada día a la hora de cada evento y los va
''' encolando según su configuración.
'''
''' NO repite lo que ya se envió: por cada barrido revisa, por empresa y persona,
''' "si ya hay un mensaje de este evento en los últimos N días" (la cadencia del
''' offset) directamente sobre wha_cola. Cada bloque va aislado: si uno falla se
''' registra y siguen los demás.
''' </summary>
Public Module WhatsAppProgramadosPos

    ''' <summary>Tope de avisos de cobranza por documento (la cadencia ya espacia).</summary>
    Private Const MaxRecordatoriosPorDocumento As Integer = 3

    Public Class ResultadoProgramacionDTO
        Public Property PorVencer As Integer
        Public Property Vencidos As Integer
        Public Property Cumpleanos As Integer
        Public Property DocumentosPorVencer As Integer
        Public Property BajoMinimo As Integer
    End Class

    ''' <summary>Una pasada de programación para TODAS las empresas con WhatsApp encendido.</summary>
    Public Function CorrerBarrido() As ResultadoProgramacionDTO
        ' Totals add up across companies. A company that fails partway still adds the counts from
        ' the blocks that ran before the exception.
        Dim total As New ResultadoProgramacionDTO()

        Using cn = Conexion.ObtenerConexion()
            cn.Open()

            ' Company ids are read into a list first because the loop runs more commands on the
            ' same connection, and Npgsql allows only one open reader per connection.
            Dim empresas As New List(Of Integer)
            Using cmdE As New NpgsqlCommand(
                "SELECT empresa_id FROM wha_config WHERE habilitado=true ORDER BY empresa_id", cn)
                Using dr = cmdE.ExecuteReader()
                    While dr.Read() : empresas.Add(dr.GetInt32(0)) : End While
                End Using
            End Using

            For Each empresaId In empresas
                ' One Try covers all five blocks. An exception skips the remaining events of that
                ' company, and the loop carries on with the next company.
                Try
                    total.PorVencer += CobranzaPorVencer(cn, empresaId)
                    total.Vencidos += CobranzaVencida(cn, empresaId)
                    total.Cumpleanos += Cumpleanos(cn, empresaId)
                    total.DocumentosPorVencer += DocumentosDeUnidadPorVencer(cn, empresaId)
                    total.BajoMinimo += ArticulosBajoMinimo(cn, empresaId)
                Catch ex As Exception
                    ' Un evento que falle no detiene a los demás ni al barrido.
                    Log.Warning(ex, "WhatsApp: fallo un bloque del barrido programado de la empresa {Empresa}", empresaId)
                End Try
            Next
        End Using

        Return total
    End Function

#Region "Cobranza"

    ''' <summary>Recordatorios de cobranza por documento VIGENTE. El offset (dias_offset)
    ''' es la anticipación en días: vence en `offset` días. La cadencia ENTRE repeticiones
    ''' al mismo cliente es el mismo offset, con un solo aviso.</summary>
    Private Function CobranzaPorVencer(cn As NpgsqlConnection, empresaId As Integer) As Integer
        Dim cfg = WhatsAppEventosPos.ObtenerConfigurado(cn, empresaId, "CXC_PROXIMO_VENCER")
        If cfg Is Nothing OrElse Not cfg.Activo Then Return 0
        If Not EsLaHora(cfg.HoraEnvio) Then Return 0
        ' With no offset the default is 3 days, so a run on the 10th picks documents due on the
        ' 13th. The same number is the repeat cadence. maxAvisos 1 allows one of these per
        ' document: a document is due-soon on that one day only.
        Dim anticipacion = If(cfg.DiasOffset > 0, cfg.DiasOffset, 3)
        Return EncolarCobranza(cn, empresaId, "CXC_PROXIMO_VENCER",
            "d.fecha_vencimiento::date = CURRENT_DATE + @dias",
            cadenciaDias:=anticipacion, maxAvisos:=1)
    End Function

    ''' <summary>Recordatorios de cobranza por documento YA VENCIDO.</summary>
    Private Function CobranzaVencida(cn As NpgsqlConnection, empresaId As Integer) As Integer
        Dim cfg = WhatsAppEventosPos.ObtenerConfigurado(cn, empresaId, "CXC_VENCIDO")
        If cfg Is Nothing OrElse Not cfg.Activo Then Return 0
        If Not EsLaHora(cfg.HoraEnvio) Then Return 0
        ' Entre repeticiones de vencidos: cada offset días (7 si no hay offset), tope de 3 avisos.
        Dim cada = If(cfg.DiasOffset > 0, cfg.DiasOffset, 7)
        ' The cap of 3 is per document: it counts the client's messages sent since the document
        ' fell overdue, and only those of the last 120 days.
        Return EncolarCobranza(cn, empresaId, "CXC_VENCIDO",
            "d.fecha_vencimiento::date < CURRENT_DATE",
            cadenciaDias:=cada, maxAvisos:=3)
    End Function

    ''' <summary>Encola recordatorios de cobranza agrupando los documentos abiertos del
    ''' cliente. Agrupar (importe = saldo total, documentos = conteo) es decisión de negocio
    ''' y de pulcritud, no de "no spamear": un recibo por cliente, no uno por factura.
    ''' La cadencia ENTRE repeticiones la da cadenciaDias: si al cliente ya le salió un
    ''' mensaje de este evento en ese lapso, no se le vuelve a cobrar hasta que pase.</summary>
    Private Function EncolarCobranza(cn As NpgsqlConnection, empresaId As Integer,
                                     evento As String, condicionFecha As String,
                                     cadenciaDias As Integer, maxAvisos As Integer) As Integer
        Dim encolados As Integer = 0
        ' (id cliente, nombre, telefono, saldo, documentos, fecha mas proxima)
        Dim pendientes As New List(Of Tuple(Of Integer, String, String, Decimal, Integer, Date))
        ' condicionFecha is spliced into the SQL text as-is. Both callers pass fixed expressions
        ' that use only alias d and @dias. The query returns one row per client: the balance is
        ' summed over the matching documents and the date is the earliest due date. The phone
        ' falls back to telefono2 when telefono is empty, and clients with neither are excluded.
        ' NOT EXISTS enforces the cadence, and the COUNT subquery enforces the cap on each
        ' document: the client's messages since the document entered the event (today for a
        ' due-soon one, the day after its due date for an overdue one). Rows come largest balance
        ' first.
        Using cmd As New NpgsqlCommand(
            "SELECT c.id, COALESCE(NULLIF(c.razon_social,''), c.nombre), " &
            "       COALESCE(NULLIF(c.telefono,''), c.telefono2, ''), " &
            "       SUM(d.saldo), COUNT(*), MIN(d.fecha_vencimiento::date) " &
            "FROM ven_documentos d " &
            "INNER JOIN cat_clientes c ON c.id = d.cliente_id " &
            "INNER JOIN sis_sucursales s ON s.id = d.sucursal_id " &
            "WHERE s.empresa_id=@e AND c.activo=true " &
            "AND d.estatus='ABIERTO' AND d.saldo > 0 AND d.fecha_vencimiento IS NOT NULL " &
            "AND " & condicionFecha & " " &
            "AND COALESCE(NULLIF(c.telefono,''), c.telefono2, '') <> '' " &
            "AND NOT EXISTS (SELECT 1 FROM wha_cola q WHERE q.empresa_id=@e AND q.evento_codigo=@ev " &
            "                AND q.destinatario_id=c.id AND q.destinatario_tipo='CLIENTE' " &
            "                AND q.created_at > CURRENT_TIMESTAMP - (@cad || ' days')::interval) " &
            "AND (SELECT COUNT(*) FROM wha_cola q2 WHERE q2.empresa_id=@e AND q2.evento_codigo=@ev " &
            "     AND q2.destinatario_id=c.id AND q2.destinatario_tipo='CLIENTE' " &
            "     AND q2.created_at > CURRENT_TIMESTAMP - INTERVAL '120 days' " &
            "     AND q2.created_at >= LEAST(d.fecha_vencimiento::date + 1, CURRENT_DATE)) < @max " &
            "GROUP BY c.id, c.razon_social, c.nombre, c.telefono, c.telefono2 " &
            "ORDER BY SUM(d.saldo) DESC", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            cmd.Parameters.AddWithValue("@ev", evento)
            ' @cad is sent as text because the SQL builds the interval by concatenating it with '
            ' days', so "7" becomes '7 days'.
            cmd.Parameters.AddWithValue("@cad", cadenciaDias.ToString())
            cmd.Parameters.AddWithValue("@max", maxAvisos)
            ' @dias is added only when the condition references it, and the overdue condition does
            ' not. For due-soon reminders the anticipation and the cadence are the same number.
            If condicionFecha.Contains("@dias") Then cmd.Parameters.AddWithValue("@dias", cadenciaDias)
            ' All rows are read into pendientes before any enqueue, so the reader is closed by the
            ' time EncolarEn uses the same connection.
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    pendientes.Add(Tuple.Create(dr.GetInt32(0), dr.GetString(1), dr.GetString(2),
                            dr.GetDecimal(3), Convert.ToInt32(dr.GetValue(4)), dr.GetDateTime(5)))
                End While
            End Using
        End Using

        ' The company name is looked up once per call and shared by every message.
        Dim empresa = NombreEmpresa(cn, empresaId)
        For Each p In pendientes
            Dim vars = New Dictionary(Of String, String) From {
                {"cliente", p.Item2}, {"empresa", empresa}, {"importe", FormatoPos.Moneda(p.Item4)},
                {"documentos", p.Item5.ToString()}, {"fecha", p.Item6.ToString(FormatoPos.FormatoFecha)},
                {"dias", Math.Abs(CInt((Date.Today - p.Item6.Date).TotalDays)).ToString()}}
            ' A message counts only when EncolarEn returns a positive value.
            If WhatsAppPos.EncolarEn(cn, empresaId, evento, "CLIENTE", p.Item1, p.Item3, vars, 0L, "", "") > 0 Then encolados += 1
        Next
        Return encolados
    End Function

#End Region

#Region "RH: cumpleanos"

    ''' <summary>Felicita (una vez) a los empleados que cumplen años hoy, y no se ha enviado.</summary>
    Private Function Cumpleanos(cn As NpgsqlConnection, empresaId As Integer) As Integer
        Dim cfg = WhatsAppEventosPos.ObtenerConfigurado(cn, empresaId, "RH_CUMPLEANOS")
        If cfg Is Nothing OrElse Not cfg.Activo Then Return 0
        If Not EsLaHora(cfg.HoraEnvio) Then Return 0

        Dim encolados As Integer = 0
        Try
            ' Matching on month and day ignores the year, so a birth date of 29 February matches
            ' only in leap years. NOT EXISTS limits this to one message per employee per calendar
            ' day, even if the sweep runs more than once in the hour.
            Using cmd As New NpgsqlCommand(
                "SELECT e.id, COALESCE(e.nombre,''), COALESCE(e.telefono,'') " &
                "FROM nom_empleados e WHERE e.empresa_id=@e AND e.activo=true " &
                "AND e.fecha_nacimiento IS NOT NULL " &
                "AND to_char(e.fecha_nacimiento,'MM-DD') = to_char(CURRENT_DATE,'MM-DD') " &
                "AND COALESCE(e.telefono,'') <> '' " &
                "AND NOT EXISTS (SELECT 1 FROM wha_cola q WHERE q.empresa_id=@e AND q.evento_codigo='RH_CUMPLEANOS' " &
                "                AND q.destinatario_id=e.id AND q.created_at::date = CURRENT_DATE)", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                Using dr = cmd.ExecuteReader()
                    Dim pendientes As New List(Of Tuple(Of Integer, String, String))
                    While dr.Read()
                        pendientes.Add(Tuple.Create(dr.GetInt32(0), dr.GetString(1), dr.GetString(2)))
                    End While
                    ' The reader is closed before enqueuing because EncolarEn runs commands on the
                    ' same connection.
                    dr.Close()
                    For Each p In pendientes
                        Dim vars = New Dictionary(Of String, String) From {
                            {"empleado", p.Item2}, {"empresa", NombreEmpresa(cn, empresaId)}}
                        If WhatsAppPos.EncolarEn(cn, empresaId, "RH_CUMPLEANOS", "EMPLEADO", p.Item1, p.Item3, vars, 0L, "", "") > 0 Then encolados += 1
                    Next
                End Using
            End Using
        Catch ex As Exception
            ' Si el módulo de nómina o la columna no existe en esta base, no pasa nada.
            Log.Debug(ex, "WhatsApp: no se pudo revisar cumpleanos (¿sin modulo de nomina?)")
        End Try
        ' If something fails partway, the count of messages already enqueued is still returned.
        Return encolados
    End Function

#End Region

#Region "Logística: documentos de unidad por vencer"

    ''' <summary>Avisos de documentos de unidad (tarjeta de circulación, seguro, permiso,
    ''' verificación...) próximos a vencer o vencidos. Por ahora no encola nada.</summary>
    Private Function DocumentosDeUnidadPorVencer(cn As NpgsqlConnection, empresaId As Integer) As Integer
        Dim cfg = WhatsAppEventosPos.ObtenerConfigurado(cn, empresaId, "LOG_DOCUMENTO_VENCE")
        If cfg Is Nothing OrElse Not cfg.Activo Then Return 0
        If Not EsLaHora(cfg.HoraEnvio) Then Return 0
        Return 0
    End Function

#End Region

#Region "Inventario: bajo minimo (resumen)"

    ''' <summary>Resumen de surtido de los artículos bajo su mínimo. Por ahora no encola
    ''' nada.</summary>
    Private Function ArticulosBajoMinimo(cn As NpgsqlConnection, empresaId As Integer) As Integer
        Dim cfg = WhatsAppEventosPos.ObtenerConfigurado(cn, empresaId, "INV_BAJO_MINIMO")
        If cfg Is Nothing OrElse Not cfg.Activo Then Return 0
        If Not EsLaHora(cfg.HoraEnvio) Then Return 0

        Return 0
    End Function

#End Region

#Region "Auxiliares"

    ''' <summary>Revisa si la hora configurada coincide con la hora actual (hora a hora,
    ''' que es la resolución del barrido). Los eventos cuya hora no toca salen al instante.</summary>
    Private Function EsLaHora(hora As Integer) As Boolean
        ' The configured hour is clamped to 0–23, so 25 acts as 23 and -1 as 0. It is compared
        ' with the local hour, so each event can fire in only one hour per day. Repeats within
        ' that hour are held back by the wha_cola checks.
        Return Date.Now.Hour = Math.Max(0, Math.Min(23, hora))
    End Function

    Private Function NombreEmpresa(cn As NpgsqlConnection, empresaId As Integer) As String
        Using cmd As New NpgsqlCommand("SELECT COALESCE(nombre,'') FROM tes_empresas WHERE id=@e", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            Dim v = cmd.ExecuteScalar()
            ' No row or a null name yields an empty string.
            Return If(v Is Nothing OrElse IsDBNull(v), "", v.ToString())
        End Using
    End Function

#End Region

End Module
