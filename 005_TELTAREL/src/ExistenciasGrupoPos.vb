Imports Npgsql

''' <summary>
''' Existencias de un articulo en los almacenes del grupo: los de esta empresa (propia), los de
''' las empresas hermanas de la instalacion (cada una en su esquema) y, en un sitio satelite, los
''' que contesta la matriz. Una fila por almacen con empresa, sucursal, almacen, existencia,
''' apartado, disponible, nota y propia; una fila con sucursal vacia lleva un aviso en su nota
''' (por ejemplo "Sin conexion con la matriz").
''' </summary>
Public Module ExistenciasGrupoPos

    ''' <summary>El reporte completo de un articulo, sin aplicar la configuracion de lugares.</summary>
    Public Function ConsultarSinFiltro(articuloId As Integer) As DataTable
        Dim codigo As String, descripcion As String
        Dim dt As DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT codigo::text, COALESCE(descripcion::text,'') FROM cat_articulos WHERE id=@a", cn)
                cmd.Parameters.AddWithValue("@a", articuloId)
                Using dr = cmd.ExecuteReader()
                    If Not dr.Read() Then Throw New InvalidOperationException("Articulo no encontrado.")
                    codigo = dr.GetString(0) : descripcion = dr.GetString(1)
                End Using
            End Using
            dt = Filas(cn, codigo, descripcion, Nothing)
        End Using
        ' En un sitio satelite, lo que contesta la matriz (sus sucursales y hermanas).
        Try
            Dim central = SincronizacionAgente.ExistenciasDelGrupoEnCentral(codigo, descripcion)
            If central IsNot Nothing Then
                For Each r As DataRow In central.Rows
                    Dim nueva = dt.NewRow()
                    For Each c As DataColumn In dt.Columns
                        If central.Columns.Contains(c.ColumnName) AndAlso Not IsDBNull(r(c.ColumnName)) Then nueva(c.ColumnName) = r(c.ColumnName)
                    Next
                    dt.Rows.Add(nueva)
                Next
            End If
        Catch ex As Exception
            dt.Rows.Add("", "", "", 0D, 0D, 0D, "Sin conexion con la matriz: " & ex.Message, False)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Lo que la matriz contesta a un sitio: sus almacenes y los de sus hermanas, sin las
    ''' sucursales del sitio que pregunta (esas el sitio las tiene en su propia base).
    ''' <paramref name="schema"/> es el esquema de la matriz: sus filas son las propias.
    ''' </summary>
    Public Function ConsultarParaSitio(codigo As String, descripcion As String, schema As String, sucursalIds As List(Of Integer)) As DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Return Filas(cn, codigo, descripcion, If(sucursalIds, New List(Of Integer)), schema)
        End Using
    End Function

    Private Function Filas(cn As NpgsqlConnection, codigo As String, descripcion As String, excluirSucursales As List(Of Integer),
                           Optional propio As String = Nothing) As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("empresa", GetType(String)) : dt.Columns.Add("sucursal", GetType(String))
        dt.Columns.Add("almacen", GetType(String)) : dt.Columns.Add("existencia", GetType(Decimal))
        dt.Columns.Add("apartado", GetType(Decimal)) : dt.Columns.Add("disponible", GetType(Decimal))
        dt.Columns.Add("nota", GetType(String)) : dt.Columns.Add("propia", GetType(Boolean))

        If propio Is Nothing Then
            Using cmd As New NpgsqlCommand("SELECT current_schema()", cn)
                propio = CStr(cmd.ExecuteScalar())
            End Using
        End If
        Dim esquemas As New List(Of (Esquema As String, Nombre As String))
        For Each h In EmpresasHermanasPos.EmpresasDeLaInstalacion(cn)
            esquemas.Add((h.Esquema, h.Nombre))
        Next
        If Not esquemas.Any(Function(e) String.Equals(e.Esquema, propio, StringComparison.OrdinalIgnoreCase)) Then
            Using cmd As New NpgsqlCommand("SELECT COALESCE((SELECT nombre FROM tes_empresas ORDER BY id LIMIT 1),'')", cn)
                esquemas.Insert(0, (propio, CStr(cmd.ExecuteScalar())))
            End Using
        End If

        For Each e In esquemas
            Dim esPropia = String.Equals(e.Esquema, propio, StringComparison.OrdinalIgnoreCase)
            Dim q = """" & e.Esquema.Replace("""", "") & """."
            ' El articulo se busca por su clave; si la hermana no la tiene, por su descripcion.
            Dim sql = "WITH art AS (SELECT id FROM " & q & "cat_articulos WHERE codigo::text = @c " &
                      " UNION ALL SELECT id FROM " & q & "cat_articulos WHERE @d <> '' AND descripcion::text = @d " &
                      "   AND NOT EXISTS (SELECT 1 FROM " & q & "cat_articulos WHERE codigo::text = @c) LIMIT 1) " &
                      "SELECT COALESCE(s.nombre,''), a.nombre, COALESCE(x.existencia,0), COALESCE(x.apartado,0) " &
                      "FROM " & q & "cat_almacenes a LEFT JOIN " & q & "sis_sucursales s ON s.id = a.sucursal_id " &
                      "CROSS JOIN art LEFT JOIN " & q & "cat_existencias_articulo x ON x.almacen_id = a.id AND x.articulo_id = art.id " &
                      "WHERE a.activo AND NOT (COALESCE(a.sucursal_id,0) = ANY(@ex)) ORDER BY s.nombre, a.nombre"
            Try
                Using cmd As New NpgsqlCommand(sql, cn)
                    cmd.Parameters.AddWithValue("@c", If(codigo, ""))
                    cmd.Parameters.AddWithValue("@d", If(descripcion, ""))
                    cmd.Parameters.AddWithValue("@ex", If(esPropia AndAlso excluirSucursales IsNot Nothing, excluirSucursales.ToArray(), New Integer() {}))
                    Using dr = cmd.ExecuteReader()
                        While dr.Read()
                            Dim ex = dr.GetDecimal(2), ap = dr.GetDecimal(3)
                            dt.Rows.Add(e.Nombre, dr.GetString(0), dr.GetString(1), ex, ap, ex - ap, "", esPropia)
                        End While
                    End Using
                End Using
            Catch ex As PostgresException
                ' Una hermana con otra version de tablas no tumba el reporte: queda su aviso.
                dt.Rows.Add(e.Nombre, "", "", 0D, 0D, 0D, "No se pudo leer: " & ex.MessageText, esPropia)
            End Try
        Next
        Return dt
    End Function

End Module
