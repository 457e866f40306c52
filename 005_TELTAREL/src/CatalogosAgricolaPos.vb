' Reads and writes two per-company agricultural catalogs: work areas and expense concepts.
' Definicion turns the catalog type into the table, the usage subqueries and whether company and
' segment columns apply. Listar returns the whole catalog as a DataTable, with usage counts joined
' from grouped totals. Obtener returns one record through Leer, and Opciones gathers distinct
' company and segment values from areas. Guardar normalizes the name, rejects duplicates, refuses
' to rename records already in use, inserts or updates in one transaction, and then rereads the
' saved row. Every query is filtered by the active company id taken from Sesion.
Imports Npgsql

Public Module CatalogosAgricolaPos

    ' Catálogos simples del área agrícola: áreas y conceptos de gasto. Ambos se deduplican por
    ' nombre normalizado; áreas lleva compañía y segmento contable, conceptos es una lista plana.
    Public Const PermisoCatalogos As String = "agrCatalogos"

    ''' <summary>
    ''' Per-catalog settings used by the query builders below. Tabla, Usos and UsosAgrupados are
    ''' placed as text into the SQL, and ConCompania decides whether compania_pagadora and segmento
    ''' are read and written.
    ''' </summary>
    Private Class Def
        Public Tabla As String
        ''' <summary>
        ''' Correlated count subquery that expects the catalog row under the alias c. It counts the
        ''' referencing rows whose text equals the catalog name, ignoring case.
        ''' </summary>
        Public Usos As String
        Public ConCompania As Boolean
        Public Sustantivo As String
        ' Consulta agrupada (k = nombre en mayúsculas, n = usos) para el listado.
        Public UsosAgrupados As String
    End Class

    Private Function Definicion(tipo As String) As Def
        ' The type key accepts Nothing and any capitalization, so "Areas" and "AREAS" both select
        ' areas. Nothing and every other value reach Case Else and throw.
        Select Case If(tipo, "").ToLowerInvariant()
            Case "areas"
                Return New Def With {
                    .Tabla = "agr_areas_laborales",
                    .ConCompania = True,
                    .Sustantivo = "área laboral",
                    .Usos = "(SELECT count(*) FROM agr_asistencias s WHERE s.empresa_id = c.empresa_id AND upper(s.area) = upper(c.nombre))",
                    .UsosAgrupados = "SELECT upper(area) AS k, count(*) AS n FROM agr_asistencias WHERE empresa_id = @e GROUP BY 1"
                }
            Case "conceptos"
                Return New Def With {
                    .Tabla = "agr_conceptos_gasto",
                    .ConCompania = False,
                    .Sustantivo = "concepto de gasto",
                    .Usos = "(SELECT count(*) FROM agr_gastos_ciclo g WHERE g.empresa_id = c.empresa_id AND upper(g.concepto) = upper(c.nombre))",
                    .UsosAgrupados = "SELECT upper(concepto) AS k, count(*) AS n FROM agr_gastos_ciclo WHERE empresa_id = @e GROUP BY 1"
                }
            Case Else
                Throw New InvalidOperationException("Catálogo desconocido: " & tipo & " (areas o conceptos).")
        End Select
    End Function

    Public Class CatalogoAgricolaDTO
        Public Property Id As Integer
        Public Property Nombre As String = ""
        ' Compañía y segmento contable: sólo aplican a áreas; en conceptos van vacíos.
        Public Property Compania As String = ""
        Public Property Segmento As String = ""
        Public Property Comentarios As String = ""
        Public Property Activo As Boolean = True
        Public Property Usos As Integer
        ' True si el registro llegó de AgrOnline (etiqueta informativa, no bloquea la edición).
        Public Property Importado As Boolean
    End Class

    Private Function Leer(cn As NpgsqlConnection, tx As NpgsqlTransaction, d As Def, id As Integer) As CatalogoAgricolaDTO
        ' Conceptos has no company or segment columns, so two empty literals keep positions 2 and
        ' 3 the same for both catalogs. This lets the reader below use fixed ordinals.
        Dim col = If(d.ConCompania, "COALESCE(c.compania_pagadora, ''), COALESCE(c.segmento, '')", "'', ''")
        ' Importado is computed in SQL and is true only when origen starts with "agronline:". A
        ' null origen becomes an empty string and therefore reads as false.
        Using cmd As New NpgsqlCommand($"SELECT c.id, c.nombre, {col}, COALESCE(c.comentarios, ''), c.activo, {d.Usos}::int, COALESCE(c.origen, '') LIKE 'agronline:%'
                                         FROM {d.Tabla} c WHERE c.empresa_id = @e AND c.id = @id", cn, tx)
            cmd.Parameters.AddWithValue("@e", Sesion.EmpresaActivaId)
            cmd.Parameters.AddWithValue("@id", id)
            Using rd = cmd.ExecuteReader()
                ' The lookup also filters by company, so an id that belongs to another company is
                ' reported as not existing.
                If Not rd.Read() Then Throw New InvalidOperationException("No existe ese " & d.Sustantivo & ".")
                Return New CatalogoAgricolaDTO With {
                    .Id = rd.GetInt32(0), .Nombre = rd.GetString(1), .Compania = rd.GetString(2), .Segmento = rd.GetString(3),
                    .Comentarios = rd.GetString(4), .Activo = rd.GetBoolean(5), .Usos = rd.GetInt32(6), .Importado = rd.GetBoolean(7)
                }
            End Using
        End Using
    End Function

    Public Function Listar(tipo As String) As DataTable
        Dim d = Definicion(tipo)
        ' Tráelo TODO; el combo (escritorio/web) o el buscador (móvil) filtran en el cliente.
        Dim col = If(d.ConCompania, "COALESCE(c.compania_pagadora, '') AS compania, COALESCE(c.segmento, '') AS segmento, ", "")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Usage comes from one grouped query joined on the upper-cased name, and rows with no
            ' references get 0 through COALESCE. For example, a concept RIEGO with three gastos
            ' rows whose concepto is "riego" matches key RIEGO and shows 3.
            Using da As New NpgsqlDataAdapter($"SELECT c.id, c.nombre, {col}COALESCE(c.comentarios, '') AS comentarios, CASE WHEN c.activo THEN 'Sí' ELSE 'No' END AS activo,
                                                COALESCE(u.n, 0)::int AS usos, CASE WHEN COALESCE(c.origen, '') LIKE 'agronline:%' THEN 'AgrOnline' ELSE 'Capturado' END AS origen
                                              FROM {d.Tabla} c LEFT JOIN ({d.UsosAgrupados}) u ON u.k = upper(c.nombre)
                                              WHERE c.empresa_id = @e ORDER BY c.nombre", cn)
                da.SelectCommand.Parameters.AddWithValue("@e", Sesion.EmpresaActivaId)
                Dim dt As New DataTable()
                da.Fill(dt)
                Return dt
            End Using
        End Using
    End Function

    ''' <summary>Valores distintos de las dimensiones de áreas: compañía y segmento, para los
    ''' combos.</summary>
    Public Function Opciones() As Dictionary(Of String, List(Of String))
        ' Both keys are created up front, so callers get empty lists rather than missing keys when
        ' no area has those values.
        Dim res As New Dictionary(Of String, List(Of String)) From {{"companias", New List(Of String)}, {"segmentos", New List(Of String)}}
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            For Each par In {("companias", "compania_pagadora"), ("segmentos", "segmento")}
                ' Null and empty values are skipped. Values saved through Guardar are upper-cased,
                ' so they do not split by capitalization.
                Using cmd As New NpgsqlCommand($"SELECT DISTINCT {par.Item2} FROM agr_areas_laborales WHERE empresa_id = @e AND COALESCE({par.Item2}, '') <> '' ORDER BY 1", cn)
                    cmd.Parameters.AddWithValue("@e", Sesion.EmpresaActivaId)
                    Using rd = cmd.ExecuteReader()
                        While rd.Read() : res(par.Item1).Add(rd.GetString(0)) : End While
                    End Using
                End Using
            Next
        End Using
        Return res
    End Function

    Public Function Obtener(tipo As String, id As Integer) As CatalogoAgricolaDTO
        Dim d = Definicion(tipo)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' A single read needs no transaction, so Nothing is passed.
            Return Leer(cn, Nothing, d, id)
        End Using
    End Function

    Public Function Guardar(tipo As String, req As CatalogoAgricolaDTO) As CatalogoAgricolaDTO
        Dim d = Definicion(tipo)
        If req Is Nothing Then Throw New InvalidOperationException("Falta el " & d.Sustantivo & ".")
        ' El nombre se normaliza a MAYÚSCULAS: así no se duplica por capitalización.
        Dim nombre = If(req.Nombre, "").Trim().ToUpperInvariant()
        ' A null or whitespace-only name ends up empty here and is rejected.
        If nombre = "" Then Throw New InvalidOperationException("Falta el nombre del " & d.Sustantivo & ".")
        ' The name is cut to 80 characters after normalizing, and the duplicate check below uses
        ' the cut value.
        If nombre.Length > 80 Then nombre = nombre.Substring(0, 80)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                ' Unicidad dentro de la empresa: evita duplicar por capitalización al editar.
                Using chk As New NpgsqlCommand($"SELECT id FROM {d.Tabla} WHERE empresa_id = @e AND upper(nombre) = @n AND id <> @id", cn, tx)
                    chk.Parameters.AddWithValue("@e", Sesion.EmpresaActivaId)
                    chk.Parameters.AddWithValue("@n", nombre)
                    ' On an edit, excluding req.Id lets a record keep its own name. On an insert
                    ' with Id 0, only a row whose id is 0 would be excluded.
                    chk.Parameters.AddWithValue("@id", req.Id)
                    If chk.ExecuteScalar() IsNot Nothing Then Throw New InvalidOperationException("Ya existe el " & d.Sustantivo & " " & nombre & ".")
                End Using

                Dim id = req.Id
                ' Positive ids are edits, and zero or negative ids insert a new row. If the id is
                ' not found in this company, Leer throws before any update.
                If id > 0 Then
                    ' Renombrar un registro que ya tiene usos rompe la deduplicación y parte el histórico.
                    Dim act = Leer(cn, tx, d, id)
                    ' A change of capitalization alone compares equal and is allowed, and records
                    ' with zero usages can be renamed freely. Example: an area NORTE referenced by
                    ' 12 asistencias rows cannot become NORTE 2.
                    If act.Usos > 0 AndAlso Not String.Equals(act.Nombre, nombre, StringComparison.OrdinalIgnoreCase) Then
                        Throw New InvalidOperationException("El " & d.Sustantivo & " " & act.Nombre & " ya se usa en " & act.Usos.ToString("N0") & " renglones: no se renombra (se desactiva y se da de alta otro).")
                    End If
                    Using upd As New NpgsqlCommand($"UPDATE {d.Tabla} SET nombre = @n, comentarios = @co, activo = @a" & If(d.ConCompania, ", compania_pagadora = @cp, segmento = @sg", "") & " WHERE empresa_id = @e AND id = @id", cn, tx)
                        Parametros(upd, nombre, req, d)
                        upd.Parameters.AddWithValue("@id", id)
                        upd.ExecuteNonQuery()
                    End Using
                Else
                    ' New rows get origen 'captura'. Listar shows them as Capturado, and
                    ' ConfiguracionAgricolaPos counts them as captured.
                    Using ins As New NpgsqlCommand($"INSERT INTO {d.Tabla} (empresa_id, nombre, comentarios, activo" & If(d.ConCompania, ", compania_pagadora, segmento", "") & ", origen) VALUES (@e, @n, @co, @a" & If(d.ConCompania, ", @cp, @sg", "") & ", 'captura') RETURNING id", cn, tx)
                        Parametros(ins, nombre, req, d)
                        id = CInt(ins.ExecuteScalar())
                    End Using
                End If
                tx.Commit()
                ' Obtener opens a separate connection, so it must run after Commit. Before the
                ' commit it would not see the new row and would throw "No existe".
                Return Obtener(tipo, id)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Fills the parameters that the insert and the update share. Whitespace-only comments, company
    ''' or segment are stored as NULL. Company and segment are trimmed and upper-cased.
    ''' </summary>
    Private Sub Parametros(cmd As NpgsqlCommand, nombre As String, req As CatalogoAgricolaDTO, d As Def)
        cmd.Parameters.AddWithValue("@e", Sesion.EmpresaActivaId)
        cmd.Parameters.AddWithValue("@n", nombre)
        ' The Object casts give both branches of If a common type, so either DBNull or the trimmed
        ' text can be passed.
        cmd.Parameters.AddWithValue("@co", If(String.IsNullOrWhiteSpace(req.Comentarios), CType(DBNull.Value, Object), CType(req.Comentarios.Trim(), Object)))
        cmd.Parameters.AddWithValue("@a", req.Activo)
        If d.ConCompania Then
            cmd.Parameters.AddWithValue("@cp", If(String.IsNullOrWhiteSpace(req.Compania), CType(DBNull.Value, Object), CType(req.Compania.Trim().ToUpperInvariant(), Object)))
            cmd.Parameters.AddWithValue("@sg", If(String.IsNullOrWhiteSpace(req.Segmento), CType(DBNull.Value, Object), CType(req.Segmento.Trim().ToUpperInvariant(), Object)))
        End If
    End Sub

End Module
