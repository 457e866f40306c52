Imports Npgsql

''' <summary>Existencia del articulo en un almacen (para la correccion de costo).</summary>
Public Class ExistenciaAlmacenCostoDTO
    Public Property AlmacenId As Integer
    Public Property Almacen As String = ""
    Public Property Existencia As Decimal
End Class

''' <summary>Vista de pantalla para corregir el costo de un articulo en POS.</summary>
Public Class CorreccionCostoVistaDTO
    Public Property ArticuloId As Integer
    Public Property Codigo As String = ""
    Public Property Descripcion As String = ""

    ''' <summary>Costos tal cual estan en cat_articulos (sin impuesto incluido).</summary>
    Public Property CostoPromedio As Decimal
    Public Property CostoUltimo As Decimal

    ''' <summary>El mismo costo con el impuesto que lleva el articulo incluido.</summary>
    Public Property CostoPromedioConImpuesto As Decimal
    Public Property CostoUltimoConImpuesto As Decimal

    ''' <summary>Como el precio varia por sucursal, el operador captura el costo correcto NETO SIN
    ''' IMPUESTO. Neto1 / ConImpuesto1 permiten mostrarle la conversion.</summary>
    Public Property Neto1 As Decimal = 1
    Public Property ConImpuesto1 As Decimal = 1

    ''' <summary>Costo neto sugerido: el costo ultimo entre el neto1 del articulo.
    ''' El operador puede teclear otro.</summary>
    Public Property CapturaSugerida As Decimal

    ''' <summary>Los servicios/kits no llevan costo de inventario que corregir.</summary>
    Public Property Inventariable As Boolean = True

    ''' <summary>Existencias distintas de cero por almacen.</summary>
    Public Property Almacenes As New List(Of ExistenciaAlmacenCostoDTO)
End Class

''' <summary>Solicitud para corregir el costo de un articulo (autorizada por supervisor).</summary>
Public Class CorregirCostoRequestDTO
    Public Property ArticuloId As Integer
    ''' <summary>Costo neto sin impuesto capturado por el operador (costo correcto).</summary>
    Public Property CostoCapturado As Decimal
    ''' <summary>de donde sale el costo correcto (compra, poliza, negociacion).</summary>
    Public Property Motivo As String = ""
    Public Property UsuarioId As Integer
    ''' <summary>ficha supervisora de ajuste_costo.</summary>
    Public Property Ficha As String
End Class

''' <summary>
''' Outcome of a correction. Costs are net without tax, and Documentos ends up twice Almacenes.
''' </summary>
Public Class CorreccionCostoResultadoDTO
    Public Property CostoAnterior As Decimal
    Public Property CostoNuevo As Decimal
    Public Property CostoNuevoConImpuesto As Decimal
    ''' <summary>Almacenes que se ajustaron.</summary>
    Public Property Almacenes As Integer
    ''' <summary>Unidades traspasadas del costo anterior al corregido (suma de los almacenes).</summary>
    Public Property Cantidad As Decimal
    Public Property ValorAntes As Decimal
    Public Property ValorDespues As Decimal
    ''' <summary>Documentos generados (2 por almacen: salida y entrada).</summary>
    Public Property Documentos As Integer
End Class

