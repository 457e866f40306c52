' Reads and writes supplier rows in PostgreSQL through Npgsql: it changes a supplier's credit term
' and logs the change, lists suppliers of a given role for a picker, loads one supplier's detail
' row, checks an RFC against suppliers and clients, and inserts or updates a supplier inside a
' transaction. Each method that touches the database opens its own connection from
' Conexion.ObtenerConexion and releases it when its Using block ends, so no connection or
' transaction crosses calls. The only shared state is the pair of role constants.
' ColumnaRolProveedor turns those roles into flag column names, and the picker query splices that
' name into its SQL.
Imports Npgsql
Imports NpgsqlTypes
Imports System.Security.Cryptography


Public Module ProveedoresPos
    ''' <summary>
    ''' Input is trimmed and upper-cased before it is compared with these values, so "maquila " also
    ''' matches.
    ''' </summary>
    Public Const RolProveedorMaquila As String = "MAQUILA"
    Public Const RolProveedorTransporte As String = "TRANSPORTE"

    ''' <summary>
    ''' Checks the range, reads the old term, writes the new one, logs "old -&gt; new" and returns
    ''' the old value. For example, a stored NULL term is read as 0 through COALESCE, so setting 30
    ''' logs "0 -&gt; 30" and returns 0.
    ''' </summary>
    Public Function ActualizarPlazoCredito(proveedorId As Integer, dias As Integer) As Integer
        If dias < 0 OrElse dias > 3650 Then
            Throw New ArgumentException("Los dias de credito deben estar entre 0 y 3650.")
        End If
        Dim anterior As Integer
        Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
            conn.Open()
            ' The company filter fragment makes a supplier from another company return no row. The
            ' method then throws here, and the UPDATE below, which has no company filter of its
            ' own, never runs.
            Using cmdev As New NpgsqlCommand("SELECT COALESCE(plazo_credito_dias,0) FROM cat_proveedores WHERE id=@id" & Sesion.FragmentoFiltroEmpresa("empresa_id", False), conn)
                cmdev.Parameters.AddWithValue("@id", proveedorId)
                Dim ev As Object = cmdev.ExecuteScalar()
                ' Nothing means no row was found. A row whose term is NULL reaches Convert.ToInt32
                ' as 0 because of COALESCE, never as DBNull.
                If ev Is Nothing Then Throw New ArgumentException("El proveedor no existe.")
                anterior = Convert.ToInt32(ev)
            End Using
            Using cmd As New NpgsqlCommand("UPDATE cat_proveedores SET plazo_credito_dias=@d, updated_at=CURRENT_TIMESTAMP WHERE id=@id", conn)
                cmd.Parameters.AddWithValue("@d", dias)
                cmd.Parameters.AddWithValue("@id", proveedorId)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' The log is written after the connection is disposed. The UPDATE ran without a
        ' transaction, so it is already stored even if logging throws.
        Bitacora.RegistrarBitacora("PLAZO_CREDITO_PROVEEDOR", "cat_proveedores", proveedorId,
                                   $"Dias de credito {anterior} -> {dias}")
        Return anterior
    End Function

    ''' <summary>
    ''' Returns the flag column for a known role and Nothing otherwise. A null role is treated as
    ''' empty and falls to Case Else. For example, " transporte" returns "es_transportista".
    ''' </summary>
    Public Function ColumnaRolProveedor(rol As String) As String
        Select Case (If(rol, "")).Trim().ToUpperInvariant()
            Case RolProveedorMaquila : Return "es_maquilador"
            Case RolProveedorTransporte : Return "es_transportista"
            Case Else : Return Nothing
        End Select
    End Function

    Public Function ObtenerProveedoresPorRolParaCombo(rol As String, empresaId As Integer) As DataTable
        ' The column name is concatenated into SQL, so it can only be one of the two literals
        ' returned above. Any other role is rejected before a query is built.
        Dim col = ColumnaRolProveedor(rol)
        If col Is Nothing Then Throw New ArgumentException("Rol de proveedor desconocido: " & If(rol, "(vacio)"))
        ' CONCAT treats NULL as empty, so a supplier with no code is shown as "Name ()".
        Dim sql = "SELECT id, CONCAT(nombre,' (',codigo,')') descripcion FROM cat_proveedores" &
                  " WHERE activo=true AND " & col & "=true" &
                  If(empresaId > 0, " AND empresa_id=@empresa", "") & " ORDER BY nombre"
        Dim dt As New DataTable()
        Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
            conn.Open()
            Using da As New NpgsqlDataAdapter(sql, conn)
                If empresaId > 0 Then da.SelectCommand.Parameters.AddWithValue("@empresa", empresaId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' An unknown id gives a table with no rows rather than an error. The activo column comes back
    ''' as the text 'Si' or 'No', not as a boolean, and this query applies no company filter.
    ''' </summary>
    Public Function ObtenerProveedorDetalle(proveedorId As Integer) As DataTable
        Dim sql As String = "SELECT id,empresa_id,codigo,nombre,rfc,email,direccion1,direccion2,poblacion,estado,codigo_postal,telefono,telefono2,telefono3,agente,grupo_proveedor_id,zona_id,moneda_id,limite_credito,plazo_credito_dias,descuento1,descuento2,descuento3,bloquear_compra,CASE WHEN activo=true THEN 'Si' ELSE 'No' END activo,curp,nacionalidad,numero_registro_id_trib,razon_social,cp_fiscal,es_maquilador,es_transportista,capturar_sin_impuestos FROM cat_proveedores WHERE id=@id"
        Dim dt As New DataTable()
        Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
            conn.Open()
            Using da As New NpgsqlDataAdapter(sql, conn)
                da.SelectCommand.Parameters.AddWithValue("@id", proveedorId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Runs two lookups on one connection and fills separate DTO fields for each match. Fields are
    ''' left unset when nothing matches. The ::citext cast makes the RFC comparison
    ''' case-insensitive.
    ''' </summary>
    Public Function ValidarRfcDuplicado(rfc As String, idExcluir As Integer, empresaId As Integer) As ProveedorRfcDuplicadoDTO
        Dim resultado As New ProveedorRfcDuplicadoDTO()
        Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
            conn.Open()
            ' idExcluir keeps the supplier being edited from matching its own RFC.
            Using cmd As New NpgsqlCommand("SELECT codigo,nombre FROM cat_proveedores WHERE rfc=@rfc::citext AND id<>@id AND empresa_id=@empresa LIMIT 1", conn)
                cmd.Parameters.AddWithValue("@rfc", rfc)
                cmd.Parameters.AddWithValue("@id", idExcluir)
                cmd.Parameters.AddWithValue("@empresa", empresaId)
                Using dr = cmd.ExecuteReader()
                    If dr.Read() Then
                        resultado.ProveedorDuplicadoCodigo = dr("codigo").ToString()
                        resultado.ProveedorDuplicadoNombre = dr("nombre").ToString()
                    End If
                End Using
            End Using
            ' Clients are searched without an id exclusion because they are a different table. A
            ' client with the same RFC is reported separately from a duplicate supplier.
            Using cmd As New NpgsqlCommand("SELECT codigo,nombre FROM cat_clientes WHERE rfc=@rfc::citext AND empresa_id=@empresa LIMIT 1", conn)
                cmd.Parameters.AddWithValue("@rfc", rfc)
                cmd.Parameters.AddWithValue("@empresa", empresaId)
                Using dr = cmd.ExecuteReader()
                    If dr.Read() Then
                        resultado.ClienteMismoRfcCodigo = dr("codigo").ToString()
                        resultado.ClienteMismoRfcNombre = dr("nombre").ToString()
                    End If
                End Using
            End Using
        End Using
        Return resultado
    End Function

    ''' <summary>
    ''' An Id of 0 selects the insert path. The result is (new or existing id, False) on success, or
    ''' (0, True) when a unique constraint rejects the row.
    ''' </summary>
    Public Function GuardarProveedor(dto As ProveedorGuardarDTO) As (proveedorId As Integer, rfcDuplicado As Boolean)
        Dim esInsert As Boolean = (dto.Id = 0)
        Dim sqlInsert As String = "INSERT INTO cat_proveedores(empresa_id,codigo,nombre,rfc,email,direccion1,direccion2,poblacion,estado,codigo_postal,telefono,telefono2,telefono3,agente,grupo_proveedor_id,zona_id,moneda_id,limite_credito,plazo_credito_dias,descuento1,descuento2,descuento3,bloquear_compra,activo,curp,nacionalidad,numero_registro_id_trib,razon_social,cp_fiscal,es_maquilador,es_transportista,capturar_sin_impuestos) VALUES(@empresa,@codigo,@nombre,@rfc,@email,@direccion,@colonia,@poblacion,@estado,@cp,@telefono,@telefono2,@telefono3,@agente,@grupo,@zona,@moneda,@limite,@plazo,@desc1,@desc2,@desc3,@bloquear,@activo,@curp,@nacionalidad,@numRegIdTrib,@razonSocial,@cpFiscal,@esMaquilador,@esTransportista,COALESCE(@sinImpuestos,false))"
        Dim sqlUpdate As String = "UPDATE cat_proveedores SET codigo=@codigo::citext,nombre=@nombre,rfc=@rfc::citext,email=@email,direccion1=@direccion,direccion2=@colonia,poblacion=@poblacion,estado=@estado,codigo_postal=@cp,telefono=@telefono,telefono2=@telefono2,telefono3=@telefono3,agente=@agente,grupo_proveedor_id=@grupo,zona_id=@zona,moneda_id=@moneda,limite_credito=@limite,plazo_credito_dias=@plazo,descuento1=@desc1,descuento2=@desc2,descuento3=@desc3,bloquear_compra=@bloquear,activo=@activo,curp=@curp,nacionalidad=@nacionalidad,numero_registro_id_trib=@numRegIdTrib,razon_social=@razonSocial,cp_fiscal=@cpFiscal,es_maquilador=@esMaquilador,es_transportista=@esTransportista,capturar_sin_impuestos=COALESCE(@sinImpuestos,capturar_sin_impuestos) WHERE id=@id"

        Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
            conn.Open()
            Using tx = conn.BeginTransaction()
                Dim codigo As String = If(dto.Codigo, "").Trim()
                ' A code is only ensured on insert, and it is ensured inside the same transaction,
                ' so a rollback also discards the generated code. On update the trimmed code is
                ' sent as given.
                If esInsert Then codigo = CodigosPos.AsegurarCodigo(conn, tx, "proveedores", dto.EmpresaId, codigo)
                dto.Codigo = codigo

                ' Si el codigo resulta vacio en la ruta de edicion,
                ' se conserva el valor actual.
                Dim sqlEfectivo As String = If(esInsert, sqlInsert, sqlUpdate).Replace("codigo=@codigo::citext", "codigo=COALESCE(NULLIF(@codigo,'')::citext,codigo)")
                Using cmd As New NpgsqlCommand(sqlEfectivo, conn, tx)
                    ' The insert statement does not reference @id, so 0 is only a filler there.
                    cmd.Parameters.AddWithValue("@id", If(esInsert, 0, dto.Id))
                    cmd.Parameters.AddWithValue("@empresa", dto.EmpresaId)
                    cmd.Parameters.AddWithValue("@codigo", codigo)
                    cmd.Parameters.AddWithValue("@nombre", dto.Nombre)
                    ' This pattern sends NULL for Nothing. An empty string is still stored as an
                    ' empty string.
                    cmd.Parameters.AddWithValue("@rfc", If(CObj(dto.Rfc), DBNull.Value))
                    cmd.Parameters.AddWithValue("@email", If(CObj(dto.Email), DBNull.Value))
                    cmd.Parameters.AddWithValue("@direccion", If(CObj(dto.Direccion), DBNull.Value))
                    cmd.Parameters.AddWithValue("@colonia", If(CObj(dto.Colonia), DBNull.Value))
                    cmd.Parameters.AddWithValue("@poblacion", If(CObj(dto.Poblacion), DBNull.Value))
                    cmd.Parameters.AddWithValue("@estado", If(CObj(dto.Estado), DBNull.Value))
                    cmd.Parameters.AddWithValue("@cp", If(CObj(dto.CodigoPostal), DBNull.Value))
                    cmd.Parameters.AddWithValue("@telefono", If(CObj(dto.Telefono), DBNull.Value))
                    cmd.Parameters.AddWithValue("@telefono2", If(CObj(dto.Telefono2), DBNull.Value))
                    cmd.Parameters.AddWithValue("@telefono3", If(CObj(dto.Telefono3), DBNull.Value))
                    cmd.Parameters.AddWithValue("@agente", If(CObj(dto.Agente), DBNull.Value))
                    cmd.Parameters.AddWithValue("@grupo", If(CObj(dto.GrupoId), DBNull.Value))
                    cmd.Parameters.AddWithValue("@zona", If(CObj(dto.ZonaId), DBNull.Value))
                    cmd.Parameters.AddWithValue("@moneda", If(CObj(dto.MonedaId), DBNull.Value))
                    cmd.Parameters.AddWithValue("@limite", dto.LimiteCredito)
                    cmd.Parameters.AddWithValue("@plazo", dto.PlazoCreditoDias)
                    cmd.Parameters.AddWithValue("@desc1", dto.Descuento1)
                    cmd.Parameters.AddWithValue("@desc2", dto.Descuento2)
                    cmd.Parameters.AddWithValue("@desc3", dto.Descuento3)
                    cmd.Parameters.AddWithValue("@bloquear", dto.BloquearCompra)
                    cmd.Parameters.AddWithValue("@activo", dto.Activo)
                    cmd.Parameters.AddWithValue("@curp", If(CObj(dto.Curp), DBNull.Value))
                    ' A blank or whitespace-only nationality is stored as "NACIONAL".
                    cmd.Parameters.AddWithValue("@nacionalidad", If(String.IsNullOrWhiteSpace(dto.Nacionalidad), "NACIONAL", dto.Nacionalidad))
                    cmd.Parameters.AddWithValue("@numRegIdTrib", If(CObj(dto.NumeroRegistroIdTrib), DBNull.Value))
                    cmd.Parameters.AddWithValue("@razonSocial", If(CObj(dto.RazonSocial), DBNull.Value))
                    cmd.Parameters.AddWithValue("@cpFiscal", If(CObj(dto.CpFiscal), DBNull.Value))
                    cmd.Parameters.AddWithValue("@esMaquilador", dto.EsMaquilador)
                    cmd.Parameters.AddWithValue("@esTransportista", dto.EsTransportista)
                    ' capturar_sin_impuestos: NULL si no se envio (solo se actualiza
                    ' cuando el formulario si lo manda). Asi no sobreescribimos
                    ' el valor con un UPDATE que no gestiona este toggle.
                    cmd.Parameters.Add(New NpgsqlParameter("@sinImpuestos", NpgsqlTypes.NpgsqlDbType.Boolean) With {.Value = If(CObj(dto.CapturarSinImpuestos), DBNull.Value)})
                    Try
                        cmd.ExecuteNonQuery()
                    Catch ex As PostgresException When ex.SqlState = "23505"
                        tx.Rollback()
                        Return (0, True)
                    End Try

                    ' The new id is read from the command before commit. On update, dto.Id is
                    ' returned even if no row matched the WHERE clause.
                    Dim idGuardado As Integer = If(esInsert, CInt(CompatibilidadPg.LastInsertedId(cmd)), dto.Id)
                    ' Any other exception skips this commit, and disposing the uncommitted
                    ' transaction rolls the statement back.
                    tx.Commit()
                    Return (idGuardado, False)
                End Using
            End Using
        End Using
    End Function
End Module
