Imports Npgsql
Public Module PanelFacturasPos

    Public Const Pendiente As String = "PENDIENTE"
    Public Const Timbrado As String = "TIMBRADO"
    Public Const Cancelado As String = "CANCELADO"
    Public Const CancelacionPendiente As String = "CANCELACION_PENDIENTE"

    Public ReadOnly Estados As String() = {Pendiente, Timbrado, CancelacionPendiente, Cancelado}

    Public Function EstadoLegible(clave As String) As String
        ' Null or blank input maps to the pending label; unknown values are returned as received,
        ' untrimmed.
        Select Case (If(clave, "")).Trim().ToUpperInvariant()
            Case Pendiente : Return "PENDIENTE DE TIMBRAR"
            Case Timbrado : Return Timbrado
            Case Cancelado : Return Cancelado
            Case CancelacionPendiente : Return "CANCELACION PENDIENTE"
            Case "" : Return "PENDIENTE DE TIMBRAR"
            Case Else : Return clave
        End Select
    End Function

    ''' <summary>
    ''' With cobros set, everything goes to ObtenerCobros and verTimbrados and ticketsSinPedir are
    ''' ignored.
    ''' </summary>
    Public Function Obtener(sucursalId As Integer?, estado As String,
                            desde As Date, hasta As Date,
                            verPendientes As Boolean, verTimbrados As Boolean,
                            Optional ticketsSinPedir As Boolean = False,
                            Optional ByVal cajaId As Integer? = Nothing,
                            Optional cobros As Boolean = False) As DataTable
        'Vista "Cobros": una fila por cobro aplicado a un documento
        'en el rango, con su forma de pago.
        If cobros Then Return ObtenerCobros(sucursalId, estado, desde, hasta, verPendientes, cajaId)
        ' Zero or negative branch ids are treated as all branches.
        Dim sid As Integer? = If(sucursalId.HasValue AndAlso sucursalId.Value > 0, sucursalId, CType(Nothing, Integer?))
        Dim est As String = (If(estado, "")).Trim().ToUpperInvariant()
        ' An empty state means all states; anything else not in Estados is rejected before any
        ' query runs.
        If est <> "" AndAlso Not Estados.Contains(est) _
           Then Throw New ArgumentException("Estado desconocido: " & estado & ". Validos: " & String.Join(", ", Estados) & " o vacio.")
        Dim t As DataTable = TablaVacia()

        '==============================================================
        ' 1) PENDIENTES - reutilizar ObtenerDocumentosPorFacturar,
        '    que ya trae el genero relacionado y la bandera de "factura
        '    pedida" del ticket. Los que no proceden se omiten.
        '==============================================================
        If verPendientes AndAlso (est = "" OrElse est = Pendiente) Then
            Dim dt As DataTable = FacturacionElectronicaPos.ObtenerDocumentosPorFacturar(sid, desde, hasta, cajaId)
            'Clientes que SI pueden facturar: tienen su propio RFC (12/13
            'caracteres, no XAXX). PUBLICO EN GENERAL (XAXX...) y los sin
            'cliente nunca se consideran facturables por el generador.
            Dim conRfcPropio As HashSet(Of Integer) = ClientesConRfcPropio(dt)
            For Each f As DataRow In dt.Rows
                ' Missing columns count as empty genero, not a ticket and no factura pedida, so
                ' such rows rely on the RFC check alone.
                Dim genero As String = If(dt.Columns.Contains("genero") AndAlso Not IsDBNull(f("genero")), Convert.ToString(f("genero")), "")
                Dim clienteId As Integer = If(IsDBNull(f("cliente_id")), 0, Convert.ToInt32(f("cliente_id")))
                ' The same code is compared against td.codigo in Completar to explain pending
                ' tickets; keep both in sync.
                Dim esTicket As Boolean = dt.Columns.Contains("codigo_tipo") AndAlso Convert.ToString(f("codigo_tipo")) = "VS0201"
                Dim facturaPedida As Boolean = dt.Columns.Contains("factura_pedida") AndAlso Not IsDBNull(f("factura_pedida")) AndAlso Convert.ToBoolean(f("factura_pedida"))
                'Tickets SIN factura pedida: se ocultan salvo que se
                'pida verlos. Pedida => se facturan.
                If esTicket AndAlso Not facturaPedida AndAlso Not ticketsSinPedir Then Continue For
                'Se omiten los que la generacion NO va a facturar:
                'no son ticket con factura pedida salvo que vengan por
                'DEVOLUCION/FACTURA_GLOBAL, o son de un cliente del
                'generador (PUBLICO EN GENERAL / XAXX).
                If Not (esTicket AndAlso facturaPedida) _
                   AndAlso genero <> "FACTURA_GLOBAL" AndAlso genero <> "DEVOLUCION" _
                   AndAlso Not conRfcPropio.Contains(clienteId) Then Continue For
                Dim r As DataRow = t.NewRow()
                r("id") = Convert.ToInt64(f("id"))
                r("fecha") = f("fecha")
                r("folio") = Convert.ToString(f("folio"))
                r("tipo") = Convert.ToString(f("tipo"))
                r("sucursal") = Convert.ToString(f("sucursal"))
                r("cliente") = Convert.ToString(f("cliente"))
                r("cliente_id") = If(IsDBNull(f("cliente_id")), CObj(DBNull.Value), Convert.ToInt32(f("cliente_id")))
                r("total") = If(IsDBNull(f("total")), 0D, Convert.ToDecimal(f("total")))
                r("cfdi_estatus") = Pendiente
                r("estado") = EstadoLegible(Pendiente)
                r("uuid") = ""
                'Uso CFDI: el que traia de origen o, si le falta, el
                'default del cliente (editable para poder ponerlo).
                r("uso_cfdi") = Convert.ToString(f("uso_cfdi"))
                ' A NULL uso_cambiable means not editable.
                r("uso_cambiable") = Not IsDBNull(f("uso_cambiable")) AndAlso Convert.ToBoolean(f("uso_cambiable"))
                r("impresiones") = 0
                r("envios") = 0
                r("documento_cancelado") = False
                t.Rows.Add(r)
            Next
        End If

        '==============================================================
        ' 2) TIMBRADOS / CANCELADOS - la tabla propia del CFDI.
        '    Se omite si el pedido son solo pendientes.
        '==============================================================
        If verTimbrados AndAlso est <> Pendiente Then
            Dim cdt As DataTable = FacturacionElectronicaPos.ObtenerConsultaCfdi(sid,
                    If(est = "", Nothing, est), desde, hasta, cajaId)
            For Each f As DataRow In cdt.Rows
                Dim r As DataRow = t.NewRow()
                ' Normalised so EstadoLegible and the Pendiente test in Completar match regardless
                ' of stored case or spaces.
                Dim es As String = Convert.ToString(f("cfdi_estatus")).Trim().ToUpperInvariant()
                r("id") = Convert.ToInt64(f("id"))
                ' Stamped rows are dated by stamping time, pending rows by document date; the
                ' final sort mixes both.
                r("fecha") = f("cfdi_fecha_timbrado")
                r("folio") = Convert.ToString(f("folio"))
                r("tipo") = Convert.ToString(f("tipo"))
                r("sucursal") = Convert.ToString(f("sucursal"))
                r("cliente") = Convert.ToString(f("cliente"))
                r("total") = If(IsDBNull(f("total")), 0D, Convert.ToDecimal(f("total")))
                r("cfdi_estatus") = es
                r("estado") = EstadoLegible(es)
                r("uuid") = Convert.ToString(f("cfdi_uuid"))
                r("uso_cambiable") = False
                r("ultima_impresion") = f("ultima_impresion")
                r("impresiones") = If(IsDBNull(f("impresiones")), 0, Convert.ToInt32(f("impresiones")))
                r("ultimo_envio") = f("ultimo_envio")
                r("envios") = If(IsDBNull(f("envios")), 0, Convert.ToInt32(f("envios")))
                r("enviado_a") = Convert.ToString(f("enviado_a"))
                ' Completar replaces this with the document's real cancelled flag.
                r("documento_cancelado") = False
                t.Rows.Add(r)
            Next
        End If

        ' Completar must run before sorting so that the copy returned below carries the filled
        ' columns.
        Completar(t)
        t.DefaultView.Sort = "fecha DESC"
        ' ToTable returns a new table in view order; returning t would leave the rows in insertion
        ' order.
        Return t.DefaultView.ToTable()
    End Function

    'Cobros: una fila por cobro (cuenta por cobrar) aplicado a un cargo
    'de VENTAS en el rango, con el importe aplicado y la forma de pago.
    Public Function ObtenerCobros(sucursalId As Integer?, estado As String,
                                  desde As Date, hasta As Date,
                                  verPendientes As Boolean,
                                  cajaId As Integer?) As DataTable
        Dim est As String = (If(estado, "")).Trim().ToUpperInvariant()
        Dim t As DataTable = TablaCobros()
        'El estado no entra en la consulta SQL: se filtra al leer cada
        'fila. Si no se piden pendientes, la vista queda vacia.
        If Not verPendientes Then Return t

        Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
            conn.Open()
            Dim sql As String = "SELECT t.id, cp.fecha, " & FolioDocumento.FragmentoSql("t") & " folio, " &
                "td.nombre tipo, s.nombre sucursal, " &
                "COALESCE(c.nombre,'Publico en general') cliente, t.cliente_id, t.total, " &
                "COALESCE(NULLIF(t.cfdi_estatus,''), CASE WHEN t.cfdi_uuid IS NOT NULL THEN 'TIMBRADO' END) cfdi_estatus, " &
                "COALESCE(t.cfdi_uuid,'') uuid, " &
                "COALESCE(NULLIF(t.uso_cfdi,''), c.uso_cfdi_default::text, '') uso_cfdi, " &
                FolioDocumento.FragmentoSql("cp") & " cobro_folio, ap.importe_aplicado cobro_importe, " &
                "COALESCE((SELECT string_agg(DISTINCT fp.nombre, ' + ' ORDER BY fp.nombre) " &
                "FROM ven_documentos_pagos pg JOIN cat_formas_pago fp ON fp.id = pg.forma_pago_id WHERE pg.documento_id = cp.id),'') cobro_forma, " &
                "(t.estatus='CANCELADO') cancelado " &
                "FROM cxc_documentos_aplicaciones ap " &
                "INNER JOIN ven_documentos cp ON cp.id = ap.documento_pago_id " &
                "INNER JOIN ven_documentos t ON t.id = ap.documento_cargo_id " &
                "INNER JOIN ven_tipos_documento td ON td.id = t.tipo_documento_id " &
                "INNER JOIN sis_sucursales s ON s.id = cp.sucursal_id " &
                "LEFT JOIN cat_clientes c ON c.id = t.cliente_id " &
                "WHERE cp.estatus <> 'CANCELADO' AND t.estatus <> 'CANCELADO' " &
                "AND td.modulo_codigo IN ('VENTAS','VTA') " &
                "AND t.cliente_id IS NOT NULL " &
                "AND cp.fecha >= @desde AND cp.fecha < (@hasta + INTERVAL '1 DAY')"
            'Filtro por la sucursal y la caja del cobro.
            If sucursalId.HasValue AndAlso sucursalId.Value > 0 Then sql &= " AND cp.sucursal_id=@s"
            ' The caja filter goes through the cobro's cash session, not through the charged
            ' document.
            If cajaId IsNot Nothing AndAlso cajaId.Value > 0 _
                Then sql &= " AND cp.caja_sesion_id IN (SELECT id FROM ven_caja_sesiones WHERE caja_id=@caja)"
            ' The company filter must be appended before ORDER BY to stay inside the WHERE clause.
            sql &= Sesion.FragmentoFiltroEmpresa("s.empresa_id", False) & " ORDER BY cp.fecha DESC, ap.id DESC"
            Using cmd As New NpgsqlCommand(sql, conn)
                cmd.Parameters.AddWithValue("@desde", desde.Date)
                ' The upper bound is @hasta plus one day, exclusive, so the whole last day is
                ' included; desde equal to hasta returns exactly that one day.
                cmd.Parameters.AddWithValue("@hasta", hasta.Date)
                If sucursalId.HasValue AndAlso sucursalId.Value > 0 Then cmd.Parameters.AddWithValue("@s", sucursalId.Value)
                If cajaId IsNot Nothing AndAlso cajaId.Value > 0 Then cmd.Parameters.AddWithValue("@caja", CInt(cajaId))
                Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                    'GetValue tolera cada celda sin importar el tipo real
                    'que trae PostgreSQL (int32/decimal/numeric), evitando
                    'el "InvalidCastException" de dr.GetInt32/dr.GetDecimal.
                    While dr.Read()
                        ' A NULL here means the document has no cfdi_estatus and no uuid, so it is
                        ' treated as never stamped and shown as pending.
                        Dim est2 As String = If(dr.IsDBNull(8), Pendiente, Convert.ToString(dr.GetValue(8)).Trim().ToUpperInvariant())
                        ' The state filter is applied per row in memory, not in SQL, so an unknown
                        ' state silently yields an empty view here instead of the exception
                        ' Obtener throws.
                        If est <> "" AndAlso est <> est2 Then Continue While
                        Dim r As DataRow = t.NewRow()
                        r("id") = dr.GetInt64(0)
                        r("fecha") = dr.GetValue(1)
                        r("folio") = Convert.ToString(dr.GetValue(2))
                        r("tipo") = Convert.ToString(dr.GetValue(3))
                        r("sucursal") = Convert.ToString(dr.GetValue(4))
                        r("cliente") = Convert.ToString(dr.GetValue(5))
                        r("cliente_id") = If(dr.IsDBNull(6), CObj(DBNull.Value), Convert.ToInt32(dr.GetValue(6)))
                        r("total") = If(dr.IsDBNull(7), 0D, Convert.ToDecimal(dr.GetValue(7)))
                        r("cfdi_estatus") = est2
                        r("estado") = EstadoLegible(est2)
                        r("uuid") = Convert.ToString(dr.GetValue(9))
                        r("uso_cfdi") = Convert.ToString(dr.GetValue(10))
                        ' Always True here, since the query keeps only documents with cliente_id.
                        r("uso_cambiable") = Not dr.IsDBNull(6)   'todos tienen cliente
                        r("cobro_folio") = Convert.ToString(dr.GetValue(11))
                        r("cobro_importe") = If(dr.IsDBNull(12), 0D, Convert.ToDecimal(dr.GetValue(12)))
                        r("cobro_forma") = Convert.ToString(dr.GetValue(13))
                        'documento_cancelado lo completa Completar con el
                        'estado real del documento.
                        r("impresiones") = 0
                        r("envios") = 0
                        r("documento_cancelado") = False
                        t.Rows.Add(r)
                    End While
                End Using
            End Using
        End Using
        Completar(t)
        'La forma de pago de un pendiente es la de los cobros que se le
        'aplicaron. El uso CFDI se mantiene (todos con cliente).
        For Each r As DataRow In t.Rows
            ' This runs after Completar on purpose, because Completar has just written forma_pago
            ' for every row it found; doing it earlier would be overwritten.
            If Convert.ToString(r("cobro_forma")) <> "" AndAlso Convert.ToString(r("cfdi_estatus")) = Pendiente Then
                r("forma_pago") = r("cobro_forma")
            End If
        Next
        Return t
    End Function

    ''' <summary>
    ''' Same layout as TablaVacia plus the three cobro columns filled only in this view.
    ''' </summary>
    Private Function TablaCobros() As DataTable
        Dim t As DataTable = TablaVacia()
        t.Columns.Add("cobro_folio", GetType(String))
        t.Columns.Add("cobro_importe", GetType(Decimal))
        t.Columns.Add("cobro_forma", GetType(String))
        Return t
    End Function

    'Clientes que SI pueden tener factura: los que tienen su propio
    'RFC registrado (12/13 caracteres) y no son el RFC generico
    'XAXX010101000 (PUBLICO EN GENERAL).
    Private Function ClientesConRfcPropio(p As DataTable) As HashSet(Of Integer)
        ' These are all distinct client ids in the rows, before any RFC check; the check happens
        ' in the query below.
        Dim conRfc As Integer() = (From f In p.Rows.Cast(Of DataRow)()
                                   Where Not IsDBNull(f("cliente_id"))
                                   Select Convert.ToInt32(f("cliente_id"))).Distinct().ToArray()
        Dim res As New HashSet(Of Integer)()
        ' No clients means no query; with an empty set, only tickets with factura pedida and
        ' DEVOLUCION or FACTURA_GLOBAL rows survive the filter in Obtener.
        If conRfc.Length = 0 Then Return res
        Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
            conn.Open()
            ' RFC must be 12 or 13 characters once trimmed and differ from the generic RFC; a NULL
            ' RFC becomes '' and fails the length test.
            Using cmd As New NpgsqlCommand("SELECT id FROM cat_clientes WHERE id = ANY(@ids) " &
                                           "AND length(trim(COALESCE(rfc::text,''))) IN (12,13) " &
                                           "AND upper(trim(rfc::text)) <> 'XAXX010101000'", conn)
                cmd.Parameters.AddWithValue("@ids", conRfc)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                    ' GetInt32 expects cat_clientes.id to be a 32-bit integer, matching the
                    ' Integer keys compared in Obtener.
                    While dr.Read() : res.Add(dr.GetInt32(0)) : End While
                End Using
            End Using
        End Using
        Return res
    End Function

    ''' <summary>
    ''' The alias is concatenated into the SQL as is, so it must name the ven_documentos alias of
    ''' the enclosing query. Only the first two-digit FormaPago match in the XML is used.
    ''' </summary>
    Public Function FormaPagoSql(a As String) As String
        'Forma de pago EFECTIVA -> nombre visible del catalogo:
        '  1) la del CFDI timbrado (FormaPago="NN"). La clave SAT se
        '     traduce al nombre de cat_formas_pago cuya clave_sat
        '     coincide (la de menor id); si la empresa no tiene esa
        '     forma configurada, se deja la clave SAT cruda.
        '  2) si no hay CFDI, la de los cobros (ven_documentos_pagos)
        '     -> nombre de cat_formas_pago;
        '  3) si no, "Credito" si el documento sigue a credito, y vacio
        '     para lo pagado o cancelado sin forma alguna.
        Return "COALESCE((SELECT COALESCE((SELECT fx.nombre FROM cat_formas_pago fx WHERE fx.clave_sat::text = x.clave ORDER BY fx.id LIMIT 1), x.clave) " &
               "FROM (SELECT substring(" & a & ".cfdi_xml from 'FormaPago=""([0-9]{2})""') clave) x " &
               "WHERE x.clave IS NOT NULL), " &
               "(SELECT string_agg(DISTINCT fp.nombre, ' + ' ORDER BY fp.nombre) " &
               "FROM ven_documentos_pagos pg JOIN cat_formas_pago fp ON fp.id = pg.forma_pago_id " &
               "WHERE pg.documento_id = " & a & ".id), " &
               "CASE WHEN " & a & ".estatus='ABIERTO' AND COALESCE(" & a & ".saldo,0) > 0 " &
               "THEN 'Credito' ELSE '' END)"
    End Function

    'Metodo de pago: PUE o PPD. Lo sacamos del XML timbrado
    '(<cfdi:Comprobante MetodoPago="PUE|PPD">); si no hay XML y el
    'documento sigue "a credito" se asume PPD, si no PUE.
    Public Function MetodoSql(a As String) As String
        ' The fallback rule must stay the same as metodo_hoy in Completar, or the panel and other
        ' callers will disagree on PPD versus PUE.
        Return "COALESCE(substring(" & a & ".cfdi_xml from 'MetodoPago=""([A-Z]{3})""'), " &
               "CASE WHEN " & a & ".estatus='ABIERTO' AND COALESCE(" & a & ".saldo,0) > 0 THEN 'PPD' ELSE 'PUE' END)"
    End Function

    ''' <summary>
    ''' Order: XML usage, then the document's own, then the client default, then '' so the result is
    ''' never NULL; c must be a cat_clientes alias.
    ''' </summary>
    Public Function UsoSql(a As String, c As String) As String
        Return "COALESCE(substring(" & a & ".cfdi_xml from 'UsoCFDI=""([A-Za-z0-9]{3,4})""'), " &
               "NULLIF(" & a & ".uso_cfdi,''), " & c & ".uso_cfdi_default::text, '')"
    End Function

    ''' <summary>
    ''' Both branches of Obtener and ObtenerCobros write into these columns; a value that does not
    ''' match a column's type fails at assignment.
    ''' </summary>
    Private Function TablaVacia() As DataTable
        Dim t As New DataTable()
        t.Columns.Add("id", GetType(Long)) : t.Columns.Add("fecha", GetType(Date)) : t.Columns.Add("folio", GetType(String))
        t.Columns.Add("tipo", GetType(String)) : t.Columns.Add("sucursal", GetType(String)) : t.Columns.Add("cliente", GetType(String))
        t.Columns.Add("cliente_id", GetType(Integer)) : t.Columns.Add("total", GetType(Decimal)) : t.Columns.Add("estado", GetType(String))
        t.Columns.Add("ultima_impresion", GetType(Date)) : t.Columns.Add("impresiones", GetType(Integer))
        t.Columns.Add("ultimo_envio", GetType(Date)) : t.Columns.Add("envios", GetType(Integer)) : t.Columns.Add("enviado_a", GetType(String))
        t.Columns.Add("cfdi_estatus", GetType(String)) : t.Columns.Add("uuid", GetType(String))
        t.Columns.Add("uso_cfdi", GetType(String)) : t.Columns.Add("uso_cambiable", GetType(Boolean))
        t.Columns.Add("metodo", GetType(String)) : t.Columns.Add("forma_pago", GetType(String))
        t.Columns.Add("documento_cancelado", GetType(Boolean)) : t.Columns.Add("observaciones", GetType(String))
        Return t
    End Function

    'Una lectura sobre los ids presentes para traer el uso CFDI, el
    'metodo, la forma de pago y las observaciones sin multiplicar filas
    'por pagos.
    Private Sub Completar(r As DataTable)
        ' An empty table skips the database round trip.
        If r.Rows.Count = 0 Then Return
        ' Distinct because the cobros view repeats a document once per applied payment; Field(Of
        ' Long) needs every id to be non-null.
        Dim ids As Long() = (From f In r.AsEnumerable() Select f.Field(Of Long)("id")).Distinct().ToArray()
        Dim extra As New Dictionary(Of Long, Object())
        Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
            conn.Open()
            'extra(): 0 id, 1 cliente_id, 2 uso_xml, 3 metodo_xml,
            '4 uso_doc, 5 metodo_hoy, 6 cancelado, 7 ultimo_error,
            '8 error_fecha, 9 intentos, 10 faltan, 11 genero,
            '12 codigo, 13 folio_ref, 14 forma_pago
            Using cmd As New NpgsqlCommand("SELECT d.id, d.cliente_id, " &
                    "substring(d.cfdi_xml from 'UsoCFDI=""([A-Za-z0-9]{3,4})""') uso_xml, " &
                    "substring(d.cfdi_xml from 'MetodoPago=""([A-Z]{3})""') metodo_xml, " &
                    "COALESCE(NULLIF(d.uso_cfdi,''), c.uso_cfdi_default::text, '') uso_doc, " &
                    "CASE WHEN d.estatus='ABIERTO' AND COALESCE(d.saldo,0) > 0 THEN 'PPD' ELSE 'PUE' END metodo_hoy, " &
                    "(d.estatus='CANCELADO') cancelado, " &
                    "d.cfdi_ultimo_error, d.cfdi_error_fecha, d.cfdi_intentos, " &
                    "CASE WHEN d.cliente_id IS NULL THEN '' ELSE concat_ws(', ', " &
                    "  CASE WHEN length(trim(COALESCE(c.rfc::text,''))) NOT IN (12,13) THEN 'RFC' END, " &
                    "  CASE WHEN trim(COALESCE(c.regimen_fiscal::text,'')) = '' THEN 'regimen fiscal' END, " &
                    "  CASE WHEN trim(COALESCE(c.cp_fiscal::text,'')) = '' THEN 'CP fiscal' END) END faltan, " &
                    " td.genero, td.codigo, " &
                    "COALESCE((SELECT COALESCE(r.serie,'') || COALESCE(r.folio::text,'') FROM ven_documentos r WHERE r.id = d.documento_referencia_id),'') folio_ref, " &
                    FormaPagoSql("d") & " forma_pago " &
                    "FROM ven_documentos d JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id LEFT JOIN cat_clientes c ON c.id = d.cliente_id WHERE d.id = ANY(@ids)", conn)
                cmd.Parameters.AddWithValue("@ids", ids)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                    While dr.Read()
                        ' Dim v(14) makes 15 slots, one per selected column listed above, and
                        ' GetValues fills only as many as the array holds, so a new column in the
                        ' SELECT needs a larger array and a new index.
                        Dim v(14) As Object : dr.GetValues(v) : extra(dr.GetInt64(0)) = v
                    End While
                End Using
            End Using
        End Using
        For Each f As DataRow In r.Rows
            Dim v As Object() = Nothing
            ' Rows whose id is not returned by the query keep the values they were built with.
            If extra.TryGetValue(f.Field(Of Long)("id"), v) Then
                ' Exact comparison with "PENDIENTE": every caller fills cfdi_estatus already
                ' trimmed and upper-cased, so a raw value would fall into the stamped branch.
                Dim pend As Boolean = Convert.ToString(f("cfdi_estatus")) = Pendiente
                'completa el cliente si la fila no lo trae
                If IsDBNull(f("cliente_id")) AndAlso Not IsDBNull(v(1)) Then f("cliente_id") = Convert.ToInt32(v(1))
                If pend Then
                    'Pendiente: el METODO puede cambiar antes de timbrar
                    '=> se toma el calculado hoy, no el de un XML.
                    f("metodo") = Convert.ToString(v(5))
                    'Si trae el error de un intento previo de timbrado,
                    'se avisa.
                    Dim intentos As String = If(IsDBNull(v(7)), "", Convert.ToString(v(7)).Trim())
                    ' concat_ws skips NULLs, so a client missing RFC and CP fiscal gives "RFC, CP
                    ' fiscal"; rows without a client always get "".
                    Dim faltan As String = If(IsDBNull(v(10)), "", Convert.ToString(v(10)))
                    ' A recorded stamping error takes precedence; in that case the missing client
                    ' data is not listed.
                    If intentos <> "" Then
                        Dim fh As String = If(IsDBNull(v(8)), "", FormatoPos.FechaHora(Convert.ToDateTime(v(8))))
                        Dim n As Integer = If(IsDBNull(v(9)), 0, Convert.ToInt32(v(9)))
                        ' With a date and 3 attempts this gives "No se timbro (date, 3 intentos):
                        ' error"; one attempt drops the count, and no date drops the whole
                        ' parenthesis.
                        f("observaciones") = "No se timbro" & If(fh <> "",
                            " (" & fh & If(n > 1, ", " & n & " intentos", "") & ")", "") & ": " & intentos
                    Else
                        'Explica POR QUE esta pendiente de timbrar: la
                        'causa del tipo + los datos del cliente que le
                        'faltan.
                        Dim origen As String = If(IsDBNull(v(11)), "", Convert.ToString(v(11)))
                        Dim serieT As String = If(IsDBNull(v(12)), "", Convert.ToString(v(12)))
                        Dim folioRef As String = If(IsDBNull(v(13)), "", Convert.ToString(v(13)))
                        Dim causa As String
                        If origen = "DEVOLUCION" Then
                            causa = "Nota de credito por timbrar: la venta que devuelve" &
                                   If(folioRef <> "", " (" & folioRef & ")", "") & " ya esta facturada."
                        ElseIf origen = "FACTURA_GLOBAL" Then
                            causa = "Factura global por timbrar."
                        ElseIf serieT = "VS0201" Then
                            causa = "Ticket sin factura pedida."
                        Else
                            causa = "Factura capturada, todavia sin timbrar."
                        End If
                        f("observaciones") = causa & If(faltan <> "", " Antes de timbrar, al cliente le falta: " & faltan & ".", "")
                    End If
                Else
                    'Timbrado/cancelado: la fila va CONGELADA -> el uso
                    'CFDI es el del XML timbrado (o el del documento si no
                    'lo trae). Metodo: el del XML.
                    Dim usoO As String = If(IsDBNull(v(2)), "", Convert.ToString(v(2)))
                    ' Falls back to the document or client usage only when the XML has no UsoCFDI.
                    f("uso_cfdi") = If(usoO <> "", usoO, Convert.ToString(v(4)))
                    f("metodo") = If(IsDBNull(v(3)), "", Convert.ToString(v(3)))
                End If
                'La forma de pago tambien es dinamica: los cobros
                'pueden registrarse despues, asi que se lee en vivo.
                f("forma_pago") = If(IsDBNull(v(14)), "", Convert.ToString(v(14)))
                ' Taken from the document's own estatus, independent of the CFDI state shown in
                ' cfdi_estatus.
                f("documento_cancelado") = Not IsDBNull(v(6)) AndAlso Convert.ToBoolean(v(6))
            End If
        Next
    End Sub

End Module
