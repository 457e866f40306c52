''' <summary>
''' Explica en lenguaje sencillo, para POS, que significa el Sueldo de un
''' empleado segun su tipo de pago, incluyendo el modo "dias del periodo".
''' Devuelve un texto que describe el calculo concreto con el sueldo capturado
''' o con un monto de ejemplo. Sin BD; logica pura de presentacion.
''' </summary>
Public Module SueldoExplicacionPos

    ''' <summary>
    ''' Explicacion corta del sueldo de un empleado. tipoPago: DIARIO, SEMANAL,
    ''' QUINCENAL, MENSUAL (vacio = SEMANAL). modoDias = "DIAS_PERIODO" saca el
    ''' diario entre los dias naturales del periodo. Si el sueldo no es mayor
    ''' que 0 usa un monto de ejemplo.
    ''' </summary>
    Public Function ExplicarSueldo(tipoPago As String, sueldo As Decimal, modoDias As String) As String
        ' A null pay type counts as empty, so it falls back to SEMANAL. Any other unknown value
        ' falls through to the generic period text, upper-cased.
        Dim tp As String = (If(tipoPago, "")).Trim().ToUpperInvariant()
        If tp = "" Then tp = "SEMANAL"
        ' The mode is matched ignoring case and surrounding spaces. A null mode means the usual
        ' days-worked calculation.
        Dim semanalPorDias As Boolean = String.Equals((If(modoDias, "")).Trim(), "DIAS_PERIODO",
                                                       StringComparison.OrdinalIgnoreCase)

        ' Sin sueldo capturado se usan montos de ejemplo: diario 500,
        ' semanal 3000 y los demas periodos 6000.
        Dim p As Func(Of Decimal, String) = Function(v) FormatoPos.MonedaConSigno(v)

        If tp = "DIARIO" Then
            ' A zero or negative salary shows the example amount instead of a real one.
            Dim sd As Decimal = If(sueldo > 0D, sueldo, 500D)
            Return "Sueldo DIARIO: se captura lo de UN dia." & vbCrLf &
                   "Se paga por dia trabajado: " & p(sd) & " x 6 dias = " & p(sd * 6D) & " en una semana de 6 dias." & vbCrLf &
                   "Una falta descuenta " & p(sd) & "."
        End If

        If tp = "SEMANAL" Then
            If semanalPorDias Then
                ' Modo "dias del periodo": la semana (7 dias) NO equivale a lo
                ' del dia; el diario sale entre los 7 dias naturales.
                Dim sd As Decimal = If(sueldo > 0D, sueldo, 3000D)
                ' With the example 3000, the daily rate is 3000 / 7 ≈ 428.57, not 3000 / 6.
                Return "Sueldo SEMANAL: lo de la semana COMPLETA (6 dias trabajados + el descanso), no lo de un dia." & vbCrLf &
                       "Esta sucursal saca el diario entre los 7 dias naturales: " & p(sd) & " / 7 = " & p(sd / 7D) & " por dia." & vbCrLf &
                       "Si sabes lo diario: " & p(sd / 7D) & " x 7 = " & p(sd) & " (6 trabajados + 1 de descanso)." & vbCrLf &
                       "Una falta descuenta " & p(sd / 7D) & "."
            End If
            ' With the example 3000, the daily rate is 3000 / 6 = 500, and the rest day is not
            ' paid on top.
            Dim sm As Decimal = If(sueldo > 0D, sueldo, 3000D)
            Return "Sueldo SEMANAL: lo de la semana COMPLETA, no lo de un dia. Paga los 6 dias trabajados y el descanso va incluido." & vbCrLf &
                   "Ejemplo: " & p(sm) & " / 6 = " & p(sm / 6D) & " por dia trabajado." & vbCrLf &
                   "Si sabes lo diario: " & p(sm / 6D) & " x 6 = " & p(sm) & " (el descanso NO se suma aparte)." & vbCrLf &
                   "Una falta descuenta " & p(sm / 6D) & ". Si capturas lo de un dia, eso se le paga a la semana."
        End If

        ' Every type other than DIARIO and SEMANAL lands here. For example, 6000 gives 400 a day
        ' over 15 calendar days, or 500 a day over 12 days.
        Dim s As Decimal = If(sueldo > 0D, sueldo, 6000D)
        If semanalPorDias Then
            Return "Sueldo " & tp & ": lo del periodo COMPLETO, no lo de un dia." & vbCrLf &
                   "El diario sale entre los dias naturales del periodo; por ejemplo, en uno de 15 dias: " & p(s) & " / 15 = " & p(s / 15D) & "." & vbCrLf &
                   "Una falta descuenta ese diario."
        End If
        Return "Sueldo " & tp & ": lo del periodo COMPLETO, no lo de un dia." & vbCrLf &
               "El diario sale entre los dias del periodo (trabajados + faltas); por ejemplo, con 12: " & p(s) & " / 12 = " & p(s / 12D) & "." & vbCrLf &
               "Una falta descuenta ese diario."
    End Function

End Module
