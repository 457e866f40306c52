Option Strict On
Option Explicit On

Imports Npgsql

''' <summary>
''' Dias festivos para el calculo de la nomina MEXICO (LFT Art. 74 y Art. 75).
''' Incluye: catalogo de fechas de ley por ano, siembra de esas fechas en nom_dias_festivos,
''' festivos descansados pagables y doble paga por festivo trabajado.
''' </summary>
Public Module DiasFestivosPos

    ' Siembra antigua de fechas fijas (ano 2027). Un catalogo igual a esta se considera
    ' fallback y puede volver a sembrarse con las fechas de ley completas.
    Private ReadOnly SiembraVieja() As Date = {
        New Date(2027, 1, 1), New Date(2027, 2, 1), New Date(2027, 3, 15),
        New Date(2027, 5, 1), New Date(2027, 9, 16), New Date(2027, 11, 15),
        New Date(2027, 12, 25)
    }

    ''' <summary>Devuelve los dias festivos OFICIALES (art. 74 LFT) de un ano, con su nombre.
    ''' Incluye los fijos de ley y los rotativos. No incluye festivos estatales ni patronales.</summary>
    Public Function FechasDeLey(anio As Integer) As List(Of (Fecha As Date, Nombre As String))
        ' The list is built in calendar order. Rotating holidays are inserted between the fixed
        ' ones, so appending at the end would break that order.
        Dim l As New List(Of (Date, String)) From {
            (New Date(anio, 1, 1), "Año Nuevo"),
            (EnesimoDiaDelMes(anio, 2, DayOfWeek.Monday, 1), "Día de la Constitución"),
            (EnesimoDiaDelMes(anio, 3, DayOfWeek.Monday, 3), "Natalicio de Benito Juárez"),
            (New Date(anio, 5, 1), "Día del Trabajo")
        }
        ' Jornada electoral federal: primer domingo de junio cada 3 anos (2024, 2027, 2030...).
        If anio Mod 3 = 2 Then l.Add((EnesimoDiaDelMes(anio, 6, DayOfWeek.Sunday, 1), "Jornada electoral federal"))
        ' From here on, Add keeps the calendar order.
        l.Add((New Date(anio, 9, 16), "Día de la Independencia"))
        ' Every six years: 2024 Mod 6 = 2 and 2030 Mod 6 = 2, so both qualify.
        If anio Mod 6 = 2 Then l.Add((New Date(anio, 10, 1), "Transmisión del Poder Ejecutivo Federal"))
        l.Add((EnesimoDiaDelMes(anio, 11, DayOfWeek.Monday, 3), "Revolución Mexicana"))
        l.Add((New Date(anio, 12, 25), "Navidad"))
        Return l
    End Function

    ''' <summary>
    ''' n must keep the date inside the month. Callers pass at most 3, which always fits.
    ''' </summary>
    Private Function EnesimoDiaDelMes(anio As Integer, mes As Integer, dia As DayOfWeek, n As Integer) As Date
        Dim d As New Date(anio, mes, 1)
        ' Steps forward to the first day of the month that falls on that weekday.
        While d.DayOfWeek <> dia : d = d.AddDays(1) : End While
        ' Example: March 1, 2027 is a Monday, so the third Monday is March 1 + 14 days = March 15.
        Return d.AddDays(7 * (n - 1))
    End Function

    ''' <summary>True si el conjunto de fechas es exactamente la siembra antigua de 7 fechas
    ''' fijas (sin contar el 2-nov). Cualquier otro conjunto se respeta tal cual.</summary>
    Public Function EsSiembraVieja(fechas As IEnumerable(Of Date)) As Boolean
        ' The dates are compared as full dates, so only a set from 2027 can ever match.
        Dim distintas = fechas.Select(Function(f) f.Date).Where(Function(f) f <> New Date(2027, 11, 2)).Distinct().ToList()
        ' Equal count plus containment of all 7 dates means the two sets are exactly equal.
        Return distintas.Count = SiembraVieja.Length AndAlso SiembraVieja.All(Function(s) distintas.Contains(s))
    End Function

    ''' <summary>Calcula cuantos festivos descansados deben pagarse al empleado (art. 75 LFT).
    ''' Si solo se pagan con dias trabajados, se limitan a los dias trabajados del periodo
    ''' menos uno. El pago del festivo trabajado se calcula aparte con PagoFestivoTrabajado().</summary>
    Public Function FestivosPagables(festivosDescansados As Integer,
                                     soloDiasTrabajados As Boolean,
                                     diasTrabajadosPeriodo As Integer) As Integer
        If festivosDescansados <= 0 Then Return 0
        If Not soloDiasTrabajados Then Return festivosDescansados
        ' Example: 3 holidays with 2 days worked gives Min(3, 1) = 1. Zero or one day worked gives
        ' 0.
        Return Math.Min(festivosDescansados, Math.Max(0, diasTrabajadosPeriodo - 1))
    End Function

    ''' <summary>Monto de doble paga por los festivos trabajados (art. 75): sueldo diario por
    ''' dos por cada festivo trabajado. Cero si no aplica pago doble.</summary>
    Public Function PagoFestivoTrabajado(sueldoDiario As Decimal, festivosTrabajados As Integer, pagoDoble As Boolean) As Decimal
        ' Zero or negative inputs give 0, never a negative amount.
        If Not pagoDoble OrElse festivosTrabajados <= 0 OrElse sueldoDiario <= 0D Then Return 0D
        ' Example: 500 daily × 2 × 3 holidays = 3000.
        Return sueldoDiario * 2D * festivosTrabajados
    End Function

    ''' <summary>Dias festivos registrados para un rango, en una transaccion (para calculo).</summary>
    Public Function CargarFestivos(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                   desde As Date, hasta As Date) As Dictionary(Of Date, String)
        Dim dic As New Dictionary(Of Date, String)
        ' BETWEEN includes both ends. NULL descriptions arrive as empty strings.
        Using cmd As New NpgsqlCommand("SELECT fecha, COALESCE(descripcion,'') FROM nom_dias_festivos WHERE fecha BETWEEN @d AND @h", cn, tx)
            cmd.Parameters.AddWithValue("@d", desde.Date)
            cmd.Parameters.AddWithValue("@h", hasta.Date)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    Dim nom = dr.GetString(1)
                    ' A repeated date overwrites the earlier entry instead of throwing.
                    dic(dr.GetDateTime(0).Date) = If(nom = "", "Día festivo", nom)
                End While
            End Using
        End Using
        Return dic
    End Function

    ''' <summary>Asegura que el catalogo traiga las fechas de ley para el ano actual y el
    ''' siguiente. Corrige los nombres con caracteres invalidos y siembra las fechas de ley solo
    ''' si el ano no tiene festivos o solo trae la siembra antigua; un catalogo propio de la
    ''' empresa se respeta. Idempotente: ON CONFLICT DO NOTHING. Devuelve cuantos renglones
    ''' nuevos sembro.</summary>
    Public Function AsegurarFestivosDeLey(cn As NpgsqlConnection, Optional hoy As Date? = Nothing) As Integer
        ' Passing hoy makes the seeded years predictable instead of depending on the clock.
        Dim d As Date = If(hoy, Date.Today)
        Dim n As Integer = 0
        ' Borra el 2-nov (Dia de Muertos) sembrado con caracteres invalidos en la descripcion.
        Using c As New NpgsqlCommand(
            "DELETE FROM nom_dias_festivos WHERE EXTRACT(MONTH FROM fecha)=11 AND EXTRACT(DAY FROM fecha)=2 AND strpos(descripcion, chr(65533)) > 0 AND descripcion LIKE '%Muertos%'", cn)
            ' This runs outside any transaction and for every year, not just the two seeded here.
            c.ExecuteNonQuery()
        End Using
        ' Para cada ano: actualiza los nombres mal escritos de las fechas legales y siembra las
        ' faltantes; la siembra de cada ano va en su propia transaccion.
        For Each anio In New Integer() {d.Year, d.Year + 1}
            Dim ley = FechasDeLey(anio)
            For Each l In ley
                ' Only names containing the replacement character U+FFFD are overwritten. Correct
                ' names are left as they are.
                Using c As New NpgsqlCommand("UPDATE nom_dias_festivos SET descripcion=@d WHERE fecha=@f AND strpos(descripcion, chr(65533)) > 0", cn)
                    c.Parameters.AddWithValue("@d", l.Nombre)
                    c.Parameters.AddWithValue("@f", l.Fecha)
                    c.ExecuteNonQuery()
                End Using
            Next
            Dim existentes As New List(Of Date)
            ' This reads after the cleanup above, so removed rows do not count as existing.
            Using c As New NpgsqlCommand("SELECT fecha FROM nom_dias_festivos WHERE fecha BETWEEN @i AND @f", cn)
                c.Parameters.AddWithValue("@i", New Date(anio, 1, 1))
                c.Parameters.AddWithValue("@f", New Date(anio, 12, 31))
                Using dr = c.ExecuteReader()
                    While dr.Read() : existentes.Add(dr.GetDateTime(0).Date) : End While
                End Using
            End Using
            ' Solo siembra si el ano no tiene festivos o solo trae la siembra antigua.
            If existentes.Count > 0 AndAlso Not EsSiembraVieja(existentes) Then Continue For
            ' Each year commits on its own. A failure in the second year leaves the first year
            ' seeded.
            Using tx = cn.BeginTransaction()
                For Each l In ley
                    ' ON CONFLICT (fecha) needs a unique constraint on fecha. Rows that are
                    ' skipped return 0, so n counts only new rows.
                    Using c As New NpgsqlCommand("INSERT INTO nom_dias_festivos (fecha, descripcion) VALUES (@f,@d) ON CONFLICT (fecha) DO NOTHING", cn, tx)
                        c.Parameters.AddWithValue("@f", l.Fecha)
                        c.Parameters.AddWithValue("@d", l.Nombre)
                        n += c.ExecuteNonQuery()
                    End Using
                Next
                ' Without Commit, disposing the transaction rolls back that year's inserts.
                tx.Commit()
            End Using
        Next
        If n > 0 Then Console.WriteLine("Dias festivos de ley sembrados: " & n)
        Return n
    End Function
End Module
