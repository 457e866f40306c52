' Provides the shared helpers and stored settings for the carta porte. A SQL fragment builder
' picks a place name out of a carta's JSON detail, a plate normalizer cleans plate text, two
' DataRow readers return plain values, and two small Npgsql runners bind name/value pairs.
' Configuracion reads the single settings row with id 1 and uses the DTO's own defaults for blank
' columns. GuardarConfiguracion validates and uppercases a DTO, fills blanks from those defaults
' or from the currently stored values, updates that same row and then writes a summary to
' Bitacora. Every check runs before the update connection opens, so a rejected DTO writes nothing.
Imports Npgsql

Partial Public NotInheritable Class CartaPortePos

    Private Const AccionImprimir As String = "IMPRIMIR_CARTA_PORTE"
    Private Const AccionVerPdf As String = "VER_PDF_CARTA_PORTE"
    Private Const AccionCorreo As String = "ENVIAR_CARTA_PORTE_CORREO"
    Private Const AccionSustituir As String = "SUSTITUIR_CARTA_PORTE"
    Private Const MarcaImpuestos As String = "Impuestos: "

    Public Const PrefijoEmbarqueTeltarel As String = "RPN-"

    ''' <summary>
    ''' Builds a scalar subquery to embed in a larger SELECT. WITH ORDINALITY numbers the
    ''' Ubicaciones array as n, and each entry is joined to cat_sat_municipio by Estado and
    ''' Municipio. For "Destino" the entries are sorted by n DESC, so the last destination wins; any
    ''' other tipo is treated as "Origen" and takes the first one. With no matching entry the
    ''' subquery yields NULL.
    ''' </summary>
    Public Shared Function SqlLugarDeUbicacion(aliasCarta As String, tipo As String) As String
        Return "(SELECT upper(sin_acentos(m.descripcion)) FROM jsonb_array_elements(" &
               aliasCarta & ".detalle->'Ubicaciones') WITH ORDINALITY u(j,n) " &
               "JOIN cat_sat_municipio m ON m.estado=u.j->>'Estado' AND m.clave=u.j->>'Municipio' " &
               "WHERE u.j->>'Tipo'='" & If(tipo = "Destino", "Destino", "Origen") & "' ORDER BY n " &
               If(tipo = "Destino", "DESC", "") & " LIMIT 1)"
    End Function

    ''' <summary>
    ''' Uppercases the text and keeps only letters and digits. Nothing becomes an empty string.
    ''' </summary>
    Public Shared Function NormalizarPlaca(placa As String) As String
        Dim t = If(placa, "").ToUpperInvariant()
        Dim cruda = New String(t.Where(Function(c) Char.IsLetterOrDigit(c)).ToArray())
        ' Placa de 6: en el 1er, 2do y 5to caracter una O se toma como cero.
        If cruda.Length = 6 Then
            Dim ch = cruda.ToCharArray()
            For Each i In {0, 1, 4}
                If ch(i) = "O"c Then ch(i) = "0"c
            Next
            cruda = New String(ch)
        End If
        Return cruda
    End Function

    ''' <summary>
    ''' Returns an empty string for DBNull and trimmed text otherwise, so callers can test for ""
    ''' without a null check.
    ''' </summary>
    Friend Shared Function Txt(r As System.Data.DataRow, c As String) As String
        Return If(IsDBNull(r(c)), "", Convert.ToString(r(c)).Trim())
    End Function

    ''' <summary>
    ''' Returns 0 for DBNull, so a missing amount cannot be told apart from a stored zero.
    ''' </summary>
    Private Shared Function Num(r As System.Data.DataRow, c As String) As Decimal
        Return If(IsDBNull(r(c)), 0D, Convert.ToDecimal(r(c)))
    End Function

    ''' <summary>
    ''' The trailing arguments are read as name, value, name, value. A Nothing value is bound as
    ''' DBNull, and an odd last element is ignored because the loop stops at Length - 2. Passing
    ''' Nothing for tx runs the command outside any transaction.
    ''' </summary>
    Private Shared Function Consultar(cn As NpgsqlConnection, tx As NpgsqlTransaction, sql As String, ParamArray p() As Object) As System.Data.DataTable
        Using cmd As New NpgsqlCommand(sql, cn, tx)
            For i = 0 To p.Length - 2 Step 2
                cmd.Parameters.AddWithValue(CStr(p(i)), If(p(i + 1), DBNull.Value))
            Next
            Dim dt As New System.Data.DataTable()
            Using da As New NpgsqlDataAdapter(cmd)
                da.Fill(dt)
            End Using
            Return dt
        End Using
    End Function

    ''' <summary>
    ''' Binds parameters the same way as Consultar, and turns a DBNull result into Nothing so
    ''' callers need only one null test.
    ''' </summary>
    Private Shared Function Escalar(cn As NpgsqlConnection, tx As NpgsqlTransaction, sql As String, ParamArray p() As Object) As Object
        Using cmd As New NpgsqlCommand(sql, cn, tx)
            For i = 0 To p.Length - 2 Step 2
                cmd.Parameters.AddWithValue(CStr(p(i)), If(p(i + 1), DBNull.Value))
            Next
            Dim v = cmd.ExecuteScalar()
            Return If(IsDBNull(v), Nothing, v)
        End Using
    End Function

    ''' <summary>
    ''' Turns blank or whitespace text into DBNull for a parameter and trims anything else.
    ''' </summary>
    Private Shared Function Nulo(s As String) As Object
        Return If(String.IsNullOrWhiteSpace(s), DirectCast(DBNull.Value, Object), s.Trim())
    End Function

    ''' <summary>
    ''' Opens its own connection on each call. GuardarConfiguracion relies on this when it reads the
    ''' stored values for fields left blank.
    ''' </summary>
    Public Shared Function Configuracion() As ConfiguracionCartaPorteDTO
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim t = Consultar(cn, Nothing, "SELECT carta_porte_propia_tipo, carta_porte_flete_modo, carta_porte_flete_nominal, carta_porte_serie, " &
                "carta_porte_simbolico_impuestos, " &
                "carta_porte_art_ret_clave, carta_porte_art_ret_sat, carta_porte_art_ret_desc, " &
                "carta_porte_art_iva_clave, carta_porte_art_iva_sat, carta_porte_art_iva_desc, " &
                "carta_porte_retencion_a, carta_porte_candado_impuestos " &
                "FROM sis_empresa_configuracion WHERE id=1")
            ' With no settings row, every field keeps the default that ConfiguracionCartaPorteDTO
            ' sets when it is created.
            If t.Rows.Count = 0 Then Return New ConfiguracionCartaPorteDTO()
            Dim r = t.Rows(0)
            Dim d As New ConfiguracionCartaPorteDTO()
            ' A blank column falls back to the matching default on the fresh DTO d. A filled
            ' column is uppercased; Txt has already trimmed it. The first four fields below are
            ' neither uppercased nor defaulted.
            Dim nuloSup = Function(col As String, defecto As String) If(String.IsNullOrWhiteSpace(Txt(r, col)), defecto, Txt(r, col).ToUpperInvariant())
            Return New ConfiguracionCartaPorteDTO With {
                .PropiaTipo = Txt(r, "carta_porte_propia_tipo"),
                .FleteModo = Txt(r, "carta_porte_flete_modo"),
                .FleteNominal = Num(r, "carta_porte_flete_nominal"),
                .Serie = Txt(r, "carta_porte_serie"),
                .SimbolicoConImpuestos = If(IsDBNull(r("carta_porte_simbolico_impuestos")), True, CBool(r("carta_porte_simbolico_impuestos"))),
                .ArticuloRetClave = nuloSup("carta_porte_art_ret_clave", d.ArticuloRetClave),
                .ArticuloRetSat = nuloSup("carta_porte_art_ret_sat", d.ArticuloRetSat),
                .ArticuloRetDescripcion = nuloSup("carta_porte_art_ret_desc", d.ArticuloRetDescripcion),
                .ArticuloIvaClave = nuloSup("carta_porte_art_iva_clave", d.ArticuloIvaClave),
                .ArticuloIvaSat = nuloSup("carta_porte_art_iva_sat", d.ArticuloIvaSat),
                .ArticuloIvaDescripcion = nuloSup("carta_porte_art_iva_desc", d.ArticuloIvaDescripcion),
                .RetencionA = nuloSup("carta_porte_retencion_a", d.RetencionA),
                .CandadoImpuestos = nuloSup("carta_porte_candado_impuestos", d.CandadoImpuestos)}
        End Using
    End Function

    ''' <summary>
    ''' Throws ArgumentException on the first invalid field. Nothing is written until every check
    ''' passes.
    ''' </summary>
    Public Shared Sub GuardarConfiguracion(c As ConfiguracionCartaPorteDTO)
        If c Is Nothing Then Throw New ArgumentException("Falta la configuracion.")
        Dim tipo = If(c.PropiaTipo, "").Trim().ToUpperInvariant()
        Dim modo = If(c.FleteModo, "").Trim().ToUpperInvariant()
        If tipo <> "T" AndAlso tipo <> "I" Then Throw New ArgumentException("Mercancia propia: T (traslado) o I (ingreso de $0.01).")
        If modo <> "NOMINAL" AndAlso modo <> "REAL" Then Throw New ArgumentException("Flete: NOMINAL o REAL.")
        ' Only the lower bound is checked here. The value is rounded to two decimals when it is
        ' saved.
        If c.FleteNominal <= 0 Then Throw New ArgumentException("El importe simbolico del flete debe ser mayor a cero.")
        Dim serie = If(c.Serie, "").Trim().ToUpperInvariant()
        ' Example: " ab " becomes "AB" and is accepted; an empty or whitespace serie, or one of 11
        ' characters, is rejected.
        If serie = "" OrElse serie.Length > 10 Then
            Throw New ArgumentException("La serie va de 1 a 10 letras.")
        End If
        ' Los dos articulos sugeridos de la carta: el de IVA y retencion y el de solo IVA;
        ' la clave SAT es de 8 digitos. Los vacios toman el default.
        Dim dflt = New ConfiguracionCartaPorteDTO()
        Dim up = Function(v As String, defecto As String) If(String.IsNullOrWhiteSpace(v), defecto, v.Trim().ToUpperInvariant())
        ' Each tuple is (clave, SAT key, description) and uses the DTO defaults for blank parts,
        ' so the checks below always run on filled values.
        Dim artRet = (up(c.ArticuloRetClave, dflt.ArticuloRetClave), up(c.ArticuloRetSat, dflt.ArticuloRetSat), up(c.ArticuloRetDescripcion, dflt.ArticuloRetDescripcion))
        Dim artIva = (up(c.ArticuloIvaClave, dflt.ArticuloIvaClave), up(c.ArticuloIvaSat, dflt.ArticuloIvaSat), up(c.ArticuloIvaDescripcion, dflt.ArticuloIvaDescripcion))
        For Each a In {artRet, artIva}
            ' Example: "7810150" has seven digits and "7810150A" contains a letter, so both are
            ' rejected; the message names the article by its clave.
            If a.Item2.Length <> 8 OrElse Not a.Item2.All(Function(ch) Char.IsDigit(ch)) Then
                Throw New ArgumentException("La clave SAT del articulo " & a.Item1 & " es de 8 digitos.")
            ElseIf a.Item1.Length > 100 OrElse a.Item3.Length > 1000 Then
                Throw New ArgumentException("La clave del articulo va hasta 100 letras y la descripcion hasta 1000.")
            End If
        Next
        ' A blank value keeps whatever is stored now, read through a separate connection. On a
        ' database with no settings row it keeps the DTO default. The result must still be FISICA
        ' or MORAL.
        Dim retA = If(String.IsNullOrWhiteSpace(c.RetencionA), Configuracion().RetencionA, c.RetencionA.Trim().ToUpperInvariant())
        If retA <> "FISICA" AndAlso retA <> "MORAL" Then
            Throw New ArgumentException("La retencion la lleva: FISICA (RFC de 13) o MORAL (RFC de 12).")
        End If
        ' Same rule as retA: a blank value keeps the stored choice, and only the three listed
        ' words are accepted.
        Dim candado = If(String.IsNullOrWhiteSpace(c.CandadoImpuestos), Configuracion().CandadoImpuestos, c.CandadoImpuestos.Trim().ToUpperInvariant())
        If Not {"BLOQUEAR", "AVISAR", "PERMITIR"}.Contains(candado) Then
            Throw New ArgumentException("El candado de impuestos: BLOQUEAR, AVISAR o PERMITIR.")
        End If
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("UPDATE sis_empresa_configuracion SET carta_porte_candado_impuestos=@ci, " &
                "carta_porte_retencion_a=@ra, " &
                "carta_porte_propia_tipo=@t, carta_porte_flete_modo=@m, carta_porte_flete_nominal=@n, " &
                "carta_porte_serie=@s, carta_porte_simbolico_impuestos=@i, " &
                "carta_porte_art_ret_clave=@rc, carta_porte_art_ret_sat=@rs, carta_porte_art_ret_desc=@rd, " &
                "carta_porte_art_iva_clave=@ic, carta_porte_art_iva_sat=@is, carta_porte_art_iva_desc=@id " &
                "WHERE id=1", cn)
                cmd.Parameters.AddWithValue("@ra", retA)
                cmd.Parameters.AddWithValue("@ci", candado)
                cmd.Parameters.AddWithValue("@t", tipo)
                cmd.Parameters.AddWithValue("@m", modo)
                ' Example: 1.005 is stored as 1.00 here, because Math.Round on a Decimal rounds
                ' half to even by default.
                cmd.Parameters.AddWithValue("@n", Math.Round(c.FleteNominal, 2))
                cmd.Parameters.AddWithValue("@s", serie)
                cmd.Parameters.AddWithValue("@i", c.SimbolicoConImpuestos)
                cmd.Parameters.AddWithValue("@rc", artRet.Item1)
                cmd.Parameters.AddWithValue("@rs", artRet.Item2)
                cmd.Parameters.AddWithValue("@rd", artRet.Item3)
                cmd.Parameters.AddWithValue("@ic", artIva.Item1)
                cmd.Parameters.AddWithValue("@is", artIva.Item2)
                cmd.Parameters.AddWithValue("@id", artIva.Item3)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' Runs only after ExecuteNonQuery returns, so a failed update leaves no log entry. The
        ' update and the log entry are not in one transaction.
        Bitacora.RegistrarBitacora("ACTUALIZAR", "sis_empresa_configuracion", 1,
            "Carta Porte: propia " & tipo & ", flete " & modo & " " & c.FleteNominal.ToString("0.00") &
            ", serie " & serie & ", simbolico " & If(c.SimbolicoConImpuestos, "con", "sin") &
            " impuestos; articulos " & artRet.Item1 & " (" & artRet.Item2 & ", IVA y retencion) / " &
            artIva.Item1 & " (" & artIva.Item2 & ", solo IVA); la retencion la lleva la persona " &
            If(retA = "FISICA", "fisica (RFC 13)", "moral (RFC 12)") & "; articulo escogido a mano contra la regla: " & candado)
    End Sub

End Class
