' Keeps one configuration row per company: the AgrOnline cutoff date, the top-box cost mode and
' who last saved it. It also reports, for each document type, how many rows were imported and how
' many were captured. Obtener reads the configuration first because its cutoff feeds every count
' query, then runs one aggregate query per entry in Tablas. Guardar validates the input, upserts
' the row keyed on empresa_id, and returns a fresh Obtener so the caller sees the recomputed
' counts.
Imports Npgsql

Public Module ConfiguracionAgricolaPos

    ' Corte del área agrícola: configuración por EMPRESA.
    Public Const PermisoConfiguracion As String = "agrConfiguracion"

    ' Documentos que pueden alimentarse por captura.
    ' El origen de la captura propia de la app trae el prefijo captura: o es la palabra suelta
    ' captura; los dos se cuentan como capturado.
    Private Const Capturado As String = "(origen = 'captura' OR origen LIKE 'captura:%')"

    ''' <summary>
    ''' Each entry holds the label shown, the table, and the date column compared with the cutoff.
    ''' Ajustes uses registrado instead of fecha.
    ''' </summary>
    Private ReadOnly Tablas As (Documento As String, Tabla As String, Fecha As String)() = {
        ("Cosechas, compras y consignaciones", "agr_lotes", "fecha"),
        ("Remisiones", "agr_remisiones", "fecha"),
        ("Ajustes de inventario", "agr_ajustes_inventario", "registrado"),
        ("Asistencias", "agr_asistencias", "fecha"),
        ("Destajos", "agr_destajos", "fecha"),
        ("Gastos por código de cultivo", "agr_gastos_ciclo", "fecha")
    }

    Public Class DocumentoCorteDTO
        Public Property Documento As String = ""
        Public Property Importados As Integer
        Public Property Capturados As Integer
        Public Property UltimoImportado As Date?
    End Class

    Public Class ConfiguracionAgricolaDTO
        Public Property CorteAgronline As Date?
        ' Costo por caja de arriba: RANCHO o GLOBAL.
        Public Property CostoArriba As String
        Public Property Usuario As String = ""
        Public Property Actualizado As Date?
        Public Property Documentos As New List(Of DocumentoCorteDTO)
    End Class

    Public Function Obtener() As ConfiguracionAgricolaDTO
        ' RANCHO is the default when the company has no configuration row yet. In that case the
        ' cutoff stays null and the counts cover all dates.
        Dim dto As New ConfiguracionAgricolaDTO With {.CostoArriba = "RANCHO"}
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT corte_agronline, COALESCE(usuario, ''), actualizado, costo_arriba FROM agr_configuracion WHERE empresa_id = @e", cn)
                cmd.Parameters.AddWithValue("@e", Sesion.EmpresaActivaId)
                Using rd = cmd.ExecuteReader()
                    If rd.Read() Then
                        ' Only the date part of the cutoff is kept.
                        dto.CorteAgronline = If(rd.IsDBNull(0), CType(Nothing, Date?), rd.GetDateTime(0).Date)
                        dto.Usuario = rd.GetString(1)
                        dto.Actualizado = If(rd.IsDBNull(2), CType(Nothing, Date?), rd.GetDateTime(2))
                        dto.CostoArriba = rd.GetString(3)
                    End If
                End Using
            End Using

            For Each t In Tablas
                ' The first two counts split the rows on or after the cutoff into imported and
                ' captured, while the max looks at imported rows regardless of the cutoff. A null
                ' origen would make NOT (...) null and FILTER would drop the row. The Replace
                ' below only works while its text matches Capturado exactly.
                Dim sql = $"SELECT count(*) FILTER (WHERE NOT {Capturado} AND (@corte::date IS NULL OR {t.Fecha}::date >= @corte::date)),
                                   count(*) FILTER (WHERE {Capturado} AND (@corte::date IS NULL OR {t.Fecha}::date >= @corte::date)),
                                   max({t.Fecha}::date) FILTER (WHERE NOT {Capturado})
                            FROM {t.Tabla} WHERE empresa_id = @e"
                ' Un origen nulo cuenta como importado.
                sql = sql.Replace("NOT (origen = 'captura' OR origen LIKE 'captura:%')", "NOT COALESCE((origen = 'captura' OR origen LIKE 'captura:%'), false)")
                Using cmd As New NpgsqlCommand(sql, cn)
                    cmd.Parameters.AddWithValue("@e", Sesion.EmpresaActivaId)
                    ' The parameter is typed explicitly as date, so @corte::date IS NULL still
                    ' works when the value is DBNull.
                    cmd.Parameters.Add(New NpgsqlParameter("@corte", NpgsqlTypes.NpgsqlDbType.Date) With {.Value = If(dto.CorteAgronline.HasValue, CType(dto.CorteAgronline.Value, Object), DBNull.Value)})
                    Using rd = cmd.ExecuteReader()
                        ' Aggregates without GROUP BY always return exactly one row, so the result
                        ' of Read is not checked.
                        rd.Read()
                        ' count returns bigint, so the value is read as Int64 and narrowed with
                        ' CInt.
                        dto.Documentos.Add(New DocumentoCorteDTO With {.Documento = t.Documento, .Importados = CInt(rd.GetInt64(0)), .Capturados = CInt(rd.GetInt64(1)),
                                                                       .UltimoImportado = If(rd.IsDBNull(2), CType(Nothing, Date?), rd.GetDateTime(2).Date)})
                    End Using
                End Using
            Next
        End Using
        Return dto
    End Function

    Public Function Guardar(req As ConfiguracionAgricolaDTO, usuario As String) As ConfiguracionAgricolaDTO
        If req Is Nothing Then Throw New InvalidOperationException("Falta la configuración.")
        ' A null cutoff is allowed and clears the stored one. Years before 2000 are rejected.
        If req.CorteAgronline.HasValue AndAlso req.CorteAgronline.Value.Year < 2000 Then Throw New InvalidOperationException("La fecha de corte no es válida.")
        ' An empty mode means "keep the current value": the insert falls back to RANCHO, and the
        ' update leaves costo_arriba unchanged.
        Dim costoArriba = If(req.CostoArriba, "").Trim().ToUpperInvariant()
        If costoArriba <> "" AndAlso costoArriba <> "RANCHO" AndAlso costoArriba <> "GLOBAL" Then
            Throw New InvalidOperationException("El costo por caja de arriba es RANCHO o GLOBAL.")
        End If
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' ON CONFLICT (empresa_id) needs a unique constraint on that column. corte_agronline
            ' and usuario are always overwritten, so sending no date clears the cutoff.
            Using cmd As New NpgsqlCommand("INSERT INTO agr_configuracion (empresa_id, corte_agronline, usuario, actualizado, costo_arriba) VALUES (@e, @c, @u, now(), COALESCE(NULLIF(@k, ''), 'RANCHO'))
                                            ON CONFLICT (empresa_id) DO UPDATE SET corte_agronline = excluded.corte_agronline, usuario = excluded.usuario, actualizado = now(),
                                            costo_arriba = CASE WHEN @k = '' THEN agr_configuracion.costo_arriba ELSE excluded.costo_arriba END", cn)
                cmd.Parameters.AddWithValue("@k", costoArriba)
                cmd.Parameters.AddWithValue("@e", Sesion.EmpresaActivaId)
                cmd.Parameters.Add(New NpgsqlParameter("@c", NpgsqlTypes.NpgsqlDbType.Date) With {.Value = If(req.CorteAgronline.HasValue, CType(req.CorteAgronline.Value.Date, Object), DBNull.Value)})
                ' A null user is stored as an empty string.
                cmd.Parameters.AddWithValue("@u", If(usuario, ""))
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' Rereads the row so the result carries the server-set actualizado timestamp and fresh
        ' counts.
        Return Obtener()
    End Function

End Module
