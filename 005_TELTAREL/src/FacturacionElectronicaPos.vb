Imports System.IO.Compression
Imports System.Security
Imports System.Text
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.Json
Imports Npgsql

Partial Public Module FacturacionElectronicaPos

    ' =============================================================
    ' FACTURACION ELECTRONICA CFDI 4.0
    ' Timbrado via Facturama.
    ' =============================================================

    ' SQL que deriva la Clave de Unidad SAT (c_ClaveUnidad) del articulo segun la unidad
    ' del renglon de salida: si la salida se hizo en su UNIDAD ALTERNA, se usa la clave
    ' secundaria (clave_unidad_sat_secundaria en cat_articulos); si se hizo en la base o sin
    ' unidad, se usa la clave de siempre.
    Private Const SqlClaveUnidadDelRenglon As String =
        "CASE WHEN dd.unidad_id IS NOT NULL AND dd.unidad_id = a.unidad_alterna_id AND dd.unidad_id IS DISTINCT FROM a.unidad_base_id THEN NULLIF(TRIM(a.clave_unidad_sat_secundaria),'') ELSE a.clave_unidad_sat END"

    Private Const FormaEfectivoSat As String = "01"
    Private Const NombreFacturamaIvaExento As String = "IVA Exento"

    Friend Function ObtenerBaseUrl(modo As String) As String
        ' Any mode other than PRODUCCION, in any letter case, uses the sandbox, and so do empty
        ' and null. TELTAREL_PAC_URL points both at another PAC host (a stand-in on this machine).
        Dim pac = Environment.GetEnvironmentVariable("TELTAREL_PAC_URL")
        If Not String.IsNullOrWhiteSpace(pac) Then Return pac
        Return If(String.Equals(modo, "PRODUCCION", StringComparison.OrdinalIgnoreCase),
                  "https://api.facturama.mx",
                  "https://apisandbox.facturama.mx")
    End Function

    ' Datos del emisor que viven en tes_empresas -- nombre, RFC, regimen fiscal,
    ' codigo postal. En sis_empresa_configuracion solo quedan las credenciales de
    ' Facturama y el modo SANDBOX/PRODUCCION.
    Private Function ObtenerDatosEmisor(cn As NpgsqlConnection, tx As NpgsqlTransaction, empresaId As Integer) As DatosEmisorDTO
        ' A blank nombre_fiscal falls back to the company's plain name.
        Using cmd As New NpgsqlCommand("SELECT COALESCE(NULLIF(TRIM(nombre_fiscal),''), nombre), rfc, regimen_fiscal, codigo_postal, direccion, ciudad, estado FROM tes_empresas WHERE id=@e", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@e", empresaId)
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then Throw New InvalidOperationException("Empresa emisora no encontrada.")
                Dim d As New DatosEmisorDTO With {.EmpresaId = empresaId, .Nombre = dr.GetString(0)}
                d.Rfc = If(dr.IsDBNull(1), "", dr.GetString(1))
                d.RegimenFiscal = If(dr.IsDBNull(2), "", dr.GetString(2))
                d.CodigoPostal = If(dr.IsDBNull(3), "", dr.GetString(3))
                d.Direccion = If(dr.IsDBNull(4), "", dr.GetString(4))
                d.Ciudad = If(dr.IsDBNull(5), "", dr.GetString(5))
                d.Estado = If(dr.IsDBNull(6), "", dr.GetString(6))
                ' Los RFC genericos (XAXX/XEXX) solo los usan Publico General o Extranjero, nunca
                ' el emisor. Si la empresa emisora los tiene, no esta localizada y el SAT rechaza.
                If String.IsNullOrWhiteSpace(d.Rfc) Then Throw New InvalidOperationException("La empresa emisora no tiene RFC capturado (Sistema > Empresas).")
                ' The comparison uses a trimmed, upper-case copy, and d.Rfc keeps the value as
                ' captured.
                Dim rfcEm = d.Rfc.Trim().ToUpperInvariant()
                If rfcEm = "XAXX010101000" OrElse rfcEm = "XEXX010101000" Then
                    Throw New InvalidOperationException("La empresa emisora tiene el RFC generico " & rfcEm & ". Captura su RFC, regimen fiscal y codigo postal reales en Sistema > Empresas antes de facturar.")
                End If
                ' The 616 check runs before the empty-regime check, on the trimmed value.
                If d.RegimenFiscal.Trim() = "616" Then
                    Throw New InvalidOperationException("La empresa emisora tiene el regimen 616 (sin obligaciones fiscales), que no puede emitir facturas. Captura su regimen real en Sistema > Empresas.")
                End If
                If String.IsNullOrWhiteSpace(d.RegimenFiscal) Then Throw New InvalidOperationException("La empresa emisora no tiene regimen fiscal capturado (Sistema > Empresas > Facturacion electronica).")
                If String.IsNullOrWhiteSpace(d.CodigoPostal) Then Throw New InvalidOperationException("La empresa emisora no tiene codigo postal capturado (Sistema > Empresas).")
                Return d
            End Using
        End Using
    End Function

    Private Sub CompletarCredencialesFacturama(cn As NpgsqlConnection, tx As NpgsqlTransaction, emisor As DatosEmisorDTO)
        ' Credentials come from the single configuration row id=1, whatever the issuing company
        ' is.
        Using cmd As New NpgsqlCommand("SELECT facturama_usuario, facturama_api_key, facturama_modo FROM sis_empresa_configuracion WHERE id=1", cn)
            cmd.Transaction = tx
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then Throw New InvalidOperationException("No hay configuracion de sistema (sis_empresa_configuracion) -- ejecuta Actualizar estructura BD.")
                emisor.FacturamaUsuario = If(dr.IsDBNull(0), "", dr.GetString(0))
                emisor.FacturamaApiKey = If(dr.IsDBNull(1), "", dr.GetString(1))
                emisor.FacturamaModo = If(dr.IsDBNull(2), "", dr.GetString(2))
            End Using
        End Using
        ' Credentials are checked after the reader is closed. Blank values count as missing.
        If String.IsNullOrWhiteSpace(emisor.FacturamaUsuario) OrElse String.IsNullOrWhiteSpace(emisor.FacturamaApiKey) Then
            Throw New InvalidOperationException("No hay credenciales de Facturama capturadas (Sistema > Configuracion de empresa > Facturacion electronica).")
        End If
    End Sub

    ' Candado pre-timbrado: revisa que el cliente (a quien va dirigida la factura) y todos
    ' los articulos del documento traigan sus datos fiscales completos, ANTES de pegarle al
    ' SAT: RFC (con longitud coherente), regimen fiscal, CP fiscal y uso de CFDI del cliente;
    ' clave y unidad SAT de cada articulo. Si falta algo, se detiene con un mensaje que
    ' indica que y en que pantalla corregirlo.
    Private Sub ValidarDatosFiscalesParaTimbrar(cn As NpgsqlConnection, tx As NpgsqlTransaction, documentoId As Long, clienteId As Integer?)

        ' --- Cliente ---
        Dim motivosCliente As New List(Of String)
        Dim articulosFaltantes As List(Of String)
        ' Without a client, the client checks and the branch lock are skipped, but the articles
        ' are still checked.
        If clienteId.HasValue Then
            Dim sucursalDoc As Integer
            ' The document's own uso_cfdi wins. An empty value falls back to the client's default.
            ' If the client row is missing, no client reason is added.
            Using cmdCliente As New NpgsqlCommand("SELECT COALESCE(nombre,''), COALESCE(rfc,''), COALESCE(regimen_fiscal::text,''), COALESCE(cp_fiscal,''), COALESCE(NULLIF((SELECT uso_cfdi FROM ven_documentos WHERE id=@d),''), uso_cfdi_default::text, '') FROM cat_clientes WHERE id=@c", cn)
                cmdCliente.Transaction = tx
                cmdCliente.Parameters.AddWithValue("@c", clienteId.Value)
                cmdCliente.Parameters.AddWithValue("@d", documentoId)
                Using dr = cmdCliente.ExecuteReader()
                    If dr.Read() Then
                        Dim faltan As New List(Of String)
                        Dim rfcCli = dr.GetString(1).Trim()
                        ' Only the length is checked: 12 for a legal entity, 13 for an individual.
                        ' The generic RFCs have 13 characters and pass.
                        If rfcCli.Length < 12 OrElse rfcCli.Length > 13 Then faltan.Add("RFC")
                        If dr.GetString(2).Trim() = "" Then faltan.Add("regimen fiscal")
                        If dr.GetString(3).Trim() = "" Then faltan.Add("CP fiscal")
                        If dr.GetString(4).Trim() = "" Then faltan.Add("uso de CFDI")
                        If faltan.Count > 0 Then
                            motivosCliente.Add("El cliente " & dr.GetString(0) & " no tiene: " & String.Join(", ", faltan) & ".")
                        End If
                    End If
                End Using
            End Using
            ' Candado de sucursal: si la sucursal del documento solo factura a clientes
            ' validados ante el SAT, se agrega el motivo cuando el cliente no lo esta.
            Using suc As New NpgsqlCommand("SELECT sucursal_id FROM ven_documentos WHERE id=@d", cn, tx)
                suc.Parameters.AddWithValue("@d", documentoId)
                Dim o = suc.ExecuteScalar()
                ' A missing or NULL branch becomes 0, and that skips the branch lock below.
                sucursalDoc = If(o Is Nothing OrElse IsDBNull(o), 0, Convert.ToInt32(o))
            End Using
            If sucursalDoc > 0 AndAlso CandadosPos.FacturarSoloClienteValidadoSatDe(cn, tx, sucursalDoc) Then
                Dim motivoSat = ValidacionSatClientePos.MotivoClienteSinValidarSat(cn, tx, clienteId.Value)
                If motivoSat IsNot Nothing Then motivosCliente.Add(motivoSat)
            End If
        End If

        ' --- Articulos ---
        articulosFaltantes = New List(Of String)
        Using cmd As New NpgsqlCommand("SELECT DISTINCT a.codigo, COALESCE(a.clave_prod_serv_sat,''), COALESCE(a.clave_unidad_sat,'') FROM ven_documentos_detalle d JOIN cat_articulos a ON a.id = d.articulo_id WHERE d.documento_id=@d AND (COALESCE(a.clave_prod_serv_sat,'')='' OR COALESCE(a.clave_unidad_sat,'')='') ORDER BY 1", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@d", documentoId)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    ' With both keys empty this gives "Clave SAT y Unidad SAT". With only the unit
                    ' missing it gives "Unidad SAT".
                    Dim falta = (If(dr.GetString(1) = "", "Clave SAT", "") & If(dr.GetString(1) = "" AndAlso dr.GetString(2) = "", " y ", "") & If(dr.GetString(2) = "", "Unidad SAT", ""))
                    articulosFaltantes.Add(dr.GetString(0) & " (" & falta & ")")
                End While
            End Using
        End Using

        ' Unidad SAT de la unidad ALTERNA. Cuando se vende en la alterna, la clave se toma
        ' de cat_articulos.clave_unidad_sat_secundaria. Si el articulo tiene clave de unidad
        ' principal pero no la secundaria, se detiene.
        Using cmd2 As New NpgsqlCommand("SELECT DISTINCT a.codigo, COALESCE(u.codigo,'alterna') FROM ven_documentos_detalle dd " &
                                         "JOIN cat_articulos a ON a.id = dd.articulo_id " &
                                         "LEFT JOIN cat_unidades_medida u ON u.id = dd.unidad_id " &
                                         "WHERE dd.documento_id=@d AND COALESCE(a.clave_unidad_sat,'')<>'' AND (" & SqlClaveUnidadDelRenglon & ") IS NULL ORDER BY 1", cn)
            cmd2.Transaction = tx
            cmd2.Parameters.AddWithValue("@d", documentoId)
            Using dr2 = cmd2.ExecuteReader()
                While dr2.Read()
                    articulosFaltantes.Add(dr2.GetString(0) & " (Unidad SAT secundaria, para venderlo en " & dr2.GetString(1) & ")")
                End While
            End Using
        End Using

        If articulosFaltantes.Count > 0 Then
            ' The count is the full total, but only the first 10 codes are named. With 12 missing,
            ' ten are shown and then "...".
            motivosCliente.Add(CStr(articulosFaltantes.Count) & " articulo(s) sin datos fiscales: " & String.Join(", ", articulosFaltantes.Take(10)) & If(articulosFaltantes.Count > 10, "...", "") & ".")
        End If

        ' All client, branch and article reasons go into one exception, so the user can fix
        ' everything before retrying.
        If motivosCliente.Count > 0 Then
            Throw New InvalidOperationException("No se puede facturar todavia. " & String.Join(" ", motivosCliente) & " Completalos en su ficha (Clientes / Articulos) y vuelve a facturar.")
        End If

    End Sub

    ''' <summary>Faltantes fiscales de un cliente y unos articulos, de solo lectura, para
    ''' avisar al usuario ANTES de timbrar. Los datos del EMISOR no se validan aca.</summary>
    Public Function FaltantesFiscales(clienteId As Integer, articuloIds As IEnumerable(Of Integer)) As FaltantesFiscalesDTO
        Dim r As New FaltantesFiscalesDTO()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' A client id of 0 or less skips every client check.
            If clienteId > 0 Then
                Using cmd As New NpgsqlCommand("SELECT COALESCE(rfc,''), COALESCE(regimen_fiscal::text,''), COALESCE(cp_fiscal,'') FROM cat_clientes WHERE id=@c", cn)
                    cmd.Parameters.AddWithValue("@c", clienteId)
                    Using dr = cmd.ExecuteReader()
                        If dr.Read() Then
                            Dim rfc = dr.GetString(0).Trim()
                            If rfc.Length < 12 OrElse rfc.Length > 13 Then r.Cliente.Add("RFC")
                            ' Con RFC generico (Publico en General) no se exige regimen ni CP.
                            Dim generico = String.Equals(rfc, "XAXX010101000", StringComparison.OrdinalIgnoreCase)
                            If Not generico AndAlso dr.GetString(1).Trim() = "" Then r.Cliente.Add("regimen fiscal")
                            If Not generico AndAlso dr.GetString(2).Trim() = "" Then r.Cliente.Add("CP fiscal")
                        End If
                    End Using
                End Using
            End If
            ' Null input counts as empty, ids of 0 or less and duplicates are dropped, and an
            ' empty list runs no query.
            Dim ids = If(articuloIds, Enumerable.Empty(Of Integer)()).Where(Function(x) x > 0).Distinct().ToArray()
            If ids.Length > 0 Then
                ' Unlike the in-VB checks below, this SQL filter does not trim, so an entry
                ' appears only when a key is NULL or exactly empty.
                Using cmd As New NpgsqlCommand("SELECT id, COALESCE(clave_prod_serv_sat,''), COALESCE(clave_unidad_sat,'') FROM cat_articulos WHERE id = ANY(@ids) AND (COALESCE(clave_prod_serv_sat,'')='' OR COALESCE(clave_unidad_sat,'')='')", cn)
                    cmd.Parameters.AddWithValue("@ids", ids)
                    Using dr = cmd.ExecuteReader()
                        While dr.Read()
                            Dim falta As New List(Of String)
                            If dr.GetString(1).Trim() = "" Then falta.Add("Clave SAT")
                            If dr.GetString(2).Trim() = "" Then falta.Add("Unidad SAT")
                            ' The result maps an article id to what it lacks. Articles with
                            ' complete data have no entry.
                            r.Articulos(dr.GetInt32(0)) = String.Join(" y ", falta)
                        End While
                    End Using
                End Using
            End If
        End Using
        Return r
    End Function

    ' Punto de entrada del timbrado de un documento.
    Public Function TimbrarDocumento(documentoId As Long, usuarioId As Integer) As ResultadoTimbradoDTO
        Dim r = TimbrarDocumentoSinCorreo(documentoId, usuarioId, Nothing, Nothing)
        ' The outcome is recorded before the e-mail is tried, so an e-mail failure cannot stop the
        ' record. A Nothing result records nothing and is returned as is.
        If r IsNot Nothing Then AnotarResultadoTimbrado(documentoId, r)
        ' Si se timbro, mandamos el correo automatico.
        If r IsNot Nothing AndAlso r.Exitoso Then
            Dim ct = CorreoSalidaPos.EnviarAutomatico(documentoId, usuarioId)
            ' NO_APLICA becomes an empty status, so the caller sees no e-mail state when no e-mail
            ' applied.
            r.CorreoEstado = If(ct.Estado = "NO_APLICA", "", ct.Estado)
            r.CorreoMensaje = ct.Mensaje : r.CorreoPara = ct.Para
        End If
        Return r
    End Function

    ' Anota o limpia, en el documento, el resultado de un timbrado: deja visible que
    ' rechazo el SAT, para que el usuario corrija y reintente sin adivinar. Un timbrado
    ' exitoso limpia el error viejo; uno fallido mete el ultimo mensaje, marca la fecha
    ' y avanza el contador de intentos.
    Private Sub AnotarResultadoTimbrado(documentoId As Long, r As ResultadoTimbradoDTO)
        ' Any exception while recording is swallowed, so saving the outcome can never change or
        ' hide the result returned to the caller.
        Try
            ' This uses its own connection, outside any stamping transaction, so the note is saved
            ' whatever happened to that transaction.
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                If r.Exitoso Then
                    ' A success only clears the error and its date, and only when an error exists.
                    ' The attempt counter is kept.
                    Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET cfdi_ultimo_error=NULL, cfdi_error_fecha=NULL WHERE id=@id AND cfdi_ultimo_error IS NOT NULL", cn)
                        cmd.Parameters.AddWithValue("@id", documentoId) : cmd.ExecuteNonQuery()
                    End Using
                Else
                    ' Only a document without a UUID takes the error, so a failed retry never
                    ' marks an already stamped sale as failed. Each failure stores the newest
                    ' message, stamps the time and adds one to the attempt counter.
                    Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET cfdi_ultimo_error=@e, cfdi_error_fecha=NOW(), cfdi_intentos=cfdi_intentos+1 WHERE id=@id AND COALESCE(cfdi_uuid,'')=''", cn)
                        cmd.Parameters.AddWithValue("@id", documentoId) : cmd.Parameters.AddWithValue("@e", If(String.IsNullOrWhiteSpace(r.MensajeError), "El timbrado fallo sin mensaje.", r.MensajeError)) : cmd.ExecuteNonQuery()
                    End Using
                End If
            End Using
        Catch
        End Try
    End Sub

End Module
