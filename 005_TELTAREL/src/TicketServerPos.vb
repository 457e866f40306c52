' Builds the pieces of a printed point-of-sale ticket: a character width for each line, header
' fields for the branch and company, total and promissory-note fields in a string dictionary, and
' helpers that wrap, pad and align text to that width. AnchoTicket is the one width source that
' every layout helper reads; it comes from a per-thread value and falls back to 40 columns when
' that value is not positive. The database helpers read a configured width from a register, a
' register session or a document, and return 0 when nothing is found or the query fails. Helpers
' that take a caller's open connection read each result fully before the next command on that
' connection.
Imports System.Text
Imports System.Text.RegularExpressions
Imports Npgsql
Imports Serilog

Partial Public Module TicketServerPos
    Private Const AnchoTicketPorDefecto As Integer = 40

    ''' <summary>
    ''' ThreadStatic gives each thread its own copy, starting at 0, so a width set on one thread
    ''' never changes the layout of tickets built on another.
    ''' </summary>
    <ThreadStatic>
    Private anchoDelHilo As Integer

    Public Const MaximoCopiasTicket As Integer = 5
    Public Const DiasProximoAVencer As Integer = 7

    ''' <summary>
    ''' Index 0 is January, so a month number minus one selects its name.
    ''' </summary>
    Private ReadOnly MesesDelAno As String() = {"enero", "febrero", "marzo", "abril", "mayo", "junio", "julio", "agosto", "septiembre", "octubre", "noviembre", "diciembre"}

    Private ReadOnly Property AnchoTicket As Integer
        Get
            ' Any value of zero or less, including the per-thread default of 0, falls back to the
            ' 40-column constant.
            Return If(anchoDelHilo <= 0, AnchoTicketPorDefecto, anchoDelHilo)
        End Get
    End Property

    ''' <summary>
    ''' Returns a new AlcanceDeAncho built from the given width as an IDisposable, so the caller can
    ''' scope it with a Using block.
    ''' </summary>
    Private Function AlcanceAncho(ancho As Integer) As IDisposable
        Return New AlcanceDeAncho(ancho)
    End Function

    ''' <summary>
    ''' Reads the register width for a session. A missing session, a missing register, a NULL width
    ''' or any exception all give 0, so callers get one sentinel for every failure.
    ''' </summary>
    Private Function AnchoDeCajaSesion(cajaSesionId As Long) As Integer
        Try
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                Using cmd As New NpgsqlCommand("SELECT COALESCE(c.ancho_ticket,0) FROM ven_caja_sesiones s
                     LEFT JOIN cat_cajas c ON c.id = s.caja_id WHERE s.id=@id", cn)
                    cmd.Parameters.AddWithValue("@id", cajaSesionId)
                    Dim valor = cmd.ExecuteScalar()
                    If valor Is Nothing OrElse IsDBNull(valor) Then Return 0
                    Return Convert.ToInt32(valor)
                End Using
            End Using
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Wraps each line to AnchoTicket and breaks at the last space at or before the width. If there
    ''' is no space, or the only one is at position 0, it cuts hard at the width. Example at width
    ''' 40: a 50-character line with its last suitable space at index 35 becomes 35 characters, then
    ''' the remaining 14 after the space is trimmed. Every output line ends with a newline, so empty
    ''' or Nothing input gives a single newline.
    ''' </summary>
    Private Function AjustarAlAncho(texto As String) As String
        Dim ancho = AnchoTicket
        If ancho <= 0 Then Return texto
        Dim resultado As New StringBuilder()
        ' CRLF is folded to LF before splitting, so Windows and Unix line endings both produce one
        ' entry per line with no stray carriage returns.
        Dim lineas = (If(texto, "")).Replace(vbCrLf, vbLf).Split(ControlChars.Lf)
        For Each linea In lineas
            Dim pendiente = linea.TrimEnd()
            If pendiente.Length <= ancho Then
                resultado.AppendLine(pendiente)
                Continue For
            End If
            Do While pendiente.Length > ancho
                Dim corte = pendiente.LastIndexOf(" "c, ancho)
                If corte <= 0 Then corte = ancho
                resultado.AppendLine(pendiente.Substring(0, corte).TrimEnd())
                pendiente = pendiente.Substring(corte).TrimStart()
            Loop
            If pendiente.Length > 0 Then resultado.AppendLine(pendiente)
        Next
        Return resultado.ToString()
    End Function

    ''' <summary>
    ''' Follows the document to its session and then to its register through LEFT JOINs. A document
    ''' with no session or no register still returns a row whose width is coalesced to 0. Only a
    ''' missing document gives no row.
    ''' </summary>
    Private Function AnchoDeCajaSesionDeDocumento(documentoId As Long) As Integer
        Try
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                Using cmd As New NpgsqlCommand("SELECT COALESCE(c.ancho_ticket,0) FROM ven_documentos d
                     LEFT JOIN ven_caja_sesiones s ON s.id = d.caja_sesion_id
                     LEFT JOIN cat_cajas c ON c.id = s.caja_id WHERE d.id=@id", cn)
                    cmd.Parameters.AddWithValue("@id", documentoId)
                    Dim valor = cmd.ExecuteScalar()
                    If valor Is Nothing OrElse IsDBNull(valor) Then Return 0
                    Return Convert.ToInt32(valor)
                End Using
            End Using
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Null or non-positive ids return 0 without opening a connection.
    ''' </summary>
    Private Function AnchoDeCaja(cajaId As Integer?) As Integer
        If Not cajaId.HasValue OrElse cajaId.Value <= 0 Then Return 0
        Try
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                Using cmd As New NpgsqlCommand("SELECT COALESCE(ancho_ticket,0) FROM cat_cajas WHERE id=@id", cn)
                    cmd.Parameters.AddWithValue("@id", cajaId.Value)
                    Dim valor = cmd.ExecuteScalar()
                    If valor Is Nothing OrElse IsDBNull(valor) Then Return 0
                    Return Convert.ToInt32(valor)
                End Using
            End Using
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Runs on the caller's open connection and reports a logo only when the stored logo has a
    ''' length above zero. Any error counts as no logo.
    ''' </summary>
    Private Function EmpresaTieneLogo(cn As NpgsqlConnection, sucursalId As Integer) As Boolean
        Try
            Using cmd As New NpgsqlCommand("SELECT COALESCE(LENGTH(e.logo),0) FROM tes_empresas e INNER JOIN sis_sucursales s ON s.empresa_id = e.id WHERE s.id=@s", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Dim valor = cmd.ExecuteScalar()
                Return valor IsNot Nothing AndAlso Not IsDBNull(valor) AndAlso Convert.ToInt32(valor) > 0
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills six keys: logo, empresa, sucursal, domicilio, telefono and rfc. If the branch row is
    ''' missing, the name, address and phone stay empty strings.
    ''' </summary>
    Public Sub LlenarEncabezadoDeSucursal(cn As NpgsqlConnection, sucursalId As Integer, campos As Dictionary(Of String, String))
        Dim sucursal = ""
        Dim domicilio = ""
        Dim telefono = ""
        Using cmd As New NpgsqlCommand("SELECT s.nombre, COALESCE(s.domicilio,''), COALESCE(s.telefono,'') FROM sis_sucursales s WHERE s.id=@s", cn)
            cmd.Parameters.AddWithValue("@s", sucursalId)
            Using lector = cmd.ExecuteReader()
                If lector.Read() Then
                    sucursal = lector.GetString(0)
                    domicilio = lector.GetString(1)
                    telefono = lector.GetString(2)
                End If
            End Using
        End Using
        Dim empresa = ""
        Dim rfcEmpresa = ""
        ' Takes name and RFC from the branch's company when they are non-empty, otherwise from the
        ' configuration row. LIMIT 1 keeps only one configuration row.
        Using cmd As New NpgsqlCommand("SELECT COALESCE(NULLIF(e.nombre,''), c.nombre, ''), COALESCE(NULLIF(e.rfc,''), c.rfc, '') FROM sis_empresa_configuracion c LEFT JOIN tes_empresas e ON e.id = (SELECT empresa_id FROM sis_sucursales WHERE id=@suc) LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@suc", sucursalId)
            Using lector = cmd.ExecuteReader()
                If lector.Read() Then
                    empresa = lector.GetString(0)
                    rfcEmpresa = RfcParaImprimir(lector.GetString(1))
                End If
            End Using
        End Using
        ' The token is written only when logo bytes exist, so a ticket for a company without a
        ' logo prints nothing there.
        campos("logo") = If(EmpresaTieneLogo(cn, sucursalId), "[[LOGO]]", "")
        campos("empresa") = empresa.ToUpperInvariant()
        ' The branch line is left blank when it would repeat the company name.
        campos("sucursal") = SucursalParaImprimir(empresa, sucursal).ToUpperInvariant()
        campos("domicilio") = domicilio
        campos("telefono") = telefono
        campos("rfc") = rfcEmpresa
    End Sub

    ''' <summary>
    ''' Trims and upper-cases the RFC. An empty value, and the two fixed values listed here, return
    ''' an empty string so nothing prints.
    ''' </summary>
    Public Function RfcParaImprimir(rfc As String) As String
        Dim valor = (If(rfc, "")).Trim().ToUpperInvariant()
        If valor = "" OrElse valor = "XAXX010101000" OrElse valor = "XEXX010101000" Then Return ""
        Return valor
    End Function

    Private Function SucursalParaImprimir(empresa As String, sucursal As String) As String
        ' The comparison ignores case and surrounding spaces. For example, empresa "Ferreteria
        ' Sol" and sucursal " ferreteria sol " give "".
        If String.Equals((If(empresa, "")).Trim(), (If(sucursal, "")).Trim(), StringComparison.OrdinalIgnoreCase) Then Return ""
        Return (If(sucursal, "")).Trim()
    End Function

    Private Function Separador(caracter As Char) As String
        Return New String(caracter, AnchoTicket)
    End Function

    ''' <summary>
    ''' Pads with spaces so the right text ends at column AnchoTicket. At width 40, "Total" and
    ''' "1,250.00" get 27 spaces between them. When the two texts together fill or exceed the width,
    ''' one space is kept and the line runs long.
    ''' </summary>
    Private Function ColumnaDobleAlineada(izquierda As String, derecha As String) As String
        Dim espacios = AnchoTicket - izquierda.Length - derecha.Length
        If espacios < 1 Then espacios = 1
        Return izquierda & New String(" "c, espacios) & derecha
    End Function

    ''' <summary>
    ''' The left side is cut to width minus the amount minus one, so at least one space always
    ''' separates it from the amount. At width 40 with "1,234.50" the left side keeps at most 31
    ''' characters.
    ''' </summary>
    Private Function LineaDetalleCorte(hora As DateTime, texto As String, importe As Decimal) As String
        Dim monto = importe.ToString("N2")
        Dim izquierda = "  " & hora.ToString("HH:mm") & " " & (If(texto, "")).Trim()
        Dim maxIzq = AnchoTicket - monto.Length - 1
        If izquierda.Length > maxIzq Then izquierda = izquierda.Substring(0, Math.Max(0, maxIzq))
        Return ColumnaDobleAlineada(izquierda, monto)
    End Function

    ''' <summary>
    ''' Collapses all runs of whitespace to single spaces, then wraps to width minus 8 (never under
    ''' 10) and indents every line by 8 spaces. At width 40 each chunk is at most 32 characters, so
    ''' lines fit exactly. An empty note returns an empty list.
    ''' </summary>
    Private Function LineasNotaCorte(nota As String) As List(Of String)
        Dim lista As New List(Of String)
        Dim ancho = Math.Max(10, AnchoTicket - 8)
        Dim restante = Regex.Replace(If(nota, ""), "\s+", " ").Trim()
        Do While restante.Length > ancho
            Dim corte = restante.LastIndexOf(" "c, ancho)
            If corte <= 0 Then corte = ancho
            lista.Add("        " & restante.Substring(0, corte).TrimEnd())
            restante = restante.Substring(corte).TrimStart()
        Loop
        If restante.Length > 0 Then lista.Add("        " & restante)
        Return lista
    End Function

    ''' <summary>
    ''' Codes not listed come back unchanged, so a new movement type still prints under its raw
    ''' code.
    ''' </summary>
    Public Function EtiquetaMovimientoCorte(codigo As String) As String
        Select Case codigo
            Case "VENTA_EFECTIVO" : Return "Ventas efectivo"
            Case "CANCELACION_EFECTIVO" : Return "Cancelaciones"
            Case "COBRO_EFECTIVO" : Return "Cobros CxC"
            Case "REVERSO_COBRO_CXC" : Return "Reverso cobros CxC"
            Case "PAGO_CXP" : Return "Pagos a proveedor"
            Case "REVERSO_PAGO_CXP" : Return "Reverso pagos prov."
            Case "DEVOLUCION_EFECTIVO" : Return "Devoluciones"
            Case "DEPOSITO" : Return "Depositos"
            Case "RETIRO" : Return "Retiros"
            Case "GASTO_CAJA" : Return "Gastos de caja"
            Case "PRESTAMO_EMPLEADO" : Return "Prestamos a empleados"
            Case "CANCELA_RETIRO" : Return "Cancelacion de retiros"
            Case "CANCELA_DEPOSITO" : Return "Cancelacion de depositos"
            Case Else : Return codigo
        End Select
    End Function

    ''' <summary>
    ''' Only an enabled configuration for the branch's company counts. No row or any error returns
    ''' "".
    ''' </summary>
    Private Function NumeroWhatsAppEmpresa(cn As NpgsqlConnection, sucursalId As Integer) As String
        Try
            Using cmd As New NpgsqlCommand("SELECT COALESCE(w.numero_visible,'') FROM wha_config w INNER JOIN sis_sucursales s ON s.empresa_id=w.empresa_id WHERE s.id=@s AND w.habilitado=true", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Dim valor = cmd.ExecuteScalar()
                If valor Is Nothing OrElse IsDBNull(valor) Then Return ""
                Return WhatsAppPos.NormalizarTelefono(valor.ToString(), "52")
            End Using
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns "" unless all of these hold: the document exists, is not CANCELADO, has no CFDI
    ''' UUID, has no client, and its company has a WhatsApp number. The result is a WhatsApp chat
    ''' link whose message is "FACTURA " plus the formatted folio, URL-escaped.
    ''' </summary>
    Public Function EnlaceAutofacturaTicket(documentoId As Long) As String
        Try
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                Using cmd As New NpgsqlCommand("SELECT COALESCE(d.serie,''), d.folio, d.estatus, COALESCE(d.cfdi_uuid,''), d.cliente_id, d.sucursal_id FROM ven_documentos d WHERE d.id=@id", cn)
                    cmd.Parameters.AddWithValue("@id", documentoId)
                    Using lector = cmd.ExecuteReader()
                        If Not lector.Read() Then Return ""
                        Dim serie = lector.GetString(0)
                        Dim folio = lector.GetInt64(1)
                        If lector.GetString(2) = "CANCELADO" Then Return ""
                        If lector.GetString(3) <> "" Then Return ""
                        If Not lector.IsDBNull(4) Then Return ""
                        Dim sucursalId = lector.GetInt32(5)
                        ' The reader must be closed here because the number lookup reuses the same
                        ' connection, and Npgsql allows only one open reader per connection.
                        lector.Close()
                        Dim telefono = NumeroWhatsAppEmpresa(cn, sucursalId)
                        If telefono = "" Then Return ""
                        Dim folioTexto = FolioDocumento.Formatear(serie, folio)
                        Return "https://wa.me/" & telefono & "?text=" & Uri.EscapeDataString("FACTURA " & folioTexto)
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Failures are logged at Debug level and produce "", so an error leaves the ticket
            ' without a link rather than stopping it.
            Log.Debug(ex, "No se pudo armar el enlace de autofacturacion del documento {Doc}", documentoId)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Optional fields are blank instead of zero. Descuento shows when non-zero, ahorro, saldo and
    ''' kilos when positive, and cobrado, recibido and cambio only when payments were made.
    ''' </summary>
    Private Sub LlenarTotalesPlantilla(campos As Dictionary(Of String, String), subtotal As Decimal, descuentoTotal As Decimal, impuestoTotal As Decimal, total As Decimal, ahorroTotal As Decimal, saldo As Decimal, hubieronPagos As Boolean, cobrado As Decimal, entregado As Decimal, piezas As Integer, kilos As Decimal)
        campos("subtotal") = FormatoPos.Moneda(subtotal)
        campos("descuento") = If(descuentoTotal <> 0, FormatoPos.Moneda(descuentoTotal), "")
        campos("impuestos") = FormatoPos.Moneda(impuestoTotal)
        campos("total") = FormatoPos.Moneda(total)
        campos("ahorro") = If(ahorroTotal > 0, FormatoPos.Moneda(ahorroTotal), "")
        campos("saldo") = If(saldo > 0, FormatoPos.Moneda(saldo), "")
        campos("cobrado") = If(hubieronPagos, FormatoPos.Moneda(cobrado), "")
        campos("recibido") = If(hubieronPagos, FormatoPos.Moneda(entregado), "")
        ' Change never goes negative. Cobrado 87.50 with entregado 100 gives 12.50, while
        ' entregado 80 gives 0.00.
        campos("cambio") = If(hubieronPagos, FormatoPos.Moneda(Math.Max(0D, entregado - cobrado)), "")
        campos("piezas") = piezas.ToString("N0", FormatoPos.Proveedor)
        campos("kilos") = If(kilos > 0, FormatoPos.CantidadPrecisa(kilos), "")
        ' Any remaining balance marks the sale as credit.
        campos("condicion") = If(saldo > 0, "CREDITO", "CONTADO")
    End Sub

    Private Sub LlenarPagareEnTicket(cn As NpgsqlConnection, campos As Dictionary(Of String, String), documentoId As Long, sucursalId As Integer, sucursalNombre As String, saldo As Decimal, estatus As String, fecha As DateTime)
        ' All note keys are blanked first, so the template resolves them as empty even on the
        ' early returns below.
        For Each clave In New String() {"saldo_total", "pagare_titulo", "pagare", "pagare_firma", "pagare_aceptacion", "pagare_fecha", "pagare_linea"}
            campos(clave) = ""
        Next
        ' A note is printed only for a positive balance on a document that is not cancelled.
        If saldo <= 0 OrElse estatus = "CANCELADO" Then Return
        Dim clienteId As Integer? = Nothing
        Dim clienteNombre = ""
        Dim cajaId As Integer? = Nothing
        Using cmd As New NpgsqlCommand("SELECT d.cliente_id, COALESCE(c.nombre,''), s.caja_id FROM ven_documentos d LEFT JOIN cat_clientes c ON c.id = d.cliente_id LEFT JOIN ven_caja_sesiones s ON s.id = d.caja_sesion_id WHERE d.id=@id", cn)
            cmd.Parameters.AddWithValue("@id", documentoId)
            Using lector = cmd.ExecuteReader()
                If lector.Read() Then
                    If Not lector.IsDBNull(0) Then clienteId = lector.GetInt32(0)
                    clienteNombre = lector.GetString(1)
                    If Not lector.IsDBNull(2) Then cajaId = lector.GetInt32(2)
                End If
            End Using
        End Using
        ' Documents without a client get no note, because there is nobody to sign it.
        If Not clienteId.HasValue Then Return
        ' saldo_total is the client's overall credit balance, while the note text itself uses this
        ' document's saldo.
        Dim saldoTotal = DocumentosPos.ObtenerSaldoClienteCredito(clienteId.Value, cn)
        Dim beneficiario = BeneficiarioPagare(cn, cajaId, sucursalId, sucursalNombre)
        campos("saldo_total") = FormatoPos.Moneda(saldoTotal)
        LlenarTextoPagare(campos, beneficiario, saldo, clienteNombre, fecha)
    End Sub

    Public Sub LlenarTextoPagare(campos As Dictionary(Of String, String), beneficiario As String, saldo As Decimal, clienteNombre As String, fecha As DateTime)
        Dim montoTexto = FormatoPos.Moneda(saldo)
        ' The amount is formatted with the invariant culture as "0.00" so the decimal separator is
        ' always a dot before it is converted to words. The words are then passed through
        ' SinAcentosTicket.
        Dim letra = SinAcentosTicket(GenerarPdfCfdi.ImporteConLetra(saldo.ToString("0.00", Globalization.CultureInfo.InvariantCulture), "MXN"))
        campos("pagare_titulo") = "PAGARE"
        campos("pagare") = "Debo y pagare incondicionalmente por este pagare a la orden de " & (If(beneficiario, "")).ToUpperInvariant() & " en esta ciudad, o en cualquier otra que se me requiera, la cantidad de $" & montoTexto & " (" & letra & "), valor recibido a mi entera satisfaccion."
        campos("pagare_aceptacion") = "Acepto de conformidad."
        ' Three line breaks leave blank space above the signature rule.
        campos("pagare_linea") = vbCrLf & vbCrLf & vbCrLf & "________________________________"
        campos("pagare_firma") = clienteNombre
        campos("pagare_fecha") = fecha.ToString("dd/MM/yyyy")
    End Sub

End Module
