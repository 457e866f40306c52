' Holds server-side import operations against the PostgreSQL database through Npgsql, plus the
' DTOs that carry connection settings, import routines and results to callers. Most operations
' open their own connection from Conexion.ObtenerConexion, turn any exception into a
' ResultadoImportacionDTO with Exitoso=False and the exception text, and record successful work
' through Bitacora.RegistrarBitacora. Some of those log calls use the action names IMPORTAR_ACCESS
' and IMPORTAR_ACCESS_WIZARD, which are the names ObtenerRutinasAccessAplicadas filters
' sis_bitacora_sistema on. ProcesarSaldosInicialesAbaAccess relies on that lookup, so the
' initial-balance step stays blocked until its prerequisite routines appear in the log.
' ContarFilasDestino and the price-list functions work on their own and need no particular call
' order.
Imports System.Data
Imports System.Data.Common
Imports Npgsql
Imports NpgsqlTypes
Imports System.Collections.Generic
Imports System.Text

Partial Public Module ImportacionesServerPos

    ''' <summary>
    ''' Connection settings for an import source; Puerto is nullable, so an unset port stays
    ''' distinct from zero.
    ''' </summary>
    Public Class ConexionImportacionDTO
        Public Property Codigo As String
        Public Property Nombre As String
        Public Property Tipo As String
        Public Property Server As String
        Public Property Puerto As Integer?
        Public Property Usuario As String
        Public Property Password As String
        Public Property BaseDatos As String
        Public Property RutaArchivo As String
        Public Property Activo As Boolean
    End Class

    Public Class ResultadoConexionDTO
        Public Property Exitoso As Boolean
        Public Property Mensaje As String
    End Class

    ''' <summary>
    ''' Dependencias starts as an empty array and Seleccionado as True, so a new routine can be
    ''' iterated without a null check and is selected by default; FilasOrigen stays Nothing until a
    ''' source count is known.
    ''' </summary>
    Public Class RutinaImportacionDTO
        Public Property Codigo As String
        Public Property Nombre As String
        Public Property Descripcion As String
        Public Property Dependencias As String() = {}
        Public Property Estado As String
        Public Property Seleccionado As Boolean = True
        Public Property FilasOrigen As Integer?
    End Class

    ''' <summary>
    ''' FilasProcesadas stays 0 whenever a function does not set it, as in every failure result and
    ''' in AplicarSqlImportacion.
    ''' </summary>
    Public Class ResultadoImportacionDTO
        Public Property Exitoso As Boolean
        Public Property Mensaje As String
        Public Property FilasProcesadas As Integer
    End Class

    ''' <summary>
    ''' Fusion de almacenes para el wizard de Access: el almacen existente se renombra con el codigo
    ''' principal, sin recrearlo (preserva lo ligado a su id); el resto del lote crea almacenes nuevos
    ''' ligados a la sucursal indicada.
    ''' </summary>
    Public Function AplicarAlmacenesConMerge(almacenExistenteId As Integer, sucursalId As Integer, filas As List(Of (Codigo As String, Nombre As String)), codigoPrincipal As String, empresaId As Integer) As ResultadoImportacionDTO
        Try
            ' FirstOrDefault over value tuples returns a default tuple whose Codigo is Nothing
            ' when no row matches, which is the case the next check rejects before anything is
            ' written.
            Dim renombrado = filas.FirstOrDefault(Function(f) f.Codigo = codigoPrincipal)
            If renombrado.Codigo Is Nothing Then
                Return New ResultadoImportacionDTO With {
                    .Exitoso = False,
                    .Mensaje = "Codigo principal '" & codigoPrincipal & "' no esta en la lista a importar."}
            End If
            Dim nuevos As Integer = 0
            Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
                conn.Open()
                ' The existing warehouse is updated in place by id, so rows that point at that id
                ' stay attached; its sucursal_id is left unchanged.
                Using cmd As New NpgsqlCommand("UPDATE cat_almacenes SET codigo=@c::citext, nombre=@n, activo=true WHERE id=@id", conn)
                    cmd.Parameters.AddWithValue("@c", renombrado.Codigo)
                    cmd.Parameters.AddWithValue("@n", renombrado.Nombre)
                    cmd.Parameters.AddWithValue("@id", almacenExistenteId)
                    cmd.ExecuteNonQuery()
                End Using
                ' Each non-principal row is an upsert keyed on codigo, so a warehouse that already
                ' has that code is moved to sucursalId, renamed and reactivated rather than
                ' duplicated, and it still counts toward nuevos. Rows repeating the principal code
                ' are skipped. No transaction wraps these statements, so rows written before a
                ' failure stay written. Example: filas A, B, C with principal B renames the
                ' existing id to B, upserts A and C, and gives nuevos=2 and FilasProcesadas=3.
                For Each f In filas
                    If f.Codigo = codigoPrincipal Then Continue For
                    Using cmd As New NpgsqlCommand("INSERT INTO cat_almacenes (sucursal_id,codigo,nombre,tipo,activo) VALUES (@s, @c, @n, 'GENERAL', true) ON CONFLICT (codigo) DO UPDATE SET sucursal_id=EXCLUDED.sucursal_id, nombre=EXCLUDED.nombre, activo=true", conn)
                        cmd.Parameters.AddWithValue("@s", sucursalId)
                        cmd.Parameters.AddWithValue("@c", f.Codigo)
                        cmd.Parameters.AddWithValue("@n", f.Nombre)
                        cmd.ExecuteNonQuery()
                    End Using
                    nuevos += 1
                Next
            End Using
            Dim msg As String = "Almacen existente renombrado a '" & renombrado.Codigo & "' (id=" & almacenExistenteId & "). " & nuevos & " almacen(es) nuevo(s) creado(s), ligados a la sucursal " & sucursalId & "."
            Bitacora.RegistrarBitacora("IMPORTAR_ACCESS_WIZARD", "05", empresaId, msg)
            Return New ResultadoImportacionDTO With {
                .Exitoso = True,
                .Mensaje = msg,
                .FilasProcesadas = filas.Count}
        Catch ex As Exception
            Return New ResultadoImportacionDTO With {
                .Exitoso = False,
                .Mensaje = "Error: " & ex.Message}
        End Try
    End Function

    ''' <summary>
    ''' Liga las cajas sin almacen, o con un almacen sin mercancia, al almacen con mercancia de su
    ''' sucursal; luego apaga los almacenes de la sucursal que quedaron vacios (sin existencias, sin
    ''' movimientos de inventario y sin cajas).
    ''' </summary>
    Public Function LigarCajasAlmacenPrincipal(empresaId As Integer) As ResultadoImportacionDTO
        Try
            Dim ligadas As New List(Of String)
            Dim apagados As New List(Of String)
            Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
                conn.Open()
                ' Both statements share one transaction, so the warehouse shutdown sees the cash
                ' registers already relinked by the first statement, and a failure in either
                ' leaves nothing applied. The principal warehouse of each sucursal is the active
                ' one with the most article rows of nonzero stock, with ties going to the lowest
                ' id. DISTINCT ON keeps only that first row per sucursal. A sucursal with no
                ' stocked warehouse gets no principal, and its cash registers are left alone.
                Using tr = conn.BeginTransaction()
                    ' 1) Cajas sin almacen o con almacen sin mercancia -> almacen principal de su sucursal.
                    Using cmd As New NpgsqlCommand("WITH principal AS ( " &
                        " SELECT DISTINCT ON (a.sucursal_id) a.sucursal_id, a.id FROM cat_almacenes a JOIN sis_sucursales s ON s.id=a.sucursal_id " &
                        " WHERE s.empresa_id=@e AND a.activo " &
                        "   AND EXISTS (SELECT 1 FROM cat_existencias_articulo x WHERE x.almacen_id=a.id AND x.existencia<>0) " &
                        " ORDER BY a.sucursal_id, (SELECT COUNT(*) FROM cat_existencias_articulo x WHERE x.almacen_id=a.id AND x.existencia<>0) DESC, a.id)" &
                        " UPDATE cat_cajas c SET almacen_id=p.id FROM principal p" &
                        " WHERE c.sucursal_id=p.sucursal_id AND c.almacen_id IS DISTINCT FROM p.id " &
                        "  AND (c.almacen_id IS NULL " &
                        "   OR NOT EXISTS (SELECT 1 FROM cat_almacenes a WHERE a.id=c.almacen_id AND a.activo AND a.sucursal_id=c.sucursal_id) " &
                        "   OR NOT EXISTS (SELECT 1 FROM cat_existencias_articulo x WHERE x.almacen_id=c.almacen_id AND x.existencia<>0))" &
                        " RETURNING c.codigo", conn, tr)
                        ' A cash register moves when it has no warehouse, when its warehouse is
                        ' inactive or belongs to another sucursal, or when its warehouse has no
                        ' nonzero stock. Example: warehouse 10 has 5 stocked rows and 11 has 8, so
                        ' 11 is principal; a register on 10 stays, while a register on an empty
                        ' warehouse 12 moves to 11. RETURNING yields the codes of the moved
                        ' registers.
                        cmd.Parameters.AddWithValue("@e", empresaId)
                        Using dr = cmd.ExecuteReader()
                            While dr.Read
                                ligadas.Add(dr.GetString(0))
                            End While
                        End Using
                    End Using
                    ' 2) Almacenes de la sucursal que quedaron vacios y sin cajas -> inactivos.
                    Using cmd As New NpgsqlCommand("WITH principal AS ( " &
                        " SELECT DISTINCT ON (a.sucursal_id) a.sucursal_id, a.id FROM cat_almacenes a JOIN sis_sucursales s ON s.id=a.sucursal_id " &
                        " WHERE s.empresa_id=@e AND a.activo " &
                        "   AND EXISTS (SELECT 1 FROM cat_existencias_articulo x WHERE x.almacen_id=a.id AND x.existencia<>0) " &
                        " ORDER BY a.sucursal_id, (SELECT COUNT(*) FROM cat_existencias_articulo x WHERE x.almacen_id=a.id AND x.existencia<>0) DESC, a.id)" &
                        " , vacios AS ( " &
                        " SELECT a.id, p.id AS principal_id FROM cat_almacenes a JOIN principal p ON p.sucursal_id=a.sucursal_id " &
                        " WHERE a.activo AND a.id<>p.id " &
                        "   AND NOT EXISTS (SELECT 1 FROM cat_existencias_articulo x WHERE x.almacen_id=a.id AND x.existencia<>0) " &
                        "   AND NOT EXISTS (SELECT 1 FROM cat_cajas c WHERE c.almacen_id=a.id) " &
                        "   AND NOT EXISTS (SELECT 1 FROM inv_movimientos_inventario m WHERE m.almacen_id=a.id))" &
                        ", usuarios AS ( " &
                        " INSERT INTO sis_usuario_almacenes (usuario_id, almacen_id) SELECT ua.usuario_id, v.principal_id " &
                        " FROM sis_usuario_almacenes ua JOIN vacios v ON v.id=ua.almacen_id ON CONFLICT DO NOTHING)" &
                        " UPDATE cat_almacenes a SET activo=false FROM vacios v WHERE a.id=v.id RETURNING a.codigo", conn, tr)
                        ' The principal rule is repeated here, and stock does not change between
                        ' the two statements. A warehouse counts as empty when it is active, is
                        ' not the principal, and has no stock, no cash registers (after the
                        ' relinking above) and no inventory movements. The usuarios CTE copies
                        ' each user's access from an emptied warehouse onto the principal and
                        ' skips pairs that already exist; PostgreSQL runs it even though the final
                        ' UPDATE does not read it. The original access rows are kept. RETURNING
                        ' yields the codes of the deactivated warehouses.
                        cmd.Parameters.AddWithValue("@e", empresaId)
                        Using dr = cmd.ExecuteReader()
                            While dr.Read
                                apagados.Add(dr.GetString(0))
                            End While
                        End Using
                    End Using
                    tr.Commit()
                End Using
            End Using
            ' FilasProcesadas counts only relinked cash registers, not deactivated warehouses; the
            ' log entry is written only when at least one of the two lists is non-empty.
            Dim msg As String = If(ligadas.Count = 0, "todas las cajas ya estaban en el almacen con mercancia",
                ligadas.Count & " caja(s) ligada(s) al almacen con mercancia: " & String.Join(", ", ligadas)) &
                If(apagados.Count = 0, "", "; almacen(es) vacio(s) apagado(s): " & String.Join(", ", apagados))
            If ligadas.Count + apagados.Count > 0 Then Bitacora.RegistrarBitacora("IMPORTAR_ACCESS_WIZARD", "CAJAS", empresaId, msg)
            Return New ResultadoImportacionDTO With {
                .Exitoso = True,
                .Mensaje = msg,
                .FilasProcesadas = ligadas.Count}
        Catch ex As Exception
            Return New ResultadoImportacionDTO With {
                .Exitoso = False,
                .Mensaje = "Error: " & ex.Message}
        End Try
    End Function

    ''' <summary>
    ''' Listas de precio activas de la empresa con el conteo de sus referencias (precios y clientes).
    ''' </summary>
    Public Function ObtenerListasPrecioEmpresa(empresaId As Integer) As List(Of ListaPrecioExistenteDTO)
        ' Exceptions are not caught here and reach the caller. The price count sums references
        ' from three price tables, the client count comes from cat_clientes, and lists are ordered
        ' by orden and then id.
        Dim lista As New List(Of ListaPrecioExistenteDTO)
        Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
            conn.Open()
            Using cmd As New NpgsqlCommand("SELECT lp.id, lp.codigo, lp.nombre," &
                " (SELECT COUNT(*) FROM cat_articulo_precios p WHERE p.lista_precio_id=lp.id)" &
                " + (SELECT COUNT(*) FROM cat_articulo_precios_rango r WHERE r.lista_precio_id=lp.id)" &
                " + (SELECT COUNT(*) FROM cat_articulo_precios_sucursal s WHERE s.lista_precio_id=lp.id) fp," &
                " (SELECT COUNT(*) FROM cat_clientes c WHERE c.lista_precio_id=lp.id) fc" &
                " FROM cat_listas_precios lp WHERE lp.empresa_id=@e AND lp.activo=true ORDER BY lp.orden, lp.id", conn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read
                        Dim codigo As String = dr.GetString(1)
                        ' EsOficial is decided by whether the list code is in
                        ' CodigosOficialesListaPrecio, not by anything stored in the row.
                        lista.Add(New ListaPrecioExistenteDTO With {
                            .Id = dr.GetInt32(0),
                            .Codigo = codigo,
                            .Nombre = dr.GetString(2),
                            .EsOficial = CodigosOficialesListaPrecio.Contains(codigo),
                            .FilasPrecios = dr.GetInt32(3),
                            .FilasClientes = dr.GetInt32(4)})
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>
    ''' Reemplaza una lista de precio huerfana por una oficial: todas las referencias de la huerfana
    ''' (precios, rangos, precios por sucursal, clientes) pasan al id de la lista oficial y la
    ''' huerfana queda inactiva.
    ''' </summary>
    Public Function FusionarListaPrecio(idHuerfana As Integer, idOficial As Integer,
        empresaId As Integer) As ResultadoImportacionDTO
        Try
            ' Without this guard, the same id would be updated onto itself and then deactivated,
            ' leaving every reference on an inactive list.
            If idHuerfana = idOficial Then
                Return New ResultadoImportacionDTO With {.Exitoso = False, .Mensaje = "El origen y el destino son la misma lista."}
            End If
            Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
                conn.Open()
                ' The four reassignments and the deactivation commit together, so the orphan list
                ' is never deactivated while references to it remain.
                Dim tr As NpgsqlTransaction = conn.BeginTransaction()
                Dim movidos As Integer = 0
                Dim msg As String
                ' Table names cannot be bound as parameters, so they come from this fixed array
                ' and are concatenated into the SQL. movidos adds up the affected rows of every
                ' table; for example, 120 prices, 3 ranges, 0 branch prices and 7 clients give
                ' 130.
                For Each tabla In New String() {"cat_articulo_precios", "cat_articulo_precios_rango", "cat_articulo_precios_sucursal", "cat_clientes"}
                    Using cmd As New NpgsqlCommand("UPDATE " & tabla & " SET lista_precio_id=@destino WHERE lista_precio_id=@origen", conn, tr)
                        cmd.Parameters.AddWithValue("@destino", idOficial)
                        cmd.Parameters.AddWithValue("@origen", idHuerfana)
                        movidos += cmd.ExecuteNonQuery()
                    End Using
                Next
                Using cmd As New NpgsqlCommand("UPDATE cat_listas_precios SET activo=false WHERE id=@id", conn, tr)
                    cmd.Parameters.AddWithValue("@id", idHuerfana)
                    cmd.ExecuteNonQuery()
                End Using
                tr.Commit()
                msg = movidos & " referencia(s) movida(s) de la lista id=" & idHuerfana & " al slot oficial id=" & idOficial & ". Lista huerfana desactivada."
                Bitacora.RegistrarBitacora("FUSIONAR_LISTA_PRECIO", CStr(idHuerfana), empresaId, msg)
                Return New ResultadoImportacionDTO With {.Exitoso = True, .Mensaje = msg, .FilasProcesadas = movidos}
            End Using
        Catch ex As Exception
            Return New ResultadoImportacionDTO With {.Exitoso = False, .Mensaje = "Error: " & ex.Message}
        End Try
    End Function

    ''' <summary>
    ''' Aplica el SQL de un lote y registra en la bitacora cuantas sentencias se ejecutaron.
    ''' </summary>
    Public Function AplicarSqlImportacion(sqlTexto As String, procesoLog As String,
        codigo As String, empresaId As Integer) As ResultadoImportacionDTO
        Try
            ' Executing and counting the statements is left to SistemaBootstrap.EjecutarTextoSql;
            ' the result carries only the message, and the log entry uses the process name and
            ' code the caller passes in.
            Dim ejecutadas As Integer = SistemaBootstrap.EjecutarTextoSql(sqlTexto)
            Dim msg As String = "Aplicado: " & ejecutadas & " sentencia(s)."
            Bitacora.RegistrarBitacora(procesoLog, codigo, empresaId, msg)
            Return New ResultadoImportacionDTO With {.Exitoso = True, .Mensaje = msg}
        Catch ex As Exception
            Return New ResultadoImportacionDTO With {
                .Exitoso = False,
                .Mensaje = "Error: " & ex.Message}
        End Try
    End Function

    ''' <summary>
    ''' Rutinas de Access ya registradas en la bitacora para esta empresa.
    ''' </summary>
    Public Function ObtenerRutinasAccessAplicadas(empresaId As Integer) As HashSet(Of String)
        Dim aplicadas As New HashSet(Of String)
        Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
            conn.Open()
            ' DISTINCT combined with a HashSet gives one entry per logged routine across all three
            ' Access action names, ready for Contains lookups.
            Using cmd As New NpgsqlCommand("SELECT DISTINCT entidad FROM sis_bitacora_sistema" &
                " WHERE accion IN ('IMPORTAR_ACCESS','IMPORTAR_ACCESS_WIZARD','IMPORTAR_ACCESS_PANEL') AND entidad_id=@e", conn)
                ' entidad_id is compared as text, so the company id is passed as a string.
                cmd.Parameters.AddWithValue("@e", empresaId.ToString)
                Using dr = cmd.ExecuteReader()
                    While dr.Read
                        aplicadas.Add(dr.GetString(0))
                    End While
                End Using
            End Using
        End Using
        Return aplicadas
    End Function

    ''' <summary>
    ''' Aplica los saldos iniciales de CxC y CxP; requiere que las rutinas de las que depende la
    ''' rutina 18 de Access ya esten aplicadas.
    ''' </summary>
    Public Function ProcesarSaldosInicialesAbaAccess(empresaId As Integer) As ResultadoImportacionDTO
        Try
            Dim aplicadas As HashSet(Of String) = ObtenerRutinasAccessAplicadas(empresaId)
            ' Missing dependencies keep the order of DependenciaRutina18Access. If there are two
            ' dependencies and only the first is logged, the message names only the second, and
            ' nothing is processed.
            Dim faltantes As List(Of String) = DependenciaRutina18Access.Where(Function(d) Not aplicadas.Contains(d)).ToList
            If faltantes.Count > 0 Then
                Return New ResultadoImportacionDTO With {
                    .Exitoso = False,
                    .Mensaje = "Bloqueado: corre primero la(s) rutina(s) " & String.Join(", ", faltantes) & "."}
            End If
            ' The balances are processed by SistemaBootstrap.ProcesarSaldosInicialesAba, and this
            ' function only formats its counters. Success is logged as IMPORTAR_ACCESS with code
            ' 18, which ObtenerRutinasAccessAplicadas will then report as applied.
            Dim r As SistemaBootstrap.ResultadoSaldosInicialesAbaDTO = SistemaBootstrap.ProcesarSaldosInicialesAba(empresaId)
            Dim msg As New StringBuilder
            ' The replacement notice appears only when earlier loads were cancelled. Example: 40
            ' CxC balances with 2 unmatched codes and 15 CxP balances give "CxC: 40 saldo(s)
            ' procesado(s) (2 sin cliente coincidente: ...). CxP: 15 saldo(s) procesado(s)." and
            ' FilasProcesadas=55.
            If r.CanceladosCxC + r.CanceladosCxP > 0 Then
                msg.Append("Reemplazo: " & r.CanceladosCxC & " carga(s) inicial(es) de CxC y " & r.CanceladosCxP & " de CxP anteriores canceladas. ")
            End If
            msg.Append("CxC: " & r.ProcesadosCxC & " saldo(s) procesado(s)")
            If r.SinClienteCxC.Count > 0 Then
                msg.Append(" (" & r.SinClienteCxC.Count & " sin cliente coincidente: " & String.Join(", ", r.SinClienteCxC) & ")")
            End If
            msg.Append(". CxP: " & r.ProcesadosCxP & " saldo(s) procesado(s)")
            If r.SinProveedorCxP.Count > 0 Then
                msg.Append(" (" & r.SinProveedorCxP.Count & " sin proveedor coincidente: " & String.Join(", ", r.SinProveedorCxP) & ")")
            End If
            msg.Append(".")
            Bitacora.RegistrarBitacora("IMPORTAR_ACCESS", "18", empresaId, msg.ToString)
            Return New ResultadoImportacionDTO With {
                .Exitoso = True,
                .Mensaje = msg.ToString,
                .FilasProcesadas = r.ProcesadosCxC + r.ProcesadosCxP}
        Catch ex As Exception
            Return New ResultadoImportacionDTO With {
                .Exitoso = False,
                .Mensaje = "Error: " & ex.Message}
        End Try
    End Function

    ''' <summary>
    ''' Cuenta las filas de la tabla destino de una rutina; si el origen o el codigo no tienen tabla
    ''' destino, o la consulta falla, devuelve Nothing.
    ''' </summary>
    Public Function ContarFilasDestino(origen As String, codigo As String, empresaId As Integer?) As Integer?
        Dim tabla As String = Nothing
        Dim esPgAdmin As Boolean = False
        ' An unknown origin, or a code with no entry in the matching map, returns Nothing before
        ' any connection is opened.
        Select Case origen
            Case "ACCESS"
                If Not TablaDestinoPorCodigoAccess.ContainsKey(codigo) Then Return Nothing
                tabla = TablaDestinoPorCodigoAccess(codigo)
            Case "RP_PGADMIN"
                If Not TablaDestinoPorRutinaPgAdmin.ContainsKey(codigo) Then Return Nothing
                tabla = TablaDestinoPorRutinaPgAdmin(codigo)
                esPgAdmin = True
            Case Else
                Return Nothing
        End Select
        Try
            Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
                conn.Open()
                Dim filtraEmpresa As Boolean = False
                ' Only RP_PGADMIN tables can be filtered by company, and only when a company is
                ' given and information_schema shows an empresa_id column in the current schema.
                ' Access tables are always counted across all companies.
                If esPgAdmin AndAlso empresaId.HasValue Then
                    Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM information_schema.columns WHERE table_schema=current_schema() AND table_name=@t AND column_name='empresa_id'", conn)
                        cmd.Parameters.AddWithValue("@t", tabla)
                        filtraEmpresa = Convert.ToInt32(cmd.ExecuteScalar()) > 0
                    End Using
                End If
                ' The table name comes from the lookup maps and is concatenated because
                ' identifiers cannot be parameters.
                Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM " & tabla & If(filtraEmpresa, " WHERE empresa_id=@e", ""), conn)
                    If filtraEmpresa Then
                        cmd.Parameters.AddWithValue("@e", empresaId.Value)
                    End If
                    Return CInt(cmd.ExecuteScalar())
                End Using
            End Using
        Catch ex As Exception
            ' A failed query also returns Nothing, so callers cannot tell a failure apart from a
            ' routine that has no destination table.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Module-private holder for an input name paired with a Decimal proportion.
    ''' </summary>
    Private Class RenglonRecetaKepler
        Public Property Insumo As String
        Public Property Proporcion As Decimal
    End Class

    ''' <summary>
    ''' Module-private holder for a record with a folio, product, produced Decimal quantity, date
    ''' and warehouse code kept as text.
    ''' </summary>
    Private Class CorridaKepler
        Public Property Folio As String
        Public Property Producto As String
        Public Property Producido As Decimal
        Public Property Fecha As DateTime
        Public Property AlmacenKepler As String
    End Class

End Module
