' Reads client error entries from sis_bitacora_sistema and splits each normalized detail into its
' parts. It groups repeated errors and compares their dates against one shared "reviewed up to"
' mark, stored in sis_avisos_atendidos under ClaveAtendidos. Listar builds the grouped report,
' ContarSinRevisar and Aviso give the 24-hour count and the notice text, and Atender moves the
' mark to now() for everyone. AtendidosHasta returns Nothing while the table or row is absent, so
' before the first Atender every error counts as unreviewed. Within this module, only Atender
' calls AsegurarTabla.
Imports Npgsql

''' <summary>
''' Errores que reportan las cajas (accion ERROR_CLIENTE del proyecto Cliente).
''' El sistema los normaliza: el detalle viene "[equipo ver pantalla]
''' usuario: mensaje; detalle tecnico..." y se agrupan para revisarlos juntos.
''' "Atendido" es GLOBAL: una sola marca de "hasta que momento ya se revisaron"
''' vale para todos los usuarios, para que quien revise los marque una vez.
''' </summary>
Public Module ErroresClientePos

    Public Class ErrorClienteGrupoDTO
        Public Property Equipo As String = ""
        Public Property Version As String = ""
        Public Property Pantalla As String = ""
        Public Property Mensaje As String = ""
        Public Property Veces As Integer
        Public Property Primera As DateTime
        Public Property Ultima As DateTime
        Public Property Usuarios As String = ""
        Public Property Detalle As String = ""
        Public Property SinRevisar As Boolean
    End Class

    Public Class ErroresClienteRespuestaDTO
        Public Property Dias As Integer
        Public Property AtendidosHasta As DateTime?
        Public Property SinRevisar As Integer
        Public Property Grupos As New List(Of ErrorClienteGrupoDTO)
    End Class

    Public Const ClaveAtendidos As String = "ERRORES_CLIENTE"

    Public Sub AsegurarTabla(cn As NpgsqlConnection)
        ' The table is keyed by clave, so each kind of notice keeps a single row, and IF NOT
        ' EXISTS makes repeated calls harmless.
        Using cmd As New NpgsqlCommand("CREATE TABLE IF NOT EXISTS sis_avisos_atendidos (clave varchar(60) PRIMARY KEY, hasta timestamp NOT NULL, usuario_id int)", cn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function AtendidosHasta(cn As NpgsqlConnection) As DateTime?
        ' Checking to_regclass first lets reads run before the table exists, returning Nothing
        ' instead of failing on a missing relation.
        Using chk As New NpgsqlCommand("SELECT to_regclass('sis_avisos_atendidos') IS NOT NULL", cn)
            If Not Convert.ToBoolean(chk.ExecuteScalar()) Then Return Nothing
        End Using
        Using cmd As New NpgsqlCommand("SELECT CASE WHEN to_regclass('sis_avisos_atendidos') IS NULL THEN NULL ELSE (SELECT hasta FROM sis_avisos_atendidos WHERE clave=@c) END", cn)
            cmd.Parameters.AddWithValue("@c", ClaveAtendidos)
            Dim v = cmd.ExecuteScalar()
            If v IsNot Nothing AndAlso Not IsDBNull(v) Then Return Convert.ToDateTime(v)
            Return Nothing
        End Using
    End Function

    ''' <summary>Descompone el detalle normalizado "[equipo ver pantalla] usuario: mensaje(; detalle tecnico)".</summary>
    Private Function Partir(detalle As String) As (equipo As String, version As String, usuario As String, mensaje As String)
        ' For "[PC1 2.3 Ventas] ana: Sin red; at X" the groups are "PC1", "2.3 Ventas" (everything
        ' up to the bracket), "ana" (lazy, up to the first colon and space) and "Sin red; at X".
        ' Singleline lets the last group span several lines, and PrimeraLinea then cuts it to one
        ' line.
        Dim m = System.Text.RegularExpressions.Regex.Match(If(detalle, ""), "^\[(\S*)\s*([^\]]*)\]\s*(.*?):\s(.*)$", System.Text.RegularExpressions.RegexOptions.Singleline)
        If Not m.Success Then Return ("", "", "", PrimeraLinea(detalle))
        Return (m.Groups(1).Value, m.Groups(2).Value.Trim(), m.Groups(3).Value.Trim(), PrimeraLinea(m.Groups(4).Value))
    End Function

    Private Function PrimeraLinea(s As String) As String
        ' Carriage returns are removed so both CRLF and LF text cut at the first line feed. A
        ' stack-trace tail is dropped only when "   at " is not at position 0. The result is
        ' trimmed and capped at 300 chars, so "Falla\r\n   at X" gives "Falla".
        Dim t = If(s, "").Replace(vbCr, "")
        Dim i = t.IndexOf(vbLf, StringComparison.Ordinal)
        If i >= 0 Then t = t.Substring(0, i)
        Dim j = t.IndexOf("   at ", StringComparison.Ordinal) ' cola de stack trace
        If j > 0 Then t = t.Substring(0, j)
        t = t.Trim()
        Return If(t.Length > 300, t.Substring(0, 300), t)
    End Function

    Public Function Listar(dias As Integer) As ErroresClienteRespuestaDTO
        ' The window is clamped to 1..90 days, so 0 becomes 1 and 365 becomes 90.
        Dim r As New ErroresClienteRespuestaDTO With {.Dias = Math.Max(1, Math.Min(dias, 90))}
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            r.AtendidosHasta = AtendidosHasta(cn)
            Dim grupos As New Dictionary(Of String, ErrorClienteGrupoDTO)
            Dim usuariosPorGrupo As New Dictionary(Of String, HashSet(Of String))
            ' Rows arrive oldest first, so Primera comes from a group's first row, while Ultima
            ' and Detalle are overwritten by each later row and end up with the newest values.
            Using cmd As New NpgsqlCommand("SELECT fecha, COALESCE(usuario::text,''), COALESCE(detalle,'') FROM sis_bitacora_sistema WHERE accion='ERROR_CLIENTE' AND fecha >= now() - make_interval(days => @d) ORDER BY fecha", cn)
                cmd.Parameters.AddWithValue("@d", r.Dias)
                Using dr = cmd.ExecuteReader(CommandBehavior.Default)
                    While dr.Read()
                        Dim fecha = dr.GetDateTime(0)
                        Dim p = Partir(dr.GetString(2))
                        ' The first bracket token is not part of the key, so entries that differ
                        ' only there share one group, which keeps that token from its most recent
                        ' row.
                        Dim clave = p.version & "|" & p.usuario & "|" & p.mensaje
                        Dim g As ErrorClienteGrupoDTO = Nothing
                        If Not grupos.TryGetValue(clave, g) Then
                            g = New ErrorClienteGrupoDTO With {.Equipo = p.version, .Pantalla = p.usuario, .Mensaje = p.mensaje, .Primera = fecha}
                            grupos(clave) = g
                            usuariosPorGrupo(clave) = New HashSet(Of String)
                        End If
                        g.Veces += 1 : g.Ultima = fecha : g.Version = p.equipo : g.Detalle = dr.GetString(2)
                        ' A set keeps each user once per group, and empty user values are skipped.
                        If dr.GetString(1) <> "" Then usuariosPorGrupo(clave).Add(dr.GetString(1))
                        ' A group is unreviewed when no mark exists or when any of its entries is
                        ' later than the mark.
                        If r.AtendidosHasta Is Nothing OrElse fecha > r.AtendidosHasta.Value Then g.SinRevisar = True
                    End While
                End Using
            End Using
            For Each kv In grupos
                kv.Value.Usuarios = String.Join(", ", usuariosPorGrupo(kv.Key))
            Next
            r.Grupos = grupos.Values.OrderByDescending(Function(g) g.Ultima).ToList()
            ' This count uses a fixed 24-hour window, whatever Dias is, so it can differ from the
            ' number of flagged groups.
            r.SinRevisar = ContarSinRevisar(cn)
        End Using
        Return r
    End Function

    ''' <summary>Cuantos errores del cliente llegaron en las ultimas 24 h y no se han revisado.</summary>
    Public Function ContarSinRevisar(cn As NpgsqlConnection) As Integer
        Dim hasta = AtendidosHasta(cn)
        Using cmd As New NpgsqlCommand("SELECT COUNT(*)::int FROM sis_bitacora_sistema WHERE accion='ERROR_CLIENTE' AND fecha >= now() - interval '24 hours' AND fecha > @h", cn)
            ' With no mark, DateTime.MinValue as the lower bound keeps every row of the window.
            cmd.Parameters.AddWithValue("@h", If(hasta.HasValue, hasta.Value, DateTime.MinValue))
            Return Convert.ToInt32(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>Texto del aviso para el campanario: conteo + el ultimo error resumido.</summary>
    Public Function Aviso(cn As NpgsqlConnection) As String
        Dim n = ContarSinRevisar(cn)
        ' An empty string means there is nothing to announce.
        If n = 0 Then Return ""
        Dim ultimo = ""
        ' This takes the newest error overall, not limited to the 24-hour window or to unreviewed
        ' entries.
        Using cmd As New NpgsqlCommand("SELECT COALESCE(detalle,'') FROM sis_bitacora_sistema WHERE accion='ERROR_CLIENTE' ORDER BY fecha DESC LIMIT 1", cn)
            Dim p = Partir(Convert.ToString(cmd.ExecuteScalar()))
            ultimo = If(p.version = "", "", p.version & ", ") & p.usuario & ": " & p.mensaje
        End Using
        ' With n = 1 the text reads "1 error ...", and a summary longer than 160 chars is cut and
        ' ends with "...".
        Return n & If(n = 1, " error", " errores") & " en las cajas en las ultimas 24 h sin revisar (el ultimo: " &
               If(ultimo.Length > 160, ultimo.Substring(0, 160) & "...", ultimo) &
               "). Sistema > Terminales > Errores de las cajas."
    End Function

    Public Sub Atender(usuarioId As Integer)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            AsegurarTabla(cn)
            ' The upsert keeps one row per clave, and the mark takes the database's now(), the
            ' same clock the query windows use.
            Using cmd As New NpgsqlCommand("INSERT INTO sis_avisos_atendidos (clave, hasta, usuario_id) VALUES (@c, now(), @u) ON CONFLICT (clave) DO UPDATE SET hasta = now(), usuario_id = EXCLUDED.usuario_id", cn)
                cmd.Parameters.AddWithValue("@c", ClaveAtendidos)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' The log entry is written after the connection has been closed.
        Bitacora.RegistrarBitacora("ERRORES_CLIENTE_REVISADOS", "sis_avisos_atendidos", 0, "Se marcaron como revisados los errores de las cajas")
    End Sub

End Module
