' Warns about earlier prenomina periods left unclosed before a start date, rebuilds daily opening
' records from employee check-ins, and converts loosely typed database values to TimeSpan, String,
' Decimal, Integer and Boolean with fallbacks. The warning runs inside the caller's connection and
' transaction, and it walks periods forward with SiguientePeriodo and PeriodoCerrado.
' RecalcularAperturas must delete before it inserts, so out-of-tolerance openings are gone before
' the rebuild. The converters return a default on Nothing, DBNull or unparsable text.
Imports Npgsql

Partial Public Module NominaPrenominaPos

    ' Avisa si la sucursal tiene periodos anteriores sin cerrar antes de
    ' la fecha de inicio indicada
    Private Function AvisoNominaAnteriorSinCerrar(cn As NpgsqlConnection, tx As NpgsqlTransaction, sucursalId As Integer, inicio As Date) As String
        ' A non-positive branch id yields no warning and runs no query.
        If sucursalId <= 0 Then Return ""
        Dim ultimoFin As Date? = Nothing
        ' Only the branch's default period type counts here; a branch with no config row falls
        ' back to periodo_id 1.
        Using cmd As New NpgsqlCommand("SELECT MAX(fecha_fin) FROM nom_prenominas WHERE sucursal_id=@s AND fecha_fin < @i AND estado='CERRADA' AND " &
                                       "periodo_id=COALESCE((SELECT periodo_default_id FROM nom_sucursal_config WHERE sucursal_id=@s),1)", cn, tx)
            cmd.Parameters.AddWithValue("@s", sucursalId)
            cmd.Parameters.AddWithValue("@i", inicio)
            Dim o = cmd.ExecuteScalar()
            ' MAX returns one NULL row when nothing matches, so DBNull leaves ultimoFin empty and
            ' control falls through to the open-prenomina query below.
            If o IsNot Nothing AndAlso Not Convert.IsDBNull(o) Then ultimoFin = Convert.ToDateTime(o)
        End Using
        If ultimoFin.HasValue Then
            Dim cfg = ObtenerConfiguracionPeriodo(cn, sucursalId)
            Dim pendientes As New List(Of String)

            ' The walk starts at the period after the last closed one, and each later step starts
            ' from the previous period's end.
            Dim actual = SiguientePeriodo(ultimoFin.Value, cfg.Item1, cfg.Item2)
            Dim guard As Integer = 0

            ' The guard stops the loop after 52 periods, even if there is a long gap or a step
            ' fails to advance past inicio.
            While actual.Item1 < inicio AndAlso guard < 52
                If Not PeriodoCerrado(cn, tx, sucursalId, actual.Item1, actual.Item2) Then
                    ' Every period that PeriodoCerrado does not report as closed is listed,
                    ' whether or not it was calculated, as "start - end" in
                    ' FormatoPos.FormatoFecha.
                    pendientes.Add($"{actual.Item1.ToString(FormatoPos.FormatoFecha)} - {actual.Item2.ToString(FormatoPos.FormatoFecha)}")
                End If

                actual = SiguientePeriodo(actual.Item2, cfg.Item1, cfg.Item2)
                guard += 1
            End While

            If pendientes.Count > 0 Then
                Return $"Esta sucursal tiene {pendientes.Count} periodo(s) anterior(es) SIN CERRAR " &
                       "(algunos pueden ni siquiera estar calculados):" &
                       vbLf & vbLf & String.Join(vbLf, pendientes) &
                       vbLf & vbLf & "Revisalos antes de seguir, para no dejar nominas atrasadas sin cerrar."
            End If

            Return ""
        End If

        ' This is reached only when no closed period of the default type ends before inicio; it
        ' then reports just the latest non-closed prenomina ending before inicio, of any period
        ' type.
        Using cmd As New NpgsqlCommand("SELECT fecha_inicio, fecha_fin FROM nom_prenominas WHERE sucursal_id=@s AND estado <> 'CERRADA' AND fecha_fin < @i ORDER BY fecha_fin DESC LIMIT 1", cn, tx)
            cmd.Parameters.AddWithValue("@s", sucursalId)
            cmd.Parameters.AddWithValue("@i", inicio)
            Using dr = cmd.ExecuteReader()
                ' An empty string means there is nothing to warn about.
                If Not dr.Read() Then Return ""
                Return "La prenomina del " & dr.GetDateTime(0).ToString(FormatoPos.FormatoFecha) & " al " & dr.GetDateTime(1).ToString(FormatoPos.FormatoFecha) & " sigue abierta."
            End Using
        End Using
    End Function

    ' Re-alinea las aperturas con la primera checada del personal de
    ' apertura, para los dias del rango. Idempotente: limpia y reinserta.
    ' Limpia antes las aperturas falsas (las que caen despues de la
    ' tolerancia de entrada) para que las sucursales afectadas se
    ' corrijan solas al recalcular
    Private Sub RecalcularAperturas(cn As NpgsqlConnection, tx As NpgsqlTransaction, inicio As Date, fin As Date)
        ' Limpiar solo las aperturas falsas: hora_apertura que cae despues
        ' de la tolerancia justa de entrada (hora_entrada + retardo +
        ' entrada valida). Las aperturas reales (a la hora o poco retardosas)
        ' se respetan y no se borran
        Using cmd As New NpgsqlCommand("DELETE FROM chk_aperturas_diarias a USING nom_sucursal_config c " &
            "WHERE c.sucursal_id = a.sucursal_id AND a.fecha BETWEEN @i AND @f " &
            "  AND a.hora_apertura > c.hora_entrada " &
            "      + make_interval(mins => c.tiempo_retardo + c.entrada_valida_min)", cn, tx)
            cmd.Parameters.AddWithValue("@i", inicio)
            cmd.Parameters.AddWithValue("@f", fin)
            ' Branches without a nom_sucursal_config row lose no openings here, because the USING
            ' join needs a config row.
            cmd.ExecuteNonQuery()
        End Using
        ' DISTINCT ON with ORDER BY fecha_hora keeps, per branch and day, the earliest check-in of
        ' an active opener within the cutoff. Without config the cutoff is 07:30 + 10 + 30 minutes
        ' = 08:10. On conflict, LEAST keeps the earlier time and its employee, so rerunning never
        ' moves an opening later.
        Using cmd As New NpgsqlCommand(
            "INSERT INTO chk_aperturas_diarias (sucursal_id, fecha, hora_apertura, empleado_id, updated_at) " &
            "SELECT DISTINCT ON (ea.sucursal_id, c.fecha_hora::date) " &
            "       ea.sucursal_id, c.fecha_hora::date, c.fecha_hora::time, c.empleado_id, now() " &
            "FROM chk_encargados_apertura ea " &
            "INNER JOIN chk_checadas c ON c.empleado_id = ea.empleado_id " &
            "LEFT JOIN nom_sucursal_config sc ON sc.sucursal_id = ea.sucursal_id " &
            "WHERE ea.activo AND c.fecha_hora::date BETWEEN @i AND @f " &
            "  AND c.fecha_hora::time <= COALESCE(sc.hora_entrada, TIME '07:30:00') " &
            "      + make_interval(mins => COALESCE(sc.tiempo_retardo,10) + COALESCE(sc.entrada_valida_min,30)) " &
            "ORDER BY ea.sucursal_id, c.fecha_hora::date, c.fecha_hora " &
            "ON CONFLICT (sucursal_id, fecha) DO UPDATE SET " &
            "hora_apertura = LEAST(chk_aperturas_diarias.hora_apertura, EXCLUDED.hora_apertura), " &
            "empleado_id = CASE WHEN EXCLUDED.hora_apertura < chk_aperturas_diarias.hora_apertura " &
            "                   THEN EXCLUDED.empleado_id ELSE chk_aperturas_diarias.empleado_id END, " &
            "updated_at = now()", cn, tx)
            cmd.Parameters.AddWithValue("@i", inicio)
            cmd.Parameters.AddWithValue("@f", fin)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function ObtenerHora(valor As Object, horaDefault As TimeSpan) As TimeSpan
        If valor Is Nothing OrElse Convert.IsDBNull(valor) Then Return horaDefault
        ' A native TimeSpan passes through; other values are parsed from their text, e.g. "08:15"
        ' gives 8h15m, and anything unparsable gives horaDefault.
        If TypeOf valor Is TimeSpan Then Return DirectCast(valor, TimeSpan)
        Dim resultado As TimeSpan
        If TimeSpan.TryParse(valor.ToString, resultado) Then Return resultado
        Return horaDefault
    End Function

    Private Function Texto(valor As Object) As String
        If valor Is Nothing OrElse Convert.IsDBNull(valor) Then Return ""
        ' Trimming means a whitespace-only value comes back as "".
        Return valor.ToString.Trim
    End Function

    Friend Function ValorDecimal(valor As Object) As Decimal
        If valor Is Nothing OrElse Convert.IsDBNull(valor) Then Return 0D
        Dim resultado As Decimal
        ' NumberStyles.Any with the current culture accepts currency symbols and thousands
        ' separators, and the decimal separator follows the culture; parse failure gives 0.
        If Decimal.TryParse(valor.ToString, Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture, resultado) Then
            Return resultado
        End If
        Return 0D
    End Function

    Friend Function ValorEntero(valor As Object, Optional porDefecto As Integer = 0) As Integer
        If valor Is Nothing OrElse Convert.IsDBNull(valor) Then Return porDefecto
        Dim resultado As Integer
        ' Only integer text parses, so "3.5" or "" returns porDefecto.
        If Integer.TryParse(valor.ToString, resultado) Then
            Return resultado
        End If

        Return porDefecto
    End Function

    Friend Function ValorBooleano(valor As Object) As Boolean
        If valor Is Nothing OrElse Convert.IsDBNull(valor) Then Return False
        If TypeOf valor Is Boolean Then Return CBool(valor)
        Dim entero As Integer
        ' Numeric text is tried first, so "0" is False and "2" is True; then "true"/"false" are
        ' tried; anything else is False.
        If Integer.TryParse(valor.ToString, entero) Then Return entero <> 0
        Dim booleano As Boolean
        If Boolean.TryParse(valor.ToString, booleano) Then Return booleano
        Return False
    End Function

End Module
