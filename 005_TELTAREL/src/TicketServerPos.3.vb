' Builds three plain-text tickets for a point-of-sale printer: a promissory note for a cash-count
' shortfall, a promissory note for a sale on credit, and the receipt for opening a cash drawer.
' Each builder opens its own PostgreSQL connection and reads one session or document row. It then
' builds a default text with StringBuilder and the width helpers Separador, ColumnaDobleAlineada
' and AjustarAlAncho, and also fills a case-insensitive dictionary of named fields. If
' PlantillaTicketPos.Obtener returns a template for the active company, that template is rendered
' with the fields in place of the default text. BeneficiarioPagare and LugarDeExpedicion run on
' the caller's already-open connection. CorteConFaltante and the shortfall note make the same
' CorteTicketConfigPos.LlevaPagare check, so a caller can ask first and build only when a note
' applies.
Imports Npgsql

Partial Module TicketServerPos

#Region "Pagare del faltante de corte de caja"

    ''' <summary>
    ''' Nombre a colocar en el pagare de faltante. Orden de prioridad:
    '''  1) La columna <c>pagare_beneficiario</c> de la caja (<c>cat_cajas</c>).
    '''  2) El representante legal (o nombre) de la empresa de la sucursal
    '''     (<c>tes_empresas</c> + <c>sis_sucursales</c>).
    '''  3) Fallback neutro: el nombre de la sucursal.
    ''' </summary>
    Public Function BeneficiarioPagare(cn As NpgsqlConnection,
                                       cajaId As Integer?,
                                       sucursalId As Integer,
                                       sucursalNombre As String) As String
        ' Nothing or a non-positive id skips the register lookup. A NULL, blank or whitespace-only
        ' column also falls through to the company query, so an empty beneficiary is never
        ' returned from this step.
        If cajaId.HasValue AndAlso cajaId.Value > 0 Then
            Using cmd As New NpgsqlCommand(
                "SELECT pagare_beneficiario FROM cat_cajas WHERE id=@c", cn)
                cmd.Parameters.AddWithValue("@c", cajaId.Value)
                Dim v = cmd.ExecuteScalar()
                If v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso
                   Not String.IsNullOrWhiteSpace(v.ToString) Then Return v.ToString.Trim()
            End Using
        End If
        ' NULLIF(TRIM(...),'') turns a blank legal representative into NULL so COALESCE falls back
        ' to the company name. If the branch has no matching company row, ExecuteScalar gives
        ' Nothing and the branch name is used.
        Using cmd As New NpgsqlCommand(
            "SELECT COALESCE(NULLIF(TRIM(e.representante_legal),''), e.nombre) " &
            "FROM tes_empresas e INNER JOIN sis_sucursales s ON s.empresa_id = e.id WHERE s.id=@s", cn)
            cmd.Parameters.AddWithValue("@s", sucursalId)
            Dim v = cmd.ExecuteScalar()
            If v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso Not String.IsNullOrWhiteSpace(v.ToString) Then Return v.ToString.Trim()
        End Using
        ' Last resort, returned exactly as the caller passed it, without trimming.
        Return sucursalNombre
    End Function

    ''' <summary>Lugar de expedicion: 'ciudad, estado' de la empresa (si existe el
    ''' campo), de lo contrario el nombre de la sucursal.</summary>
    Private Function LugarDeExpedicion(cn As NpgsqlConnection, sucursalId As Integer,
                                       sucursalNombre As String) As String
        ' Both columns are coalesced to '' so GetString never meets NULL, and an empty string
        ' marks a missing value. Example: city "Puebla" with a blank state returns "Puebla"; both
        ' filled returns "Puebla, Puebla".
        Using cmd As New NpgsqlCommand(
            "SELECT COALESCE(NULLIF(TRIM(e.ciudad),''),''), COALESCE(NULLIF(TRIM(e.estado),''),'') " &
            "FROM tes_empresas e INNER JOIN sis_sucursales s ON s.empresa_id = e.id WHERE s.id=@s", cn)
            cmd.Parameters.AddWithValue("@s", sucursalId)
            Using dr = cmd.ExecuteReader()
                ' With no company row, or with both fields empty, control reaches the branch-name
                ' fallback.
                If dr.Read() Then
                    Dim ciudad = dr.GetString(0), estado = dr.GetString(1)
                    If ciudad <> "" AndAlso estado <> "" Then Return ciudad & ", " & estado
                    If ciudad <> "" Then Return ciudad
                    If estado <> "" Then Return estado
                End If
            End Using
        End Using
        Return sucursalNombre
    End Function

    ''' <summary>
    ''' Indica si el corte auditado de la sesion dejo faltante. Un faltante que no
    ''' rebasa el faltante permitido de la sucursal NO lleva pagare.
    ''' </summary>
    Public Function CorteConFaltante(cajaSesionId As Long) As Boolean
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            ' The audited difference wins over the difference recorded at closing, and 0 is used
            ' if both are NULL.
            Using cmd As New NpgsqlCommand(
                "SELECT COALESCE(diferencia_auditada, diferencia, 0) FROM ven_caja_sesiones " &
                "WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", cajaSesionId)
                Dim v = cmd.ExecuteScalar
                ' A session id that matches no row counts as having no shortfall instead of
                ' throwing.
                If v Is Nothing OrElse IsDBNull(v) Then Return False
                ' A negative difference is a shortfall, so the sign is flipped: -150 becomes 150
                ' and is compared with the allowed shortfall, the first item of DeSesion. A
                ' positive difference becomes a negative amount, and LlevaPagare alone decides
                ' that case.
                Return CorteTicketConfigPos.LlevaPagare(-Convert.ToDecimal(v), CorteTicketConfigPos.DeSesion(cn, cajaSesionId).Item1)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Pagare del faltante de un corte de caja, al ancho del ticket de la caja.
    ''' El monto es el faltante de la diferencia auditada del corte; si no rebasa
    ''' el faltante permitido de la sucursal, no hay pagare.
    ''' </summary>
    Public Function ConstruirTextoPagareFaltante(cajaSesionId As Long,
                                                 Optional cajaId As Integer? = Nothing) As String
        ' Opens a width scope taken from the session's cash register, and the width helpers and
        ' AnchoTicket used below lay out the text inside it. The scope ends with this Using block,
        ' after both return paths.
        Using AlcanceAncho(AnchoDeCajaSesion(cajaSesionId))
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion
                cn.Open()
                Dim sucursalId As Integer, sucursal As String, caja As String, cajero As String
                Dim apertura As DateTime, cierre As DateTime?, diferencia As Decimal
                ' Register linked to the session. When present it takes priority over the cajaId
                ' argument when choosing the beneficiary.
                Dim cajaDeTurno As Integer? = Nothing
                Using cmd As New NpgsqlCommand(
                    "SELECT cs.sucursal_id, s.nombre, CASE WHEN c.id IS NULL THEN '--' ELSE CONCAT(c.codigo,' - ',c.descripcion) END, " &
                    "ua.nombre, cs.fecha_apertura, cs.fecha_cierre, COALESCE(cs.diferencia_auditada, cs.diferencia, 0), cs.caja_id " &
                    "FROM ven_caja_sesiones cs INNER JOIN sis_sucursales s ON s.id = cs.sucursal_id " &
                    "INNER JOIN sis_usuarios ua ON ua.id = cs.usuario_apertura_id " &
                    "LEFT JOIN cat_cajas c ON c.id = cs.caja_id WHERE cs.id=@id", cn)
                    cmd.Parameters.AddWithValue("@id", cajaSesionId)
                    Using dr = cmd.ExecuteReader()
                        ' An unknown session throws instead of printing an empty note.
                        If Not dr.Read() Then Throw New InvalidOperationException("Sesion de caja no encontrada: " & cajaSesionId)
                        sucursalId = dr.GetInt32(0)
                        sucursal = dr.GetString(1)
                        caja = dr.GetString(2)
                        cajero = dr.GetString(3)
                        apertura = dr.GetDateTime(4)
                        ' An open session has no closing time, and the note then uses the current
                        ' time.
                        cierre = If(Not dr.IsDBNull(5), dr.GetDateTime(5), CType(Nothing, DateTime?))
                        diferencia = dr.GetDecimal(6)
                        If Not dr.IsDBNull(7) Then cajaDeTurno = dr.GetInt32(7)
                    End Using
                End Using

                ' Only a negative difference produces an amount: -250.50 becomes 250.50. A surplus
                ' or an exact count becomes 0 and throws below.
                Dim faltante As Decimal = If(diferencia < 0, -diferencia, 0D)
                If faltante <= 0 Then
                    Throw New InvalidOperationException("Ese corte no tuvo faltante: no hay pagare que firmar.")
                End If

                ' Same allowed-shortfall source and same LlevaPagare rule as CorteConFaltante, so
                ' both agree on whether a note applies.
                Dim faltantePermitido As Decimal = CorteTicketConfigPos.DeSesion(cn, cajaSesionId).Item1
                If Not CorteTicketConfigPos.LlevaPagare(faltante, faltantePermitido) Then
                    Throw New InvalidOperationException(
                        "El faltante de $ " & FormatoPos.Moneda(faltante) &
                        " es menor al faltante permitido de la sucursal ($ " & FormatoPos.Moneda(faltantePermitido) & "): no lleva pagare.")
                End If

                ' The session's own register comes first; the cajaId parameter is used only when
                ' the session has none.
                Dim beneficiario As String = BeneficiarioPagare(cn, If(cajaDeTurno, cajaId), sucursalId, sucursal)
                Dim lugar As String = LugarDeExpedicion(cn, sucursalId, sucursal)
                Dim fechaRef As DateTime = If(cierre, DateTime.Now)
                ' MesesDelAno is indexed with Month - 1, so it must be zero-based with twelve
                ' entries. Day 5 of month 3 gives "<lugar>, a 5 de <entry 2> de <year>."
                Dim fechaLarga As String = lugar & ", a " & fechaRef.Day.ToString() & " de " & MesesDelAno(fechaRef.Month - 1) & " de " & fechaRef.Year.ToString() & "."

                ' Plantilla .txt configurable; si no existe, se conserva el texto
                ' por defecto.
                Dim sb As New Text.StringBuilder()
                sb.AppendLine(sucursal.ToUpperInvariant())
                sb.AppendLine(Separador("="c))
                sb.AppendLine("PAGARE")
                sb.AppendLine(Separador("="c))
                sb.AppendLine(ColumnaDobleAlineada("Bueno por:", "$ " & FormatoPos.Moneda(faltante)))
                sb.AppendLine(Separador("-"c))
                sb.AppendLine(fechaLarga)
                sb.AppendLine("")
                sb.AppendLine("Debo y pagare incondicionalmente a la orden de:")
                sb.AppendLine("")
                sb.AppendLine(beneficiario.ToUpperInvariant())
                sb.AppendLine("")
                sb.AppendLine("la cantidad de:")
                sb.AppendLine("")
                ' Amount written out in words with the PESOS currency word and the M.N. suffix,
                ' the text legally tied to the numeric "Bueno por" line.
                sb.AppendLine(CantidadConLetraPos.Pesos(faltante, "PESOS", "M.N."))
                sb.AppendLine("")
                sb.AppendLine("pagadera A LA VISTA, por concepto del FALTANTE resultante del corte de la caja " & caja & "," &
                              " turno del " & apertura.ToString("dd/MM/yyyy HH:mm") & " al " & fechaRef.ToString("dd/MM/yyyy HH:mm") & ".")
                sb.AppendLine("")
                sb.AppendLine("Valor recibido a mi entera satisfaccion.")
                sb.AppendLine(Separador("-"c))
                sb.AppendLine("Deudor (segun el sistema):")
                sb.AppendLine(cajero.ToUpperInvariant())
                sb.AppendLine("")
                sb.AppendLine("")
                ' The signature line is two characters narrower than the ticket but never shorter
                ' than 20 characters.
                sb.AppendLine(New String("_"c, Math.Max(20, AnchoTicket - 2)))
                sb.AppendLine("Nombre de puno y letra")
                sb.AppendLine("")
                sb.AppendLine("")
                sb.AppendLine(New String("_"c, Math.Max(20, AnchoTicket - 2)))
                sb.AppendLine("Firma del deudor")
                sb.AppendLine(Separador("="c))
                sb.AppendLine("Corte de caja #" & cajaSesionId & ". Si existe mas de un ejemplar de este pagare, todos amparan LA MISMA deuda.")

                ' Looked up by key and active company. The default text is used only when Nothing
                ' comes back.
                Dim plantilla = PlantillaTicketPos.Obtener("PAGARE_FALTANTE", Sesion.EmpresaActivaId)
                If plantilla IsNot Nothing Then
                    ' Case-insensitive keys let template placeholders match in any letter case.
                    Dim t As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    t("sucursal") = sucursal.ToUpperInvariant()
                    t("bueno_por") = "$ " & FormatoPos.Moneda(faltante)
                    ' Long values are wrapped to the ticket width up front and trailing whitespace
                    ' is trimmed. Short fields such as sucursal, bueno_por and deudor go in
                    ' unwrapped, and separators and signature lines are left to the template.
                    t("fecha_larga") = AjustarAlAncho(fechaLarga).TrimEnd()
                    t("beneficiario") = AjustarAlAncho(beneficiario.ToUpperInvariant()).TrimEnd()
                    t("cantidad_letra") = AjustarAlAncho(CantidadConLetraPos.Pesos(faltante, "PESOS", "M.N.")).TrimEnd()
                    t("concepto") = AjustarAlAncho("pagadera A LA VISTA, por concepto del FALTANTE resultante del corte de la caja " & caja & "," &
                                                   " turno del " & apertura.ToString("dd/MM/yyyy HH:mm") & " al " & fechaRef.ToString("dd/MM/yyyy HH:mm") & ".").TrimEnd()
                    t("deudor") = cajero.ToUpperInvariant()
                    t("corte") = AjustarAlAncho("Corte de caja #" & cajaSesionId & ". Si existe mas de un ejemplar de este pagare, todos amparan LA MISMA deuda.").TrimEnd()
                    ' No repeating blocks are needed for this note, so Nothing is passed for them.
                    Return PlantillaTicketPos.Render(plantilla, t, Nothing)
                End If
                ' The whole default text is wrapped to the ticket width in one pass.
                Return AjustarAlAncho(sb.ToString)
            End Using
        End Using
    End Function

#End Region


    ''' <summary>
    ''' Builds the note for a credit sale. Unlike the other two builders, it opens no width scope
    ''' and returns its default text without AjustarAlAncho. cajaId only affects the choice of
    ''' beneficiary.
    ''' </summary>
    Public Function ConstruirTextoPagare(documentoId As Long, Optional cajaId As Integer? = Nothing) As String
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Dim sb As New Text.StringBuilder()
            Dim sucursal As String, cliente As String, serie As String
            Dim folio As Long, fecha As DateTime, total As Decimal
            Dim clienteId As Integer?, sucursalId As Integer
            Using cmd As New NpgsqlCommand(
                "SELECT s.nombre, COALESCE(c.nombre,'Publico en general'), d.folio, d.serie, d.fecha, d.total, d.cliente_id, d.sucursal_id
FROM ven_documentos d
INNER JOIN sis_sucursales s ON s.id = d.sucursal_id
LEFT JOIN cat_clientes c ON c.id = d.cliente_id
WHERE d.id=@id", cn)
                cmd.Parameters.AddWithValue("@id", documentoId)
                Using dr = cmd.ExecuteReader()
                    If Not dr.Read() Then Throw New InvalidOperationException("Documento no encontrado: " & documentoId)
                    sucursal = dr.GetString(0)
                    cliente = dr.GetString(1)
                    folio = dr.GetInt64(2)
                    serie = dr.GetString(3)
                    fecha = dr.GetDateTime(4)
                    total = dr.GetDecimal(5)
                    clienteId = If(Not dr.IsDBNull(6), dr.GetInt32(6), CType(Nothing, Integer?))
                    sucursalId = dr.GetInt32(7)
                End Using
            End Using
            ' Saldo acumulado a deber del cliente; sin cliente, el total de esta venta.
            Dim saldoAcumulado As Decimal = If(clienteId.HasValue, DocumentosPos.ObtenerSaldoClienteCredito(clienteId.Value, cn), total)
            ' Cargos de la plantilla dinamica del ticket.
            Dim cargos As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            ' Repeating sections for the template, keyed by name. Render receives these along with
            ' the single-value fields.
            Dim bloques As New Dictionary(Of String, List(Of Dictionary(Of String, String)))(StringComparer.OrdinalIgnoreCase)
            ' The list is registered under "documentos" before it is filled, so the rows added in
            ' the loop below are already part of the block.
            Dim bloqueDocs As New List(Of Dictionary(Of String, String)) : bloques("documentos") = bloqueDocs

            ' Beneficiario del pagare segun la caja y la sucursal.
            Dim beneficiario As String = BeneficiarioPagare(cn, cajaId, sucursalId, sucursal)
            ' Series and folio are combined by FolioDocumento, and the same text feeds both the
            ' default ticket and the template field.
            Dim folioRef As String = FolioDocumento.Formatear(serie, folio)
            sb.AppendLine(sucursal.ToUpperInvariant())
            sb.AppendLine(Separador("="c))
            sb.AppendLine("PAGARE")
            sb.AppendLine(Separador("="c))
            sb.AppendLine("Folio ref.: " & folioRef)
            sb.AppendLine("Fecha: " & fecha.ToString("dd/MM/yyyy HH:mm"))
            sb.AppendLine("A nombre de: " & beneficiario)
            sb.AppendLine("Cliente: " & cliente)
            sb.AppendLine(Separador("-"c))
            sb.AppendLine(ColumnaDobleAlineada("Total de esta venta:", total.ToString("N2")))
            sb.AppendLine(ColumnaDobleAlineada("SALDO ACUMULADO A DEBER:", saldoAcumulado.ToString("N2")))
            If clienteId.HasValue Then
                Dim vencido As Decimal, proximo As Decimal
                Const dias As Integer = 7
                Using cmd As New NpgsqlCommand(
                    "SELECT COALESCE(SUM(CASE WHEN COALESCE(d.fecha_vencimiento, d.fecha)::date < CURRENT_DATE THEN d.saldo ELSE 0 END),0), " &
                    "       COALESCE(SUM(CASE WHEN COALESCE(d.fecha_vencimiento, d.fecha)::date >= CURRENT_DATE " &
                    "                          AND COALESCE(d.fecha_vencimiento, d.fecha)::date <= CURRENT_DATE + @dias THEN d.saldo ELSE 0 END),0)  " &
                    " FROM ven_documentos d WHERE d.cliente_id=@c AND d.estatus='ABIERTO' AND d.saldo > 0.005", cn)
                    cmd.Parameters.AddWithValue("@c", clienteId.Value)
                    cmd.Parameters.AddWithValue("@dias", dias)
                    Using dr = cmd.ExecuteReader()
                        ' The aggregate always returns one row. If it somehow did not, both
                        ' amounts stay at their default of 0.
                        If dr.Read() Then
                            vencido = dr.GetDecimal(0)
                            proximo = dr.GetDecimal(1)
                        End If
                    End Using
                End Using
                sb.AppendLine(ColumnaDobleAlineada("VENCIDO:", vencido.ToString("N2")))
                sb.AppendLine(ColumnaDobleAlineada("Proximo a vencer (" & dias & " dias):", proximo.ToString("N2")))
                cargos("vencido") = ColumnaDobleAlineada("VENCIDO:", vencido.ToString("N2"))
                cargos("proximo") = ColumnaDobleAlineada("Proximo a vencer (" & dias & " dias):", proximo.ToString("N2"))
                Dim docsPend As New List(Of (folio As Long, fecha As DateTime, saldo As Decimal))
                Using cmd As New NpgsqlCommand(
                    "SELECT d.folio, COALESCE(d.fecha_vencimiento, d.fecha)::date, d.saldo " &
                    "FROM ven_documentos d JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id " &
                    "WHERE d.cliente_id=@c AND d.estatus='ABIERTO' AND d.saldo > 0.005 " &
                    "AND t.afecta_cxc_cxp AND t.naturaleza='CARGO' " &
                    "ORDER BY 2, d.id", cn)
                    cmd.Parameters.AddWithValue("@c", clienteId.Value)
                    Using dr = cmd.ExecuteReader()
                        While dr.Read()
                            docsPend.Add((dr.GetInt64(0), dr.GetDateTime(1), dr.GetDecimal(2)))
                        End While
                    End Using
                End Using
                If docsPend.Count > 0 Then
                    sb.AppendLine(Separador("-"c))
                    sb.AppendLine("Documentos que debe (" & docsPend.Count & "):")
                    sb.AppendLine(ColumnaDobleAlineada("Folio     Vence", "Saldo"))
                    cargos("docs_raya") = Separador("-"c)
                    ' Title and column header are joined with a line feed into one field, so one
                    ' placeholder prints both lines.
                    cargos("docs_titulo") = "Documentos que debe (" & docsPend.Count & "):" & vbLf & ColumnaDobleAlineada("Folio     Vence", "Saldo")
                    ' At most 12 rows are printed. With 15 pending documents, 12 lines appear and
                    ' then "... y 3 mas".
                    For Each d In docsPend.Take(12)
                        ' The same "before today" cutoff as the overdue sum in SQL.
                        Dim venc As String = If(d.fecha < Date.Today, " VENCIDO", "")
                        ' "#" plus the folio is padded to 10 characters so the due dates line up
                        ' under the "Folio     Vence" header.
                        sb.AppendLine(ColumnaDobleAlineada(("#" & d.folio).PadRight(10) & d.fecha.ToString("dd/MM/yyyy") & venc, d.saldo.ToString("N2")))
                        bloqueDocs.Add(New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {{"linea", ColumnaDobleAlineada(("#" & d.folio).PadRight(10) & d.fecha.ToString("dd/MM/yyyy") & venc, d.saldo.ToString("N2"))}})
                    Next
                    If docsPend.Count > 12 Then
                        sb.AppendLine("... y " & (docsPend.Count - 12) & " mas (estado de cuenta)")
                        cargos("docs_mas") = "... y " & (docsPend.Count - 12) & " mas (estado de cuenta)"
                    End If
                End If
            End If
            sb.AppendLine(Separador("-"c))
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("_______________________________")
            sb.AppendLine("Firma del cliente")
            sb.AppendLine(cliente)
            ' Plantilla .txt configurable; si no existe, se conserva el texto
            ' por defecto.
            Dim plantilla = PlantillaTicketPos.Obtener("PAGARE", Sesion.EmpresaActivaId)
            ' The credit fields were added to cargos earlier, only when there is a customer. Here
            ' the fields common to every sale are added.
            If plantilla IsNot Nothing Then
                cargos("sucursal") = sucursal.ToUpperInvariant()
                cargos("folio") = folioRef
                cargos("fecha") = fecha.ToString("dd/MM/yyyy HH:mm")
                cargos("beneficiario") = beneficiario
                cargos("cliente") = cliente
                cargos("total") = ColumnaDobleAlineada("Total de esta venta:", total.ToString("N2"))
                cargos("saldo") = ColumnaDobleAlineada("SALDO ACUMULADO A DEBER:", saldoAcumulado.ToString("N2"))
                Return PlantillaTicketPos.Render(plantilla, cargos, bloques)
            End If
            ' Returned as built, with no overall wrap to the ticket width.
            Return sb.ToString
        End Using
    End Function

    Public Function ConstruirTextoAperturaCaja(cajaSesionId As Long) As String
        ' Same per-register width scope as the shortfall note, ending with this Using block.
        Using AlcanceAncho(AnchoDeCajaSesion(cajaSesionId))
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion
                cn.Open()
                Dim sb As New Text.StringBuilder()
                ' Cargos logicos nombrados para renderizar plantillas .txt configurables.
                Dim cargos As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                ' usuario is cast to text so GetString can read it, and a NULL apertura_automatica
                ' is treated as false.
                Using cmd As New NpgsqlCommand(
                    "SELECT s.nombre, CASE WHEN c.id IS NULL THEN '--' ELSE CONCAT(c.codigo,' - ',c.descripcion) END, ua.nombre, ua.usuario::text, cs.fecha_apertura, cs.fondo_inicial, COALESCE(cs.apertura_automatica,false)
FROM ven_caja_sesiones cs
INNER JOIN sis_sucursales s ON s.id = cs.sucursal_id
INNER JOIN sis_usuarios ua ON ua.id = cs.usuario_apertura_id
LEFT JOIN cat_cajas c ON c.id = cs.caja_id
WHERE cs.id=@id", cn)
                    cmd.Parameters.AddWithValue("@id", cajaSesionId)
                    Using dr = cmd.ExecuteReader()
                        If Not dr.Read() Then Throw New InvalidOperationException("Sesion de caja no encontrada: " & cajaSesionId)
                        sb.AppendLine(dr.GetString(0).ToUpperInvariant())
                        sb.AppendLine(Separador("="c))
                        sb.AppendLine("APERTURA DE CAJA #" & cajaSesionId)
                        sb.AppendLine(Separador("="c))
                        sb.AppendLine("Caja: " & dr.GetString(1))
                        sb.AppendLine("CAJERO: " & dr.GetString(2).ToUpperInvariant())
                        sb.AppendLine("Usuario: " & dr.GetString(3))
                        sb.AppendLine("Abrio: " & dr.GetDateTime(4).ToString("dd/MM/yyyy HH:mm"))
                        sb.AppendLine(Separador("-"c))
                        sb.AppendLine(ColumnaDobleAlineada("FONDO INICIAL:", dr.GetDecimal(5).ToString("N2")))
                        ' Printed only when the drawer was opened automatically by the system.
                        If dr.GetBoolean(6) Then sb.AppendLine("(Turno abierto solo por el sistema.)")
                        sb.AppendLine(Separador("-"c))
                        sb.AppendLine("")
                        sb.AppendLine("")
                        sb.AppendLine(New String("_"c, Math.Max(20, AnchoTicket - 2)))
                        ' The name is printed here as stored, while the CAJERO line above is
                        ' uppercased. The template gets both forms through cajero and
                        ' cajero_nombre.
                        sb.AppendLine("Recibe el fondo: " & dr.GetString(2))
                        sb.AppendLine("")
                        sb.AppendLine("")
                        sb.AppendLine(New String("_"c, Math.Max(20, AnchoTicket - 2)))
                        sb.AppendLine("Entrega (nombre y firma)")
                        sb.AppendLine(Separador("="c))
                        ' The fields are read from the same reader row before it closes, so they
                        ' match the default text exactly.
                        cargos("sucursal") = dr.GetString(0).ToUpperInvariant()
                        cargos("sesion") = cajaSesionId.ToString()
                        cargos("caja") = dr.GetString(1)
                        cargos("cajero") = dr.GetString(2).ToUpperInvariant()
                        cargos("cajero_nombre") = dr.GetString(2)
                        cargos("usuario") = dr.GetString(3)
                        cargos("abrio") = dr.GetDateTime(4).ToString("dd/MM/yyyy HH:mm")
                        cargos("fondo") = dr.GetDecimal(5).ToString("N2")
                        ' The key is always set, with an empty string for a manual opening, so the
                        ' template has a value for it either way.
                        cargos("automatico") = If(dr.GetBoolean(6), "(Turno abierto solo por el sistema.)", "")
                    End Using
                End Using
                ' Plantilla .txt configurable; si no existe, se conserva el texto por defecto.
                Dim plantilla = PlantillaTicketPos.Obtener("APERTURA_CAJA", Sesion.EmpresaActivaId)
                ' Only when no template exists is the default text wrapped to the width and
                ' returned.
                If plantilla IsNot Nothing Then Return PlantillaTicketPos.Render(plantilla, cargos, Nothing)
                Return AjustarAlAncho(sb.ToString)
            End Using
        End Using
    End Function
End Module
