Imports Npgsql

Public Module ValidacionSatMasivaPos


    '==============================================================================
    '  Validación RFC SAT masiva (PUNTO_DE_VENTA.txt)
    '==============================================================================
    ' El SAT solo acepta archivos de hasta 5,000 renglones.
    Public Const MaximoPorArchivo As Integer = 5000
    Public Const UrlValidador As String = "https://agsc.siat.sat.gob.mx/PTSC/ValidaRFC/index.jsf"

    ''' <summary>Normaliza el nombre tal como debe ir en el archivo (mayúsculas, sin
    ''' acentos ni espacios múltiples).</summary>
    Public Function NormalizarNombre(ByVal nombre As String) As String
        ' The pipe is the file's field separator, so it becomes a space here. Tabs and runs of
        ' spaces are then collapsed to one space.
        Dim s As String = (If(nombre, "")).Replace("|", " ").ToUpperInvariant()
        Return String.Join(" ", s.Split(New Char() {" "c, ChrW(9)}, StringSplitOptions.RemoveEmptyEntries))
    End Function

    ''' <summary>Genera los archivos de validación TXT. "Filtrar a los que no
    ''' tienen" (SoloPendientes) excluye a quienes ya pasaron con una validación
    ''' entendida de forma tal que la dirección todavía coincida (si la dirección
    ''' cambió se vuelven a mandar).</summary>
    Public Function GenerarArchivos(ByVal soloPendientes As Boolean) As PaqueteValidacionSatDTO
        Dim p As New PaqueteValidacionSatDTO()
        Dim pasan As New List(Of String)  ' rfc|nombre|cp en formato del archivo
        Dim vistos As New HashSet(Of String)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' El CP del archivo debe ser exactamente de 5 dígitos (lo que valida
            ' el SAT); se prefiere el CP fiscal y, en defecto, el de domicilio.
            Using cmd As New NpgsqlCommand("SELECT UPPER(TRIM(COALESCE(a.rfc::text,''))), COALESCE(NULLIF(TRIM(a.razon_social),''), a.nombre), " &
                                           "CASE WHEN TRIM(COALESCE(a.cp_fiscal,'')) ~ '^[0-9]{5}$' THEN TRIM(a.cp_fiscal) " &
                                           "WHEN TRIM(COALESCE(a.codigo_postal,'')) ~ '^[0-9]{5}$' THEN TRIM(a.codigo_postal) ELSE '' END, " &
                                           "a.es_extranjero, " & ValidacionSatClientePos.ExpresionValidadoDe("a") & " FROM cat_clientes a WHERE a.activo" &
                                           Sesion.FragmentoFiltroEmpresa("a.empresa_id", False) & " ORDER BY a.id", cn)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        Dim rfc As String = dr.GetString(0)
                        Dim nombre As String = NormalizarNombre(dr.GetString(1))
                        Dim cp As String = dr.GetString(2)
                        ' Rows are skipped if the customer is foreign, if the RFC is not 12 or 13
                        ' characters, or if it is one of the two generic RFCs.
                        If dr.GetBoolean(3) OrElse rfc.Length < 12 OrElse rfc.Length > 13 OrElse rfc = "XAXX010101000" OrElse rfc = "XEXX010101000" Then
                            p.FueraRfc += 1 : Continue While
                        End If
                        ' An empty CP here means neither the fiscal nor the home CP is exactly
                        ' five digits.
                        If cp = "" Then p.FueraSinCp += 1 : Continue While
                        ' "Filtrar a los que no tienen": quita los que YA pasaron
                        ' y cuyos datos siguen siendo los que el SAT avaló.
                        If soloPendientes AndAlso dr.GetBoolean(4) Then p.FueraYaValidados += 1 : Continue While
                        ' Only an identical rfc|name|cp triple is collapsed. The same RFC with a
                        ' different name or CP still goes as its own line.
                        If vistos.Add(rfc & "|" & nombre & "|" & cp) Then pasan.Add(rfc & "|" & nombre & "|" & cp)
                    End While
                End Using
            End Using
        End Using
        p.Incluidos = pasan.Count
        ' Splits the list into chunks of up to MaximoPorArchivo lines. For example, 12,001 lines
        ' give three files of 5,000, 5,000 and 2,001. With nothing included, no file is produced.
        For i As Integer = 0 To pasan.Count - 1 Step MaximoPorArchivo
            Dim sub1 = pasan.Skip(i).Take(MaximoPorArchivo).ToList()
            Dim sb As New Text.StringBuilder()
            For j As Integer = 0 To sub1.Count - 1
                ' Numbering restarts at 1 in each file. Each line is written as number|rfc|name|cp
                ' and ends in CRLF.
                sb.Append((j + 1).ToString(Globalization.CultureInfo.InvariantCulture)).Append("|"c).Append(sub1(j)).Append(vbCrLf)
            Next
            p.Archivos.Add(New ArchivoValidacionSatDTO With {.Nombre = "validacion_sat_clientes_" & (p.Archivos.Count + 1) & ".txt", .Contenido = sb.ToString(), .Renglones = sub1.Count})
        Next
        Return p
    End Function

    ''' <summary>True cuando el mensaje de la respuesta del SAT indica que el RFC
    ''' pasa la validación.</summary>
    Public Function MensajePaso(ByVal mensaje As String) As Boolean
        ' Accents are removed before lowercasing, so "válido" and "valido" match the same way.
        Dim m As String = SinAcentos(If(mensaje, "")).ToLowerInvariant()   ' "AVALA... SÍ SUSCEPTIBLE DE RECIBIR CFDI" llega con acentos
        ' "no susceptible de recibir" also contains "susceptible de recibir", so the negative
        ' checks must stay to reject it.
        Return m.Contains("susceptible de recibir") AndAlso Not m.Contains("no susceptible") AndAlso Not m.Contains("no coincide") AndAlso Not m.Contains("no registrado") AndAlso Not m.Contains("no es valido")
    End Function

    Private Function SinAcentos(ByVal s As String) As String
        ' FormD separates each letter from its accent marks. The marks are dropped, then FormC
        ' recombines what is left, so "SÍ" becomes "SI".
        Dim d As String = s.Normalize(Text.NormalizationForm.FormD)
        Dim sb As New Text.StringBuilder()
        For Each c As Char In d
            If Globalization.CharUnicodeInfo.GetUnicodeCategory(c) <> Globalization.UnicodeCategory.NonSpacingMark Then sb.Append(c)
        Next
        Return sb.ToString().Normalize(Text.NormalizationForm.FormC)
    End Function

    ''' <summary>Actualiza los clientes a partir de la respuesta TXT del SAT.</summary>
    Public Function AplicarRespuesta(ByVal contenido As String) As ResultadoRespuestaSatDTO
        Dim r As New ResultadoRespuestaSatDTO()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' vbCrLf is listed first so a CRLF pair is treated as one break. Blank lines are
            ' dropped.
            Dim lineas As String() = (If(contenido, "")).Split(New String() {vbCrLf, vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
            For Each ln In lineas
                ' Field 0 is the line number and is not used.
                Dim campos As String() = ln.Split({"|"c}, StringSplitOptions.None)
                If campos.Length < 3 Then Continue For
                Dim d As New RenglonRespuestaSatDTO With {.Rfc = campos(1).Trim().ToUpperInvariant()}
                If campos.Length >= 5 Then
                    ' número|rfc|nombre|cp|mensaje
                    d.Nombre = NormalizarNombre(campos(2))
                    d.Cp = campos(3).Trim()
                    ' The message is joined back with "|", so a message that contains pipes stays
                    ' whole.
                    d.Mensaje = String.Join("|", campos.Skip(4)).Trim()
                Else
                    ' número|rfc|mensaje
                    d.Mensaje = campos(campos.Length - 1).Trim()
                End If
                If d.Rfc = "" Then Continue For
                ' Sin el nombre y el CP en la línea no se puede identificar a qué
                ' cliente corresponde: se actualizan todos los que compartan el RFC.
                Dim ids As New List(Of Integer)
                Using cmd As New NpgsqlCommand("SELECT a.id, COALESCE(NULLIF(TRIM(a.razon_social),''), a.nombre), CASE WHEN TRIM(COALESCE(a.cp_fiscal,'')) ~ '^[0-9]{5}$' THEN TRIM(a.cp_fiscal) WHEN TRIM(COALESCE(a.codigo_postal,'')) ~ '^[0-9]{5}$' THEN TRIM(a.codigo_postal) ELSE '' END FROM cat_clientes a WHERE a.activo AND UPPER(TRIM(COALESCE(a.rfc::text,''))) = @rfc" & Sesion.FragmentoFiltroEmpresa("a.empresa_id", False), cn)
                    cmd.Parameters.AddWithValue("@rfc", d.Rfc)
                    Using dr = cmd.ExecuteReader()
                        While dr.Read()
                            ' Matching uses the name and CP stored now. If either changed after
                            ' the file was sent, the line matches nobody and ends as
                            ' NO_ENCONTRADO.
                            If d.Nombre Is Nothing OrElse (NormalizarNombre(dr.GetString(1)) = d.Nombre AndAlso dr.GetString(2) = d.Cp) Then ids.Add(dr.GetInt32(0))
                        End While
                    End Using
                End Using
                d.Clientes = ids.Count
                If ids.Count = 0 Then
                    d.Resultado = "NO_ENCONTRADO" : r.NoEncontrados += 1
                Else
                    Dim paso As Boolean = MensajePaso(d.Mensaje)
                    d.Resultado = If(paso, "VALIDADO", "NO_PASO")
                    ' The totals count customers, not lines. One line that matches three customers
                    ' adds 3.
                    If paso Then r.Validados += ids.Count Else r.NoPasaron += ids.Count
                    ' Lo que el SAT validó se fija al cliente: es el dato contra el
                    ' que se comparara más adelante. Si la dirección fiscal cambia,
                    ' la validación se invalida y el cliente volverá a la lista.
                    ' El CP del SAT es la verdad del SAT: se fija al cliente solo
                    ' cuando aun no tiene uno asentado.
                    If paso AndAlso d.Cp IsNot Nothing Then
                        ' This runs before the next UPDATE, so that statement already sees the
                        ' cp_fiscal written here.
                        Using cmd As New NpgsqlCommand("UPDATE cat_clientes SET cp_fiscal=@cp WHERE id = ANY(@ids) AND TRIM(COALESCE(cp_fiscal,''))=''", cn)
                            cmd.Parameters.AddWithValue("@cp", d.Cp)
                            cmd.Parameters.AddWithValue("@ids", ids.ToArray())
                            cmd.ExecuteNonQuery()
                        End Using
                    End If
                    ' A failed line clears sat_validado_datos. The timestamp and the message are
                    ' written in both cases.
                    Using cmd As New NpgsqlCommand("UPDATE cat_clientes a SET sat_validado_datos = " & If(paso, ValidacionSatClientePos.ExpresionDatosFiscalesDe("a"), "NULL") &
                                                   ", sat_validado_en = CURRENT_TIMESTAMP, sat_validacion_resultado = @m WHERE a.id = ANY(@ids)", cn)
                        ' The stored message is cut to 300 characters.
                        cmd.Parameters.AddWithValue("@m", Left("SAT (validacion masiva): " & d.Mensaje, 300))
                        cmd.Parameters.AddWithValue("@ids", ids.ToArray())
                        cmd.ExecuteNonQuery()
                    End Using
                End If
                r.Renglones.Add(d)
            Next
        End Using
        ' Each statement commits on its own with no transaction. An exception partway leaves
        ' earlier lines applied and writes no log entry.
        Bitacora.RegistrarBitacora("VALIDACION_SAT_MASIVA", "clientes", 0, "Respuesta del SAT: " & r.Validados & " validados, " & r.NoPasaron & " no pasaron, " & r.NoEncontrados & " renglones sin cliente")
        Return r
    End Function

End Module

Public Class RenglonBajoCostoDTO
    Property ArticuloId As Integer
    Property UnidadId As Integer?
    Property Precio As Decimal
End Class

Public Class ResultadoBajoCostoDTO
    Property BajoCosto As Boolean
    Property PrecioConImpuesto As Decimal
    Property CostoPromedioConImpuesto As Decimal
    Property CostoUltimoConImpuesto As Decimal
    Property Motivo As String = ""
End Class

Public Class EvaluacionBajoCostoDTO
    Property Aplica As Boolean
    Property Renglones As New List(Of ResultadoBajoCostoDTO)
End Class

Public Class EvaluarBajoCostoRequestDTO
    Property SucursalId As Integer
    Property Renglones As New List(Of RenglonBajoCostoDTO)
    Property ClienteId As Integer?   ' si tiene, se usa la tarifa del cliente
End Class

Public Class AutorizacionBajoCostoDTO
    Property UsuarioAutorizoId As Integer
    ' artículo, nombre, precio capturado y piso (costo mayor con impuesto)
    Property Renglones As New List(Of (ArticuloId As Integer, Nombre As String, Precio As Decimal, Piso As Decimal))
End Class
