' Reads and writes recruitment data in PostgreSQL through Npgsql: skills, a question bank,
' interviewers, per-position profiles with their skills and questions, vacancies, interviews and
' the file attached to an interview. Each public method opens its own connection from
' Conexion.ObtenerConexion, runs one parameterized statement and disposes everything through
' Using, so calls share no state and need no order. Skills, questions, interviewers, vacancies and
' interviews are saved by Id: above zero updates that row and returns the same Id, anything else
' inserts and returns the new id. Profiles and position links are upserted on their natural keys,
' and the interview file is written and read apart from the interview.
Imports Npgsql
Public Module RhReclutamientoPos

    ' ════════════ SKILLS ════════════
    Public Function ListarSkills(Optional filtro As String = "",
                                 Optional soloActivos As Boolean = False) As List(Of RhSkillDTO)
        ' Builds the skill catalog list. An empty filter matches every row; otherwise it matches
        ' case-insensitively anywhere in clave or nombre through ILIKE. With soloActivos False the
        ' NOT @soloActivos test is true and inactive rows are kept. Results list active skills
        ' first, then by name.
        Dim l As New List(Of RhSkillDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT id, clave, nombre, tipo, documento_tipo_id, activo FROM rh_skills WHERE (@f = '' OR clave ILIKE '%' || @f || '%' OR nombre ILIKE '%' || @f || '%')   AND (NOT @soloActivos OR activo) ORDER BY activo DESC, nombre", cn)
                ' If turns a Nothing filter into an empty string, and Trim makes a filter of only
                ' spaces count as empty, so it hits the @f = '' branch and returns all rows.
                cmd.Parameters.AddWithValue("@f", If(filtro, "").Trim())
                cmd.Parameters.AddWithValue("@soloActivos", soloActivos)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        l.Add(New RhSkillDTO With {
                            .Id = rd.GetInt32(0), .Clave = rd.GetString(1), .Nombre = rd.GetString(2),
                            .Tipo = rd.GetString(3),
                            .DocumentoTipoId = If(rd.IsDBNull(4), CType(Nothing, Integer?), rd.GetInt32(4)),
                            .Activo = rd.GetBoolean(5)})
                    End While
                End Using
            End Using
        End Using
        Return l
    End Function

    ''' <summary>
    ''' Id &gt; 0 updates the existing skill and returns that same Id; Id 0 or negative inserts. An
    ''' update whose Id matches no row changes nothing and still returns the given Id.
    ''' </summary>
    Public Function GuardarSkill(dto As RhSkillDTO) As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            If dto.Id > 0 Then
                Using cmd As New NpgsqlCommand("UPDATE rh_skills SET clave=@c, nombre=@n, tipo=@t, documento_tipo_id=@d, activo=@a, updated_at=CURRENT_TIMESTAMP WHERE id=@id", cn)
                    ' The update and the insert both take their values from ParametrosSkill, so
                    ' the parameter names in the two SQL texts must stay the same.
                    ParametrosSkill(cmd, dto)
                    cmd.Parameters.AddWithValue("@id", dto.Id)
                    cmd.ExecuteNonQuery()
                End Using
                Return dto.Id
            End If
            Using cmd As New NpgsqlCommand("INSERT INTO rh_skills (clave, nombre, tipo, documento_tipo_id, activo) VALUES (@c, @n, @t, @d, @a) RETURNING id", cn)
                ParametrosSkill(cmd, dto)
                ' RETURNING id makes the insert yield the generated key, which ExecuteScalar reads
                ' as the single value and Convert.ToInt32 turns into the result.
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Binds the skill fields shared by insert and update. Clave and nombre are trimmed and Nothing
    ''' becomes an empty string; tipo only gets the Nothing-to-empty step and is not trimmed.
    ''' </summary>
    Private Sub ParametrosSkill(cmd As NpgsqlCommand, dto As RhSkillDTO)
        cmd.Parameters.AddWithValue("@c", If(dto.Clave, "").Trim())
        cmd.Parameters.AddWithValue("@n", If(dto.Nombre, "").Trim())
        cmd.Parameters.AddWithValue("@t", If(dto.Tipo, ""))
        ' A missing document type is sent as DBNull.Value so the column is stored as NULL; the
        ' value is boxed to Object so both branches of If have one type.
        cmd.Parameters.AddWithValue("@d", If(dto.DocumentoTipoId.HasValue, CType(dto.DocumentoTipoId.Value, Object), DBNull.Value))
        cmd.Parameters.AddWithValue("@a", dto.Activo)
    End Sub

    ' ════════════ BANCO DE PREGUNTAS ════════════
    Public Function ListarPreguntas(Optional filtro As String = "",
                                    Optional soloActivas As Boolean = False) As List(Of RhPreguntaDTO)
        ' Lists the question bank. The filter matches text or category in any case, and rows come
        ' active first, then by category, then by orden, with id last so questions of equal orden
        ' keep a fixed order.
        Dim l As New List(Of RhPreguntaDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT id, texto, tipo, categoria, general, renglones, orden, skill_id, activo FROM rh_preguntas WHERE (@f = '' OR texto ILIKE '%' || @f || '%' OR categoria ILIKE '%' || @f || '%')   AND (NOT @soloActivas OR activo) ORDER BY activo DESC, categoria, orden, id", cn)
                cmd.Parameters.AddWithValue("@f", If(filtro, "").Trim())
                cmd.Parameters.AddWithValue("@soloActivas", soloActivas)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        l.Add(New RhPreguntaDTO With {
                            .Id = rd.GetInt32(0), .Texto = rd.GetString(1), .Tipo = rd.GetString(2),
                            .Categoria = rd.GetString(3), .General = rd.GetBoolean(4),
                            .Renglones = rd.GetInt16(5), .Orden = rd.GetInt32(6),
                            .SkillId = If(rd.IsDBNull(7), CType(Nothing, Integer?), rd.GetInt32(7)),
                            .Activo = rd.GetBoolean(8)})
                    End While
                End Using
            End Using
        End Using
        Return l
    End Function

    ''' <summary>
    ''' Same save rule as GuardarSkill: a positive Id updates and returns that Id, anything else
    ''' inserts and returns the key from RETURNING.
    ''' </summary>
    Public Function GuardarPregunta(dto As RhPreguntaDTO) As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            If dto.Id > 0 Then
                Using cmd As New NpgsqlCommand("UPDATE rh_preguntas SET texto=@x, tipo=@t, categoria=@c, general=@g, renglones=@r, orden=@o, skill_id=@s, activo=@a, updated_at=CURRENT_TIMESTAMP WHERE id=@id", cn)
                    ParametrosPregunta(cmd, dto)
                    cmd.Parameters.AddWithValue("@id", dto.Id)
                    cmd.ExecuteNonQuery()
                End Using
                Return dto.Id
            End If
            Using cmd As New NpgsqlCommand("INSERT INTO rh_preguntas (texto, tipo, categoria, general, renglones, orden, skill_id, activo) VALUES (@x, @t, @c, @g, @r, @o, @s, @a) RETURNING id", cn)
                ParametrosPregunta(cmd, dto)
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Binds question fields shared by insert and update. Only texto is trimmed; tipo and categoria
    ''' are stored as given, with Nothing turned into an empty string.
    ''' </summary>
    Private Sub ParametrosPregunta(cmd As NpgsqlCommand, dto As RhPreguntaDTO)
        cmd.Parameters.AddWithValue("@x", If(dto.Texto, "").Trim())
        cmd.Parameters.AddWithValue("@t", If(dto.Tipo, ""))
        cmd.Parameters.AddWithValue("@c", If(dto.Categoria, ""))
        cmd.Parameters.AddWithValue("@g", dto.General)
        ' Math.Max keeps at least one line of answer space: Renglones 0 or -2 is stored as 1,
        ' while 4 stays 4. The result is converted to Int16 for the column.
        cmd.Parameters.AddWithValue("@r", CType(Math.Max(1, dto.Renglones), Int16))
        cmd.Parameters.AddWithValue("@o", dto.Orden)
        ' A question with no linked skill stores NULL in skill_id.
        cmd.Parameters.AddWithValue("@s", If(dto.SkillId.HasValue, CType(dto.SkillId.Value, Object), DBNull.Value))
        cmd.Parameters.AddWithValue("@a", dto.Activo)
    End Sub

    ' ════════════ ENTREVISTADORES ════════════
    Public Function ListarEntrevistadores(Optional soloActivos As Boolean = False) As List(Of RhEntrevistadorDTO)
        ' Lists interviewers without text filtering, active ones first and then by name. COALESCE
        ' turns a NULL cargo into an empty string so GetString(2) can read every row.
        Dim l As New List(Of RhEntrevistadorDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT id, nombre, COALESCE(cargo,''), activo FROM rh_entrevistadores WHERE (NOT @soloActivos OR activo) ORDER BY activo DESC, nombre", cn)
                cmd.Parameters.AddWithValue("@soloActivos", soloActivos)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        l.Add(New RhEntrevistadorDTO With {.Id = rd.GetInt32(0), .Nombre = rd.GetString(1),
                                                           .Cargo = rd.GetString(2), .Activo = rd.GetBoolean(3)})
                    End While
                End Using
            End Using
        End Using
        Return l
    End Function

    ''' <summary>
    ''' Positive Id updates nombre, cargo and activo and returns that Id; otherwise it inserts and
    ''' returns the new key. Only nombre is trimmed.
    ''' </summary>
    Public Function GuardarEntrevistador(dto As RhEntrevistadorDTO) As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            If dto.Id > 0 Then
                Using cmd As New NpgsqlCommand("UPDATE rh_entrevistadores SET nombre=@n, cargo=@c, activo=@a WHERE id=@id", cn)
                    cmd.Parameters.AddWithValue("@n", If(dto.Nombre, "").Trim())
                    cmd.Parameters.AddWithValue("@c", If(dto.Cargo, ""))
                    cmd.Parameters.AddWithValue("@a", dto.Activo)
                    cmd.Parameters.AddWithValue("@id", dto.Id)
                    cmd.ExecuteNonQuery()
                End Using
                Return dto.Id
            End If
            Using cmd As New NpgsqlCommand("INSERT INTO rh_entrevistadores (nombre, cargo, activo) VALUES (@n, @c, @a) RETURNING id", cn)
                cmd.Parameters.AddWithValue("@n", If(dto.Nombre, "").Trim())
                cmd.Parameters.AddWithValue("@c", If(dto.Cargo, ""))
                cmd.Parameters.AddWithValue("@a", dto.Activo)
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ' ════════════ PERFIL DE PUESTO ════════════
    Public Function ObtenerPerfil(puestoId As Integer) As RhPuestoPerfilDTO
        ' Loads the profile of one position, matched by puesto_id. Mision and funciones go through
        ' COALESCE so NULLs read as empty strings, and edad_maxima stays an optional value.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT id, puesto_id, COALESCE(mision,''), COALESCE(funciones,''), escolaridad_min, experiencia_meses, edad_minima, edad_maxima, riesgo FROM rh_puesto_perfil WHERE puesto_id=@p", cn)
                cmd.Parameters.AddWithValue("@p", puestoId)
                Using rd = cmd.ExecuteReader()
                    ' With no stored profile, it returns a new DTO that carries only PuestoId, so
                    ' callers get a blank profile for that position instead of Nothing. The DTO's
                    ' Id is left at its default.
                    If Not rd.Read() Then Return New RhPuestoPerfilDTO With {.PuestoId = puestoId}
                    Return New RhPuestoPerfilDTO With {.Id = rd.GetInt32(0), .PuestoId = rd.GetInt32(1),
                                                       .Mision = rd.GetString(2), .Funciones = rd.GetString(3),
                                                       .EscolaridadMin = rd.GetString(4),
                                                       .ExperienciaMeses = rd.GetInt32(5),
                                                       .EdadMinima = rd.GetInt32(6),
                                                       .EdadMaxima = If(rd.IsDBNull(7), CType(Nothing, Integer?), rd.GetInt32(7)),
                                                       .Riesgo = rd.GetString(8)}
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Saves the profile by puesto_id and ignores dto.Id. ON CONFLICT (puesto_id) turns a second
    ''' save for the same position into an update of every field, and RETURNING gives the row's id
    ''' in both cases, so the first save and each later one return the same id.
    ''' </summary>
    Public Function GuardarPerfil(dto As RhPuestoPerfilDTO) As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("INSERT INTO rh_puesto_perfil (puesto_id, mision, funciones, escolaridad_min, experiencia_meses, edad_minima, edad_maxima, riesgo) VALUES (@p, @m, @f, @e, @x, @n, @mx, @r) ON CONFLICT (puesto_id) DO UPDATE SET mision=EXCLUDED.mision, funciones=EXCLUDED.funciones, escolaridad_min=EXCLUDED.escolaridad_min, experiencia_meses=EXCLUDED.experiencia_meses, edad_minima=EXCLUDED.edad_minima, edad_maxima=EXCLUDED.edad_maxima, riesgo=EXCLUDED.riesgo, updated_at=CURRENT_TIMESTAMP RETURNING id", cn)
                cmd.Parameters.AddWithValue("@p", dto.PuestoId)
                cmd.Parameters.AddWithValue("@m", If(dto.Mision, ""))
                cmd.Parameters.AddWithValue("@f", If(dto.Funciones, ""))
                cmd.Parameters.AddWithValue("@e", If(dto.EscolaridadMin, ""))
                cmd.Parameters.AddWithValue("@x", dto.ExperienciaMeses)
                cmd.Parameters.AddWithValue("@n", dto.EdadMinima)
                ' An empty EdadMaxima is stored as NULL, which ObtenerPerfil reads back as an
                ' empty value.
                cmd.Parameters.AddWithValue("@mx", If(dto.EdadMaxima.HasValue, CType(dto.EdadMaxima.Value, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@r", If(dto.Riesgo, ""))
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ' ════════════ SKILLS QUE ASISTE UN PUESTO ════════════
    Public Function ListarSkillsDePuesto(puestoId As Integer) As List(Of RhPuestoSkillDTO)
        ' Lists the skills assigned to a position, with the skill name taken from rh_skills
        ' through an inner join. Indispensable skills come first, then by orden, then by name.
        ' Inactive skills are not filtered out.
        Dim l As New List(Of RhPuestoSkillDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT ps.id, ps.puesto_id, ps.skill_id, s.nombre, ps.nivel_requerido, ps.indispensable, ps.orden FROM rh_puesto_skill ps JOIN rh_skills s ON s.id = ps.skill_id WHERE ps.puesto_id=@p ORDER BY ps.indispensable DESC, ps.orden, s.nombre", cn)
                cmd.Parameters.AddWithValue("@p", puestoId)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        l.Add(New RhPuestoSkillDTO With {.Id = rd.GetInt32(0), .PuestoId = rd.GetInt32(1),
                                                         .SkillId = rd.GetInt32(2), .SkillNombre = rd.GetString(3),
                                                         .NivelRequerido = rd.GetInt16(4),
                                                         .Indispensable = rd.GetBoolean(5), .Orden = rd.GetInt32(6)})
                    End While
                End Using
            End Using
        End Using
        Return l
    End Function

    ''' <summary>
    ''' Adds a skill to a position or changes it. The pair (puesto_id, skill_id) is the conflict
    ''' key, so assigning a skill the position already has updates its level, indispensable flag and
    ''' orden instead of adding a second row.
    ''' </summary>
    Public Sub AsignarSkill(dto As RhPuestoSkillDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("INSERT INTO rh_puesto_skill (puesto_id, skill_id, nivel_requerido, indispensable, orden) VALUES (@p, @s, @n, @i, @o) ON CONFLICT (puesto_id, skill_id) DO UPDATE SET nivel_requerido=EXCLUDED.nivel_requerido, indispensable=EXCLUDED.indispensable, orden=EXCLUDED.orden", cn)
                cmd.Parameters.AddWithValue("@p", dto.PuestoId)
                cmd.Parameters.AddWithValue("@s", dto.SkillId)
                ' NivelRequerido is converted to Int16, the same width ListarSkillsDePuesto reads
                ' it back with.
                cmd.Parameters.AddWithValue("@n", CType(dto.NivelRequerido, Int16))
                cmd.Parameters.AddWithValue("@i", dto.Indispensable)
                cmd.Parameters.AddWithValue("@o", dto.Orden)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Removes only the link between the position and the skill; the skill stays in the catalog.
    ''' When no such link exists the delete affects no rows.
    ''' </summary>
    Public Sub QuitarSkill(puestoId As Integer, skillId As Integer)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("DELETE FROM rh_puesto_skill WHERE puesto_id=@p AND skill_id=@s", cn)
                cmd.Parameters.AddWithValue("@p", puestoId)
                cmd.Parameters.AddWithValue("@s", skillId)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' ════════════ PREGUNTAS DE PUESTO ════════════
    Public Function ListarPreguntasDePuesto(puestoId As Integer) As List(Of RhPuestoPreguntaDTO)
        ' Builds the question list for a position from two sources. The first query gives
        ' questions explicitly assigned to it, only while active, with the link's id and orden.
        ' The second adds every active general question not already assigned, with Id 0 and the
        ' question's own orden. ORDER BY 5, 3 sorts by orden, then by question id. For example,
        ' assigned question 7 with orden 2 plus unassigned general question 3 with orden 1 yields
        ' 3 first, with Id 0, and then 7.
        Dim l As New List(Of RhPuestoPreguntaDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The NOT IN check stops a general question that also has an explicit link from
            ' appearing twice; it then shows once, with the link's orden. @p also fills the
            ' puesto_id column of the general rows.
            Using cmd As New NpgsqlCommand("SELECT pp.id, pp.puesto_id, pp.pregunta_id, p.texto, pp.orden FROM rh_puesto_pregunta pp JOIN rh_preguntas p ON p.id = pp.pregunta_id WHERE pp.puesto_id=@p AND p.activo UNION ALL SELECT 0, @p, p.id, p.texto, p.orden FROM rh_preguntas p WHERE p.general AND p.activo AND p.id NOT IN (SELECT pregunta_id FROM rh_puesto_pregunta WHERE puesto_id=@p) ORDER BY 5, 3", cn)
                cmd.Parameters.AddWithValue("@p", puestoId)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        l.Add(New RhPuestoPreguntaDTO With {.Id = rd.GetInt32(0), .PuestoId = rd.GetInt32(1),
                                                            .PreguntaId = rd.GetInt32(2),
                                                            .PreguntaTexto = rd.GetString(3),
                                                            .Orden = rd.GetInt32(4)})
                    End While
                End Using
            End Using
        End Using
        Return l
    End Function

    ''' <summary>
    ''' Links a question to a position or, if the pair already exists, only changes its orden.
    ''' Assigning a general question this way gives it a real link, so ListarPreguntasDePuesto then
    ''' shows it with a non-zero Id and this orden.
    ''' </summary>
    Public Sub AsignarPregunta(puestoId As Integer, preguntaId As Integer, orden As Integer)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("INSERT INTO rh_puesto_pregunta (puesto_id, pregunta_id, orden) VALUES (@p, @q, @o) ON CONFLICT (puesto_id, pregunta_id) DO UPDATE SET orden=EXCLUDED.orden", cn)
                cmd.Parameters.AddWithValue("@p", puestoId)
                cmd.Parameters.AddWithValue("@q", preguntaId)
                cmd.Parameters.AddWithValue("@o", orden)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Deletes the explicit link only. If the question is general and active it still appears in
    ''' ListarPreguntasDePuesto, now with Id 0 and its own orden.
    ''' </summary>
    Public Sub QuitarPregunta(puestoId As Integer, preguntaId As Integer)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("DELETE FROM rh_puesto_pregunta WHERE puesto_id=@p AND pregunta_id=@q", cn)
                cmd.Parameters.AddWithValue("@p", puestoId)
                cmd.Parameters.AddWithValue("@q", preguntaId)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' ════════════ VACANTES ════════════
    Public Function ListarVacantes(Optional soloAbiertas As Boolean = True,
                                   Optional desde As Date? = Nothing,
                                   Optional hasta As Date? = Nothing) As List(Of RhVacanteDTO)
        ' Lists vacancies, newest opening date first. With soloAbiertas True (the default) a
        ' vacancy counts as open only when activo is true and fecha_cierre is NULL; estado is not
        ' checked. desde and hasta are inclusive bounds on fecha_apertura, and each is skipped
        ' when Nothing. LEFT JOINs keep vacancies whose position or branch row is missing, with
        ' empty names. The last column counts that vacancy's active interviews.
        Dim l As New List(Of RhVacanteDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The ::date casts give the NULL parameters a type PostgreSQL can compare with, and
            ' they drop any time of day: hasta of the 10th at 15:00 still includes an opening on
            ' the 10th.
            Using cmd As New NpgsqlCommand("SELECT v.id, v.puesto_id, COALESCE(p.descripcion,''), v.sucursal_id, COALESCE(s.nombre,''), v.plazas, v.fecha_apertura, v.fecha_cierre, COALESCE(v.motivo,''), COALESCE(v.solicita,''), v.estado, COALESCE(v.observaciones,''), v.activo, (SELECT COUNT(*) FROM rh_entrevistas e WHERE e.vacante_id = v.id AND e.activo) FROM rh_vacantes v LEFT JOIN nom_puestos p ON p.id = v.puesto_id LEFT JOIN sis_sucursales s ON s.id = v.sucursal_id WHERE (NOT @soloAbiertas OR (v.activo AND v.fecha_cierre IS NULL))   AND (@desde::date IS NULL OR v.fecha_apertura >= @desde::date)   AND (@hasta::date IS NULL OR v.fecha_apertura <= @hasta::date) ORDER BY v.fecha_apertura DESC, v.id DESC", cn)
                cmd.Parameters.AddWithValue("@soloAbiertas", soloAbiertas)
                cmd.Parameters.AddWithValue("@desde", If(desde.HasValue, CType(desde.Value, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@hasta", If(hasta.HasValue, CType(hasta.Value, Object), DBNull.Value))
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        l.Add(New RhVacanteDTO With {
                            .Id = rd.GetInt32(0), .PuestoId = rd.GetInt32(1), .PuestoNombre = rd.GetString(2),
                            .SucursalId = If(rd.IsDBNull(3), CType(Nothing, Integer?), rd.GetInt32(3)),
                            .SucursalNombre = rd.GetString(4), .Plazas = rd.GetInt32(5),
                            .FechaApertura = rd.GetDateTime(6),
                            .FechaCierre = If(rd.IsDBNull(7), CType(Nothing, Date?), rd.GetDateTime(7)),
                            .Motivo = rd.GetString(8), .Solicita = rd.GetString(9), .Estado = rd.GetString(10),
                            .Observaciones = rd.GetString(11), .Activo = rd.GetBoolean(12),
                            .Entrevistas = Convert.ToInt32(rd.GetInt64(13))})
                    End While
                End Using
            End Using
        End Using
        Return l
    End Function

    ''' <summary>
    ''' Same Id rule as the other saves: Id &gt; 0 updates and returns that Id, anything else
    ''' inserts and returns the new key.
    ''' </summary>
    Public Function GuardarVacante(dto As RhVacanteDTO) As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            If dto.Id > 0 Then
                Using cmd As New NpgsqlCommand("UPDATE rh_vacantes SET puesto_id=@p, sucursal_id=@s, plazas=@pl, fecha_apertura=@fa, fecha_cierre=@fc, motivo=@m, solicita=@so, estado=@e, observaciones=@o, activo=@a, usuario_id=@u, usuario=@un, updated_at=CURRENT_TIMESTAMP WHERE id=@id", cn)
                    ParametrosVacante(cmd, dto)
                    cmd.Parameters.AddWithValue("@id", dto.Id)
                    cmd.ExecuteNonQuery()
                End Using
                Return dto.Id
            End If
            Using cmd As New NpgsqlCommand("INSERT INTO rh_vacantes (puesto_id, sucursal_id, plazas, fecha_apertura, fecha_cierre, motivo, solicita, estado, observaciones, activo, usuario_id, usuario) VALUES (@p, @s, @pl, @fa, @fc, @m, @so, @e, @o, @a, @u, @un) RETURNING id", cn)
                ParametrosVacante(cmd, dto)
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Binds vacancy fields for insert and update, filling defaults. Plazas below 1 becomes 1. An
    ''' unset FechaApertura (the default Date) becomes today. A blank or whitespace Estado becomes
    ''' ABIERTA.
    ''' </summary>
    Private Sub ParametrosVacante(cmd As NpgsqlCommand, dto As RhVacanteDTO)
        cmd.Parameters.AddWithValue("@p", dto.PuestoId)
        cmd.Parameters.AddWithValue("@s", If(dto.SucursalId.HasValue, CType(dto.SucursalId.Value, Object), DBNull.Value))
        cmd.Parameters.AddWithValue("@pl", Math.Max(1, dto.Plazas))
        cmd.Parameters.AddWithValue("@fa", If(dto.FechaApertura = Nothing, Date.Today, dto.FechaApertura))
        cmd.Parameters.AddWithValue("@fc", If(dto.FechaCierre.HasValue, CType(dto.FechaCierre.Value, Object), DBNull.Value))
        cmd.Parameters.AddWithValue("@m", If(dto.Motivo, ""))
        cmd.Parameters.AddWithValue("@so", If(dto.Solicita, ""))
        cmd.Parameters.AddWithValue("@e", If(String.IsNullOrWhiteSpace(dto.Estado), "ABIERTA", dto.Estado))
        cmd.Parameters.AddWithValue("@o", If(dto.Observaciones, ""))
        cmd.Parameters.AddWithValue("@a", dto.Activo)
        ' The current session user is written on every insert and every update, so usuario_id and
        ' usuario name whoever saved last. Without a session the id is NULL and the name empty.
        cmd.Parameters.AddWithValue("@u", If(Sesion.Actual IsNot Nothing, CType(Sesion.Actual.UsuarioActualID, Object), DBNull.Value))
        cmd.Parameters.AddWithValue("@un", If(Sesion.Actual IsNot Nothing, Sesion.Actual.NombreUsuarioActual, ""))
    End Sub

    ' ════════════ ENTREVISTAS ════════════
    Public Function ListarEntrevistas(Optional vacanteId As Integer = 0,
                                      Optional filtro As String = "",
                                      Optional soloActivas As Boolean = True) As List(Of RhEntrevistaDTO)
        ' Lists interviews, newest date first. vacanteId 0 means every vacancy; the text filter
        ' matches only the candidate name; soloActivas defaults to True. Only the file's name and
        ' size are read, with 0 when there is none; the file contents are loaded separately by
        ' ObtenerArchivo.
        Dim l As New List(Of RhEntrevistaDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT e.id, e.vacante_id, e.puesto_id, COALESCE(p.descripcion,''), e.sucursal_id, COALESCE(s.nombre,''), e.candidato, COALESCE(e.telefono,''), COALESCE(e.residencia,''), COALESCE(e.escolaridad,''), e.expectativa_salarial, e.fecha, COALESCE(e.entrevistador,''), e.estado, COALESCE(e.recomendacion,''), COALESCE(e.observaciones,''), COALESCE(e.archivo_nombre,''), COALESCE(e.archivo_bytes,0), e.empleado_id, e.activo FROM rh_entrevistas e LEFT JOIN nom_puestos p ON p.id = e.puesto_id LEFT JOIN sis_sucursales s ON s.id = e.sucursal_id WHERE (@v = 0 OR e.vacante_id = @v)   AND (@f = '' OR e.candidato ILIKE '%' || @f || '%')   AND (NOT @soloActivas OR e.activo) ORDER BY e.fecha DESC, e.id DESC", cn)
                cmd.Parameters.AddWithValue("@v", vacanteId)
                cmd.Parameters.AddWithValue("@f", If(filtro, "").Trim())
                cmd.Parameters.AddWithValue("@soloActivas", soloActivas)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        l.Add(New RhEntrevistaDTO With {
                            .Id = rd.GetInt32(0),
                            .VacanteId = If(rd.IsDBNull(1), CType(Nothing, Integer?), rd.GetInt32(1)),
                            .PuestoId = rd.GetInt32(2), .PuestoNombre = rd.GetString(3),
                            .SucursalId = If(rd.IsDBNull(4), CType(Nothing, Integer?), rd.GetInt32(4)),
                            .SucursalNombre = rd.GetString(5), .Candidato = rd.GetString(6),
                            .Telefono = rd.GetString(7), .Residencia = rd.GetString(8),
                            .Escolaridad = rd.GetString(9),
                            .ExpectativaSalarial = If(rd.IsDBNull(10), CType(Nothing, Decimal?), rd.GetDecimal(10)),
                            .Fecha = rd.GetDateTime(11), .Entrevistador = rd.GetString(12),
                            .Estado = rd.GetString(13), .Recomendacion = rd.GetString(14),
                            .Observaciones = rd.GetString(15), .ArchivoNombre = rd.GetString(16),
                            .ArchivoBytes = rd.GetInt32(17),
                            .EmpleadoId = If(rd.IsDBNull(18), CType(Nothing, Integer?), rd.GetInt32(18)),
                            .Activo = rd.GetBoolean(19)})
                    End While
                End Using
            End Using
        End Using
        Return l
    End Function

    ''' <summary>
    ''' Positive Id updates the interview and returns that Id; otherwise it inserts and returns the
    ''' new key. Neither statement writes the archivo columns, so saving an interview keeps any file
    ''' stored by GuardarArchivo.
    ''' </summary>
    Public Function GuardarEntrevista(dto As RhEntrevistaDTO) As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            If dto.Id > 0 Then
                Using cmd As New NpgsqlCommand("UPDATE rh_entrevistas SET vacante_id=@v, puesto_id=@p, sucursal_id=@s, candidato=@c, telefono=@t, residencia=@r, escolaridad=@es, expectativa_salarial=@x, fecha=@f, entrevistador=@en, estado=@e, recomendacion=@rc, observaciones=@o, empleado_id=@emp, activo=@a, usuario_id=@u, usuario=@un, updated_at=CURRENT_TIMESTAMP WHERE id=@id", cn)
                    ParametrosEntrevista(cmd, dto)
                    cmd.Parameters.AddWithValue("@id", dto.Id)
                    cmd.ExecuteNonQuery()
                End Using
                Return dto.Id
            End If
            Using cmd As New NpgsqlCommand("INSERT INTO rh_entrevistas (vacante_id, puesto_id, sucursal_id, candidato, telefono, residencia, escolaridad, expectativa_salarial, fecha, entrevistador, estado, recomendacion, observaciones, empleado_id, activo, usuario_id, usuario) VALUES (@v, @p, @s, @c, @t, @r, @es, @x, @f, @en, @e, @rc, @o, @emp, @a, @u, @un) RETURNING id", cn)
                ParametrosEntrevista(cmd, dto)
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Binds interview fields for insert and update. VacanteId, SucursalId and EmpleadoId are
    ''' stored as NULL when empty or not above zero: VacanteId 0 gives NULL, 12 gives 12. An unset
    ''' Fecha becomes today and a blank Estado becomes PROGRAMADA. Only the candidate name is
    ''' trimmed.
    ''' </summary>
    Private Sub ParametrosEntrevista(cmd As NpgsqlCommand, dto As RhEntrevistaDTO)
        cmd.Parameters.AddWithValue("@v", If(dto.VacanteId.HasValue AndAlso dto.VacanteId.Value > 0, CType(dto.VacanteId.Value, Object), DBNull.Value))
        cmd.Parameters.AddWithValue("@p", dto.PuestoId)
        cmd.Parameters.AddWithValue("@s", If(dto.SucursalId.HasValue AndAlso dto.SucursalId.Value > 0, CType(dto.SucursalId.Value, Object), DBNull.Value))
        cmd.Parameters.AddWithValue("@c", If(dto.Candidato, "").Trim())
        cmd.Parameters.AddWithValue("@t", If(dto.Telefono, ""))
        cmd.Parameters.AddWithValue("@r", If(dto.Residencia, ""))
        cmd.Parameters.AddWithValue("@es", If(dto.Escolaridad, ""))
        cmd.Parameters.AddWithValue("@x", If(dto.ExpectativaSalarial.HasValue, CType(dto.ExpectativaSalarial.Value, Object), DBNull.Value))
        cmd.Parameters.AddWithValue("@f", If(dto.Fecha = Nothing, Date.Today, dto.Fecha))
        cmd.Parameters.AddWithValue("@en", If(dto.Entrevistador, ""))
        cmd.Parameters.AddWithValue("@e", If(String.IsNullOrWhiteSpace(dto.Estado), "PROGRAMADA", dto.Estado))
        cmd.Parameters.AddWithValue("@rc", If(dto.Recomendacion, ""))
        cmd.Parameters.AddWithValue("@o", If(dto.Observaciones, ""))
        cmd.Parameters.AddWithValue("@emp", If(dto.EmpleadoId.HasValue AndAlso dto.EmpleadoId.Value > 0, CType(dto.EmpleadoId.Value, Object), DBNull.Value))
        cmd.Parameters.AddWithValue("@a", dto.Activo)
        ' As with vacancies, the session user is written on each save and is NULL with an empty
        ' name when no session exists.
        cmd.Parameters.AddWithValue("@u", If(Sesion.Actual IsNot Nothing, CType(Sesion.Actual.UsuarioActualID, Object), DBNull.Value))
        cmd.Parameters.AddWithValue("@un", If(Sesion.Actual IsNot Nothing, Sesion.Actual.NombreUsuarioActual, ""))
    End Sub

    ' ════════════ ARCHIVO (solicitud) ════════════
    Public Sub GuardarArchivo(entrevistaId As Integer, nombre As String, contenido As Byte())
        ' Stores an application file on an interview in one update: the bytes, the given name
        ' (Nothing becomes empty), the length and a lowercase hex SHA-256 of the contents. A
        ' contenido of Nothing makes ComputeHash throw before the update runs. An entrevistaId
        ' with no row updates nothing.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim hash As String
            Using sha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
                ' ToLowerInvariant makes the stored hash lowercase whatever case
                ' Net48Compat.ToHexString returns, so equal files always give the same hash text.
                hash = Net48Compat.ToHexString(sha.ComputeHash(contenido)).ToLowerInvariant()
            End Using
            Using cmd As New NpgsqlCommand("UPDATE rh_entrevistas SET archivo_blob=@b, archivo_nombre=@n, archivo_bytes=@t, hash_sha256=@h, updated_at=CURRENT_TIMESTAMP WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@b", contenido)
                cmd.Parameters.AddWithValue("@n", If(nombre, ""))
                cmd.Parameters.AddWithValue("@t", contenido.Length)
                cmd.Parameters.AddWithValue("@h", hash)
                cmd.Parameters.AddWithValue("@id", entrevistaId)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns the stored file bytes of an interview, or Nothing when the file is absent.
    ''' </summary>
    Public Function ObtenerArchivo(entrevistaId As Integer) As Byte()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT archivo_blob FROM rh_entrevistas WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", entrevistaId)
                Dim r = cmd.ExecuteScalar()
                ' ExecuteScalar gives Nothing when no interview has that id, and DBNull when the
                ' row exists but holds no file; both are treated as having no file.
                If r Is Nothing OrElse IsDBNull(r) Then Return Nothing
                Return CType(r, Byte())
            End Using
        End Using
    End Function

End Module
