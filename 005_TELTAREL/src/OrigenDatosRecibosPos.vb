Imports System
Imports System.Data
Imports System.Globalization
Imports Npgsql

''' <summary>
''' RECIBOS DE CLASE MUNDIAL (POS). Convierte todos los "recibos/actas" del sistema en
''' la misma forma que los documentos de Ventas (<see cref="OrigenDatosDocumentoPos.OrigenDatosDocumento"/>),
''' para que REP los imprima desde el mismo disenador de documentos y tengan una
''' representacion grafica completamente nueva: el disenador / designer.html renderiza las
''' listas y los <c>data-repeat</c> de la plantilla.<para/>
''' Cada recibo se arma con sus listas propias (por ejemplo las percepciones y deducciones de
''' la nomina, las aplicaciones del cobro, las partidas de maquila) y una seccion
''' <c>renglones_nomina</c> que las empaqueta lado a lado (percepcion/deduccion) para el
''' diseno de dos columnas del recibo de nomina. Totales y monedas descriptivos los formatea
''' <see cref="FormatoPos"/>; aqui solo se saca la informacion de la base.
''' </summary>
Public Module OrigenDatosRecibosPos

    ''' <summary>
    ''' Builds one template row from {key, value} pairs. Keys ignore case, a repeated key keeps
    ''' the last value, and a Nothing value becomes "". Each pair needs at least two elements.
    ''' </summary>
    Private Function Fila(ParamArray pares As String()()) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each p In pares
            d(p(0)) = If(p(1), "")
        Next
        Return d
    End Function

    Private Function FiltroSucursalConNulo(columna As String) As String
        Dim f = Sesion.FragmentoFiltroSucursales(columna)
        If f = "" Then Return ""
        ' Drops the first six characters of the session fragment and opens a parenthesis here,
        ' so the rest of the fragment has to close it. Rows whose branch column is NULL then
        ' pass the filter. An empty fragment means no branch filter, and the result is empty
        ' too.
        Return " AND (" & columna & " IS NULL OR " & f.Substring(6)
    End Function

    ''' <summary>
    ''' Encabezado comercial del EMISOR. Reusa los mismos encabezados que ya imprimen los
    ''' documentos de Ventas (<see cref="TicketServerPos.LlenarEncabezadoDeSucursal"/>) y le
    ''' agrega tal cual los campos extra de la empresa (correo, pagina web) y del recibo.
    ''' </summary>
    Private Sub LlenarEmisor(cn As NpgsqlConnection, o As OrigenDatosDocumentoPos.OrigenDatosDocumento, sucursalId As Integer)
        Dim c = o.Campos
        '1) Encabezados de la sucursal (sucursal, domicilio, telefono, rfc, estatus).
        If sucursalId > 0 Then
            ' A failed branch header is swallowed. The loop further down still guarantees
            ' those keys exist, as empty strings.
            Try
                TicketServerPos.LlenarEncabezadoDeSucursal(cn, sucursalId, c)
                ' The branch header may add a logo entry. It is removed so the field set
                ' carries no logo.
                c.Remove("logo")
            Catch
            End Try
        End If
        '2) La identidad cruda del EMISOR (Empresa > Datos): razon social + RFC pelado.
        Dim emp = "", rfc = "", logoBytes As Byte() = Nothing
        ' Company name and RFC only replace the branch header values when they are non-empty.
        FormatoVacacionesPos.LeerEmpresa(cn, emp, rfc, logoBytes)
        If emp <> "" Then c("empresa") = emp
        If rfc <> "" Then c("rfc") = TicketServerPos.RfcParaImprimir(rfc)
        ' EmpresaId is at least 1, even with no active company in the session.
        o.EmpresaId = Math.Max(1, Sesion.EmpresaActivaId)
        '3) Correo y pagina web del emisor (se leen de la empresa activa).
        Try
            Using cmd As New NpgsqlCommand("SELECT COALESCE(correo,''), COALESCE(pagina_web,'') FROM tes_empresas WHERE id=@e", cn)
                cmd.Parameters.AddWithValue("@e", o.EmpresaId)
                Using rd = cmd.ExecuteReader()
                    If rd.Read() Then
                        c("correo_empresa") = rd.GetString(0)
                        c("web_empresa") = rd.GetString(1)
                    End If
                End Using
            End Using
        Catch
        End Try
        ' Every emisor key exists, even empty, so the template never finds one missing.
        For Each k In {"sucursal", "domicilio", "telefono", "rfc", "correo_empresa", "web_empresa", "estatus"}
            If Not c.ContainsKey(k) Then c(k) = ""
        Next
        ' Local time at the moment the receipt is built, not the document date.
        c("impreso") = DateTime.Now.ToString(FormatoPos.FormatoFechaHora)
        c("impreso_por") = If(Sesion.NombreUsuarioActual, "")
    End Sub

#Region " RECIBO DE NOMINA"

    ''' <summary>Arma el recibo de la prenomina. Si la prenomina no existe o el usuario
    ''' no la ve, regresa Nothing.</summary>
    Public Function ArmarReciboNomina(cn As NpgsqlConnection, prenominaId As Integer,
                                      empleadoId As Integer) As OrigenDatosDocumentoPos.OrigenDatosDocumento
        Dim sucursalId = 0
        ' COALESCE turns a NULL branch into 0, and LlenarEmisor then skips the branch header.
        ' No row, because of a missing id or a filtered branch, returns Nothing.
        Using cmd As New NpgsqlCommand("SELECT COALESCE(p.sucursal_id,0) FROM nom_prenominas p " &
                                       "WHERE p.id=@p" & FiltroSucursalConNulo("p.sucursal_id"), cn)
            cmd.Parameters.AddWithValue("@p", prenominaId)
            Dim r = cmd.ExecuteScalar()
            If r Is Nothing OrElse IsDBNull(r) Then Return Nothing
            sucursalId = Convert.ToInt32(r)
        End Using
        '1) Datos del recibo de esa prenomina (trabajador, asistencia, percepciones y
        '   deducciones, neto, UUID si ya se timbro). El DTO ya trae las listas.
        Dim q = NominaReportesPos.ObtenerRecibo(prenominaId, empleadoId)
        If q Is Nothing Then Return Nothing
        '2) Hasta aqui llega y la forma se arma sobre lo leido.
        Return ArmarReciboNomina(cn, q, sucursalId)
    End Function

    ''' <summary>Si el usuario actual puede ver esa prenomina (ya que se filtran las
    ''' sucursales). No trae datos: solo da vista. Va aparte para poder validar la ruta sin
    ''' leer detalle de la nomina.</summary>
    Public Function PrenominaVisible(prenominaId As Integer) As Boolean
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT count(*) FROM nom_prenominas p WHERE p.id=@p" &
                                           FiltroSucursalConNulo("p.sucursal_id"), cn)
                cmd.Parameters.AddWithValue("@p", prenominaId)
                ' Applies the same NULL-branch rule as the receipt, so this answer matches
                ' whether ArmarReciboNomina returns Nothing.
                Return Convert.ToInt64(cmd.ExecuteScalar()) > 0
            End Using
        End Using
    End Function

    ''' <summary>Arma el recibo de la prenomina con un DTO ya leido.</summary>
    Public Function ArmarReciboNomina(cn As NpgsqlConnection, r As ReciboNominaDTO, sucursalId As Integer) _
    As OrigenDatosDocumentoPos.OrigenDatosDocumento
        Dim o As New OrigenDatosDocumentoPos.OrigenDatosDocumento With {
            .DocumentoId = r.PrenominaId, .TipoCodigo = "RECIBO_NOMINA", .Familia = "RECIBO_NOMINA"}
        LlenarEmisor(cn, o, sucursalId)
        Dim d = o.Campos
        '3) Encabezado
        d("tipo") = "RECIBO DE NÓMINA"
        ' Example: "Nómina 15 · Emp. 042". Without an employee number, only "Nómina 15".
        d("folio") = "Nómina " & CStr(r.PrenominaId) & If(String.IsNullOrWhiteSpace(r.Numero), "", " · Emp. " & r.Numero)
        d("prenomina") = r.PrenominaId.ToString()
        d("fecha") = r.FechaFin.ToString(FormatoPos.FormatoFecha)
        d("empleado") = If(r.Empleado, "")
        d("numero_empleado") = If(r.Numero, "")
        d("puesto") = If(r.Puesto, "")
        d("centro_trabajo") = If(r.Sucursal, "")
        d("empleado_rfc") = If(r.Rfc, "")
        d("curp") = If(r.Curp, "")
        d("nss") = If(r.Nss, "")
        d("fecha_inicio") = r.FechaInicio.ToString(FormatoPos.FormatoFecha)
        d("fecha_fin") = r.FechaFin.ToString(FormatoPos.FormatoFecha)
        d("periodo") = r.FechaInicio.ToString(FormatoPos.FormatoFecha) & " al " & r.FechaFin.ToString(FormatoPos.FormatoFecha)
        d("tipo_pago") = If(r.TipoPago, "")
        d("dias_trabajados") = r.DiasTrabajados.ToString()
        d("faltas") = r.Faltas.ToString()
        d("retardos") = r.Retardos.ToString()
        d("asistencia") = r.DiasTrabajados & " días, " & r.Faltas & " faltas, " & r.Retardos & " retardos"
        '4) Totales
        d("sueldo_base") = FormatoPos.Moneda(r.SueldoBase)
        d("total_percepciones") = FormatoPos.Moneda(r.TotalPercepciones)
        d("total_deducciones") = FormatoPos.Moneda(r.TotalDeducciones)
        d("neto") = FormatoPos.Moneda(r.Neto)
        d("total") = d("neto")
        d("moneda") = "MXN"
        ' Spells out the absolute net, so a negative neto loses its sign. The invariant
        ' culture keeps "." as the decimal separator, so -1234.5 goes in as "1234.5".
        d("importe_letra") = GenerarPdfCfdi.ImporteConLetra(Math.Abs(r.Neto).ToString(CultureInfo.InvariantCulture), "MXN")
        d("uuid") = If(r.Uuid, "")
        d("leyenda_fiscal") = If(String.IsNullOrWhiteSpace(r.Uuid),
            "Documento interno: este recibo aún no tiene CFDI timbrado.",
            "CFDI timbrado - UUID: " & r.Uuid)
        '5) Listas: percepciones y deducciones por separado; y el cuadro lado a lado que
        '   el recibo imprime por renglon (percepcion y deduccion al momento, son dos
        '   columnas, no una lista lateral).
        Dim perc As New List(Of Dictionary(Of String, String))
        ' Base salary is always the first percepcion, so the list is never empty and
        ' renglones_nomina has at least one row.
        perc.Add(Fila({"concepto", "Sueldo del periodo"}, {"importe", FormatoPos.Moneda(r.SueldoBase)}, {"observacion", ""}))
        For Each x In r.Percepciones
            perc.Add(Fila({"concepto", x.Concepto}, {"importe", FormatoPos.Moneda(x.Importe)}, {"observacion", If(x.Observacion, "")}))
        Next
        Dim ded As New List(Of Dictionary(Of String, String))
        For Each x In r.Deducciones
            ded.Add(Fila({"concepto", x.Concepto}, {"importe", FormatoPos.Moneda(x.Importe)}, {"observacion", If(x.Observacion, "")}))
        Next
        o.Listas("percepciones") = perc
        o.Listas("deducciones") = ded
        Dim renglones As New List(Of Dictionary(Of String, String))
        ' Pairs percepciones and deducciones by position and pads the shorter list with empty
        ' cells. For example, 3 percepciones and 5 deducciones give 5 rows, and rows 3 and 4
        ' have an empty percepcion. Only here are amounts prefixed with "$".
        For i = 0 To Math.Max(perc.Count, ded.Count) - 1
            renglones.Add(Fila(
                {"percepcion", If(i < perc.Count, perc(i)("concepto"), "")},
                {"importe_percepcion", If(i < perc.Count, "$" & perc(i)("importe"), "")},
                {"deduccion", If(i < ded.Count, ded(i)("concepto"), "")},
                {"importe_deduccion", If(i < ded.Count, "$" & ded(i)("importe"), "")}))
        Next
        o.Listas("renglones_nomina") = renglones
        ' piezas counts the side-by-side rows, which is the longer of the two lists.
        d("piezas") = renglones.Count.ToString()
        Return o
    End Function

#End Region

#Region " VACACIONES (constancia y pago / autorizacion)"

    ''' <summary>
    ''' Only ACTIVO records get a document. Any other state throws, and a missing record returns
    ''' Nothing.
    ''' </summary>
    Public Function ArmarVacaciones(cn As NpgsqlConnection, vacacionId As Integer) As OrigenDatosDocumentoPos.OrigenDatosDocumento
        Dim v = FormatoVacacionesPos.LeerVacacion(cn, vacacionId)
        If v Is Nothing Then Return Nothing
        If Not String.Equals(v.Estado, "ACTIVO", StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("Ese registro está " & v.Estado.ToLowerInvariant() & ": el formato es de las vacaciones activas.")
        End If
        Dim sucursalId = 0
        Using cmd As New NpgsqlCommand("SELECT COALESCE(sucursal_id,0) FROM nom_vacaciones WHERE id=@id", cn)
            cmd.Parameters.AddWithValue("@id", vacacionId)
            ' A NULL branch becomes 0 through COALESCE, and LlenarEmisor then skips the branch
            ' header.
            sucursalId = Convert.ToInt32(cmd.ExecuteScalar())
        End Using
        Return ArmarVacaciones(cn, v, sucursalId)
    End Function

    ''' <summary>
    ''' Builds the vacation document from a record already read. The entitlement is looked up by
    ''' the whole years completed by the start date.
    ''' </summary>
    Friend Function ArmarVacaciones(cn As NpgsqlConnection, v As FormatoVacacionesPos.DatosVacacion, sucursalId As Integer) _
        As OrigenDatosDocumentoPos.OrigenDatosDocumento
        '1) Las vacaciones "gozadas" no se pagan; las demas son pagadas. Cada constancia trae el
        '   saldo de dias que le queda al trabajador, para que firme de conformidad.
        Dim aniosServicio = FormatoVacacionesPos.AniosCumplidosAl(v.FechaIngreso, v.Inicio)
        Dim dias = FormatoVacacionesPos.DiasQueCorresponden(cn, aniosServicio)
        Dim saldo = FormatoVacacionesPos.SaldoDeVacaciones(cn, v.EmpleadoId)
        ' Any type not starting with "GOZ", an empty one included, is treated as paid, which
        ' changes the title, the period legend and the conformity paragraph.
        Dim pagadas = Not v.Tipo.StartsWith("GOZ", StringComparison.OrdinalIgnoreCase)
        Dim o As New OrigenDatosDocumentoPos.OrigenDatosDocumento With {
            .DocumentoId = v.Id, .TipoCodigo = "VACACIONES", .Familia = "VACACIONES"}
        LlenarEmisor(cn, o, sucursalId)
        Dim d = o.Campos
        d("tipo") = If(pagadas, "CONSTANCIA Y PAGO DE VACACIONES", "CONSTANCIA Y AUTORIZACIÓN DE VACACIONES")
        d("titulo_vacaciones") = d("tipo")
        d("folio") = v.Id.ToString()
        d("fecha") = v.Inicio.ToString(FormatoPos.FormatoFecha)
        '2) Trabajador
        d("empleado") = v.Nombre
        d("numero_empleado") = v.Numero
        d("puesto") = v.Puesto
        d("centro_trabajo") = If(v.SucursalRegistro <> "", v.SucursalRegistro, v.SucursalEmpleado)
        d("fecha_ingreso") = If(v.FechaIngreso Is Nothing, "", v.FechaIngreso.Value.ToString(FormatoPos.FormatoFecha))
        d("antiguedad") = FormatoVacacionesPos.AntiguedadAl(v.FechaIngreso, v.Inicio)
        ' Zero completed years leaves the field empty. Three years print as "3º".
        d("anio_servicio") = If(aniosServicio > 0, aniosServicio.ToString() & "º", "")
        d("dias_corresponden") = If(dias > 0, dias.ToString() & " días", "")
        d("empleado_rfc") = v.Rfc
        d("nss") = v.Nss
        '3) El registro
        d("del") = v.Inicio.ToString(FormatoPos.FormatoFecha)
        d("al") = v.Fin.ToString(FormatoPos.FormatoFecha)
        d("periodo") = d("del") & " al " & d("al")
        ' Up to two decimals, and whole numbers print with none: 2.5 prints "2.5" and 3 prints
        ' "3".
        d("dias") = v.Dias.ToString("0.##", CultureInfo.InvariantCulture)
        d("tipo_vacacion") = v.Tipo
        ' The return date is simply the calendar day after Fin. If Fin is a Friday, it prints
        ' Saturday.
        d("reincorpora") = v.Fin.AddDays(1).ToString(FormatoPos.FormatoFecha)
        d("importe") = FormatoPos.MonedaConSigno(v.Monto)
        d("saldo_dias") = saldo
        d("observaciones") = v.Observaciones
        d("usuario") = If(Sesion.NombreUsuarioActual, "")
        ' The person who authorizes is whoever prints, not whoever registered the vacation.
        d("autoriza") = d("usuario")
        '4) Textos
        d("leyenda_periodo") = If(pagadas,
            "Días de vacaciones PAGADOS conforme al registro:",
            "Días de vacaciones a DISFRUTAR:")
        d("conformidad") = "El trabajador manifiesta que se le hizo saber su antigüedad, los días de vacaciones " &
            "que le corresponden y la fecha en que debe disfrutarlos, y está de acuerdo con el periodo señalado. " &
            If(pagadas,
                "Recibe de conformidad el importe correspondiente a los días señalados y a la prima vacacional de ley.",
                "Recibe de conformidad la prima vacacional correspondiente a estos días.")
        Return o
    End Function

#End Region

#Region " RECIBO DE COBRANZA / DE PAGO A PROVEEDOR"

    ''' <summary>Arma el recibo de un cobro de cliente, de un abono a proveedor o de un ingreso
    ''' de caja por anticipo; todos son el mismo documento. Si el documento no existe o el
    ''' usuario no ve su sucursal, regresa Nothing; si por su tipo no trae recibo, lanza
    ''' <see cref="InvalidOperationException"/>.</summary>
    Public Function ArmarReciboCobranza(cn As NpgsqlConnection, documentoId As Long) As OrigenDatosDocumentoPos.OrigenDatosDocumento
        Dim o As New OrigenDatosDocumentoPos.OrigenDatosDocumento With {.DocumentoId = documentoId}
        Dim d = o.Campos
        Dim sucursalId As Integer, clienteId As Integer?, proveedorId As Integer?,
            generador As Long?, naturaleza As String, genero As String,
            total As Decimal, saldoGen As Decimal, estatus As String, observaciones As String,
            sobreTipo As String, fecha As Date
        Dim ordenSobre As Integer, sobre As String
        Using cmd As New NpgsqlCommand(
            "SELECT td.codigo, d.sucursal_id, COALESCE(u.nombre,''), " & FolioDocumento.FragmentoSql("d") & ", d.fecha, d.total, d.cliente_id, d.proveedor_id,
       d.caja_sesion_id, COALESCE(td.genero,''), COALESCE(td.naturaleza,''), td.nombre, COALESCE(td.orden_proceso,0), COALESCE(d.saldo,0), d.estatus,
       COALESCE(d.observaciones,''),
       COALESCE((SELECT COALESCE(rt.nombre,'') || ' ' || (" & FolioDocumento.FragmentoSql("r") & ") || '  $' || to_char(r.total, 'FM999,999,990.00')
                 FROM ven_documentos r LEFT JOIN ven_tipos_documento rt ON rt.id = r.tipo_documento_id WHERE r.id = d.documento_referencia_id), ''),
       COALESCE(pr.nombre, c.nombre, ''), COALESCE(pr.codigo::text, c.codigo::text, ''), COALESCE(pr.razon_social, c.razon_social, ''),
       COALESCE(pr.rfc::text, c.rfc::text, ''),
       CASE WHEN pr.id IS NOT NULL THEN concat_ws(', ', NULLIF(pr.direccion1,''), NULLIF(pr.direccion2,''), NULLIF(pr.poblacion,''), NULLIF(pr.estado,''))
            ELSE concat_ws(', ', NULLIF(c.calle_numero,''), NULLIF(c.colonia,''), NULLIF(c.poblacion,''), NULLIF(c.estado,'')) END,
       COALESCE(pr.codigo_postal, c.codigo_postal, ''), COALESCE(pr.telefono, c.telefono, ''), COALESCE(pr.email, c.email, ''),
       COALESCE(sm.codigo::text,'MXN')
FROM ven_documentos d
INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
LEFT JOIN sis_usuarios u ON u.id = d.usuario_id
LEFT JOIN cat_clientes c ON c.id = d.cliente_id
LEFT JOIN cat_proveedores pr ON pr.id = d.proveedor_id
LEFT JOIN sis_monedas sm ON sm.id = d.moneda_id
WHERE d.id=@id" & Sesion.FragmentoFiltroSucursales("d.sucursal_id"), cn)
            cmd.Parameters.AddWithValue("@id", documentoId)
            Using rd = cmd.ExecuteReader()
                ' Returns Nothing when the document does not exist or its branch is filtered
                ' out. The GetX calls below must keep the SELECT column order.
                If Not rd.Read() Then Return Nothing
                o.TipoCodigo = rd.GetString(0)
                sucursalId = rd.GetInt32(1)
                d("usuario") = rd.GetString(2)
                d("folio") = rd.GetString(3)
                fecha = rd.GetDateTime(4)
                total = rd.GetDecimal(5)
                clienteId = If(rd.IsDBNull(6), CType(Nothing, Integer?), rd.GetInt32(6))
                proveedorId = If(rd.IsDBNull(7), CType(Nothing, Integer?), rd.GetInt32(7))
                generador = If(rd.IsDBNull(8), CType(Nothing, Long?), rd.GetInt64(8))
                genero = rd.GetString(9)
                naturaleza = rd.GetString(10)
                sobreTipo = rd.GetString(11)
                ordenSobre = Convert.ToInt32(rd.GetValue(12))
                saldoGen = rd.GetDecimal(13)
                estatus = rd.GetString(14)
                observaciones = rd.GetString(15)
                ' Trimmed because an empty reference type name leaves a leading space in the
                ' concatenated text.
                sobre = rd.GetString(16).Trim()
                d("cliente") = rd.GetString(17)
                d("contraparte_codigo") = rd.GetString(18)
                d("contraparte_razon_social") = rd.GetString(19)
                d("contraparte_rfc") = TicketServerPos.RfcParaImprimir(rd.GetString(20))
                d("contraparte_domicilio") = rd.GetString(21)
                d("contraparte_cp") = rd.GetString(22)
                d("contraparte_telefono") = rd.GetString(23)
                d("contraparte_correo") = rd.GetString(24)
                d("moneda") = rd.GetString(25)
            End Using
        End Using
        '2) Es cobranza (cliente o anticipo), pago a proveedor o un gasto; el gasto solo es recibo si ya trae cliente o proveedor.
        Dim conRecibo = clienteId.HasValue OrElse proveedorId.HasValue
        ' Checked after the reader closes. COBRANZA and PAGO always qualify, and GASTO
        ' qualifies only with a client or supplier.
        If genero <> "COBRANZA" AndAlso genero <> "PAGO" AndAlso
           Not (genero = "GASTO" AndAlso conRecibo) Then
            Throw New InvalidOperationException("Ese documento no es de cobranza ni de pagos: no tiene recibo.")
        End If
        ' Only a document with a supplier and no client counts as a payment to a supplier.
        ' With both set, it prints as a client receipt and uses the cxc tables.
        Dim esPagoAProveedor As Boolean = proveedorId.HasValue AndAlso Not clienteId.HasValue
        '3) Salieron o entraron dinero, el comprobante de pago o el recibo de cobro.
        Dim efectivoCobrado As Boolean = naturaleza = "ABONO" AndAlso ordenSobre = 1 AndAlso
            (genero = "COBRANZA" OrElse genero = "PAGO")
        o.Familia = If(esPagoAProveedor, "RECIBO_PAGO", "RECIBO_COBRO")
        '4) Encabezado de la sucursal
        LlenarEmisor(cn, o, sucursalId)
        '5) Razon social y RFC tal como los imprime el encabezado de la sucursal
        Dim enc As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' Reads the branch header a second time and overwrites the empresa and rfc that
        ' LlenarEmisor set from the company record. empresa is only replaced when it is
        ' non-empty, but rfc is replaced even when empty, and here it does not go through
        ' RfcParaImprimir. This runs even when sucursalId is 0, and any failure keeps the
        ' LlenarEmisor values.
        Try
            TicketServerPos.LlenarEncabezadoDeSucursal(cn, sucursalId, enc)
            If enc.ContainsKey("empresa") AndAlso enc("empresa") <> "" Then d("empresa") = enc("empresa")
            If enc.ContainsKey("rfc") Then d("rfc") = enc("rfc")
        Catch
        End Try
        '6) Titulo, fecha, la contraparte y los datos del pago o del cobro
        d("tipo") = If(efectivoCobrado, If(esPagoAProveedor, "COMPROBANTE DE PAGO A PROVEEDOR", "RECIBO DE COBRO"), sobreTipo.ToUpperInvariant())
        d("titulo_recibo") = d("tipo")
        d("fecha") = fecha.ToString(FormatoPos.FormatoFecha)
        ' A time of exactly 00:00 is taken as "no time", so the hour prints empty.
        d("hora") = If(fecha.TimeOfDay = TimeSpan.Zero, "", fecha.ToString("HH:mm"))
        d("contraparte_etiqueta") = If(esPagoAProveedor, "Proveedor", "Cliente")
        ' cliente holds the counterparty's name in both cases. proveedor is filled only for a
        ' supplier payment.
        d("proveedor") = If(esPagoAProveedor, d("cliente"), "")
        d("sobre") = sobre
        d("concepto") = observaciones
        d("observaciones") = observaciones
        d("total") = FormatoPos.Moneda(total)
        d("total_etiqueta") = If(efectivoCobrado, If(esPagoAProveedor, "Total pagado", "Total cobrado"),
                                 If(total <> 0D, "Importe", ""))
        ' Empty only for a non-cash document with a zero total.
        d("total_recibo") = If(efectivoCobrado OrElse total <> 0D, FormatoPos.Moneda(total), "")
        d("importe_letra") = If(total <> 0D, GenerarPdfCfdi.ImporteConLetra(Math.Abs(total).ToString(CultureInfo.InvariantCulture), d("moneda")), "")
        ' Shows the unused balance of a non-cash ABONO, such as an advance, and only when that
        ' balance is positive.
        d("credito_por_aplicar") = If(Not efectivoCobrado AndAlso naturaleza = "ABONO" AndAlso saldoGen > 0D, FormatoPos.Moneda(saldoGen), "")
        d("estatus") = If(estatus = "CANCELADO", "*** DOCUMENTO CANCELADO ***", "")
        '7) La firma y el saludo.
        d("firma") = If(esPagoAProveedor OrElse Not efectivoCobrado,
            If(efectivoCobrado, "Recibí de conformidad", "Firma de conformidad") & vbLf & d("cliente"), "")
        d("agradecimiento") = If(esPagoAProveedor OrElse Not efectivoCobrado, "", "Gracias por su pago")
        '8) Los cargos a los que se aplico el documento
        Dim tablaA = If(esPagoAProveedor, "cxp_documentos_aplicaciones", "cxc_documentos_aplicaciones")
        Dim aplic As New List(Of Dictionary(Of String, String))
        Using cmd As New NpgsqlCommand(
            "SELECT COALESCE(t.nombre,''), " & FolioDocumento.FragmentoSql("c") & ", c.fecha, a.importe_aplicado,
       c.saldo + COALESCE((SELECT SUM(a2.importe_aplicado) FROM " & tablaA & " a2
                            WHERE a2.documento_cargo_id = a.documento_cargo_id AND a2.documento_pago_id > a.documento_pago_id), 0) saldo_despues
FROM " & tablaA & " a
INNER JOIN ven_documentos c ON c.id = a.documento_cargo_id
LEFT JOIN ven_tipos_documento t ON t.id = c.tipo_documento_id
WHERE a.documento_pago_id=@id
ORDER BY c.fecha, c.id", cn)
            cmd.Parameters.AddWithValue("@id", documentoId)
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    Dim importe = rd.GetDecimal(3), saldoDespues = rd.GetDecimal(4)
                    aplic.Add(Fila(
                        {"tipo_documento", rd.GetString(0)},
                        {"documento", rd.GetString(1)},
                        {"fecha", rd.GetDateTime(2).ToString(FormatoPos.FormatoFecha)},
                        {"saldo_anterior", FormatoPos.Moneda(saldoDespues + importe)},
                        {"importe", FormatoPos.Moneda(importe)},
                        {"saldo_nuevo", FormatoPos.Moneda(saldoDespues)}))
                End While
            End Using
        End Using
        o.Listas("aplicaciones") = aplic
        ' piezas counts the charges this document was applied to.
        d("piezas") = aplic.Count.ToString()
        '9) Lo pagado o aplicado, y el saldo que les queda a deber
        d("aplicado_etiqueta") = If(efectivoCobrado, "Pagado", "Aplicado")
        '10) Las formas de pago (si no hay ninguna y el abono salio de caja, va efectivo)
        Dim pagos As New List(Of Dictionary(Of String, String))
        Dim cobrado As Decimal = 0D
        Using cmd As New NpgsqlCommand(
            "SELECT fp.nombre, dp.importe, COALESCE(dp.referencia,'') FROM ven_documentos_pagos dp " &
            "INNER JOIN cat_formas_pago fp ON fp.id = dp.forma_pago_id WHERE dp.documento_id=@id ORDER BY dp.id", cn)
            cmd.Parameters.AddWithValue("@id", documentoId)
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    cobrado += rd.GetDecimal(1)
                    pagos.Add(Fila({"formapago", rd.GetString(0)}, {"importe", FormatoPos.Moneda(rd.GetDecimal(1))}, {"referencia", rd.GetString(2)}))
                End While
            End Using
        End Using
        ' With no payment-form rows, an ABONO generated from a cash session prints one
        ' "Efectivo (caja)" row for the full total, and cobrado takes that total.
        If pagos.Count = 0 AndAlso generador.HasValue AndAlso naturaleza = "ABONO" Then
            pagos.Add(Fila({"formapago", "Efectivo (caja)"}, {"importe", FormatoPos.Moneda(total)}, {"referencia", ""}))
            cobrado = total
        End If
        o.Listas("pagos") = pagos
        ' Left empty when there are no payment rows at all.
        d("cobrado") = If(pagos.Count > 0, FormatoPos.Moneda(cobrado), "")
        Dim contraparteId As Integer? = If(esPagoAProveedor, proveedorId, clienteId)
        d("saldo_actual") = ""
        ' The account balance sums open, non-cancelled charges whose type affects cxc/cxp.
        ' With no counterparty it stays empty.
        If contraparteId.HasValue Then
            Using cmd As New NpgsqlCommand(
                "SELECT COALESCE(SUM(d.saldo),0) FROM ven_documentos d INNER JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id
WHERE d." & If(esPagoAProveedor, "proveedor_id", "cliente_id") & "=@e AND t.afecta_cxc_cxp AND t.naturaleza='CARGO' AND d.estatus <> 'CANCELADO' AND d.saldo > 0", cn)
                cmd.Parameters.AddWithValue("@e", contraparteId.Value)
                d("saldo_actual") = FormatoPos.Moneda(Convert.ToDecimal(cmd.ExecuteScalar()))
            End Using
        End If
        Return o
    End Function

#End Region

#Region " RECEPCION DE MAQUILA"

    ''' <summary>Arma el recibo de UNA recepcion de maquila.</summary>
    Public Function ArmarRecepcionMaquila(cn As NpgsqlConnection, recepcionId As Long) As OrigenDatosDocumentoPos.OrigenDatosDocumento
        Return ArmarRecepcionMaquila(cn, New List(Of Long) From {recepcionId})
    End Function

    ''' <summary>Arma el recibo de las recepciones de maquila <paramref name="ids"/>, juntas.
    ''' TODAS han de ser del MISMO maquilador y de la MISMA sucursal; si no, regresa Nothing.
    ''' Cada producto recibido es un renglon aparte y lo consumido en su maquila, otra lista.
    ''' Si alguna se cancelo, el recibo avisa.<para/>
    ''' Un maquilador recibe mas de un producto por maquila: cada uno sale en su renglon. El
    ''' costo de la mercancia, la maquila y el costo por producto recibido se leen de
    ''' maq_recepciones_productos; sin ese detalle, el producto sale del encabezado de la maquila.
    ''' El IVA va incluido en el total a pagar al maquilador. Sin ids, regresa Nothing.</summary>
    Public Function ArmarRecepcionMaquila(cn As NpgsqlConnection, ids As List(Of Long)) As OrigenDatosDocumentoPos.OrigenDatosDocumento
        '1) Sin ids regresa Nothing.
        If ids Is Nothing OrElse ids.Count = 0 Then Return Nothing
        Dim o As New OrigenDatosDocumentoPos.OrigenDatosDocumento With {
            .DocumentoId = ids(0), .TipoCodigo = "RECEPCION_MAQUILA", .Familia = "RECEPCION_MAQUILA"}
        Dim d = o.Campos
        Dim fecha As DateTime = DateTime.MinValue, cancelada = False, sucursalId = 0, nProductos = 0
        Dim partidas As New List(Of Dictionary(Of String, String))
        Dim consumo As New List(Of Dictionary(Of String, String))
        '2) Por cada maquila, el producto principal, los totales, los productos recibidos y
        '   los insumos consumidos.
        Dim primera As Boolean = True
        Dim totKg As Decimal = 0D, totCosto As Decimal = 0D, totMaq As Decimal = 0D,
            totIva As Decimal = 0D, totInv As Decimal = 0D
        For Each rid In ids
            Dim maqFecha As DateTime, estatus As String, cantidad As Decimal,
                costoUnit As Decimal, importeMaq As Decimal, importeIva As Decimal,
                costoMat As Decimal, costoPt As Decimal, presentacion As String,
                codigoArt As String, articulo As String, docCxp As String, suc As Integer, nPres As Integer
            ' El producto principal se lee del encabezado de la recepcion (el articulo principal,
            ' con su costo unitario de maquila); los productos recibidos, del detalle.
            Using cmd As New NpgsqlCommand(
"SELECT r.sucursal_id, r.fecha, r.cantidad_recibida, r.costo_maquila_unitario, r.importe_maquila, r.importe_iva,
       r.costo_materiales, r.costo_unitario_pt, r.estatus, COALESCE(r.observaciones,''), r.presentacion,
       a.codigo, COALESCE(NULLIF(a.nombre_corto,''), a.descripcion), COALESCE(u.codigo,''),
       p.nombre, COALESCE(p.codigo::text,''), COALESCE(p.razon_social,''), COALESCE(p.rfc::text,''),
       concat_ws(', ', NULLIF(p.direccion1,''), NULLIF(p.direccion2,''), NULLIF(p.poblacion,''), NULLIF(p.estado,'')),
       COALESCE(p.codigo_postal,''), COALESCE(p.telefono,''), COALESCE(p.email,''),
       almq.nombre, almpt.nombre, COALESCE(us.nombre,''),
       COALESCE((SELECT " & FolioDocumento.FragmentoSql("x") & " FROM ven_documentos x WHERE x.id = r.documento_cxp_id), ''), r.maquilador_id
FROM maq_recepciones r
INNER JOIN maq_maquiladores m ON m.id = r.maquilador_id
INNER JOIN cat_proveedores p ON p.id = m.proveedor_id
INNER JOIN cat_articulos a ON a.id = r.articulo_id
INNER JOIN cat_almacenes almq ON almq.id = r.almacen_maquila_id
INNER JOIN cat_almacenes almpt ON almpt.id = r.almacen_pt_id
LEFT JOIN cat_unidades_medida u ON u.id = r.unidad_id
LEFT JOIN sis_usuarios us ON us.id = r.usuario_id
WHERE r.id=@id" & Sesion.FragmentoFiltroSucursales("r.sucursal_id"), cn)
                ' The Long id is narrowed with CInt, so an id above Integer.MaxValue throws
                ' OverflowException.
                cmd.Parameters.AddWithValue("@id", CInt(rid))
                Using rd = cmd.ExecuteReader()
                    ' An id that does not exist or is outside the user's branches discards
                    ' everything built so far and returns Nothing.
                    If Not rd.Read() Then Return Nothing
                    suc = rd.GetInt32(0)
                    maqFecha = rd.GetDateTime(1)
                    cantidad = rd.GetDecimal(2)
                    costoUnit = rd.GetDecimal(3)
                    importeMaq = rd.GetDecimal(4)
                    importeIva = rd.GetDecimal(5)
                    costoMat = rd.GetDecimal(6)
                    costoPt = rd.GetDecimal(7)
                    estatus = rd.GetString(8)
                    presentacion = rd.GetString(10)
                    codigoArt = rd.GetString(11)
                    articulo = rd.GetString(12)
                    docCxp = rd.GetString(25)
                    ' Column 26 is r.maquilador_id, so nPres and nProductos hold the
                    ' maquilador id, not a product count, and the check below compares
                    ' maquiladores.
                    nPres = rd.GetInt32(26)
                    ' Header, counterparty and warehouse fields come only from the first
                    ' recepcion. Later ones only add to the totals, the lists and the cxp
                    ' folios.
                    If primera Then
                        sucursalId = suc
                        nProductos = nPres
                        d("observaciones") = rd.GetString(9)
                        d("unidad") = rd.GetString(13)
                        d("maquilador") = rd.GetString(14)
                        d("contraparte_codigo") = rd.GetString(15)
                        d("contraparte_razon_social") = rd.GetString(16)
                        d("contraparte_rfc") = TicketServerPos.RfcParaImprimir(rd.GetString(17))
                        d("contraparte_domicilio") = rd.GetString(18)
                        d("contraparte_cp") = rd.GetString(19)
                        d("contraparte_telefono") = rd.GetString(20)
                        d("contraparte_correo") = rd.GetString(21)
                        d("almacen_maquila") = rd.GetString(22)
                        d("almacen_destino") = rd.GetString(23)
                        d("usuario") = rd.GetString(24)
                        d("documento_cxp") = docCxp
                        d("presentacion") = presentacion
                        d("producto") = articulo
                        d("codigo_producto") = codigoArt
                    End If
                End Using
            End Using
            ' Una recepcion de sucursal o de maquilador distintos no va en el mismo recibo.
            If suc <> sucursalId OrElse nPres <> nProductos Then Return Nothing
            ' Las cuentas por pagar de cada recepcion se juntan en el mismo campo.
            If Not primera AndAlso docCxp <> "" AndAlso Array.IndexOf(d("documento_cxp").Split(New String() {", "}, StringSplitOptions.None), docCxp) < 0 Then
                d("documento_cxp") = If(d("documento_cxp") = "", docCxp, d("documento_cxp") & ", " & docCxp)
            End If
            ' The printed date is the latest recepcion date, starting from Date.MinValue.
            If maqFecha > fecha Then fecha = maqFecha
            ' One cancelled recepcion flags the whole receipt, but its amounts stay in the
            ' totals.
            If estatus = "CANCELADA" Then cancelada = True
            totKg += cantidad
            totCosto += costoMat
            totMaq += importeMaq
            totIva += importeIva
            ' The inventory total always uses the header's costo_unitario_pt ×
            ' cantidad_recibida, even when detail rows exist.
            totInv += costoPt * cantidad
            Dim renglones0 = 0
            Using cmd As New NpgsqlCommand(
                "SELECT rp.cantidad, rp.costo_maquila_unitario, rp.importe_maquila, rp.costo_materiales, rp.costo_unitario_pt, rp.presentacion,
       a.codigo, COALESCE(NULLIF(a.nombre_corto,''), a.descripcion)
FROM maq_recepciones_productos rp INNER JOIN cat_articulos a ON a.id = rp.articulo_id
WHERE rp.recepcion_id=@id ORDER BY rp.renglon", cn)
                cmd.Parameters.AddWithValue("@id", CInt(rid))
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        Dim cant As Decimal = rd.GetDecimal(0), pm As Decimal = rd.GetDecimal(1),
                            im As Decimal = rd.GetDecimal(2), costoMer As Decimal = rd.GetDecimal(3),
                            pt As Decimal = rd.GetDecimal(4)
                        ' Un producto recibido, un renglon: el valor de la mercancia que se mando,
                        ' la maquila por unidad, los kilos y el total a cobrar por producto.
                        partidas.Add(Fila(
                            {"producto", rd.GetString(7)},
                            {"codigo", rd.GetString(6)},
                            {"presentacion", rd.GetString(5)},
                            {"valor_mercancia", FormatoPos.Moneda(costoMer)},
                            {"precio_maquila", FormatoPos.Moneda(pm)},
                            {"kilos", FormatoPos.CantidadPrecisa(cant)},
                            {"total_maquila", FormatoPos.Moneda(im)},
                            {"costo_total", FormatoPos.Moneda(costoMer + im)},
                            {"costo_unitario", FormatoPos.Moneda(pt)},
                            {"inventario", FormatoPos.Moneda(pt * cant)}))
                        renglones0 += 1
                    End While
                End Using
            End Using
            ' Without maq_recepciones_productos rows, a single partida is built from the
            ' header values, so every recepcion yields at least one partida.
            If renglones0 = 0 Then
                partidas.Add(Fila(
                    {"producto", articulo},
                    {"codigo", codigoArt},
                    {"presentacion", presentacion},
                    {"valor_mercancia", FormatoPos.Moneda(costoMat)},
                    {"precio_maquila", FormatoPos.Moneda(costoUnit)},
                    {"kilos", FormatoPos.CantidadPrecisa(cantidad)},
                    {"total_maquila", FormatoPos.Moneda(importeMaq)},
                    {"costo_total", FormatoPos.Moneda(costoMat + importeMaq)},
                    {"costo_unitario", FormatoPos.Moneda(costoPt)},
                    {"inventario", FormatoPos.Moneda(costoPt * cantidad)}))
            End If
            ' Todos los insumos que consume la recepcion.
            Using cmd As New NpgsqlCommand(
                "SELECT d.codigo_insumo, d.descripcion_insumo, d.cantidad_declarada, COALESCE(u.codigo,''), d.costo_unitario, d.importe,
       COALESCE(NULLIF(ap.nombre_corto,''), ap.descripcion, '')
FROM maq_recepciones_detalle d LEFT JOIN cat_unidades_medida u ON u.id = d.unidad_id
LEFT JOIN cat_articulos ap ON ap.id = d.producto_articulo_id
WHERE d.recepcion_id=@id ORDER BY d.renglon", cn)
                cmd.Parameters.AddWithValue("@id", CInt(rid))
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        consumo.Add(Fila(
                            {"codigo", rd.GetString(0)},
                            {"insumo", rd.GetString(1)},
                            {"cantidad", FormatoPos.CantidadPrecisa(rd.GetDecimal(2))},
                            {"unidad", rd.GetString(3)},
                            {"costo", FormatoPos.Moneda(rd.GetDecimal(4))},
                            {"importe", FormatoPos.Moneda(rd.GetDecimal(5))},
                            {"para_producto", rd.GetString(6)}))
                    End While
                End Using
            End Using
            primera = False
        Next
        '3) El encabezado con su sucursal, el titulo y el folio
        LlenarEmisor(cn, o, sucursalId)
        ' costo_total leaves out IVA and total_cxp leaves out the material cost. Materials
        ' 1000, maquila 500 and IVA 80 give costo_total 1500 and total_cxp 580.
        Dim costoTotal = totCosto + totMaq
        Dim totCxp = totMaq + totIva
        d("titulo_recibo") = "RECEPCIÓN DE MAQUILA"
        ' One id gives "R-7". Two to four ids are listed, as "R-7, R-9, R-12". More than four
        ' print the first and last in the order given, as "R-7 a R-30", without sorting.
        d("folio") = If(ids.Count = 1, "R-" & ids(0).ToString(),
                        If(ids.Count > 4, "R-" & ids(0).ToString() & " a R-" & ids(ids.Count - 1).ToString(),
                           String.Join(", ", ids.Select(Function(i) "R-" & i.ToString()))))
        d("fecha") = fecha.ToString(FormatoPos.FormatoFecha)
        ' Unlike the collection receipt, the hour always prints here, even at 00:00.
        d("hora") = fecha.ToString("HH:mm")
        d("contraparte_etiqueta") = "Maquilador"
        d("estatus") = If(cancelada, "*** CONTIENE RECEPCIONES CANCELADAS ***", "")
        ' El costo de la mercancia que se mando, maquila, IVA y total de cada producto recibido.
        d("kilos") = FormatoPos.CantidadPrecisa(totKg) ' total de kilos que trajo el maquilador.
        d("valor_mercancia") = FormatoPos.Moneda(totCosto) ' la mercancia que se le envio.
        ' Unit price and unit cost are shown at document level only when there is exactly one
        ' partida. Otherwise they are empty.
        d("precio_maquila") = If(partidas.Count = 1, partidas(0)("precio_maquila"), "")
        d("total_maquila") = FormatoPos.Moneda(totMaq) ' precio por kg x kilos que trajo.
        d("iva_maquila") = FormatoPos.Moneda(totIva)
        d("total_cxp") = FormatoPos.Moneda(totCxp) ' lo que se le queda a deber al maquilador.
        d("costo_total") = FormatoPos.Moneda(costoTotal) ' costo de la mercancia + maquila.
        d("costo_unitario") = If(partidas.Count = 1, partidas(0)("costo_unitario"), "")
        d("inventario") = FormatoPos.Moneda(totInv) ' lo que hay que meter al inventario.
        d("importe_letra") = GenerarPdfCfdi.ImporteConLetra(Math.Abs(totCxp).ToString(CultureInfo.InvariantCulture), "MXN")
        '4) Las firmas: quien recibe, quien inventaria y el maquilador.
        d("recibe") = "Recibió" & vbLf & d("usuario")
        d("inventaria") = "Inventarió"
        d("firma_maquilador") = "Maquilador" & vbLf & d("maquilador")
        ' The receipt total is costo_total (materials + maquila), while importe_letra spells
        ' out total_cxp.
        d("total") = d("costo_total")
        o.Listas("partidas") = partidas
        o.Listas("consumo") = consumo
        Return o
    End Function

#End Region

#Region " MINUTAS, REUNIONES Y ACTAS DE R.H."

    ''' <summary>Lee al trabajador de la minuta y regresa su sucursal y su fecha de ingreso.</summary>
    Private Function LeerTrabajador(cn As NpgsqlConnection, empleadoId As Integer, c As Dictionary(Of String, String),
                                    ByRef sucursalId As Integer, ByRef ingreso As Date?) As Boolean
        ' An employee with a NULL branch passes the branch filter and gets sucursalId 0.
        ' Returns False, touching no fields, when the employee is missing or not visible.
        Using cmd As New NpgsqlCommand(
            "SELECT TRIM(COALESCE(e.nombre,'') || ' ' || COALESCE(e.apellido,'')), COALESCE(e.numero_empleado::text,''), " &
            "COALESCE(p.descripcion, NULLIF(e.puesto,''), ''), COALESCE(s.nombre,''), e.fecha_ingreso, " &
            "COALESCE(e.rfc::text,''), COALESCE(e.nss::text,''), COALESCE(e.curp::text,''), COALESCE(e.sucursal_id,0) " &
            "FROM nom_empleados e LEFT JOIN sis_sucursales s ON s.id = e.sucursal_id " &
            "LEFT JOIN nom_puestos p ON p.id = e.puesto_id WHERE e.id=@e" & FiltroSucursalConNulo("e.sucursal_id"), cn)
            cmd.Parameters.AddWithValue("@e", empleadoId)
            Using rd = cmd.ExecuteReader()
                If Not rd.Read() Then Return False
                c("empleado") = rd.GetString(0)
                c("numero_empleado") = rd.GetString(1)
                c("puesto") = rd.GetString(2)
                c("centro_trabajo") = rd.GetString(3)
                ingreso = If(rd.IsDBNull(4), CType(Nothing, Date?), rd.GetDateTime(4))
                c("fecha_ingreso") = If(ingreso Is Nothing, "", ingreso.Value.ToString(FormatoPos.FormatoFecha))
                c("empleado_rfc") = rd.GetString(5)
                c("nss") = rd.GetString(6)
                c("curp") = rd.GetString(7)
                sucursalId = rd.GetInt32(8)
            End Using
        End Using
        Return True
    End Function

    ''' <summary>Arma la minuta, la reunion o el acta de R.H. que ya se leyo.</summary>
    Public Function ArmarMinuta(cn As NpgsqlConnection, m As RhMinutaDTO) As OrigenDatosDocumentoPos.OrigenDatosDocumento
        If m Is Nothing Then Return Nothing
        ' A Nothing type is treated as REUNION. Only the exact trimmed text "ACTA
        ' ADMINISTRATIVA", in any case, is an acta.
        Dim tipo = If(m.Tipo, "REUNION").Trim().ToUpperInvariant()
        Dim esActa = (tipo = "ACTA ADMINISTRATIVA")
        Dim cod = If(esActa, "ACTA_ADMINISTRATIVA", "MINUTA")
        Dim o As New OrigenDatosDocumentoPos.OrigenDatosDocumento With {.DocumentoId = m.Id, .TipoCodigo = cod, .Familia = cod}
        Dim d = o.Campos
        Dim sucursalId = 0, ingreso As Date? = Nothing
        ' An employee who is not visible returns Nothing before any emisor data is read.
        If Not LeerTrabajador(cn, m.EmpleadoId, d, sucursalId, ingreso) Then Return Nothing
        LlenarEmisor(cn, o, sucursalId)
        ' An unset date (Date.MinValue) prints as today.
        Dim fecha = If(m.Fecha = Date.MinValue, Date.Today, m.Fecha)
        d("tipo") = If(esActa, "ACTA ADMINISTRATIVA", "MINUTA DE " & tipo)
        d("titulo_minuta") = d("tipo")
        d("tipo_minuta") = tipo
        'Sin guardar todavia, la minuta no tiene numero y se asigna al guardar.
        d("folio") = If(m.Id > 0, m.Id.ToString(), "se asigna al guardar")
        d("fecha") = fecha.ToString(FormatoPos.FormatoFecha)
        ' Builds a Date from the ticks just so the time can be formatted as HH:mm.
        d("hora") = If(m.Hora Is Nothing, "", New Date(m.Hora.Value.Ticks).ToString("HH:mm"))
        d("antiguedad") = FormatoVacacionesPos.AntiguedadAl(ingreso, fecha)
        d("lugar") = If(m.Lugar, "").Trim()
        d("levanta") = If(Sesion.NombreUsuarioActual, "")
        d("usuario") = d("levanta")
        d("asunto") = If(m.Asunto, "").Trim()
        d("asistentes") = If(m.Asistentes, "").Trim()
        d("antecedentes") = If(m.Antecedentes, "").Trim()
        d("desarrollo") = If(m.Desarrollo, "").Trim()
        d("acuerdos") = If(m.Acuerdos, "").Trim()
        d("compromiso") = If(m.CompromisoFecha Is Nothing, "", m.CompromisoFecha.Value.ToString(FormatoPos.FormatoFecha))
        d("firmada") = If(m.Firmada, "Sí", "No")
        Return o
    End Function

#End Region

#Region " VOCABULARIO PARA EL DISENADOR"

    ''' <summary>Los datos que puede llevar la plantilla de cada familia del disenador de
    ''' recibos, con lo que <paramref name="familia"/> imprime. Cada recibo trae su propio
    ''' universo para que se arme la plantilla completa desde ahi: las listas (percepciones y
    ''' deducciones, los cargos que se pagaron, los renglones de cada maquila, las formas de
    ''' pago) van con su {#lista}; el resto, al nivel del documento.</summary>
    Public Function Vocabulario(familia As String) As List(Of OrigenDatosDocumentoPos.CampoVocabularioDTO)
        Dim lista As New List(Of OrigenDatosDocumentoPos.CampoVocabularioDTO)
        Dim A = Sub(grupo As String, nombre As String, que As String)
                    lista.Add(New OrigenDatosDocumentoPos.CampoVocabularioDTO With {.Grupo = grupo, .Nombre = nombre, .Descripcion = que})
                End Sub
        '1) Lo que trae la empresa y el recibo.
        A("Empresa", "empresa", "Razón social de la empresa")
        A("Empresa", "rfc", "RFC de la empresa")
        A("Empresa", "sucursal", "Sucursal (vacía si se llama igual que la empresa)")
        A("Empresa", "domicilio", "Domicilio de la sucursal")
        A("Empresa", "telefono", "Teléfono de la sucursal")
        A("Empresa", "correo_empresa", "Correo de la empresa")
        A("Empresa", "web_empresa", "Página web de la empresa")
        A("Documento", "tipo", "Título del papel (RECIBO DE NÓMINA, RECIBO DE COBRO, ACTA ADMINISTRATIVA...)")
        A("Documento", "folio", "Folio")
        A("Documento", "fecha", "Fecha dd/MM/aaaa")
        A("Documento", "impreso", "Cuándo se imprime (dd/MM/aaaa HH:mm)")
        A("Documento", "impreso_por", "Quién imprime")
        A("Documento", "estatus", "Leyenda de cancelado (vacía si está vigente)")
        '2) Los datos del trabajador, que comparten varias familias.
        Dim trab = Sub()
                       A("Trabajador", "empleado", "Nombre del trabajador")
                       A("Trabajador", "numero_empleado", "No. de empleado")
                       A("Trabajador", "puesto", "Puesto")
                       A("Trabajador", "centro_trabajo", "Centro de trabajo (sucursal)")
                       A("Trabajador", "empleado_rfc", "RFC del trabajador")
                       A("Trabajador", "curp", "CURP")
                       A("Trabajador", "nss", "Número de seguridad social")
                   End Sub
        ' A Nothing or unknown family gets only the company and document fields. Each name
        ' listed here must match a key set by the matching Armar function, or the designer
        ' offers a field that never fills.
        Select Case (If(familia, "")).ToUpperInvariant()
            Case "RECIBO_NOMINA"
                '3) El recibo de nomina: los datos de la prenomina, las percepciones y deducciones
                '   y los renglones que se le imprimen.
                trab()
                A("Nómina", "prenomina", "Número de prenómina")
                A("Nómina", "periodo", "Del … al …")
                A("Nómina", "fecha_inicio", "Inicio del periodo")
                A("Nómina", "fecha_fin", "Fin del periodo")
                A("Nómina", "tipo_pago", "Tipo de pago (semanal, quincenal...)")
                A("Nómina", "asistencia", "N días, N faltas, N retardos")
                A("Nómina", "dias_trabajados", "Días trabajados")
                A("Nómina", "faltas", "Faltas")
                A("Nómina", "retardos", "Retardos")
                A("Nómina", "sueldo_base", "Sueldo del periodo")
                A("Nómina", "total_percepciones", "Total de percepciones")
                A("Nómina", "total_deducciones", "Total de deducciones")
                A("Nómina", "neto", "Neto a pagar")
                A("Nómina", "importe_letra", "El neto con letra")
                A("Nómina", "uuid", "UUID del CFDI si ya se timbró")
                A("Nómina", "leyenda_fiscal", "«CFDI timbrado - UUID…» o «Documento interno: aún no tiene CFDI»")
                A("{#renglones_nomina}", "percepcion", "Concepto de percepción (lado izquierdo)")
                A("{#renglones_nomina}", "importe_percepcion", "Su importe, con $")
                A("{#renglones_nomina}", "deduccion", "Concepto de deducción (lado derecho)")
                A("{#renglones_nomina}", "importe_deduccion", "Su importe, con $")
                A("{#percepciones} / {#deducciones}", "concepto", "Concepto (en una tabla por lista)")
                A("{#percepciones} / {#deducciones}", "importe", "Importe sin $")
                A("{#percepciones} / {#deducciones}", "observacion", "Observación del concepto")
            Case "VACACIONES"
                '4) La constancia de las vacaciones, el año de servicio y los dias del trabajador,
                '   el saldo que le queda y la leyenda de pagadas o gozadas.
                trab()
                A("Vacaciones", "titulo_vacaciones", "CONSTANCIA Y PAGO / AUTORIZACIÓN DE VACACIONES")
                A("Vacaciones", "fecha_ingreso", "Fecha de ingreso")
                A("Vacaciones", "antiguedad", "Antigüedad al inicio del periodo")
                A("Vacaciones", "anio_servicio", "Año de servicio (3º)")
                A("Vacaciones", "dias_corresponden", "Días que le corresponden (tabla de la empresa o ley)")
                A("Vacaciones", "del", "Inicio del periodo")
                A("Vacaciones", "al", "Fin del periodo")
                A("Vacaciones", "periodo", "Del … al …")
                A("Vacaciones", "dias", "Días del registro")
                A("Vacaciones", "tipo_vacacion", "Tipo (GOZADAS / PAGADAS)")
                A("Vacaciones", "reincorpora", "Fecha en que se reincorpora")
                A("Vacaciones", "importe", "Importe registrado")
                A("Vacaciones", "saldo_dias", "Saldo de días a hoy (si RH lleva los periodos)")
                A("Vacaciones", "observaciones", "Observaciones del registro")
                A("Vacaciones", "leyenda_periodo", "«Días de vacaciones PAGADOS…» / «…a DISFRUTAR»")
                A("Vacaciones", "conformidad", "El párrafo de conformidad (varía si es pagada o gozada)")
                A("Vacaciones", "autoriza", "Quien imprime (autoriza)")
            Case "RECIBO_COBRO", "RECIBO_PAGO"
                '5) Los datos del recibo de cobranza o pago a proveedor:
                '   el cliente o proveedor, el total y su letra, las formas de pago, el saldo actual
                '   de su cuenta y los cargos a los que se aplicó el documento.
                A("Recibo", "titulo_recibo", "RECIBO DE COBRO / COMPROBANTE DE PAGO A PROVEEDOR / el nombre del tipo")
                A("Recibo", "hora", "Hora")
                A("Recibo", "usuario", "Quién atendió")
                A("Recibo", "sobre", "Documento sobre el que cae (bonificación, cheque devuelto)")
                A("Recibo", "concepto", "Concepto u observaciones")
                A("Recibo", "total", "Importe del documento")
                A("Recibo", "total_etiqueta", "Total cobrado / Total pagado / Importe")
                A("Recibo", "total_recibo", "El importe, vacío en un documento en cero (cheque devuelto sin comisión)")
                A("Recibo", "moneda", "Moneda")
                A("Recibo", "importe_letra", "El importe con letra")
                A("Recibo", "cobrado", "Suma de las formas de pago")
                A("Recibo", "credito_por_aplicar", "Anticipo: el crédito que falta por usar")
                A("Recibo", "saldo_actual", "Saldo de hoy del cliente o proveedor")
                A("Recibo", "aplicado_etiqueta", "Pagado / Aplicado")
                A("Recibo", "firma", "«Recibí / Firma de conformidad» y el nombre, en dos renglones (vacía en un cobro de cliente)")
                A("Recibo", "agradecimiento", "«Gracias por su pago» (solo en el cobro de cliente)")
                A("Contraparte", "contraparte_etiqueta", "Cliente o Proveedor")
                A("Contraparte", "cliente", "Nombre del cliente o proveedor")
                A("Contraparte", "contraparte_codigo", "Clave")
                A("Contraparte", "contraparte_razon_social", "Razón social")
                A("Contraparte", "contraparte_rfc", "RFC")
                A("Contraparte", "contraparte_domicilio", "Domicilio")
                A("Contraparte", "contraparte_cp", "C.P.")
                A("Contraparte", "contraparte_telefono", "Teléfono")
                A("Contraparte", "contraparte_correo", "Correo")
                A("{#aplicaciones}", "tipo_documento", "Tipo del documento pagado")
                A("{#aplicaciones}", "documento", "Folio del documento pagado")
                A("{#aplicaciones}", "fecha", "Su fecha")
                A("{#aplicaciones}", "saldo_anterior", "Saldo antes de este pago")
                A("{#aplicaciones}", "importe", "Lo que este pago le aplicó")
                A("{#aplicaciones}", "saldo_nuevo", "Saldo después de este pago")
                A("{#pagos}", "formapago", "Forma de pago")
                A("{#pagos}", "importe", "Importe")
                A("{#pagos}", "referencia", "Referencia")
            Case "RECEPCION_MAQUILA"
                '6) La recepcion de maquila: el producto que se trajo, los kilos y el importe, y los
                '   materiales que se consumieron.
                A("Recepción", "titulo_recibo", "RECEPCIÓN DE MAQUILA")
                A("Recepción", "hora", "Hora")
                A("Recepción", "usuario", "Quién recibió")
                A("Recepción", "producto", "Producto que trajo el maquilador")
                A("Recepción", "codigo_producto", "Clave del producto")
                A("Recepción", "presentacion", "Presentación (granel, empaquetado 1 kg...)")
                A("Recepción", "unidad", "Unidad de lo recibido")
                A("Recepción", "kilos", "Kilos (cantidad) que trajo")
                A("Recepción", "valor_mercancia", "Valor de la mercancía que se mandó (a costo)")
                A("Recepción", "precio_maquila", "Precio de maquila por unidad")
                A("Recepción", "total_maquila", "Precio de maquila × kilos que trajo")
                A("Recepción", "iva_maquila", "IVA de la maquila (va a la cuenta por pagar, no al costo)")
                A("Recepción", "total_cxp", "Lo que se le queda debiendo al maquilador (maquila + IVA)")
                A("Recepción", "costo_total", "Valor de la mercancía + total de maquila")
                A("Recepción", "costo_unitario", "Costo por unidad del producto terminado")
                A("Recepción", "inventario", "Lo que entra al inventario (costo unitario × kilos)")
                A("Recepción", "almacen_maquila", "Almacén del maquilador")
                A("Recepción", "almacen_destino", "Almacén donde entra el producto")
                A("Recepción", "documento_cxp", "Folio de la cuenta por pagar generada")
                A("Recepción", "importe_letra", "El total a pagar con letra")
                A("Recepción", "recibe", "«Recibió» y el nombre, en dos renglones")
                A("Recepción", "inventaria", "«Inventarió», para firmar")
                A("Recepción", "firma_maquilador", "«Maquilador» y su nombre, para que firme de conformidad")
                A("Recepción", "observaciones", "Observaciones")
                A("Contraparte", "contraparte_etiqueta", "Maquilador")
                A("Contraparte", "maquilador", "Nombre del maquilador")
                A("Contraparte", "contraparte_codigo", "Clave")
                A("Contraparte", "contraparte_razon_social", "Razón social")
                A("Contraparte", "contraparte_rfc", "RFC")
                A("Contraparte", "contraparte_domicilio", "Domicilio")
                A("Contraparte", "contraparte_cp", "C.P.")
                A("Contraparte", "contraparte_telefono", "Teléfono")
                A("Contraparte", "contraparte_correo", "Correo")
                A("{#partidas}", "producto", "Producto")
                A("{#partidas}", "codigo", "Clave")
                A("{#partidas}", "presentacion", "Presentación")
                A("{#partidas}", "valor_mercancia", "Valor de la mercancía")
                A("{#partidas}", "precio_maquila", "Precio de maquila")
                A("{#partidas}", "kilos", "Kilos que trajo")
                A("{#partidas}", "total_maquila", "Total de maquila")
                A("{#partidas}", "costo_total", "Costo total")
                A("{#partidas}", "costo_unitario", "Costo por unidad")
                A("{#partidas}", "inventario", "Inventario")
                A("{#consumo}", "codigo", "Clave del material enviado")
                A("{#consumo}", "insumo", "Material enviado")
                A("{#consumo}", "cantidad", "Cantidad consumida")
                A("{#consumo}", "unidad", "Unidad")
                A("{#consumo}", "costo", "Costo unitario")
                A("{#consumo}", "importe", "Importe")
            Case "MINUTA", "ACTA_ADMINISTRATIVA"
                '7) La minuta o acta: el asunto, los que intervienen, cuándo y dónde se levanta
                '   y los acuerdos.
                trab()
                A("Minuta", "titulo_minuta", "ACTA ADMINISTRATIVA / MINUTA DE REUNION...")
                A("Minuta", "tipo_minuta", "REUNION, ENTREVISTA, CONCILIACION, ACTA ADMINISTRATIVA")
                A("Minuta", "fecha_ingreso", "Fecha de ingreso del trabajador")
                A("Minuta", "antiguedad", "Antigüedad a la fecha de la minuta")
                A("Minuta", "hora", "Hora")
                A("Minuta", "lugar", "Lugar")
                A("Minuta", "levanta", "Quién la levanta (quien imprime)")
                A("Minuta", "asunto", "Asunto")
                A("Minuta", "asistentes", "Quiénes intervienen")
                A("Minuta", "antecedentes", "Antecedentes")
                A("Minuta", "desarrollo", "Desarrollo / hechos")
                A("Minuta", "acuerdos", "Acuerdos")
                A("Minuta", "compromiso", "Fecha de cumplimiento")
        End Select
        Return lista
    End Function

#End Region

End Module
