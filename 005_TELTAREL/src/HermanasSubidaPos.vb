Imports System.Globalization
Imports Npgsql
Imports NpgsqlTypes

''' <summary>
''' Lado DESTINO del canal de Hermanas: el cliente en tienda con servidor
''' propio. Recibe por Surtir las ventas que la hermana le manda (esas llegan
''' ya hechas como "compras"); por eso revisa su esquema por enlaces PULL
''' (origen = hermana, destino = él) y genera esa venta entrante a su lado
''' compra. No toca los enlaces normales: es exclusivamente del canal del
''' esquema hermana.
''' </summary>
Public Module HermanasSubidaPos

    ' Piso configurable: fecha mínima desde la que llegan a la bandeja las
    ' ventas de la hermana (más antiguas, nada).
    Public Const AjusteDesde As String = "canal_hermana_subida_desde"

    Public Function LeerDesde() As Date?
        Try
            Dim s = AjustesServidorPos.Leer(AjusteDesde, "")
            Dim f As Date
            ' Only an exact yyyy-MM-dd value parses. An empty or malformed setting, or a failed
            ' read, gives Nothing, and Revisar treats Nothing as the channel being off.
            If Date.TryParseExact(s, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, f) Then Return f
        Catch
        End Try
        Return Nothing
    End Function

    Public Sub GuardarDesde(desde As Date?, usuarioNombre As String)
        AjustesServidorPos.Guardar(AjusteDesde,
                                   If(desde.HasValue, desde.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), ""),
                                   usuarioNombre)
        Bitacora.RegistrarBitacora("CANAL_HERMANA_SUBIDA", "sis_ajustes_servidor", 0,
                                   If(desde.HasValue, "Lo que nos venden las hermanas con servidor propio llega desde " & desde.Value.ToString("yyyy-MM-dd"), "Apagado") &
                                   " por " & usuarioNombre)
    End Sub

    ''' <summary>
    ''' Cada cuánto revisar (no cada clic).
    ''' </summary>
    Private ultimaRevision As Date = Date.MinValue
    Private ReadOnly candado As New Object

    ''' <summary>
    ''' Empujón liviano: revisa como mucho cada 20 segundos y, si toca, genera
    ''' las ventas entrantes. Devuelve cuántas se generaron.
    ''' </summary>
    Public Function RevisarSiToca() As Integer
        ' The test and the stamp happen under one lock, so concurrent callers cannot both pass the
        ' 20-second gate. The stamp is set before the work runs, so a failing pass also waits 20
        ' seconds.
        SyncLock candado
            If (Date.Now - ultimaRevision).TotalSeconds < 20 Then Return 0
            ultimaRevision = Date.Now
        End SyncLock
        Try
            ' Primero lo que traen las otras bases por su lista (si falla, se
            ' sigue); luego los enlaces PULL hacia este esquema.
            Dim traidosPorLista = 0
            ' A failure in the list-based fetch counts as zero and does not stop the PULL check.
            Try : traidosPorLista = HermanasCrucesPos.RevisarRemotas() : Catch : End Try
            Return Revisar() + traidosPorLista
        Catch ex As Exception
            ' Errors are logged and reported as 0, so this nudge never throws. A logging failure
            ' is swallowed too.
            Try : Bitacora.RegistrarBitacora("CANAL_HERMANA_SUBIDA_ERROR", "sis_hermanas_bandeja", 0, ex.Message) : Catch : End Try
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Revisa los enlaces PULL hacia este esquema (origen = hermana, destino
    ''' = él) y genera lo que la hermana le vendió desde el piso. Devuelve
    ''' cuántas se generaron.
    ''' </summary>
    Public Function Revisar() As Integer
        Dim desde = LeerDesde()
        If Not desde.HasValue Then Return 0
        Dim actual = Conexion.EsquemaEfectivo

        Dim pendientes As New List(Of (EnlaceId As String, CompraId As Long))()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Enlaces PULL a este esquema cuyo ORIGEN es una hermana. Se revisa
            ' esquema por esquema (validados y entrecomillados).
            Dim esquemasActivos As New List(Of String)
            Using cmd As New NpgsqlCommand("SELECT to_regclass('global.sis_instalacion_empresas') IS NOT NULL", cn)
                If Convert.ToBoolean(cmd.ExecuteScalar()) = False Then Return 0
            End Using
            Using cmd As New NpgsqlCommand("SELECT esquema FROM global.sis_instalacion_empresas WHERE activo", cn)
                Using rdr As NpgsqlDataReader = cmd.ExecuteReader()
                    While rdr.Read()
                        esquemasActivos.Add(rdr.GetString(0))
                    End While
                End Using
            End Using
            For Each esquemaRemoto In esquemasActivos
                If String.Equals(esquemaRemoto, actual, StringComparison.OrdinalIgnoreCase) Then Continue For
                ' The name is concatenated into the SQL below, so only names matching this pattern
                ' are used. The rest are skipped without notice.
                If Not System.Text.RegularExpressions.Regex.IsMatch(esquemaRemoto, "^[a-z_][a-z0-9_]*$") Then Continue For
                ' ¿El origen de esta cruz PULL es una hermana?
                Dim sitioRemoto = EnlacesEmpresaPos.SitioRemotoDe(cn, Nothing, esquemaRemoto)
                If Not sitioRemoto.HasValue Then Continue For
                Dim esq = """" & esquemaRemoto & """"
                ' This keeps one row per document. DISTINCT ON with contraparte_origen_id NULLS
                ' LAST prefers a link tied to the document's customer or supplier over a catch-all
                ' link. NOT EXISTS skips documents already queued under any link to this schema,
                ' and ON CONFLICT skips a repeated pair. Documents produced by a link
                ' (enlace_origen_documento_id set, or intento_id starting ENL or HRM) are left
                ' out.
                Using cmd As New NpgsqlCommand(
                    "INSERT INTO " & esq & ".sis_enlaces_pendientes (enlace_id, documento_origen_id, estado) " &
                    "SELECT DISTINCT ON (d.id) en.id, d.id, 'PENDIENTE' " &
                    "  FROM " & esq & ".sis_enlaces_empresa en " &
                    "  JOIN " & esq & ".ven_documentos d ON d.tipo_documento_id = en.tipo_documento_origen_id " &
                    "        AND (en.contraparte_origen_id IS NULL OR en.contraparte_origen_id = COALESCE(d.cliente_id, d.proveedor_id)) " &
                    "  JOIN " & esq & ".sis_sucursales s ON s.id = d.sucursal_id AND s.empresa_id = en.empresa_origen_id " &
                    " WHERE en.activo AND en.esquema_destino = @actual AND d.estatus <> 'CANCELADO' AND d.fecha >= @desde " &
                    "   AND d.enlace_origen_documento_id IS NULL AND COALESCE(d.intento_id,'') NOT LIKE 'ENL%' AND COALESCE(d.intento_id,'') NOT LIKE 'HRM%' " &
                    "   AND NOT EXISTS (SELECT 1 FROM " & esq & ".sis_enlaces_pendientes p WHERE p.documento_origen_id = d.id AND p.enlace_id IN " &
                    "                   (SELECT x.id FROM " & esq & ".sis_enlaces_empresa x WHERE x.esquema_destino = @actual)) " &
                    " ORDER BY d.id, en.contraparte_origen_id NULLS LAST " &
                    "ON CONFLICT (enlace_id, documento_origen_id) DO NOTHING RETURNING id", cn)
                    cmd.Parameters.AddWithValue("@actual", actual)
                    ' The time of day is dropped, so the floor includes the whole start day.
                    cmd.Parameters.AddWithValue("@desde", desde.Value.Date)
                    Using rdr As NpgsqlDataReader = cmd.ExecuteReader()
                        While rdr.Read()
                            ' EnlaceId holds the remote schema name and CompraId holds the new
                            ' pending row's id. These are the values EnEsquema and GenerarDestino
                            ' receive.
                            pendientes.Add((esquemaRemoto, rdr.GetInt64(0)))
                        End While
                    End Using
                End Using
            Next
        End Using

        ' Y a generar (aparecen en el Surtir y luego en la bandeja).
        Dim total = 0
        ' This runs after the connection is closed. A Nothing or unsuccessful result is not
        ' counted, and the loop goes on.
        For Each pz In pendientes
            Using EnlacesEmpresaPos.EnEsquema(pz.EnlaceId, Sesion.UsuarioActualID)
                Dim res = EnlacesEmpresaPos.GenerarDestino(pz.CompraId, Sesion.UsuarioActualID)
                If res IsNot Nothing AndAlso res.Exito Then total += 1
            End Using
        Next
        If total > 0 Then
            Bitacora.RegistrarBitacora("CANAL_HERMANA_SUBIDA", "sis_hermanas_bandeja", 0, total & " venta(s) de hermanas llegaron como compra por recibir")
            HermanasBandejaPos.AvisarLlegada()
        End If
        Return total
    End Function

End Module
