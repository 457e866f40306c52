' Reads and writes the catalog of incidence types in rh_incidencia_tipos, and each call opens its
' own connection from Conexion.ObtenerConexion. Listar turns the filtered rows into DTOs. Guardar
' checks the required fields, normalizes the key and rejects a key that another row already uses.
' It then inserts or updates depending on the DTO's Id, and logs the change through Bitacora.
' CambiarActivo only flips the active flag and logs it.
Imports Npgsql

Public Module RhIncidenciaTiposPos

    ''' <summary>
    ''' An empty filter returns every row. Otherwise a row matches when its clave or nombre contains
    ''' the text, ignoring case. soloActivos False also returns inactive rows, which are sorted
    ''' after the active ones, each group by name.
    ''' </summary>
    Public Function Listar(Optional filtro As String = "", Optional soloActivos As Boolean = False) As List(Of RhIncidenciaTipoDTO)
        Dim lista As New List(Of RhIncidenciaTipoDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim sql = "SELECT id, clave, nombre, afecta_asistencia, con_goce_sueldo, " &
                      "cuenta_como_dia_laborado, descuenta_septimo_dia, requiere_autorizacion, " &
                      "requiere_documento, afecta_imss, concepto_id, activo " &
                      "FROM rh_incidencia_tipos " &
                      "WHERE (@f = '' OR clave ILIKE '%' || @f || '%' OR nombre ILIKE '%' || @f || '%') " &
                      "  AND (NOT @soloActivos OR activo) " &
                      "ORDER BY activo DESC, nombre"
            Using cmd As New NpgsqlCommand(sql, cn)
                ' Nothing becomes "" and spaces are trimmed, so a filter of "  " hits the @f = ''
                ' branch and lists everything.
                cmd.Parameters.AddWithValue("@f", (If(filtro, "")).Trim())
                cmd.Parameters.AddWithValue("@soloActivos", soloActivos)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        lista.Add(New RhIncidenciaTipoDTO With {
                            .Id = dr.GetInt32(0),
                            .Clave = dr.GetString(1),
                            .Nombre = dr.GetString(2),
                            .AfectaAsistencia = dr.GetBoolean(3),
                            .ConGoceSueldo = dr.GetBoolean(4),
                            .CuentaComoDiaLaborado = dr.GetBoolean(5),
                            .DescuentaSeptimoDia = dr.GetBoolean(6),
                            .RequiereAutorizacion = dr.GetBoolean(7),
                            .RequiereDocumento = dr.GetBoolean(8),
                            .AfectaImss = dr.GetBoolean(9),
                            .ConceptoId = If(dr.IsDBNull(10), CType(Nothing, Integer?), dr.GetInt32(10)),
                            .Activo = dr.GetBoolean(11)
                        })
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    Public Function Guardar(dto As RhIncidenciaTipoDTO) As Integer
        ' Validation runs before any connection is opened, so a blank key or name never reaches
        ' the database.
        If String.IsNullOrWhiteSpace(dto.Clave) Then Throw New ArgumentException("La clave es obligatoria.")
        If String.IsNullOrWhiteSpace(dto.Nombre) Then Throw New ArgumentException("El nombre es obligatorio.")

        ' The same normalized key feeds the duplicate check and the write, so " vac " and "VAC"
        ' count as the same key.
        Dim clave = dto.Clave.Trim().ToUpperInvariant()

        Using cn = Conexion.ObtenerConexion()
            cn.Open()

            ' La clave es el identificador con el que el resto de las pantallas localizan el tipo:
            ' no se repite, y se guarda siempre en mayusculas.
            Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM rh_incidencia_tipos WHERE clave = @c AND id <> @id", cn)
                cmd.Parameters.AddWithValue("@c", clave)
                ' On an edit this excludes the row itself, so saving a row with its own unchanged
                ' key is allowed. A new row carries Id 0 and is compared against the others.
                cmd.Parameters.AddWithValue("@id", dto.Id)
                If Convert.ToInt32(cmd.ExecuteScalar()) > 0 Then
                    Throw New ArgumentException("Ya existe otro tipo de incidencia con la clave " & clave & ".")
                End If
            End Using

            Dim accion As String
            ' Only a positive Id updates; zero or negative inserts. Both statements use RETURNING
            ' id, so ExecuteScalar gives the row id either way.
            If dto.Id > 0 Then
                accion = "UPDATE rh_incidencia_tipos SET clave=@c, nombre=@n, " &
                         "afecta_asistencia=@aa, con_goce_sueldo=@cg, cuenta_como_dia_laborado=@cd, " &
                         "descuenta_septimo_dia=@ds, requiere_autorizacion=@ra, requiere_documento=@rd, " &
                         "afecta_imss=@ai, concepto_id=@co, activo=@ac, updated_at=now() WHERE id=@id RETURNING id"
            Else
                accion = "INSERT INTO rh_incidencia_tipos (clave, nombre, afecta_asistencia, " &
                         "con_goce_sueldo, cuenta_como_dia_laborado, descuenta_septimo_dia, " &
                         "requiere_autorizacion, requiere_documento, afecta_imss, concepto_id, activo) " &
                         "VALUES (@c,@n,@aa,@cg,@cd,@ds,@ra,@rd,@ai,@co,@ac) RETURNING id"
            End If
            Using cmd As New NpgsqlCommand(accion, cn)
                cmd.Parameters.AddWithValue("@c", clave)
                cmd.Parameters.AddWithValue("@n", dto.Nombre.Trim())
                cmd.Parameters.AddWithValue("@aa", dto.AfectaAsistencia)
                cmd.Parameters.AddWithValue("@cg", dto.ConGoceSueldo)
                cmd.Parameters.AddWithValue("@cd", dto.CuentaComoDiaLaborado)
                cmd.Parameters.AddWithValue("@ds", dto.DescuentaSeptimoDia)
                cmd.Parameters.AddWithValue("@ra", dto.RequiereAutorizacion)
                cmd.Parameters.AddWithValue("@rd", dto.RequiereDocumento)
                cmd.Parameters.AddWithValue("@ai", dto.AfectaImss)
                ' A ConceptoId that is Nothing, 0 or negative is stored as NULL.
                cmd.Parameters.AddWithValue("@co", If(dto.ConceptoId.HasValue AndAlso dto.ConceptoId.Value > 0, CType(dto.ConceptoId.Value, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@ac", dto.Activo)
                ' @id is bound only for the UPDATE, because the INSERT text has no @id
                ' placeholder.
                If dto.Id > 0 Then cmd.Parameters.AddWithValue("@id", dto.Id)
                ' If the UPDATE matches no row, RETURNING yields nothing, ExecuteScalar returns
                ' Nothing, and Convert.ToInt32 turns that into 0.
                Dim nuevoId = Convert.ToInt32(cmd.ExecuteScalar())
                ' The action name follows the incoming Id, not the returned one. The detail
                ' records the key, the name and the two pay-related flags.
                Bitacora.RegistrarBitacora(If(dto.Id > 0, "EDITAR_TIPO_INCIDENCIA", "ALTA_TIPO_INCIDENCIA"),
                                  "rh_incidencia_tipos", nuevoId,
                                  clave & " - " & dto.Nombre.Trim() & ". Con goce: " &
                                  If(dto.ConGoceSueldo, "si", "no") & ", cuenta como dia laborado: " &
                                  If(dto.CuentaComoDiaLaborado, "si", "no"))
                Return nuevoId
            End Using
        End Using
    End Function

    ' No hay borrado: un tipo que ya se uso queda en la historia. Se desactiva:
    ' deja de ofrecerse como opcion hacia adelante, pero sigue leyendose donde ya fue.
    Public Sub CambiarActivo(id As Integer, activo As Boolean)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("UPDATE rh_incidencia_tipos SET activo=@a, updated_at=now() WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@a", activo)
                cmd.Parameters.AddWithValue("@id", id)
                ' The affected-row count is not checked, so an unknown id changes nothing and
                ' still reaches the log call below.
                cmd.ExecuteNonQuery()
            End Using
            ' The log is written after the update, with an empty detail.
            Bitacora.RegistrarBitacora(If(activo, "ACTIVAR_TIPO_INCIDENCIA", "DESACTIVAR_TIPO_INCIDENCIA"),
                              "rh_incidencia_tipos", id, "")
        End Using
    End Sub

End Module
