Imports Npgsql

''' <summary>
''' El almacen del que vende un usuario en su punto de venta: de los almacenes activos que tiene
''' asignados, el de su sucursal (el de id mas bajo); si no tiene ninguno asignado, el primero
''' activo de su sucursal. Nothing si el usuario no tiene sucursal ni almacen.
''' </summary>
Public Module AlmacenDePVPos

    Public Function ObtenerAlmacenParaPV(usuarioId As Integer) As (almacenId As Integer, sucursalId As Integer)?
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT a.id, a.sucursal_id FROM sis_usuarios u " &
                "JOIN cat_almacenes a ON a.activo AND a.sucursal_id IS NOT NULL " &
                " AND (a.id IN (SELECT ua.almacen_id FROM sis_usuario_almacenes ua WHERE ua.usuario_id = u.id) " &
                "  OR (a.sucursal_id = u.sucursal_id AND NOT EXISTS (SELECT 1 FROM sis_usuario_almacenes x WHERE x.usuario_id = u.id))) " &
                "WHERE u.id = @u ORDER BY (a.sucursal_id = u.sucursal_id) DESC, a.id LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                Using dr = cmd.ExecuteReader()
                    If Not dr.Read() Then Return Nothing
                    Return (dr.GetInt32(0), dr.GetInt32(1))
                End Using
            End Using
        End Using
    End Function

End Module
