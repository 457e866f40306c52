' Records import runs and builds the printable start-up certificate from them. RegistrarEjecucion
' stores each run along with a JSON of figures measured in the source system. GenerarHtml reads
' the company header and the latest run of that company, then measures the same figures live in
' TELTAREL, one scalar query each through Numero. Armar then renders the HTML. A failed live query
' is collected as a message instead of aborting, so the certificate always renders with whatever
' could be measured.
Imports System.Globalization
Imports System.Net
Imports System.Text
Imports System.Text.Json
Imports Npgsql
Imports NpgsqlTypes

''' <summary>
''' Acta de arranque (Anexo E de los contratos): el documento donde el cliente valida,
''' contra el sistema anterior, las cifras con que arranca TELTAREL. Reusa el insumo que deja
''' la importación: cada corrida guarda en sis_importaciones_ejecuciones los «totales del origen»
''' (conteos y saldos medidos al importar) como JSON. El acta solo los lee y la imprime (GenerarHtml).
''' </summary>
Public Module ActaArranquePos

    ''' <summary>
    ''' Origen and Archivo are trimmed and cut to 20 and 300 characters when stored. TotalesOrigen
    ''' must be valid JSON or blank.
    ''' </summary>
    Public Class RegistrarEjecucionImportacionDTO
        Public Property EmpresaId As Integer
        Public Property Origen As String = "" ' clave del sistema de origen
        Public Property Archivo As String = "" ' nombre del archivo/BD importado (referencia)
        Public Property Exitosa As Boolean
        Public Property Resumen As String = "" ' síntesis legible de lo que pasó
        Public Property TotalesOrigen As String = "" ' JSON con las cifras del sistema anterior
    End Class

    ''' <summary>
    ''' Guarda una corrida de importación: el archivo (referencia), si salió exitosa, un resumen
    ''' y los totales del origen, que son el insumo del acta de arranque.
    ''' </summary>
    Public Function RegistrarEjecucion(req As RegistrarEjecucionImportacionDTO) As Long
        ' Blank or whitespace totals stay Nothing and are stored as NULL. Otherwise the text is
        ' only parsed to validate it, and the original string is what gets stored.
        Dim totales As String = Nothing
        If Not String.IsNullOrWhiteSpace(req.TotalesOrigen) Then
            Try
                Using JsonDocument.Parse(req.TotalesOrigen)
                End Using
            Catch ex As JsonException
                ' The check runs before any connection is opened, so invalid JSON leaves no row
                ' inserted.
                Throw New InvalidOperationException("Los totales del sistema anterior no son JSON valido: " & ex.Message)
            End Try
            totales = req.TotalesOrigen
        End If

        Using cn = ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "INSERT INTO sis_importaciones_ejecuciones (empresa_id, origen, archivo, exitosa, resumen, totales_origen, usuario_id)
