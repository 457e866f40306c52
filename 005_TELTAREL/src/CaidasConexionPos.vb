' Logs POS reports of lost server contact to the system log and reads them back as a list of
' outages plus totals per machine. Registrar writes the detail text in the exact shape the Formato
' pattern expects. Listar depends on that shape and silently skips any log text that does not
' match. The log table and the CAIDA_CONEXION action are what link the two methods.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Npgsql

' Caídas de conexión / servidor para administración (POS).
Public Module CaidasConexionPos

    ' El detalle se escribe en formato fijo (ver Registrar):
    '   [versión equipo] sin servidor desde yyyy-MM-dd HH:mm:ss durante S s
    Private ReadOnly Formato As New Regex(
        "^\[(?<v>[^ \]]*) (?<e>[^\]]*)\] sin servidor desde (?<d>\d{4}-\d\d-\d\d \d\d:\d\d:\d\d) durante (?<s>\d+) s",
        RegexOptions.Compiled)

    ''' <summary>
    ''' Negative seconds are stored as 0. Desde is written with the invariant culture so that Listar
    ''' can read it back with ParseExact using the same pattern.
    ''' </summary>
    Public Sub Registrar(ByVal req As CaidaConexionDTO)
        If req Is Nothing Then Exit Sub
        ' Se registra en la bitácora con accion='CAIDA_CONEXION'.
        Bitacora.RegistrarBitacora("CAIDA_CONEXION", "cliente", 0,
            "[" & Limpio(req.Version) & " " & Limpio(req.Equipo) & "] sin servidor desde " &
            req.Desde.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) &
            " durante " & Math.Max(0, req.Segundos) & " s")
    End Sub

    ''' <summary>
    ''' Nothing becomes an empty string, and square brackets are removed so that a value cannot
    ''' close the bracketed prefix early. Spaces are kept, and Listar splits version from machine at
    ''' the first space.
    ''' </summary>
    Private Function Limpio(ByVal s As String) As String
        Return (If(s, "")).Replace("]", "").Replace("[", "").Trim()
    End Function

    Public Function Listar(ByVal dias As Integer) As CaidasConexionRespuestaDTO
        ' Days are clamped to the range 1 to 90, so 0 becomes 1 and 365 becomes 90. The clamped
        ' value is both returned and used in the query.
        Dim resp As New CaidasConexionRespuestaDTO() With {.Dias = Math.Max(1, Math.Min(dias, 90))}
        Dim porEquipo As New Dictionary(Of String, CaidaConexionEquipoDTO)

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                    "SELECT fecha, COALESCE(detalle,'') FROM sis_bitacora_sistema " &
                    "WHERE accion='CAIDA_CONEXION' AND fecha >= now() - make_interval(days => @d) " &
                    "ORDER BY fecha DESC", cn)
                cmd.Parameters.AddWithValue("@d", resp.Dias)
                Using r As NpgsqlDataReader = cmd.ExecuteReader()
                    While r.Read()
                        Dim m As Match = Formato.Match(r.GetString(1))
                        ' Log rows written in any other format are skipped rather than raising an
                        ' error.
                        If Not m.Success Then Continue While

                        Dim s As Integer = Integer.Parse(m.Groups("s").Value)
                        Dim caida As New CaidaConexionRenglonDTO() With {
                            .Fecha = r.GetDateTime(0),
                            .Equipo = m.Groups("e").Value,
                            .Version = m.Groups("v").Value,
                            .Segundos = s,
                            .Desde = DateTime.ParseExact(m.Groups("d").Value, "yyyy-MM-dd HH:mm:ss",
                                CultureInfo.InvariantCulture)
                        }
                        resp.Caidas.Add(caida)

                        Dim acumula As CaidaConexionEquipoDTO = Nothing
                        If Not porEquipo.TryGetValue(caida.Equipo, acumula) Then
                            acumula = New CaidaConexionEquipoDTO() With {.Equipo = caida.Equipo, .Ultima = caida.Desde}
                            porEquipo.Add(caida.Equipo, acumula)
                        End If
                        acumula.Veces += 1
                        acumula.SegundosTotal += s
                        acumula.SegundosMayor = Math.Max(acumula.SegundosMayor, s)
                        ' Ultima starts at the Desde of the first row seen for each machine. Rows
                        ' arrive ordered by fecha, newest first, but Desde can differ from fecha,
                        ' so this comparison still keeps the latest Desde.
                        If caida.Desde > acumula.Ultima Then acumula.Ultima = caida.Desde
                    End While
                End Using
            End Using
        End Using

        ' Machines with the most outages come first.
        resp.Equipos = porEquipo.Values.OrderByDescending(Function(x) x.Veces).ToList()
        Return resp
    End Function

End Module
