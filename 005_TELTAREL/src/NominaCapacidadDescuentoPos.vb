Imports Npgsql
Imports NpgsqlTypes
Imports System.Text
Imports TELTAREL.Bitacora

''' <summary>
''' Finanzas personales del empleado: lo que se le puede prestar y los avisos
''' antes de que se cometa un descuento que lo deja sin sueldo.
'''
''' Todo se calcula de las nominas que ya se cerraron para su pago: el promedio
''' se hace sobre las ultimas nominas reales y asi la capacidad se va ajustando
''' sola mientras le dan o le quitan conceptos.
''' Los bonos no se le amarran, solo reconocen de que se le paga distinto cada
''' periodo. Si todavia no tiene nominas cerradas, se usa su sueldo del
''' catalogo como punto de partida y se dice de donde salio ese numero.
''' Solo informa y avisa: jamas bloquea nada.
''' </summary>
Public Module NominaCapacidadDescuentoPos

    ''' <summary>
    ''' De cuantas nominas cerradas se saca el promedio. Con un promedio de
    ''' varias el sueldo no rebota tanto y si llega una nomina con un bono de
    ''' mas no se asusta a pedir un adelanto que todavia no se va a dar.
    ''' </summary>
    Private Const NominasQuePromedia As Integer = 3

    ''' <summary>
    ''' Lo que ESTE empleado dispone para un prestamo o un adelanto.
    '''
    ''' Sale del promedio de sus ultimas nominas cerradas (las que ya se
    ''' pagaron). Si todavia no tiene ninguna, cae al sueldo del catalogo y asi
    ''' se le cuenta claro de donde salio el numero.
    ''' </summary>
    Public Function DelPeriodo(cn As NpgsqlConnection, empleadoId As Integer) As Capacidad

        Dim cap As New Capacidad With {.Importe = 0D, .Origen = "", .Comprobable = False}

        ' A missing connection or a non-positive id returns the empty result with Comprobable
        ' False, so the warnings stay silent.
        If empleadoId <= 0 OrElse cn Is Nothing Then Return cap

        Try
            ' ---- Lo que vio realmente en sus ultimas nominas cerradas ----
            ' Sueldo + bonos + viajes menos faltas.
            Dim suma As Decimal = 0D
            Dim contadas As Integer = 0
            ' Only the most recent closed payrolls are read; rows sharing an end date go by higher
            ' id first. LIMIT is built from the constant, never from input.
            Using cmdN As New NpgsqlCommand(
                "SELECT (COALESCE(d.sueldo_base,0) + COALESCE(d.bonos,0) + COALESCE(d.viajes,0) - " &
                "COALESCE(d.descuento_faltas,0)) AS disponible " &
                "FROM nom_prenomina_detalle d " &
                "INNER JOIN nom_prenominas n ON n.id = d.prenomina_id " &
                "WHERE d.empleado_id = @e AND n.estado = 'CERRADA' " &
                "ORDER BY n.fecha_fin DESC, n.id DESC LIMIT " & NominasQuePromedia.ToString(), cn)

                cmdN.Parameters.AddWithValue("@e", empleadoId)
                Using rdN As NpgsqlDataReader = cmdN.ExecuteReader()
                    While rdN.Read()
                        ' A NULL total reads as 0 and is then skipped like a negative one.
                        Dim bruto As Decimal = If(rdN.IsDBNull(0), 0D, rdN.GetDecimal(0))
                        ' Los negativos no cuentan: una nomina neta en negativo
                        ' no significa que le pueden pedir dinero.
                        If bruto > 0D Then
                            suma += bruto
                            ' Only positive rows are counted, so the average divides by the rows
                            ' kept. For example, 1200, -50 and 1000 give 2200 / 2 = 1100.
                            contadas += 1
                        End If
                    End While
                End Using
            End Using

            If contadas > 0 Then
                ' Rounded to cents, e.g. 3001 / 3 = 1000.33.
                cap.Importe = Math.Round(suma / contadas, 2)
                cap.Origen = If(contadas = 1, "su ultima nomina cerrada",
                                "sus ultimas " & contadas & " nominas cerradas")
                cap.Comprobable = True
                Return cap
            End If

            ' ---- Aun sin nominas cerradas, se estima con el sueldo del catalogo. ----
            Using cmdE As New NpgsqlCommand(
                "SELECT COALESCE(e.sueldo,0), COALESCE(e.tipo_pago,''), COALESCE(p.dias,7) " &
                "FROM nom_empleados e LEFT JOIN nom_periodos p ON p.id = e.periodo_id " &
                "WHERE e.id = @e", cn)

                cmdE.Parameters.AddWithValue("@e", empleadoId)
                Using rd As NpgsqlDataReader = cmdE.ExecuteReader()
                    ' An employee missing from the catalog gives the empty result.
                    If Not rd.Read() Then Return cap
                    Dim sueldo As Decimal = rd.GetDecimal(0)
                    ' COALESCE turns a missing salary into 0, which counts as having no salary.
                    If sueldo <= 0D Then Return cap

                    Dim tipoPago As String = rd.GetString(1)
                    ' With no period assigned, the LEFT JOIN gives NULL and the period is taken as
                    ' 7 days.
                    Dim dias As Integer = rd.GetInt32(2)

                    ' Diario se lleva al periodo; el resto se paga parejo cada periodo.
                    If tipoPago.Equals("DIARIO", StringComparison.OrdinalIgnoreCase) Then
                        ' Math.Max keeps zero or negative days from wiping out the amount. For
                        ' example, a daily wage of 300 over 7 days gives 2100.
                        cap.Importe = sueldo * Math.Max(1, dias)
                    Else
                        cap.Importe = sueldo
                    End If
                    cap.Origen = "su sueldo del catalogo (todavia no tiene nominas cerradas)"
                    cap.Comprobable = True
                End Using
            End Using
        Catch
            ' Any failure throws away partial values, so callers get the silent empty result and
            ' the flow is not stopped.
            Return New Capacidad With {.Importe = 0D, .Origen = "", .Comprobable = False}
        End Try

        Return cap
    End Function

    ''' <summary>
    ''' Qué tan grande le queda a su nómina un descuento periódico de un préstamo.
    ''' Regresa "" si no hay nada de que avisar.
    ''' </summary>
    Public Function AvisoPrestamo(capacidad As Decimal, origen As String,
                                  descuentoPorPeriodo As Decimal, montoTotal As Decimal) As String

        ' Without a capacity or a discount there is nothing to compare, and this also rules out
        ' dividing by zero below.
        If capacidad <= 0D OrElse descuentoPorPeriodo <= 0D Then Return ""
        If String.IsNullOrWhiteSpace(origen) Then origen = "sus nominas"

        ' A ese ritmo en cuantos periodos quedaria pagado.
        Dim periodos As Integer = 0
        If montoTotal > 0D Then
            ' Ceiling counts a partial last payment as a full period, e.g. 1000 at 300 = 3.33, so
            ' 4 periods. A total of 0 or less leaves 0 and adds no line.
            periodos = CInt(Math.Ceiling(montoTotal / descuentoPorPeriodo))
        End If
        ' A single period is not mentioned.
        Dim enCuantos As String = If(periodos > 1,
            Environment.NewLine & "A ese ritmo tarda " & periodos & " periodos en pagarse.", "")

        ' This check must run before the half check, because any discount at or above capacity
        ' also exceeds half.
        If descuentoPorPeriodo >= capacidad Then
            Return "El abono de " & descuentoPorPeriodo.ToString("C2") & " por periodo se lleva TODO lo que gana." &
                   Environment.NewLine & "Segun " & origen & " dispone de " & capacidad.ToString("C2") & " por periodo." &
                   Environment.NewLine & "Su nomina va a salir en CERO hasta que lo termine de pagar." & enCuantos
        End If

        ' Strictly more than half. With a capacity of 2000, a discount of exactly 1000 returns ""
        ' and 1000.01 warns.
        If descuentoPorPeriodo > capacidad / 2D Then
            Return "El abono de " & descuentoPorPeriodo.ToString("C2") & " se lleva mas de la mitad de lo que gana." &
                   Environment.NewLine & "Segun " & origen & " dispone de " & capacidad.ToString("C2") & " por periodo." & enCuantos
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Aviso de un adelanto por su totalidad.
    ''' Un adelanto se descuenta entero en una sola nomina, asi que si es mas
    ''' grande que lo que gana en un periodo quedaria pendiente periodo tras
    ''' periodo y nunca se cobra. Conviene registrarlo como prestamo.
    ''' Regresa "" si no hay nada de que avisar.
    ''' </summary>
    Public Function AvisoAdelanto(capacidad As Decimal, origen As String, cantidad As Decimal) As String

        If capacidad <= 0D OrElse cantidad <= 0D Then Return ""
        If String.IsNullOrWhiteSpace(origen) Then origen = "sus nominas"

        ' An amount exactly equal to capacity falls through to the half warning, not this one.
        If cantidad > capacidad Then
            Return "Este adelanto de " & cantidad.ToString("C2") & " es MAYOR que todo lo que gana en un periodo." &
                   Environment.NewLine & "Segun " & origen & " dispone de " & capacidad.ToString("C2") & "." &
                   Environment.NewLine & Environment.NewLine &
                   "Un adelanto se descuenta COMPLETO en una sola nomina, asi que este no se va a poder cobrar: se quedaria pendiente periodo tras periodo." &
                   Environment.NewLine & "Si de verdad se le va a entregar esa cantidad, registralo como PRESTAMO y ponle un abono por periodo."
        End If

        If cantidad > capacidad / 2D Then
            Return "Este adelanto de " & cantidad.ToString("C2") & " se lleva mas de la mitad de lo que gana en el periodo." &
                   Environment.NewLine & "Segun " & origen & " dispone de " & capacidad.ToString("C2") & "." &
                   Environment.NewLine & "Se descuenta COMPLETO en una sola nomina."
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Lo que sale del promedio: que tanto junta realmente y de dónde salió.
    ''' </summary>
    Public Structure Capacidad
        ''' <summary>Cuanto recibe en promedio por periodo.</summary>
        Public Importe As Decimal
        ''' <summary>De donde salio el numero, en claro para mostrarle al usuario.</summary>
        Public Origen As String
        ''' <summary>Si habia con que sacarlo; cuando es False se queda en silencio.</summary>
        Public Comprobable As Boolean
    End Structure

End Module
