' Builds the plain-text receipts that this module sends to the point-of-sale printer: treasury
' movements, expenses, sales with their copies and credit promissory note, and the documents tied
' to maquila, production and workshop orders. The treasury builder reads one joined row. It then
' writes a fixed layout into a StringBuilder and fills a case-insensitive placeholder dictionary
' with the same sections. If a template is active for the current company, that template is
' rendered from the dictionary. Otherwise the fixed text is fitted to the ticket width.
' ConstruirTextoGasto and the sale helpers resolve ids or payment facts and then hand off to these
' builders.
Imports System.Text
Imports Npgsql

Partial Public Module TicketServerPos

    ''' <summary>
    ''' Construye el texto plano (ESC/POS) de un movimiento de tesoreria.
    ''' Si el movimiento es PAGO_GASTO usa el formato de gasto.
    ''' </summary>
    Public Function ConstruirTextoMovimientoTesoreria(movimientoId As Long) As String
        ' The connection is opened once and shared by the movement query, the company header query
        ' and EncabezadoGasto, so it must stay open until the expense header has been written.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim sb As New StringBuilder()

            ' --- Movimiento ---
            Dim tipo As String
            Dim naturaleza As String
            Dim repoNombre As String
            Dim repoContraparte As String
            Dim importe As Decimal
            Dim concepto As String
            Dim usuarioNombre As String
            Dim fecha As DateTime
            Dim sucursalId As Integer?

            Dim categoria As String = ""
            Dim observaciones As String = ""
            Dim beneficiario As String = ""
            Dim documentoReferencia As String = ""
            Dim estatusDoc As String = ""
            Dim arqueoId As Long? = Nothing
            Dim gastoDocId As Long? = Nothing
            Dim familia As String = ""  ' familia del gasto
            Dim usuarioAutoriza As String = ""

            ' One row carries the movement, both repositories, the user, the linked document, the
            ' expense concept, the family and the document's user. COALESCE turns the optional
            ' joins into empty strings so GetString can read them, which leaves only columns 8, 11
            ' and 12 as possibly null. The column 11 subquery takes at most one count (arqueo)
            ' whose adjustment movement is this one.
            Using cmd As New NpgsqlCommand("SELECT m.tipo_movimiento, m.naturaleza, r.codigo::text || ' - ' || r.nombre, " &
                                           "COALESCE(rc.codigo::text || ' - ' || rc.nombre, ''), " &
                                           "m.importe, COALESCE(m.concepto,''), u.nombre, m.fecha, r.sucursal_id, " &
                                           "COALESCE(td.nombre || ' ' || (" & FolioDocumento.FragmentoSql("d") & "), ''), " &
                                           "COALESCE(d.estatus,''), " &
                                           "(SELECT a.id FROM tes_arqueos a WHERE a.movimiento_ajuste_id = m.id LIMIT 1), " &
                                           "d.id, COALESCE(cg.nombre,''), COALESCE(d.beneficiario,''), COALESCE(d.observaciones,''), " &
                                           "COALESCE(ud.nombre,''), COALESCE(fg.nombre,'') " &
                                           "FROM tes_movimientos_tesoreria m " &
                                           "INNER JOIN tes_repositorios_financieros r ON r.id = m.repositorio_id " &
                                           "LEFT JOIN tes_repositorios_financieros rc ON rc.id = m.repositorio_contraparte_id " &
                                           "INNER JOIN sis_usuarios u ON u.id = m.usuario_id " &
                                           "LEFT JOIN ven_documentos d ON d.id = m.documento_id " &
                                           "LEFT JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id " &
                                           "LEFT JOIN cat_conceptos_gasto cg ON cg.id = d.concepto_gasto_id " &
                                           "LEFT JOIN cat_familias_gasto fg ON fg.id = cg.familia_id " &
                                           "LEFT JOIN sis_usuarios ud ON ud.id = d.usuario_id " &
                                           "WHERE m.id=@id", cn)
                cmd.Parameters.AddWithValue("@id", movimientoId)
                Using dr = cmd.ExecuteReader(CommandBehavior.Default)
                    ' An id with no movement row stops the build with an exception that names the
                    ' id, so no partial ticket is produced.
                    If Not dr.Read() Then
                        Throw New InvalidOperationException("Movimiento de tesoreria no encontrado: " & movimientoId)
                    End If
                    tipo = dr.GetString(0)
                    naturaleza = dr.GetString(1)
                    repoNombre = dr.GetString(2)
                    repoContraparte = dr.GetString(3)
                    importe = dr.GetDecimal(4)
                    concepto = dr.GetString(5)
                    usuarioNombre = dr.GetString(6)
                    fecha = dr.GetDateTime(7)
                    ' A null branch stays Nothing and is later sent to the header query as DBNull.
                    sucursalId = If(dr.IsDBNull(8), CType(Nothing, Integer?), dr.GetInt32(8))
                    documentoReferencia = dr.GetString(9)
                    estatusDoc = dr.GetString(10)
                    arqueoId = If(dr.IsDBNull(11), CType(Nothing, Long?), dr.GetInt64(11))
                    gastoDocId = If(dr.IsDBNull(12), CType(Nothing, Long?), dr.GetInt64(12))
                    categoria = dr.GetString(13)
                    beneficiario = dr.GetString(14)
                    observaciones = dr.GetString(15)
                    usuarioAutoriza = dr.GetString(16)
                    familia = dr.GetString(17)
                End Using
            End Using

            ' Both conditions are needed. An expense-type movement with no linked document falls
            ' back to the generic layout: the plain concept and the Realizo/Autoriza signatures.
            Dim esGasto As Boolean = (tipo = "PAGO_GASTO" OrElse tipo = "CANCELACION_GASTO") AndAlso gastoDocId.HasValue

            ' --- Variables de la plantilla ---
            Dim vars = New Dictionary(Of String, String)(System.StringComparer.OrdinalIgnoreCase)
            ' Optional sections are pre-seeded with empty strings so their keys exist even when
            ' nothing is printed. The keys titulo, movimiento, fecha, realizo, cuenta and importe
            ' are always assigned further down.
            For Each clave In {"empresa", "sucursal", "documento", "arqueo", "detalle", "cancelado_raya", "cancelado", "donde", "firmas"}
                vars(clave) = ""
            Next

            ' Encabezado: empresa y sucursal
            Using cmdE As New NpgsqlCommand("SELECT COALESCE(NULLIF(e.nombre,''), c.nombre, ''), COALESCE(s.nombre,'') FROM sis_empresa_configuracion c LEFT JOIN sis_sucursales s ON s.id = @suc LEFT JOIN tes_empresas e ON e.id = s.empresa_id LIMIT 1", cn)
                ' The parameter is typed explicitly so a DBNull value still has a type. With no
                ' branch, the LEFT JOINs find nothing, the branch name becomes empty and the
                ' company name falls back to the configuration name.
                cmdE.Parameters.Add("@suc", NpgsqlTypes.NpgsqlDbType.Integer).Value = If(sucursalId.HasValue, CType(sucursalId.Value, Object), DBNull.Value)
                Using drE = cmdE.ExecuteReader(CommandBehavior.Default)
                    If drE.Read() Then
                        If drE.GetString(0) <> "" Then
                            sb.AppendLine(drE.GetString(0).ToUpperInvariant()) : vars("empresa") = drE.GetString(0).ToUpperInvariant()
                        End If
                        ' SucursalParaImprimir decides whether the branch line appears, given the
                        ' company and branch names. When it returns something non-empty, the
                        ' branch name itself, uppercased, is what gets printed and stored.
                        If SucursalParaImprimir(drE.GetString(0), drE.GetString(1)) <> "" Then
                            sb.AppendLine(drE.GetString(1).ToUpperInvariant()) : vars("sucursal") = drE.GetString(1).ToUpperInvariant()
                        End If
                    End If
                End Using
            End Using

            ' Titulo, variable {titulo}
            Dim titulo As String
            ' Maps the movement type to the ticket title. AJUSTE changes its wording depending on
            ' whether a count references it. Any unlisted type just has its underscores turned
            ' into spaces, e.g. "OTRO_TIPO" becomes "OTRO TIPO".
            Select Case tipo
                Case "TRASPASO" : titulo = "TRASPASO ENTRE CUENTAS"
                Case "DEPOSITO" : titulo = "DEPOSITO"
                Case "RETIRO" : titulo = "RETIRO"
                Case "REVERSO_RETIRO" : titulo = "RETIRO CANCELADO"
                Case "REVERSO_DEPOSITO" : titulo = "DEPOSITO CANCELADO"
                Case "REVERSO_TRASPASO" : titulo = "TRASPASO CANCELADO"
                Case "PAGO_GASTO" : titulo = "GASTO"
                Case "CANCELACION_GASTO" : titulo = "CANCELACION DE GASTO"
                Case "AJUSTE" : titulo = If(arqueoId.HasValue, "AJUSTE POR ARQUEO", "AJUSTE DE SALDO")
                Case Else : titulo = tipo.Replace("_", " ")
            End Select

            ' The separator lines frame the title only in the fixed text; the titulo placeholder
            ' holds the bare title.
            sb.AppendLine(Separador("="c))   ' raya arriba
            sb.AppendLine(titulo)
            sb.AppendLine(Separador("="c))   ' raya abajo (sin separar)
            vars("titulo") = titulo
            ' Datos del encabezado
            vars("movimiento") = movimientoId.ToString()
            ' Day/month/year with a 24-hour time, the same format printed in the fixed text
            ' further down.
            vars("fecha") = fecha.ToString("dd/MM/yyyy HH:mm")
            vars("realizo") = usuarioNombre

            sb.AppendLine("Movimiento: " & movimientoId)

            If documentoReferencia <> "" Then
                sb.AppendLine("Documento: " & documentoReferencia)
                vars("documento") = "Documento: " & documentoReferencia
            End If
            If arqueoId.HasValue Then
                sb.AppendLine("Por el arqueo: " & arqueoId.Value)
                vars("arqueo") = "Por el arqueo: " & arqueoId.Value
            End If
            sb.AppendLine("Fecha: " & fecha.ToString("dd/MM/yyyy HH:mm"))
            sb.AppendLine("Realizo: " & usuarioNombre)
            sb.AppendLine(Separador("-"c))

            ' --- Cuenta / traspaso ---
            If tipo = "TRASPASO" AndAlso repoContraparte <> "" Then
                sb.AppendLine("Sale de: " & If(naturaleza = "EGRESO", repoNombre, repoContraparte))
                sb.AppendLine("Entra a: " & If(naturaleza = "EGRESO", repoContraparte, repoNombre))
                ' Placeholder values join lines with vbLf, while the fixed text uses AppendLine,
                ' i.e. Environment.NewLine.
                vars("cuenta") = "Sale de: " & If(naturaleza = "EGRESO", repoNombre, repoContraparte) & vbLf & "Entra a: " & If(naturaleza = "EGRESO", repoContraparte, repoNombre)
            Else
                sb.AppendLine("Cuenta: " & repoNombre)
                sb.AppendLine(If(naturaleza = "INGRESO", "Entra dinero a la cuenta", "Sale dinero de la cuenta"))
                vars("cuenta") = "Cuenta: " & repoNombre & vbLf & If(naturaleza = "INGRESO", "Entra dinero a la cuenta", "Sale dinero de la cuenta")
            End If
            ' N2 formats with two decimals and group separators of the current culture, e.g.
            ' 1234.5 becomes "1,234.50" under an en-US style culture. ColumnaDobleAlineada then
            ' places the label and the amount on one line.
            sb.AppendLine(ColumnaDobleAlineada("IMPORTE:", importe.ToString("N2")))
            vars("importe") = ColumnaDobleAlineada("IMPORTE:", importe.ToString("N2"))

            ' --- Detalle: para gasto construye encabezado tipo gasto (proyecto/concepto/ampliacion)
            '     se detecta por tipo_movimiento (PAGO_GASTO / CANCELACION_GASTO), no por tipo_documento.
            Dim extraDetalle As New StringBuilder()
            ' The expense header receives the note already cleaned by NotaGastoTesoreria so that
            ' category and beneficiary are not repeated. Non-expense movements show only their
            ' concept, and only when it is non-empty.
            If esGasto Then
                EncabezadoGasto(extraDetalle, cn, "ven_documentos", gastoDocId.Value, categoria, NotaGastoTesoreria(observaciones, categoria, beneficiario), familia)
            ElseIf concepto <> "" Then
                extraDetalle.AppendLine("Concepto:")
                extraDetalle.AppendLine(concepto)
            End If
            sb.Append(extraDetalle.ToString())
            ' Trailing CR/LF is stripped so the placeholder adds no blank line inside a template;
            ' the fixed text keeps the untrimmed version.
            vars("detalle") = extraDetalle.ToString().TrimEnd(ChrW(13), ChrW(10))

            ' --- Seccion de cancelacion (solo si el gasto origen ya fue cancelado) ---
            If estatusDoc = "CANCELADO" Then
                sb.AppendLine(Separador("="c))
                sb.AppendLine("*** DOCUMENTO CANCELADO ***")
                Dim extraCancelado As New StringBuilder()
                If gastoDocId.HasValue Then
                    AgregarDondeQuedoElDinero(extraCancelado, TesoreriaPos.DondeQuedoElDinero(gastoDocId.Value))
                End If
                sb.Append(extraCancelado.ToString())
                ' Variables individuales para {cancelado_raya}/{cancelado}/{donde} en plantilla
                vars("cancelado_raya") = Separador("="c)
                vars("cancelado") = "*** DOCUMENTO CANCELADO ***"
                vars("donde") = extraCancelado.ToString().TrimEnd(ChrW(13), ChrW(10))
            End If

            sb.AppendLine(Separador("-"c))
            ' --- Firmas dobles (gasto) o sencilla (movimientos financieros) ---
            If esGasto Then
                Dim extraFirmas As New StringBuilder()
                ' The document's user signs as the issuer; when that name is empty, the user who
                ' registered the movement signs instead.
                FirmasGasto(extraFirmas, If(usuarioAutoriza <> "", usuarioAutoriza, usuarioNombre), beneficiario)
                sb.Append(extraFirmas.ToString())
                vars("firmas") = extraFirmas.ToString().TrimEnd(ChrW(13), ChrW(10))
                ' Plantilla genérica de GASTO (si está activa se usa, si no hace el fallback)
                Dim plGasto = PlantillaTicketPos.Obtener("GASTO", Sesion.EmpresaActivaId)
                If plGasto IsNot Nothing Then
                    Return PlantillaTicketPos.Render(plGasto, vars, Nothing)
                End If
                Return AjustarAlAncho(sb.ToString())
            End If

            ' --- Firmas tesoreria: autoriza usuario registrado, recibe espacio en blanco ---
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("______________________________")
            sb.AppendLine("Realizo")
            sb.AppendLine(usuarioNombre)
            sb.AppendLine("")
            sb.AppendLine("")
            sb.AppendLine("______________________________")
            sb.AppendLine("Autoriza")
            ' Mirrors the signature lines above. The three vbLf after the user name stand for the
            ' end of that line plus the two blank lines.
            vars("firmas") = vbLf & vbLf & "______________________________" & vbLf & "Realizo" & vbLf & usuarioNombre & vbLf & vbLf & vbLf & "______________________________" & vbLf & "Autoriza"

            ' --- Plantilla de movimiento de tesoreria ---
            Dim plMovimiento = PlantillaTicketPos.Obtener("MOVIMIENTO_TESORERIA", Sesion.EmpresaActivaId)
            If plMovimiento IsNot Nothing Then
                Return PlantillaTicketPos.Render(plMovimiento, vars, Nothing)
            End If
            Return AjustarAlAncho(sb.ToString())
        End Using
    End Function

    ''' <summary>
    ''' Imprime el encabezado del gasto (Proyecto, familia, concepto, ampliacion). Sin leyenda.
    ''' </summary>
    Private Sub EncabezadoGasto(sb As StringBuilder, cn As NpgsqlConnection, tabla As String, registroId As Long, categoria As String, nota As String, familia As String)
        ' These defaults remain when the lookup returns no row. That happens when the record has
        ' no project, because the projects join is an inner join.
        Dim proyecto As String = ""
        Dim montoAmpliar As Decimal = 0D
        Dim nombreAutoriza As String = ""
        ' The table name is concatenated, but only ever as one of two literals. Any value other
        ' than "ven_documentos" reads ven_caja_movimientos, while @t still passes the given name
        ' to filter budget extensions. LIMIT 1 keeps a single extension if several exist.
        Using cmdP As New NpgsqlCommand("SELECT p.nombre, COALESCE(a.importe,0), COALESCE(ua.nombre,'') FROM " & If(tabla = "ven_documentos", "ven_documentos", "ven_caja_movimientos") & " x JOIN fin_proyectos p ON p.id = x.proyecto_id LEFT JOIN fin_proyecto_ampliaciones a ON a.tabla = @t AND a.registro_id = x.id LEFT JOIN sis_usuarios ua ON ua.id = a.autorizo_usuario_id WHERE x.id = @id LIMIT 1", cn)
            cmdP.Parameters.AddWithValue("@t", tabla)
            cmdP.Parameters.AddWithValue("@id", registroId)
            Using drP = cmdP.ExecuteReader(CommandBehavior.Default)
                If drP.Read() Then
                    proyecto = drP.GetString(0)
                    montoAmpliar = drP.GetDecimal(1)
                    nombreAutoriza = drP.GetString(2)
                End If
            End Using
        End Using

        If proyecto <> "" Then
            sb.AppendLine("Proyecto: " & proyecto)
        End If
        If familia <> "" Then
            sb.AppendLine("Familia: " & familia.ToUpperInvariant())
        End If
        ' A concept line is printed when there is a category, or when there is no project so the
        ' header is never empty; a missing category then shows "SIN CONCEPTO".
        If categoria <> "" OrElse proyecto = "" Then
            sb.AppendLine("Concepto: " & If(categoria = "", "SIN CONCEPTO", categoria))
        End If

        ' Only a positive extension amount is printed; the COALESCE default of zero hides the
        ' whole block.
        If montoAmpliar > 0D Then
            sb.AppendLine("Gasto NO presupuestado: amplia el")
            sb.AppendLine(ColumnaDobleAlineada("presupuesto en", montoAmpliar.ToString("N2")))
            If nombreAutoriza <> "" Then
                sb.AppendLine("Autorizo la ampliacion: " & nombreAutoriza)
            End If
        End If

        If nota <> "" Then
            sb.AppendLine("Observacion:")
            sb.AppendLine(nota)
        End If
    End Sub

    ' Firmas del gasto: emisor autoriza y beneficiario recibe.
    Private Sub FirmasGasto(sb As StringBuilder, emisor As String, beneficiario As String)
        ' The two blank lines leave room for a handwritten signature above each rule.
        sb.AppendLine("")
        sb.AppendLine("")
        sb.AppendLine("_______________________________")
        sb.AppendLine("AUTORIZA (emite el gasto)")
        sb.AppendLine(emisor)
        sb.AppendLine("")
        sb.AppendLine("")
        sb.AppendLine("_______________________________")
        sb.AppendLine("RECIBE (beneficiario)")
        ' A blank or whitespace beneficiary gets a fill-in line instead of a name.
        sb.AppendLine(If(String.IsNullOrWhiteSpace(beneficiario), "Nombre: ______________________", beneficiario))
    End Sub

    ''' <summary>
    ''' Normaliza la nota de tesoreria quitando del frente el duplicado que ya
    ''' se imprime en la seccion de detalle.
    ''' </summary>
    Private Function NotaGastoTesoreria(observaciones As String, categoria As String, beneficiario As String) As String
        ' A null observation is treated as empty.
        Dim nota = If(observaciones, "").Trim()
        ' The prefix is the category plus " - beneficiary" when a beneficiary exists, e.g.
        ' "PAPELERIA - BENEF". An observation "PAPELERIA - BENEF: hojas" then becomes "hojas"
        ' after the colon and spaces are trimmed.
        Dim prefijo = categoria & If(String.IsNullOrWhiteSpace(beneficiario), "", " - " & beneficiario)
        If prefijo <> "" AndAlso nota.StartsWith(prefijo, StringComparison.OrdinalIgnoreCase) Then
            nota = nota.Substring(prefijo.Length).TrimStart(":"c, " "c)
        End If
        ' A note that only repeats the category adds nothing, so it is dropped entirely.
        If String.Equals(nota, categoria, StringComparison.OrdinalIgnoreCase) Then Return ""
        ' Lazily removes at most 60 leading characters up to the first hh:mm time and the spaces
        ' after it. For example, "10:30 PAPELERIA - hojas" becomes "PAPELERIA - hojas" when the
        ' category is "PAPELERIA".
        nota = System.Text.RegularExpressions.Regex.Replace(nota, "^.{0,60}?\b\d{2}:\d{2}\s*", "")
        ' A category exposed by removing the time is stripped as well. Continuing the example, " -
        ' hojas" is left, and the trims below reduce it to "hojas".
        If categoria <> "" AndAlso nota.StartsWith(categoria, StringComparison.OrdinalIgnoreCase) Then
            nota = nota.Substring(categoria.Length)
        End If
        nota = nota.TrimStart(" "c, "-"c).Trim()
        Return nota
    End Function

    ''' <summary>
    ''' The heading is always written. A blank breakdown prints "(no movio dinero)". Otherwise the
    ''' text is split on CRLF or LF, empty lines are dropped and each remaining line is indented by
    ''' two spaces.
    ''' </summary>
    Private Sub AgregarDondeQuedoElDinero(sb As StringBuilder, dinero As String)
        sb.AppendLine("A donde quedo el dinero:")
        If String.IsNullOrWhiteSpace(dinero) Then
            sb.AppendLine("  (no movio dinero)")
            Return
        End If
        For Each linea In dinero.Split(New String() {Environment.NewLine, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            sb.AppendLine("  " & linea)
        Next
    End Sub

    ''' <summary>
    ''' Prints an expense through its treasury movement, choosing the lowest-id PAGO_GASTO row, so
    ''' cancellation movements are never picked. This connection is closed before the call below
    ''' opens its own.
    ''' </summary>
    Public Function ConstruirTextoGasto(documentoId As Long) As String
        Dim movId As Long
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT id FROM tes_movimientos_tesoreria WHERE documento_id=@d AND tipo_movimiento='PAGO_GASTO' ORDER BY id LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@d", documentoId)
                Dim escalar = cmd.ExecuteScalar()
                If escalar Is Nothing OrElse IsDBNull(escalar) Then
                    Throw New InvalidOperationException("El gasto " & documentoId & " no tiene movimiento de tesoreria.")
                End If
                movId = Convert.ToInt64(escalar)
            End Using
        End Using
        Return ConstruirTextoMovimientoTesoreria(movId)
    End Function

    ''' <summary>
    ''' The origin key selects the query, and an unknown key throws before any connection is opened.
    ''' A production order yields up to two rows, its output and its input document. Null ids are
    ''' skipped, so the list may be empty, and each remaining document is built with no copy legend.
    ''' </summary>
    Public Function ConstruirTextosDeOrigen(origen As String, id As Long) As List(Of String)
        Dim sql As String
        Select Case origen
            Case "maquila-envio"
                sql = "SELECT documento_salida_id FROM maq_envios WHERE id=@id"
            Case "maquila-devolucion"
                sql = "SELECT documento_entrada_id FROM maq_devoluciones WHERE id=@id"
            Case "maquila-recepcion"
                sql = "SELECT documento_entrada_id FROM maq_recepciones WHERE id=@id"
            Case "orden-produccion"
                sql = "SELECT documento_salida_id FROM pro_ordenes_produccion WHERE id=@id " &
                          "UNION ALL SELECT documento_entrada_id FROM pro_ordenes_produccion WHERE id=@id"
            Case "orden-taller"
                sql = "SELECT documento_salida_id FROM log_ordenes_taller WHERE id=@id"
            Case Else
                Throw New ArgumentException("Origen de ticket desconocido: " & origen)
        End Select

        Dim ids As New List(Of Long)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@id", id)
                Using dr = cmd.ExecuteReader(CommandBehavior.Default)
                    While dr.Read()
                        If Not dr.IsDBNull(0) Then ids.Add(dr.GetInt64(0))
                    End While
                End Using
            End Using
        End Using

        Return ids.Select(Function(documentoId) ConstruirTextoTicket(documentoId, Nothing, False)).ToList()
    End Function

    ''' <summary>
    ''' Without a cash register one copy is assumed; otherwise the register's configured default
    ''' applies.
    ''' </summary>
    Public Function CopiasPorDefectoDeCaja(cajaId As Integer?) As Integer
        If Not cajaId.HasValue Then Return 1
        Return CajaPos.ObtenerTicketsPorDefecto(cajaId.Value)
    End Function

    Public Function ConstruirTicketsDeVenta(documentoId As Long, Optional cajaId As Integer? = Nothing,
                                    Optional copiasPedidas As Integer? = Nothing) As List(Of String)
        Dim tickets As New List(Of String)
        ' Copy legends come from the register's configuration, or from an empty list when no
        ' register is given.
        Dim copias = If(cajaId.HasValue, CajaPos.ObtenerCopiasTicket(cajaId.Value), New List(Of CopiaTicketDTO))
        ' A positive requested count is capped at 5, e.g. 8 becomes 5. A missing, zero or negative
        ' request falls back to the register default, or to 1 without a register.
        Dim total = If(copiasPedidas.HasValue AndAlso copiasPedidas.Value > 0,
                       Math.Min(copiasPedidas.Value, 5),
                       If(cajaId.HasValue, CajaPos.ObtenerTicketsPorDefecto(cajaId.Value), 1))

        ' Si la venta es a crédito, SIEMPRE se imprime el ticket Original y el
        ' Cliente: el agente de venta conserva el original y el cliente la copia.
        Dim esCredito = EsVentaACredito(documentoId)
        ' A credit sale forces at least two tickets, even when a single copy was requested.
        If esCredito Then total = Math.Max(total, 2)

        ' A configured legend is used while its index exists. Without configuration, a credit sale
        ' prints Original, Cliente, then Copia, e.g. a total of 3 gives Original, Cliente, Copia.
        ' A cash sale prints "Original Cliente" first and "Copia" after that. Indexes past the
        ' configured list print "Copia".
        For i = 0 To total - 1
            Dim leyenda As String
            If i < copias.Count Then
                leyenda = copias(i).Leyenda
            ElseIf copias.Count = 0 AndAlso esCredito Then
                Select Case i
                    Case 0 : leyenda = "Original"
                    Case 1 : leyenda = "Cliente"
                    Case Else : leyenda = "Copia"
                End Select
            ElseIf copias.Count = 0 AndAlso i = 0 Then
                leyenda = "Original Cliente"
            Else
                leyenda = "Copia"
            End If
            tickets.Add(ConstruirTextoTicket(documentoId, leyenda, False))
        Next

        ' Si la plantilla de VENTA ya incluye el pagare ({pagare}), no se imprime
        ' como hoja de corte extra. Si no lo incluye, se mantiene el pagare al final.
        Dim plVenta = PlantillaTicketPos.Obtener("VENTA", Sesion.EmpresaActivaId)
        ' The check for {pagare} is a case-sensitive substring search on the template body. The
        ' note is appended as its own ticket only for credit sales whose VENTA template is missing
        ' or lacks it.
        Dim plantillaTraePagare = plVenta IsNot Nothing AndAlso plVenta.Cuerpo.Contains("{pagare}")
        If esCredito AndAlso Not plantillaTraePagare Then tickets.Add(ConstruirTextoPagare(documentoId, cajaId))
        Return tickets
    End Function

    Public Function VentaRecibioEfectivo(documentoId As Long) As Boolean
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM ven_documentos_pagos dp " &
                                           "INNER JOIN cat_formas_pago fp ON fp.id = dp.forma_pago_id " &
                                           "WHERE dp.documento_id=@id AND fp.codigo = 'EFE' AND dp.importe > 0", cn)
                cmd.Parameters.AddWithValue("@id", documentoId)
                ' True when at least one payment uses the EFE payment form with a positive amount;
                ' zero or negative lines do not count.
                Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
            End Using
        End Using
    End Function

    Public Function DocumentoReferenciaDe(documentoId As Long) As Long?
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT documento_referencia_id FROM ven_documentos WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", documentoId)
                Dim valor = cmd.ExecuteScalar()
                ' No document row and a null reference both give Nothing.
                If valor Is Nothing OrElse IsDBNull(valor) Then Return Nothing
                Return Convert.ToInt64(valor)
            End Using
        End Using
    End Function

    Public Function EsVentaACredito(documentoId As Long) As Boolean
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM ven_documentos_pagos dp " &
                                           "INNER JOIN cat_formas_pago fp ON fp.id = dp.forma_pago_id " &
                                           "WHERE dp.documento_id=@id AND fp.es_credito=true", cn)
                cmd.Parameters.AddWithValue("@id", documentoId)
                ' Any payment line whose payment form is flagged as credit counts, whatever its
                ' amount.
                Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
            End Using
        End Using
    End Function

    Private Function SinAcentosTicket(v As String) As String
        ' FormD decomposition splits accented letters into a base letter plus combining marks, and
        ' the loop drops those marks, e.g. "Café" becomes "Cafe" and "Ñ" becomes "N". Null input
        ' gives an empty string.
        Dim t = If(v, "").Normalize(System.Text.NormalizationForm.FormD)
        Dim sb As New System.Text.StringBuilder(t.Length)
        For Each c In t
            If System.Globalization.CharUnicodeInfo.GetUnicodeCategory(c) <> System.Globalization.UnicodeCategory.NonSpacingMark Then sb.Append(c)
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Fija el ancho de tickets en el hilo actual y lo restaura al terminar.
    ''' </summary>
    Private NotInheritable Class AlcanceDeAncho
        Implements IDisposable

        ''' <summary>
        ''' The width in effect at construction, put back by Dispose so nested Using scopes unwind
        ''' in reverse order.
        ''' </summary>
        Private ReadOnly anterior As Integer

        Public Sub New(ancho As Integer)
            anterior = anchoDelHilo
            ' A zero or negative width leaves the current width unchanged, yet Dispose still
            ' restores the captured value.
            If ancho > 0 Then anchoDelHilo = ancho
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            anchoDelHilo = anterior
        End Sub
    End Class

End Module
