''' <summary>
''' All functions here compare dates as given, so callers pass dates without a time part. Sunday is
''' detected through CInt(DayOfWeek) = 0.
''' </summary>
Public Module NominaPeriodoPos
    ''' <summary>Último día en que el negocio opera dentro de [inicio, fin]:
    ''' si la sucursal no abre en domingo, el último día que no es domingo.
    ''' El Domingo es DayOfWeek = 0.</summary>
    Public Function UltimoDiaLaborable(inicio As Date,
                                       fin As Date,
                                       abreDomingo As Boolean) As Date
        ' A reversed range, or a branch that opens on Sunday, gets fin back unchanged.
        If abreDomingo OrElse fin < inicio Then Return fin
        Dim d As Date = fin
        ' This walks back from fin. For a Monday–Sunday week it returns the Saturday.
        While d >= inicio
            If CInt(d.DayOfWeek) <> 0 Then Return d
            d = d.AddDays(-1)
        End While
        ' This is reached only when every day in the range is a Sunday, such as a one-day Sunday
        ' range. Then fin is kept rather than returning a date outside the range.
        Return fin
    End Function

    ''' <summary>Se considera concluido el periodo cuando hoy es igual o
    ''' posterior al ultimo dia laborable.</summary>
    Public Function PeriodoConcluido(inicio As Date,
                                     fin As Date,
                                     abreDomingo As Boolean,
                                     hoy As Date) As Boolean
        ' When abreDomingo is True this is simply fin <= hoy.
        Return UltimoDiaLaborable(inicio, fin, abreDomingo) <= hoy
    End Function

    ''' <summary>La fecha de reingreso sustituye a la de ingreso si es posterior.
    ''' Sin ninguna de las dos, y si se permite, el alta sirve de respaldo.
    ''' Sin fecha alguna se usa el inicio del periodo. La primera checada gana
    ''' si ocurrió antes que esa fecha.
    ''' Nunca se desborda el periodo de captura.</summary>
    Public Function InicioVigencia(inicioPeriodo As Date,
                                   fechaIngreso As Date?,
                                   fechaReingreso As Date?,
                                   fechaAlta As Date?,
                                   primeraChecada As Date?,
                                   permiteRespaldoAlta As Boolean) As Date
        Dim vigencia As Date? = fechaIngreso
        ' Reingreso wins only when its date is strictly later. On the same date, ingreso is kept.
        If fechaReingreso.HasValue AndAlso (Not vigencia.HasValue OrElse vigencia.Value.Date < fechaReingreso.Value.Date) Then
            vigencia = fechaReingreso
        End If
        ' The alta date is considered only when neither ingreso nor reingreso exists.
        If Not vigencia.HasValue AndAlso permiteRespaldoAlta Then
            vigencia = fechaAlta
        End If
        ' Without any date, primeraChecada is ignored.
        If Not vigencia.HasValue Then Return inicioPeriodo

        Dim resultado As Date = vigencia.Value.Date
        If primeraChecada.HasValue AndAlso primeraChecada.Value.Date < resultado Then
            resultado = primeraChecada.Value.Date
        End If
        ' This clamps the result so it never falls before the period start, even when an earlier
        ' checada pulled it back.
        If resultado < inicioPeriodo Then Return inicioPeriodo
        Return resultado
    End Function

    ''' <summary>Describe por qué un periodo ya concluido queda cerrado antes de
    ''' su fecha de fin: la sucursal no opera el Domingo, de modo que su último
    ''' día real de trabajo fue el UltimoDiaLaborable. Si el periodo ya terminó
    ''' o aún no concluye se devuelve cadena vacía.</summary>
    Public Function MotivoCierreAnticipado(inicio As Date,
                                           fin As Date,
                                           abreDomingo As Boolean,
                                           hoy As Date) As String
        ' A period that has already reached fin did not close early.
        If fin <= hoy Then Return ""
        ' Together with the previous check, a message appears only when hoy falls between the last
        ' working day and fin. With abreDomingo True that span is empty.
        If Not PeriodoConcluido(inicio, fin, abreDomingo, hoy) Then Return ""
        Return $"El periodo termina el {fin.ToString(FormatoPos.FormatoFecha)}, " &
               "pero esta sucursal no abre en domingo: su ultimo dia con " &
               $"trabajo fue el {UltimoDiaLaborable(inicio, fin, abreDomingo).ToString(FormatoPos.FormatoFecha)}."
    End Function

    ''' <summary>Valida si un rango capturado manualmente representa íntegramente
    ''' un periodo válido. Evita que, por ejemplo, un periodo semanal que cruza dos
    ''' meses se guarde como un "mes" ficticio y desfase la nómina.</summary>
    Public Function MotivoRangoInvalido(tipoPeriodo As String, diaInicio As Integer, inicio As Date, fin As Date) As String
        ' A null type becomes "" and returns early. That keeps the later tipoPeriodo.Trim() safe.
        Dim t = If(tipoPeriodo, "").ToUpperInvariant().Trim()
        ' Unrecognised period types are not validated and always pass.
        If t <> "SEMANAL" AndAlso t <> "CATORCENAL" AndAlso t <> "CATORCENA" AndAlso t <> "QUINCENAL" AndAlso t <> "MENSUAL" AndAlso t <> "DIARIO" Then
            Return ""
        End If

        Dim pInicio As Date, pFin As Date
        Dim rango = NominaPrenominaPos.PeriodoQueContiene(inicio.Date, tipoPeriodo, diaInicio)
        pInicio = rango.Item1
        pFin = rango.Item2

        ' The capture must match the containing period exactly at both ends.
        If pInicio = inicio.Date AndAlso pFin = fin.Date Then
            Return ""
        End If

        Return $"Un periodo {tipoPeriodo.Trim().ToLowerInvariant()} que incluye el {inicio.ToString(FormatoPos.FormatoFecha)} " &
               $"va del {pInicio.ToString(FormatoPos.FormatoFecha)} al {pFin.ToString(FormatoPos.FormatoFecha)}, " &
               $"y esta captura va del {inicio.ToString(FormatoPos.FormatoFecha)} al {fin.ToString(FormatoPos.FormatoFecha)}."
    End Function
End Module
