Imports Npgsql

Public Module CambioPrecioPos

    '''<summary>Operacion con la que se autoriza el cambio de precio de venta a mano (por clave
    '''o por ficha). Es su propia operacion para que una ficha de autorizacion sirva solo para
    '''esto y no se pueda "pegar" en otra cosa.</summary>
    Public Const OperacionCambioPrecioVenta As String = "CAMBIO_PRECIO_VENTA"

    '''<summary>Motivo con el que queda la autorizacion en la bitacora y en las auditorias, para
    '''responder despues "quien autorizo este cambio de precio".</summary>
    Public Const MotivoAuditoria As String = "CAMBIO_PRECIO"

    '''<summary>Un renglon de la venta lleva el precio de lista con que cuadra; si el precio que
    '''se cobra es distinto, el precio se cambio a mano. Regalos, promos, combos, kits y
    '''devoluciones no llevan precio cotizado y quedan fuera: alli el precio no se "mueve" a mano.</summary>
    Public Function EsCambioAMano(l As LineaVentaDTO) As Boolean
        If l Is Nothing OrElse Not l.PrecioListaCotizado.HasValue Then Return False
        If l.PromocionId.HasValue AndAlso l.PromocionId.Value > 0 Then Return False
        If l.KitArticuloId.HasValue AndAlso l.KitArticuloId.Value > 0 Then Return False
        If l.DetalleReferenciaId.HasValue Then Return False
        Return Math.Round(l.PrecioUnitario, 4) <> Math.Round(l.PrecioListaCotizado.Value, 4)
    End Function

    '''<summary>El resultado de pedir la autorizacion: el supervisor (o la caja sin clave) y los
    '''renglones cuyo precio se cambio a mano, que se dejan en auditoria.</summary>
    Public Class AutorizacionCambioPrecioDTO
        Public Property UsuarioAutorizoId As Integer
        Public Property SinClave As Boolean
        Public Property CajaId As Integer?
        Public ReadOnly Property Renglones As New List(Of (ArticuloId As Integer, Articulo As String, PrecioLista As Decimal, PrecioVenta As Decimal))
    End Class

    '''<summary>Antes de guardar nada, si algun renglon trae el precio cambiado a mano se exige
    '''autorizacion: o la caja de esta sesion no pide clave a nadie o llega la ficha de un
    '''supervisor, que se consume dentro de la misma transaccion que cobra.</summary>
    Public Function ExigirAutorizacion(cn As NpgsqlConnection, tx As NpgsqlTransaction, usuarioId As Integer,
                                       cajaSesionId As Long?, detalles As List(Of DetalleVentaCalculado),
                                       ficha As String) As AutorizacionCambioPrecioDTO
        If detalles Is Nothing OrElse detalles.Count = 0 Then Return Nothing
        Dim res As New AutorizacionCambioPrecioDTO()
        For Each d In detalles
            If EsCambioAMano(d.Linea) Then
                res.Renglones.Add((d.Linea.ArticuloId, d.CodigoArticulo & " - " & d.DescripcionArticulo,
                                   d.Linea.PrecioListaCotizado.Value, d.Linea.PrecioUnitario))
            End If
        Next
        If res.Renglones.Count = 0 Then Return Nothing
        If cajaSesionId.HasValue Then res.CajaId = DocumentosPos.ObtenerCajaIdDeSesion(cn, tx, cajaSesionId.Value)
        ' Si la caja no pide autorizacion, el cambio no necesita que nadie suba a meter clave.
        ' Sin valor o sin caja, el comportamiento por defecto: si pide.
        Dim pide = True
        If res.CajaId.HasValue Then
            Using cmd As New NpgsqlCommand("SELECT COALESCE(exige_autorizacion_cambio_precio, false) FROM cat_cajas WHERE id=@c", cn, tx)
                cmd.Parameters.AddWithValue("@c", res.CajaId.Value)
                Dim v = cmd.ExecuteScalar()
                pide = (v Is Nothing OrElse IsDBNull(v) OrElse Convert.ToBoolean(v))
            End Using
        End If
        If Not pide Then
            res.SinClave = True
            res.UsuarioAutorizoId = usuarioId
            Return res
        End If
        Try
            res.UsuarioAutorizoId = FichasAutorizacionPos.ConsumirOAutoautorizar(cn, tx, ficha, usuarioId, OperacionCambioPrecioVenta, res.CajaId, Nothing, Nothing)
        Catch ex As InvalidOperationException
            Dim cuantos = res.Renglones.Count
            Throw New InvalidOperationException(cuantos & " renglon(es) con el precio cambiado a mano; esta caja pide autorizacion de un supervisor:" & vbCrLf &
                String.Join(vbCrLf, res.Renglones.Select(Function(r) "  " & r.Articulo & ": lista " & FormatoPos.Moneda(r.PrecioLista) & " -> venta " & FormatoPos.Moneda(r.PrecioVenta))) &
                vbCrLf & vbCrLf & "La autorizacion no llego, ya se uso o vencio: vuelve a pedirla.")
        End Try
        Return res
    End Function

    '''<summary>Deja cada cambio de precio a mano documentado en la auditoria de autorizaciones.</summary>
    Public Sub RegistrarAuditoria(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                  autorizacion As AutorizacionCambioPrecioDTO, usuarioId As Integer,
                                  documentoId As Long, tipoDocumentoId As Integer?, tipoDocumentoCodigo As String)
        If autorizacion Is Nothing Then Return
        For Each r In autorizacion.Renglones
            Using cmd As New NpgsqlCommand(
                "INSERT INTO sis_autorizaciones (tipo_documento_id, tipo_documento_codigo, motivo, usuario_solicito_id, usuario_autorizo_id, entidad, entidad_id, valor_original, valor_nuevo, detalle, documento_id, caja_id) VALUES (@td, @tc, @m, @us, @ua, 'cat_articulos', @art, @vo, @vn, @d, @doc, @caja)", cn, tx)
                cmd.Parameters.AddWithValue("@td", If(tipoDocumentoId.HasValue, CType(tipoDocumentoId.Value, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@tc", If(Not String.IsNullOrEmpty(tipoDocumentoCodigo), CType(tipoDocumentoCodigo, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@m", MotivoAuditoria)
                cmd.Parameters.AddWithValue("@us", usuarioId)
                cmd.Parameters.AddWithValue("@ua", autorizacion.UsuarioAutorizoId)
                cmd.Parameters.AddWithValue("@art", r.ArticuloId.ToString())
                cmd.Parameters.AddWithValue("@vo", Math.Round(r.PrecioLista, 2).ToString("N2", Globalization.CultureInfo.InvariantCulture))
                cmd.Parameters.AddWithValue("@vn", Math.Round(r.PrecioVenta, 2).ToString("N2", Globalization.CultureInfo.InvariantCulture))
                cmd.Parameters.AddWithValue("@d", Left(r.Articulo & If(autorizacion.SinClave, " (caja sin clave)", ""), 500))
                cmd.Parameters.AddWithValue("@doc", documentoId)
                cmd.Parameters.AddWithValue("@caja", If(autorizacion.CajaId.HasValue, CType(autorizacion.CajaId.Value, Object), DBNull.Value))
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

End Module