''' <summary>
''' Correccion de costo POS: corrige el costo PROMEDIO de un articulo.
''' El costo promedio afecta a todos los almacenes que tienen el articulo. Asi que la correccion
''' contabiliza cada almacen con existencia (un documento de ajuste de valor: salida al costo
''' anterior + entrada al corregido) y al final el articulo queda con un solo costo promedio.
''' Con autorizacion de supervisor por ajuste_costo.
''' </summary>
Public Module CorreccionCostoPos

    Public Const OperacionAjusteCosto As String = "AJUSTE_COSTO"

    ''' <summary>Los servicios/kits no llevan costo de inventario que corregir.</summary>
    Private ReadOnly TiposSinInventario As String() = {"SERVICIO", "NO_INVENTARIABLE", "KIT"}

    ''' <summary>Costos + existencias por almacen para que el operador capture el costo correcto.</summary>
    Public Function ObtenerVista(articuloId As Integer) As CorreccionCostoVistaDTO
        Dim vista As New CorreccionCostoVistaDTO With {.ArticuloId = articuloId}
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT codigo, descripcion, COALESCE(costo_promedio,0), COALESCE(costo_ultimo,0), " &
                "COALESCE(tipo_producto,'') FROM cat_articulos WHERE id=@a", cn)
                cmd.Parameters.AddWithValue("@a", articuloId)
                Using dr = cmd.ExecuteReader()
                    If Not dr.Read() Then
                        Throw New InvalidOperationException("Articulo no encontrado: " & articuloId)
                    End If
                    vista.Codigo = dr.GetString(0)
                    vista.Descripcion = dr.GetString(1)
                    vista.CostoPromedio = dr.GetDecimal(2)
                    vista.CostoUltimo = dr.GetDecimal(3)
                    ' The type match ignores case, and an article with no type counts as
                    ' inventory-bearing.
                    vista.Inventariable = Not TiposSinInventario.Contains(dr.GetString(4).ToUpperInvariant())
                End Using
            End Using
            ' conversion neto-impuesto del articulo + captura sugerida
            Dim factores = VentaBajoCostoPos.FactoresDeImpuesto(cn, Nothing, articuloId)
            vista.Neto1 = factores.Item1
            vista.ConImpuesto1 = factores.Item2
            ' The tax factor is ConImpuesto1 over Neto1, e.g. 1.16 over 1 turns a cost of 100 into
            ' 116. A Neto1 of zero or less falls back to 1 to avoid dividing by zero.
            Dim factor = If(factores.Item1 > 0, factores.Item2 / factores.Item1, 1D)
            vista.CostoPromedioConImpuesto = Math.Round(vista.CostoPromedio * factor, 4)
            vista.CostoUltimoConImpuesto = Math.Round(vista.CostoUltimo * factor, 4)
            ' The suggested capture is the last cost turned back to net: a last cost of 120 with
            ' Neto1 1.2 suggests 100. Without a positive Neto1 the last cost is offered as is.
            vista.CapturaSugerida = If(factores.Item1 > 0, Math.Round(vista.CostoUltimo / factores.Item1, 4), vista.CostoUltimo)
            ' The view lists negative stock too, while the correction only adjusts positive stock.
            vista.Almacenes = LeerAlmacenes(cn, Nothing, articuloId, False, False)
        End Using
        Return vista
    End Function

    ''' <summary>
    ''' Returns stock per warehouse, ordered by warehouse id. soloPositivos keeps only stock above
    ''' zero; otherwise any non-zero stock is returned. bloquear locks only the stock rows, and the
    ''' lock outlives the query only inside a transaction.
    ''' </summary>
    Private Function LeerAlmacenes(cn As NpgsqlConnection, tx As NpgsqlTransaction, articuloId As Integer,
                                   soloPositivos As Boolean, bloquear As Boolean) As List(Of ExistenciaAlmacenCostoDTO)
        Dim res As New List(Of ExistenciaAlmacenCostoDTO)
        Using cmd As New NpgsqlCommand(
            "SELECT e.almacen_id, COALESCE(al.nombre, 'Almacen ' || e.almacen_id::text), e.existencia " &
            "FROM cat_existencias_articulo e " &
            "LEFT JOIN cat_almacenes al ON al.id = e.almacen_id " &
            "WHERE e.articulo_id=@a AND " & If(soloPositivos, "e.existencia > 0", "e.existencia <> 0") &
            " ORDER BY e.almacen_id" & If(bloquear, " FOR UPDATE OF e", ""), cn)
            If tx IsNot Nothing Then cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@a", articuloId)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    res.Add(New ExistenciaAlmacenCostoDTO With {
                        .AlmacenId = dr.GetInt32(0),
                        .Almacen = dr.GetString(1),
                        .Existencia = dr.GetDecimal(2)})
                End While
            End Using
        End Using
        Return res
    End Function

    ''' <summary>
    ''' Corrige el costo promedio del articulo a <paramref name="req"/>.CostoCapturado (neto sin
    ''' impuesto). Por cada almacen con existencia: documento de ajuste de valor (salida al costo
    ''' anterior + entrada al corregido) y kardex S y E del remanente. Al final el costo promedio y
    ''' el ultimo del articulo quedan ambos en el corregido.
    ''' </summary>
    Public Function Corregir(req As CorregirCostoRequestDTO) As CorreccionCostoResultadoDTO
        If req Is Nothing OrElse req.ArticuloId <= 0 Then Throw New InvalidOperationException("Falta el articulo.")
        If req.CostoCapturado <= 0 Then Throw New InvalidOperationException("El costo correcto tiene que ser mayor a cero.")
        ' A missing reason counts as empty. After trimming it needs at least five characters.
        Dim motivo = (If(req.Motivo, "")).Trim()
        If motivo.Length < 5 Then Throw New InvalidOperationException("Escribe el motivo de la correccion (de donde sale el costo correcto).")

        Dim resultado As New CorreccionCostoResultadoDTO
        Dim codigo As String
        Dim descripcion As String
        Dim fichaId As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    ' articulo bloqueado
                    Dim tipo As String
                    ' Locking the article row makes concurrent corrections of the same article
                    ' wait, so the old cost read here is the one that gets replaced.
                    Using cmd As New NpgsqlCommand(
                        "SELECT codigo, descripcion, COALESCE(costo_promedio,0), COALESCE(tipo_producto,'') " &
                        "FROM cat_articulos WHERE id=@a FOR UPDATE", cn, tx)
                        cmd.Parameters.AddWithValue("@a", req.ArticuloId)
                        Using dr = cmd.ExecuteReader()
                            If Not dr.Read() Then Throw New InvalidOperationException("Articulo no encontrado: " & req.ArticuloId)
                            codigo = dr.GetString(0)
                            descripcion = dr.GetString(1)
                            resultado.CostoAnterior = dr.GetDecimal(2)
                            tipo = dr.GetString(3).ToUpperInvariant()
                        End Using
                    End Using
                    If TiposSinInventario.Contains(tipo) Then
                        Throw New InvalidOperationException(codigo & " es " & tipo & ": no lleva costo de inventario que corregir.")
                    End If

                    ' costo correcto: capturado NETO -> NETO1 (con impuesto queda informativo)
                    Dim factores = VentaBajoCostoPos.FactoresDeImpuesto(cn, tx, req.ArticuloId)
                    ' The capture is net without tax and is scaled by Neto1 to the stored cost.
                    ' For example, a capture of 100 with Neto1 1.2 stores 120. Rounding to four
                    ' places can turn a tiny capture into 0, which the next check rejects.
                    Dim costoNeto1 = Math.Round(req.CostoCapturado * factores.Item1, 4)
                    If costoNeto1 <= 0 Then Throw New InvalidOperationException("El costo correcto tiene que ser mayor a cero.")
                    resultado.CostoNuevo = costoNeto1
                    resultado.CostoNuevoConImpuesto = Math.Round(req.CostoCapturado * factores.Item2, 4)

                    ' supervisor por ajuste_costo
                    fichaId = FichasAutorizacionPos.ConsumirOPermiso(cn, tx, req.Ficha, req.UsuarioId, OperacionAjusteCosto,
                        "invCostoSinClave", "cat_articulos", req.ArticuloId.ToString())

                    ' almacenes con existencia: cada uno se contabiliza al costo corregido
                    Dim almacenes = LeerAlmacenes(cn, tx, req.ArticuloId, True, True)
                    ' "0.####" with invariant culture drops trailing zeros, so 12.50 prints as
                    ' 12.5.
                    Dim concepto = ("Correccion de costo " & resultado.CostoAnterior.ToString("0.####", Globalization.CultureInfo.InvariantCulture) &
                        " -> " & costoNeto1.ToString("0.####", Globalization.CultureInfo.InvariantCulture) & ": " & motivo)
                    ' The concept goes into document observations and stock moves, so it is cut to
                    ' 250 characters. The log below keeps the full reason.
                    If concepto.Length > 250 Then concepto = concepto.Substring(0, 250)

                    ' With no positive stock no documents are made, but the article cost below is
                    ' still changed. Cantidad, ValorAntes and ValorDespues then stay 0.
                    If almacenes.Count > 0 Then
                        Dim tipoSalida = DocumentosPos.ObtenerTipoDocumentoId(cn, "IS1001", tx)
                        Dim tipoEntrada = DocumentosPos.ObtenerTipoDocumentoId(cn, "IE1001", tx)
                        Dim monedaId = CajaPos.ObtenerMonedaPredeterminadaId(cn, tx)
                        ' Keeps each warehouse's outflow id so its entry, built in the second
                        ' loop, can reference it.
                        Dim docSalidaPorAlmacen As New Dictionary(Of Integer, Long)
                        ' salida del ajuste al costo ANTERIOR (ya bloqueados los almacenes FOR UPDATE)
                        For Each alm In almacenes
                            ' An old cost stored as NULL was read as 0, so these outflows then
                            ' carry zero value.
                            Dim docS = InsertarDocumento(cn, tx, tipoSalida, alm.AlmacenId, monedaId, req.UsuarioId,
                                                          alm.Existencia * resultado.CostoAnterior, concepto, Nothing)
                            InsertarDetalle(cn, tx, docS, req.ArticuloId, codigo, descripcion, alm.AlmacenId, alm.Existencia, resultado.CostoAnterior)
                            InventarioPos.RegistrarSalida(cn, tx, req.ArticuloId, alm.AlmacenId, alm.Existencia,
                                                           "IS1001", docS, Nothing, concepto, req.UsuarioId, Nothing, Nothing, False, Nothing, True)
                            docSalidaPorAlmacen(alm.AlmacenId) = docS
                        Next
                        ' entrada del ajuste al costo CORREGIDO
                        For Each alm In almacenes
                            Dim docE = InsertarDocumento(cn, tx, tipoEntrada, alm.AlmacenId, monedaId, req.UsuarioId,
                                                          alm.Existencia * costoNeto1, concepto, docSalidaPorAlmacen(alm.AlmacenId))
                            InsertarDetalle(cn, tx, docE, req.ArticuloId, codigo, descripcion, alm.AlmacenId, alm.Existencia, costoNeto1)
                            InventarioPos.RegistrarEntrada(cn, tx, req.ArticuloId, alm.AlmacenId, alm.Existencia, costoNeto1,
                                                            "IE1001", docE, Nothing, concepto, req.UsuarioId, Nothing, Nothing, False, Nothing)
                            ' enlaza la salida de ajuste con su entrada
                            Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET documento_referencia_id=@ent WHERE id=@sal", cn, tx)
                                ' The entry was inserted pointing at its outflow; this makes the
                                ' outflow point back, so each pair references the other.
                                cmd.Parameters.AddWithValue("@ent", docE) : cmd.Parameters.AddWithValue("@sal", docSalidaPorAlmacen(alm.AlmacenId))
                                cmd.ExecuteNonQuery()
                            End Using
                            resultado.Documentos += 2
                            resultado.Cantidad += alm.Existencia
                        Next
                        resultado.Almacenes = almacenes.Count
                    End If

                    ' costo promedio y ultimo en el costo corregido (deja ambos campos del articulo iguales)
                    Using cmd As New NpgsqlCommand(
                        "UPDATE cat_articulos SET costo_promedio=@c, costo_ultimo=@c WHERE id=@a AND (costo_promedio IS DISTINCT FROM @c OR costo_ultimo IS DISTINCT FROM @c)", cn, tx)
                        ' The IS DISTINCT FROM filter skips the write when both costs already
                        ' equal the new one. A NULL cost counts as different and is set. Zero rows
                        ' updated is not treated as an error.
                        cmd.Parameters.AddWithValue("@c", costoNeto1) : cmd.Parameters.AddWithValue("@a", req.ArticuloId)
                        cmd.ExecuteNonQuery()
                    End Using

                    ' Values use the units summed over all warehouses, rounded to cents. For
                    ' example, 10 units going from 12.5 to 13 give 125.00 and 130.00.
                    resultado.ValorAntes = Math.Round(resultado.Cantidad * resultado.CostoAnterior, 2)
                    resultado.ValorDespues = Math.Round(resultado.Cantidad * costoNeto1, 2)
                    tx.Commit()
                Catch ex As Exception
                    ' This undoes documents, stock moves, the cost update and whatever the
                    ' authorization call wrote, since all of them ran on this transaction.
                    tx.Rollback() : Throw
                End Try
            End Using
        End Using

        ' This runs after commit and outside the transaction, so a failure here leaves the
        ' correction in place. These numbers use the current culture, unlike the invariant ones in
        ' the concept.
        Bitacora.RegistrarBitacora("CORRECCION_COSTO", "cat_articulos", req.ArticuloId,
            codigo & " " & descripcion & ": costo " & resultado.CostoAnterior.ToString("0.####") &
            " -> " & resultado.CostoNuevo.ToString("0.####") & " (" & resultado.Almacenes &
            " almacen(es), " & resultado.Cantidad.ToString("0.####") & " unidades, inventario " &
            resultado.ValorAntes.ToString("N2") & " -> " & resultado.ValorDespues.ToString("N2") &
            "). Autorizo usuario " & fichaId & ". Motivo: " & motivo)
        Return resultado
    End Function

    Private Function InsertarDocumento(cn As NpgsqlConnection, tx As NpgsqlTransaction, tipoId As Integer,
                                       almacenId As Integer, monedaId As Integer, usuarioId As Integer,
                                       total As Decimal, concepto As String, referenciaId As Long?) As Long
        Dim sucursalId As Integer
        ' The branch comes from the warehouse, falling back to the lowest branch id. If neither
        ' exists, the NULL result makes the conversion throw.
        Using cmd As New NpgsqlCommand(
            "SELECT COALESCE((SELECT sucursal_id FROM cat_almacenes WHERE id=@alm), (SELECT MIN(id) FROM sis_sucursales))", cn, tx)
            cmd.Parameters.AddWithValue("@alm", almacenId)
            sucursalId = Convert.ToInt32(cmd.ExecuteScalar())
        End Using
        ' uno por almacen, folio de la secuencia de la sucursal
        Dim folio = DocumentosPos.ObtenerSiguienteFolioPorAlmacen(cn, tx, sucursalId, tipoId, almacenId)
        ' Adjustment documents are created already settled, with zero balance and subtotal equal
        ' to total.
        Using cmd As New NpgsqlCommand(
            "INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, almacen_id, folio, serie, usuario_id, moneda_id," &
            " subtotal, total, saldo, estatus, observaciones, documento_referencia_id)" &
            " VALUES (@tipo, @suc, @alm, @folio, @serie, @usr, @mon, @tot, @tot, 0, 'LIQUIDADO', @obs, @ref) RETURNING id", cn, tx)
            cmd.Parameters.AddWithValue("@tipo", tipoId) : cmd.Parameters.AddWithValue("@suc", sucursalId)
            cmd.Parameters.AddWithValue("@alm", almacenId) : cmd.Parameters.AddWithValue("@folio", folio.Item2)
            cmd.Parameters.AddWithValue("@serie", folio.Item1) : cmd.Parameters.AddWithValue("@usr", usuarioId)
            cmd.Parameters.AddWithValue("@mon", monedaId) : cmd.Parameters.AddWithValue("@tot", Math.Round(total, 4))
            cmd.Parameters.AddWithValue("@obs", concepto)
            ' Typed as Bigint so a missing reference is sent as a typed NULL.
            cmd.Parameters.Add(New NpgsqlParameter("@ref", NpgsqlTypes.NpgsqlDbType.Bigint) With {.Value = If(referenciaId.HasValue, CObj(referenciaId.Value), DBNull.Value)})
            Return Convert.ToInt64(cmd.ExecuteScalar())
        End Using
    End Function

    Private Sub InsertarDetalle(cn As NpgsqlConnection, tx As NpgsqlTransaction, documentoId As Long,
                                articuloId As Integer, codigo As String, descripcion As String,
                                almacenId As Integer, cantidad As Decimal, costo As Decimal)
        ' One line per document. The cost fills both unit price and unit cost, and quantity times
        ' cost, rounded to four places, fills both net amount and line total.
        Using cmd As New NpgsqlCommand(
            "INSERT INTO ven_documentos_detalle (documento_id, renglon, articulo_id, codigo_articulo," &
            " descripcion_articulo, almacen_id, cantidad, precio_unitario, importe_neto, total_linea, costo_unitario)" &
            " VALUES (@doc, 1, @art, @cod, @desc, @alm, @cant, @costo, @imp, @imp, @costo)", cn, tx)
            cmd.Parameters.AddWithValue("@doc", documentoId) : cmd.Parameters.AddWithValue("@art", articuloId)
            cmd.Parameters.AddWithValue("@cod", codigo) : cmd.Parameters.AddWithValue("@desc", descripcion)
            cmd.Parameters.AddWithValue("@alm", almacenId) : cmd.Parameters.AddWithValue("@cant", cantidad)
            cmd.Parameters.AddWithValue("@costo", costo) : cmd.Parameters.AddWithValue("@imp", Math.Round(cantidad * costo, 4))
            cmd.ExecuteNonQuery()
        End Using
    End Sub

End Module
