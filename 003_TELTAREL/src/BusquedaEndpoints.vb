' Registers read-only search endpoints under /api/busqueda. Each handler opens its own connection
' from Conexion.ObtenerConexion, runs one SELECT capped at 200 rows, and returns 200 OK with the
' DataTable converted by DataTableJson.AJson. Every handler binds the user's text as the @f
' parameter. Only validated identifiers are concatenated into the SQL: the supplier role column,
' the client search column, and the SAT table with its columns. An unknown supplier role or SAT
' table returns 400 with an ErrorResponseDTO instead. Branch and licence conditions come as
' ready-made SQL fragments from ClientesPos and ModulosPorCategoria and are appended to the WHERE
' clause.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Npgsql
Imports TELTAREL.Shared

Namespace TELTAREL
Public Module BusquedaEndpoints

    ''' <summary>
    ''' Maps each allowed SAT table to its key column and the column shown as its description.
    ''' Lookup ignores case, so "CAT_SAT_CLAVE_UNIDAD" is also accepted. The table name and both
    ''' column names are written straight into the SQL, so only tables listed here can ever be
    ''' queried. Any table added must have an activo column, because the query filters on
    ''' activo=true. For cat_sat_clave_unidad the nombre column is aliased to descripcion, so both
    ''' tables return the same JSON shape.
    ''' </summary>
    Private ReadOnly TablasSatPermitidas As New Dictionary(Of String, (clave As String, descripcion As String))(StringComparer.OrdinalIgnoreCase) From {
        {"cat_sat_clave_prod_serv", ("clave", "descripcion")},
        {"cat_sat_clave_unidad",    ("clave", "nombre")}}

    ''' <summary>
    ''' Each lambda's parameters are bound by name from the query string, or from the route for
    ''' {tabla}. Nullable parameters are optional, and GetValueOrDefault turns a missing flag into
    ''' False, except for extendida.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)

        ' Búsqueda de proveedores
        app.MapGet("/api/busqueda/proveedores", Function(filtro As String, empresaId As Integer?, incluirInactivos As Boolean?, soloConSaldo As Boolean?, rol As String) As IResult
                                                    ' Rol opcional: columna booleana validada por ProveedoresPos.ColumnaRolProveedor (whitelist).
                                                    Dim colRol As String = ProveedoresPos.ColumnaRolProveedor(rol)
                                                    ' A non-blank rol that ColumnaRolProveedor does not
                                                    ' recognise is rejected before any connection is
                                                    ' opened. A blank rol skips this check, and the role
                                                    ' condition is added later only when colRol is not
                                                    ' Nothing.
                                                    If Not String.IsNullOrWhiteSpace(rol) AndAlso colRol Is Nothing Then
                                                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Rol de proveedor desconocido: " & rol})
                                                    End If
                                                    ' The Using blocks dispose the connection and the
                                                    ' adapter even when Fill throws, so no connection
                                                    ' outlives the request.
                                                    Using con As NpgsqlConnection = Conexion.ObtenerConexion()
                                                        con.Open()
                                                        ' Saldo = suma de cargos CxC/CxP abiertos; ultimo_pago = fecha del documento AS0101 más reciente.
                                                        Dim sqlProv As String = "SELECT p.id, p.codigo, p.nombre, p.rfc, p.telefono," &
                                                                              " COALESCE((SELECT SUM(d.saldo) FROM ven_documentos d JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id" &
                                                                              "   WHERE d.proveedor_id=p.id AND t.afecta_cxc_cxp=true AND t.naturaleza='CARGO' AND d.estatus='ABIERTO'), 0) saldo," &
                                                                              " (SELECT MAX(d.fecha)::date FROM ven_documentos d JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id" &
                                                                              "   WHERE d.proveedor_id=p.id AND t.codigo='AS0101') ultimo_pago" &
                                                                              " FROM cat_proveedores p" &
                                                                              " WHERE " & If(incluirInactivos.GetValueOrDefault(), "1=1", "p.activo=true") &
                                                                              If(colRol IsNot Nothing, " AND p." & colRol & "=true", "") &
                                                                              ClientesPos.FiltroSucursalProveedores("p.sucursal_id") &
                                                                              If(empresaId.HasValue AndAlso empresaId.Value > 0, " AND p.empresa_id=@empresa", "") &
                                                                              If(soloConSaldo.GetValueOrDefault(), " AND EXISTS (SELECT 1 FROM ven_documentos d INNER JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id WHERE d.proveedor_id=p.id AND t.afecta_cxc_cxp=true AND t.naturaleza='CARGO' AND d.estatus='ABIERTO' AND d.saldo>0)", "") &
                                                                              " AND (p.codigo::text ILIKE @f OR sin_acentos(p.nombre::text) ILIKE sin_acentos(@f) OR p.rfc::text ILIKE @f)" &
                                                                              " ORDER BY " & If(soloConSaldo.GetValueOrDefault(), "saldo DESC, p.nombre", "p.nombre") &
                                                                              " LIMIT 200"
                                                        ' The WHERE clause starts with either "1=1" or
                                                        ' "p.activo=true", so every later fragment can begin
                                                        ' with AND. The FiltroSucursalProveedores text is
                                                        ' appended verbatim, so it has to be empty or start
                                                        ' with a conjunction. Example:
                                                        ' incluirInactivos=true, blank rol, empresaId=0 and
                                                        ' soloConSaldo=false give "WHERE 1=1", then the
                                                        ' branch fragment, then the codigo/nombre/rfc match,
                                                        ' ordered by p.nombre. With soloConSaldo=true,
                                                        ' EXISTS keeps only suppliers with at least one open
                                                        ' CARGO document whose saldo is above zero. The
                                                        ' ordering then becomes "saldo DESC, p.nombre",
                                                        ' which uses the output alias, so the largest
                                                        ' balances come first. Rows beyond 200 are dropped
                                                        ' without notice.
                                                        Using da As New NpgsqlDataAdapter(sqlProv, con)
                                                            ' The filter becomes a contains pattern, so "ab" is
                                                            ' sent as "%ab%". A missing filtro concatenates as
                                                            ' empty in VB, so the pattern is "%%", which matches
                                                            ' every non-null codigo, nombre or rfc.
                                                            da.SelectCommand.Parameters.AddWithValue("@f", "%" & filtro & "%")
                                                            ' This uses the same test as the SQL fragment that
                                                            ' adds "p.empresa_id=@empresa". The two conditions
                                                            ' must stay identical, or the placeholder and its
                                                            ' parameter will get out of step.
                                                            If empresaId.HasValue AndAlso empresaId.Value > 0 Then da.SelectCommand.Parameters.AddWithValue("@empresa", empresaId.Value)
                                                            Dim dt As New DataTable()
                                                            da.Fill(dt)
                                                            Return Results.Ok(DataTableJson.AJson(dt))
                                                        End Using
                                                    End Using
                                                End Function)

        ' Búsqueda de clientes. Parámetros opcionales: 'columna', 'extendida' y 'soloConSaldo'
        ' (sólo clientes con cargos CxC abiertos con saldo > 0).
        app.MapGet("/api/busqueda/clientes", Function(filtro As String, empresaId As Integer?, incluirInactivos As Boolean?, columna As String, extendida As Boolean?, limitarSucursalId As Integer?, soloConSaldo As Boolean?) As IResult
                                                 '   - Columna puntual (codigo/nombre/rfc): se busca sólo en esa columna, sin acentos.
                                                 '   - Sin columna válida: OR entre codigo/nombre/rfc.
                                                 Dim cols As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"codigo", "nombre", "rfc"}
                                                 ' A column is accepted only if it exactly matches
                                                 ' codigo, nombre or rfc, ignoring case. If(columna,
                                                 ' "") treats a missing value as empty, which falls
                                                 ' back to the OR search across all three columns.
                                                 ' Because the accepted text is concatenated as-is,
                                                 ' columna="RFC" produces "c.RFC". PostgreSQL folds
                                                 ' that unquoted name to lowercase, so it still
                                                 ' resolves to the rfc column.
                                                 Dim columnaLista As String = If(cols.Contains(If(columna, "")), columna, Nothing)
                                                 ' In single-column mode, codigo and rfc also go
                                                 ' through sin_acentos and ILIKE. In the OR mode only
                                                 ' nombre does, while codigo and rfc are cast to text
                                                 ' and matched with ILIKE directly.
                                                 Dim condTexto As String = If(columnaLista Is Nothing,
                                                    "(c.codigo::text ILIKE @f OR sin_acentos(c.nombre::text) ILIKE sin_acentos(@f) OR c.rfc::text ILIKE @f)",
                                                    "sin_acentos(c." & columnaLista & "::text) ILIKE sin_acentos(@f)")

                                                 Using con As NpgsqlConnection = Conexion.ObtenerConexion()
                                                     con.Open()
                                                     ' extendida (por defecto): contiene; si no: empieza con.
                                                     Dim patron As String = If(extendida.GetValueOrDefault(True), "%" & filtro & "%", filtro & "%")

                                                     ' 'saldo' = cargos CxC abiertos, 'a_favor' = abonos CxC abiertos, 'ultimo_pago' = último documento DE0101,
                                                     ' más los datos de crédito de cat_clientes.
                                                     Dim whereCliente As String = ClientesPos.FiltroSucursalClientes("c.sucursal_id")

                                                     ' saldo sums open CARGO documents of types that
                                                     ' affect CxC/CxP. a_favor sums open documents of
                                                     ' those types with any other naturaleza. Both are
                                                     ' COALESCEd to 0 when no documents match, while
                                                     ' ultimo_pago is null when no DE0101 document
                                                     ' exists. Credit fields are COALESCEd to 0 or false
                                                     ' and leave under the aliases dias_credito,
                                                     ' bloqueado and abono_minimo, so JSON consumers see
                                                     ' those names and not the column names. With
                                                     ' limitarSucursalId, clients that have no branch
                                                     ' (sucursal_id IS NULL) are kept alongside those of
                                                     ' the given branch. This applies on top of the
                                                     ' FiltroSucursalClientes fragment.
                                                     Dim sqlCli As String = "SELECT c.id, c.codigo, c.nombre, c.rfc, c.telefono," &
                                                                              " COALESCE((SELECT SUM(d.saldo) FROM ven_documentos d JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id" &
                                                                              "   WHERE d.cliente_id=c.id AND t.afecta_cxc_cxp=true AND t.naturaleza='CARGO' AND d.estatus='ABIERTO'), 0) saldo," &
                                                                              " (SELECT MAX(d.fecha)::date FROM ven_documentos d JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id" &
                                                                              "   WHERE d.cliente_id=c.id AND t.codigo='DE0101') ultimo_pago," &
                                                                              " COALESCE((SELECT SUM(d.saldo) FROM ven_documentos d JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id" &
                                                                              "   WHERE d.cliente_id=c.id AND t.afecta_cxc_cxp=true AND t.naturaleza<>'CARGO' AND d.estatus='ABIERTO'), 0) a_favor," &
                                                                              " COALESCE(c.limite_credito,0) limite_credito, COALESCE(c.plazo_credito_dias,0) dias_credito," &
                                                                              " COALESCE(c.bloquear_venta,false) bloqueado, COALESCE(c.limite_pago_efectivo,0) abono_minimo" &
                                                                              " FROM cat_clientes c" &
                                                                              " WHERE " & If(incluirInactivos.GetValueOrDefault(), "1=1", "c.activo=true") &
                                                                              If(empresaId.HasValue AndAlso empresaId.Value > 0, " AND c.empresa_id=@empresa", "") &
                                                                              whereCliente &
                                                                              If(limitarSucursalId.HasValue AndAlso limitarSucursalId.Value > 0, " AND (c.sucursal_id IS NULL OR c.sucursal_id=@sucursal)", "") &
                                                                              If(soloConSaldo.GetValueOrDefault(), " AND EXISTS (SELECT 1 FROM ven_documentos d INNER JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id WHERE d.cliente_id=c.id AND t.afecta_cxc_cxp=true AND t.naturaleza='CARGO' AND d.estatus='ABIERTO' AND d.saldo>0)", "") &
                                                                              " AND " & condTexto &
                                                                              " ORDER BY " & If(soloConSaldo.GetValueOrDefault(), "saldo DESC, c.nombre", "c.nombre") &
                                                                              " LIMIT 200"
                                                     ' Each parameter below is added under exactly the
                                                     ' same condition as its placeholder in sqlCli.
                                                     Using daCli As New NpgsqlDataAdapter(sqlCli, con)
                                                         ' extendida defaults to True when omitted, so filtro
                                                         ' "ab" becomes "%ab%", a contains match.
                                                         ' extendida=false gives "ab%", a prefix match.
                                                         daCli.SelectCommand.Parameters.AddWithValue("@f", patron)
                                                         If empresaId.HasValue AndAlso empresaId.Value > 0 Then
                                                             daCli.SelectCommand.Parameters.AddWithValue("@empresa", empresaId.Value)
                                                         End If
                                                         ' A missing, zero or negative limitarSucursalId
                                                         ' leaves only the restriction from
                                                         ' FiltroSucursalClientes.
                                                         If limitarSucursalId.HasValue AndAlso limitarSucursalId.Value > 0 Then
                                                             daCli.SelectCommand.Parameters.AddWithValue("@sucursal", limitarSucursalId.Value)
                                                         End If
                                                         Dim dtCli As New DataTable()
                                                         daCli.Fill(dtCli)
                                                         Return Results.Ok(DataTableJson.AJson(dtCli))
                                                     End Using
                                                 End Using
                                             End Function)

        ' Búsqueda de usuarios activos por nombre o usuario, filtrada con ModulosPorCategoria.FiltroUsuariosPorLicencia.
        app.MapGet("/api/busqueda/usuarios", Function(filtro As String) As IResult
                                                 ' This is the same pattern as the other endpoints:
                                                 ' one connection per request, released by Using.
                                                 Using con As NpgsqlConnection = Conexion.ObtenerConexion()
                                                     con.Open()
                                                     ' nombre goes through sin_acentos with ILIKE, while
                                                     ' usuario uses plain LIKE, which is case-sensitive
                                                     ' in PostgreSQL. So "ANA" will not match the login
                                                     ' "ana". The licence fragment sits between the WHERE
                                                     ' conditions and ORDER BY, so it has to be empty or
                                                     ' start with AND.
                                                     Using da As New NpgsqlDataAdapter(
                                                         "SELECT u.id, u.nombre, u.usuario" &
                                                         " FROM sis_usuarios u" &
                                                         " WHERE u.activo=true AND (sin_acentos(u.nombre::text) ILIKE sin_acentos(@f) OR u.usuario LIKE @f)" &
                                                         ModulosPorCategoria.FiltroUsuariosPorLicencia("u") &
                                                         " ORDER BY u.nombre LIMIT 200", con)
                                                         ' A missing filtro yields "%%", which lists up to
                                                         ' 200 active users.
                                                         da.SelectCommand.Parameters.AddWithValue("@f", "%" & filtro & "%")
                                                         Dim dt As New DataTable()
                                                         da.Fill(dt)
                                                         Return Results.Ok(DataTableJson.AJson(dt))
                                                     End Using
                                                 End Using
                                             End Function)

        ' Búsqueda de cuentas contables
        app.MapGet("/api/busqueda/cuentas-contables", Function(filtro As String) As IResult
                                                          ' Cuentas activas que aceptan movimientos; búsqueda por código o por nombre sin acentos.
                                                          Using con As NpgsqlConnection = Conexion.ObtenerConexion()
                                                              con.Open()
                                                              ' Only accounts that are both active and accept
                                                              ' movements are returned. codigo uses case-sensitive
                                                              ' LIKE, and nombre uses sin_acentos with ILIKE.
                                                              ' Results are sorted by codigo, not by name.
                                                              Using da As New NpgsqlDataAdapter(
                                                                  "SELECT id, codigo, nombre, tipo_cuenta, naturaleza" &
                                                                  " FROM tes_cuentas_contables WHERE activo=true AND acepta_movimientos=true" &
                                                                  " AND (codigo LIKE @f OR sin_acentos(nombre::text) ILIKE sin_acentos(@f))" &
                                                                  " ORDER BY codigo LIMIT 200", con)
                                                                  da.SelectCommand.Parameters.AddWithValue("@f", "%" & filtro & "%")
                                                                  Dim dt As New DataTable()
                                                                  da.Fill(dt)
                                                                  Return Results.Ok(DataTableJson.AJson(dt))
                                                              End Using
                                                          End Using
                                                      End Function)

        ' Búsqueda de tipos de documento (códigos genéricos, no por empresa)
        app.MapGet("/api/busqueda/tipos-documento", Function(filtro As String) As IResult
                                                        ' Tipos activos por código o nombre. Sin empresaId (catálogo genérico).
                                                        Using con As NpgsqlConnection = Conexion.ObtenerConexion()
                                                            con.Open()
                                                            ' There is no empresa filter, so every company sees
                                                            ' the same active document types. Results are sorted
                                                            ' by nombre, and codigo uses case-sensitive LIKE.
                                                            Using da As New NpgsqlDataAdapter(
                                                                "SELECT id, codigo, nombre, genero, naturaleza" &
                                                                " FROM ven_tipos_documento WHERE activo=true" &
                                                                " AND (codigo LIKE @f OR sin_acentos(nombre::text) ILIKE sin_acentos(@f))" &
                                                                " ORDER BY nombre LIMIT 200", con)
                                                                da.SelectCommand.Parameters.AddWithValue("@f", "%" & filtro & "%")
                                                                Dim dt As New DataTable()
                                                                da.Fill(dt)
                                                                Return Results.Ok(DataTableJson.AJson(dt))
                                                            End Using
                                                        End Using
                                                    End Function)

        ' Búsqueda de catálogos SAT. Whitelist de tablas para que el endpoint no se use para consultar tablas arbitrarias.
        app.MapGet("/api/busqueda/sat/{tabla}", Function(tabla As String, filtro As String) As IResult
                                                    ' The route value is checked against the dictionary
                                                    ' before it reaches any SQL. ContainsKey uses the
                                                    ' dictionary's case-insensitive comparer.
                                                    If Not TablasSatPermitidas.ContainsKey(tabla) Then
                                                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Tabla no permitida: " & tabla})
                                                    End If
                                                    ' mapeo holds the key and description column names
                                                    ' that are written into the query.
                                                    Dim mapeo = TablasSatPermitidas(tabla)
                                                    Using con As NpgsqlConnection = Conexion.ObtenerConexion()
                                                        con.Open()
                                                        ' cat_sat_clave_prod_serv tiene palabras_similares: se busca además ahí.
                                                        ' Para las demás tablas sólo clave/descripción.
                                                        Dim extraCols As String = If(tabla.Equals("cat_sat_clave_prod_serv", StringComparison.OrdinalIgnoreCase),
                                                            " OR sin_acentos(palabras_similares::text) ILIKE sin_acentos(@f)", "")
                                                        ' The request's own tabla text is what gets
                                                        ' interpolated, but it has already passed the
                                                        ' whitelist check. Example: "cat_sat_clave_unidad"
                                                        ' gives "SELECT clave clave, nombre descripcion FROM
                                                        ' cat_sat_clave_unidad WHERE activo=true AND (clave
                                                        ' LIKE @f OR nombre LIKE @f) ORDER BY nombre LIMIT
                                                        ' 200". For cat_sat_clave_prod_serv, extraCols adds
                                                        ' the palabras_similares condition inside the same
                                                        ' parentheses. Only that condition is accent- and
                                                        ' case-insensitive; clave and the description use
                                                        ' plain LIKE.
                                                        Dim sql As String = $"SELECT {mapeo.clave} clave, {mapeo.descripcion} descripcion FROM {tabla} " &
                                                                            $"WHERE activo=true AND ({mapeo.clave} LIKE @f OR {mapeo.descripcion} LIKE @f{extraCols}) " &
                                                                            $"ORDER BY {mapeo.descripcion} LIMIT 200"
                                                        Using da As New NpgsqlDataAdapter(sql, con)
                                                            ' The same contains pattern is used here, so a
                                                            ' missing filtro lists up to 200 active rows in
                                                            ' description order.
                                                            da.SelectCommand.Parameters.AddWithValue("@f", "%" & filtro & "%")
                                                            Dim dt As New DataTable()
                                                            da.Fill(dt)
                                                            Return Results.Ok(DataTableJson.AJson(dt))
                                                        End Using
                                                    End Using
                                                End Function)

    End Sub

End Module
End Namespace
