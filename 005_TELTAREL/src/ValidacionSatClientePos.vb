' Builds SQL fragments and one check that decide whether a client counts as validated in the SAT.
' The fiscal data is joined as RFC|name|CP|regime, with the name taken from razon_social unless it
' is blank, else from nombre. A client counts as validated only while sat_validado_datos equals
' that string, so editing any of the four fields undoes the validation. Foreign clients and the
' two generic RFCs are exempt.
Imports System.Data.Common
Imports Npgsql

Public Module ValidacionSatClientePos

    ''' <summary>
    ''' For rfc ' abc ', a blank razon_social, nombre 'Tienda Sur', cp_fiscal '01000' and
    ''' regimen_fiscal '601', this gives 'ABC|TIENDA SUR|01000|601'.
    ''' </summary>
    Public Const ExpresionDatosFiscales As String = "UPPER(TRIM(COALESCE(rfc::text,''))) || '|' || UPPER(TRIM(COALESCE(NULLIF(TRIM(razon_social),''), nombre))) || '|' || TRIM(COALESCE(cp_fiscal,'')) || '|' || TRIM(COALESCE(regimen_fiscal,''))"
    Public Const ExpresionValidado As String = "(sat_validado_datos IS NOT NULL AND sat_validado_datos = UPPER(TRIM(COALESCE(rfc::text,''))) || '|' || UPPER(TRIM(COALESCE(NULLIF(TRIM(razon_social),''), nombre))) || '|' || TRIM(COALESCE(cp_fiscal,'')) || '|' || TRIM(COALESCE(regimen_fiscal,'')))"

    ''' <summary>
    ''' Same expression with the columns qualified by alias t, for queries that alias or join
    ''' cat_clientes.
    ''' </summary>
    Public Function ExpresionDatosFiscalesDe(t As String) As String
        Return "UPPER(TRIM(COALESCE(" & t & ".rfc::text,''))) || '|' || UPPER(TRIM(COALESCE(NULLIF(TRIM(" & t & ".razon_social),''), " & t & ".nombre))) || '|' || TRIM(COALESCE(" & t & ".cp_fiscal,'')) || '|' || TRIM(COALESCE(" & t & ".regimen_fiscal,''))"
    End Function

    Public Function ExpresionValidadoDe(t As String) As String
        Return "(" & t & ".sat_validado_datos IS NOT NULL AND " & t & ".sat_validado_datos = " & ExpresionDatosFiscalesDe(t) & ")"
    End Function

    ''' <summary>
    ''' Each missing item adds a phrase ending in ', '. TRIM BOTH strips the trailing separator, and
    ''' NULLIF turns an empty list into NULL. For example, a blank regime on an unvalidated client
    ''' gives 'sin regimen fiscal, sin validar en el SAT'.
    ''' </summary>
    Public Function ExpresionFaltaFiscalCliente(t As String) As String
        Dim rfc As String = "UPPER(TRIM(COALESCE(" & t & ".rfc::text,'')))"
        Dim satExento As String = "(" & t & ".es_extranjero OR " & rfc & " = 'XEXX010101000')"
        Return "NULLIF(TRIM(BOTH ', ' FROM CASE WHEN length(" & rfc & ") NOT IN (12,13) THEN 'sin RFC valido, ' ELSE '' END || CASE WHEN TRIM(COALESCE(" & t & ".regimen_fiscal,''))='' THEN 'sin regimen fiscal, ' ELSE '' END || " & "CASE WHEN TRIM(COALESCE(" & t & ".cp_fiscal,''))='' THEN 'sin CP fiscal, ' ELSE '' END || CASE WHEN TRIM(COALESCE(" & t & ".uso_cfdi_default,''))='' THEN 'sin uso de CFDI, ' ELSE '' END || CASE WHEN " & satExento & " OR " & rfc & " = 'XAXX010101000' OR " & ExpresionValidadoDe(t) & " THEN '' ELSE 'sin validar en el SAT' END), '')"
    End Function

    ''' <summary>
    ''' Returns Nothing when the client is missing, exempt or validated, and otherwise a message for
    ''' the user; it runs inside the caller's transaction. The CASE turns a NULL condition into
    ''' FALSE, so GetBoolean always reads a value.
    ''' </summary>
    Public Function MotivoClienteSinValidarSat(cn As NpgsqlConnection, tx As NpgsqlTransaction, clienteId As Integer) As String
        Dim rfc As String = "UPPER(TRIM(COALESCE(c.rfc::text,'')))"
        Using comando As New NpgsqlCommand("SELECT COALESCE(c.nombre,''), CASE WHEN c.es_extranjero OR " & rfc & " IN ('XEXX010101000','XAXX010101000') OR " & ExpresionValidadoDe("c") & " THEN TRUE ELSE FALSE END FROM cat_clientes c WHERE c.id=@c", cn, tx)
            comando.Parameters.AddWithValue("@c", clienteId)
            Using dr As NpgsqlDataReader = comando.ExecuteReader()
                If Not dr.Read() Then
                    Return Nothing
                End If
                If dr.GetBoolean(1) Then
                    Return Nothing
                End If
                Return "El cliente " & dr.GetString(0) & " no esta validado en el SAT (o cambio un dato desde que se valido). Pasalo por el validador del SAT en Clientes y vuelve a facturar."
            End Using
        End Using
    End Function

End Module
