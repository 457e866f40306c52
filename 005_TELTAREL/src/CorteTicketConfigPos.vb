' Holds the settings that shape a shift-close ticket: which report sections are hidden and how
' large a cash shortage is tolerated. Section codes are parsed against the fixed Secciones list.
' DeSesion reads both settings for one cash session from its branch and company, and falls back to
' the factory constants when the row or a value is missing. LlevaPagare then compares a shortage
' against the tolerated amount.
Imports Npgsql

Public Module CorteTicketConfigPos

    Public Const OcultasDeFabrica As String = "AUTORIZACIONES"
    Public Const FaltantePermitidoDeFabrica As Decimal = 50D

    ''' <summary>
    ''' Ordered code/label pairs; only these codes survive parsing, and this order is the order
    ''' Normalizar writes them in.
    ''' </summary>
    Public ReadOnly Secciones As (String, String)() =
        New (String, String)() {
            ("MOVIMIENTOS", "Movimientos de efectivo"),
            ("DOCUMENTOS", "Documentos del turno"),
            ("DEVOLUCIONES", "Devoluciones del turno"),
            ("FORMAS_PAGO", "Formas de pago y vouchers"),
            ("DESGLOSE", "Efectivo que se entrega (billetes)"),
            ("AUTORIZACIONES", "Autorizaciones del turno")}

    Public Function LeerOcultas(texto As String) As HashSet(Of String)
        Dim codigos = Secciones.Select(Function(s) s.Item1).ToList()
        Dim resultado As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Null text is treated as empty, and commas, semicolons and spaces all separate codes, so
        ' "movimientos; foo,Desglose" yields MOVIMIENTOS and DESGLOSE while the unknown foo is
        ' dropped.
        For Each pieza In (If(texto, "")).Split({","c, ";"c, " "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim c = pieza.Trim().ToUpperInvariant()
            If codigos.Contains(c) Then resultado.Add(c)
        Next
        Return resultado
    End Function

    Public Function Normalizar(texto As String) As String
        Dim oc = LeerOcultas(texto)
        ' Output is deduplicated and follows Secciones order, e.g. "desglose,movimientos,desglose"
        ' becomes "MOVIMIENTOS,DESGLOSE".
        Return String.Join(",", Secciones.Where(Function(s) oc.Contains(s.Item1)).Select(Function(s) s.Item1))
    End Function

    Public Function DeSesion(cn As NpgsqlConnection, cajaSesionId As Long) As (Permitido As Decimal, Ocultas As HashSet(Of String))
        ' When the branch flag is off or null the CASE yields 0, so the factory amount of 50
        ' applies only when the session row is absent or when the flag is on with a null amount.
        Using cmd As New NpgsqlCommand("SELECT CASE WHEN s.faltante_permitido_activo THEN s.faltante_permitido ELSE 0 END, " &
                                       "e.corte_secciones_ocultas " &
                                       "FROM ven_caja_sesiones cs " &
                                       "INNER JOIN sis_sucursales s ON s.id = cs.sucursal_id " &
                                       "INNER JOIN tes_empresas e ON e.id = s.empresa_id WHERE cs.id=@id", cn)
            cmd.Parameters.AddWithValue("@id", cajaSesionId)
            Using dr = cmd.ExecuteReader()
                ' An unknown session id gets both factory settings instead of an error.
                If Not dr.Read() Then Return (FaltantePermitidoDeFabrica, LeerOcultas(OcultasDeFabrica))
                Return (If(dr.IsDBNull(0), FaltantePermitidoDeFabrica, dr.GetDecimal(0)),
                        LeerOcultas(If(dr.IsDBNull(1), OcultasDeFabrica, dr.GetString(1))))
            End Using
        End Using
    End Function

    Public Function LlevaPagare(faltante As Decimal, permitido As Decimal) As Boolean
        ' With permitido 50, a shortage of 50 returns True and 49.99 returns False; with permitido
        ' 0 any positive shortage returns True, and zero or a negative value never does.
        Return faltante > 0D AndAlso faltante >= permitido
    End Function

End Module
