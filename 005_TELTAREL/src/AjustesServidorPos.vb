' Reads and writes server-wide key/value settings in a Postgres table, opening a new connection
' for each call. Each read or write first checks whether the table exists in the global schema and
' otherwise uses the unqualified name. The two Boolean readers count only the stored text "1" as
' true. ObligatoriaDesde chooses the required version from one of those flags.
Imports Npgsql

''' <summary>
''' Ajustes globales de todo el servidor que todo POS obedece.
''' Vive en el MISMO Postgres de auth, tabla sis_ajustes_servidor.
''' </summary>
Public Class AjustesServidorPos

    Public Const CajasSiguenAlServidor As String = "cajas_siguen_servidor"
    Public Const CanalHermanaRemota As String = "canal_hermana_remota"

    ''' <summary>Estado solo-lectura (derivado de los ajustes): las cajas
    ''' siguen al servidor.</summary>
    Public Shared Function LeerCajasSiguen() As Boolean
        ' A missing key defaults to "0", and any exception, such as a failed connection, returns
        ' False instead of propagating.
        Try : Return Leer(CajasSiguenAlServidor, "0") = "1" : Catch : Return False : End Try
    End Function

    ''' <summary>Estado solo-lectura (derivado de los ajustes): canal de hermana remota.</summary>
    Public Shared Function LeerCanalHermanaRemota() As Boolean
        Try : Return Leer(CanalHermanaRemota, "0") = "1" : Catch : Return False : End Try
    End Function

    ''' <summary>Version minima obligatoria para las cajas.</summary>
    Public Shared Function ObligatoriaDesde() As String
        ' When the flag is on, a fixed version string is returned; otherwise the value comes from
        ' VersionPos.
        If LeerCajasSiguen() Then Return "3.760"
        Return VersionPos.UltimaObligatoria()
    End Function

    Private Shared Function Tabla(cn As NpgsqlConnection) As String
        Using cmd As New NpgsqlCommand("SELECT to_regclass('global.sis_ajustes_servidor') IS NOT NULL", cn)
            ' to_regclass yields NULL for a missing relation, so the test is False and the
            ' unqualified name, resolved through the search path, is used.
            Return If(CBool(cmd.ExecuteScalar()), "global.sis_ajustes_servidor", "sis_ajustes_servidor")
        End Using
    End Function

    Public Shared Function Leer(clave As String, Optional porDefecto As String = "") As String
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' The table name is concatenated because identifiers cannot be parameters; it is
            ' always one of Tabla's two fixed names.
            Using cmd As New NpgsqlCommand("SELECT valor FROM " & Tabla(cn) & " WHERE clave = @c", cn)
                cmd.Parameters.AddWithValue("@c", CObj(clave))
                Dim v = cmd.ExecuteScalar()
                ' A missing row (Nothing) and a NULL valor both return porDefecto.
                Return If(v Is Nothing OrElse IsDBNull(v), porDefecto, CStr(v))
            End Using
        End Using
    End Function

    Public Shared Sub Guardar(clave As String, valor As String, usuario As String)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim t = Tabla(cn)
            ' This upsert needs a unique constraint on clave; an existing row has its value,
            ' timestamp and user overwritten.
            Using cmd As New NpgsqlCommand("INSERT INTO " & t & " (clave, valor, actualizado, actualizado_por) " &
                "VALUES (@c, @v, LOCALTIMESTAMP, @u) " &
                "ON CONFLICT (clave) DO UPDATE SET valor = EXCLUDED.valor, " &
                "actualizado = EXCLUDED.actualizado, actualizado_por = EXCLUDED.actualizado_por", cn)
                cmd.Parameters.AddWithValue("@c", CObj(clave))
                ' Nothing becomes an empty string, so a null valor is stored as "" rather than
                ' NULL.
                cmd.Parameters.AddWithValue("@v", CObj(If(valor, "")))
                cmd.Parameters.AddWithValue("@u", CObj(If(usuario, "")))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Class
