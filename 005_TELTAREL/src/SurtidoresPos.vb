' Reads and writes fuel dispenser rows in cat_surtidores on PostgreSQL through Npgsql. The two
' list queries select the same seven columns in the same order, which Leer turns into SurtidorDTO
' objects, and both append the company filter from Sesion.FragmentoFiltroEmpresa. Guardar
' validates the name, then generates a code when none is given and inserts or updates, all inside
' one transaction that SiguienteCodigo shares. CambiarActivo and NombreDe act on a single id, and
' NombreDe needs an already open connection from its caller.
Imports Npgsql

''' <summary>
''' Capa de datos de unidades surtidoras (gasolina / combustible). Cada surtidor
''' puede estar asignado a una sucursal o dar acceso a todas las sucursales
''' (acceso_todas_sucursales = true).
''' </summary>
Public Module SurtidoresPos

    ''' <summary>Surtidores activos visibles desde una sucursal: los de
    ''' acceso a todas las sucursales, los sin sucursal y los que le
    ''' pertenecen a ella.</summary>
    Public Function ObtenerParaSucursal(sucursalId As Integer) As List(Of SurtidorDTO)
        Dim lista As New List(Of SurtidorDTO)
        ' A dispenser is visible if any of the three conditions holds. For example, a row with
        ' sucursal_id 4 and acceso_todas_sucursales false is hidden from branch 3, but shown there
        ' once its sucursal_id is NULL.
        Dim sql As String = "SELECT s.id, s.codigo, s.nombre, s.sucursal_id, COALESCE(su.nombre,''), s.acceso_todas_sucursales, s.activo " &
                            "  FROM cat_surtidores s LEFT JOIN sis_sucursales su ON su.id = s.sucursal_id " &
                            " WHERE s.activo = TRUE " &
                            "   AND (s.acceso_todas_sucursales = TRUE OR s.sucursal_id IS NULL OR s.sucursal_id = @suc)"
        ' The company fragment is appended after the WHERE conditions so that ORDER BY stays last.
        sql &= Sesion.FragmentoFiltroEmpresa("s.empresa_id", False)
        sql &= " ORDER BY s.nombre"
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@suc", sucursalId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        lista.Add(Leer(dr))
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>Todos los surtidores de la empresa (activos e inactivos) para
    ''' la lista de mantenimiento.</summary>
    Public Function ObtenerTodos() As List(Of SurtidorDTO)
        Dim lista As New List(Of SurtidorDTO)
        Dim sql As String = "SELECT s.id, s.codigo, s.nombre, s.sucursal_id, COALESCE(su.nombre,''), s.acceso_todas_sucursales, s.activo " &
                            "  FROM cat_surtidores s LEFT JOIN sis_sucursales su ON su.id = s.sucursal_id WHERE 1=1"
        sql &= Sesion.FragmentoFiltroEmpresa("s.empresa_id", False)
        ' Active rows come first, and each group is sorted by name.
        sql &= " ORDER BY s.activo DESC, s.nombre"
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        lista.Add(Leer(dr))
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>
    ''' Column positions must match both SELECT lists. Column 4 comes through COALESCE, so GetString
    ''' never meets NULL. Column 3 can be NULL and becomes an Integer? with no value.
    ''' </summary>
    Private Function Leer(dr As NpgsqlDataReader) As SurtidorDTO
        Return New SurtidorDTO With {
            .Id = dr.GetInt32(0),
            .Codigo = dr.GetString(1),
            .Nombre = dr.GetString(2),
            .SucursalId = If(dr.IsDBNull(3), New Integer?(), dr.GetInt32(3)),
            .SucursalNombre = dr.GetString(4),
            .AccesoTodasSucursales = dr.GetBoolean(5),
            .Activo = dr.GetBoolean(6)
        }
    End Function

    ''' <summary>Inserta o actualiza un surtidor. Devuelve el id guardado.</summary>
    Public Function Guardar(x As SurtidorDTO) As Integer
        ' A blank name is rejected before any connection is opened.
        If String.IsNullOrWhiteSpace(x.Nombre) Then Throw New InvalidOperationException("El surtidor necesita un nombre.")
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Dim codigo As String = (If(x.Codigo, "")).Trim()
                ' A blank code is generated inside the same transaction as the write that uses it.
                If codigo = "" Then codigo = SiguienteCodigo(cn, tx)
                If x.Id > 0 Then
                    Using cmd As New NpgsqlCommand(
                        "UPDATE cat_surtidores SET codigo=@c, nombre=@n, sucursal_id=@s," &
                        "        acceso_todas_sucursales=@t, activo=@a WHERE id=@id", cn, tx)
                        cmd.Parameters.AddWithValue("@id", x.Id)
                        Parametros(cmd, codigo, x)
                        ' If no row matched, the exception leaves the transaction uncommitted, so
                        ' disposing it rolls it back.
                        If cmd.ExecuteNonQuery() = 0 Then Throw New InvalidOperationException(
                            "Ese surtidor ya no existe.")
                    End Using
                    tx.Commit()
                    Return x.Id
                Else
                    Using cmd As New NpgsqlCommand(
                        "INSERT INTO cat_surtidores (empresa_id, codigo, nombre, sucursal_id, acceso_todas_sucursales, activo) " &
                        "VALUES (@e, @c, @n, @s, @t, @a) RETURNING id", cn, tx)
                        cmd.Parameters.AddWithValue("@e", Sesion.EmpresaActivaId)
                        Parametros(cmd, codigo, x)
                        ' RETURNING id makes ExecuteScalar return the new key.
                        Dim nuevoId As Integer = Convert.ToInt32(cmd.ExecuteScalar())
                        tx.Commit()
                        Return nuevoId
                    End Using
                End If
            End Using
        End Using
    End Function

    Private Sub Parametros(cmd As NpgsqlCommand, codigo As String, x As SurtidorDTO)
        cmd.Parameters.AddWithValue("@c", codigo)
        cmd.Parameters.AddWithValue("@n", x.Nombre.Trim())
        ' A missing SucursalId is stored as NULL. DirectCast to Object gives both branches of If
        ' the same type.
        cmd.Parameters.AddWithValue("@s", If(x.SucursalId.HasValue, DirectCast(x.SucursalId.Value, Object), DBNull.Value))
        cmd.Parameters.AddWithValue("@t", x.AccesoTodasSucursales)
        cmd.Parameters.AddWithValue("@a", x.Activo)
    End Sub

    Private Function SiguienteCodigo(cn As NpgsqlConnection, tx As NpgsqlTransaction) As String
        Using cmd As New NpgsqlCommand(
            "SELECT COALESCE(MAX(NULLIF(regexp_replace(codigo::text, '\D', '', 'g'), '')::int), 0) " &
            "  FROM cat_surtidores WHERE empresa_id = @e", cn, tx)
            cmd.Parameters.AddWithValue("@e", Sesion.EmpresaActivaId)
            ' The "0000" format pads to four digits, and larger numbers simply print wider.
            Return "SUR" & (Convert.ToInt32(cmd.ExecuteScalar()) + 1).ToString("0000")
        End Using
    End Function

    ''' <summary>
    ''' The affected-row count is not checked, so an unknown id changes nothing and raises no error.
    ''' </summary>
    Public Sub CambiarActivo(id As Integer, activo As Boolean)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("UPDATE cat_surtidores SET activo=@a WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id)
                cmd.Parameters.AddWithValue("@a", activo)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>Nombre de un surtidor por id. Texto vacio si no hay id.</summary>
    Public Function NombreDe(cn As NpgsqlConnection, id As Integer?) As String
        ' Without an id, no query runs.
        If Not id.HasValue Then Return ""
        Using cmd As New NpgsqlCommand("SELECT nombre FROM cat_surtidores WHERE id=@id", cn)
            cmd.Parameters.AddWithValue("@id", id.Value)
            ' Convert.ToString turns a missing row (Nothing) into empty text.
            Return Convert.ToString(cmd.ExecuteScalar())
        End Using
    End Function
End Module
