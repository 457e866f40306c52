' Turns rows of sis_invitaciones_empresa, each a pair of period multipliers, into order documents
' handed to EmpresaPorVencerPos.AgregarPendiente. ObtenerInfoEmpresaPorPlazo supplies the expiry
' date, multiplier, price and discounts from the active category-1 plan with the highest average
' discount. AgregarLineas adds one line per matching article presentation. The first document is
' only queued when EmpresaPorVencerPos.SinSuscripcionActual is true, a second one follows when the
' plan has an insumo discount, and the invitation row is deleted after each. AgregarRegistro
' upserts one row per first offset.
Imports Npgsql

Public Module InvitacionesEmpresaPos
    Public Const IntentoId As String = "INVITACION_EMPRESA"

    Public Sub AplicarInvitaciones()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()

            ' The reader stays open while each invitation opens its own connections and may delete
            ' rows of this same table.
            Dim cmdPendientes As New NpgsqlCommand("SELECT months_offset,months_offset_2 FROM sis_invitaciones_empresa;", cn)
            Dim reader = cmdPendientes.ExecuteReader

            While reader.Read
                AplicarUnaInvitacion(reader.GetInt32(0), reader.GetInt32(1))
            End While

            reader.Close
        End Using
    End Sub

    Private Sub AplicarUnaInvitacion(offsetMeses As Integer, offsetMeses_2 As Integer)
        ' Plan data for the first offset. The same plan row is used for both offsets, so only the
        ' expiry date differs between them.
        Dim info = ObtenerInfoEmpresaPorPlazo(offsetMeses)
        Dim plazoValido As Date = info.plazoValido
        Dim multiplicadorInsumo As Integer = info.multiplicadorInsumo
        Dim precioSuscripcionDolares As Decimal = info.precioSuscripcionDolares
        Dim descuentoSuscripcionDolares As Decimal = info.descuentoPctSuscripcion
        Dim descuentoInsumoDolares As Decimal = info.descuentoPctInsumo


        Dim dto As New DocumentoDTO With {
                .TipoDocumentoId = 6, 'ORDEN POR SURTIR
                .sucursalId = 1,
                .almacenId = 1,
                .ContraparteId = 4 ' cliente principal de preventa
            }
        ' Adds one line per presentation whose description contains the multiplier.
        AgregarLineas("SUSCRIPCION DE PLACA",
                      dto,
                      5, ' PLACAS
                      1, 'UNIDADES
                      precioSuscripcionDolares,
                      multiplicadorInsumo,
                      plazoValido)

        ' The discounts are fractions, so they are multiplied by 100 to read as percentages.
        dto.Notas = "Su suscripcion a un precio de $" & precioSuscripcionDolares & " USD con el siguiente descuento del " & descuentoSuscripcionDolares * 100 & "%"

        ' Without a current subscription, the first order is queued and the invitation row
        ' removed; otherwise nothing is queued for the first offset and the row stays for now.
        If EmpresaPorVencerPos.SinSuscripcionActual Then

            EmpresaPorVencerPos.AgregarPendiente(dto)
            InvitacionesEmpresaPos.EliminarRegistro(offsetMeses)

        End If

        'SEGUNDO PLAZO Y DESCUENTO GENERA DOCUMENTO
        If descuentoInsumoDolares = 0 Then Exit Sub

        ' Same plan as above, with the expiry date recomputed from offsetMeses_2.
        Dim infoBeta = ObtenerInfoEmpresaPorPlazo(offsetMeses_2)
        ' Days until the second expiry are divided by 30 and converted to Integer, so 90 days
        ' gives 3 months.
        Dim mesesSubAcceso2 As Integer = infoBeta.plazoValido.Subtract(DateTime.Now()).Days / 30
        Dim multiplicadorArticulo2 As Integer = infoBeta.multiplicadorInsumo
        Dim precioSuscripcionPromoEnDolares2 As Decimal = infoBeta.precioSuscripcionDolares
        Dim promoDescEnDolares2 As Decimal = infoBeta.descuentoPctInsumo

        Dim dto2 As New DocumentoDTO With {
                .TipoDocumentoId = 6, 'ORDEN POR SURTIR
                .sucursalId = 1,
                .almacenId = 1,
                .ContraparteId = 4 ' cliente principal de preventa
            }

        AgregarLineas("SUSCRIPCION DE PLACA",
                      dto2,
                      5,
                      1,
                      precioSuscripcionPromoEnDolares2,
                      multiplicadorArticulo2,
                      infoBeta.plazoValido)

        dto2.Notas = "Su suscripcion tiene una promocion de DEMO por " & mesesSubAcceso2 & " meses a un precio simbolico por tu acceso de $" & precioSuscripcionPromoEnDolares2 & " USD con el " & promoDescEnDolares2 * 100 & "% de descuento"

        ' Queued without the subscription check applied to the first document, and the row is then
        ' removed by its first offset.
        EmpresaPorVencerPos.AgregarPendiente(dto2)
        InvitacionesEmpresaPos.EliminarRegistro(offsetMeses)
    End Sub

    ''' <summary>
    ''' Deletes every row with that first offset; months_offset_2 plays no part.
    ''' </summary>
    Public Sub EliminarRegistro(offsetMeses As Integer)
        Dim cn = Conexion.ObtenerConexion()
        Dim cmdEliminarInvitacion As New NpgsqlCommand("DELETE FROM sis_invitaciones_empresa WHERE months_offset = @offsetMes", cn)
        cmdEliminarInvitacion.Parameters.AddWithValue("@offsetMes", offsetMeses)

        cn.Open
        cmdEliminarInvitacion.ExecuteNonQuery
        cn.Close
    End Sub

    Public Sub AgregarRegistro(offsetMeses As Integer, offsetMeses_2 As Integer)
        Dim cn = Conexion.ObtenerConexion()
        ' The conflict on months_offset keeps one row per first offset and replaces its second
        ' offset.
        Dim cmdUpdate As New NpgsqlCommand("INSERT INTO sis_invitaciones_empresa (months_offset, months_offset_2) VALUES (@offsetMes1,@offsetMes2) ON CONFLICT (months_offset) DO UPDATE SET months_offset_2 = EXCLUDED.months_offset_2;", cn)
        cmdUpdate.Parameters.AddWithValue("@offsetMes1", offsetMeses)
        cmdUpdate.Parameters.AddWithValue("@offsetMes2", offsetMeses_2)

        cn.Open
        cmdUpdate.ExecuteNonQuery
        cn.Close
    End Sub

    Private Function ObtenerInfoEmpresaPorPlazo(offsetMeses As Integer) As (plazoValido As DateTime, multiplicadorInsumo As Integer, precioSuscripcionDolares As Decimal, descuentoPctSuscripcion As Decimal, descuentoPctInsumo As Decimal)

        Dim cn = Conexion.ObtenerConexion

        ' Only active plans of category 1 are read, ordered by the average of the two discount
        ' fractions, highest first.
        Dim cmdSuscripciones As New NpgsqlCommand("SELECT categoria_id, 
                dias, 
                meses, 
                anyos, 
                duracion, 
                multiplicador_insumo, 
                precio, 
                moneda_id, 
                descuento_pct_suscripcion, 
                descuento_pct_insumo
            FROM cat_empresas_suscripciones
             WHERE activo IS true AND categoria_id = 1 order by ((descuento_pct_suscripcion+descuento_pct_insumo)/2) DESC;", cn)

        cn.Open
        Dim reader = cmdSuscripciones.ExecuteReader
        ' With no plan, these defaults are returned: DateTime's default value, multiplier 1, and
        ' price and discounts of 0.
        Dim plazoValido As New DateTime()
        Dim multiplicadorInsumo As Integer = 1
        Dim precioSuscripcionDolares As Decimal
        Dim descuentoPctSuscripcion As Decimal
        Dim descuentoPctInsumo As Decimal

        While reader.Read

            ' La duracion indica en que columna viene el plazo (dias, meses o anyos).
            Dim duracion As Object = reader.GetString(4)
            Dim fechaPlazo As DateTime = DateTime.Now()

            If duracion IsNot Nothing Then
                ' The duration tag picks the column, which is multiplied by offsetMeses: "_meses"
                ' with meses = 1 and offset 6 gives now plus 6 months. Any other tag leaves the
                ' date at now.
                Select Case duracion
                    Case "_dias"
                        fechaPlazo = fechaPlazo.AddDays(Convert.ToInt32(reader.GetInt32(1)) * offsetMeses)

                    Case "_meses"
                        fechaPlazo = fechaPlazo.AddMonths(Convert.ToInt32(reader.GetInt32(2)) * offsetMeses)

                    Case "_anios"
                        fechaPlazo = fechaPlazo.AddYears(Convert.ToInt32(reader.GetInt32(3)) * offsetMeses)
                End Select
            End If
            plazoValido = fechaPlazo

            multiplicadorInsumo = Convert.ToInt32(reader.GetValue(5))
            precioSuscripcionDolares = Convert.ToDouble(reader.GetValue(6))
            descuentoPctSuscripcion = Convert.ToDouble(reader.GetValue(8))
            descuentoPctInsumo = Convert.ToDouble(reader.GetValue(9))
            ' Stops after the first row, so the ordering decides which plan counts.
            Exit While

        End While

        reader.Close
        cn.Close

        Return (plazoValido, multiplicadorInsumo, precioSuscripcionDolares, descuentoPctSuscripcion, descuentoPctInsumo)
    End Function

    Private Sub AgregarLineas(descPlaca As String,
                          dto As DocumentoDTO,
                          articuloId As Integer,
                          unidadId As Integer,
                          precioDolares As Decimal,
                          multiplicadorInsumo As Integer,
                          plazoValido As Date)
        ' codigo::text: en la capa global es varchar; el reader es GetString
        Dim cn = Conexion.ObtenerConexion
        ' The ILIKE pattern is the multiplier between % signs, so 5 matches any description
        ' containing "5", including "15" or "50".
        Dim cmdPresentaciones As New NpgsqlCommand("SELECT articulo_destino_id, factor_conversion, codigo::text, descripcion, clave_sat::text FROM sis_presentaciones_articulo WHERE articulo_origen_id = @articulo AND descripcion ilike @filtro", cn)
        cmdPresentaciones.Parameters.AddWithValue("@articulo", articuloId)
        cmdPresentaciones.Parameters.AddWithValue("@filtro", "%" & multiplicadorInsumo & "%")


        cn.Open
        Dim reader = cmdPresentaciones.ExecuteReader
        While reader.Read

            ' Each line carries the plan price and the expiry date formatted as dd/MM/yyyy, with
            ' the presentation's factor_conversion as its quantity.
            dto.Lineas.Add(New DetalleDocumentoDTO With {
                .articuloId = articuloId, '(placas por deposito o placas por evento)
                .cantidad = reader.GetDecimal(1), 'depositos x 5 o eventos X 5 (se multiplica 1 x cliente)
                .precio = precioDolares,
                .unidadId = 1,
                .claveSat = reader.GetString(4),
                .descripcion = descPlaca & " hasta " & plazoValido.ToString("dd/MM/yyyy")
                })


        End While
        cn.Close

    End Sub

End Module
