' Resets built-in account passwords in sis_usuarios to known values and mirrors each new hash
' through IdentidadesPos.ReflejarUsuario. Asegurar and AsegurarSupervisor use an open connection
' supplied by the caller and return True only when they wrote a new hash. Asegurar overwrites the
' admin password when it is blank or still matches the older default, and AsegurarSupervisor only
' when the supervisor password still matches its old default. Restaurar opens its own connection,
' forces the admin reset without any check and records it in Bitacora. Fijar is the shared write
' step for the admin account.
Imports Npgsql

Public Module ClaveAdminPos
    Public Const ClaveDeFabrica As String = "TeltaRel2026"
    Private Const ClaveDeFabricaAnterior As String = "admin"
    Public Function Asegurar(cn As NpgsqlConnection) As Boolean
        Dim actual As String
        Using cmd As New NpgsqlCommand("SELECT password_hash FROM sis_usuarios WHERE LOWER(usuario)='admin' ORDER BY id LIMIT 1", cn)
            Dim r = cmd.ExecuteScalar()
            ' When there is no admin row at all, there is nothing to update, so the method reports
            ' False rather than creating one.
            If r Is Nothing Then Return False
            actual = If(IsDBNull(r), "", r.ToString())
        End Using
        ' A NULL or blank hash counts as unset and is overwritten. Any hash that does not verify
        ' against the older default is treated as a password someone chose and is left alone.
        If Not String.IsNullOrWhiteSpace(actual) AndAlso Not PasswordPos.Verificar(ClaveDeFabricaAnterior, actual) Then Return False
        Fijar(cn)
        Return True
    End Function
    Public Function AsegurarSupervisor(cn As NpgsqlConnection) As Boolean
        Dim actualSupervisor As String
        Using cmd As New NpgsqlCommand("SELECT password_hash FROM sis_usuarios WHERE LOWER(usuario)='supervisor' ORDER BY id LIMIT 1", cn)
            Dim r = cmd.ExecuteScalar()
            ' Unlike Asegurar, this method leaves a missing or NULL supervisor hash untouched and
            ' returns False.
            If r Is Nothing OrElse IsDBNull(r) Then Return False
            actualSupervisor = r.ToString()
        End Using
        If Not PasswordPos.Verificar("super", actualSupervisor) Then Return False
        Dim hash As String = PasswordPos.Hashear("supervisor")
        Using cmd As New NpgsqlCommand("UPDATE sis_usuarios SET password_hash=@h WHERE LOWER(usuario)='supervisor'", cn)
            cmd.Parameters.AddWithValue("@h", hash)
            cmd.ExecuteNonQuery()
        End Using
        IdentidadesPos.ReflejarUsuario(cn, "supervisor", "", hash)
        Return True
    End Function
    Public Sub Restaurar()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Fijar(cn)
        End Using
        Bitacora.RegistrarBitacora("CLAVE_ADMIN_FABRICA", "sis_usuarios", Nothing, "Se restauro la clave de fabrica del usuario admin desde el Panel del servidor.")
    End Sub
    Private Sub Fijar(cn As NpgsqlConnection)
        Dim hash As String = PasswordPos.Hashear(ClaveDeFabrica)
        ' The UPDATE matches every row whose lowercased name is admin, not only the lowest-id row
        ' that the SELECT in Asegurar inspected.
        Using cmd As New NpgsqlCommand("UPDATE sis_usuarios SET password_hash=@h WHERE LOWER(usuario)='admin'", cn)
            cmd.Parameters.AddWithValue("@h", hash)
            cmd.ExecuteNonQuery()
        End Using
        IdentidadesPos.ReflejarUsuario(cn, ClaveDeFabricaAnterior, "", hash)
    End Sub
End Module
