' Links documents between companies. A rule in sis_enlaces_empresa names an origin company, an
' origin document type and an optional client, plus the destination company, document type,
' supplier, warehouse and mode; each origin document that matches a rule gets one row in
' sis_enlaces_pendientes. EvaluarDocumento picks the matching rule and records the pending row,
' and for APLICADO rules it calls GenerarDestino at once; otherwise GenerarDestino runs when a
' user asks for it. GenerarDestino locks the pending row, reads the origin document and its lines,
' and calls GenerarEnDestino inside EnEsquema so that every connection the app opens points at the
' destination schema. GenerarEnDestino ends in a push to a remote site, a row in the receiving
' tray sis_hermanas_bandeja, or a real purchase or sales document, and the pending row moves to
' GENERADO or, through MarcarError, to ERROR. The catalog and listing functions use the same
' EnEsquema switch to resolve names that live in another schema.
Imports System.Text.Json
Imports Npgsql

''' <summary>
''' Enlaces entre empresas: un documento emitido en la empresa A (un pedido, una factura)
''' genera solo otro documento en la empresa B, ya sea directo o en la bandeja por recibir de B
''' para que alguien alli lo confirme.
''' </summary>
Public Module EnlacesEmpresaPos
    Public Const PermisoEnlaces As String = "sisEnlacesEmpresa"
    Public Const PermisoPendientes As String = "sisEnlacesPendientes"

    ''' <summary>El esquema indicado es otra empresa y no el de la instalacion actual.</summary>
    Public Function CruzaEsquema(esquema As String) As Boolean
        ' A blank or whitespace name never crosses; otherwise the trimmed name is compared with
        ' Conexion.EsquemaEfectivo ignoring case. For example, " Ventas " against an effective
        ' schema "ventas" gives False, and any other non-empty name gives True. EnEsquema,
        ' GuardarEnlace and the name lookups all rely on this test.
        Return Not String.IsNullOrWhiteSpace(esquema) AndAlso
               Not esquema.Trim().Equals(Conexion.EsquemaEfectivo, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Empresas de esta instalacion que viven en un esquema que no es el actual, tomadas del
    ''' registro de la instalacion (global.sis_instalacion_empresas). Para cada una resuelve
    ''' su empresa dentro del esquema ajeno, asi las reglas de enlace pueden apuntar al otro
    ''' esquema sin salir de la misma base. Esquema = esquema y Texto = nombre de la empresa.
    ''' </summary>
    Public Function ObtenerEmpresasDeOtrosEsquemas() As List(Of OpcionEnlaceDTO)
        Dim resultado As New List(Of OpcionEnlaceDTO)()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' to_regclass yields NULL when the table does not exist, so an installation without
            ' the global registry gets an empty list instead of a query error.
            Using cmd As New NpgsqlCommand("SELECT to_regclass('global.sis_instalacion_empresas') IS NOT NULL", cn)
                If Convert.ToBoolean(cmd.ExecuteScalar()) = False Then Return resultado
            End Using
            ' The registry rows are buffered first because the reader must be closed before
            ' further commands run on the same connection.
            Dim candidatos As New List(Of (esquema As String, nombre As String))
            Using cmd As New NpgsqlCommand(
                "SELECT esquema, nombre FROM global.sis_instalacion_empresas WHERE activo ORDER BY orden, nombre", cn)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        ' The current schema is dropped here, so only other schemas remain as
                        ' candidates.
                        If CruzaEsquema(dr.GetString(0)) Then
                            candidatos.Add((dr.GetString(0), dr.GetString(1)))
                        End If
                    End While
                End Using
            End Using
            For Each cand In candidatos
                ' The schema name is concatenated into the next SQL text, so names that fail the
                ' identifier pattern are skipped instead of queried.
                If Not EsIdentificador(cand.esquema) Then Continue For
                ' A foreign schema's company is taken as its lowest tes_empresas id. COALESCE
                ' turns an empty table into 0, and such schemas are left out of the result.
                Using cmd As New NpgsqlCommand("SELECT COALESCE(MIN(id),0) FROM """ & cand.esquema & """.tes_empresas", cn)
                    Dim eid = Convert.ToInt32(cmd.ExecuteScalar())
                    If eid > 0 Then resultado.Add(New OpcionEnlaceDTO With {.Id = eid, .Texto = cand.nombre, .Esquema = cand.esquema})
                End Using
            Next
        End Using
        Return resultado
    End Function

    Private Function EsIdentificador(esquema As String) As Boolean
        ' Accepts a lowercase letter or underscore followed by up to 62 lowercase letters, digits
        ' or underscores, so at most 63 characters. Nothing is tested as "" and fails, and so does
        ' any name with uppercase letters, such as "Ventas".
        Return System.Text.RegularExpressions.Regex.IsMatch(If(esquema, ""), "^[a-z_][a-z0-9_]{0,62}$")
    End Function

    ''' <summary>
    ''' Entra a operar en otro esquema (otra empresa de esta instalacion) de forma reversible.
    ''' Dentro del Using todo ObtenerConexion() de la app apunta a ese esquema y la sesion es de
    ''' ese esquema (con el usuario equivalente al que pida el llamador); al salir se restaura el
    ''' esquema y la sesion como estaban. Si esquema esta vacio o es el actual no mueve nada.
    ''' </summary>
    Friend Function EnEsquema(esquema As String, Optional usuarioOrigenId As Integer = 0) As IDisposable
        ' Returning Nothing lets callers always write Using EnEsquema(x): a VB Using block skips
        ' Dispose when its resource is Nothing, so a blank or current schema runs the block
        ' unchanged.
        If Not CruzaEsquema(esquema) Then Return Nothing
        Dim esq As String = esquema.Trim()
        ' Checked before the name is concatenated into the SQL below.
        If Not EsIdentificador(esq) Then Throw New InvalidOperationException("Esquema invalido: " & esq)
        Dim empresaDestinoId As Integer
        Dim usuarioDestinoId As Integer = 0
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Only schemas that are registered and active in the installation registry can be
            ' entered; anything else throws before the session is touched.
            Using chk As New NpgsqlCommand("SELECT COUNT(*) FROM global.sis_instalacion_empresas WHERE esquema=@e AND activo", cn)
                chk.Parameters.AddWithValue("@e", esq)
                If Convert.ToInt32(chk.ExecuteScalar()) = 0 Then Throw New InvalidOperationException("La empresa del esquema '" & esq & "' no esta inscrita en esta instalacion.")
            End Using
            ' The lowest company id of the foreign schema becomes the session company; it is 0
            ' when that schema has no companies.
            Using cmd As New NpgsqlCommand("SELECT COALESCE(MIN(id),0) FROM """ & esq & """.tes_empresas", cn)
                empresaDestinoId = Convert.ToInt32(cmd.ExecuteScalar())
            End Using
            ' Without an origin user (the default 0), no user mapping is done and 0 is passed on
            ' to Sesion.ComoOtraEmpresa.
            If usuarioOrigenId > 0 Then
                usuarioDestinoId = UsuarioEnEsquema(cn, esq, usuarioOrigenId)
            End If
        End Using
        ' The returned object is what the caller's Using disposes to put the previous schema and
        ' session back.
        Return Sesion.ComoOtraEmpresa(esq, empresaDestinoId, usuarioDestinoId)
    End Function

    ''' <summary>Usuario con el que un documento se firma en la empresa destino: el MISMO que lo
    ''' emitio si existe alli, y si no admin.</summary>
    Private Function UsuarioEnEsquema(cn As NpgsqlConnection, esq As String, usuarioOrigenId As Integer) As Integer
        Dim login As String = ""
        ' The login is read from sis_usuarios of the current schema, before any switch. A missing
        ' user gives "", because ExecuteScalar returns Nothing and Convert.ToString turns that
        ' into an empty string.
        Using cmd As New NpgsqlCommand("SELECT COALESCE(usuario::text,'') FROM sis_usuarios WHERE id=@u", cn)
            cmd.Parameters.AddWithValue("@u", usuarioOrigenId) : login = Convert.ToString(cmd.ExecuteScalar())
        End Using
        ' Among the active users of the destination schema, both the same login and 'admin'
        ' qualify, compared case-insensitively. Ordering by the equality test DESC puts the exact
        ' login first, since true sorts after false, and then the lowest id. If login "caja1"
        ' exists in the destination its id wins; if not, admin's id is used.
        Using cmd As New NpgsqlCommand(
            "SELECT id FROM """ & esq & """.sis_usuarios WHERE activo AND LOWER(usuario::text) IN (LOWER(@l), 'admin') " &
            "ORDER BY (LOWER(usuario::text) = LOWER(@l)) DESC, id LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@l", If(login, ""))
            Dim v = cmd.ExecuteScalar()
            ' When neither the login nor admin is active in the destination, generation stops here
            ' with an error.
            If v Is Nothing OrElse IsDBNull(v) Then Throw New InvalidOperationException("En la empresa destino no hay un usuario '" & login & "' ni 'admin' activo para firmar el documento.")
            Return Convert.ToInt32(v)
        End Using
    End Function

    ''' <summary>Empresas activas para llenar los catalogos de origen/destino de las reglas
    ''' (Texto = "codigo - nombre"; Id = id).</summary>
    Public Function ObtenerEmpresasParaEnlace() As List(Of OpcionEnlaceDTO)
        ' No parameter is passed, so empresaId stays -1. The third column is '', so Genero comes
        ' back empty for companies.
        Return Consultar("SELECT id, codigo || ' - ' || nombre, '' FROM tes_empresas WHERE activo = true ORDER BY nombre")
    End Function

    ''' <summary>Tipos de documento de venta activos (Texto = "codigo - nombre"; Genero aparte).
    ''' Opera dentro del esquema indicado.</summary>
    Public Function ObtenerTiposDocumentoParaEnlace(Optional esquema As String = "") As List(Of OpcionEnlaceDTO)
        ' Inside this Using, the connection Consultar opens points at the given schema; a blank
        ' schema leaves everything in the current one.
        Using EnEsquema(esquema)
            Return Consultar("SELECT id, codigo || ' - ' || nombre, genero FROM ven_tipos_documento WHERE activo = true ORDER BY nombre")
        End Using
    End Function

    ''' <summary>Clientes o proveedores activos de UNA empresa (codigo - nombre). Opera dentro
    ''' del esquema indicado.</summary>
    Public Function ObtenerContrapartes(empresaId As Integer, esCliente As Boolean, Optional esquema As String = "") As List(Of OpcionEnlaceDTO)
        ' The table name is one of two fixed literals, which is why it can be concatenated; the
        ' flag only picks which catalog is read.
        Dim tabla As String = If(esCliente, "cat_clientes", "cat_proveedores")
        Using EnEsquema(esquema)
            ' Because of COALESCE(empresa_id,0), rows without a company only appear when empresaId
            ' is 0.
            Return Consultar("SELECT id, codigo || ' - ' || nombre, '' FROM " & tabla &
                             " WHERE activo = true AND COALESCE(empresa_id,0) = @e ORDER BY nombre", empresaId)
        End Using
    End Function


    ''' <summary>Almacenes activos de una empresa (sucursal / almacen). Opera dentro del esquema
    ''' indicado.</summary>
    Public Function ObtenerAlmacenesDeEmpresa(empresaId As Integer, Optional esquema As String = "") As List(Of OpcionEnlaceDTO)
        Using EnEsquema(esquema)
            ' Both the warehouse and its branch must be active. The text reads "branch /
            ' warehouse", ordered by branch name, then warehouse order, then warehouse name.
            Return Consultar("SELECT a.id, s.nombre || ' / ' || a.nombre, '' FROM cat_almacenes a
  INNER JOIN sis_sucursales s ON s.id = a.sucursal_id
 WHERE a.activo = true AND s.activo = true AND s.empresa_id = @e ORDER BY s.nombre, a.orden, a.nombre", empresaId)
        End Using
    End Function

    Private Function Consultar(sql As String, Optional empresaId As Integer = -1) As List(Of OpcionEnlaceDTO)
        Dim resultado As New List(Of OpcionEnlaceDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                If empresaId >= 0 Then cmd.Parameters.AddWithValue("@e", empresaId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        resultado.Add(New OpcionEnlaceDTO With {.Id = dr.GetInt32(0), .Texto = dr.GetString(1), .Genero = dr.GetString(2)})
                    End While
                End Using
            End Using
        End Using
        Return resultado
    End Function

    ' ============================================================================
    ' PUENTES ENTRE EMPRESAS
    ' ============================================================================

    ''' <summary>Todos los puentes (o solo activos) con nombres legibles. El destino de una regla
    ''' cruzada vive en otro esquema, asi que esas reglas se agrupan por esquema y los nombres del
    ''' destino se resuelven dentro del mismo.</summary>
    Public Function ObtenerEnlaces(Optional soloActivos As Boolean = False) As List(Of EnlaceEmpresaDTO)
        ' Two passes are used. One query in the current schema builds every rule with its names,
        ' and then rules whose destination is another schema get their destination names read
        ' again inside that schema.
        Dim resultado As New List(Of EnlaceEmpresaDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The LEFT JOINs keep rules whose referenced rows are gone, with empty names, and a
            ' rule without an origin client shows "(cualquiera)". The destination joins run in the
            ' current schema, which only fits local rules; cross-schema rules are corrected in the
            ' second pass.
            Dim sql As String =
                "SELECT e.id, e.nombre, e.empresa_origen_id, e.tipo_documento_origen_id, e.contraparte_origen_id," & vbLf &
                "       e.empresa_destino_id, e.tipo_documento_destino_id, e.contraparte_destino_id, e.modo," & vbLf &
                "       e.almacen_destino_id, COALESCE(e.observaciones,''), e.activo," & vbLf &
                "       COALESCE(eo.nombre,''), COALESCE(td_o.nombre,''), COALESCE(c.nombre,'(cualquiera)')," & vbLf &
                "       COALESCE(ed.nombre,''), COALESCE(td_d.nombre,''), COALESCE(p.nombre,''), COALESCE(e.esquema_destino,''), COALESCE(e.destino_por_confirmar,false)" & vbLf &
                "  FROM sis_enlaces_empresa e" & vbLf &
                "  LEFT JOIN tes_empresas eo ON eo.id = e.empresa_origen_id" & vbLf &
                "  LEFT JOIN tes_empresas ed ON ed.id = e.empresa_destino_id" & vbLf &
                "  LEFT JOIN ven_tipos_documento td_o ON td_o.id = e.tipo_documento_origen_id" & vbLf &
                "  LEFT JOIN ven_tipos_documento td_d ON td_d.id = e.tipo_documento_destino_id" & vbLf &
                "  LEFT JOIN cat_clientes c ON c.id = e.contraparte_origen_id" & vbLf &
                "  LEFT JOIN cat_proveedores p ON p.id = e.contraparte_destino_id" &
                If(soloActivos, " WHERE e.activo = true", "") &
                " ORDER BY eo.nombre, td_o.nombre"
            Using cmd As New NpgsqlCommand(sql, cn)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        ' Columns 4 and 9 are nullable (any client, no fixed warehouse) and map to
                        ' Integer?. The other integer columns must be non-null for GetInt32.
                        resultado.Add(New EnlaceEmpresaDTO With {
                            .Id = dr.GetInt32(0), .Nombre = dr.GetString(1),
                            .EmpresaOrigenId = dr.GetInt32(2), .TipoDocumentoOrigenId = dr.GetInt32(3),
                            .ContraparteOrigenId = If(dr.IsDBNull(4), CType(Nothing, Integer?), dr.GetInt32(4)),
                            .EmpresaDestinoId = dr.GetInt32(5), .TipoDocumentoDestinoId = dr.GetInt32(6),
                            .ContraparteDestinoId = dr.GetInt32(7), .Modo = dr.GetString(8),
                            .AlmacenDestinoId = If(dr.IsDBNull(9), CType(Nothing, Integer?), dr.GetInt32(9)),
                            .Observaciones = dr.GetString(10), .Activo = Convert.ToBoolean(dr.GetValue(11)),
                            .EmpresaOrigenNombre = dr.GetString(12), .TipoOrigenNombre = dr.GetString(13),
                            .ContraparteOrigenNombre = dr.GetString(14),
                            .EmpresaDestinoNombre = dr.GetString(15), .TipoDestinoNombre = dr.GetString(16),
                            .ContraparteDestinoNombre = dr.GetString(17),
                            .EsquemaDestino = dr.GetString(18), .DestinoPorConfirmar = dr.GetBoolean(19)})
                    End While
                End Using
            End Using
        End Using

        ' Nombres del destino de las reglas de otro esquema, dentro de su esquema.
        For Each g In resultado.Where(Function(x) CruzaEsquema(x.EsquemaDestino)) _
                               .GroupBy(Function(x) x.EsquemaDestino)
            ' Grouping by schema means EnEsquema and one connection are opened once per foreign
            ' schema, not once per rule.
            Try
                Using EnEsquema(g.Key)
                    Using cn = Conexion.ObtenerConexion()
                        cn.Open()
                        For Each e In g
                            e.EmpresaDestinoNombre = Texto(cn, "SELECT nombre FROM tes_empresas WHERE id=@id", e.EmpresaDestinoId)
                            e.TipoDestinoNombre = Texto(cn, "SELECT nombre FROM ven_tipos_documento WHERE id=@id", e.TipoDocumentoDestinoId)
                            ' The destination counterpart name is always taken from
                            ' cat_proveedores, the same table GuardarEnlace validates it against.
                            e.ContraparteDestinoNombre = Texto(cn, "SELECT nombre FROM cat_proveedores WHERE id=@id", e.ContraparteDestinoId)
                        Next
                    End Using
                End Using
            Catch ex As Exception
                ' A failing schema (unregistered, missing tables, bad name) does not break the
                ' list. Every rule of that group shows the schema and the error text in place of
                ' the destination company name.
                For Each e In g
                    e.EmpresaDestinoNombre = "(" & g.Key & ": " & ex.Message & ")"
                Next
            End Try
        Next
        Return resultado
    End Function

    ''' <summary>Lee un texto por id con la conexion dada; vacio si no existe.</summary>
    Private Function Texto(cn As NpgsqlConnection, sql As String, id As Long) As String
        ' id is Long so both Integer and Long ids can be passed; a missing row or a NULL value
        ' gives "".
        Using cmd As New NpgsqlCommand(sql, cn)
            cmd.Parameters.AddWithValue("@id", id)
            Dim v = cmd.ExecuteScalar()
            Return If(v Is Nothing OrElse IsDBNull(v), "", Convert.ToString(v))
        End Using
    End Function

    ''' <summary>Inserta/actualiza un puente y se blinda:
    ''' - ORIGEN y DESTINO nunca son la misma empresa (salvo que el destino viva en otro esquema).
    ''' - Clientes y proveedores pertenecen a SU EMPRESA: si se eligio contraparte, se valida que
    '''   sea de la empresa que dice el puente. El proveedor y el almacen se validan dentro del
    '''   esquema destino.</summary>
    Public Function GuardarEnlace(dto As EnlaceEmpresaDTO) As Integer
        ' Computed once, this decides whether origin and destination may share a company id and
        ' whether esquema_destino is stored at all.
        Dim cruza As Boolean = CruzaEsquema(dto.EsquemaDestino)
        ' Company ids from two different schemas are unrelated, so equal ids are only rejected
        ' when the destination is local.
        If Not cruza AndAlso dto.EmpresaOrigenId = dto.EmpresaDestinoId Then _
            Throw New InvalidOperationException("El enlace tiene que ir de una empresa a OTRA: origen y destino son la misma.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' El cliente vive en la instalacion donde se emite el documento origen.
            ValidarContraparte(cn, "cat_clientes", dto.ContraparteOrigenId, dto.EmpresaOrigenId, "El cliente de la regla no es de la empresa origen.")
            ' El proveedor y el almacen viven en la instalacion donde se GENERA el documento destino.
            Using EnEsquema(dto.EsquemaDestino)
                ' For a local rule EnEsquema returns Nothing, so cnD also opens in the current
                ' schema. The client check above ran on cn, in the origin schema, before the
                ' switch.
                Using cnD = Conexion.ObtenerConexion()
                    cnD.Open()
                    ValidarContraparte(cnD, "cat_proveedores", dto.ContraparteDestinoId, dto.EmpresaDestinoId, "El proveedor de la regla no es de la empresa destino.")
                    ' If the rule names a warehouse, it must be an active warehouse of the
                    ' destination company; without one, any active warehouse of an active branch
                    ' will do. GenerarEnDestino runs the same resolution again at generation time.
                    If Not ResolverAlmacenDestino(cnD, dto.EmpresaDestinoId, dto.AlmacenDestinoId).HasValue Then
                        Throw New InvalidOperationException("La empresa destino no tiene ninguna sucursal con almacen donde generar el documento.")
                    End If
                End Using
            End Using
            ' Mode normalization: Nothing becomes BORRADOR, " aplicado " becomes APLICADO, and any
            ' value other than BORRADOR, APLICADO or AVISO is stored as BORRADOR.
            Dim modo As String = If(dto.Modo, "BORRADOR").Trim().ToUpperInvariant()
            If modo <> "BORRADOR" AndAlso modo <> "APLICADO" AndAlso modo <> "AVISO" Then modo = "BORRADOR"
            ' When Id > 0, that rule is updated and the same id is returned; otherwise a new row
            ' is inserted and its id returned.
            If dto.Id > 0 Then
                Using cmd As New NpgsqlCommand("UPDATE sis_enlaces_empresa SET nombre=@n, empresa_origen_id=@eo, tipo_documento_origen_id=@tio," & vbLf &
                           "   contraparte_origen_id=@co, empresa_destino_id=@ed, tipo_documento_destino_id=@tid, contraparte_destino_id=@cd," & vbLf &
                           "   modo=@m, almacen_destino_id=@ad, observaciones=@obs, activo=@act, esquema_destino=@esq, destino_por_confirmar=@dpc, updated_at=CURRENT_TIMESTAMP WHERE id=@id", cn)
                    ' Parametros adds the named values shared with the INSERT; only @id is extra
                    ' here.
                    Parametros(cmd, dto, modo, cruza) : cmd.Parameters.AddWithValue("@id", dto.Id) : cmd.ExecuteNonQuery()
                End Using
                Bitacora.RegistrarBitacora("ACTUALIZAR", "enlaces_empresa", dto.Id, dto.Nombre)
                Return dto.Id
            End If
            ' RETURNING id hands the new key to ExecuteScalar; the same key is then logged.
            Using cmd As New NpgsqlCommand("INSERT INTO sis_enlaces_empresa" & vbLf &
                       "   (nombre, empresa_origen_id, tipo_documento_origen_id, contraparte_origen_id, empresa_destino_id," & vbLf &
                       "    tipo_documento_destino_id, contraparte_destino_id, modo, almacen_destino_id, observaciones, activo, esquema_destino, destino_por_confirmar)" & vbLf &
                       " VALUES (@n,@eo,@tio,@co,@ed,@tid,@cd,@m,@ad,@obs,@act,@esq,@dpc) RETURNING id", cn)
                Parametros(cmd, dto, modo, cruza)
                Dim nid = Convert.ToInt32(cmd.ExecuteScalar())
                Bitacora.RegistrarBitacora("CREAR", "enlaces_empresa", nid, dto.Nombre)
                Return nid
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Fills every named parameter shared by the UPDATE and the INSERT in GuardarEnlace; optional
    ''' values go in as DBNull so their columns stay NULL.
    ''' </summary>
    Private Sub Parametros(cmd As NpgsqlCommand, dto As EnlaceEmpresaDTO, modo As String, cruza As Boolean)
        cmd.Parameters.AddWithValue("@n", If(dto.Nombre, ""))
        cmd.Parameters.AddWithValue("@eo", dto.EmpresaOrigenId)
        cmd.Parameters.AddWithValue("@tio", dto.TipoDocumentoOrigenId)
        ' A NULL origin client means the rule applies to any client, which is how
        ' EvaluarDocumento's rule query reads it.
        cmd.Parameters.AddWithValue("@co", If(dto.ContraparteOrigenId.HasValue, CType(dto.ContraparteOrigenId.Value, Object), DBNull.Value))
        cmd.Parameters.AddWithValue("@ed", dto.EmpresaDestinoId)
        cmd.Parameters.AddWithValue("@tid", dto.TipoDocumentoDestinoId)
        cmd.Parameters.AddWithValue("@cd", dto.ContraparteDestinoId)
        cmd.Parameters.AddWithValue("@m", modo)
        ' A NULL warehouse lets ResolverAlmacenDestino pick the first active warehouse of the
        ' destination company at generation time.
        cmd.Parameters.AddWithValue("@ad", If(dto.AlmacenDestinoId.HasValue, CType(dto.AlmacenDestinoId.Value, Object), DBNull.Value))
        cmd.Parameters.AddWithValue("@obs", If(dto.Observaciones, ""))
        cmd.Parameters.AddWithValue("@act", dto.Activo)
        ' Solo una regla cruzada guarda su esquema destino.
        cmd.Parameters.AddWithValue("@esq", If(cruza, CType(dto.EsquemaDestino.Trim(), Object), DBNull.Value))
        ' Stored as chosen, but GenerarDestino still forces it on when the destination has a
        ' remote site.
        cmd.Parameters.AddWithValue("@dpc", dto.DestinoPorConfirmar)
    End Sub

    ''' <summary>
    ''' tabla only ever receives the two literal table names passed by GuardarEnlace. A missing or
    ''' non-positive id means "no counterparty" and passes without a query.
    ''' </summary>
    Private Sub ValidarContraparte(cn As NpgsqlConnection, tabla As String, id As Integer?, empresaId As Integer, mensaje As String)
        If id Is Nothing OrElse id.Value <= 0 Then Return
        ' COALESCE makes a row without a company read as 0, so it fails unless empresaId is also
        ' 0. A non-existent id returns Nothing and fails with the same message.
        Using cmd As New NpgsqlCommand("SELECT COALESCE(empresa_id,0) FROM " & tabla & " WHERE id=@id", cn)
            cmd.Parameters.AddWithValue("@id", id.Value)
            Dim v = cmd.ExecuteScalar()
            If v Is Nothing OrElse IsDBNull(v) Then Throw New InvalidOperationException(mensaje)
            If Convert.ToInt32(v) <> empresaId Then Throw New InvalidOperationException(mensaje)
        End Using
    End Sub

    Public Sub CambiarActivo(id As Integer, activo As Boolean)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("UPDATE sis_enlaces_empresa SET activo=@a, updated_at=CURRENT_TIMESTAMP WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id) : cmd.Parameters.AddWithValue("@a", activo)
                ' Zero affected rows means the id does not exist, and this is reported as an error
                ' instead of silently succeeding.
                If cmd.ExecuteNonQuery() <> 1 Then Throw New InvalidOperationException("La regla " & id & " no existe.")
            End Using
        End Using
        ' Logged after the connection closes, and only reached when the update hit exactly one
        ' row.
        Bitacora.RegistrarBitacora(If(activo, "ACTIVAR", "DESACTIVAR"), "sis_enlaces_empresa", id, If(activo, "Regla de enlace prendida", "Regla de enlace apagada"))
    End Sub

    ''' <summary>Una regla con pendientes registrados no se borra (el historial relaciona los
    ''' documentos generados); se desactiva. Sin pendientes: borrado real.</summary>
    Public Sub EliminarEnlace(id As Integer)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim hist As Integer
            ' Any pending row counts as history, whatever its state.
            Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM sis_enlaces_pendientes WHERE enlace_id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id) : hist = Convert.ToInt32(cmd.ExecuteScalar())
            End Using
            ' With history the rule is only switched off, so its pending rows still point to it;
            ' without history the row is deleted. For example, a rule with 3 pending rows is
            ' deactivated, while one with none is removed.
            Dim sql As String = If(hist > 0, "UPDATE sis_enlaces_empresa SET activo=false, updated_at=CURRENT_TIMESTAMP WHERE id=@id",
                                   "DELETE FROM sis_enlaces_empresa WHERE id=@id")
            Using cmd As New NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@id", id) : cmd.ExecuteNonQuery()
            End Using
            ' The logged action records which of the two happened.
            Bitacora.RegistrarBitacora(If(hist > 0, "DESACTIVAR", "ELIMINAR"), "enlaces_empresa", id, "")
        End Using
    End Sub

    ' ============================================================================
    ' GATILLO: un documento recien aplicado en su empresa genera el pendiente
    ' que le aplique (por las reglas activas).
    ' ============================================================================

    ''' <summary>True cuando el cliente pertenece a una empresa del GRUPO: otra instalacion
    ''' (empresa_hermana_esquema) o una empresa propia que tenga una regla activa de venta con ese
    ''' cliente como contraparte.</summary>
    Public Function EsClienteDeEmpresaDelGrupo(cn As NpgsqlConnection, tx As NpgsqlTransaction, clienteId As Integer?) As Boolean
        ' Nothing or a non-positive id is never a group client.
        If clienteId Is Nothing OrElse clienteId.Value <= 0 Then Return False
        ' True when the client has a non-empty empresa_hermana_esquema. It is also true when an
        ' active rule with a non-COMPRA origin type names this client as origin counterparty and
        ' the rule's origin company matches the client's company. A client without a company
        ' passes that last test, because COALESCE falls back to the rule's own company.
        Using cmd As New NpgsqlCommand(
            "SELECT EXISTS (SELECT 1 FROM cat_clientes WHERE id=@c AND COALESCE(empresa_hermana_esquema,'') <> '')" & vbLf &
            "    OR EXISTS (" & vbLf &
            "  SELECT 1 FROM sis_enlaces_empresa e" & vbLf &
            "  JOIN ven_tipos_documento t ON t.id = e.tipo_documento_origen_id AND COALESCE(t.genero,'') <> 'COMPRA'" & vbLf &
            "  JOIN cat_clientes c ON c.id = e.contraparte_origen_id" & vbLf &
            " WHERE e.activo AND e.contraparte_origen_id = @c" & vbLf &
            "   AND e.empresa_origen_id = COALESCE(c.empresa_id, e.empresa_origen_id))", cn)
            ' Runs inside the caller's transaction, so it sees rows the caller has not yet
            ' committed.
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@c", clienteId.Value)
            Return Convert.ToBoolean(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>Evalua un documento recien aplicado y registra su pendiente. Si la regla es de
    ''' modo APLICADO, intenta generarlo enseguida. Si no debe generarse nada, sale en silencio;
    ''' los errores quedan en la bitacora.</summary>
    Public Sub EvaluarDocumento(documentoId As Long, usuarioId As Integer)
        ' Everything is wrapped so that a failing evaluation never reaches the caller; a failure
        ' only leaves a log entry.
        Try
            Dim enlaceId As Integer = 0
            Dim modo As String = ""
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                ' Loop: el documento ya es consecuencia de un enlace -> no se re-dispara.
                Using chk As New NpgsqlCommand("SELECT enlace_origen_documento_id IS NOT NULL OR COALESCE(intento_id,'') LIKE 'ENL%' OR COALESCE(intento_id,'') LIKE 'HRM%' FROM ven_documentos WHERE id=@doc", cn)
                    chk.Parameters.AddWithValue("@doc", documentoId)
                    Dim v = chk.ExecuteScalar()
                    ' True when the document itself came from a link: enlace_origen_documento_id
                    ' is set, or intento_id starts with ENL (the mark GenerarEnDestino writes) or
                    ' HRM. A non-existent document gives Nothing and falls through, then finds no
                    ' rule.
                    If v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso Convert.ToBoolean(v) Then Return
                End Using
                ' The document's company comes from its branch. A rule matches on that company and
                ' the document type, and either has no origin counterparty or one equal to
                ' cliente_id (proveedor_id when there is no client). NULLS LAST puts
                ' client-specific rules first: with rule A for client 12 and rule B for any
                ' client, a document for client 12 takes A and one for client 7 takes B.
                Const REGLA As String = "SELECT e.id, e.modo" & vbLf &
                    "  FROM ven_documentos d" & vbLf &
                    "  INNER JOIN sis_sucursales s ON s.id = d.sucursal_id" & vbLf &
                    "  INNER JOIN sis_enlaces_empresa e ON e.empresa_origen_id = s.empresa_id" & vbLf &
                    "                                 AND e.tipo_documento_origen_id = d.tipo_documento_id" & vbLf &
                    "                                 AND (e.contraparte_origen_id IS NULL OR e.contraparte_origen_id = COALESCE(d.cliente_id, d.proveedor_id))" & vbLf &
                    " WHERE d.id = @doc AND e.activo = true AND s.empresa_id IS NOT NULL" & vbLf &
                    " ORDER BY e.contraparte_origen_id NULLS LAST" & vbLf &
                    " LIMIT 1"
                Using cmd As New NpgsqlCommand(REGLA, cn)
                    cmd.Parameters.AddWithValue("@doc", documentoId)
                    Using dr = cmd.ExecuteReader()
                        ' No active rule matches, so there is nothing to record.
                        If Not dr.Read() Then Return
                        enlaceId = dr.GetInt32(0) : modo = dr.GetString(1)
                    End Using
                End Using
                ' The unique (rule, document) pair makes evaluating again harmless: a second call
                ' inserts nothing.
                Using ins As New NpgsqlCommand("INSERT INTO sis_enlaces_pendientes (enlace_id, documento_origen_id, estado)" & vbLf &
                                               " VALUES (@e, @d, 'PENDIENTE') ON CONFLICT (enlace_id, documento_origen_id) DO NOTHING", cn)
                    ins.Parameters.AddWithValue("@e", enlaceId) : ins.Parameters.AddWithValue("@d", documentoId)
                    ins.ExecuteNonQuery()
                End Using
            End Using
            ' Only APLICADO generates at once; other modes leave the row PENDIENTE for
            ' GenerarPendiente. The pending id is read again because the insert may have been
            ' skipped by ON CONFLICT. GenerarDestino returns early when that row is already
            ' GENERADO or DESCARTADO.
            If String.Equals(modo, "APLICADO", StringComparison.OrdinalIgnoreCase) Then
                Dim pid As Long = ObtenerPendienteId(enlaceId, documentoId)
                If pid > 0 Then GenerarDestino(pid, usuarioId)
            End If
        Catch ex As Exception
            ' The inner Try keeps a logging failure from escaping as well.
            Try : Bitacora.RegistrarBitacora("ENLACE_ERROR", "documentos", documentoId, ex.Message) : Catch : End Try
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 when no pending row exists for the pair.
    ''' </summary>
    Private Function ObtenerPendienteId(enlaceId As Integer, documentoId As Long) As Long
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT id FROM sis_enlaces_pendientes WHERE enlace_id=@e AND documento_origen_id=@d", cn)
                cmd.Parameters.AddWithValue("@e", enlaceId) : cmd.Parameters.AddWithValue("@d", documentoId)
                Dim v = cmd.ExecuteScalar()
                Return If(v Is Nothing OrElse IsDBNull(v), 0L, Convert.ToInt64(v))
            End Using
        End Using
    End Function

    ' ============================================================================
    ' GENERACION DEL DOCUMENTO DESTINO.
    ' Los renglones cuyo articulo no tiene equivalencia en la empresa destino quedan faltantes y,
    ' si alguno falta, NO se genera nada (todo o nada): el pendiente queda en ERROR.
    ' Con destino por confirmar el documento va a la bandeja por recibir del destino; los
    ' renglones sin match se copian crudos (codigo/descripcion/unidad/cantidad/costo) para que alli
    ' se liguen al confirmarlo.
    ' ============================================================================
    Private Structure LineaOrigen
        ''' <summary>
        ''' Holds one origin line as read by GenerarDestino. ArticuloId and UnidadId are
        ''' origin-schema ids and are used directly only for local rules; cross-schema rules match
        ''' on Codigo and UnidadCodigo instead.
        ''' </summary>
        Dim ArticuloId As Integer : Dim Cantidad As Decimal : Dim Precio As Decimal : Dim DescuentoPct As Decimal : Dim UnidadId As Integer?
        ' Codigo/descripcion/unidad como venian en el origen, y Factor = de la unidad del renglon
        ' a la unidad base.
        Dim Codigo As String : Dim UnidadCodigo As String : Dim Descripcion As String : Dim Factor As Decimal
    End Structure

    ''' <summary>Sitio remoto (otro servidor) de la instalacion del esquema dado, tomado de su
    ''' tabla sync_sitios. Nothing si no hay.</summary>
    Public Function SitioRemotoDe(cn As NpgsqlConnection, tx As NpgsqlTransaction, esquema As String) As Integer?
        ' Returns Nothing for a blank name or one that is not a lowercase identifier, before the
        ' name is used in SQL.
        If String.IsNullOrWhiteSpace(esquema) OrElse
           Not System.Text.RegularExpressions.Regex.IsMatch(esquema, "^[a-z_][a-z0-9_]*$") Then _
            Return Nothing
        ' to_regclass gives NULL when that schema has no sync_sitios table, so a schema without
        ' sync returns Nothing instead of an error.
        Using cmd As New NpgsqlCommand("SELECT to_regclass(@t) IS NOT NULL", cn, tx)
            cmd.Parameters.AddWithValue("@t", """" & esquema & """.sync_sitios")
            If Not CBool(cmd.ExecuteScalar()) Then Return Nothing
        End Using
        ' Any non-local site qualifies. Active sites come first, then the lowest id, so a single
        ' inactive remote site is still returned.
        Using cmd As New NpgsqlCommand(
            "SELECT id FROM """ & esquema & """.sync_sitios WHERE NOT es_local ORDER BY activo DESC, id LIMIT 1", cn, tx)
            Dim v = cmd.ExecuteScalar()
            If v Is Nothing OrElse v Is DBNull.Value Then Return Nothing
            Return Convert.ToInt32(v)
        End Using
    End Function

    ''' <summary>Genera el documento destino de un pendiente. Regresa un resultado con
    ''' el mensaje del porque si no se pudo generar.</summary>
    Public Function GenerarDestino(pendienteId As Long, usuarioId As Integer) As GenerarEnlaceResultadoDTO
        ' Every path returns a result: early returns carry a message, known failures go through
        ' MarcarError, and the outer Catch turns exceptions into MarcarError too.
        Dim resultado As New GenerarEnlaceResultadoDTO
        Try
            ' --- Lee el pendiente y el puente ---
            Dim enlace As EnlaceEmpresaDTO = Nothing : Dim docOrigenId As Long = 0 : Dim estado As String = ""
            Dim lineasOrigen As New List(Of LineaOrigen)
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                ' The transaction holds the lock on the pending row until commit or rollback.
                ' GenerarEnDestino opens its own connections, so the destination writes are
                ' outside this transaction.
                Dim tx As NpgsqlTransaction = cn.BeginTransaction()
                ' FOR UPDATE OF p locks only the pending row, so two simultaneous calls for the
                ' same id run one after the other, and the second one sees GENERADO.
                Using cmd As New NpgsqlCommand(
                    "SELECT p.documento_origen_id, p.estado, e.id, e.empresa_destino_id, e.tipo_documento_destino_id," & vbLf &
                    "       e.contraparte_destino_id, e.almacen_destino_id, e.modo, COALESCE(e.esquema_destino,''), e.destino_por_confirmar" & vbLf &
                    "  FROM sis_enlaces_pendientes p" & vbLf &
                    "  INNER JOIN sis_enlaces_empresa e ON e.id = p.enlace_id" & vbLf &
                    " WHERE p.id = @id" & vbLf &
                    "   FOR UPDATE OF p", cn, tx)
                    cmd.Parameters.AddWithValue("@id", pendienteId)
                    Using dr = cmd.ExecuteReader()
                        ' For an unknown id nothing is marked.
                        If Not dr.Read() Then
                            resultado.Mensaje = "El pendiente no existe." : Return resultado
                        End If
                        docOrigenId = dr.GetInt64(0) : estado = dr.GetString(1)
                        enlace = New EnlaceEmpresaDTO With {
                            .Id = dr.GetInt32(2), .EmpresaDestinoId = dr.GetInt32(3),
                            .TipoDocumentoDestinoId = dr.GetInt32(4), .ContraparteDestinoId = dr.GetInt32(5),
                            .AlmacenDestinoId = If(dr.IsDBNull(6), CType(Nothing, Integer?), dr.GetInt32(6)),
                            .Modo = dr.GetString(7), .EsquemaDestino = dr.GetString(8), .DestinoPorConfirmar = dr.GetBoolean(9)}
                    End Using
                End Using

                ' Si la instalacion destino tiene su propio servidor, el documento se envia alla
                ' y siempre queda por confirmar; requiere el canal hacia ese servidor prendido.
                Dim sitioRemoto As Integer? = If(enlace.EsquemaDestino = "", CType(Nothing, Integer?), SitioRemotoDe(cn, tx, enlace.EsquemaDestino))
                ' A remote site is only looked up when the rule stores a destination schema; when
                ' one is found, confirmation is forced on.
                If sitioRemoto.HasValue Then enlace.DestinoPorConfirmar = True
                ' With the channel off, the pending row is marked ERROR and can be retried later;
                ' MarcarError never overwrites a GENERADO row.
                If sitioRemoto.HasValue AndAlso Not AjustesServidorPos.LeerCanalHermanaRemota() Then
                    tx.Rollback()
                    Return MarcarError(pendienteId, "La empresa destino tiene su propio servidor y el canal hacia el (docs/104) aun no esta prendido: no se genera nada en su copia. Se envia al prenderlo.", 0)
                End If
                ' Both of these states stop before any origin data is read, and the pending row is
                ' left unchanged.
                If estado = "GENERADO" Then resultado.Mensaje = "Ese pendiente ya se genero." : Return resultado
                If estado = "DESCARTADO" Then resultado.Mensaje = "Ese pendiente esta descartado." : Return resultado

                ' --- Lee el documento origen y sus renglones ---
                Dim estOrigen As String = "", folioOrigen As String = "", esquemaOrigen As String = ""
                Dim tipoOrigen As String = "", empresaOrigen As String = "", totalOrigen As Decimal = 0D
                ' Besides status, folio and total, the query takes current_schema() as the origin
                ' schema name and the name of the lowest-id company as the origin company name.
                ' Both come from the schema in effect before EnEsquema.
                Using cmd As New NpgsqlCommand(
                    "SELECT d.estatus, COALESCE(d.serie,''), d.folio, current_schema(), COALESCE(td.nombre,''), d.total," & vbLf &
                    "       COALESCE((SELECT nombre FROM tes_empresas ORDER BY id LIMIT 1),'')" & vbLf &
                    "  FROM ven_documentos d JOIN ven_tipos_documento td ON td.id=d.tipo_documento_id WHERE d.id=@d", cn, tx)
                    cmd.Parameters.AddWithValue("@d", docOrigenId)
                    Using dr = cmd.ExecuteReader()
                        ' With no row, estOrigen stays empty, and the check below treats that like
                        ' a cancelled document.
                        If dr.Read() Then
                            estOrigen = dr.GetString(0)
                            folioOrigen = FolioDocumento.Formatear(dr.GetString(1), dr.GetInt64(2))
                            esquemaOrigen = dr.GetString(3)
                            tipoOrigen = dr.GetString(4) : totalOrigen = dr.GetDecimal(5)
                            empresaOrigen = dr.GetString(6)
                        End If
                    End Using
                End Using
                ' Si el documento origen nacio de una orden recibida de la empresa destino, se lleva
                ' la referencia al documento original de alla.
                Dim docRefId As Long? = Nothing
                ' Only cross-schema rules look for a reference, and the newest matching tray row
                ' (highest id) wins.
                If CruzaEsquema(enlace.EsquemaDestino) Then
                    Using chk As New NpgsqlCommand(
                        "SELECT origen_documento_id FROM sis_hermanas_bandeja WHERE clase='ORDEN_POR_SURTIR' AND documento_generado_id=@d AND origen_esquema=@e ORDER BY id DESC LIMIT 1", cn, tx)
                        chk.Parameters.AddWithValue("@d", docOrigenId)
                        chk.Parameters.AddWithValue("@e", enlace.EsquemaDestino)
                        Dim vRef = chk.ExecuteScalar()
                        If vRef IsNot Nothing AndAlso Not IsDBNull(vRef) Then docRefId = Convert.ToInt64(vRef)
                    End Using
                End If
                ' A missing or cancelled origin rolls back and is marked ERROR; any other status
                ' continues.
                If estOrigen = "" OrElse estOrigen = "CANCELADO" Then
                    tx.Rollback() : Return MarcarError(pendienteId,
                        "El documento origen " & folioOrigen & " esta cancelado o ya no existe: no se genera nada en la otra empresa.", 0)
                End If
                ' Factor is factor_conversion (NULL or 0 counts as 1) times pf_real from the
                ' presentation joins (NULL counts as 1); for example, factor_conversion 12 with no
                ' presentation gives 12. The joins appended by PresentacionesPos.SqlJoinsUnidades
                ' must define the alias pu used here. Lines are read in renglon order.
                Using cmd As New NpgsqlCommand(
                    "SELECT dd.articulo_id, dd.cantidad, dd.precio_unitario, dd.descuento_pct, dd.unidad_id," & vbLf &
                    "       dd.codigo_articulo, COALESCE(um.codigo::text,''), COALESCE(a.descripcion,'')," & vbLf &
                    "       COALESCE(NULLIF(dd.factor_conversion,0),1) * COALESCE(pu.pf_real,1)" & vbLf &
                    "  FROM ven_documentos_detalle dd" & vbLf &
                    "  LEFT JOIN cat_unidades_medida um ON um.id = dd.unidad_id" & vbLf &
                    "  LEFT JOIN cat_articulos a ON a.id = dd.articulo_id" & PresentacionesPos.SqlJoinsUnidades("a") & vbLf &
                    " WHERE dd.documento_id = @doc ORDER BY dd.renglon", cn, tx)
                    cmd.Parameters.AddWithValue("@doc", docOrigenId)
                    Using dr = cmd.ExecuteReader()
                        While dr.Read()
                            lineasOrigen.Add(New LineaOrigen With {.ArticuloId = dr.GetInt32(0), .Cantidad = dr.GetDecimal(1),
                                .Precio = dr.GetDecimal(2), .DescuentoPct = dr.GetDecimal(3), .UnidadId = If(dr.IsDBNull(4), CType(Nothing, Integer?), dr.GetInt32(4)),
                                .Codigo = dr.GetString(5),
                                .UnidadCodigo = dr.GetString(6),
                                .Descripcion = dr.GetString(7), .Factor = dr.GetDecimal(8)})
                        End While
                    End Using
                End Using
                ' An origin with no lines is an error rather than an empty destination document.
                If lineasOrigen.Count = 0 Then tx.Rollback() : Return MarcarError(pendienteId, "El documento origen no tiene renglones.", 0)

                ' --- Genera dentro del esquema destino ---
                Dim cruza As Boolean = CruzaEsquema(enlace.EsquemaDestino)
                ' docId > 0 means a document was created, bandejaId > 0 means a tray row was
                ' written, and both at 0 means a failure whose text is in faltantes.
                Dim ge As (docId As Long, faltantes As String, sinResolver As Integer, bandejaId As Long)
                ' Passing usuarioId makes EnEsquema map the user into the destination schema.
                ' GenerarEnDestino then runs with that schema in effect, and leaving the Using
                ' restores it even when an exception is thrown.
                Using EnEsquema(enlace.EsquemaDestino, usuarioId)
                    ' For a cross-schema rule the signer is Sesion.UsuarioActualID, read after the
                    ' switch; local rules sign with the caller's usuarioId.
                    ge = GenerarEnDestino(enlace, lineasOrigen, docOrigenId,
                                          If(cruza, Sesion.UsuarioActualID, usuarioId), cruza,
                                          esquemaOrigen, folioOrigen, tipoOrigen, empresaOrigen, totalOrigen, docRefId, sitioRemoto)
                End Using
                ' When nothing was generated, the transaction rolls back and the count of
                ' unresolved lines is kept on the pending row.
                If ge.docId <= 0 AndAlso ge.bandejaId <= 0 Then
                    tx.Rollback() : Return MarcarError(pendienteId, ge.faltantes, ge.sinResolver)
                End If

                ' Exactly one of documento_destino_id and bandeja_destino_id gets a value, the
                ' other is written as NULL, and earlier error fields are cleared.
                Using cmd As New NpgsqlCommand("UPDATE sis_enlaces_pendientes SET estado='GENERADO', documento_destino_id=@dd, bandeja_destino_id=@bd," & vbLf &
                           "   mensaje=NULL, renglones_sin_resolver=0, usuario_procesa_id=@u, procesado_en=CURRENT_TIMESTAMP WHERE id=@id", cn, tx)
                    cmd.Parameters.AddWithValue("@dd", If(ge.docId > 0, CType(ge.docId, Object), DBNull.Value))
                    cmd.Parameters.AddWithValue("@bd", If(ge.bandejaId > 0, CType(ge.bandejaId, Object), DBNull.Value))
                    cmd.Parameters.AddWithValue("@u", usuarioId) : cmd.Parameters.AddWithValue("@id", pendienteId) : cmd.ExecuteNonQuery()
                End Using
                ' The commit also releases the row lock; the log entry is written after it.
                tx.Commit()
                Bitacora.RegistrarBitacora("ENLACE_GENERADO", "enlaces_pendientes", pendienteId,
                    "Origen " & docOrigenId & If(ge.bandejaId > 0, " -> bandeja por recibir " & ge.bandejaId, " -> destino " & ge.docId) & If(CruzaEsquema(enlace.EsquemaDestino), " (empresa del esquema " & enlace.EsquemaDestino & ")", ""))
                resultado.Exito = True : resultado.DocumentoDestinoId = ge.docId
                resultado.Mensaje = If(ge.bandejaId > 0, "Quedo por recibir en la otra empresa.", "Documento generado.")
                Return resultado
            End Using
        Catch ex As Exception
            ' Any exception, including one from EnEsquema, ends as an ERROR pending row carrying
            ' the exception text.
            Return MarcarError(pendienteId, ex.Message, 0)
        End Try
    End Function

    ''' <summary>
    ''' For cross-schema rules this must run inside EnEsquema, because every
    ''' Conexion.ObtenerConexion here opens in the destination schema. It returns (docId, message,
    ''' missing count, trayId).
    ''' </summary>
    Private Function GenerarEnDestino(enlace As EnlaceEmpresaDTO, lineas As List(Of LineaOrigen), documentoOrigenId As Long,
                                      usuarioFirma As Integer, cruza As Boolean, esquemaOrigen As String,
                                      folioOrigen As String, tipoOrigen As String, empresaOrigen As String,
                                      totalOrigen As Decimal, Optional referenciaDestino As Long? = Nothing,
                                      Optional sitioRemoto As Integer? = Nothing) As (docId As Long, faltantes As String, sinResolver As Integer, bandejaId As Long)
        Dim tipoDocDestino As String = "", generoDestino As String = ""
        Dim faltantes As New List(Of String)()
        Dim linDocVenta As New List(Of (articuloId As Integer, cantidad As Decimal, precio As Decimal, descuento As Decimal, unidadId As Integer?))
        ' Renglones que se quedan crudos en la bandeja del destino por recibir (los que no hacen
        ' match): codigo/descripcion/unidad/cantidad/costo, para revisarlos y confirmarlos alla.
        Dim rotacion As New List(Of (codigo As String, descripcion As String, unidadCodigo As String,
                                     cantidad As Decimal, costo As Decimal, descuento As Decimal, factor As Decimal))
        Dim sucursalId As Integer, almacenId As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The rule's document type id must exist in the destination schema; its genre decides
            ' purchase versus sales further down.
            Using cmd As New NpgsqlCommand("SELECT codigo::text, genero FROM ven_tipos_documento WHERE id=@id", cn) ' codigo::text: en la capa global es varchar
                cmd.Parameters.AddWithValue("@id", enlace.TipoDocumentoDestinoId)
                Using dr = cmd.ExecuteReader()
                    If Not dr.Read() Then Return (0, "El tipo de documento destino no existe en la empresa destino.", 0, 0)
                    tipoDocDestino = dr.GetString(0) : generoDestino = dr.GetString(1)
                End Using
            End Using

            ' This repeats the resolution GuardarEnlace used, because warehouses may have changed
            ' since the rule was saved.
            Dim info = ResolverAlmacenDestino(cn, enlace.EmpresaDestinoId, enlace.AlmacenDestinoId)
            If Not info.HasValue Then Return (0, "La empresa destino no tiene sucursal/almacen donde generar el documento.", 0, 0)
            almacenId = info.Value.almacenId : sucursalId = info.Value.sucursalId

            ' Destino con su propio servidor: el documento completo (renglones crudos) se registra
            ' en la bandeja local como enviado y se encola para su sitio; alla se recibe.
            If sitioRemoto.HasValue Then
                ' Genre COMPRA sends a purchase to be received, with the rule's counterparty as
                ' supplier; any other genre sends an order to fill, with it as client.
                Dim esCompraRemota As Boolean = String.Equals(generoDestino, "COMPRA", StringComparison.OrdinalIgnoreCase)
                ' Lines are sent raw (code, description, unit code, quantity, price, discount,
                ' factor); no article matching happens on this side.
                Dim bandeja As New HermanasBandejaPos.BandejaRemotaDTO With {
                    .Clase = If(esCompraRemota, "COMPRA_POR_RECIBIR", "ORDEN_POR_SURTIR"),
                    .OrigenEsquema = If(esquemaOrigen, ""), .OrigenEmpresa = If(empresaOrigen, ""),
                    .OrigenDocumentoId = documentoOrigenId, .OrigenFolio = If(folioOrigen, ""), .OrigenTipo = If(tipoOrigen, ""),
                    .OrigenEnlaceId = enlace.Id, .TipoDocumentoDestinoId = enlace.TipoDocumentoDestinoId,
                    .ProveedorId = If(esCompraRemota, enlace.ContraparteDestinoId, CType(Nothing, Integer?)),
                    .ClienteId = If(esCompraRemota, CType(Nothing, Integer?), enlace.ContraparteDestinoId),
                    .SucursalId = sucursalId, .AlmacenId = almacenId, .Total = totalOrigen,
                    .ReferenciaDocumentoId = referenciaDestino,
                    .Renglones = lineas.Select(Function(lin) New HermanasBandejaPos.RenglonRemotoDTO With {
                        .Codigo = If(lin.Codigo, ""), .Descripcion = If(lin.Descripcion, ""), .UnidadCodigo = If(lin.UnidadCodigo, ""),
                        .Cantidad = lin.Cantidad, .CostoUnitario = lin.Precio, .DescuentoPct = lin.DescuentoPct, .Factor = lin.Factor}).ToList()}
                ' The uid, built from the origin schema, document and class, identifies the same
                ' tray entry on both sides.
                bandeja.Uid = HermanasBandejaPos.UidRemoto(bandeja.OrigenEsquema, documentoOrigenId, bandeja.Clase)
                Dim bandejaJson As String = JsonSerializer.Serialize(bandeja)
                Dim bandejaId As Long = 0
                ' The tray row and the push queue entry share one transaction, so either both
                ' exist or neither does.
                Using tx = cn.BeginTransaction()
                    ' When the same origin document and class arrive again, DO UPDATE touches only
                    ' the folio, so RETURNING still yields the existing id.
                    Using cmd As New NpgsqlCommand("INSERT INTO sis_hermanas_bandeja (clase, origen_esquema, origen_empresa, origen_documento_id, origen_folio, origen_tipo," & vbLf &
                               "   origen_enlace_id, tipo_documento_destino_id, proveedor_id, cliente_id, sucursal_id, almacen_id, total, renglones, referencia_documento_id, estado, motivo)" & vbLf &
                               " VALUES (@clase, @oe, @oem, @od, @of, @ot, @enl, @tipo, @prov, @cli, @suc, @alm, @tot, @ren::jsonb, @ref, 'EN_SITIO', 'Enviado a su servidor; alla se recibe.')" & vbLf &
                               " ON CONFLICT (origen_esquema, origen_documento_id, clase) DO UPDATE SET origen_folio = EXCLUDED.origen_folio RETURNING id", cn, tx)
                        cmd.Parameters.AddWithValue("@clase", bandeja.Clase)
                        cmd.Parameters.AddWithValue("@oe", bandeja.OrigenEsquema)
                        cmd.Parameters.AddWithValue("@oem", bandeja.OrigenEmpresa)
                        cmd.Parameters.AddWithValue("@od", documentoOrigenId)
                        cmd.Parameters.AddWithValue("@of", bandeja.OrigenFolio)
                        cmd.Parameters.AddWithValue("@ot", bandeja.OrigenTipo)
                        cmd.Parameters.AddWithValue("@enl", enlace.Id)
                        cmd.Parameters.AddWithValue("@tipo", enlace.TipoDocumentoDestinoId)
                        cmd.Parameters.AddWithValue("@prov", If(bandeja.ProveedorId.HasValue, CType(bandeja.ProveedorId.Value, Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@cli", If(bandeja.ClienteId.HasValue, CType(bandeja.ClienteId.Value, Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@suc", sucursalId)
                        cmd.Parameters.AddWithValue("@alm", almacenId)
                        cmd.Parameters.AddWithValue("@tot", totalOrigen)
                        cmd.Parameters.AddWithValue("@ren", JsonSerializer.Serialize(bandeja.Renglones))
                        cmd.Parameters.Add(New NpgsqlParameter("@ref", NpgsqlTypes.NpgsqlDbType.Bigint) With {.Value = If(referenciaDestino.HasValue, CType(referenciaDestino.Value, Object), DBNull.Value)})
                        bandejaId = Convert.ToInt64(cmd.ExecuteScalar())
                    End Using
                    SincronizacionPos.EncolarPush(cn, tx, sitioRemoto.Value, "BANDEJA_HERMANA", bandeja.Uid, bandejaJson)
                    tx.Commit()
                End Using
                ' Called after the commit, so the site is woken only once the queued push is
                ' visible.
                SincronizacionPos.DespertarSitio(sitioRemoto.Value)
                ' A remote destination never gets a document created here; the result carries only
                ' the tray id.
                Return (0, "", 0, bandejaId)
            End If

            For Each l In lineas
                ' Cruzada con destino por confirmar: el articulo se busca en el destino solo para
                ' sugerirlo; si no hay match (o su unidad no existe) el renglon va crudo.
                If cruza AndAlso enlace.DestinoPorConfirmar Then
                    Dim art As Integer? = HermanasBandejaPos.ArticuloSeguroPublico(cn,
                        Nothing, esquemaOrigen,
                        l.Codigo, l.Descripcion)
                    Dim unid As Integer? = Nothing
                    Dim unidOk As Boolean = True
                    ' The unit is only translated when an article was found and the origin line
                    ' has a unit; a line without a unit passes with unid Nothing. A found article
                    ' whose unit cannot be translated is sent raw, like an unmatched one.
                    If art.HasValue AndAlso l.UnidadId.HasValue Then
                        unid = ResolverUnidadPorCodigo(cn, l.UnidadCodigo, enlace.EmpresaDestinoId)
                        unidOk = unid.HasValue
                    End If
                    If art.HasValue AndAlso unidOk Then
                        linDocVenta.Add((art.Value, l.Cantidad, l.Precio, l.DescuentoPct, unid))
                    Else
                        rotacion.Add((l.Codigo, l.Descripcion, l.UnidadCodigo, l.Cantidad, l.Precio, l.DescuentoPct, l.Factor))
                    End If
                    ' This branch never counts a line as missing, so the all-or-nothing check
                    ' below cannot fail for a cross-schema rule with confirmation.
                    Continue For
                End If
                ' Cross-schema rules can only match by code, because origin ids mean nothing in
                ' the destination schema. Local rules try the product equivalence first and then
                ' the code.
                Dim articuloDestinoId As Integer? = If(cruza, ResolverArticuloPorCodigo(cn, l.Codigo, enlace.EmpresaDestinoId), ResolverArticuloDestino(cn, l.ArticuloId, enlace.EmpresaDestinoId))
                ' For local rules the origin unit id is reused unchanged.
                Dim unidad As Integer? = l.UnidadId
                If articuloDestinoId.HasValue Then
                    ' Cruzada "traducir por codigo": la unidad tambien se busca por codigo en la
                    ' empresa destino; si no hay, el renglon cuenta como faltante.
                    If cruza AndAlso l.UnidadId.HasValue Then
                        unidad = ResolverUnidadPorCodigo(cn, l.UnidadCodigo, enlace.EmpresaDestinoId)
                        ' The missing entry names the unit that was not found, for example "A-100
                        ' (unidad KG)".
                        If Not unidad.HasValue Then faltantes.Add(l.Codigo & " (unidad " & l.UnidadCodigo & ")") : Continue For
                    End If
                End If
                If Not articuloDestinoId.HasValue Then
                    faltantes.Add(l.Codigo)
                Else
                    linDocVenta.Add((articuloDestinoId.Value, l.Cantidad, l.Precio, l.DescuentoPct, unidad))
                End If
            Next
        End Using

        ' All or nothing: any missing line stops generation. The text lists at most 10 codes, so
        ' with 13 missing it shows 10 followed by " (y 3 mas)", and sinResolver is 13.
        If faltantes.Count > 0 Then
            Return (0, "No hay equivalencia en la empresa destino para: " & String.Join(", ", faltantes.Take(10)) &
                       If(faltantes.Count > 10, " (y " & (faltantes.Count - 10) & " mas)", "") &
                       ". Captura el articulo (y su unidad) con el mismo codigo" & If(cruza, " en la otra empresa.", ", o ligalo con 'producto equivalente'."), faltantes.Count, 0)
        End If

        ' Marca de intento del documento generado (evita que vuelva a disparar enlaces).
        Dim refIntento As String = "ENL" & enlace.Id.ToString("D6") & "-" & documentoOrigenId.ToString("D12")
        ' refIntento and this note are both passed to the registering call. For rule 42 and origin
        ' document 1234, refIntento is ENL000042-000000001234, which EvaluarDocumento's LIKE
        ' 'ENL%' check recognizes.
        Dim notaAuto As String = "Generado por enlace entre empresas (documento origen " & documentoOrigenId & ")"

        ' Reached by local rules with confirmation, and by cross-schema rules with confirmation,
        ' where some lines may be raw.
        If enlace.DestinoPorConfirmar Then
            ' Va a la bandeja por recibir de la instalacion destino: renglones ligados y crudos,
            ' el confirmador los revisa alli.
            Dim esCompra As Boolean = String.Equals(generoDestino, "COMPRA", StringComparison.OrdinalIgnoreCase)
            ' Purchases go to the supplier side (COMPRA_POR_RECIBIR, with proveedor_id set);
            ' anything else goes to the client side (ORDEN_POR_SURTIR, with cliente_id set).
            Dim origen As String = If(esCompra, "COMPRA_POR_RECIBIR", "ORDEN_POR_SURTIR")
            ' Matched lines carry a destination ArticuloId. Raw lines have ArticuloId 0 plus the
            ' origin code, description, unit code and factor, so they can be linked when
            ' confirmed.
            Dim listRotacion As New List(Of BandejaRenglonDTO)
            For Each p In linDocVenta
                listRotacion.Add(New BandejaRenglonDTO With {.ArticuloId = p.articuloId, .Cantidad = p.cantidad, .CostoUnitario = p.precio, .DescuentoPct = p.descuento, .UnidadId = p.unidadId})
            Next
            For Each p In rotacion
                listRotacion.Add(New BandejaRenglonDTO With {.ArticuloId = 0, .Cantidad = p.cantidad, .CostoUnitario = p.costo, .DescuentoPct = p.descuento, .CodigoOrigen = If(p.codigo, ""), .DescripcionOrigen = If(p.descripcion, ""), .UnidadCodigoOrigen = If(p.unidadCodigo, ""), .FactorOrigen = p.factor})
            Next
            Dim rotacionJson As String = JsonSerializer.Serialize(listRotacion)
            Using cnD = Conexion.ObtenerConexion()
                cnD.Open()
                Dim nuevoId As Long = 0
                ' With DO NOTHING, RETURNING gives no row for a duplicate, so ExecuteScalar
                ' returns Nothing and nuevoId stays 0.
                Using cmd As New NpgsqlCommand("INSERT INTO sis_hermanas_bandeja (clase, origen_esquema, origen_empresa, origen_documento_id, origen_folio, origen_tipo," & vbLf &
                           "   origen_enlace_id, tipo_documento_destino_id, proveedor_id, cliente_id, sucursal_id, almacen_id, total, renglones, referencia_documento_id)" & vbLf &
                           " VALUES (@clase, @oe, @oem, @od, @of, @ot, @enl, @tipo, @prov, @cli, @suc, @alm, @tot, @ren::jsonb, @ref)" & vbLf &
                           " ON CONFLICT (origen_esquema, origen_documento_id, clase) DO NOTHING RETURNING id", cnD)
                    cmd.Parameters.AddWithValue("@oe", If(esquemaOrigen, "")) : cmd.Parameters.AddWithValue("@oem", If(empresaOrigen, ""))
                    cmd.Parameters.AddWithValue("@od", documentoOrigenId) : cmd.Parameters.AddWithValue("@of", If(folioOrigen, ""))
                    cmd.Parameters.AddWithValue("@ot", If(tipoOrigen, "")) : cmd.Parameters.AddWithValue("@enl", enlace.Id)
                    cmd.Parameters.AddWithValue("@tipo", enlace.TipoDocumentoDestinoId) : cmd.Parameters.AddWithValue("@clase", origen)
                    cmd.Parameters.AddWithValue("@prov", If(esCompra, CType(enlace.ContraparteDestinoId, Object), DBNull.Value))
                    cmd.Parameters.AddWithValue("@cli", If(esCompra, DBNull.Value, CType(enlace.ContraparteDestinoId, Object)))
                    cmd.Parameters.Add(New NpgsqlParameter("@ref", NpgsqlTypes.NpgsqlDbType.Bigint) With {.Value = If(referenciaDestino.HasValue, CType(referenciaDestino.Value, Object), DBNull.Value)})
                    cmd.Parameters.AddWithValue("@suc", sucursalId) : cmd.Parameters.AddWithValue("@alm", almacenId) : cmd.Parameters.AddWithValue("@tot", totalOrigen)
                    cmd.Parameters.AddWithValue("@ren", rotacionJson)
                    Dim v = cmd.ExecuteScalar()
                    If v IsNot Nothing AndAlso Not IsDBNull(v) Then nuevoId = Convert.ToInt64(v)
                End Using
                ' On a duplicate, the existing tray row is looked up and its id returned; its
                ' stored lines are not refreshed.
                If nuevoId = 0 Then
                    Using cmd As New NpgsqlCommand("SELECT id FROM sis_hermanas_bandeja WHERE origen_esquema=@oe AND origen_documento_id=@od AND clase=@clase", cnD)
                        cmd.Parameters.AddWithValue("@clase", origen) : cmd.Parameters.AddWithValue("@oe", If(esquemaOrigen, "")) : cmd.Parameters.AddWithValue("@od", documentoOrigenId)
                        nuevoId = Convert.ToInt64(cmd.ExecuteScalar())
                    End Using
                End If
                Return (0, "", 0, nuevoId)
            End Using
        End If

        Dim docDestinoId As Long
        ' Genre COMPRA registers a purchase with the rule's counterparty as supplier. Any other
        ' genre registers a sales document in the default currency, with no payments.
        If String.Equals(generoDestino, "COMPRA", StringComparison.OrdinalIgnoreCase) Then
            Dim lineasCompra = linDocVenta.Select(Function(t) New LineaCompraDTO With {.ArticuloId = t.articuloId, .Cantidad = t.cantidad, .CostoUnitario = t.precio, .DescuentoPct = t.descuento, .UnidadId = t.unidadId}).ToList()
            docDestinoId = ComprasPos.RegistrarCompra(tipoDocDestino, enlace.ContraparteDestinoId, sucursalId, almacenId, usuarioFirma,
                                                      Nothing, lineasCompra, notaAuto, Nothing, Nothing, 0D, refIntento, 0D, 0D, False, Nothing)
        Else
            Dim monedaId As Integer
            Using mc = Conexion.ObtenerConexion()
                ' The default currency is read on its own short-lived connection.
                mc.Open() : monedaId = CajaPos.ObtenerMonedaPredeterminadaId(mc, Nothing)
            End Using
            ' Every line goes to the resolved warehouse.
            Dim lineasV = linDocVenta.Select(Function(t) New LineaVentaDTO With {
                .ArticuloId = t.articuloId, .AlmacenId = almacenId, .Cantidad = t.cantidad, .PrecioUnitario = t.precio,
                .DescuentoPct = t.descuento, .UnidadId = t.unidadId}).ToList()
            docDestinoId = DocumentosPos.RegistrarDocumentoVenta(
                tipoDocDestino, sucursalId, almacenId, Nothing, usuarioFirma, Nothing, monedaId,
                lineasV, New List(Of PagoDTO)(), notaAuto, Nothing, Nothing, False, Nothing, Nothing,
                0D, False, refIntento, Nothing, Nothing, False, Nothing, Nothing, False,
                Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, False, Nothing, Nothing)
        End If

        ' El documento generado guarda de que documento origen viene.
        If docDestinoId > 0 Then
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                ' IS DISTINCT FROM also handles NULL: a document already pointing at this origin
                ' is left untouched, and a document with no origin is updated.
                Using cmd As New NpgsqlCommand(
                    "UPDATE ven_documentos SET enlace_origen_esquema=@e, enlace_origen_documento_id=@d, enlace_origen_folio=@f" & vbLf &
                    " WHERE id=@id AND enlace_origen_documento_id IS DISTINCT FROM @d", cn)
                    cmd.Parameters.AddWithValue("@e", If(esquemaOrigen, ""))
                    cmd.Parameters.AddWithValue("@d", documentoOrigenId)
                    cmd.Parameters.AddWithValue("@f", If(folioOrigen, ""))
                    cmd.Parameters.AddWithValue("@id", docDestinoId) : cmd.ExecuteNonQuery()
                End Using
            End Using
        End If
        ' docDestinoId is 0 if the registering call returned no id; GenerarDestino then treats the
        ' result as a failure with an empty message.
        Return (docDestinoId, "", 0, 0)
    End Function

    ''' <summary>
    ''' Never throws. A failed update is swallowed, and the returned result always has Exito False
    ''' and the full message.
    ''' </summary>
    Private Function MarcarError(pendienteId As Long, mensaje As String, sinResolver As Integer) As GenerarEnlaceResultadoDTO
        Try
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                ' The estado <> 'GENERADO' condition keeps a later failure from turning a
                ' successful generation into an error.
                Using cmd As New NpgsqlCommand("UPDATE sis_enlaces_pendientes SET estado='ERROR', mensaje=@m, renglones_sin_resolver=@r" &
                           " WHERE id=@id AND estado <> 'GENERADO'", cn)
                    ' The stored text is capped at 500 characters; an 800-character message is
                    ' saved as its first 500, while the returned result keeps all 800.
                    cmd.Parameters.AddWithValue("@m", (If(mensaje, "")).Substring(0, Math.Min(500, (If(mensaje, "")).Length)))
                    cmd.Parameters.AddWithValue("@r", sinResolver) : cmd.Parameters.AddWithValue("@id", pendienteId) : cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch : End Try
        Return New GenerarEnlaceResultadoDTO With {.Exito = False, .Mensaje = mensaje}
    End Function

    ''' <summary>
    ''' Used only for local rules, where both companies share this schema's cat_articulos.
    ''' </summary>
    Public Function ResolverArticuloDestino(cn As NpgsqlConnection, articuloOrigenId As Integer, empresaDestinoId As Integer) As Integer?
        ' First choice is the article's producto_equivalente_id, if it points to an active article
        ' of the destination company.
        Using cmd As New NpgsqlCommand(
            "SELECT eq.id" & vbLf &
            "  FROM cat_articulos a" & vbLf &
            "  INNER JOIN cat_articulos eq ON eq.id = a.producto_equivalente_id" & vbLf &
            " WHERE a.id = @a AND eq.empresa_id = @e AND eq.activo = true", cn)
            cmd.Parameters.AddWithValue("@a", articuloOrigenId) : cmd.Parameters.AddWithValue("@e", empresaDestinoId)
            Dim v = cmd.ExecuteScalar()
            If v IsNot Nothing AndAlso Not IsDBNull(v) Then Return Convert.ToInt32(v)
        End Using
        ' Sin "producto equivalente": el articulo activo con el mismo codigo en la empresa destino.
        Using cmd As New NpgsqlCommand(
            "SELECT d.id" & vbLf &
            "  FROM cat_articulos o" & vbLf &
            "  INNER JOIN cat_articulos d ON d.codigo = o.codigo AND d.empresa_id = @e" & vbLf &
            " WHERE o.id = @a AND d.activo = true LIMIT 1", cn)
            ' Second choice is any active article of the destination company with the same code
            ' (LIMIT 1, no ordering).
            cmd.Parameters.AddWithValue("@a", articuloOrigenId) : cmd.Parameters.AddWithValue("@e", empresaDestinoId)
            Dim v = cmd.ExecuteScalar()
            If v IsNot Nothing AndAlso Not IsDBNull(v) Then Return Convert.ToInt32(v)
        End Using
        ' With neither match, the caller counts the line as missing.
        Return Nothing
    End Function

    ''' <summary>Articulo activo de la empresa destino con el codigo dado.</summary>
    Private Function ResolverArticuloPorCodigo(cn As NpgsqlConnection, codigo As String, empresaDestinoId As Integer) As Integer?
        Using cmd As New NpgsqlCommand(
            "SELECT id FROM cat_articulos WHERE codigo=@c AND empresa_id=@e AND activo = true LIMIT 1", cn)
            ' A Nothing code is searched as "".
            cmd.Parameters.AddWithValue("@c", If(codigo, "")) : cmd.Parameters.AddWithValue("@e", empresaDestinoId)
            Dim v = cmd.ExecuteScalar()
            Return If(v IsNot Nothing AndAlso Not IsDBNull(v), CType(Convert.ToInt32(v), Integer?), Nothing)
        End Using
    End Function

    ''' <summary>Unidad de medida por codigo: la de la empresa destino o, si no hay, la compartida
    ''' (sin empresa).</summary>
    Private Function ResolverUnidadPorCodigo(cn As NpgsqlConnection, codigo As String, empresaDestinoId As Integer) As Integer?
        ' A blank code never matches.
        If String.IsNullOrWhiteSpace(codigo) Then Return Nothing
        ' COALESCE accepts units of the destination company and shared units without a company,
        ' and ORDER BY (empresa_id IS NULL) puts the company's own first. If "KG" exists as shared
        ' id 3 and as company id 9, this returns 9.
        Using cmd As New NpgsqlCommand(
            "SELECT id FROM cat_unidades_medida WHERE codigo=@c AND COALESCE(empresa_id, @e) = @e ORDER BY (empresa_id IS NULL), id LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@c", codigo) : cmd.Parameters.AddWithValue("@e", empresaDestinoId)
            Dim v = cmd.ExecuteScalar()
            Return If(v IsNot Nothing AndAlso Not IsDBNull(v), CType(Convert.ToInt32(v), Integer?), Nothing)
        End Using
    End Function

    ''' <summary>Localiza el almacen (y su sucursal) donde se genera el documento destino.
    ''' Con almacenPreferido (el de la regla) debe pertenecer a la empresa; sin el, el primer
    ''' almacen activo de una sucursal activa de la empresa.</summary>
    Public Function ResolverAlmacenDestino(cn As NpgsqlConnection, empresaDestinoId As Integer, almacenPreferido As Integer?) As (almacenId As Integer, sucursalId As Integer)?
        ' A preferred warehouse must exist, be active and belong to a branch of the company. If it
        ' does not, the result is Nothing, with no fallback to another warehouse.
        If almacenPreferido.HasValue AndAlso almacenPreferido.Value > 0 Then
            Using cmd As New NpgsqlCommand(
                "SELECT a.id, a.sucursal_id FROM cat_almacenes a" & vbLf &
                "  INNER JOIN sis_sucursales s ON s.id = a.sucursal_id" & vbLf &
                " WHERE a.id=@id AND s.empresa_id=@e AND a.activo = true", cn)
                cmd.Parameters.AddWithValue("@id", almacenPreferido.Value) : cmd.Parameters.AddWithValue("@e", empresaDestinoId)
                Using dr = cmd.ExecuteReader()
                    If dr.Read() Then Return (dr.GetInt32(0), dr.GetInt32(1))
                End Using
            End Using
            Return Nothing
        End If
        ' Without a preference, the lowest-id active warehouse of an active branch is used.
        Using cmd As New NpgsqlCommand(
            "SELECT a.id, a.sucursal_id FROM cat_almacenes a" & vbLf &
            "  INNER JOIN sis_sucursales s ON s.id = a.sucursal_id" & vbLf &
            " WHERE s.empresa_id=@e AND a.activo = true AND s.activo = true" & vbLf &
            " ORDER BY a.id LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@e", empresaDestinoId)
            Using dr = cmd.ExecuteReader()
                If dr.Read() Then Return (dr.GetInt32(0), dr.GetInt32(1))
            End Using
        End Using
        Return Nothing
    End Function

    ''' <summary>Pendientes registrados (filtrables), con los nombres legibles para auditoria. Para
    ''' las reglas de otro esquema los nombres del destino y el folio generado se buscan dentro de
    ''' ese esquema.</summary>
    Public Function ObtenerPendientes(Optional estado As String = "", Optional empresaDestinoId As Integer = 0) As List(Of EnlacePendienteDTO)
        Dim resultado As New List(Of EnlacePendienteDTO)
        ' Keyed by pending id, this holds the destination company and type ids, which the DTO does
        ' not carry, for the second pass.
        Dim cacheEmpresa As New Dictionary(Of Long, (eId As Integer, tId As Integer))
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The destination joins require COALESCE(e.esquema_destino,'') = '', so cross-schema
            ' rows do not pick up same-id names from the current schema; those names stay empty
            ' until the second pass. Folios here are serie and folio joined with no separator.
            Dim sql As String = "SELECT p.id, p.enlace_id, COALESCE(e.nombre,''), p.documento_origen_id," & vbLf &
                "       COALESCE(do_.serie,'') || COALESCE(do_.folio::text,''), COALESCE(tdo.nombre,'')," & vbLf &
                "       COALESCE(eo.nombre,''), COALESCE(ed.nombre,''), COALESCE(tdd.nombre,'')," & vbLf &
                "       p.documento_destino_id, COALESCE(dd_.serie,'') || COALESCE(dd_.folio::text,'')," & vbLf &
                "       p.estado, COALESCE(p.mensaje,''), p.renglones_sin_resolver, p.created_at, p.procesado_en," & vbLf &
                "       COALESCE(e.esquema_destino,''), e.empresa_destino_id, e.tipo_documento_destino_id" & vbLf &
                "  FROM sis_enlaces_pendientes p" & vbLf &
                "  INNER JOIN sis_enlaces_empresa e ON e.id = p.enlace_id" & vbLf &
                "  LEFT JOIN ven_documentos do_ ON do_.id = p.documento_origen_id" & vbLf &
                "  LEFT JOIN ven_tipos_documento tdo ON tdo.id = do_.tipo_documento_id" & vbLf &
                "  LEFT JOIN ven_documentos dd_ ON dd_.id = p.documento_destino_id AND COALESCE(e.esquema_destino,'') = ''" & vbLf &
                "  LEFT JOIN tes_empresas eo ON eo.id = e.empresa_origen_id" & vbLf &
                "  LEFT JOIN tes_empresas ed ON ed.id = e.empresa_destino_id AND COALESCE(e.esquema_destino,'') = ''" & vbLf &
                "  LEFT JOIN ven_tipos_documento tdd ON tdd.id = e.tipo_documento_destino_id AND COALESCE(e.esquema_destino,'') = ''" & vbLf &
                " WHERE 1=1"
            ' Each filter is added only when given, so a blank estado or an empresaDestinoId of 0
            ' means no filter.
            If Not String.IsNullOrWhiteSpace(estado) Then sql &= " AND p.estado = @est"
            If empresaDestinoId > 0 Then sql &= " AND e.empresa_destino_id = @emp"
            ' Newest first, capped at 500 rows.
            sql &= " ORDER BY p.created_at DESC LIMIT 500"
            Using cmd As New NpgsqlCommand(sql, cn)
                If Not String.IsNullOrWhiteSpace(estado) Then cmd.Parameters.AddWithValue("@est", estado)
                If empresaDestinoId > 0 Then cmd.Parameters.AddWithValue("@emp", empresaDestinoId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        Dim ped As New EnlacePendienteDTO With {.Id = dr.GetInt64(0), .EnlaceId = dr.GetInt32(1),
                            .EnlaceNombre = dr.GetString(2), .DocumentoOrigenId = dr.GetInt64(3), .DocumentoOrigenFolio = dr.GetString(4),
                            .DocumentoOrigenTipo = dr.GetString(5), .EmpresaOrigenNombre = dr.GetString(6),
                            .EmpresaDestinoNombre = dr.GetString(7), .TipoDestinoNombre = dr.GetString(8),
                            .DocumentoDestinoId = If(dr.IsDBNull(9), CType(Nothing, Long?), dr.GetInt64(9)),
                            .DocumentoDestinoFolio = dr.GetString(10),
                            .Estado = dr.GetString(11), .Mensaje = dr.GetString(12), .RenglonesSinResolver = dr.GetInt32(13),
                            .Fecha = dr.GetDateTime(14), .ProcesadoEn = If(dr.IsDBNull(15), CType(Nothing, Date?), dr.GetDateTime(15)),
                            .EsquemaDestino = dr.GetString(16)}
                        resultado.Add(ped)
                        ' Stored for every row but only used for cross-schema ones.
                        cacheEmpresa(ped.Id) = (dr.GetInt32(17), dr.GetInt32(18))
                    End While
                End Using
            End Using
        End Using
        ' Nombres y folios del destino de las reglas de otro esquema, dentro de su esquema.
        For Each g In resultado.Where(Function(x) CruzaEsquema(x.EsquemaDestino)) _
                               .GroupBy(Function(x) x.EsquemaDestino)
            Try
                ' Uses the same per-schema grouping as ObtenerEnlaces: one switch and one
                ' connection per foreign schema.
                Using EnEsquema(g.Key)
                    Using cn = Conexion.ObtenerConexion()
                        cn.Open()
                        For Each p In g
                            p.EmpresaDestinoNombre = Texto(cn, "SELECT nombre FROM tes_empresas WHERE id=@id", cacheEmpresa(p.Id).eId)
                            p.TipoDestinoNombre = Texto(cn, "SELECT nombre FROM ven_tipos_documento WHERE id=@id", cacheEmpresa(p.Id).tId)
                            If p.DocumentoDestinoId.HasValue Then
                                ' The destination folio is only looked up when a document id was
                                ' recorded; tray-only rows keep an empty folio.
                                p.DocumentoDestinoFolio = Texto(cn, "SELECT COALESCE(serie,'') || COALESCE(folio::text,'') FROM ven_documentos WHERE id=@id", p.DocumentoDestinoId.Value)
                            End If
                        Next
                    End Using
                End Using
            Catch ex As Exception
                ' An error becomes visible text in place of the company name instead of failing
                ' the whole list.
                For Each p In g
                    p.EmpresaDestinoNombre = "(" & g.Key & ": " & ex.Message & ")"
                Next
            End Try
        Next
        Return resultado
    End Function

    ''' <summary>Descarta un pendiente (no se generara).</summary>
    Public Sub DescartarPendiente(pendienteId As Long, usuarioId As Integer)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' A GENERADO pending row is never discarded; rows in any other state are.
            Using cmd As New NpgsqlCommand("UPDATE sis_enlaces_pendientes SET estado='DESCARTADO', usuario_procesa_id=@u," & vbLf &
                       "   procesado_en=CURRENT_TIMESTAMP WHERE id=@id AND estado <> 'GENERADO'", cn)
                cmd.Parameters.AddWithValue("@u", usuarioId) : cmd.Parameters.AddWithValue("@id", pendienteId) : cmd.ExecuteNonQuery()
            End Using
        End Using
        ' The log entry names the user id.
        Bitacora.RegistrarBitacora("ENLACE_DESCARTADO", "enlaces_pendientes", pendienteId, "Descartado por usuario " & usuarioId)
    End Sub

End Module
