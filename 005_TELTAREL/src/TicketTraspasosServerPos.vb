' Builds the plain-text print of a warehouse transfer document for a 40-column point-of-sale
' ticket, reading its header, lines and warehouse names from PostgreSQL.
' ConstruirTextoDocumentoTraspaso opens one connection and reads the header. It then resolves the
' origin and destination warehouses by following each document's documento_referencia_id one or
' two hops, and writes a fixed-width layout. If a "TRASPASO" template exists for the active
' company, the same values are passed to that template instead and its output is returned.
' MarcarImpresoYObtenerSiEsReimpresion bumps the print counter, and its result matches the
' esReimpresion parameter, so calling it first lets the ticket carry the reprint banner.
Imports System.Text
Imports Npgsql

Public Module TicketTraspasosServerPos

    ''' <summary>
    ''' Width of every separator line. The detail columns (6 + 25 + unit code) stay within it only
    ''' while the quantity and unit code are short.
    ''' </summary>
    Private Const AnchoTicket As Integer = 40

    Private Function Separador(caracter As Char) As String
        Return New String(caracter, AnchoTicket)
    End Function

    ''' <summary>
    ''' Only the five known codes get a label; any other code is printed as it stands.
    ''' </summary>
    Private Function LeyendaTipo(tipoCodigo As String) As String
        Select Case tipoCodigo
            Case "RN0101" : Return "PEDIDO"
            Case "RS0102" : Return "SURTIDO"
            Case "RE0103" : Return "RECEPCION"
            Case "RE0104" : Return "REGRESO A ORIGEN"
            Case "RS0105" : Return "DEVOLUCION"
            Case Else : Return tipoCodigo
        End Select
    End Function

    ''' <summary>
    ''' Only pedidos (RN0101) omit the signature block; every other code, including unknown ones,
    ''' prints it.
    ''' </summary>
    Private Function IncluyeFirma(tipoCodigo As String) As Boolean
        Return tipoCodigo <> "RN0101"
    End Function

    ''' <summary>
    ''' Uses its own connection. Throws when the document has no row or its type code is null.
    ''' </summary>
    Public Function ObtenerTipoCodigoDocumento(documentoId As Long) As String
        Using cn = Conexion.ObtenerConexion() : cn.Open()
            Using cm As New NpgsqlCommand("SELECT td.codigo FROM ven_documentos d INNER JOIN ven_tipos_documento td ON td.id=d.tipo_documento_id WHERE d.id=@id", cn)
                cm.Parameters.AddWithValue("@id", documentoId)
                Dim o = cm.ExecuteScalar()
                If o Is Nothing OrElse IsDBNull(o) Then Throw New InvalidOperationException("Documento no encontrado: " & CStr(documentoId))
                Return o.ToString()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The LEFT JOIN keeps the row when the warehouse is missing, so a null name becomes "(sin
    ''' almacen)". A nonexistent document id gives no row and the same placeholder.
    ''' </summary>
    Private Function NombreAlmacenPropio(cn As NpgsqlConnection, documentoId As Long) As String
        Using cm As New NpgsqlCommand("SELECT alm.nombre FROM ven_documentos d LEFT JOIN cat_almacenes alm ON alm.id=d.almacen_id WHERE d.id=@id", cn)
            cm.Parameters.AddWithValue("@id", documentoId)
            Dim res = cm.ExecuteScalar()
            Return If(res Is Nothing OrElse IsDBNull(res), "(sin almacen)", res.ToString())
        End Using
    End Function

    ''' <summary>
    ''' One hop: returns the warehouse of the document this one references. A null reference gives
    ''' "(sin referencia)".
    ''' </summary>
    Private Function NombreAlmacenReferenciaDirecta(cn As NpgsqlConnection, documentoId As Long) As String
        Dim refId As Long? = Nothing
        Using cm As New NpgsqlCommand("SELECT documento_referencia_id FROM ven_documentos WHERE id=@id", cn)
            cm.Parameters.AddWithValue("@id", documentoId)
            Dim val = cm.ExecuteScalar()
            If val IsNot Nothing AndAlso Not IsDBNull(val) Then refId = Convert.ToInt64(val)
        End Using
        If Not refId.HasValue Then Return "(sin referencia)"
        Return NombreAlmacenPropio(cn, refId.Value)
    End Function

    ' Devuelve el nombre del almacen del "abuelo" de un RE0104 (doble salto).
    Private Function NombreAlmacenReferenciaDobleSalto(cn As NpgsqlConnection, documentoId As Long) As String
        ' Example: document 30 references 20, which references 10, so this returns the warehouse
        ' of 10. If 20 has no reference, the inner call supplies "(sin referencia)".
        Dim refId As Long? = Nothing
        Using cm As New NpgsqlCommand("SELECT documento_referencia_id FROM ven_documentos WHERE id=@id", cn)
            cm.Parameters.AddWithValue("@id", documentoId)
            Dim val = cm.ExecuteScalar()
            If val IsNot Nothing AndAlso Not IsDBNull(val) Then refId = Convert.ToInt64(val)
        End Using
        If Not refId.HasValue Then Return "(sin referencia)"
        Return NombreAlmacenReferenciaDirecta(cn, refId.Value)
    End Function

    ''' <summary>
    ''' Fills origen and destino through ByRef. The document's own warehouse is read once and placed
    ''' on one side, and the other side comes from the reference chain.
    ''' </summary>
    Private Sub ObtenerOrigenDestino(cn As NpgsqlConnection, documentoId As Long, tipoCodigo As String, ByRef origen As String, ByRef destino As String)
        Dim almPropio = NombreAlmacenPropio(cn, documentoId)
        Select Case tipoCodigo
            Case "RN0101"   ' Pedido
                origen = ""                          ' pedido: la sucursal propia es la que solicita, no tiene origen fisico
                destino = almPropio
            Case "RS0102"   ' Surtido
                origen = almPropio
                destino = NombreAlmacenReferenciaDirecta(cn, documentoId)
            Case "RE0103"   ' Recepcion
                origen = NombreAlmacenReferenciaDirecta(cn, documentoId)
                destino = almPropio
            Case "RE0104"   ' Regreso a origen
                origen = NombreAlmacenReferenciaDobleSalto(cn, documentoId)
                destino = almPropio
            ' Even when the chain is broken the suffix is appended, giving "(sin referencia)
            ' (referencia)".
            Case "RS0105"   ' Devolucion
                origen = almPropio
                destino = NombreAlmacenReferenciaDobleSalto(cn, documentoId) & " (referencia)"
            ' Unknown codes are treated like a pedido: no origin line, with the own warehouse as
            ' destination.
            Case Else       ' traspaso
                origen = ""
                destino = almPropio
        End Select
    End Sub

    ''' <summary>
    ''' Every query shares one connection. Each reader is closed before the next command runs,
    ''' because a connection can carry only one open reader at a time.
    ''' </summary>
    Public Function ConstruirTextoDocumentoTraspaso(documentoId As Long, Optional copiaLeyenda As String = Nothing, Optional esReimpresion As Boolean = False) As String
        Using cn = Conexion.ObtenerConexion() : cn.Open()
            Dim sb As New System.Text.StringBuilder()
            Dim tipoCodigo As String, sucursal As String, captura As String
            Dim folio As String, observaciones As String, fecha As Date
            Dim motivo As String
            Using cm As New NpgsqlCommand("SELECT td.codigo, td.nombre, s.nombre, u.nombre,
       " & FolioDocumento.FragmentoSql("d") & " folio,
       d.fecha, COALESCE(d.observaciones,''), COALESCE(d.motivo_incidencia,'')
FROM ven_documentos d
INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
INNER JOIN sis_sucursales s ON s.id = d.sucursal_id
INNER JOIN sis_usuarios u ON u.id = d.usuario_id
WHERE d.id=@id", cn)
                cm.Parameters.AddWithValue("@id", documentoId)
                Using dr = cm.ExecuteReader()
                    ' The joins are INNER, so a document missing its type, branch or user yields
                    ' no row and lands here. Only observaciones and motivo are coalesced to '', so
                    ' a null in the other text columns makes GetString throw.
                    If Not dr.Read() Then Throw New InvalidOperationException("Documento no encontrado: " & CStr(documentoId))
                    tipoCodigo = dr.GetString(0) : dr.GetString(1) : sucursal = dr.GetString(2) : captura = dr.GetString(3)
                    folio = dr.GetString(4) : fecha = dr.GetDateTime(5) : observaciones = dr.GetString(6)
                    motivo = dr.GetString(7)
                End Using
            End Using
            ' Both sides start empty, so a type that leaves them empty simply suppresses the
            ' matching line below.
            Dim origen As String = "" : Dim destino As String = ""
            ObtenerOrigenDestino(cn, documentoId, tipoCodigo, origen, destino)

            If esReimpresion Then
                sb.AppendLine(Separador("="c))
                sb.AppendLine("*** REIMPRESION ***")
                sb.AppendLine(Separador("="c))
            End If
            sb.AppendLine(sucursal.ToUpperInvariant())
            sb.AppendLine(LeyendaTipo(tipoCodigo))
            sb.AppendLine("Folio: " & folio)
            sb.AppendLine("Fecha: " & fecha.ToString(FormatoPos.FormatoFechaHora))
            sb.AppendLine("Captura: " & captura)
            If Not String.IsNullOrEmpty(origen) Then sb.AppendLine("Almacen origen: " & origen)
            If Not String.IsNullOrEmpty(destino) Then sb.AppendLine("Almacen destino: " & destino)
            ' Any non-empty motive other than "DANADA" prints as "FALTANTE REAL".
            If Not String.IsNullOrEmpty(motivo) Then sb.AppendLine("Motivo: " & If(motivo = "DANADA", "MERCANCIA DAÑADA", "FALTANTE REAL"))
            sb.AppendLine(Separador("-"c))
            sb.AppendLine("Cant  Descripcion              Unidad")
            Using cm As New NpgsqlCommand("SELECT cantidad, descripcion_articulo, unidad_id FROM ven_documentos_detalle WHERE documento_id=@id ORDER BY renglon", cn)
                cm.Parameters.AddWithValue("@id", documentoId)
                ' Lines are buffered first because the unit lookup below needs the same
                ' connection, and that connection must be free of the open reader.
                Dim detalles As New List(Of Tuple(Of Decimal, String, Integer?))
                Using dr = cm.ExecuteReader()
                    While dr.Read()
                        ' A null unit id is kept as an empty Integer?, so the line prints no unit
                        ' code.
                        detalles.Add(Tuple.Create(dr.GetDecimal(0), dr.GetString(1), If(dr.IsDBNull(2), Nothing, CType(dr.GetInt32(2), Integer?))))
                    End While
                End Using
                For Each d In detalles
                    Dim abrev = ""
                    If d.Item3.HasValue Then
                        ' One extra query per line with a unit; a unit id with no catalog row also
                        ' leaves the code empty.
                        Using cmU As New NpgsqlCommand("SELECT codigo FROM cat_unidades_medida WHERE id=@u", cn)
                            cmU.Parameters.AddWithValue("@u", d.Item3.Value)
                            Dim k = cmU.ExecuteScalar()
                            If k IsNot Nothing AndAlso Not IsDBNull(k) Then abrev = k.ToString()
                        End Using
                    End If
                    ' The text is cut to 24 characters and padded to 25, so at least one space
                    ' precedes the unit. Example: quantity 2.500 becomes "2.5" padded to six
                    ' characters, and a 30-character description keeps 24 characters plus one
                    ' space. A quantity longer than six characters is not cut and shifts the
                    ' columns right.
                    Dim desc = If(d.Item2.Length > 24, d.Item2.Substring(0, 24), d.Item2)
                    sb.AppendLine((d.Item1.ToString("0.###").PadRight(6) & desc.PadRight(25) & abrev))
                Next
            End Using
            ' In a single-line If, both statements after the colon depend on the condition, so the
            ' separator appears only with observations.
            If Not String.IsNullOrWhiteSpace(observaciones) Then sb.AppendLine(Separador("-"c)) : sb.AppendLine("Observaciones: " & observaciones)
            If IncluyeFirma(tipoCodigo) Then
                sb.AppendLine(Separador("-"c))
                sb.AppendLine("")
                sb.AppendLine("")                                                   ' espacio para firma
                sb.AppendLine("_______________________________")
                sb.AppendLine("Firma de quien recibe")
                sb.AppendLine("")
                sb.AppendLine("Nombre: _____________________")
                sb.AppendLine("Fecha/hora: _________________")
            End If
            sb.AppendLine(Separador("="c))
            ' The copy legend, such as a copy name passed by the caller, is trimmed, uppercased
            ' and closed with its own separator.
            If Not String.IsNullOrWhiteSpace(copiaLeyenda) Then
                sb.AppendLine(copiaLeyenda.Trim.ToUpperInvariant())
                sb.AppendLine(Separador("="c))
            End If

            ' ---- Intento con plantilla (no rompe si no existe) ----
            Dim pt = PlantillaTicketPos.Obtener("TRASPASO", Sesion.EmpresaActivaId)
            ' When a template exists, the text built above is discarded and only the rendered
            ' template is returned; the plain layout is the fallback. Each optional line goes in
            ' either with its label or as an empty string, mirroring the conditions used above.
            If pt IsNot Nothing Then
                Dim vars = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                Dim listas = New Dictionary(Of String, List(Of Dictionary(Of String, String)))(StringComparer.OrdinalIgnoreCase)
                Dim detalleDoc = New List(Of Dictionary(Of String, String))()
                ' The detail rows are exposed to the template as the list named "detalle". Keys in
                ' both dictionaries match case-insensitively.
                listas("detalle") = detalleDoc
                vars("reimpresion_raya") = If(esReimpresion, Separador("="c), "")
                vars("reimpresion") = If(esReimpresion, "*** REIMPRESION ***", "")
                vars("sucursal") = sucursal.ToUpperInvariant()
                vars("tipo") = LeyendaTipo(tipoCodigo)
                vars("folio") = folio
                vars("fecha") = fecha.ToString(FormatoPos.FormatoFechaHora)
                vars("captura") = captura
                vars("origen") = If(String.IsNullOrEmpty(origen), "", "Almacen origen: " & origen)
                vars("destino") = If(String.IsNullOrEmpty(destino), "", "Almacen destino: " & destino)
                vars("motivo") = If(String.IsNullOrEmpty(motivo), "", "Motivo: " & If(motivo = "DANADA", "MERCANCIA DAÑADA", "FALTANTE REAL"))
                vars("observaciones") = If(String.IsNullOrWhiteSpace(observaciones), "", "Observaciones: " & observaciones)
                vars("obs_raya") = If(String.IsNullOrWhiteSpace(observaciones), "", Separador("-"c))
                vars("firma_raya") = If(IncluyeFirma(tipoCodigo), Separador("-"c), "")
                ' Reproduces the plain signature block as a single value with line feeds between
                ' its lines.
                vars("firma") = If(IncluyeFirma(tipoCodigo), vbLf & vbLf & "_______________________________" & vbLf & "Firma de quien recibe" & vbLf & vbLf & "Nombre: _____________________" & vbLf & "Fecha/hora: _________________", "")
                vars("copia") = If(Not String.IsNullOrWhiteSpace(copiaLeyenda), copiaLeyenda.Trim.ToUpperInvariant(), "")
                vars("copia_raya") = If(Not String.IsNullOrWhiteSpace(copiaLeyenda), Separador("="c), "")
                ' A single LEFT JOIN replaces the per-line unit lookups; a missing unit comes back
                ' as ''. Truncation and quantity format match the plain layout.
                Using cmP As New NpgsqlCommand("SELECT d.cantidad, d.descripcion_articulo, COALESCE(u.codigo,'') FROM ven_documentos_detalle d LEFT JOIN cat_unidades_medida u ON u.id = d.unidad_id WHERE d.documento_id=@id ORDER BY d.renglon", cn)
                    cmP.Parameters.AddWithValue("@id", documentoId)
                    Using drP = cmP.ExecuteReader()
                        While drP.Read()
                            Dim desc = drP.GetString(1)
                            detalleDoc.Add(New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                                {"cantidad", drP.GetDecimal(0).ToString("0.###")},
                                {"descripcion", If(desc.Length > 24, desc.Substring(0, 24), desc)},
                                {"unidad", drP.GetString(2)}})
                        End While
                    End Using
                End Using
                Return PlantillaTicketPos.Render(pt, vars, listas)
            End If

            Return sb.ToString()
        End Using
    End Function

    ''' <summary>
    ''' Reads the counter before incrementing it. Example: 0 is read, the row becomes 1 and the call
    ''' returns False; the next call reads 1 and returns True. When no row exists, ExecuteScalar
    ''' returns Nothing, which Convert.ToInt32 turns into 0, so the call returns False and the
    ''' update changes nothing.
    ''' </summary>
    Public Function MarcarImpresoYObtenerSiEsReimpresion(documentoId As Long) As Boolean
        Using cn = Conexion.ObtenerConexion() : cn.Open()
            Dim veces As Integer
            Using cm As New NpgsqlCommand("SELECT veces_impreso FROM ven_documentos WHERE id=@id", cn)
                cm.Parameters.AddWithValue("@id", documentoId)
                veces = Convert.ToInt32(cm.ExecuteScalar())
            End Using
            Using cm As New NpgsqlCommand("UPDATE ven_documentos SET veces_impreso = veces_impreso + 1 WHERE id=@id", cn)
                cm.Parameters.AddWithValue("@id", documentoId)
                cm.ExecuteNonQuery()
            End Using
            Return veces > 0
        End Using
    End Function

End Module
