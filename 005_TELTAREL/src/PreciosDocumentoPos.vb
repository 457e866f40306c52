Imports System
Imports System.Collections.Generic
Imports Npgsql
Imports System.Data

''' <summary>Partidas de un documento cuya tarifa cambio desde que se hizo hasta hoy.</summary>
Public Module PreciosDocumentoPos

    ''' <summary>Las partidas de un documento cuya tarifa cambio despues de la fecha del
    ''' documento (sis_precios_cambios, globales o del cliente del documento) y cuyo
    ''' precio de hoy, para la sucursal del documento y la lista de precios del cliente,
    ''' es distinto al precio del documento. Si el precio de hoy no se puede resolver,
    ''' la partida se incluye marcada SinPrecioHoy para pedir decision.</summary>
    Public Function ObtenerCambiosDesdeDocumento(documentoId As Long) As List(Of PartidaPrecioCambiadoDTO)
        Dim resultado As New List(Of PartidaPrecioCambiadoDTO)
        'filas detalle: articulo_id, codigo_articulo, descripcion_articulo, cantidad,
        '               unidad_id, precio
        Dim fechaDoc As DateTime
        Dim clienteDoc As Integer? = Nothing
        Dim sucursalDoc As Integer
        ' List 1 is the fallback. The COALESCE also covers documents with no client, thanks to the
        ' LEFT JOIN.
        Dim listaDoc As Integer = 1
        Dim detalle As New List(Of (articuloId As Integer, codigo As String, descripcion As String, cantidad As Decimal, unidadId As Integer?, precio As Decimal))
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            'La fecha del documento, su cliente, su sucursal y la lista de precios del
            'cliente (1 si no tiene)
            Using cmdDoc As New NpgsqlCommand(
                "SELECT d.fecha, d.cliente_id, d.sucursal_id, COALESCE(c.lista_precio_id, 1) " &
                "FROM ven_documentos d LEFT JOIN cat_clientes c ON c.id = d.cliente_id " &
                "WHERE d.id=@id", cn)
                cmdDoc.Parameters.AddWithValue("@id", documentoId)
                Using dr As NpgsqlDataReader = cmdDoc.ExecuteReader
                    If Not dr.Read Then
                        ' An unknown document gives an empty list, not an error.
                        Return resultado
                    End If
                    fechaDoc = dr.GetDateTime(0)
                    clienteDoc = If(dr.IsDBNull(1), New Integer?, dr.GetInt32(1))
                    sucursalDoc = dr.GetInt32(2)
                    listaDoc = dr.GetInt32(3)
                End Using
            End Using
            ' Promotion lines and kit component lines are skipped, so only regular lines get
            ' compared with today's price.
            Using cmdDet As New NpgsqlCommand(
                "SELECT articulo_id, codigo_articulo, descripcion_articulo, cantidad, unidad_id, precio_unitario " &
                "FROM ven_documentos_detalle WHERE documento_id=@id " &
                "AND promocion_id IS NULL AND kit_articulo_id IS NULL ORDER BY renglon", cn)
                cmdDet.Parameters.AddWithValue("@id", documentoId)
                Using dr As NpgsqlDataReader = cmdDet.ExecuteReader
                    While dr.Read
                        detalle.Add((dr.GetInt32(0), dr.GetString(1), dr.GetString(2), dr.GetDecimal(3),
                                     If(dr.IsDBNull(4), New Integer?, dr.GetInt32(4)), dr.GetDecimal(5)))
                    End While
                End Using
            End Using
            If detalle.Count = 0 Then Return resultado
            'Un articulo cambio si su tarifa se movio despues de la fecha del documento
            Dim ids = ArticulosCambiadosDesdeFecha(cn, Nothing, fechaDoc, detalle.Select(Function(p) p.articuloId), clienteDoc)
            If ids.Count = 0 Then Return resultado
            For Each d In detalle
                ' An article that appears on several lines is checked, and may be reported, once
                ' per line.
                If ids.Contains(d.articuloId) Then
                    Dim precioHoy As Decimal = 0
                    Dim sinPrecioHoy As Boolean = False
                    ' Any failure while pricing is caught, so one bad article marks that line
                    ' instead of aborting the whole check.
                    Try
                        'Cantidad y unidad del documento (el articulo se cobra en esa unidad)
                        precioHoy = DocumentosPos.ObtenerPrecioParaCantidadEnUnidad(
                            d.articuloId, sucursalDoc, listaDoc, d.cantidad, d.unidadId, Nothing)
                    Catch
                        'Precios no resolvio: se pide decision igual
                        sinPrecioHoy = True
                    End Try
                    ' Rounding to 4 decimals hides tiny differences. For example, 10.00004 and
                    ' 10.00001 both become 10.0000, so that line is not reported.
                    If sinPrecioHoy OrElse Math.Round(precioHoy, 4) <> Math.Round(d.precio, 4) Then
                        resultado.Add(New PartidaPrecioCambiadoDTO With {
                            .ArticuloId = d.articuloId, .Codigo = d.codigo, .Descripcion = d.descripcion,
                            .PrecioDocumento = d.precio, .PrecioHoy = precioHoy, .SinPrecioHoy = sinPrecioHoy})
                    End If
                End If
            Next
        End Using
        Return resultado
    End Function

End Module
