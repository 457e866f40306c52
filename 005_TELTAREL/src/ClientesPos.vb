' Reads and writes the client catalogue (cat_clientes) in PostgreSQL for the point of sale: fiscal
' data, the full record, detail for display, duplicate-RFC checks, credit limits, price lists and
' which clients a user may see by branch. Most methods open their own connection. Those that check
' a row before changing it do both in one transaction and lock the row with FOR UPDATE, and their
' audit entries are written only after the commit. FiltroSucursalClientes builds an SQL fragment
' that the list queries, CreditoParaContingencia and PuedeVerCliente append to their WHERE
' clauses. A client blocked as delinquent (moroso_desde set) cannot be unblocked through
' GuardarCliente, while GuardarCreditoRapido can unblock it and clears the delinquency fields.
Imports Npgsql

Public Module ClientesPos

    ''' <summary>Valida y guarda los datos fiscales del cliente. Solo toca los
    ''' campos fiscales: el resto del registro lo maneja el formulario de
    ''' alta/edicion.</summary>
    Public Sub GuardarDatosFiscales(dto As ClienteDatosFiscalesDTO)
        ' Both checks run before any connection is opened, and a ClienteId of 0 or below is
        ' rejected the same way as a missing DTO.
        If dto Is Nothing OrElse dto.ClienteId <= 0 Then Throw New InvalidOperationException("Falta el cliente.")
        If String.IsNullOrWhiteSpace(dto.Rfc) Then Throw New InvalidOperationException("Falta el RFC.")
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            ' Each optional field uses COALESCE(NULLIF(@x,''),column), so an empty or missing
            ' value keeps what is stored: this call can fill in fiscal data but never clear it.
            ' Only rfc is always overwritten. The company fragment is appended to the WHERE, so a
            ' client of another company matches no row.
            Using cmd As New NpgsqlCommand("UPDATE cat_clientes SET rfc=@rfc::citext, curp=COALESCE(NULLIF(@curp,''),curp), razon_social=COALESCE(NULLIF(@razon,''),razon_social), regimen_fiscal=COALESCE(NULLIF(@reg,''),regimen_fiscal), cp_fiscal=COALESCE(NULLIF(@cp,''),cp_fiscal), uso_cfdi_default=COALESCE(NULLIF(@uso,''),uso_cfdi_default), email=COALESCE(NULLIF(@email,''),email) WHERE id=@id" & Sesion.FragmentoFiltroEmpresa("empresa_id", False), cn)
                cmd.Parameters.AddWithValue("@id", dto.ClienteId)
                ' The RFC is stored trimmed and upper-cased, e.g. " abc12 " becomes "ABC12", and
                ' citext makes later comparisons case-insensitive.
                cmd.Parameters.AddWithValue("@rfc", dto.Rfc.Trim.ToUpperInvariant)
                ' Nothing is turned into "" so that NULLIF yields NULL and the stored value
                ' survives; the same applies to the five parameters below.
                cmd.Parameters.AddWithValue("@curp", If(dto.Curp, ""))
                cmd.Parameters.AddWithValue("@razon", If(dto.RazonSocial, ""))
                cmd.Parameters.AddWithValue("@reg", If(dto.RegimenFiscal, ""))
                cmd.Parameters.AddWithValue("@cp", If(dto.CpFiscal, ""))
                cmd.Parameters.AddWithValue("@uso", If(dto.UsoCfdiDefault, ""))
                cmd.Parameters.AddWithValue("@email", If(dto.Email, ""))
                ' Zero affected rows means the id does not exist or was excluded by the company
                ' filter, and both cases are reported as not found.
                If cmd.ExecuteNonQuery = 0 Then Throw New InvalidOperationException("No se encontro el cliente.")
            End Using
        End Using
    End Sub

    ''' <summary>Lista de precios vigente del cliente; Nothing si no tiene.</summary>
    Public Function ListaPrecioActual(clienteId As Integer) As Integer?
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT lista_precio_id FROM cat_clientes WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", clienteId)
                Dim r = cmd.ExecuteScalar
                ' A missing row (Nothing) and a row whose lista_precio_id is NULL both return
                ' Nothing, so callers cannot tell the two apart.
                If r Is Nothing OrElse IsDBNull(r) Then Return Nothing
                Return Convert.ToInt32(r)
            End Using
        End Using
    End Function

    Public Function ObtenerClienteDetalle(clienteId As Integer) As DataTable
        ' Flags come back as the strings 'Si' or 'No' rather than booleans, with NULL counted as
        ' 'No', and calle_numero is renamed direccion. sat_validado is 'Si' only when the stored
        ' sat_validado_datos equals RFC|name|CP|regimen rebuilt from the current columns, where
        ' name is razon_social or, if blank, nombre. RFC and name are trimmed and upper-cased,
        ' while CP and regimen are only trimmed. Example: rfc 'abc', blank razon_social, nombre
        ' 'Tienda', cp '12345' and regimen 'R1' must match 'ABC|TIENDA|12345|R1', so editing any
        ' of the four turns it back to 'No'.
        Dim sql = "SELECT id,empresa_id,codigo,nombre,rfc,curp,email,calle_numero direccion,colonia,poblacion,estado,codigo_postal,telefono,telefono2,limite_credito,plazo_credito_dias,limite_pago_efectivo,grupo_cliente_id,zona_id,lista_precio_id,vendedor_id," &
            "CASE WHEN facturar_tickets=true THEN 'Si' ELSE 'No' END facturar_tickets,CASE WHEN bloquear_venta=true THEN 'Si' ELSE 'No' END bloquear,CASE WHEN activo=true THEN 'Si' ELSE 'No' END activo," &
            "razon_social,regimen_fiscal,cp_fiscal,uso_cfdi_default,forma_pago_default,cuenta_pago_default,CASE WHEN es_extranjero=true THEN 'Si' ELSE 'No' END es_extranjero,pais_residencia," &
            "COALESCE(formato_factura,'') formato_factura," &
            "CASE WHEN (sat_validado_datos IS NOT NULL AND sat_validado_datos = UPPER(TRIM(COALESCE(rfc::text,''))) || '|' || UPPER(TRIM(COALESCE(NULLIF(TRIM(razon_social),''), nombre))) || '|' || TRIM(COALESCE(cp_fiscal,'')) || '|' || TRIM(COALESCE(regimen_fiscal,''))) THEN 'Si' ELSE 'No' END sat_validado," &
            "sat_validado_en,COALESCE(sat_validacion_resultado,'') sat_validacion_resultado," &
            "CASE WHEN bloquear_venta AND moroso_desde IS NOT NULL THEN COALESCE(moroso_motivo,'Moroso') ELSE '' END moroso_motivo" &
            " FROM cat_clientes WHERE id=@id"
        ' moroso_motivo is non-empty only while the client is both blocked and marked delinquent,
        ' and it falls back to 'Moroso' when no reason was saved. The table holds one row, or none
        ' when the id does not exist.
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@id", clienteId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Looks up, within one company, another client and any supplier that share the given RFC, with
    ''' citext making the match case-insensitive. idExcluir leaves the client being edited out of
    ''' the client search, but the supplier search has no exclusion. When nothing matches, the DTO
    ''' fields for that search are not assigned.
    ''' </summary>
    Public Function ValidarRfcDuplicado(rfc As String, idExcluir As Integer, empresaId As Integer) As RfcDuplicadoDTO
        Dim dto As New RfcDuplicadoDTO
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT codigo,nombre FROM cat_clientes WHERE rfc=@rfc::citext AND id<>@id AND empresa_id=@empresa LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@rfc", rfc)
                cmd.Parameters.AddWithValue("@id", idExcluir)
                cmd.Parameters.AddWithValue("@empresa", empresaId)
                ' Each reader is closed by its Using before the next command runs, because the
                ' connection serves one open reader at a time.
                Using dr = cmd.ExecuteReader
                    If dr.Read Then
                        dto.ClienteDuplicadoCodigo = dr("codigo").ToString
                        dto.ClienteDuplicadoNombre = dr("nombre").ToString
                    End If
                End Using
            End Using
            Using cmd As New NpgsqlCommand("SELECT codigo,nombre FROM cat_proveedores WHERE rfc=@rfc::citext AND empresa_id=@empresa LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@rfc", rfc)
                cmd.Parameters.AddWithValue("@empresa", empresaId)
                Using dr = cmd.ExecuteReader
                    If dr.Read Then
                        dto.ProveedorMismoRfcCodigo = dr("codigo").ToString
                        dto.ProveedorMismoRfcNombre = dr("nombre").ToString
                    End If
                End Using
            End Using
        End Using
        Return dto
    End Function

    Public Function SiguienteCodigoCliente(empresaId As Integer) As String
        ' Delegates to CodigosPos under the key "clientes", the same key GuardarCliente passes to
        ' AsegurarCodigo for new clients.
        Return CodigosPos.Siguiente("clientes", empresaId)
    End Function

    ''' <summary>Retorna (id asignado, violaCuota) para que la UI muestre el
    ''' aviso cuando ocurre. El error 23505 al guardar se reporta como
    ''' violaCuota.</summary>
    Public Function GuardarCliente(dto As ClienteGuardarDTO) As (Id As Integer, ViolaCuota As Boolean)
        ' An Id of 0 means insert, and any other value updates that row.
        Dim esNuevo = (dto.Id = 0)
        Dim sqlInsert = "INSERT INTO cat_clientes(empresa_id,codigo,nombre,rfc,curp,email,calle_numero,colonia,poblacion,estado,codigo_postal,telefono,telefono2,grupo_cliente_id,zona_id,lista_precio_id,vendedor_id,limite_credito,plazo_credito_dias,limite_pago_efectivo,facturar_tickets,bloquear_venta,activo,razon_social,regimen_fiscal,cp_fiscal,uso_cfdi_default,forma_pago_default,cuenta_pago_default,es_extranjero,pais_residencia,formato_factura) VALUES(@empresa,@codigo,@nombre,@rfc,@curp,@email,@direccion,@colonia,@poblacion,@estado,@cp,@telefono,@telefono2,@grupo,@zona,@lista,@vendedor,@limite,@plazo,@limitePagoEfectivo,@facturarTickets,@bloquear,@activo,@razonSocial,@regimenFiscal,@cpFiscal,@usoCfdi,@formaPago,@cuentaPago,@extranjero,@paisResidencia,NULLIF(@formatoFactura,''))"
        ' In the UPDATE, formato_factura keeps its value when @formatoFactura is NULL and is
        ' cleared when it is ''. The codigo assignment is rewritten before the command runs.
        Dim sqlUpdate = "UPDATE cat_clientes SET codigo=@codigo::citext,nombre=@nombre,rfc=@rfc::citext,curp=@curp,email=@email,calle_numero=@direccion,colonia=@colonia,poblacion=@poblacion,estado=@estado,codigo_postal=@cp,telefono=@telefono,telefono2=@telefono2,grupo_cliente_id=@grupo,zona_id=@zona,lista_precio_id=@lista,vendedor_id=@vendedor,limite_credito=@limite,plazo_credito_dias=@plazo,limite_pago_efectivo=@limitePagoEfectivo,facturar_tickets=@facturarTickets,bloquear_venta=@bloquear,activo=@activo,razon_social=@razonSocial,regimen_fiscal=@regimenFiscal,cp_fiscal=@cpFiscal,uso_cfdi_default=@usoCfdi,forma_pago_default=@formaPago,cuenta_pago_default=@cuentaPago,es_extranjero=@extranjero,pais_residencia=@paisResidencia,formato_factura=CASE WHEN @formatoFactura IS NULL THEN formato_factura ELSE NULLIF(@formatoFactura,'') END WHERE id=@id"
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            Using tx = cn.BeginTransaction()
                ' The guard runs only when an existing client is saved as unblocked: if the row is
                ' currently blocked and delinquent, saving is refused. FOR UPDATE holds the row
                ' until the transaction ends. Throwing here leaves the transaction uncommitted, so
                ' it is rolled back when disposed.
                If Not esNuevo AndAlso Not dto.BloquearVenta Then
                    Using cmd As New NpgsqlCommand("SELECT 1 FROM cat_clientes WHERE id=@id AND bloquear_venta AND moroso_desde IS NOT NULL FOR UPDATE", cn, tx)
                        cmd.Parameters.AddWithValue("@id", dto.Id)
                        If cmd.ExecuteScalar IsNot Nothing Then
                            Throw New InvalidOperationException("El cliente esta bloqueado por moroso: se libera con Reactivar, que pide autorizacion de un supervisor.")
                        End If
                    End Using
                End If
                ' Nothing becomes "" before trimming. Only new clients go through AsegurarCodigo,
                ' which shares this connection and transaction, and the resulting code is written
                ' back into the caller's DTO.
                Dim codigoFinal As String = If(dto.Codigo, "").Trim
                If esNuevo Then codigoFinal = CodigosPos.AsegurarCodigo(cn, tx, "clientes", dto.EmpresaId, codigoFinal)
                dto.Codigo = codigoFinal
                ' The Replace matches only the UPDATE text, turning the code assignment into
                ' COALESCE(NULLIF(@codigo,'')::citext,codigo), so editing with a blank code keeps
                ' the stored one. For example, Codigo "  " trims to "", NULLIF gives NULL and
                ' codigo is unchanged. The INSERT string contains no such text and runs as
                ' written.
                Using cmd As New NpgsqlCommand(If(esNuevo, sqlInsert, sqlUpdate).Replace("codigo=@codigo::citext", "codigo=COALESCE(NULLIF(@codigo,'')::citext,codigo)"), cn, tx)
                    cmd.Parameters.AddWithValue("@id", If(esNuevo, 0, dto.Id))
                    cmd.Parameters.AddWithValue("@empresa", dto.EmpresaId)
                    cmd.Parameters.AddWithValue("@codigo", codigoFinal)
                    cmd.Parameters.AddWithValue("@nombre", dto.Nombre)
                    ' Text fields that are Nothing are sent as DBNull, so on update they clear the
                    ' column instead of keeping it, unlike GuardarDatosFiscales.
                    cmd.Parameters.AddWithValue("@rfc", If(dto.Rfc, DBNull.Value))
                    cmd.Parameters.AddWithValue("@curp", If(dto.Curp, DBNull.Value))
                    cmd.Parameters.AddWithValue("@email", If(dto.Email, DBNull.Value))
                    cmd.Parameters.AddWithValue("@direccion", If(dto.Direccion, DBNull.Value))
                    cmd.Parameters.AddWithValue("@colonia", If(dto.Colonia, DBNull.Value))
                    cmd.Parameters.AddWithValue("@poblacion", If(dto.Poblacion, DBNull.Value))
                    cmd.Parameters.AddWithValue("@estado", If(dto.Estado, DBNull.Value))
                    cmd.Parameters.AddWithValue("@cp", If(dto.CodigoPostal, DBNull.Value))
                    cmd.Parameters.AddWithValue("@telefono", If(dto.Telefono, DBNull.Value))
                    cmd.Parameters.AddWithValue("@telefono2", If(dto.Telefono2, DBNull.Value))
                    ' Nullable ids are boxed to Object so both branches of If share a type, and a
                    ' missing value is stored as NULL.
                    cmd.Parameters.AddWithValue("@grupo", If(dto.GrupoId.HasValue, CType(dto.GrupoId.Value, Object), DBNull.Value))
                    cmd.Parameters.AddWithValue("@zona", If(dto.ZonaId.HasValue, CType(dto.ZonaId.Value, Object), DBNull.Value))
                    cmd.Parameters.AddWithValue("@lista", If(dto.ListaPrecioId.HasValue, CType(dto.ListaPrecioId.Value, Object), DBNull.Value))
                    cmd.Parameters.AddWithValue("@vendedor", If(dto.VendedorId.HasValue, CType(dto.VendedorId.Value, Object), DBNull.Value))
                    cmd.Parameters.AddWithValue("@limite", dto.LimiteCredito)
                    cmd.Parameters.AddWithValue("@plazo", dto.PlazoCreditoDias)
                    cmd.Parameters.AddWithValue("@limitePagoEfectivo", dto.LimitePagoEfectivo)
                    cmd.Parameters.AddWithValue("@facturarTickets", dto.FacturarTickets)
                    cmd.Parameters.AddWithValue("@bloquear", dto.BloquearVenta)
                    cmd.Parameters.AddWithValue("@activo", dto.Activo)
                    cmd.Parameters.AddWithValue("@razonSocial", If(dto.RazonSocial, DBNull.Value))
                    cmd.Parameters.AddWithValue("@regimenFiscal", If(dto.RegimenFiscal, DBNull.Value))
                    cmd.Parameters.AddWithValue("@cpFiscal", If(dto.CpFiscal, DBNull.Value))
                    cmd.Parameters.AddWithValue("@usoCfdi", If(dto.UsoCfdiDefault, DBNull.Value))
                    cmd.Parameters.AddWithValue("@formaPago", If(dto.FormaPagoDefault, DBNull.Value))
                    cmd.Parameters.AddWithValue("@cuentaPago", If(dto.CuentaPagoDefault, DBNull.Value))
                    cmd.Parameters.AddWithValue("@extranjero", dto.EsExtranjero)
                    cmd.Parameters.AddWithValue("@paisResidencia", If(dto.PaisResidencia, DBNull.Value))
                    ' NULL significa "no se toca" el formato
                    Dim ffParam As Object = DBNull.Value
                    ' A non-null format goes through FormatoFacturaPos.Normalizar. If that returns
                    ' Nothing, "" is sent instead, which NULLIF stores as NULL, so the format is
                    ' cleared on both insert and update.
                    If dto.FormatoFactura IsNot Nothing Then ffParam = If(FormatoFacturaPos.Normalizar(dto.FormatoFactura), "")
                    ' Declaring the parameter as Varchar gives PostgreSQL a type for it even when
                    ' its value is DBNull and it appears only in IS NULL and NULLIF.
                    cmd.Parameters.Add(New NpgsqlParameter("@formatoFactura", NpgsqlTypes.NpgsqlDbType.Varchar) With {.Value = ffParam})
                    Try
                        cmd.ExecuteNonQuery()
                    Catch ex As PostgresException When ex.SqlState = "23505"
                        tx.Rollback()
                        Return (0, True)
                    End Try
                    ' The new id is read from the insert command before the commit, and for an
                    ' update the DTO's own id is returned.
                    Dim idResultado = If(esNuevo, CInt(CompatibilidadPg.LastInsertedId(cmd)), dto.Id)
                    tx.Commit()
                    Return (idResultado, False)
                End Using
            End Using
        End Using
    End Function

    ''' <summary>Filtro opcional de cliente por sucursal. Los administradores
    ''' no se filtran. Si la caja abierta tiene marcado ver clientes de otras
    ''' sucursales, no filtra; si esta "atado" a su sucursal, un cliente sin
    ''' sucursal sigue siendo visible (generico); los clientes ajenos se
    ''' ocultan.</summary>
    Public Function FiltroSucursalClientes(columnaSucursal As String) As String
        ' Administrator profiles get no branch filter at all.
        If Sesion.EsAdministradorPerfil Then Return ""
        Try
            ' The caja rule applies only to users with the posVenta permission, a principal branch
            ' and an open cash session whose caja has an id. In that case the caja's settings
            ' decide and the session-wide filter below is not used.
            If Sesion.TienePermiso("posVenta") AndAlso Sesion.SucursalPrincipalID > 0 Then
                Dim caja = CajaPos.ObtenerSesionAbiertaDelUsuario(Sesion.SucursalPrincipalID, Sesion.UsuarioActualID)
                If caja IsNot Nothing Then
                    If caja.CajaId.HasValue Then
                        Using cn = Conexion.ObtenerConexion
                            cn.Open()
                            ' A NULL ve_clientes_otras_sucursales counts as TRUE, so a caja that
                            ' never set it sees clients of every branch.
                            Using cmd As New NpgsqlCommand("SELECT COALESCE(ve_clientes_otras_sucursales, TRUE), sucursal_id FROM cat_cajas WHERE id=@c", cn)
                                cmd.Parameters.AddWithValue("@c", caja.CajaId.Value)
                                Using dr = cmd.ExecuteReader
                                    If dr.Read Then
                                        If dr.GetBoolean(0) Then Return ""
                                        ' Example: for a caja of branch 3 that may not see other
                                        ' branches and the column t.sucursal_id, this yields " AND
                                        ' (t.sucursal_id IS NULL OR t.sucursal_id = 3)", which
                                        ' keeps generic clients visible.
                                        Return " AND (" & columnaSucursal & " IS NULL OR " & columnaSucursal & " = " & dr.GetInt32(1) & ")"
                                    End If
                                End Using
                            End Using
                        End Using
                    End If
                End If
            End If
        Catch
        End Try
        ' Reached when the caja rule does not apply, when the caja row is missing, or when
        ' anything in the block above throws; the session's branch fragment then decides.
        Dim fragmento = Sesion.FragmentoFiltroSucursales(columnaSucursal)
        If fragmento = "" Then Return ""
        ' The fragment is appended after 1=1, so it is expected to start with its own connector,
        ' and clients without a branch pass either way. Example: a fragment such as " AND
        ' t.sucursal_id IN (2,5)" gives " AND (t.sucursal_id IS NULL OR (1=1 AND t.sucursal_id IN
        ' (2,5)))".
        Return " AND (" & columnaSucursal & " IS NULL OR (1=1" & fragmento & "))"
    End Function

    Public Function FiltroSucursalProveedores(columnaSucursal As String) As String
        ' Suppliers use only the session fragment, with no administrator check and no caja rule,
        ' and suppliers without a branch always pass.
        Dim f = Sesion.FragmentoFiltroSucursales(columnaSucursal)
        If f = "" Then Return ""
        Return " AND (" & columnaSucursal & " IS NULL OR (1=1" & f & "))"
    End Function

    ''' <summary>True si el cliente es visible para el usuario (de una sucursal
    ''' permitida, generico sin sucursal, o inexistente); False si es un
    ''' cliente de OTRA sucursal.</summary>
    Public Function PuedeVerCliente(clienteId As Integer) As Boolean
        ' Uses the same caja-aware filter as the client lists, with the column aliased as t to
        ' match the query in PuedeVerTercero.
        Return PuedeVerTercero("cat_clientes", clienteId, FiltroSucursalClientes("t.sucursal_id"))
    End Function

    Public Function PuedeVerProveedor(proveedorId As Integer) As Boolean
        Return PuedeVerTercero("cat_proveedores", proveedorId, FiltroSucursalProveedores("t.sucursal_id"))
    End Function

    Private Function PuedeVerTercero(tabla As String, id As Integer, filtro As String) As Boolean
        ' An empty filter means no restriction, so the database is not queried.
        If filtro = "" Then Return True
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            ' Returns one row with two flags: whether the id exists at all, and whether it exists
            ' under the filter. tabla and filtro are built into the text, and only the two
            ' wrappers above call this method.
            Using cmd As New NpgsqlCommand("SELECT EXISTS (SELECT 1 FROM " & tabla & " t WHERE t.id=@id), EXISTS (SELECT 1 FROM " & tabla & " t WHERE t.id=@id" & filtro & ")", cn)
                cmd.Parameters.AddWithValue("@id", id)
                Using dr = cmd.ExecuteReader
                    dr.Read()
                    ' True when the row does not exist or passes the filter. For example, a
                    ' missing id 99 gives (false,false) and returns True, while a client of
                    ' another branch gives (true,false) and returns False.
                    Return (Not dr.GetBoolean(0)) OrElse dr.GetBoolean(1)
                End Using
            End Using
        End Using
    End Function

    ''' <summary>Datos para ventas a credito en contingencia: formas marcadas
    ''' es_credito, nombres de las formas, adeudo abierto por cliente y los
    ''' clientes activos con su limite, bloqueo y lista de precios.</summary>
    Public Function CreditoParaContingencia(cajaId As Integer) As CreditoContingenciaDTO
        Dim r As New CreditoContingenciaDTO
        ' The caja's own credit flag is read through CajaPos before this connection is opened.
        r.CajaVendeACredito = CajaPos.ObtenerCajaVendeACredito(cajaId)
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT id FROM cat_formas_pago WHERE es_credito=true", cn)
                Using dr = cmd.ExecuteReader
                    While dr.Read
                        r.FormasCredito.Add(dr.GetInt32(0))
                    End While
                End Using
            End Using
            Using cmd As New NpgsqlCommand("SELECT id, COALESCE(nombre,'') FROM cat_formas_pago", cn)
                Using dr = cmd.ExecuteReader
                    While dr.Read
                        r.NombresFormas(dr.GetInt32(0)) = dr.GetString(1)
                    End While
                End Using
            End Using
            Dim adeudo As New Dictionary(Of Integer, Decimal)
            ' Sums the open balance per client over documents with status ABIERTO; clients with no
            ' open document get 0 when the list is built below.
            Using cmd As New NpgsqlCommand("SELECT cliente_id, COALESCE(SUM(saldo),0) FROM ven_documentos WHERE estatus='ABIERTO' AND cliente_id IS NOT NULL GROUP BY cliente_id", cn)
                Using dr = cmd.ExecuteReader
                    While dr.Read
                        adeudo(dr.GetInt32(0)) = Convert.ToDecimal(dr.GetValue(1))
                    End While
                End Using
            End Using
            ' Applies the same company and caja-aware branch filters as ObtenerClientesParaVenta
            ' to active clients only, and a missing price list falls back to list 1.
            Using cmd As New NpgsqlCommand("SELECT id, limite_credito, bloquear_venta, COALESCE(lista_precio_id,1), COALESCE(nombre,'') FROM cat_clientes WHERE activo=true" & Sesion.FragmentoFiltroEmpresa("empresa_id", False) & FiltroSucursalClientes("sucursal_id"), cn)
                Using dr = cmd.ExecuteReader
                    While dr.Read
                        Dim cid = dr.GetInt32(0)
                        ' Saldo is taken from the adeudo dictionary, with 0 for clients that have
                        ' no entry.
                        r.Clientes.Add(New ClienteCreditoContingenciaDTO With {
                            .ClienteId = cid,
                            .Limite = dr.GetDecimal(1),
                            .Bloqueado = Convert.ToBoolean(dr.GetValue(2)),
                            .ListaPrecioId = Convert.ToInt32(dr.GetValue(3)),
                            .Saldo = If(adeudo.ContainsKey(cid), adeudo(cid), 0D),
                            .Nombre = dr.GetString(4)})
                    End While
                End Using
            End Using
        End Using
        Return r
    End Function

    ''' <summary>Clientes activos para el POS, con lista de precios que aplica
    ''' y el limite de credito. Un cliente sin lista queda en la general (1).</summary>
    Public Function ObtenerClientesParaVenta() As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            ' Uses the same visibility filters as CreditoParaContingencia, with rows sorted by
            ' nombre.
            Using da As New NpgsqlDataAdapter("SELECT id, nombre, COALESCE(lista_precio_id,1) lista_precio_id, limite_credito, bloquear_venta FROM cat_clientes WHERE activo=true" & Sesion.FragmentoFiltroEmpresa("empresa_id", False) & FiltroSucursalClientes("sucursal_id") & " ORDER BY nombre", cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Carries a quick credit change into and out of GuardarCreditoRapido; an AbonoMinimo of
    ''' Nothing keeps the stored limite_pago_efectivo.
    ''' </summary>
    Public Class CreditoRapidoDTO
        Public Property LimiteCredito As Decimal
        Public Property DiasCredito As Integer
        Public Property Bloqueado As Boolean
        Public Property AbonoMinimo As Decimal?
    End Class

    ''' <summary>Ajusta limite, dias de credito y bloqueo de un cliente desde el
    ''' buscador de la caja y deja bitacora. Quitar el bloqueo a un moroso lo
    ''' reactiva (limpia moroso_desde y moroso_motivo) y deja una bitacora
    ''' aparte. Guarda tambien el abono minimo (limite_pago_efectivo); Nothing
    ''' lo deja igual.</summary>
    Public Function GuardarCreditoRapido(clienteId As Integer, req As CreditoRapidoDTO) As CreditoRapidoDTO
        ' The ranges are checked before touching the database: limit of 0 or more, 0 to 3650 days
        ' inclusive, and a minimum payment of 0 or more when one is given.
        If req Is Nothing Then Throw New ArgumentException("Falta el credito.")
        If req.LimiteCredito < 0 Then Throw New ArgumentException("El limite no puede ser negativo.")
        If req.DiasCredito < 0 OrElse req.DiasCredito > 3650 Then Throw New ArgumentException("Los dias de credito van de 0 a 3650.")
        If req.AbonoMinimo.HasValue AndAlso req.AbonoMinimo.Value < 0 Then
            Throw New ArgumentException("El abono minimo no puede ser negativo.")
        End If

        Dim antes As New CreditoRapidoDTO
        Dim nombre As String = ""
        Dim reactiva As Boolean = False
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            Using tx = cn.BeginTransaction()
                Dim moroso As Boolean
                ' Reads the current values under FOR UPDATE, so the previous values used for the
                ' log and the delinquency check cannot change before the commit, with NULLs read
                ' as 0 or false. A missing id throws, and the transaction is then rolled back.
                Using cmd As New NpgsqlCommand("SELECT nombre, COALESCE(limite_credito,0), COALESCE(plazo_credito_dias,0), COALESCE(bloquear_venta,false), moroso_desde IS NOT NULL, COALESCE(limite_pago_efectivo,0) FROM cat_clientes WHERE id=@id FOR UPDATE", cn, tx)
                    cmd.Parameters.AddWithValue("@id", clienteId)
                    Using dr = cmd.ExecuteReader
                        If Not dr.Read Then Throw New InvalidOperationException("El cliente no existe.")
                        nombre = dr.GetString(0)
                        antes.LimiteCredito = dr.GetDecimal(1)
                        antes.DiasCredito = dr.GetInt32(2)
                        antes.Bloqueado = dr.GetBoolean(3)
                        moroso = dr.GetBoolean(4)
                        antes.AbonoMinimo = dr.GetDecimal(5)
                    End Using
                End Using
                ' Reactivation happens only when the client is blocked now, is marked delinquent,
                ' and the request unblocks it. For example, a blocked delinquent client with
                ' req.Bloqueado False gives True, and a client that is not blocked gives False.
                reactiva = antes.Bloqueado AndAlso moroso AndAlso Not req.Bloqueado
                ' When @r is true, moroso_desde and moroso_motivo are cleared and moroso_perdon is
                ' set to today; otherwise all three stay as they are. limite_pago_efectivo keeps
                ' its value when @m is NULL.
                Using cmd As New NpgsqlCommand("UPDATE cat_clientes SET limite_credito=@l, plazo_credito_dias=@d, bloquear_venta=@b, limite_pago_efectivo=COALESCE(@m, limite_pago_efectivo), moroso_desde = CASE WHEN @r THEN NULL ELSE moroso_desde END, moroso_motivo = CASE WHEN @r THEN NULL ELSE moroso_motivo END, moroso_perdon = CASE WHEN @r THEN CURRENT_DATE ELSE moroso_perdon END, updated_at=CURRENT_TIMESTAMP WHERE id=@id", cn, tx)
                    cmd.Parameters.AddWithValue("@r", reactiva)
                    cmd.Parameters.AddWithValue("@l", req.LimiteCredito)
                    cmd.Parameters.AddWithValue("@d", req.DiasCredito)
                    cmd.Parameters.AddWithValue("@b", req.Bloqueado)
                    ' @m is typed Numeric so that COALESCE receives a typed NULL when no minimum
                    ' is given.
                    cmd.Parameters.Add(New NpgsqlParameter("@m", NpgsqlTypes.NpgsqlDbType.Numeric) With {.Value = If(req.AbonoMinimo.HasValue, CObj(req.AbonoMinimo.Value), DBNull.Value)})
                    cmd.Parameters.AddWithValue("@id", clienteId)
                    cmd.ExecuteNonQuery()
                End Using
                tx.Commit()
            End Using
        End Using
        ' The log entry is written after the commit, outside the transaction, and its
        ' minimum-payment part appears only when a new minimum was sent.
        Bitacora.RegistrarBitacora("CREDITO_RAPIDO_CLIENTE", "cat_clientes", clienteId,
            nombre & ": limite " & antes.LimiteCredito.ToString("N2") & " -> " & req.LimiteCredito.ToString("N2") &
            ", dias " & CStr(antes.DiasCredito) & " -> " & CStr(req.DiasCredito) &
            ", bloqueado " & If(antes.Bloqueado, "si", "no") & " -> " & If(req.Bloqueado, "si", "no") &
            If(req.AbonoMinimo.HasValue, ", abono minimo " & antes.AbonoMinimo.Value.ToString("N2") & " -> " & req.AbonoMinimo.Value.ToString("N2"), "") &
            " (desde el buscador de la caja).")
        ' Reactivation gets a second, separate log entry.
        If reactiva Then
            Bitacora.RegistrarBitacora("CLIENTE_REACTIVADO", "cat_clientes", clienteId,
                nombre & ": reactivado desde el credito rapido (quien lo hizo tiene Edita credito de clientes). Los vencimientos anteriores a hoy ya no cuentan.")
        End If
        ' Returns the request as received, not values reread from the database.
        Return req
    End Function

    ''' <summary>Cambia la lista de precios del cliente; la lista debe existir
    ''' y estar activa. Deja bitacora y devuelve la lista asignada. El registro
    ''' del cliente se bloquea mientras se cambia (FOR UPDATE).</summary>
    Public Function AsignarListaPrecio(clienteId As Integer, listaPrecioId As Integer) As Integer
        Dim nombre As String = ""
        Dim antes As String = ""
        Dim nueva As String = ""
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            Using tx = cn.BeginTransaction()
                ' The list must exist and be active, with a NULL activo counting as active; this
                ' check runs before the client row is locked.
                Using cmd As New NpgsqlCommand("SELECT nombre FROM cat_listas_precios WHERE id=@l AND COALESCE(activo,true)", cn, tx)
                    cmd.Parameters.AddWithValue("@l", listaPrecioId)
                    Dim r = cmd.ExecuteScalar
                    If r Is Nothing OrElse IsDBNull(r) Then Throw New InvalidOperationException("La lista de precios no existe o esta inactiva.")
                    nueva = r.ToString
                End Using
                ' FOR UPDATE OF c locks only the client row, not the joined list. A client with no
                ' list, or whose list id matches no list, reports '(general)' as its previous
                ' list.
                Using cmd As New NpgsqlCommand("SELECT c.nombre, COALESCE(l.nombre,'(general)') FROM cat_clientes c LEFT JOIN cat_listas_precios l ON l.id=c.lista_precio_id WHERE c.id=@id FOR UPDATE OF c", cn, tx)
                    cmd.Parameters.AddWithValue("@id", clienteId)
                    Using dr = cmd.ExecuteReader
                        If Not dr.Read Then Throw New InvalidOperationException("El cliente no existe.")
                        nombre = dr.GetString(0)
                        antes = dr.GetString(1)
                    End Using
                End Using
                Using cmd As New NpgsqlCommand("UPDATE cat_clientes SET lista_precio_id=@l, updated_at=CURRENT_TIMESTAMP WHERE id=@id", cn, tx)
                    cmd.Parameters.AddWithValue("@l", listaPrecioId)
                    cmd.Parameters.AddWithValue("@id", clienteId)
                    cmd.ExecuteNonQuery()
                End Using
                tx.Commit()
            End Using
        End Using
        ' Logged after the commit with the list names before and after the change.
        Bitacora.RegistrarBitacora("LISTA_PRECIO_CLIENTE", "cat_clientes", clienteId,
            nombre & ": lista de precios " & antes & " -> " & nueva & ".")
        ' Returns the id it was given, which the first query confirmed is an existing active list.
        Return listaPrecioId
    End Function

End Module
