' Records each print of a stamped invoice and reads back its audit trail of prints and email
' sends. AsegurarEstructura creates the print table and its index if absent. Registrar first
' checks that the document exists and carries a UUID, then inserts the print row and returns the
' document's running total. ObtenerRastro merges that table with the email sends from
' CorreoSalidaPos, and ColumnasSql gives the same summary as columns inside a document listing.
Imports Npgsql

''' <summary>
''' Control de impresiones de la factura timbrada. Cada impresion de la
''' carta o del ticket queda registrada (fecha/hora, quien, equipo, formato,
''' si fue reimpresion). Sirve como rastro de auditoria: quien imprimio y
''' reimprimio cada CFDI.
''' </summary>
Public Module ImpresionesCfdiPos

    ''' <summary>
    ''' One print row as shown to the user; Fecha is already formatted text rather than a date.
    ''' </summary>
    Public Class ImpresionCfdiDTO
        Public Property Fecha As String = ""
        Public Property Formato As String = ""
        Public Property Usuario As String = ""
        Public Property Equipo As String = ""
        Public Property Reimpresion As Boolean
    End Class

    ''' <summary>
    ''' Formato defaults to CARTA, the same value Registrar falls back to for any unknown format.
    ''' </summary>
    Public Class RegistrarImpresionRequestDTO
        Public Property Formato As String = "CARTA"
        Public Property Equipo As String = ""
    End Class

    ''' <summary>
    ''' Rastro completo de un documento timbrado: que fue impreso y a donde
    ''' fue enviado.
    ''' </summary>
    Public Class RastroCfdiDTO
        Public Property Impresiones As New List(Of ImpresionCfdiDTO)
        Public Property Envios As New List(Of CorreoSalidaPos.EnvioCorreoDTO)
    End Class

    ''' <summary>
    ''' Can be run repeatedly because both statements use IF NOT EXISTS; the (documento_id, fecha)
    ''' index serves the per-document lookups ordered by date below.
    ''' </summary>
    Public Sub AsegurarEstructura(cn As NpgsqlConnection)
        Using cmd As New NpgsqlCommand("CREATE TABLE IF NOT EXISTS fis_cfdi_impresiones (
  id bigserial NOT NULL,
  documento_id bigint NOT NULL,
  formato varchar(10) NOT NULL DEFAULT 'CARTA',
  usuario_id int NULL DEFAULT NULL,
  usuario varchar(80) NOT NULL DEFAULT '',
  equipo varchar(120) NOT NULL DEFAULT '',
  reimpresion boolean NOT NULL DEFAULT FALSE,
  fecha timestamp NOT NULL DEFAULT NOW(),
  PRIMARY KEY (id)
);
CREATE INDEX IF NOT EXISTS ix_fis_cfdi_impresiones_doc ON fis_cfdi_impresiones (documento_id, fecha);", cn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Registra una impresion del CFDI y devuelve el total de impresiones.
    ''' </summary>
    Public Function Registrar(documentoId As Long, formato As String, usuarioId As Integer, login As String, equipo As String) As Integer
        ' Normalizes the format so only two values are stored, e.g. " ticket " becomes TICKET
        ' while "pdf" or Nothing becomes CARTA.
        Dim fmt = (If(formato, "")).Trim().ToUpperInvariant()
        If fmt <> "TICKET" Then fmt = "CARTA"
        Dim eqp = (If(equipo, "")).Trim()
        ' Trimmed and cut to 120 characters to fit the equipo varchar(120) column.
        If eqp.Length > 120 Then eqp = eqp.Substring(0, 120)

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Yields no row for an unknown id and false when the UUID is null or empty, so the two
            ' errors below are told apart.
            Using cmd As New NpgsqlCommand("SELECT (cfdi_uuid IS NOT NULL AND cfdi_uuid <> '') FROM ven_documentos WHERE id=@d", cn)
                cmd.Parameters.AddWithValue("@d", documentoId)
                Dim r = cmd.ExecuteScalar()
                If r Is Nothing OrElse IsDBNull(r) Then
                    Throw New ArgumentException("No existe el documento " & documentoId & ".")
                End If
                If Not CBool(r) Then
                    Throw New ArgumentException("El documento no esta timbrado: no hay factura que imprimir.")
                End If
            End Using

            ' The reprint flag is worked out in the same statement: true when any earlier row
            ' exists for the document. The count read back includes the new row, so a first print
            ' stores reimpresion false and returns 1, and a second stores true and returns 2.
            Using cmd As New NpgsqlCommand("INSERT INTO fis_cfdi_impresiones (documento_id, formato, usuario_id, usuario, equipo, reimpresion) " &
                                           "SELECT @d, @f, @u, @l, @e, EXISTS (SELECT 1 FROM fis_cfdi_impresiones WHERE documento_id=@d); " &
                                           "SELECT COUNT(*) FROM fis_cfdi_impresiones WHERE documento_id=@d;", cn)
                cmd.Parameters.AddWithValue("@d", documentoId)
                cmd.Parameters.AddWithValue("@f", fmt)
                ' A user id of zero or below is stored as NULL, while the login text is still
                ' kept.
                cmd.Parameters.AddWithValue("@u", If(usuarioId > 0, CType(usuarioId, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@l", If(login, ""))
                cmd.Parameters.AddWithValue("@e", eqp)
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    Public Function ObtenerRastro(documentoId As Long) As RastroCfdiDTO
        Dim dto As New RastroCfdiDTO
        ' Sends are loaded by CorreoSalidaPos before this method opens its own connection.
        dto.Envios = CorreoSalidaPos.ObtenerEnvios(documentoId)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Newest first and capped at 50 rows, so the list can be shorter than the total that
            ' Registrar returns.
            Using cmd As New NpgsqlCommand("SELECT fecha, formato, usuario, equipo, reimpresion " &
                                           "FROM fis_cfdi_impresiones WHERE documento_id=@d ORDER BY fecha DESC LIMIT 50", cn)
                cmd.Parameters.AddWithValue("@d", documentoId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        dto.Impresiones.Add(New ImpresionCfdiDTO With {
                            .Fecha = dr.GetDateTime(0).ToString(FormatoPos.FormatoFechaHora, Globalization.CultureInfo.InvariantCulture),
                            .Formato = dr.GetString(1),
                            .Usuario = dr.GetString(2),
                            .Equipo = dr.GetString(3),
                            .Reimpresion = dr.GetBoolean(4)
                        })
                    End While
                End Using
            End Using
        End Using
        Return dto
    End Function

    ''' <summary>
    ''' Subconsultas correlacionadas para anexar a un SELECT de documentos
    ''' el rastro de impresion y envio: fecha de ultima impresion, total de
    ''' impresiones, fecha del ultimo envio exitoso, total de envios y correos
    ''' a los que ya se envio.
    ''' </summary>
    Public Function ColumnasSql(alias_ As String) As String
        Return ", (SELECT MAX(i.fecha) FROM fis_cfdi_impresiones i WHERE i.documento_id=" & alias_ & ".id) ultima_impresion" &
               ", (SELECT COUNT(*) FROM fis_cfdi_impresiones i WHERE i.documento_id=" & alias_ & ".id)::int impresiones" &
               ", (SELECT MAX(e.fecha) FROM fis_cfdi_envios_correo e WHERE e.documento_id=" & alias_ & ".id AND e.exito) ultimo_envio" &
               ", (SELECT COUNT(*) FROM fis_cfdi_envios_correo e WHERE e.documento_id=" & alias_ & ".id AND e.exito)::int envios" &
               ", COALESCE((SELECT string_agg(DISTINCT x.correo, ', ') FROM fis_cfdi_envios_correo e " &
               "CROSS JOIN LATERAL regexp_split_to_table(lower(e.para || ' ' || e.cc), '[,;[:space:]]+') AS x(correo) " &
               "WHERE e.documento_id=" & alias_ & ".id AND e.exito AND x.correo <> ''), '') enviado_a"
    End Function

End Module
