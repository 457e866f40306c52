' Manages the document folio series stored in ven_documentos_folios. A series can be looked up for
' a branch and document type, inserted or updated, or made the single active series of its
' emission point. Two listing queries build a grid and a report from the same table joined to
' branch, document type and caja data. Each method opens its own connection, and only
' MarcarSerieActiva works inside a transaction. Both listings apply the same branch restriction
' from Sesion and append its company filter fragment before their own filters.
Imports System
Imports System.Data
Imports System.Data.Common
Imports Npgsql

Public Module FoliosPos

    ''' <summary>
    ''' The series is matched through a citext cast, so the comparison ignores letter case, and only
    ''' the first matching row is read.
    ''' </summary>
    Public Function BuscarSerieExistente(sucursalId As Integer,
                                         tipoDocumentoId As Integer,
                                         serie As String) As FolioSerieExistenteDTO
        Using cn = Conexion.ObtenerConexion()
            cn.Open()

            Using cmd As New NpgsqlCommand("SELECT id, ultimo_folio FROM ven_documentos_folios " &
                                           "WHERE sucursal_id=@s AND tipo_documento_id=@t AND serie=@serie::citext", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                cmd.Parameters.AddWithValue("@t", tipoDocumentoId)
                cmd.Parameters.AddWithValue("@serie", serie)

                Using dr = cmd.ExecuteReader()
                    ' When no row matches, a DTO is returned with none of its values assigned.
                    If Not dr.Read Then Return New FolioSerieExistenteDTO

                    Return New FolioSerieExistenteDTO With {
                        .Id = dr.GetInt32(0),
                        .UltimoFolio = dr.GetInt64(1)
                    }
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Id 0 inserts a new row and returns its generated id, while any other Id updates that row and
    ''' returns the same Id.
    ''' </summary>
    Public Function GuardarSerieFolio(dto As SerieFolioGuardarDTO) As Integer
        Dim esNuevo As Boolean = (dto.Id = 0)

        Using cn = Conexion.ObtenerConexion()
            cn.Open()

            If esNuevo Then
                Using cmd As New NpgsqlCommand(
                    "INSERT INTO ven_documentos_folios " &
                    "(sucursal_id, tipo_documento_id, caja_id, serie, ultimo_folio, activo) " &
                    "VALUES (@s, @t, @c, @serie, @f, @a)", cn)
                    cmd.Parameters.AddWithValue("@s", dto.SucursalId)
                    cmd.Parameters.AddWithValue("@t", dto.TipoDocumentoId)
                    ' A CajaId without a value is stored as NULL, which ObtenerGrid later shows as
                    ' '(general)'.
                    cmd.Parameters.AddWithValue("@c", If(dto.CajaId.HasValue, CType(dto.CajaId.Value, Object), DBNull.Value))
                    cmd.Parameters.AddWithValue("@serie", dto.Serie)
                    cmd.Parameters.AddWithValue("@f", dto.UltimoFolio)
                    cmd.Parameters.AddWithValue("@a", dto.Activo)
                    cmd.ExecuteNonQuery()
                    ' The new id is taken from CompatibilidadPg.LastInsertedId on the same command
                    ' and connection, then narrowed with CInt.
                    Return CInt(CompatibilidadPg.LastInsertedId(cmd))
                End Using
            Else
                Using cmd As New NpgsqlCommand(
                    "UPDATE ven_documentos_folios SET " &
                    "caja_id=@c, serie=@serie::citext, ultimo_folio=@f, activo=@a WHERE id=@id", cn)
                    cmd.Parameters.AddWithValue("@c", If(dto.CajaId.HasValue, CType(dto.CajaId.Value, Object), DBNull.Value))
                    cmd.Parameters.AddWithValue("@serie", dto.Serie)
                    cmd.Parameters.AddWithValue("@f", dto.UltimoFolio)
                    cmd.Parameters.AddWithValue("@a", dto.Activo)
                    cmd.Parameters.AddWithValue("@id", dto.Id)
                    cmd.ExecuteNonQuery()
                    Return dto.Id
                End Using
            End If
        End Using
    End Function

    ''' <summary>
    ''' The deactivation of the other series and the activation of this one commit together, so a
    ''' failure leaves every activo flag as it was.
    ''' </summary>
    Public Sub MarcarSerieActiva(id As Integer)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    Dim sucursalId As Integer, tipoId As Integer, cajaId As Object

                    ' FOR UPDATE locks the chosen row until the transaction ends.
                    Using cmd As New NpgsqlCommand(
                        "SELECT sucursal_id, tipo_documento_id, caja_id " &
                        "FROM ven_documentos_folios WHERE id=@id FOR UPDATE", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", id)
                        Using dr = cmd.ExecuteReader()
                            If Not dr.Read Then
                                ' This throw happens inside the Try, so the rollback below runs
                                ' before the exception goes on to the caller.
                                Throw New InvalidOperationException("Serie no encontrada.")
                            End If
                            sucursalId = dr.GetInt32(0)
                            tipoId = dr.GetInt32(1)
                            ' caja_id is kept as Object so that DBNull can decide which SQL
                            ' comparison the next statement uses.
                            cajaId = If(dr.IsDBNull(2), CType(DBNull.Value, Object), dr.GetValue(2))
                        End Using
                    End Using

                    ' Desactiva todas las series del mismo punto de emision (sucursal+tipo+caja)
                    Using cmd As New NpgsqlCommand(
                        "UPDATE ven_documentos_folios SET activo=false " &
                        "WHERE sucursal_id=@s AND tipo_documento_id=@t " &
                        "AND caja_id" & If(IsDBNull(cajaId), " IS NULL", "=@c") &
                        " AND id<>@id", cn)
                        ' caja_id=NULL never matches in SQL, so a series without a caja uses IS
                        ' NULL instead. It then deactivates only other series without a caja for
                        ' the same branch and type, not those bound to a specific caja.
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@s", sucursalId)
                        cmd.Parameters.AddWithValue("@t", tipoId)
                        ' @c is only added when the text contains =@c, which keeps the parameters
                        ' in step with the clause.
                        If Not IsDBNull(cajaId) Then cmd.Parameters.AddWithValue("@c", cajaId)
                        cmd.Parameters.AddWithValue("@id", id)
                        cmd.ExecuteNonQuery()
                    End Using

                    ' This runs after the others are switched off, so the row ends up active even
                    ' if it was inactive before.
                    Using cmd As New NpgsqlCommand("UPDATE ven_documentos_folios SET activo=true WHERE id=@id", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", id)
                        cmd.ExecuteNonQuery()
                    End Using

                    tx.Commit()
                Catch
                    ' The rollback is followed by a bare Throw, so the caller gets the original
                    ' exception.
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns rows for the maintenance grid, with activo rendered as the text 'Si' or 'No' and a
    ''' NULL caja shown as '(general)'.
    ''' </summary>
    Public Function ObtenerGrid(Optional filtroTexto As String = "") As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim sql = "SELECT f.id, f.sucursal_id, s.nombre sucursal, " &
                      "td.id tipo_id, td.codigo tipo_codigo, td.nombre tipo_documento, " &
                      "COALESCE(td.modulo_codigo,'') modulo, " &
                      "f.caja_id, COALESCE(c.codigo,'(general)') caja, " &
                      "f.serie, f.ultimo_folio, " &
                      "CASE WHEN f.activo=true THEN 'Si' ELSE 'No' END activo " &
                      "FROM ven_documentos_folios f " &
                      "INNER JOIN sis_sucursales s ON s.id = f.sucursal_id " &
                      "INNER JOIN ven_tipos_documento td ON td.id = f.tipo_documento_id " &
                      "LEFT JOIN cat_cajas c ON c.id = f.caja_id " &
                      "WHERE 1=1"

            ' Without access to every branch, rows are limited to the permitted ids, so {2,5} adds
            ' "AND f.sucursal_id IN (2,5)". An empty list adds "AND 1=0", which returns no rows.
            If Not Sesion.AccesoTodasSucursales Then
                sql &= If(Sesion.SucursalesPermitidas.Count > 0,
                                     " AND f.sucursal_id IN (" & String.Join(",", Sesion.SucursalesPermitidas) & ")",
                                     " AND 1=0")
            End If
            ' The company fragment is appended exactly as Sesion returns it, applied to the
            ' branch's empresa_id.
            sql &= Sesion.FragmentoFiltroEmpresa("s.empresa_id", False)

            ' A single @txt value is matched case-insensitively as a substring of five columns.
            ' For example, " a1 " becomes "%a1%".
            If Not String.IsNullOrWhiteSpace(filtroTexto) Then
                sql &= " AND (f.serie ILIKE @txt OR td.codigo ILIKE @txt OR " &
                               "td.nombre ILIKE @txt OR s.nombre ILIKE @txt OR " &
                               "COALESCE(c.codigo,'') ILIKE @txt)"
            End If
            ' Sorting uses the caja alias, so series without a caja sort under the text
            ' '(general)'.
            sql &= " ORDER BY s.nombre, td.codigo, caja, f.serie"

            Using da As New NpgsqlDataAdapter(sql, cn)
                If Not String.IsNullOrWhiteSpace(filtroTexto) Then
                    ' The parameter is added under the same condition that added the ILIKE clause.
                    da.SelectCommand.Parameters.AddWithValue("@txt", "%" & filtroTexto.Trim & "%")
                End If
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' A null or blank argument adds no filter. soloActivas limits the rows to active series.
    ''' </summary>
    Public Function ObtenerReporte(empresaId As Integer?, sucursalId As Integer?,
                                   moduloCodigo As String, tipoDocumentoId As Integer?,
                                   soloActivas As Boolean) As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' punto_emision is derived from the series text. For example, 'FC12-…' becomes 'Caja '
            ' plus the joined caja code, or '12' when no caja is linked. 'A3-…' becomes 'Almacen '
            ' plus the code of almacen id 3. The C test is checked first, and without either
            ' pattern the substring is NULL, so the almacen join finds nothing.
            Dim sql = "
SELECT e.codigo AS empresa_codigo, e.nombre AS empresa, s.codigo AS sucursal_codigo, s.nombre AS sucursal,
       COALESCE(td.modulo_codigo,'(sin modulo)') AS modulo, td.codigo AS tipo_codigo, td.nombre AS tipo_documento,
       f.serie,
       CASE
         WHEN f.serie ~ '^[^-]*C[0-9]+-' THEN 'Caja ' || COALESCE(c.codigo, substring(f.serie from 'C([0-9]+)-'))
         WHEN f.serie ~ '^[^-]*A[0-9]+-' THEN 'Almacen ' || COALESCE(a.codigo, substring(f.serie from 'A([0-9]+)-'))
         ELSE '(sin punto de emision)'
       END AS punto_emision,
       f.ultimo_folio,
       CASE WHEN f.activo=true THEN 'Si' ELSE 'No' END AS activa
FROM ven_documentos_folios f
INNER JOIN sis_sucursales s ON s.id = f.sucursal_id
INNER JOIN tes_empresas e ON e.id = s.empresa_id
INNER JOIN ven_tipos_documento td ON td.id = f.tipo_documento_id
LEFT JOIN cat_cajas c ON c.id = f.caja_id
LEFT JOIN cat_almacenes a ON a.id = NULLIF(substring(f.serie from 'A([0-9]+)-'),'')::int
WHERE 1=1"
            If Not Sesion.AccesoTodasSucursales Then
                sql &= If(Sesion.SucursalesPermitidas.Count > 0,
                                     " AND f.sucursal_id IN (" & String.Join(",", Sesion.SucursalesPermitidas) & ")",
                                     " AND 1=0")
            End If
            sql &= Sesion.FragmentoFiltroEmpresa("s.empresa_id", False)
            If empresaId.HasValue Then sql &= " AND s.empresa_id=@emp"
            If sucursalId.HasValue Then sql &= " AND f.sucursal_id=@suc"
            If Not String.IsNullOrWhiteSpace(moduloCodigo) Then sql &= " AND td.modulo_codigo=@mod"
            If tipoDocumentoId.HasValue Then sql &= " AND f.tipo_documento_id=@tipo"
            If soloActivas Then sql &= " AND f.activo=true"
            ' A missing module sorts as 'zzz', which places it after most named modules within a
            ' branch.
            sql &= " ORDER BY e.codigo, s.codigo, COALESCE(td.modulo_codigo,'zzz'), td.codigo, punto_emision, f.serie"

            Using da As New NpgsqlDataAdapter(sql, cn)
                ' Each parameter is added under the same condition as its clause above.
                If empresaId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@emp", empresaId.Value)
                If sucursalId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@suc", sucursalId.Value)
                If Not String.IsNullOrWhiteSpace(moduloCodigo) Then da.SelectCommand.Parameters.AddWithValue("@mod", moduloCodigo)
                If tipoDocumentoId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@tipo", tipoDocumentoId.Value)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

End Module
