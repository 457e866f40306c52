' Audits inventory balances in PostgreSQL by comparing each article-warehouse stock row against
' the latest inventory movement and against manual change events recorded in
' sis_auditoria_existencias. VerificarDescuadres lists suspicious rows, ObtenerEvidencia and
' ObtenerInicioAuditoria read the audit table, and Recomponer posts one adjustment movement so the
' stock row matches the latest kardex balance. Read methods that touch the audit table first check
' that it exists in the current schema, returning an empty result otherwise. The DTO classes at
' the end carry product comparison rows and results between layers.
Imports Npgsql

Public Module AuditoriaExistenciasPos
    Public Const OrigenApp As String = "APP"
    Public Const OrigenImportacion As String = "IMPORTACION"
    Public Const OrigenBootstrap As String = "BOOTSTRAP"
    Public Const PermisoPantalla As String = "invAuditoriaExistencias"
    Public Const PermisoRecomponer As String = "invAuditoriaRecomponer"
    Public Const LimiteDescuadres As Integer = 1000

    ''' <summary>
    ''' Returns the marker typed as IDisposable so callers can scope it with a Using block on the
    ''' same connection and transaction they pass in.
    ''' </summary>
    Public Function Marcar(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction, ByVal origen As String, Optional ByVal usuarioId As Integer? = Nothing) As IDisposable
        Return New MarcaOrigenExistencias(cn, tx, origen, usuarioId)
    End Function

    ''' <summary>
    ''' Keeps only letters, digits and underscores, upper-cases the result and caps it at 40
    ''' characters, falling back to OrigenApp when nothing is left; for example "imp ort-2" becomes
    ''' "IMPORT2" and "--" becomes "APP".
    ''' </summary>
    Friend Function Sanitizar(ByVal origen As String) As String
        If String.IsNullOrWhiteSpace(origen) Then Return OrigenApp

        Dim limpio As String = New String(origen.Where(Function(c) Char.IsLetterOrDigit(c) OrElse c = "_"c).ToArray()).ToUpperInvariant()

        If limpio.Length = 0 Then Return OrigenApp
        If limpio.Length > 40 Then limpio = limpio.Substring(0, 40)
        Return limpio
    End Function

    ''' <summary>
    ''' Returns at most LimiteDescuadres rows; almacenId limits the result to one warehouse, and
    ''' incluirSinKardex decides whether stock rows with no movements but a nonzero balance count as
    ''' mismatches.
    ''' </summary>
    Public Function VerificarDescuadres(ByVal almacenId As Integer?, ByVal incluirSinKardex As Boolean) As DataTable
        ' almacenId is an Integer, so only a number is appended to the SQL text.
        Dim filtroAlmacen As String = If(almacenId.HasValue, " AND e.almacen_id = " & almacenId.Value, "")
        ' The kardex join takes the movement with the highest id as the current balance. The
        ' manual-event subquery aggregates each field newest-first with string_agg and keeps the
        ' first piece with split_part, giving the latest login, host, OS user and program. A row
        ' qualifies if its stock differs from the kardex, or it has no kardex and nonzero stock
        ' when allowed, or it has any manual event. For example stock 10 against kardex 7 gives
        ' diferencia 3. Rows with manual events sort first, since FALSE orders before TRUE, then
        ' by the largest absolute gap.
        Dim sql As String = vbCrLf &
            "SELECT e.articulo_id, a.codigo, a.descripcion, e.almacen_id, al.nombre almacen," & vbCrLf &
            "       e.existencia, k.existencia_posterior existencia_kardex," & vbCrLf &
            "       e.existencia - k.existencia_posterior diferencia," & vbCrLf &
            "       k.fecha ultimo_movimiento, k.documento_id ultimo_documento, e.updated_at," & vbCrLf &
            "       COALESCE(ev.eventos_manuales, 0) eventos_manuales, ev.ultima_manipulacion," & vbCrLf &
            "       ev.ultimo_db_login, ev.ultimo_host, ev.ultimo_so_usuario, ev.ultimo_programa" & vbCrLf &
            "FROM cat_existencias_articulo e" & vbCrLf &
            "INNER JOIN cat_articulos a ON a.id = e.articulo_id" & vbCrLf &
            "INNER JOIN cat_almacenes al ON al.id = e.almacen_id" & vbCrLf &
            "LEFT JOIN inv_movimientos_inventario k ON k.id = (" & vbCrLf &
            "        SELECT x.id FROM inv_movimientos_inventario x" & vbCrLf &
            "        WHERE x.articulo_id = e.articulo_id AND x.almacen_id = e.almacen_id" & vbCrLf &
            "        ORDER BY x.id DESC LIMIT 1)" & vbCrLf &
            "LEFT JOIN (" & vbCrLf &
            "        SELECT articulo_id, almacen_id, COUNT(*) eventos_manuales, MAX(fecha) ultima_manipulacion," & vbCrLf &
            "               split_part(string_agg(COALESCE(db_login, db_usuario)::text, '\n' ORDER BY id DESC), '\n', 1) ultimo_db_login," & vbCrLf &
            "               split_part(string_agg(COALESCE(host_cliente, '?')::text, '\n' ORDER BY id DESC), '\n', 1) ultimo_host," & vbCrLf &
            "               split_part(string_agg(COALESCE(so_usuario, '?')::text, '\n' ORDER BY id DESC), '\n', 1) ultimo_so_usuario," & vbCrLf &
            "               split_part(string_agg(COALESCE(programa, '?')::text, '\n' ORDER BY id DESC), '\n', 1) ultimo_programa" & vbCrLf &
            "        FROM sis_auditoria_existencias WHERE origen = 'MANUAL'" & vbCrLf &
            "        GROUP BY articulo_id, almacen_id) ev" & vbCrLf &
            "    ON ev.articulo_id = e.articulo_id AND ev.almacen_id = e.almacen_id" & vbCrLf &
            "WHERE ((k.id IS NOT NULL AND e.existencia <> k.existencia_posterior)" & vbCrLf &
            "    OR (k.id IS NULL AND e.existencia <> 0 AND " & If(incluirSinKardex, "TRUE", "FALSE") & ")" & vbCrLf &
            "    OR ev.eventos_manuales IS NOT NULL)" & filtroAlmacen & vbCrLf &
            "ORDER BY ev.eventos_manuales IS NULL, ABS(e.existencia - COALESCE(k.existencia_posterior, 0)) DESC" & vbCrLf &
            "LIMIT " & LimiteDescuadres
        Dim tabla As New DataTable()

        ' The connection is opened, filled and disposed within this call, so the returned table is
        ' detached from the database.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.Fill(tabla)
            End Using
        End Using

        Return tabla
    End Function

    ''' <summary>
    ''' Returns the 500 newest audit events for one article and warehouse, or an empty table when
    ''' the audit table is absent.
    ''' </summary>
    Public Function ObtenerEvidencia(ByVal articuloId As Integer, ByVal almacenId As Integer) As DataTable
        Dim tabla As New DataTable()

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            If Not TablaAuditoriaExiste(cn) Then Return tabla

            ' delta treats a missing balance as 0, so an insert with no previous value and new
            ' value 5 shows delta 5; the user join is LEFT so events without a known user still
            ' appear.
            Dim sql As String = vbCrLf &
                "SELECT x.fecha, x.operacion, x.origen," & vbCrLf &
                "       x.existencia_anterior, x.existencia_nueva," & vbCrLf &
                "       COALESCE(x.existencia_nueva, 0) - COALESCE(x.existencia_anterior, 0) delta," & vbCrLf &
                "       x.apartado_anterior, x.apartado_nuevo," & vbCrLf &
                "       x.usuario_id, u.usuario, u.nombre usuario_nombre," & vbCrLf &
                "       COALESCE(x.db_login, x.db_usuario) db_login, x.host_cliente, x.so_usuario," & vbCrLf &
                "       x.programa, x.pid_cliente, x.conexion_id" & vbCrLf &
                "FROM sis_auditoria_existencias x" & vbCrLf &
                "LEFT JOIN sis_usuarios u ON u.id = x.usuario_id" & vbCrLf &
                "WHERE x.articulo_id=@art AND x.almacen_id=@alm" & vbCrLf &
                "ORDER BY x.id DESC" & vbCrLf &
                "LIMIT 500"

            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@art", articuloId)
                da.SelectCommand.Parameters.AddWithValue("@alm", almacenId)
                da.Fill(tabla)
            End Using
        End Using

        Return tabla
    End Function

    ''' <summary>
    ''' Gives the timestamp of the oldest audit event, or Nothing when the table is missing or holds
    ''' no rows, because MIN over zero rows yields NULL.
    ''' </summary>
    Public Function ObtenerInicioAuditoria() As Date?
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            If Not TablaAuditoriaExiste(cn) Then Return Nothing

            Using cmd As New NpgsqlCommand("SELECT MIN(fecha) FROM sis_auditoria_existencias", cn)
                Dim valor As Object = cmd.ExecuteScalar()
                If valor Is Nothing OrElse IsDBNull(valor) Then Return Nothing
                Return Convert.ToDateTime(valor)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Looks only in current_schema(), so a table with this name in another schema is not seen.
    ''' </summary>
    Private Function TablaAuditoriaExiste(ByVal cn As NpgsqlConnection) As Boolean
        Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM information_schema.tables WHERE table_schema=current_schema() AND table_name='sis_auditoria_existencias'", cn)
            Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    ''' <summary>
    ''' Checks the permission, reads the stock row and the latest kardex balance, then posts one
    ''' movement for the absolute difference and logs it in the bitacora. It throws when permission
    ''' is lacking, the stock row is missing, the warehouse has no branch, or there is no kardex to
    ''' compare against.
    ''' </summary>
    Public Function Recomponer(ByVal articuloId As Integer, ByVal almacenId As Integer, ByVal usuarioId As Integer, ByVal motivo As String) As RecomposicionResultadoDTO
        Dim existencia As Decimal
        Dim existenciaKardex As Decimal
        Dim sucursalId As Integer
        Dim codigo As String
        Dim costoPromedio As Decimal
        Dim diferencia As Decimal
        Dim tipoDocumento As String
        Dim cantidad As Decimal
        Dim detalle As String
        Dim descripcion As String
        Dim lineas As List(Of LineaMovimientoInventarioDTO)
        Dim documentoId As Long

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            If Not Sesion.UsuarioTienePermiso(cn, usuarioId, PermisoRecomponer) Then
                Throw New InvalidOperationException("No tienes permiso para recomponer saldos de existencia.")
            End If

            ' COALESCE maps a warehouse with no branch to 0, which the check below rejects because
            ' the adjustment needs a branch for its folio.
            Using cmd As New NpgsqlCommand("SELECT e.existencia, a.codigo, COALESCE(al.sucursal_id, 0) FROM cat_existencias_articulo e INNER JOIN cat_articulos a ON a.id=e.articulo_id INNER JOIN cat_almacenes al ON al.id=e.almacen_id WHERE e.articulo_id=@art AND e.almacen_id=@alm", cn)
                cmd.Parameters.AddWithValue("@art", articuloId)
                cmd.Parameters.AddWithValue("@alm", almacenId)
                Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                    If Not rd.Read() Then
                        Throw New InvalidOperationException("No existe la fila de existencia del articulo " & articuloId & " en el almacen " & almacenId & ".")
                    End If
                    existencia = rd.GetDecimal(0)
                    codigo = rd.GetString(1)
                    sucursalId = rd.GetInt32(2)
                End Using
            End Using

            If sucursalId = 0 Then
                Throw New InvalidOperationException("El almacen " & almacenId & " no esta ligado a una sucursal; no se puede foliar el ajuste.")
            End If

            Using cmd As New NpgsqlCommand("SELECT existencia_posterior FROM inv_movimientos_inventario WHERE articulo_id=@art AND almacen_id=@alm ORDER BY id DESC LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@art", articuloId)
                cmd.Parameters.AddWithValue("@alm", almacenId)
                Dim valor As Object = cmd.ExecuteScalar()
                If valor Is Nothing OrElse IsDBNull(valor) Then
                    Throw New InvalidOperationException("El articulo " & codigo & " no tiene kardex en este almacen: no hay contra que recomponer. Usa carga inicial o un inventario fisico para fijar el saldo.")
                End If
                existenciaKardex = Convert.ToDecimal(valor)
            End Using

            ' The connection closes after this block; RegistrarMovimiento is called afterwards
            ' with only ids, not with this connection.
            costoPromedio = AutorizacionCambiosPrecioPos.ObtenerCostoPromedio(cn, articuloId)
        End Using

        diferencia = existencia - existenciaKardex

        ' A matching balance returns DocumentoId 0 and posts nothing, so callers can test for 0 to
        ' tell that no adjustment was made.
        If diferencia = 0D Then
            Return New RecomposicionResultadoDTO With {
                .DocumentoId = 0L,
                .Cantidad = 0D,
                .ExistenciaAntes = existencia,
                .ExistenciaDespues = existencia,
                .Mensaje = "El saldo ya coincide con el kardex; no hay nada que recomponer."
            }
        End If

        ' The document type is picked by the sign of the gap: with stock 12 and kardex 15,
        ' diferencia is -3, giving "IE0201" and cantidad 3; stock 15 and kardex 12 gives "IS0201"
        ' and cantidad 3.
        tipoDocumento = If(diferencia < 0D, "IE0201", "IS0201")
        cantidad = Math.Abs(diferencia)
        ' The format "0.######" prints up to six decimals without trailing zeros, so 2.500000
        ' appears as "2.5"; the trimmed motivo is appended only when it has text.
        detalle = "Recomposicion de saldo: la existencia decia " & existencia.ToString("0.######") & " y el kardex " & existenciaKardex.ToString("0.######") & "."
        descripcion = detalle & If(String.IsNullOrWhiteSpace(motivo), "", " " & motivo.Trim())
        ' A single line at the average cost carries the whole correction for this article.
        lineas = New List(Of LineaMovimientoInventarioDTO) From {
            New LineaMovimientoInventarioDTO With {
                .ArticuloId = articuloId,
                .Cantidad = cantidad,
                .CostoUnitario = costoPromedio,
                .Descripcion = descripcion
            }
        }
        documentoId = InventarioPos.RegistrarMovimiento(tipoDocumento, sucursalId, almacenId, usuarioId, lineas, descripcion, True, Nothing, Nothing)
        ' The bitacora key is "articulo/almacen", for example "45/3", and it records the document
        ' id returned by the movement.
        Bitacora.RegistrarBitacora("RECOMPOSICION_EXISTENCIA", "cat_existencias_articulo", articuloId & "/" & almacenId, detalle & " Ajuste " & tipoDocumento & " x" & cantidad.ToString("0.######") & " documento " & documentoId)

        Dim resultado As New RecomposicionResultadoDTO
        resultado.DocumentoId = documentoId
        resultado.TipoDocumento = tipoDocumento
        resultado.Cantidad = cantidad
        resultado.ExistenciaAntes = existencia
        ' ExistenciaDespues reports the kardex balance read earlier; it is not read back from the
        ' database after the movement is posted.
        resultado.ExistenciaDespues = existenciaKardex
        resultado.Mensaje = "Saldo recompuesto con el documento " & documentoId & " (" & tipoDocumento & " x" & cantidad.ToString("0.######") & ")."
        Return resultado
    End Function

    Public Class RecomposicionResultadoDTO
        Public Property DocumentoId As Long
        Public Property TipoDocumento As String
        Public Property Cantidad As Decimal
        Public Property ExistenciaAntes As Decimal
        Public Property ExistenciaDespues As Decimal
        Public Property Mensaje As String
    End Class
End Module

''' <summary>
''' String properties default to "" so bindings and comparisons never see Nothing; each property
''' ending in Alla pairs with the same-named property without that suffix, comparing one product
''' across two sides.
''' </summary>
Public Class AuditoriaProductoFilaDTO
    Public Property Estado As String = ""
    Public Property ArticuloId As Integer
    Public Property Clave As String = ""
    Public Property Descripcion As String = ""
    Public Property Unidad As String = ""
    Public Property Impuestos As String = ""
    Public Property ArticuloIdAlla As Integer
    Public Property ClaveAlla As String = ""
    Public Property DescripcionAlla As String = ""
    Public Property UnidadAlla As String = ""
    Public Property ImpuestosAlla As String = ""
    Public Property Diferencias As String = ""
    Public Property Accion As String = ""
    Public Property SePuedeIgualar As Boolean
    Public Property Seguro As Boolean
    Public Property MovimientosAqui As Integer
    Public Property MovimientosAlla As Integer
    Public Property ExistenciaAqui As Decimal
    Public Property ExistenciaAlla As Decimal
    Public Property UltimoMovimientoAqui As Date?
    Public Property UltimoMovimientoAlla As Date?
    Public Property CambiaClave As String = ""
    Public Property ClaveNueva As String = ""
End Class

''' <summary>
''' Filas starts as an empty list, so callers can add rows without creating it first.
''' </summary>
Public Class AuditoriaProductosResultadoDTO
    Public Property Esquema As String = ""
    Public Property EmpresaHermana As String = ""
    Public Property EmpresaPropia As String = ""
    Public Property Iguales As Integer
    Public Property TotalAqui As Integer
    Public Property TotalAlla As Integer
    Public Property Filas As New List(Of AuditoriaProductoFilaDTO)
End Class

''' <summary>
''' ArticuloIds starts empty, so a request with no ids can be built and sent as is.
''' </summary>
Public Class IgualarProductosRequestDTO
    Public Property Esquema As String = ""
    Public Property ArticuloIds As New List(Of Integer)
End Class

''' <summary>
''' Mensajes starts empty; the three counters start at zero.
''' </summary>
Public Class IgualarProductosResultadoDTO
    Public Property DadosDeAlta As Integer
    Public Property Igualados As Integer
    Public Property Omitidos As Integer
    Public Property Mensajes As New List(Of String)
End Class
