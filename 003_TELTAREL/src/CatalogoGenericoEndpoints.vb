Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Npgsql

Namespace TELTAREL

''' <summary>
''' Generic catalogue endpoints. Two allow-lists gate table names: TablasPermitidas for reading,
''' TablasCatalogoSimplePermitidas for the generic save. Both compare case-insensitively.
''' </summary>
Public Module CatalogoGenericoEndpoints

    ' Tablas de catalogo que se pueden listar genericamente
    Private ReadOnly TablasPermitidas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "sis_sucursales", "cat_proveedores", "cat_clientes", "cat_almacenes",
        "tes_empresas", "cat_formas_pago", "cat_conceptos_gasto", "sis_monedas",
        "cat_unidades_medida", "tes_repositorios_financieros", "cat_impuestos",
        "cat_listas_precios", "cat_lineas_articulo", "cat_zonas", "log_vehiculos",
        "log_choferes", "pro_centros_trabajo", "cat_cajas", "cat_grupos_articulo",
        "cat_grupos_clientes", "cat_grupos_proveedores", "cat_marcas",
        "cat_vendedores", "sis_modulos", "ven_tipos_documento",
        "tes_cuentas_contables", "log_puntos_revision",
        "cat_articulo_codigos_barras", "cat_sat_objeto_impuesto", "cat_sat_pais",
        "sis_perfiles",
        "cat_agrupadores", "cat_conceptos_cobranza",
        "cat_tipos_producto",
        "nom_puestos",
        "cat_sat_forma_pago"}

    ' Catalogos simples (4 columnas, generico) cuya escritura usa el guardado generico
    Private ReadOnly TablasCatalogoSimplePermitidas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "cat_grupos_articulo", "cat_marcas", "cat_unidades_medida", "sis_monedas",
        "cat_impuestos", "cat_formas_pago", "cat_grupos_clientes", "cat_zonas",
        "cat_listas_precios", "cat_vendedores", "cat_grupos_proveedores", "log_puntos_revision",
        "sis_modulos", "cat_agrupadores", "cat_conceptos_cobranza", "cat_tipos_producto"}

    ''' <summary>
    ''' Registers the catalogue routes. Handlers that open their own connection dispose of it
    ''' through Using, also on early returns.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)

        ' Dropdown "Responsable" (y similares): usuarios activos. No filtra por sucursal:
        ' los usuarios roam entre sucursales (un admin opera en todas); la sucursal no los acota aqui.
        ' Solo se aplica el filtro de usuarios segun la licencia.
        app.MapGet("/api/catalogos/usuarios-activos", Function() As IResult
                                                          ' The licence fragment is concatenated between
                                                          ' activo=true and ORDER BY, so it must be empty or
                                                          ' begin with its own AND.
                                                          Using con = Conexion.ObtenerConexion()
                                                              con.Open()
                                                              Using da As New NpgsqlDataAdapter(
                                                                  "SELECT u.id, u.nombre, u.usuario " &
                                                                  "FROM sis_usuarios u WHERE u.activo=true" & ModulosPorCategoria.FiltroUsuariosPorLicencia("u") & " ORDER BY u.nombre", con)
                                                                  Dim dt As New DataTable()
                                                                  da.Fill(dt)
                                                                  Return Results.Ok(DataTableJson.AJson(dt))
                                                              End Using
                                                          End Using
                                                      End Function)

        ' Sucursales a las que el usuario tiene acceso (para el dropdown de sucursal del encabezado)
        app.MapGet("/api/catalogos/sucursales-con-acceso", Function() As IResult
                                                               Return Results.Ok(DataTableJson.AJson(CatalogosPos.ObtenerSucursalesConAcceso()))
                                                           End Function)

        ' Catalogo generico: trae todos los registros de una tabla de catalogo
        app.MapGet("/api/catalogos/tabla/{tabla}", Function(tabla As String, soloActivos As Boolean?) As IResult
                                                       ' tabla is later concatenated into the SQL text,
                                                       ' since a table name cannot be a parameter, so this
                                                       ' allow-list check has to run before any query is
                                                       ' built.
                                                       If Not TablasPermitidas.Contains(tabla) Then
                                                           Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Tabla no permitida: " & tabla})
                                                       End If
                                                       tabla = tabla.ToLowerInvariant()

                                                       Try
                                                           Using con = Conexion.ObtenerConexion()
                                                               con.Open()

                                                               ' 1. Detectar columnas
                                                               Dim tablaTieneEmpresaId As Boolean
                                                               ' Column checks are limited to current_schema().
                                                               ' Each flag only decides whether a filter is
                                                               ' appended, and a missing column simply skips that
                                                               ' filter.
                                                               Using cmd = New NpgsqlCommand("SELECT COUNT(*) FROM information_schema.columns WHERE table_schema=current_schema() AND table_name=@t AND column_name='empresa_id'", con)
                                                                   cmd.Parameters.AddWithValue("@t", tabla)
                                                                   tablaTieneEmpresaId = Convert.ToInt32(cmd.ExecuteScalar()) > 0
                                                               End Using

                                                               Dim tablaTieneActivo As Boolean
                                                               Using cmd = New NpgsqlCommand("SELECT COUNT(*) FROM information_schema.columns WHERE table_schema=current_schema() AND table_name=@t AND column_name='activo'", con)
                                                                   cmd.Parameters.AddWithValue("@t", tabla)
                                                                   tablaTieneActivo = Convert.ToInt32(cmd.ExecuteScalar()) > 0
                                                               End Using

                                                               ' Buscar la mejor columna para ordenar
                                                               Dim columnaOrden As String = Nothing
                                                               ' Prefers nombre over codigo. If the table has
                                                               ' neither, res is Nothing and the list comes back
                                                               ' unordered, except for cat_almacenes.
                                                               Using cmd = New NpgsqlCommand("SELECT column_name FROM information_schema.columns WHERE table_schema=current_schema() AND table_name=@t AND column_name IN ('nombre','codigo') ORDER BY CASE column_name::text WHEN 'nombre' THEN 1 WHEN 'codigo' THEN 2 ELSE 3 END LIMIT 1", con)
                                                                   cmd.Parameters.AddWithValue("@t", tabla)
                                                                   Dim res = cmd.ExecuteScalar()
                                                                   If res IsNot Nothing Then columnaOrden = res.ToString()
                                                               End Using

                                                               ' Almacenes: se listan en el orden en que se dan de alta (columna "orden"),
                                                               ' usada por el picking al recorrer los almacenes. "orden" se antepone a la
                                                               ' columna por defecto para que el listado se ordene segun el Orden asignado.
                                                               If String.Equals(tabla, "cat_almacenes", StringComparison.OrdinalIgnoreCase) Then
                                                                   ' Example: with a nombre column this gives "orden,
                                                                   ' nombre"; with neither nombre nor codigo it gives
                                                                   ' "orden, id".
                                                                   columnaOrden = "orden, " & If(columnaOrden, "id")
                                                               End If

                                                               ' 2. Construir query - todos los catalogos ya se filtran por empresa
                                                               Dim tablaTieneSucursalId As Boolean
                                                               Using cmd = New NpgsqlCommand("SELECT COUNT(*) FROM information_schema.columns WHERE table_schema=current_schema() AND table_name=@t AND column_name='sucursal_id'", con)
                                                                   cmd.Parameters.AddWithValue("@t", tabla)
                                                                   tablaTieneSucursalId = Convert.ToInt32(cmd.ExecuteScalar()) > 0
                                                               End Using

                                                               ' WHERE 1=1 lets every following fragment start with
                                                               ' AND, whichever of them end up appended.
                                                               Dim sql = "SELECT * FROM " & tabla & " WHERE 1=1"
                                                               ' soloActivos defaults to true when omitted; only an
                                                               ' explicit false returns inactive rows, and tables
                                                               ' without activo ignore it.
                                                               If tablaTieneActivo AndAlso soloActivos.GetValueOrDefault(True) Then
                                                                   sql &= " AND activo=true"
                                                               End If
                                                               If tablaTieneEmpresaId Then
                                                                   ' The session fragment is appended as is, so it has
                                                                   ' to start with its own AND or be empty.
                                                                   sql &= Sesion.FragmentoFiltroEmpresa("empresa_id", False)
                                                               End If

                                                               ' Filtro de acceso a sucursales segun tabla
                                                               If String.Equals(tabla, "sis_sucursales", StringComparison.OrdinalIgnoreCase) Then
                                                                   ' In sis_sucursales the row id is the branch itself,
                                                                   ' and in cat_almacenes the warehouse-access filter
                                                                   ' on id replaces the branch rule.
                                                                   sql &= Sesion.FragmentoFiltroSucursales("id")
                                                               ElseIf String.Equals(tabla, "cat_almacenes", StringComparison.OrdinalIgnoreCase) Then
                                                                   sql &= Sesion.FragmentoFiltroAlmacenes("id")
                                                               ElseIf tablaTieneSucursalId Then
                                                                   Dim filtroSuc = Sesion.FragmentoFiltroSucursales("sucursal_id")
                                                                   If filtroSuc <> "" Then
                                                                       ' Rows with a null sucursal_id stay visible from
                                                                       ' every branch. The 1=1 inside the parentheses lets
                                                                       ' the fragment keep its leading AND. With an empty
                                                                       ' fragment no branch condition is added at all.
                                                                       sql &= " AND (sucursal_id IS NULL OR (1=1" & filtroSuc & "))"
                                                                   End If
                                                               End If

                                                               ' Filtro de modulo por categoria (licencia) para catalogos
                                                               sql &= ModulosPorCategoria.FiltroCatalogo(tabla)

                                                               If columnaOrden IsNot Nothing Then
                                                                   ' Must stay the last clause. columnaOrden comes from
                                                                   ' information_schema or the fixed almacenes text,
                                                                   ' never from the request.
                                                                   sql &= " ORDER BY " & columnaOrden
                                                               End If

                                                               Using da As New NpgsqlDataAdapter(sql, con)
                                                                   Dim dt As New DataTable()
                                                                   da.Fill(dt)
                                                                   Return Results.Ok(DataTableJson.AJson(dt))
                                                               End Using
                                                           End Using
                                                       Catch ex As Exception
                                                           ' Any failure, including SQL errors, returns 400
                                                           ' with the exception message.
                                                           Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                       End Try
                                                   End Function)

        ' === LISTA DE CODIGOS SAT DE UN CATALOGO (combos: IVA/IEPS, objetos de impuesto, ...) ===
        ' Devuelve {clave2, label} (codigo SAT + descripcion) sobre un catalogo cuya clave es el codigo SAT.
        ' Solo formas de pago (tabla-cliente distinta); el resto va embebido en el payload del cliente.
        app.MapGet("/api/catalogos/sat-combo/{tabla}",
            Function(tabla As String) As IResult
                ' Only ArgumentException becomes a 400; any other exception is not caught here.
                Try : Return Results.Ok(DataTableJson.AJson(CatalogosPos.ObtenerCatalogoSatCombo(tabla)))
                Catch ex As ArgumentException : Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message}) : End Try
            End Function)

        ' === GUARDADO GENERICO DE CATALOGOS SIMPLES (alta + edicion) ===
        ' Lista de catalogos simples (generico de 4 columnas). Declara tabla + etiquetas + permiso; asi
        ' aparece en el lector de QR sin pantallas propias y el cliente sabe que ofrecer editar.
        app.MapGet("/api/catalogos/simples", Function() As IResult
                                                 If Sesion.UsuarioActualID = 0 Then Return Results.Unauthorized()
                                                 ' Each catalogue definition is returned only if the
                                                 ' session holds its Permiso, so a user with none of
                                                 ' them gets an empty list.
                                                 Return Results.Ok(CatalogosSimplesDefinicion.Todos.Where(Function(c) Sesion.TienePermiso(c.Permiso)).ToList())
                                             End Function)

        ' Un solo endpoint y un solo POST para todos los catalogos simples. "Alta"/"Edicion" ya no es un
        ' concepto del modelo: el cliente manda el Id (> 0 = editar, 0 = crear). Se valida VIEJO -> NUEVO:
        ' primero el gating amplio actual (el permiso de escritura de la tabla -> el mismo permMap del
        ' cliente, que es tambien la forma en que se recibiran los catalogos simples),
        ' luego la autorizacion fina nueva. Las tablas ya migradas a su CRUD propio quedan FUERA de
        ' TablasCatalogoSimplePermitidas (su guardado vive en esos controladores, p.ej. UnidadMedidaController).
        app.MapPost("/api/catalogos/simple/guardar", Function(req As GuardarCatalogoSimpleRequestDTO) As IResult
                                                          ' Solo las tablas-catalogo del generico (4 columnas) pasan por el gating de escritura de este
                                                          ' endpoint; las tablas propias de Compras (compras_sugeridas, articulo_precios_proveedor) llevan su
                                                          ' propio guardado en AutorizacionEndpoints y su propio permiso.
                                                          Dim permisoDir = CatalogosSimplesDefinicion.PermisoDeEscritura(req?.Tabla)
                                                          ' A table with no write permission for the generic
                                                          ' save is refused with 403 before the permission and
                                                          ' allow-list checks. req?.Tabla keeps a null body
                                                          ' from failing here.
                                                          If String.IsNullOrEmpty(permisoDir) Then
                                                              Return Results.Json(New ErrorResponseDTO With {.Mensaje = "Ese catalogo no se escribe por el guardado generico."}, statusCode:=403)
                                                          End If
                                                          ' Order matters: the write permission is checked
                                                          ' first, then the allow-list, so a permitted table
                                                          ' missing from TablasCatalogoSimplePermitidas still
                                                          ' gets a 400.
                                                          Dim denegado = PermisosApi.Denegado(permisoDir) : If denegado IsNot Nothing Then Return denegado
                                                          ' Robustez: solo tablas reconocidas
                                                          If Not TablasCatalogoSimplePermitidas.Contains(req.Tabla) Then
                                                              Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Tabla no permitida: " & req.Tabla})
                                                          End If
                                                          Try
                                                              Using con = Conexion.ObtenerConexion()
                                                                  con.Open()
                                                                  ' Id 0 creates a row and a positive Id edits one;
                                                                  ' the returned id goes back to the client either
                                                                  ' way.
                                                                  Dim id = CatalogosPos.GuardarCatalogoSimple(con, req.Tabla.ToLowerInvariant(), req.Id, req.Campos, req.Activo)
                                                                  Return Results.Ok(New GuardarCatalogoSimpleResponseDTO With {.Id = id})
                                                              End Using
                                                          Catch ex As Exception
                                                              Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                          End Try
                                                      End Function)

    End Sub

End Module

End Namespace