VALUES (@e, @o, @a, @x, @r, CAST(@t AS jsonb), @u) RETURNING id", cn)
                cmd.Parameters.AddWithValue("@e", req.EmpresaId)
                cmd.Parameters.AddWithValue("@o", Recortar(req.Origen, 20))
                cmd.Parameters.AddWithValue("@a", Recortar(req.Archivo, 300))
                cmd.Parameters.AddWithValue("@x", req.Exitosa)
                cmd.Parameters.AddWithValue("@r", If(req.Resumen, ""))
                ' The value travels as text and the SQL casts it to jsonb. CObj gives the If a
                ' common Object type, so DBNull can be sent when there are no totals.
                cmd.Parameters.Add("@t", NpgsqlDbType.Text).Value = If(CObj(totales), DBNull.Value)
                ' The user comes from the current session, not from the request.
                cmd.Parameters.AddWithValue("@u", Sesion.UsuarioActualID)
                ' ExecuteScalar returns the id produced by RETURNING, which becomes the function's
                ' result.
                Return Convert.ToInt64(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Null becomes "", then the text is trimmed before cutting. A 25-character origin with largo
    ''' 20 keeps its first 20 characters.
    ''' </summary>
    Private Function Recortar(texto As String, largo As Integer) As String
        Dim t = If(texto, "").Trim
        Return If(t.Length <= largo, t, t.Substring(0, largo))
    End Function

    ''' <summary>
    ''' One row of the certificate table. A null Teltarel means its query failed; a null Origen
    ''' means no stored figure.
    ''' </summary>
    Private Class Cifra
        Public Nombre As String
        ''' <summary>
        ''' Chooses the currency format (Moneda) over whole-number formatting, both for the value
        ''' and for any printed difference.
        ''' </summary>
        Public EsDinero As Boolean
        Public Teltarel As Decimal?
        Public Origen As Decimal?
        Public Nota As String = ""
    End Class

    ' Criterios de saldo: CxC con el saldo del último movimiento del cliente,
    ' CxP con el saldo del último movimiento del proveedor.
    Private Const SqlSaldosClientes As String =
        "WITH s AS (SELECT DISTINCT ON (m.cliente_id) m.cliente_id, m.saldo FROM cxc_movimientos m ORDER BY m.cliente_id, m.fecha DESC, m.id DESC)
SELECT {0} FROM s JOIN cat_clientes c ON c.id = s.cliente_id WHERE c.empresa_id = @e AND ROUND(s.saldo, 2) > 0"
    ''' <summary>
    ''' Both templates leave {0} for the select list, which is filled with COUNT(*) or SUM. DISTINCT
    ''' ON with ORDER BY fecha DESC, id DESC keeps one row per client or supplier: its latest
    ''' movement, with the higher id breaking ties on the same date. Only balances that round to
    ''' more than 0.00 are counted, so zero and negative balances are left out.
    ''' </summary>
    Private Const SqlSaldosProveedores As String =
        "WITH s AS (SELECT DISTINCT ON (m.proveedor_id) m.proveedor_id, m.saldo FROM cxp_movimientos m ORDER BY m.proveedor_id, m.fecha DESC, m.id DESC)
SELECT {0} FROM s JOIN cat_proveedores p ON p.id = s.proveedor_id WHERE p.empresa_id = @e AND ROUND(s.saldo, 2) > 0"

    ''' <summary>
    ''' A NULL or empty scalar yields 0, not Nothing. Any exception adds its message to errores and
    ''' returns Nothing, which the certificate prints as "(no disponible)" while the remaining
    ''' queries keep running.
    ''' </summary>
    Private Function Numero(cn As NpgsqlConnection, sql As String, empresaId As Integer, ByRef errores As List(Of String)) As Decimal?
        Try
            Using cmd As New NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                Dim v = cmd.ExecuteScalar
                Return If(v Is Nothing OrElse IsDBNull(v), 0D, Convert.ToDecimal(v))
            End Using
        Catch ex As Exception
            errores.Add(ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Arma el acta de arranque de la empresa en HTML imprimible y autocontenido: las cifras
    ''' que el cliente valida (TELTAREL contra el sistema anterior, lado a lado), lugares para
    ''' firmas y un bloque de respaldos. La columna del sistema anterior sale de los totales
    ''' guardados por la última importación registrada; si no hay, queda en blanco para llenarla a mano.
    ''' </summary>
    Public Function GenerarHtml(empresaId As Integer) As String
        ' The defaults are what the certificate shows when no company row or import run exists.
        ' The column header stays "Sistema anterior" and no totals are compared.
        Dim errores As New List(Of String)
        Dim empresa = "", rfc = ""
        Dim logo As Byte() = Nothing
        Dim ejecucionTxt = "", origen = "Sistema anterior"
        Dim tot As JsonElement = Nothing : Dim hayTotales = False
        Dim errorOrigen = ""
        Dim notas As New List(Of String)
        Dim cifras As New List(Of Cifra)
        Dim equipos As Decimal? = Nothing

        Using cn = ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT COALESCE(NULLIF(nombre_fiscal,''), nombre), COALESCE(rfc::text,''), logo FROM tes_empresas WHERE id = @e", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                Using dr = cmd.ExecuteReader
                    If dr.Read Then
                        empresa = dr.GetString(0) : rfc = dr.GetString(1)
                        ' The logo is optional; a NULL column leaves logo as Nothing and the
                        ' header prints without an image.
                        If Not dr.IsDBNull(2) Then logo = CType(dr(2), Byte())
                    End If
                End Using
            End Using

            ' Última corrida de importación registrada: origen, archivo y totales del origen guardados al correrla.
            Using cmd As New NpgsqlCommand(
                "SELECT fecha, origen, archivo, exitosa, COALESCE(totales_origen::text,'') FROM sis_importaciones_ejecuciones
WHERE empresa_id = @e ORDER BY fecha DESC, id DESC LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                Using dr = cmd.ExecuteReader
                    ' With no recorded run, ejecucionTxt stays "" and hayTotales stays False, so
                    ' every origin figure comes out Nothing.
                    If dr.Read Then
                        origen = dr.GetString(1)
                        ejecucionTxt = "Importación desde " & dr.GetString(1) & " del " &
                            dr.GetDateTime(0).ToString(FormatoFechaHora) & " (archivo " & dr.GetString(2) & ")" &
                            If(dr.GetBoolean(3), "", " — terminó CON ERRORES")
                        Dim js = dr.GetString(4)
                        If js <> "" Then
                            ' The text comes from a jsonb column, so it parses. Clone gives an
                            ' element that does not depend on the parsed document, so tot can be
                            ' read later by Valor.
                            tot = JsonDocument.Parse(js).RootElement.Clone
                            hayTotales = True
                        End If
                    End If
                End Using
            End Using
            ' "error" is taken as text whatever its JSON kind. "notas" is read only when it is an
            ' array, each element turned to text.
            If hayTotales Then
                Dim te As JsonElement
                If tot.TryGetProperty("error", te) Then errorOrigen = te.ToString
                If tot.TryGetProperty("notas", te) AndAlso te.ValueKind = JsonValueKind.Array Then
                    For Each n In te.EnumerateArray
                        notas.Add(n.ToString)
                    Next
                End If
            End If

            ' Saldos de TELTAREL ahora mismo.
            Dim cc = Numero(cn, String.Format(SqlSaldosClientes, "COUNT(*)"), empresaId, errores)
            ' The count and the sum come from the same template and filter, so "clients with
            ' balance" and "total CxC" cover the same set of clients; the same holds for
            ' suppliers.
            Dim scc = Numero(cn, String.Format(SqlSaldosClientes, "COALESCE(SUM(s.saldo),0)"), empresaId, errores)
            Dim pp = Numero(cn, String.Format(SqlSaldosProveedores, "COUNT(*)"), empresaId, errores)
            Dim spp = Numero(cn, String.Format(SqlSaldosProveedores, "COALESCE(SUM(s.saldo),0)"), empresaId, errores)

            ' Each row pairs a live query with one key of the stored totals. When the key is
            ' missing or not a number, the origin side is Nothing and prints as a blank to fill
            ' in.
            cifras.Add(New Cifra With {.Nombre = "Artículos activos",
                .Teltarel = Numero(cn, "SELECT COUNT(*) FROM cat_articulos WHERE activo AND empresa_id = @e", empresaId, errores),
                .Origen = Valor(tot, hayTotales, "articulos_activos")})
            cifras.Add(New Cifra With {.Nombre = "Artículos con existencia visibles en el punto de venta",
                .Teltarel = Numero(cn, "SELECT COUNT(DISTINCT a.id) FROM cat_articulos a JOIN cat_existencias_articulo x ON x.articulo_id = a.id WHERE a.activo AND a.empresa_id = @e AND x.existencia > 0", empresaId, errores),
                .Origen = Valor(tot, hayTotales, "articulos_con_existencia")})
            ' Each stock row is rounded before summing. For example, 3 units at an average cost of
            ' 10.125 give 30.375, which becomes 30.38. Negative stock is included because the
            ' filter is <> 0.
            cifras.Add(New Cifra With {.Nombre = "Inventario valorizado", .EsDinero = True,
                .Teltarel = Numero(cn, "SELECT COALESCE(SUM(ROUND(x.existencia * a.costo_promedio, 2)),0) FROM cat_existencias_articulo x JOIN cat_articulos a ON a.id = x.articulo_id WHERE a.empresa_id = @e AND x.existencia <> 0", empresaId, errores),
                .Origen = Valor(tot, hayTotales, "inventario_valorizado")})
            cifras.Add(New Cifra With {.Nombre = "Clientes con saldo", .Teltarel = cc,
                .Origen = Valor(tot, hayTotales, "clientes_con_saldo")})
            cifras.Add(New Cifra With {.Nombre = "Saldo total de CxC", .EsDinero = True, .Teltarel = scc,
                .Origen = Valor(tot, hayTotales, "saldo_cxc")})
            cifras.Add(New Cifra With {.Nombre = "Proveedores con saldo", .Teltarel = pp,
                .Origen = Valor(tot, hayTotales, "proveedores_con_saldo")})
            cifras.Add(New Cifra With {.Nombre = "Saldo total de CxP", .EsDinero = True, .Teltarel = spp,
                .Origen = Valor(tot, hayTotales, "saldo_cxp")})
            ' Employees reach the company through their branch, so an employee whose branch
            ' belongs to another company is not counted.
            cifras.Add(New Cifra With {.Nombre = "Empleados activos (Control de Personal)",
                .Teltarel = Numero(cn, "SELECT COUNT(*) FROM nom_empleados n JOIN sis_sucursales s ON s.id = n.sucursal_id WHERE n.activo AND s.empresa_id = @e", empresaId, errores),
                .Origen = Valor(tot, hayTotales, "empleados_activos")})
            ' A device is its terminal_id, or its machine name when terminal_id is empty or NULL.
            ' Sessions on T1, T1, and '' on machine PC2 count as 2. This figure is printed apart
            ' from the comparison table.
            equipos = Numero(cn, "SELECT COUNT(DISTINCT COALESCE(NULLIF(cs.terminal_id,''), cs.maquina)) FROM ven_caja_sesiones cs JOIN sis_sucursales s ON s.id = cs.sucursal_id WHERE s.empresa_id = @e", empresaId, errores)
        End Using

        ' The connection is already closed here; Armar only builds text from the collected values.
        Return Armar(empresa, rfc, logo, ejecucionTxt, origen, hayTotales, errorOrigen, notas, cifras, equipos, errores)
    End Function

    Private Function Valor(tot As JsonElement, hay As Boolean, nombre As String) As Decimal?
        ' Returns Nothing when there are no totals, when the key is absent, or when its value is
        ' not a JSON number. {"saldo_cxc": "1200"} gives Nothing because the value is a string.
        If Not hay Then Return Nothing
        Dim e As JsonElement
        If Not tot.TryGetProperty(nombre, e) OrElse e.ValueKind <> JsonValueKind.Number Then Return Nothing
        Return e.GetDecimal
    End Function

    ''' <summary>
    ''' Every value that comes from data goes through this encoding; null is encoded as "".
    ''' </summary>
    Private Function H(texto As String) As String
        Return WebUtility.HtmlEncode(If(texto, ""))
    End Function

    ''' <summary>
    ''' Nothing prints as "", which leaves the cell empty. Counts use an invariant pattern with no
    ''' decimals, so 1234 prints as "1,234".
    ''' </summary>
    Private Function Formato(v As Decimal?, dinero As Boolean) As String
        If Not v.HasValue Then Return ""
        Return If(dinero, Moneda(v.Value), v.Value.ToString("#,##0", CultureInfo.InvariantCulture))
    End Function

    Private Function Armar(empresa As String, rfc As String, logo As Byte(), ejecucion As String, origen As String,
            hayTotales As Boolean, errorOrigen As String, notas As List(Of String), cifras As List(Of Cifra),
            equipos As Decimal?, errores As List(Of String)) As String
        Dim sb As New StringBuilder
        sb.AppendLine("<!doctype html><html lang=""es""><head><meta charset=""utf-8""><title>TELTAREL · Acta de arranque · " & H(empresa) & "</title><style>")
        sb.AppendLine("@page{size:letter;margin:16mm}body{font-family:'Segoe UI',Arial,sans-serif;color:#111;font-size:12px;max-width:760px;margin:24px auto;padding:0 16px}")
        sb.AppendLine("header{display:flex;gap:16px;align-items:center;border-bottom:2px solid #111;padding-bottom:10px;margin-bottom:14px}header img{max-height:64px;max-width:160px}")
        sb.AppendLine("h1{font-size:18px;margin:0}h2{font-size:14px;margin:18px 0 6px}.sub{color:#555;margin:2px 0}")
        sb.AppendLine("table{width:100%;border-collapse:collapse;margin:6px 0}th,td{border:1px solid #999;padding:5px 7px;text-align:left;vertical-align:top}th{background:#eee}")
        sb.AppendLine("td.n{text-align:right;white-space:nowrap}td.c{text-align:center;font-size:15px}.ok{color:#0a7a2f}.no{color:#b3261e}.dif{font-size:10px;color:#b3261e;display:block}")
        sb.AppendLine(".caja{display:inline-block;width:14px;height:14px;border:1.5px solid #111;vertical-align:middle}.lin{display:inline-block;min-width:180px;border-bottom:1px solid #111}")
        sb.AppendLine(".firmas{display:flex;gap:40px;margin-top:56px}.firmas div{flex:1;border-top:1px solid #111;padding-top:4px;text-align:center}.nota{font-size:11px;color:#444}")
        ' The print button is hidden by the print media rule, so it does not appear on paper.
        sb.AppendLine(".aviso{border:1px solid #b3261e;color:#b3261e;padding:6px 8px;margin:8px 0}button{padding:8px 16px;font-size:13px;margin:10px 0}@media print{button{display:none}}")
        sb.AppendLine("</style></head><body>")
        sb.AppendLine("<button onclick=""window.print()"">Imprimir</button>")

        ' === Portada ===
        sb.Append("<header>")
        If logo IsNot Nothing AndAlso logo.Length > 0 Then
            ' Only logos whose first bytes match the PNG signature are labeled image/png; any
            ' other bytes are labeled image/jpeg.
            Dim mime = If(logo.Length > 3 AndAlso logo(0) = &H89 AndAlso logo(1) = &H50, "image/png", "image/jpeg")
            sb.Append("<img alt="""" src=""data:" & mime & ";base64," & Convert.ToBase64String(logo) & """>")
        End If
        sb.AppendLine("<div><h1>Acta de arranque</h1><p class=""sub"">" & H(empresa) & If(rfc <> "", " · RFC " & H(rfc), "") & "</p><p class=""sub"">Anexo E del contrato de licencia, implementación y soporte de TELTAREL</p></div></header>")

        ' === Texto de entrada ===
        sb.AppendLine("<p>En <span class=""lin""></span>, el " & Date.Today.ToString(FormatoFecha) & ", LAS PARTES hacen constar que el Sistema quedó instalado y en operación, y que EL CLIENTE validó los siguientes datos de la importación contra su sistema anterior:</p>")
        ' This line appears only when a run was found; it ends with a period added here.
        If ejecucion <> "" Then sb.AppendLine("<p class=""nota"">" & H(ejecucion) & ".</p>")
        ' At most one notice is shown. Missing totals win over a stored measurement error, and
        ' with valid totals and no error no notice appears.
        If Not hayTotales Then
            sb.AppendLine("<div class=""aviso"">No hay cifras del sistema anterior guardadas para esta empresa (se miden al importar desde el Panel). La columna «" & H(origen) & "» se llena a mano.</div>")
        ElseIf errorOrigen <> "" Then
            sb.AppendLine("<div class=""aviso"">La importación no pudo medir el sistema anterior (" & H(errorOrigen) & "). La columna «" & H(origen) & "» se llena a mano.</div>")
        End If

        ' === Cifras ===
        sb.AppendLine("<table><thead><tr><th>Concepto</th><th>" & H(origen) & "</th><th>TELTAREL</th><th>Cuadra</th></tr></thead><tbody>")
        For Each c In cifras
            Dim marca As String
            ' An empty checkbox means one side is missing, for a hand check. A gap under 0.01
            ' counts as matching: 1500.00 against 1499.995 gets ✔. 120 against 118 gets ✘ with
            ' "dif. 2".
            If Not c.Teltarel.HasValue OrElse Not c.Origen.HasValue Then
                marca = "<span class=""caja""></span>"
            ElseIf Math.Abs(c.Teltarel.Value - c.Origen.Value) < 0.01D Then
                marca = "<span class=""ok"">✔</span>"
            Else
                ' The difference is TELTAREL minus origin, so a positive value means TELTAREL
                ' shows more.
                marca = "<span class=""no"">✘</span><span class=""dif"">dif. " & Formato(c.Teltarel.Value - c.Origen.Value, c.EsDinero) & "</span>"
            End If
            ' A missing origin figure prints a blank line to write on. A failed TELTAREL query
            ' prints "(no disponible)".
            sb.AppendLine("<tr><td>" & H(c.Nombre) & "</td><td class=""n"">" & If(c.Origen.HasValue, Formato(c.Origen, c.EsDinero), "<span class=""lin"" style=""min-width:90px""></span>") & "</td><td class=""n"">" & If(c.Teltarel.HasValue, Formato(c.Teltarel, c.EsDinero), "(no disponible)") & "</td><td class=""c"">" & marca & "</td></tr>")
        Next
        sb.AppendLine("</tbody></table>")
        ' The notes come from the stored totals and are printed encoded, below the table.
        If notas.Count > 0 Then
            sb.AppendLine("<ul class=""nota"">")
            For Each n In notas
                sb.AppendLine("<li>" & H(n) & "</li>")
            Next
            sb.AppendLine("</ul>")
        End If
        sb.AppendLine("<p class=""nota"">TELTAREL: artículos, existencias y saldos al momento de imprimir esta acta; inventario a costo promedio sin IVA; saldos tomados del estado de cuenta de cada cliente y proveedor.</p>")

        ' === Capacitación y equipos ===
        sb.AppendLine("<p>Versión instalada: <b>" & H("3.760") & "</b>. Equipos instalados: <span class=""lin"" style=""min-width:60px"">" & If(equipos.HasValue AndAlso equipos.Value > 0, " " & equipos.Value.ToString("0") & " con caja abierta a la fecha", "") & "</span>. Usuarios capacitados: <span class=""lin"" style=""min-width:260px""></span></p>")

        ' === Respaldos: se acta lo que EL CLIENTE entendió, aceptó o contrató ===
        sb.AppendLine("<h2>Respaldos</h2><p>EL CLIENTE declara que conoce y acepta lo siguiente sobre sus respaldos:</p><table><tbody>")
        ' These statements are fixed text with their own blank-line markup, so they are appended
        ' without encoding. Each one gets an empty checkbox for the client to mark.
        For Each dec In {
            "El respaldo automático se genera diario a las <span class=""lin"" style=""min-width:60px""></span> y se conservan los <span class=""lin"" style=""min-width:30px""></span> más recientes en el Servidor.",
            "Si hay que restaurar, se puede perder hasta 24 horas de operación (la ventana de pérdida), que tendrán que volver a capturarse.",
            "Los respaldos del Servidor no protegen contra la falla del disco ni el robo del equipo. La copia fuera del Servidor se guarda en: <span class=""lin""></span>, a cargo de <span class=""lin""></span>.",
            "Se hizo una prueba de restauración el día de hoy y la información se recuperó.",
            "Se le ofrecieron el respaldo en la nube y la Póliza de servicios. Contrata el respaldo en la nube: Sí / No. Contrata la Póliza de servicios: Sí / No."}
            sb.AppendLine("<tr><td class=""c"" style=""width:28px""><span class=""caja""></span></td><td>" & dec & "</td></tr>")
        Next
        sb.AppendLine("</tbody></table>")

        ' === Firmas ===
        sb.AppendLine("<p>Observaciones pendientes, con fecha compromiso: <span class=""lin"" style=""min-width:420px""></span></p>")
        sb.AppendLine("<p>Con la firma de esta acta se da por concluida la implementación, comienza a correr la primera anualidad y comienzan los dos meses de soporte de implementación, que terminan el <span class=""lin"" style=""min-width:110px""></span>.</p>")
        sb.AppendLine("<div class=""firmas""><div>Por EL PROVEEDOR<br>Nombre y firma</div><div>Por EL CLIENTE<br>Nombre y firma</div></div>")

        ' The same failure can repeat across several queries, so messages are de-duplicated before
        ' being joined.
        If errores.Count > 0 Then sb.AppendLine("<p class=""nota"">No se pudieron calcular algunas cifras: " & H(String.Join(" · ", errores.Distinct)) & "</p>")
        ' The print stamp uses the local clock at the moment the HTML is built.
        sb.AppendLine("<p class=""nota"" style=""margin-top:24px"">Impreso desde TELTAREL " & H("3.760") & " el " & DateTime.Now.ToString(FormatoFechaHora) & ".</p>")
        sb.AppendLine("</body></html>")
        Return sb.ToString
    End Function
End Module
