Imports Serilog
Imports Npgsql
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes


Partial Public Module FacturacionElectronicaPos


    '--- Partir la factura de los tickets pagados en efectivo (multiples facturas) ---

    ''' <summary>
    ''' Planea como facturar un PUBLICO EN GENERAL (global): deja, por cada forma de
    ''' pago, una o varias facturas globales, cada una a lo mas con el limite de
    ''' efectivo por factura (LimiteEfectivoFactura).
    '''   - El efectivo se reparte en varias facturas (un lote fiscal por factura,
    '''     con los tickets que le caben) y, si un ticket rebasa el limite por si
    '''     solo, ese ticket va en su propia factura.
    '''   - Las formas distintas de efectivo (tarjeta, cheque, transferencia...) NO se
    '''     parten: salen en una sola factura por forma de pago, sea cual sea su total.
    ''' Solo lee (no bloquea).
    ''' </summary>
    Public Function PlanearFacturasDeTickets(ticketIds As List(Of Long)) As List(Of LoteFacturaTicketsDTO)
        ' An empty request throws instead of returning an empty plan.
        If ticketIds Is Nothing OrElse ticketIds.Count = 0 Then
            Throw New InvalidOperationException("No hay tickets que facturar.")
        End If
        Dim tickets As New List(Of (Id As Long, Total As Decimal, Folio As String, FormaClave As String, FormaNombre As String))()
        '--- Para cada ticket: su total, su folio y la forma de pago con que se
        '    recibio (clave y su nombre en el catalogo de formas de pago). ---
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            ' Duplicate ids are dropped and the ids are sorted, so the same input always gives the
            ' same plan. A missing id aborts the whole plan.
            For Each tid As Long In ticketIds.Distinct.OrderBy(Function(i) i)
                Dim total As Decimal
                Dim folio As String
                Using cm As New NpgsqlCommand("SELECT d.total, " & FolioDocumento.FragmentoSql("d") & " FROM ven_documentos d WHERE d.id=@id", cn)
                    cm.Parameters.AddWithValue("@id", tid)
                    Using dr As NpgsqlDataReader = cm.ExecuteReader
                        If Not dr.Read Then
                            Throw New InvalidOperationException("Documento " & tid & " no encontrado.")
                        End If
                        total = dr.GetDecimal(0)
                        ' With no folio, the ticket id is shown in its place.
                        folio = If(dr.IsDBNull(1), tid.ToString, dr.GetString(1))
                    End Using
                End Using
                Dim clave As String = FormaPagoSatDeTicket(cn, Nothing, tid)
                ' If the catalog has no row for the key, the key itself is used as the name.
                Dim nombre As String = clave
                Using cm As New NpgsqlCommand("SELECT nombre FROM cat_formas_pago WHERE clave_sat::text=@c ORDER BY id LIMIT 1", cn)
                    cm.Parameters.AddWithValue("@c", clave)
                    Dim n As Object = cm.ExecuteScalar()
                    If n IsNot Nothing AndAlso Not IsDBNull(n) Then nombre = n.ToString()
                End Using
                tickets.Add((tid, total, folio, clave, nombre))
            Next
        End Using
        '--- Construye los lotes del global ---
        Dim tope As Decimal = LimiteEfectivoFactura()
        Dim lotes As New List(Of LoteFacturaTicketsDTO)()
        ' Grouping by payment key keeps one set of lots per payment method, in key order.
        Dim porForma = tickets.GroupBy(Function(t) t.FormaClave).OrderBy(Function(g) g.Key)
        For Each grupo In porForma
            ' Every ticket in the group has the same key and so the same looked-up name.
            Dim nombre As String = grupo.First.FormaNombre
            If grupo.Key <> FormaEfectivoSat Then
                '--- Las formas que no son efectivo salen en una sola factura
                '    global por forma de pago, sin partir. ---
                lotes.Add(New LoteFacturaTicketsDTO With {
                    .FormaPagoClave = grupo.Key, .FormaPago = nombre,
                    .TicketIds = grupo.Select(Function(t) t.Id).ToList,
                    .Folios = grupo.Select(Function(t) t.Folio).ToList,
                    .Total = grupo.Sum(Function(t) t.Total)})
            Else
                '--- El efectivo se reparte en varias facturas (un lote fiscal por
                '    factura): cada factura queda bajo el limite por si sola. ---
                Dim actuales = New List(Of LoteFacturaTicketsDTO)()
                For Each t In grupo.OrderByDescending(Function(x) x.Total)
                    ' A ticket over the limit can never share an invoice, so it gets its own lot
                    ' marked NoCabe. These lots come before the packed cash lots in the result.
                    If t.Total > tope Then
                        lotes.Add(New LoteFacturaTicketsDTO With {
                            .FormaPagoClave = grupo.Key, .FormaPago = nombre,
                            .TicketIds = New List(Of Long) From {t.Id}, .Folios = New List(Of String) From {t.Folio},
                            .Total = t.Total, .NoCabe = True})
                    Else
                        ' First fit on totals sorted from largest to smallest. With a limit of
                        ' 2000, tickets of 1500, 800, 600 and 400 end up as 1500+400=1900 and
                        ' 800+600=1400.
                        Dim l = actuales.FirstOrDefault(Function(x) x.Total + t.Total <= tope)
                        If l Is Nothing Then
                            l = New LoteFacturaTicketsDTO With {.FormaPagoClave = grupo.Key, .FormaPago = nombre, .TicketIds = New List(Of Long), .Folios = New List(Of String)}
                            actuales.Add(l)
                        End If
                        l.TicketIds.Add(t.Id) : l.Folios.Add(t.Folio) : l.Total += t.Total
                    End If
                Next
                ' Packed cash lots are added after any oversized single-ticket lots.
                lotes.AddRange(actuales)
            End If
        Next
        Return lotes
    End Function

    ''' <summary>
    ''' Valida que un ticket este listo para partirse (nadie lo ha timbrado) y
    ''' regresa su total, folio, cliente, sucursal y moneda.
    ''' </summary>
    Private Sub ValidarTicketParaPartes(cn As NpgsqlConnection, tx As NpgsqlTransaction, ticketId As Long,
                                        ByRef folio As String, ByRef total As Decimal,
                                        ByRef clienteId As Integer, ByRef sucursalId As Integer, ByRef monedaId As Integer)
        '--- Bloquea el ticket mientras se arma su plan ---
        Using cm As New NpgsqlCommand("SELECT d.total, d.cfdi_uuid, td.naturaleza, td.genero, d.cliente_id, d.sucursal_id, d.moneda_id, d.estatus, COALESCE(d.saldo,0), " & FolioDocumento.FragmentoSql("d") & ", (COALESCE(d.cfdi_forma_pago,'')='" & FormaEfectivoSat & "' AND COALESCE(d.cfdi_metodo_pago,'')<>'PPD') FROM ven_documentos d INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id WHERE d.id=@id FOR UPDATE OF d", cn, tx)
            cm.Parameters.AddWithValue("@id", ticketId)
            Using dr As NpgsqlDataReader = cm.ExecuteReader
                If Not dr.Read Then
                    Throw New InvalidOperationException("Documento " & ticketId & " no encontrado.")
                End If
                folio = If(dr.IsDBNull(9), ticketId.ToString, dr.GetString(9))
                ' An empty UUID counts as not yet invoiced.
                If Not dr.IsDBNull(1) AndAlso dr.GetString(1) <> "" Then
                    Throw New InvalidOperationException("El ticket " & folio & " ya esta facturado.")
                End If
                If dr.GetString(2) <> "CARGO" OrElse dr.GetString(3) <> "VENTA" Then
                    Throw New InvalidOperationException("El documento " & folio & " no es una venta.")
                End If
                ' Checked before cliente_id is read as an integer, which would fail on NULL.
                If dr.IsDBNull(4) Then
                    Throw New InvalidOperationException("El ticket " & folio & " es de publico en general: primero se pasa al cliente al que se factura.")
                End If
                '--- Otra forma solo se factura cuando el ticket ya se pago. Un
                '    ticket marcado en efectivo (y no PPD) no espera su liquidacion
                '    aunque tenga saldo. ---
                Dim facturarEnEfectivo As Boolean = Not dr.IsDBNull(10) AndAlso dr.GetBoolean(10)
                ' Only tickets not flagged as cash and not PPD must be LIQUIDADO with a balance
                ' under half a cent.
                If Not facturarEnEfectivo AndAlso (dr.GetString(7) <> "LIQUIDADO" OrElse dr.GetDecimal(8) > 0.005D) Then
                    Throw New InvalidOperationException("El ticket " & folio & " todavia tiene saldo: se factura cuando se liquide (o elige la forma " & FormaEfectivoSat & " - Efectivo si ya se pago).")
                End If
                total = dr.GetDecimal(0)
                clienteId = dr.GetInt32(4)
                sucursalId = dr.GetInt32(5)
                monedaId = dr.GetInt32(6)
            End Using
        End Using
        '--- No repartir si una factura global ya lo incluye ---
        Using cm As New NpgsqlCommand("SELECT EXISTS (SELECT 1 FROM ven_documentos_global_detalle WHERE documento_id=@id)", cn, tx)
            cm.Parameters.AddWithValue("@id", ticketId)
            ' A ticket already inside a global invoice cannot also be split into its own invoices.
            If Convert.ToBoolean(cm.ExecuteScalar) Then
                Throw New InvalidOperationException("El ticket " & folio & " ya esta incluido en otra factura.")
            End If
        End Using
        '--- Partir la factura solo aplica a lo pagado en efectivo. Lo pagado con
        '    tarjeta, cheque, transferencia, etc. se factura por entero, sin
        '    partir. ---
        If FormaPagoSatDeTicket(cn, tx, ticketId) <> FormaEfectivoSat Then
            Throw New InvalidOperationException("El ticket " & folio & " no se pago en efectivo: solo lo pagado en efectivo se parte en varias facturas (las otras formas de pago salen en una sola).")
        End If
    End Sub

    ''' <summary>
    ''' Calcula, dentro de una transaccion ya abierta, en cuantas facturas hay que
    ''' partir un ticket para que cada una quede bajo el limite de efectivo por
    ''' factura. Solo planea: no grava nada ni bloquea. Lo ya facturado de cada
    ''' renglon se descuenta antes de repartir el resto.
    ''' </summary>
    Private Function ProponerPartesTicketTx(cn As NpgsqlConnection, tx As NpgsqlTransaction, ticketId As Long,
                                            folio As String, totalTicket As Decimal) As PropuestaPartesTicketDTO
        '--- Renglones del ticket (cantidad, importes e impuestos y el total) ---
        Dim lineas As New List(Of LineaTicketParte)
        Using cm As New NpgsqlCommand("SELECT dd.id, dd.descripcion_articulo, dd.cantidad, dd.importe_neto, dd.descuento_importe, dd.impuesto_importe, dd.impuesto2_importe, dd.impuesto3_importe, dd.impuesto4_importe, dd.impuesto5_importe, dd.total_linea
FROM ven_documentos_detalle dd WHERE dd.documento_id=@id ORDER BY dd.renglon", cn, tx)
            cm.Parameters.AddWithValue("@id", ticketId)
            Using dr As NpgsqlDataReader = cm.ExecuteReader
                While dr.Read
                    Dim l As New LineaTicketParte With {.Id = dr.GetInt64(0), .Descripcion = dr.GetString(1), .Cantidad = dr.GetDecimal(2)}
                    ' Montos 0 to 7 hold net amount, discount, taxes 1 to 5 and the row total, in
                    ' the same order as these columns. The already-invoiced query reads them at
                    ' offset 2.
                    For i As Integer = 0 To 7
                        l.Montos(i) = dr.GetDecimal(3 + i)
                    Next
                    lineas.Add(l)
                End While
            End Using
        End Using
        '--- Si los renglones no cuadran con el total (el importe no llego bien
        '    desde Kepler) no se puede repartir: se detiene antes que facturar
        '    renglones mal ---
        Dim sumaRenglones As Decimal = lineas.Sum(Function(x) x.Montos(7))
        ' Allows up to 5 cents of rounding between the summed row totals and the document total.
        If Math.Abs(sumaRenglones - totalTicket) > 0.05D Then
            Throw New InvalidOperationException("Los renglones de " & folio & " suman $" & sumaRenglones.ToString("N2") &
                " y el documento $" & totalTicket.ToString("N2") & ": no traen bien su importe (importado de Kepler). " &
                "No se puede repartir en facturas hasta corregir sus precios.")
        End If
        '--- Lo que ya se facturo del ticket ---
        Dim yaFacturado As Decimal = 0
        Using cm As New NpgsqlCommand("SELECT p.detalle_id, p.cantidad, p.importe_neto, p.descuento_importe, p.impuesto_importe, p.impuesto2_importe, p.impuesto3_importe, p.impuesto4_importe, p.impuesto5_importe, p.total_linea FROM ven_factura_ticket_partes p WHERE p.ticket_id=@id", cn, tx)
            cm.Parameters.AddWithValue("@id", ticketId)
            Using dr As NpgsqlDataReader = cm.ExecuteReader
                While dr.Read
                    Dim detId As Long = dr.GetInt64(0)
                    Dim l = lineas.FirstOrDefault(Function(x) x.Id = detId)
                    ' Parts whose row no longer exists are skipped and do not count toward
                    ' YaFacturado.
                    If l IsNot Nothing Then
                        l.Cantidad -= dr.GetDecimal(1)
                        For i As Integer = 0 To 7
                            l.Montos(i) -= dr.GetDecimal(2 + i)
                        Next
                        yaFacturado += dr.GetDecimal(9)
                    End If
                End While
            End Using
        End Using
        Dim tope As Decimal = LimiteEfectivoFactura()
        ' Decimal.MaxValue from LimiteEfectivoFactura means no limit is set. Without a limit the
        ' loop would put everything in a single invoice.
        If tope = Decimal.MaxValue Then
            Throw New InvalidOperationException("La empresa no tiene limite de efectivo por factura: el ticket se factura completo, sin partes.")
        End If
        '--- Coloca cada renglon en las facturas, partiendo su cantidad cuando no
        '    cabe completo en la factura actual ---
        Dim propuesta As New PropuestaPartesTicketDTO With {.TicketId = ticketId, .Folio = folio, .TotalTicket = totalTicket,
                                                            .YaFacturado = yaFacturado, .Tope = tope}
        ' The current invoice carries over between rows, so several rows share one invoice until
        ' it fills.
        Dim facturaActual As ParteFacturaTicketDTO = Nothing
        For Each linea In lineas
            Dim restante As Decimal = linea.Cantidad
            ' Works on a copy so the row's own amounts stay as read.
            Dim restCampos As Decimal() = DirectCast(linea.Montos.Clone(), Decimal())
            Dim vuelta As Integer = 0
            ' A leftover below half a millionth of a unit counts as zero, so decimal noise cannot
            ' start another cut.
            While restante > 0.0000005D
                vuelta += 1
                ' Bounds the cuts for one row so a remainder that never reaches zero cannot loop
                ' forever.
                If vuelta > 500 Then Throw New InvalidOperationException("No se pudo repartir el renglon " & linea.Descripcion & ".")
                If facturaActual Is Nothing Then facturaActual = New ParteFacturaTicketDTO : propuesta.Facturas.Add(facturaActual)
                Dim cabe As Decimal = tope - facturaActual.Total
                Dim corte As New ParteRenglonTicketDTO With {.DetalleId = linea.Id, .Descripcion = linea.Descripcion}
                ' The remainder is rounded to cents before comparing, so stray fractions of a cent
                ' never force a cut.
                If Math.Round(restCampos(7), 2) <= cabe Then
                    '--- Completa el renglon y ya ---
                    corte.Cantidad = restante
                    corte.ImporteNeto = restCampos(0) : corte.Descuento = restCampos(1) : corte.Impuesto1 = restCampos(2)
                    corte.Impuesto2 = restCampos(3) : corte.Impuesto3 = restCampos(4)
                    corte.Impuesto4 = restCampos(5) : corte.Impuesto5 = restCampos(6) : corte.Total = restCampos(7)
                    restante = 0
                Else
                    '--- Toma una cantidad del renglon, entera si el original es
                    '    entero (si no, a 4 decimales) ---
                    Dim cantTomadaD As Decimal = 0
                    ' At least one cent of room and a positive remainder are needed. Without the
                    ' positive remainder the unit value below would divide by zero.
                    If cabe >= 0.01D AndAlso restCampos(7) > 0 Then
                        Dim valorUnit As Decimal = restCampos(7) / restante
                        Dim cantMax As Decimal = cabe / valorUnit
                        ' Takes whole units when the remaining quantity is whole and at least one
                        ' unit fits; otherwise floors to 4 decimals. Example: 10 pieces worth 1000
                        ' and 350 of room give 100 each, so 3.5 becomes 3; 2.5 kg worth 500 with
                        ' the same room gives 200 each, so 1.75 kg.
                        cantTomadaD = If(restante = Math.Floor(restante) AndAlso Math.Floor(cantMax) >= 1D, Math.Floor(cantMax), Math.Floor(cantMax * 10000D) / 10000D)
                    End If
                    ' A fresh empty invoice has the whole limit as room, so reaching this with no
                    ' rows means the row cannot be cut to fit at all.
                    If cantTomadaD <= 0 Then
                        '--- La factura ya cargada no alcanza para partirlo: se abre
                        '    una factura nueva; si ya esta vacia es que ni con eso
                        '    cabe ---
                        If facturaActual.Renglones.Count = 0 Then Throw New InvalidOperationException("El renglon " & linea.Descripcion & " no se puede repartir en facturas de $" & tope.ToString("N2") & ".")
                        ' The full invoice stays in the proposal; the loop opens a new one on its
                        ' next pass.
                        facturaActual = Nothing
                        Continue While
                    End If
                    ' Each amount is taken in proportion to the quantity cut and rounded to cents.
                    ' Subtracting the rounded cut from the remainder lets the last piece carry the
                    ' leftover cents, so the pieces add up to the original row.
                    Dim r As Decimal = cantTomadaD / restante
                    corte.Cantidad = cantTomadaD
                    corte.ImporteNeto = Math.Round(restCampos(0) * r, 2) : corte.Descuento = Math.Round(restCampos(1) * r, 2)
                    corte.Impuesto1 = Math.Round(restCampos(2) * r, 2) : corte.Impuesto2 = Math.Round(restCampos(3) * r, 2)
                    corte.Impuesto3 = Math.Round(restCampos(4) * r, 2) : corte.Impuesto4 = Math.Round(restCampos(5) * r, 2)
                    corte.Impuesto5 = Math.Round(restCampos(6) * r, 2) : corte.Total = Math.Round(restCampos(7) * r, 2)
                    ' Rounding up could push the invoice a cent over the limit, so the cut total
                    ' is clamped to the room left. The remainder keeps whatever was clamped off.
                    If corte.Total > cabe Then corte.Total = cabe
                    restCampos(0) -= corte.ImporteNeto : restCampos(1) -= corte.Descuento : restCampos(2) -= corte.Impuesto1
                    restCampos(3) -= corte.Impuesto2 : restCampos(4) -= corte.Impuesto3
                    restCampos(5) -= corte.Impuesto4 : restCampos(6) -= corte.Impuesto5 : restCampos(7) -= corte.Total
                    restante -= cantTomadaD
                End If
                facturaActual.Renglones.Add(corte)
                facturaActual.Total += corte.Total
            End While
        Next
        ' Drops any invoice left without rows, then numbers the rest from 1.
        propuesta.Facturas.RemoveAll(Function(f) f.Renglones.Count = 0)
        For i As Integer = 0 To propuesta.Facturas.Count - 1
            propuesta.Facturas(i).Numero = i + 1
        Next
        Return propuesta
    End Function

    ''' <summary>
    ''' Parte (o no) un ticket para facturarlo por las partes que le caben bajo el
    ''' limite de efectivo por factura, para que se timbren despues, cada una con
    ''' su informacion de pago. No cambia nada; solo muestra las facturas en que se
    ''' quedaria.
    ''' </summary>
    Public Function ProponerPartesTicket(ticketId As Long) As PropuestaPartesTicketDTO
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            ' The transaction only exists to hold the FOR UPDATE lock while planning. If anything
            ' throws, disposing it rolls back and releases the lock.
            Using tx As NpgsqlTransaction = cn.BeginTransaction
                Dim folio As String = ""
                Dim total As Decimal, clienteId As Integer, sucursalId As Integer, monedaId As Integer
                ValidarTicketParaPartes(cn, tx, ticketId, folio, total, clienteId, sucursalId, monedaId)
                ' Planning runs inside the same transaction, so it reads the ticket while it is
                ' locked.
                Dim propuesta As PropuestaPartesTicketDTO = ProponerPartesTicketTx(cn, tx, ticketId, folio, total)
                tx.Rollback() '--- Solo era una muestra: no se grava nada y se libera el bloqueo ---
                Return propuesta
            End Using
        End Using
    End Function

End Module
