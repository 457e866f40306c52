Imports Npgsql

''' <summary>
''' El catalogo de permisos: cada formulario de sis_formularios (en el esquema global) es un
''' permiso; su clave es nombre_formulario y su etiqueta la descripcion.
''' </summary>
Public Module CatalogoPermisos

    Public Class PermisoCatalogoDTO
        Public Property Clave As String = ""
        Public Property Etiqueta As String = ""
    End Class

    ''' <summary>El permiso de esa clave (sin distinguir mayusculas), o Nothing si no esta.</summary>
    Public Function PorClave(clave As String) As PermisoCatalogoDTO
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT nombre_formulario::text, COALESCE(NULLIF(descripcion,''), nombre_formulario::text) FROM sis_formularios WHERE nombre_formulario = @c::citext LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@c", If(clave, "").Trim())
                Using dr = cmd.ExecuteReader()
                    If Not dr.Read() Then Return Nothing
                    Return New PermisoCatalogoDTO With {.Clave = dr.GetString(0), .Etiqueta = dr.GetString(1)}
                End Using
            End Using
        End Using
    End Function

End Module
