Imports Npgsql

''' <summary>
''' Tipos de movimiento POR OMISION que un documento PRD toma si no trae los suyos
''' (solo el ambito POS para ahora: cajas y perfiles). La merma y el sobrante son
''' movimientos INTERNOS y valen para todos los documentos del ambito (el modulo,
''' p. ej. el fondo de caja — no conta de caja, eso lo resuelve la config fiscal).
''' La cotizacion y la venta no aplican: llevan articulos e impuestos, van por su
''' config propia (pos_ticket_config).
''' </summary>
Public Class MovimientosPorOmisionDTO
    Public Property Merma As String = ""
    Public Property Sobrante As String = ""
End Class

Public Module MovimientosPorOmisionPos

    ''' <summary>Columnas en las tablas fuente (idempotente).</summary>
    Public Sub AsegurarColumnas(cn As NpgsqlConnection)
        For Each tabla As String In {"cat_cajas", "sis_perfiles"}
            For Each col In {"tipo_merma_codigo", "tipo_sobrante_codigo"}
                Using cmd As New NpgsqlCommand(
                    "ALTER TABLE " & tabla & " ADD COLUMN IF NOT EXISTS " & col & " varchar(20) NOT NULL DEFAULT ''", cn)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        Next
    End Sub

    Private Function Tabla(ambito As String) As String
        Select Case ambito
            Case "caja" : Return "cat_cajas"
            Case "perfil" : Return "sis_perfiles"
            ' The table name is spliced into the SQL text, so only these two literal names can
            ' reach it.
            Case Else : Throw New ArgumentException("Ambito invalido: " & ambito)
        End Select
    End Function

    Public Function Obtener(ambito As String, id As Integer) As MovimientosPorOmisionDTO
        Dim r As New MovimientosPorOmisionDTO
        Using cn = Conexion.ObtenerConexion() : cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT tipo_merma_codigo, tipo_sobrante_codigo FROM " & Tabla(ambito) & " WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id)
                Using dr = cmd.ExecuteReader()
                    ' An unknown id returns both values empty instead of raising.
                    If dr.Read() Then
                        r.Merma = dr.GetString(0)
                        r.Sobrante = dr.GetString(1)
                    End If
                End Using
            End Using
        End Using
        Return r
    End Function

    Private Sub ExigirTipo(cn As NpgsqlConnection, codigo As String, naturaleza As String, que As String)
        ' A blank code skips the lookup, so saving it clears the default and Resolver falls back.
        If String.IsNullOrWhiteSpace(codigo) Then Return
        Using cmd As New NpgsqlCommand(
            "SELECT COUNT(*) FROM ven_tipos_documento WHERE codigo=@c AND genero='INVENTARIO' AND naturaleza=@n AND activo=true", cn)
            cmd.Parameters.AddWithValue("@c", codigo)
            cmd.Parameters.AddWithValue("@n", naturaleza)
            If CInt(cmd.ExecuteScalar()) = 0 Then
                ' Shrinkage must be an ABONO (reported as outgoing) and surplus a CARGO
                ' (incoming), both active INVENTARIO types.
                Throw New ArgumentException("El movimiento de " & que & " (" & codigo & ") debe ser un tipo de inventario activo y de " & If(naturaleza = "ABONO", "salida", "entrada") & ".")
            End If
        End Using
    End Sub

    ''' <summary>Guarda los tipos POR OMISION del ambito (merma/sobrante) — solo los que toca el modulo.</summary>
    Public Sub Guardar(ambito As String, id As Integer, merma As String, sobrante As String)
        ' Null becomes empty and spaces are trimmed, so the NOT NULL columns get '' which Resolver
        ' treats as unset.
        merma = If(merma, "").Trim() : sobrante = If(sobrante, "").Trim()
        Using cn = Conexion.ObtenerConexion() : cn.Open()
            ' Both codes are checked before the UPDATE; either failure throws and neither column
            ' changes.
            ExigirTipo(cn, merma, "ABONO", "merma")
            ExigirTipo(cn, sobrante, "CARGO", "sobrantes")
            Using cmd As New NpgsqlCommand(
                "UPDATE " & Tabla(ambito) & " SET tipo_merma_codigo=@m, tipo_sobrante_codigo=@s WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@m", merma)
                cmd.Parameters.AddWithValue("@s", sobrante)
                cmd.Parameters.AddWithValue("@id", id)
                ' An id with no row updates nothing and raises no error.
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' El juego de tipos POR OMISION que aplica al usuario HOY: los que sean vacios
    ''' caen al default de la marca (hoy los del sistema). Se resuelve en runtime de la
    ''' caja abierta del usuario (su puntero) y su perfil; la caja gana al perfil (y al
    ''' default). El traslado de caja SI usa esto: el conta lo baja con merma/sobrante
    ''' (cierre) y deja el fondo a resguardo (apertura).
    ''' </summary>
    Public Function Resolver(usuarioId As Integer) As MovimientosPorOmisionDTO
        ' These defaults survive when the user row is missing or when neither register nor profile
        ' sets a value.
        Dim r As New MovimientosPorOmisionDTO With {
            .Merma = "IS0901",
            .Sobrante = "IE0201"
        }
        Using cn = Conexion.ObtenerConexion() : cn.Open()
            ' The open session's register wins over the profile. NULLIF turns a stored '' into
            ' NULL so an unset register falls through to the profile, and the final '' keeps the
            ' hardcoded default. Example: register '' and profile 'X' give 'X'.
            Using cmd As New NpgsqlCommand("
SELECT COALESCE(NULLIF(c.tipo_merma_codigo,''), NULLIF(p.tipo_merma_codigo,''), ''),
       COALESCE(NULLIF(c.tipo_sobrante_codigo,''), NULLIF(p.tipo_sobrante_codigo,''), '')
  FROM sis_usuarios u
  LEFT JOIN sis_perfiles p ON p.id = u.perfil_id
  LEFT JOIN LATERAL (SELECT caja_id FROM ven_caja_sesiones WHERE estatus='ABIERTA' AND usuario_apertura_id=u.id ORDER BY id DESC LIMIT 1) s ON true
  LEFT JOIN cat_cajas c ON c.id = s.caja_id
 WHERE u.id=@u", cn)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                Using dr = cmd.ExecuteReader()
                    If dr.Read() Then
                        If dr.GetString(0) <> "" Then r.Merma = dr.GetString(0)
                        If dr.GetString(1) <> "" Then r.Sobrante = dr.GetString(1)
                    End If
                End Using
            End Using
        End Using
        Return r
    End Function

    ''' <summary>Codigos de traslado "a resguardo" (merma) usados hoy como sugerencia (default + configurados).</summary>
    Public Function CodigosMerma(cn As NpgsqlConnection) As String()
        ' The built-in default always comes first. UNION drops exact duplicates; the check below
        ' also drops empties and case variants.
        Dim lista As New List(Of String) From {"IS0901"}
        Using cmd As New NpgsqlCommand("SELECT tipo_merma_codigo FROM cat_cajas UNION SELECT tipo_merma_codigo FROM sis_perfiles", cn)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    Dim v = dr.GetString(0)
                    If v <> "" AndAlso Not lista.Contains(v, StringComparer.OrdinalIgnoreCase) Then lista.Add(v)
                End While
            End Using
        End Using
        Return lista.ToArray()
    End Function

End Module
