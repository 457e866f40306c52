' Manages four-digit supervisor authorization codes stored in sis_claves_autorizacion. A code is
' valid for 12 hours from its generation time and only while it is the user's newest row.
' GenerarClave inserts and audits a code, ObtenerClaveVigente reads a user's current one, and
' ValidarClave checks a typed code against active users who hold the autorizaSupervisor
' permission. On success ValidarClave issues a ficha; otherwise it hands the code to
' SolicitudesAutorizacionPos. SupervisoresParaContingencia exports the same eligible set with
' salted PBKDF2 verifiers instead of the codes, so a client can check a code later without ever
' receiving it.
Imports Npgsql
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Result of a successful code check. ValidarClave sets Ficha itself only on the 12-hour code path.
''' </summary>
Public Class SupervisorAutorizadoDTO
    Public Property UsuarioId As Integer
    Public Property UsuarioNombre As String
    Public Property Ficha As String
End Class

''' <summary>
''' Verificador has the form iterations:Base64 salt:Base64 hash, and VenceEnSegundos is the number
''' of seconds left before the code's 12-hour expiry.
''' </summary>
Public Class SupervisorContingenciaDTO
    Public Property UsuarioId As Integer
    Public Property Nombre As String
    Public Property Verificador As String
    Public Property VenceEnSegundos As Integer
End Class

Public Module ClavesAutorizacionPos
    Public Function SupervisoresParaContingencia() As List(Of SupervisorContingenciaDTO)
        Dim lista As New List(Of SupervisorContingenciaDTO)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' A user-level permission row wins over the profile row because COALESCE takes the
            ' first non-NULL value; a user with neither is excluded. The 12-hour and MAX(id)
            ' filters keep only each user's latest code, and only while it is current. Column 3 is
            ' the seconds left: a code made 2 hours ago gives about 36000.
            Using cmd As New NpgsqlCommand("SELECT c.usuario_id, u.nombre, c.clave::text, EXTRACT(EPOCH FROM (c.fecha_generacion + INTERVAL '12 HOUR' - NOW()))::int" & vbCrLf &
                                            "FROM sis_claves_autorizacion c" & vbCrLf &
                                            "INNER JOIN sis_usuarios u ON u.id = c.usuario_id" & vbCrLf &
                                            "WHERE u.activo = true" & vbCrLf &
                                            "AND COALESCE(" & vbCrLf &
                                            "      (SELECT p.puede_abrir FROM sis_permisos p" & vbCrLf &
                                            "         INNER JOIN sis_formularios f ON f.id = p.formulario_id" & vbCrLf &
                                            "        WHERE p.usuario_id = u.id AND f.nombre_formulario = 'autorizaSupervisor')," & vbCrLf &
                                            "      (SELECT pp.puede_abrir FROM sis_perfil_permisos pp" & vbCrLf &
                                            "         INNER JOIN sis_formularios f ON f.id = pp.formulario_id" & vbCrLf &
                                            "        WHERE pp.perfil_id = u.perfil_id AND f.nombre_formulario = 'autorizaSupervisor')," & vbCrLf &
                                            "      false) = true" & vbCrLf &
                                            "AND c.fecha_generacion > (NOW() - INTERVAL '12 HOUR')" & vbCrLf &
                                            "AND c.id = (SELECT MAX(c2.id) FROM sis_claves_autorizacion c2 WHERE c2.usuario_id = c.usuario_id)", cn)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        ' A fresh random 16-byte salt per row means the verifier differs on every
                        ' call, even for the same code.
                        Dim sal As Byte() = Net48Compat.GetBytes(16)
                        Dim iter As Integer = 100000
                        ' The trimmed code text is hashed, so a checker must trim, encode as UTF-8
                        ' and use 100000 iterations, SHA-256 and a 32-byte output in the same way.
                        Dim hashForma As Byte() = Net48Compat.Pbkdf2(Encoding.UTF8.GetBytes(dr.GetString(2).Trim()), sal, iter, HashAlgorithmName.SHA256, 32)
                        lista.Add(New SupervisorContingenciaDTO() With {.UsuarioId = dr.GetInt32(0), .Nombre = dr.GetString(1), .VenceEnSegundos = dr.GetInt32(3), .Verificador = iter.ToString() & ":" & Convert.ToBase64String(sal) & ":" & Convert.ToBase64String(hashForma)})
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    Public Function GenerarClave(usuarioId As Integer) As String
        ' Formats the number to exactly four digits with leading zeros, so 42 becomes 0042, which
        ' matches the length check in ValidarClave.
        Dim nueva As String = Net48Compat.GetInt32(0, 10000).ToString("0000")
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Inserts rather than updates; the new row's higher id supersedes any earlier code for
            ' the user in the MAX(id) filters.
            Using cmd As New NpgsqlCommand("INSERT INTO sis_claves_autorizacion (usuario_id, clave) VALUES (@u,@c)", cn)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                cmd.Parameters.AddWithValue("@c", nueva)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Bitacora.RegistrarBitacora("GENERAR_CLAVE_AUTORIZACION", "usuarios", usuarioId, "Nueva clave de autorizacion generada")
        Return nueva
    End Function

    ''' <summary>
    ''' Returns Nothing when the user has no code generated in the last 12 hours. Unlike the other
    ''' queries, it checks neither whether the user is active nor whether they have the permission.
    ''' </summary>
    Public Function ObtenerClaveVigente(usuarioId As Integer) As (Clave As String, FechaGeneracion As Date)?
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT clave, fecha_generacion FROM sis_claves_autorizacion WHERE usuario_id=@u AND fecha_generacion > (NOW() - INTERVAL '12 HOUR') ORDER BY id DESC LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                Using dr = cmd.ExecuteReader()
                    If Not dr.Read() Then Return Nothing
                    Return (dr.GetString(0), dr.GetDateTime(1))
                End Using
            End Using
        End Using
    End Function

    Public Function ValidarClave(clave As String, Optional usuarioSolicitoId As Integer = 0, Optional operacion As String = Nothing, Optional entidad As String = Nothing, Optional entidadId As String = Nothing) As SupervisorAutorizadoDTO
        ' Rejects blanks and anything that is not four characters after trimming before any
        ' database work: " 0421 " passes as 0421, but 421 fails.
        If String.IsNullOrWhiteSpace(clave) OrElse clave.Trim().Length <> 4 Then Return Nothing
        Dim resultado As SupervisorAutorizadoDTO = ValidarClaveDe12h(clave.Trim())
        If resultado IsNot Nothing Then
            ' Issues a ficha of origin CLAVE that ties together the requesting user, the
            ' authorizing supervisor, the operation and the entity.
            resultado.Ficha = FichasAutorizacionPos.Emitir(usuarioSolicitoId, resultado.UsuarioId, "CLAVE", operacion, entidad, entidadId)
            Return resultado
        End If
        ' When no 12-hour code matches, the same trimmed code is tried as a pending request code,
        ' and that call's result is returned as is.
        Return SolicitudesAutorizacionPos.ConsumirSolicitudPorClave(clave.Trim())
    End Function

    Private Function ValidarClaveDe12h(clave As String) As SupervisorAutorizadoDTO
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Applies the same eligibility rules as SupervisoresParaContingencia. The citext cast
            ' makes the comparison case-insensitive, and if two supervisors hold the same code,
            ' the one generated most recently is chosen.
            Using cmd As New NpgsqlCommand("SELECT c.usuario_id, u.nombre FROM sis_claves_autorizacion c" & vbCrLf &
                                           "INNER JOIN sis_usuarios u ON u.id = c.usuario_id" & vbCrLf &
                                           "WHERE c.clave = @clave::citext AND u.activo = true" & vbCrLf &
                                           "AND COALESCE(" & vbCrLf &
                                           "      (SELECT p.puede_abrir FROM sis_permisos p" & vbCrLf &
                                           "         INNER JOIN sis_formularios f ON f.id = p.formulario_id" & vbCrLf &
                                           "        WHERE p.usuario_id = u.id AND f.nombre_formulario = 'autorizaSupervisor')," & vbCrLf &
                                           "      (SELECT pp.puede_abrir FROM sis_perfil_permisos pp" & vbCrLf &
                                           "         INNER JOIN sis_formularios f ON f.id = pp.formulario_id" & vbCrLf &
                                           "        WHERE pp.perfil_id = u.perfil_id AND f.nombre_formulario = 'autorizaSupervisor')," & vbCrLf &
                                           "      false) = true" & vbCrLf &
                                           "AND c.fecha_generacion > (NOW() - INTERVAL '12 HOUR')" & vbCrLf &
                                           "AND c.id = (SELECT MAX(c2.id) FROM sis_claves_autorizacion c2 WHERE c2.usuario_id = c.usuario_id)" & vbCrLf &
                                           "ORDER BY c.fecha_generacion DESC LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@clave", clave.Trim())
                Using dr = cmd.ExecuteReader()
                    If Not dr.Read() Then Return Nothing
                    Return New SupervisorAutorizadoDTO() With {.UsuarioId = dr.GetInt32(0), .UsuarioNombre = dr.GetString(1)}
                End Using
            End Using
        End Using
    End Function
End Module

''' <summary>
''' ListaPrecioId defaults to 1 and Nombre to an empty string when no value is assigned.
''' </summary>
Public Class ClienteCreditoContingenciaDTO
    Public Property ClienteId As Integer
    Public Property Limite As Decimal
    Public Property Saldo As Decimal
    Public Property Bloqueado As Boolean
    Public Property ListaPrecioId As Integer = 1
    Public Property Nombre As String = ""
End Class

''' <summary>
''' The collections start empty rather than Nothing, and CajaVendeACredito defaults to True.
''' </summary>
Public Class CreditoContingenciaDTO
    Public Property Clientes As New List(Of ClienteCreditoContingenciaDTO)
    Public Property FormasCredito As New List(Of Integer)
    Public Property NombresFormas As New Dictionary(Of Integer, String)
    Public Property CajaVendeACredito As Boolean = True
End Class
