Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports Npgsql
Imports NpgsqlTypes
Imports System.Text.Json
Imports Serilog

''' <summary>
''' El modulo fiscal de la nomina mexicana: el calculo del dinero que se le
''' paga al empleado (separando lo gravado de lo exento y calculando el ISR a
''' retener) y el timbrado del CFDI 4.0 de nomina (complemento Nomina 1.2)
''' contra Facturama.
''' 
''' En timbrado no se inventa nada. Si una percepcion no tiene mapeo al
''' catalogo del SAT capturado por un humano, no hay regla de exencion vigente
''' o le falta un dato al empleado, el timbrado de ese empleado se detiene y se
''' dice que falta, en vez de mandar al SAT un archivo adivinado.
''' </summary>
Public Module NominaFiscalPos

    ''' <summary>
    ''' Corre el calculo fiscal de la nomina de un empleado: abre su conexion y
    ''' delega al que recibe la conexion. No escribe nada: es lo que se ve en la
    ''' vista previa antes de timbrar.
    ''' </summary>
    Public Function CalcularParaTimbrar(prenominaId As Integer,
                                        empleadoId As Integer) As CalculoFiscalNominaDTO
        ' The private overload only reads, so this preview never writes anything.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Return CalcularParaTimbrar(cn, prenominaId, empleadoId)
        End Using
    End Function

    ''' <summary>
    ''' El calculo fiscal de una nomina de un empleado. Paso a paso:
    '''   1. La prenomina tiene que estar CERRADA: no se liquida una nomina a
    '''      medio capturar.
    '''   2. El tipo de pago de esa nomina tiene que traducir a una periodicidad
    '''      soportada (semanal o quincenal): son las que tienen tabla de
    '''      retencion oficial cargada.
    '''   3. Cada partida del detalle se busca en el mapeo fiscal, por concepto;
    '''      los conceptos de tipo informativo o en cero se saltan. Lo que se
    '''      encuentre se acomoda segun su tratamiento:
    '''        PERCEPCION -> va a percepciones, repartida entre la parte exenta y
    '''        la gravada segun la regla de exencion vigente.
    '''        DEDUCCION  -> va tal cual a deducciones.
    '''        OTRO_PAGO  -> va a "otros pagos" con su propia clave.
    '''        AJUSTA_PERCEPCION_BASE -> se resta del sueldo base que se timbra.
    '''      El concepto 'Sueldos, Salarios Rayas y Jornales' (clave SAT 001) lo
    '''      arma el constructor del JSON a partir del sueldo base.
    '''   4. El ISR se calcula sobre la suma del ingreso gravado del periodo con
    '''      la tabla oficial vigente a la fecha de pago. Si el subsidio para el
    '''      empleo es mayor que el ISR no se retiene nada y la diferencia se
    '''      entrega; si no, lo que sobra del ISR es lo que se retiene. Quien gana
    '''      el salario minimo o menos no tiene retencion ni subsidio entregado.
    '''   5. La seguridad social se calcula sobre el SBC (salario base de
    '''      cotizacion) capturado a mano para el empleado, con las tasas
    '''      oficiales vigentes del IMSS.
    ''' </summary>
    Private Function CalcularParaTimbrar(cn As NpgsqlConnection,
                                         prenominaId As Integer,
                                         empleadoId As Integer) As CalculoFiscalNominaDTO
        ' Exitoso stays False on every early return. It becomes True only at the end, when Errores
        ' is empty. Callers must check Exitoso, not whether the totals are filled.
        Dim resultado As New CalculoFiscalNominaDTO()

        '-- Paso 1: que la nomina este cerrada y buscar su periodo exacto
        Dim fechaInicioTimbrar As Date
        Dim fechaFinTimbrar As Date
        Dim estadoTimbrar As String = ""
        Using cmd As New NpgsqlCommand(
            "SELECT fecha_inicio, fecha_fin, estado FROM nom_prenominas WHERE id=@id", cn)
            cmd.Parameters.AddWithValue("@id", prenominaId)
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then
                    resultado.Errores.Add("No existe la prenomina " & prenominaId.ToString & ".")
                    Return resultado
                End If
                fechaInicioTimbrar = dr.GetDateTime(0)
                fechaFinTimbrar = dr.GetDateTime(1)
                estadoTimbrar = dr.GetString(2)
            End Using
        End Using

        ' The state is compared ignoring case. Any other state, including an empty one, stops the
        ' calculation.
        If Not estadoTimbrar.Equals("CERRADA", StringComparison.OrdinalIgnoreCase) Then
            resultado.Errores.Add("La prenomina " & prenominaId.ToString &
                                  " no esta CERRADA (estado actual: " & estadoTimbrar &
                                  "). Solo se puede timbrar una nomina ya cerrada.")
            Return resultado
        End If

        ' The pay date is the period's end date. Every vigencia lookup keys on it: the ISR table,
        ' UMA, subsidy, minimum wage, SBC and the exemption rules.
        resultado.FechaPago = fechaFinTimbrar
        ' Both ends of the period are counted. For example, the 1st to the 7th is a 6-day
        ' difference plus 1, giving 7 days; the 1st to the 15th gives 15. This count drives the
        ' ISR income limit, the subsidy proration, the exemption weekly tope and the JSON
        ' DaysPaid.
        resultado.DiasPeriodo = CInt((fechaFinTimbrar - fechaInicioTimbrar).TotalDays) + 1

        '-- Paso 2: tipo de pago de la nomina (para la periodicidad del SAT) y
        '-- sueldo del periodo
        Dim sueldoBasePeriodo As Decimal = 0D
        Dim periodicidadNomina As String = ""
        Dim diasTrabajadosEmp As Integer = 0
        Using cmd As New NpgsqlCommand(
            "SELECT sueldo_base, COALESCE(tipo_pago,''), dias_trabajados FROM nom_prenomina_detalle " &
            "WHERE prenomina_id=@p AND empleado_id=@e", cn)
            cmd.Parameters.AddWithValue("@p", prenominaId)
            cmd.Parameters.AddWithValue("@e", empleadoId)
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then
                    resultado.Errores.Add("El empleado " & empleadoId.ToString &
                                          " no tiene detalle en la prenomina " & prenominaId.ToString & ".")
                    Return resultado
                End If
                sueldoBasePeriodo = dr.GetDecimal(0)
                ' A NULL tipo_pago arrives as an empty string, which PeriodicidadSatDe rejects.
                periodicidadNomina = dr.GetString(1)
                diasTrabajadosEmp = dr.GetInt32(2)
            End Using
        End Using

        resultado.PeriodicidadSat = PeriodicidadSatDe(periodicidadNomina)
        If resultado.PeriodicidadSat Is Nothing Then
            resultado.Errores.Add("Periodicidad de nomina '" & periodicidadNomina &
                                  "' no soportada todavia por el modulo fiscal (por ahora solo Semanal y Quincenal, que son las que tienen tabla ISR oficial directa).")
            Return resultado
        End If
        ' This starts as the detail's sueldo base. AJUSTA_PERCEPCION_BASE lines subtract from it
        ' in step 3, and the result is sent as percepcion 001, all of it taxed.
        resultado.PercepcionSueldoBase = sueldoBasePeriodo
        ' Worked days are kept apart from DiasPeriodo. Only the IMSS calculation uses them.
        resultado.DiasCotizadosImss = diasTrabajadosEmp

        '-- Paso 3: mapear cada partida del detalle y acumular.
        '-- Las partidas INFO y las que vienen en cero se saltan aqui (no
        '-- pagaron nada)
        Dim conceptosPeriodo As New List(Of (Id As Integer, Nombre As String, Tipo As String, Origen As String, Importe As Decimal, HorasExtra As Decimal?, DiasHorasExtra As Integer?, TipoHorasSat As String))
        ' All detail lines are read into memory before any mapping lookup runs. The loop below
        ' sends more commands on this same connection, and Npgsql allows only one open reader per
        ' connection.
        Using cmd As New NpgsqlCommand(
            "SELECT concepto_id, concepto, COALESCE(tipo,''), COALESCE(origen,''), importe, " &
            "horas_extra, dias_horas_extra, tipo_horas_sat FROM nom_prenomina_detalle_conceptos " &
            "WHERE prenomina_id=@p AND empleado_id=@e", cn)
            cmd.Parameters.AddWithValue("@p", prenominaId)
            cmd.Parameters.AddWithValue("@e", empleadoId)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    conceptosPeriodo.Add((
                        dr.GetInt32(0),
                        dr.GetString(1),
                        dr.GetString(2),
                        dr.GetString(3),
                        dr.GetDecimal(4),
                        If(dr.IsDBNull(5), CType(Nothing, Decimal?), dr.GetDecimal(5)),
                        NominaPos.NuloInt(dr, 6),
                        If(dr.IsDBNull(7), Nothing, dr.GetString(7))))
                End While
            End Using
        End Using

        For Each linea In conceptosPeriodo
            '-- Saltar INFO y en cero (no pagaron nada)
            If linea.Tipo.Equals("INFO", StringComparison.OrdinalIgnoreCase) OrElse linea.Importe = 0D Then
                Continue For
            End If

            Dim mapeo As MapeoConceptoFiscalDTO = ObtenerMapeo(cn, linea.Id, linea.Origen, linea.Nombre)
            ' A NO_TIMBRAR mapping is treated the same as no mapping at all. A nonzero line with
            ' that treatment blocks the employee's stamping; it is not silently dropped.
            If mapeo Is Nothing OrElse mapeo.Tratamiento = "NO_TIMBRAR" Then
                resultado.Errores.Add("Concepto sin mapeo fiscal: '" & linea.Nombre &
                                      "' (origen: " & linea.Origen &
                                      ", importe: " & linea.Importe.ToString("N2") &
                                      "). Hay que configurarlo en Nomina > Fiscal > Mapeo de conceptos antes de poder timbrar a este empleado.")
                Continue For
            End If

            Select Case mapeo.Tratamiento
                Case "PERCEPCION"
                    '-- Se reparte entre gravado y exento segun la regla vigente
                    Dim gravado As Decimal
                    Dim exento As Decimal
                    ' Earlier lines of this payroll with the same SAT key share the same tope, so
                    ' the exemption is figured on their combined amount and this line keeps the rest.
                    Dim previas = resultado.Percepciones.Where(Function(p) p.Codigo = mapeo.CodigoSat).ToList()
                    Dim importePrevio As Decimal = previas.Sum(Function(p) p.Importe)
                    Dim exentoPrevio As Decimal = previas.Sum(Function(p) p.ImporteExento)
                    ' AplicarExencion adds its own error message. Continue For leaves this line
                    ' out, and the check after the loop stops the calculation.
                    If Not AplicarExencion(cn, mapeo, linea.Nombre, importePrevio + linea.Importe,
                                           empleadoId, resultado.FechaPago,
                                           resultado.DiasPeriodo,
                                           gravado, exento, resultado.Errores) Then
                        Continue For
                    End If
                    exento = Math.Max(0D, Math.Min(linea.Importe, exento - exentoPrevio))
                    gravado = linea.Importe - exento

                    '-- La clave 019 (horas extra) solo puede ir al SAT si trae el
                    '-- desglose real de cuantas horas y de que tipo: el complemento
                    '-- lo exige y una estimacion seria irreal
                    If mapeo.CodigoSat = "019" AndAlso (Not linea.HorasExtra.HasValue OrElse
                                                        linea.HorasExtra.Value <= 0D) Then
                        resultado.Errores.Add("El concepto '" & linea.Nombre &
                                              "' es horas extra (clave SAT 019) pero la " &
                                              "prenomina no trae el desglose de horas y dias " &
                                              "que exige el complemento. Hay que recalcular y " &
                                              "volver a cerrar esa prenomina para poder timbrarla.")
                        Continue For
                    End If

                    ' Importe always equals ImporteGravado plus ImporteExento. AplicarExencion
                    ' sets gravado as importe minus exento.
                    resultado.Percepciones.Add(New LineaFiscalNominaDTO With {
                        .Codigo = mapeo.CodigoSat,
                        .Descripcion = mapeo.DescripcionSat,
                        .Importe = linea.Importe,
                        .ImporteGravado = gravado,
                        .ImporteExento = exento,
                        .HorasExtra = linea.HorasExtra,
                        .DiasHorasExtra = linea.DiasHorasExtra,
                        .TipoHorasSat = linea.TipoHorasSat})

                Case "DEDUCCION"
                    '-- Las deducciones mapeadas van tal cual
                    resultado.Deducciones.Add(New LineaFiscalNominaDTO With {
                        .Codigo = mapeo.CodigoSat,
                        .Descripcion = mapeo.DescripcionSat,
                        .Importe = linea.Importe})

                Case "OTRO_PAGO"
                    '-- Subsidios y demas rubros que en el complemento de nomina
                    '-- van a la seccion OtrosPagos, nunca a Percepciones ni Deducciones
                    resultado.OtrosPagos.Add(New LineaFiscalNominaDTO With {
                        .Codigo = mapeo.CodigoSat,
                        .Descripcion = mapeo.DescripcionSat,
                        .Importe = linea.Importe})

                ' The amount comes straight off the 001 base, so it also lowers the DailySalary
                ' sent in the JSON.
                Case "AJUSTA_PERCEPCION_BASE"
                    '-- Faltantes, ajustes y demas cantidades que no tienen clave
                    '-- SAT propia: se restan del sueldo base que se timbra
                    resultado.PercepcionSueldoBase -= linea.Importe

                ' An unknown treatment is recorded as an error, and the loop keeps checking the
                ' remaining lines.
                Case Else
                    resultado.Errores.Add("Tratamiento fiscal desconocido '" & mapeo.Tratamiento &
                                          "' para el concepto '" & linea.Nombre & "'.")
            End Select
        Next

        ' Step 3 gathers every mapping and exemption error before stopping. That way the user sees
        ' all missing setup at once, and ISR is never computed on a partial set of percepciones.
        If resultado.Errores.Count > 0 Then Return resultado

        '-- Paso 4: ISR sobre la suma de la parte gravada del periodo
        Dim ingresoGravado As Decimal = resultado.TotalPercepcionesGravado
        ' Nothing comes back both when there is no table for the date and when no bracket of that
        ' table covers the income. Both cases are reported as a missing table.
        Dim isrCausadoCalculo = CalcularIsr(cn, resultado.PeriodicidadSat, ingresoGravado, resultado.FechaPago)
        If Not isrCausadoCalculo.HasValue Then
            resultado.Errores.Add("No hay tabla de ISR vigente para periodicidad " & resultado.PeriodicidadSat &
                                  " en la fecha " & resultado.FechaPago.ToString("yyyy-MM-dd") & ".")
            Return resultado
        End If
        resultado.IsrCausado = isrCausadoCalculo.Value

        Dim subsidioCalculo = CalcularSubsidio(cn, ingresoGravado, resultado.DiasPeriodo, resultado.FechaPago)
        If Not subsidioCalculo.HasValue Then
            resultado.Errores.Add("No hay configuracion de Subsidio para el Empleo ni valor de UMA vigente en la fecha " &
                                  resultado.FechaPago.ToString("yyyy-MM-dd") & ".")
            Return resultado
        End If
        resultado.Subsidio = subsidioCalculo.Value

        '-- Cuando el empleado gana el salario minimo vigente o menos por dia del
        '-- periodo y todas sus percepciones son gravadas, no se le retiene ISR
        '-- ni se le entrega subsidio
        Dim salarioMinimoVigente As Decimal? = ObtenerSalarioMinimoVigente(cn, resultado.FechaPago)
        ' All four conditions must hold: a minimum wage is loaded, the period has days, the daily
        ' taxed income is at or below the minimum, and no part of any percepcion is exempt. For
        ' example, 2,000.00 taxed over 7 days is 285.71 per day, which is compared against the
        ' daily minimum. If no minimum wage is loaded, the rule is simply off and no error is
        ' raised.
        Dim ganaSalarioMinimo As Boolean =
            salarioMinimoVigente.HasValue AndAlso resultado.DiasPeriodo > 0 AndAlso
            Math.Round(ingresoGravado / resultado.DiasPeriodo, 2) <= salarioMinimoVigente.Value AndAlso
            resultado.TotalPercepciones = ingresoGravado
        ' The minimum-wage case is checked first and overrides the subsidy-versus-ISR comparison.
        ' No ISR is withheld, no subsidy is handed over, and later on no IMSS is deducted either.
        If ganaSalarioMinimo Then
            resultado.SalarioMinimoSinRetencion = True
            resultado.IsrRetenido = 0D
            resultado.SubsidioEntregado = 0D
        ElseIf resultado.Subsidio > resultado.IsrCausado Then
            resultado.IsrRetenido = 0D
            resultado.SubsidioEntregado = resultado.Subsidio - resultado.IsrCausado
        Else
            resultado.IsrRetenido = resultado.IsrCausado - resultado.Subsidio
            resultado.SubsidioEntregado = 0D
        End If

        '-- El ISR neto se retiene: una deduccion fiscal, su codigo es oficial "002" del catalogo de tipos de deduccion
        If resultado.IsrRetenido > 0D Then
            resultado.Deducciones.Add(New LineaFiscalNominaDTO With {
                .Codigo = "002",
                .Descripcion = "ISR",
                .Importe = resultado.IsrRetenido})
        End If

        '-- El subsidio sale como "otro pago" (tipo 002)
        If ganaSalarioMinimo Then
            '-- Salario minimo o menos: el OtroPago se informa con importe 0 y el
            '-- subsidio causado queda como dato informativo
            If resultado.Subsidio > 0D Then
                resultado.OtrosPagos.Add(New LineaFiscalNominaDTO With {
                    .Codigo = "002",
                    .Descripcion = "Subsidio para el empleo (efectivamente entregado al trabajador).",
                    .Importe = 0D,
                    .SubsidioCausadoInformativo = resultado.Subsidio})
            End If
        Else
            If resultado.Subsidio > 0D Then
                resultado.OtrosPagos.Add(New LineaFiscalNominaDTO With {
                    .Codigo = "002",
                    .Descripcion = "Subsidio para el empleo (efectivamente entregado al trabajador).",
                    .Importe = resultado.Subsidio})
            End If
        End If

        '-- Paso 5: seguridad social sobre el SBC vigente (capturado a mano, no se calcula desde el sueldo), sobre las tasas oficiales del IMSS
        Dim sbcCalculo As Decimal? = ObtenerSbcVigente(cn, empleadoId, resultado.FechaPago)
        If Not sbcCalculo.HasValue Then
            resultado.Errores.Add("Falta capturar el SBC (salario base de cotizacion) del empleado " &
                                  empleadoId.ToString & " en Nomina > Fiscal > SBC antes de poder timbrar. " &
                                  "No se deriva del sueldo.")
            Return resultado
        End If
        resultado.SbcUsado = sbcCalculo.Value

        ' IMSS uses the employee's worked days from the detail, not DiasPeriodo. Absences
        ' therefore lower the contribution even though ISR is still figured on the full period.
        Dim imssCalculo As Decimal? = CalcularImssObrero(cn, sbcCalculo.Value, diasTrabajadosEmp, resultado.FechaPago)
        If Not imssCalculo.HasValue Then
            resultado.Errores.Add("No hay tasas de IMSS ni valor de UMA vigente en la fecha " &
                                  resultado.FechaPago.ToString("yyyy-MM-dd") & ".")
            Return resultado
        End If
        '-- Si el empleado gana salario minimo o menos no se le descuenta IMSS
        resultado.ImssObrero = If(ganaSalarioMinimo, 0D, imssCalculo.Value)
        ' The social security deduction is added only when there is an amount, so the minimum-wage
        ' case sends none.
        If resultado.ImssObrero > 0D Then
            resultado.Deducciones.Add(New LineaFiscalNominaDTO With {
                .Codigo = "001",
                .Descripcion = "Seguridad social",
                .Importe = resultado.ImssObrero})
        End If

        resultado.Exitoso = True
        Return resultado
    End Function

    ''' <summary>
    ''' Traduce el tipo de pago de la prenomina a la periodicidad que maneja el
    ''' modulo fiscal. Solo valen Semanal y Quincenal; cualquier otro regresa
    ''' Nothing. El codigo SAT ("02" o "04") se pone al armar el JSON.
    ''' </summary>
    Private Function PeriodicidadSatDe(tipoPago As String) As String
        ' The canonical uppercase value returned here is the periodicidad key of the ISR table,
        ' and the value ArmarJsonTimbrado maps to the SAT code.
        If tipoPago.Equals("SEMANAL", StringComparison.OrdinalIgnoreCase) Then
            Return "SEMANAL"
        ElseIf tipoPago.Equals("QUINCENAL", StringComparison.OrdinalIgnoreCase) Then
            Return "QUINCENAL"
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Busca el mapeo de conceptos fiscales: por id de concepto cuando esta
    ''' amarrado, o por origen y nombre del concepto especial. Para los
    ''' descuentos de prestamo, si no hay mapeo propio se usa el mapeo general
    ''' de prestamos sin tener que repetirlo por cada prestamo particular.
    ''' </summary>
    Private Function ObtenerMapeo(cn As NpgsqlConnection,
                                  conceptoId As Integer,
                                  origen As String,
                                  nombre As String) As MapeoConceptoFiscalDTO
        ' The direct lookup runs first, so a mapping made for one particular loan concept wins
        ' over the generic loan mapping.
        Dim directo = ObtenerMapeoDirecto(cn, conceptoId, origen, nombre)
        If directo IsNot Nothing Then Return directo
        '-- Fallback para los descuentos de prestamo: el SAT no distingue cual
        '-- prestamo es, asi que se usa la clave del mapeo general con la
        '-- descripcion del concepto.
        If conceptoId > 0 AndAlso origen IsNot Nothing AndAlso
           origen.Equals("PRESTAMO", StringComparison.OrdinalIgnoreCase) Then
            ' The generic row is keyed by origen PRESTAMO and concepto 'Prestamo' with no concept
            ' id. ObtenerConceptosSinMapeo tests for exactly the same row, so both must keep the
            ' same text.
            Dim generico = ObtenerMapeoDirecto(cn, 0, "PRESTAMO", "Prestamo")
            If generico IsNot Nothing Then
                ' ObtenerMapeoDirecto builds a new DTO on every call. Replacing the description
                ' here changes only this line's result and no other line.
                generico.DescripcionSat = nombre
                Return generico
            End If
        End If
        Return Nothing
    End Function

    Private Function ObtenerMapeoDirecto(cn As NpgsqlConnection,
                                         conceptoId As Integer,
                                         origen As String,
                                         nombre As String) As MapeoConceptoFiscalDTO
        ' A concept id greater than 0 looks up by concept_id. Otherwise the lookup uses
        ' origen_especial plus concepto_especial. GuardarMapeoConcepto upserts on these same keys,
        ' so one row per key is expected.
        Dim sql As String = If(conceptoId > 0,
            "SELECT tratamiento, catalogo_sat, codigo_sat, descripcion_sat, otorgado_forma_general " &
            "FROM nom_fiscal_conceptos_mapeo WHERE concepto_id=@c AND activo LIMIT 1",
            "SELECT tratamiento, catalogo_sat, codigo_sat, descripcion_sat, otorgado_forma_general " &
            "FROM nom_fiscal_conceptos_mapeo WHERE origen_especial=@o AND concepto_especial=@n AND activo LIMIT 1")
        Using cmd As New NpgsqlCommand(sql, cn)
            If conceptoId > 0 Then
                cmd.Parameters.AddWithValue("@c", conceptoId)
            Else
                ' Missing origen or nombre are sent as empty strings, so the query always receives
                ' a value for both parameters.
                cmd.Parameters.AddWithValue("@o", If(origen, ""))
                cmd.Parameters.AddWithValue("@n", If(nombre, ""))
            End If
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then Return Nothing
                Return New MapeoConceptoFiscalDTO With {
                    .Tratamiento = dr.GetString(0),
                    .CatalogoSat = NominaPos.NuloTexto(dr, 1),
                    .CodigoSat = NominaPos.NuloTexto(dr, 2),
                    .DescripcionSat = If(dr.IsDBNull(3), nombre, dr.GetString(3)),
                    .OtorgadoFormaGeneral = dr.GetBoolean(4)}
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Aplica la exencion vigente a una percepcion mapeada. Las reglas y sus
    ''' topes se toman de la tabla de exenciones, que se actualiza cuando el SAT
    ''' cambia los valores:
    '''   - SIN_EXENCION -> todo es gravado.
    '''   - EXENTO_TOTAL -> todo es exento.
    '''   - TOPE_UMA -> exento hasta el tope en UMA del periodo de la regla.
    '''   - PORCENTAJE_TOPE_UMA -> igual, pero primero se aplica al importe el
    '''     porcentaje exento capturado.
    '''     Periodos del tope: ANUAL (se descuenta lo ya consumido en el año),
    '''     SEMANAL (proporcional a los dias de la prenomina); POR_EVENTO no se
    '''     puede calcular y devuelve error.
    '''   - REQUIERE_REVISION -> la condicion la verifica el contador, entonces no
    '''     se timbra el concepto y se devuelve error.
    ''' </summary>
    Private Function AplicarExencion(cn As NpgsqlConnection,
                                     mapeo As MapeoConceptoFiscalDTO,
                                     nombre As String,
                                     importe As Decimal,
                                     empleadoId As Integer,
                                     fechaPago As Date,
                                     diasPeriodo As Integer,
                                     ByRef gravado As Decimal,
                                     ByRef exento As Decimal,
                                     errores As List(Of String)) As Boolean
        ' These defaults mean "all taxed". The SIN_EXENCION case and the forma-general case return
        ' True without touching them.
        gravado = importe
        exento = 0D

        ' The SAT key is the lookup key for the exemption rule, so without it no split can be
        ' made.
        If String.IsNullOrWhiteSpace(mapeo.CodigoSat) Then
            errores.Add("El concepto '" & nombre & "' esta mapeado como percepcion pero sin clave SAT.")
            Return False
        End If

        Dim tipoRegla As String = ""
        Dim periodoTope As String = ""
        Dim requiereFormaGeneral As Boolean = False
        Dim fundamento As String = ""
        Dim porcentajeExento As Decimal? = Nothing
        Dim vecesUmaDiaria As Decimal? = Nothing
        ' When vigencias overlap, the newest vigente_desde wins.
        Using cmd As New NpgsqlCommand("SELECT tipo_regla, porcentaje_exento, veces_uma_diaria, " &
                  "COALESCE(periodo_tope,''), requiere_forma_general, fundamento " &
                  "FROM nom_fiscal_exenciones WHERE clave_sat=@c AND activo " &
                  "AND vigente_desde <= @f AND (vigente_hasta IS NULL OR vigente_hasta >= @f) " &
                  "ORDER BY vigente_desde DESC LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@c", mapeo.CodigoSat)
            cmd.Parameters.AddWithValue("@f", fechaPago.Date)
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then
                    errores.Add("No hay regla de exencion vigente para la clave SAT " &
                                mapeo.CodigoSat & " ('" & nombre & "') en la fecha " &
                                fechaPago.ToString("yyyy-MM-dd") &
                                ". Debe existir en el catalogo de exenciones antes de timbrar.")
                    Return False
                End If
                tipoRegla = dr.GetString(0)
                porcentajeExento = If(dr.IsDBNull(1), CType(Nothing, Decimal?), dr.GetDecimal(1))
                vecesUmaDiaria = If(dr.IsDBNull(2), CType(Nothing, Decimal?), dr.GetDecimal(2))
                ' A missing periodo_tope becomes an empty string, which lands in the
                ' unknown-period error for the TOPE rules.
                periodoTope = dr.GetString(3)
                requiereFormaGeneral = dr.GetBoolean(4)
                fundamento = dr.GetString(5)
            End Using
        End Using

        Select Case tipoRegla
            Case "SIN_EXENCION"
                Return True

            Case "EXENTO_TOTAL"
                gravado = 0D
                exento = importe
                Return True

            Case "REQUIERE_REVISION"
                errores.Add("La clave SAT " & mapeo.CodigoSat & " ('" & nombre &
                            "') tiene una exencion que depende de condiciones que el sistema " &
                            "no puede verificar por su cuenta (" & fundamento & "). " &
                            "Hay que resolverlo con el contador y registrar una regla " &
                            "explicita antes de timbrar este concepto.")
                Return False

            Case "TOPE_UMA", "PORCENTAJE_TOPE_UMA"
                '-- Una exencion que requiere que la prestacion se otorgue en forma
                '-- general no se aplica si el mapeo no lo tiene confirmado: todo
                '-- queda gravado.
                If requiereFormaGeneral AndAlso Not mapeo.OtorgadoFormaGeneral Then
                    Return True
                End If

                Dim valorUmaDiaria As Decimal? = ObtenerUma(cn, fechaPago, "valor_diario")
                If Not valorUmaDiaria.HasValue Then
                    errores.Add("No hay valor de UMA vigente en la fecha " &
                                fechaPago.ToString("yyyy-MM-dd") &
                                ", necesario para el tope de exencion de la clave " &
                                mapeo.CodigoSat & ".")
                    Return False
                End If

                If Not vecesUmaDiaria.HasValue Then
                    errores.Add("La regla de exencion de la clave " & mapeo.CodigoSat &
                                " es de tipo " & tipoRegla &
                                " pero no tiene tope en UMA capturado.")
                    Return False
                End If

                '-- Cuando la cantidad exenta es un porcentaje de la percepcion, se
                '-- aplica el porcentaje al importe antes del tope
                Dim importeBaseExencion As Decimal = importe
                If tipoRegla = "PORCENTAJE_TOPE_UMA" Then
                    If Not porcentajeExento.HasValue Then
                        errores.Add("La regla de la clave " & mapeo.CodigoSat &
                                    " no tiene porcentaje exento capturado.")
                        Return False
                    End If
                    ' Example: importe 1,000.00 with 50 percent exento gives an exemption base of
                    ' 500.00. The tope is then applied to that base.
                    importeBaseExencion = Math.Round(importe * porcentajeExento.Value / 100D, 2)
                End If

                '-- El tope son las veces de UMA: en el anual se resta lo ya
                '-- consumido en el año, en el semanal se ajusta a los dias de la prenomina
                Dim topeExencion As Decimal
                Select Case periodoTope
                    Case "ANUAL"
                        ' Example: 15 veces times a daily UMA of 100.00 gives an annual tope of
                        ' 1,500.00. With 1,200.00 already consumed this year, 300.00 is left. The
                        ' Max keeps the remainder at zero once the tope is used up.
                        Dim topeAnual As Decimal = Math.Round(vecesUmaDiaria.Value * valorUmaDiaria.Value, 2)
                        ' Consumption counts only stamps already in state TIMBRADO for the
                        ' calendar year of the pay date. The stamp being prepared is not included,
                        ' because its consumption is written only after it succeeds.
                        Dim consumido As Decimal = ObtenerExencionConsumida(cn, empleadoId, fechaPago.Year, mapeo.CodigoSat)
                        topeExencion = Math.Max(0D, topeAnual - consumido)
                    Case "SEMANAL"
                        ' The weekly tope is scaled to the period days. Example: 5 veces × 100.00
                        ' × 15 / 7 = 1,071.43 for a 15-day period.
                        topeExencion = Math.Round(vecesUmaDiaria.Value * valorUmaDiaria.Value * (diasPeriodo / 7D), 2)
                    Case "POR_EVENTO"
                        '-- El tope por evento necesita saber cuantos eventos hubo, dato
                        '-- que el detalle de la prenomina no tiene
                        errores.Add("La clave SAT " & mapeo.CodigoSat & " ('" & nombre & "') tiene un tope " &
                                    "por evento (" & fundamento & "): la exencion es por cada domingo " &
                                    "efectivamente laborado, dato que la prenomina no desglosa hoy. " &
                                    "No se puede calcular sin ese dato.")
                        Return False
                    Case Else
                        errores.Add("Periodo de tope desconocido '" & periodoTope &
                                    "' en la regla de la clave " & mapeo.CodigoSat & ".")
                        Return False
                End Select

                ' The exempt part is the smaller of the exemption base and the tope, never
                ' negative. Example: importe 1,000.00 at 50 percent gives a base of 500.00; with a
                ' tope of 300.00, exento is 300.00 and gravado is 700.00.
                exento = Math.Max(0D, Math.Min(importeBaseExencion, topeExencion))
                gravado = importe - exento
                Return True

            Case Else
                errores.Add("Tipo de regla de exencion desconocido '" & tipoRegla &
                            "' para la clave " & mapeo.CodigoSat & ".")
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Lo que el empleado ya consumio de su exento anual de una clave: la suma
    ''' de lo exento registrado en sus CFDI en estado TIMBRADO de ese ejercicio.
    ''' </summary>
    Private Function ObtenerExencionConsumida(cn As NpgsqlConnection,
                                              empleadoId As Integer,
                                              ejercicio As Integer,
                                              claveSat As String) As Decimal
        Using cmd As New NpgsqlCommand(
            "SELECT COALESCE(SUM(c.monto_exento),0) FROM nom_fiscal_exencion_consumo c " &
            "INNER JOIN nom_fiscal_timbres t ON t.id = c.timbre_id " &
            "WHERE c.empleado_id=@e AND c.ejercicio=@ej AND c.clave_sat=@c AND t.estado='TIMBRADO'", cn)
            cmd.Parameters.AddWithValue("@e", empleadoId)
            cmd.Parameters.AddWithValue("@ej", CShort(ejercicio))
            cmd.Parameters.AddWithValue("@c", claveSat)
            ' COALESCE guarantees a number, 0 when nothing has been consumed.
            Return Convert.ToDecimal(cmd.ExecuteScalar())
        End Using
    End Function

#Region "Calculo del ISR"
    ''' <summary>
    ''' Calcula el ISR de la parte gravada del periodo con la tabla oficial
    ''' vigente a la fecha de pago: cuota fija + (lo que excede del limite
    ''' inferior * porcentaje) / 100. Se elige la tabla mas reciente de esa
    ''' periodicidad con vigente_desde &lt;= fecha de pago.
    ''' </summary>
    Private Function CalcularIsr(cn As NpgsqlConnection,
                                 periodicidad As String,
                                 ingresoGravado As Decimal,
                                 fechaPago As Date) As Decimal?
        ' The subquery fixes the newest active table for the periodicity whose vigente_desde is on
        ' or before the pay date. The outer filter then picks the bracket of that table containing
        ' the income, with both limits inclusive.
        Using cmd As New NpgsqlCommand(
            "SELECT limite_inferior, cuota_fija, porcentaje_excedente FROM nom_fiscal_isr_tablas " &
            "WHERE periodicidad=@p AND activo AND vigente_desde <= @f " &
            "AND vigente_desde = (SELECT MAX(vigente_desde) FROM nom_fiscal_isr_tablas " &
            "                     WHERE periodicidad=@p AND activo AND vigente_desde <= @f) " &
            "AND limite_inferior <= @i AND limite_superior >= @i LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@p", periodicidad)
            cmd.Parameters.AddWithValue("@f", fechaPago.Date)
            cmd.Parameters.AddWithValue("@i", ingresoGravado)
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then Return Nothing
                Dim limInf As Decimal = dr.GetDecimal(0)
                Dim cuotaFija As Decimal = dr.GetDecimal(1)
                Dim porcExc As Decimal = dr.GetDecimal(2)
                ' Example: income 3,000.00, limite inferior 2,500.00, cuota fija 100.00 and 10
                ' percent gives 100 + 500 × 10 / 100 = 150.00.
                Return Math.Round(cuotaFija + ((ingresoGravado - limInf) * porcExc / 100D), 2)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' El subsidio para el empleo que le toca: un porcentaje de la UMA mensual,
    ''' proporcional a los dias del periodo. Si el ingreso gravado pasa el
    ''' limite de ingreso del periodo, el subsidio es cero.
    ''' </summary>
    Private Function CalcularSubsidio(cn As NpgsqlConnection,
                                      ingresoGravado As Decimal,
                                      diasPeriodo As Integer,
                                      fechaPago As Date) As Decimal?
        ' This configuration uses a vigente_hasta window, unlike the ISR table and UMA lookups,
        ' which take the newest row on or before the date.
        Dim porcentajeUmaMensual As Decimal
        Dim limiteIngresoMensual As Decimal
        Using cmd As New NpgsqlCommand(
            "SELECT porcentaje_uma_mensual, limite_ingreso_mensual FROM nom_fiscal_subsidio_config " &
            "WHERE activo AND vigente_desde <= @f AND (vigente_hasta IS NULL OR vigente_hasta >= @f) " &
            "ORDER BY vigente_desde DESC LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@f", fechaPago.Date)
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then Return Nothing
                porcentajeUmaMensual = dr.GetDecimal(0)
                limiteIngresoMensual = dr.GetDecimal(1)
            End Using
        End Using

        Dim umaMensual As Decimal? = ObtenerUma(cn, fechaPago, "valor_mensual")
        If Not umaMensual.HasValue Then Return Nothing

        ' The monthly income limit is turned into a limit for this period. For example, 10,000.00
        ' / 30.4 × 7 = 2,302.63 for a 7-day period.
        Dim limiteIngresoPeriodo As Decimal = Math.Round((limiteIngresoMensual / 30.4D) * diasPeriodo, 2)
        ' The comparison is strict, so income exactly at the limit still receives the subsidy.
        If ingresoGravado > limiteIngresoPeriodo Then Return 0D
        Dim subsidioMensual As Decimal = Math.Round(umaMensual.Value * porcentajeUmaMensual / 100D, 2)
        ' Example: UMA mensual 3,000.00 at 10 percent is 300.00 per month. For 7 days that is 300
        ' / 30.4 × 7 = 69.08. The Min caps longer periods: 31 days would give 305.92, which
        ' becomes 300.00.
        Return Math.Min(Math.Round((subsidioMensual / 30.4D) * diasPeriodo, 2), subsidioMensual)
    End Function

    ''' <summary>
    ''' El valor mas reciente de un salario minimo vigente a la fecha, o
    ''' Nothing si no hay ninguno cargado
    ''' </summary>
    Private Function ObtenerSalarioMinimoVigente(cn As NpgsqlConnection,
                                                 fecha As Date) As Decimal?
        ' There is no upper vigencia bound here. A newer row replaces the older one from its
        ' vigente_desde onward.
        Using cmd As New NpgsqlCommand(
            "SELECT valor_diario FROM nom_fiscal_salario_minimo " &
            "WHERE activo AND vigente_desde <= @f ORDER BY vigente_desde DESC LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@f", fecha.Date)
            Dim valor = cmd.ExecuteScalar()
            If valor Is Nothing OrElse valor Is DBNull.Value Then
                Return Nothing
            End If
            Return Convert.ToDecimal(valor)
        End Using
    End Function

    ''' <summary>
    ''' El valor mas reciente de una columna de UMA vigente a la fecha, o
    ''' Nothing si no hay ninguno cargado
    ''' </summary>
    Private Function ObtenerUma(cn As NpgsqlConnection,
                                fecha As Date,
                                columna As String) As Decimal?
        ' columna is placed into the SQL text, not passed as a parameter, so it must be a column
        ' of nom_fiscal_uma_valores. The callers in this module pass only valor_diario and
        ' valor_mensual.
        Using cmd As New NpgsqlCommand(
            $"SELECT {columna} FROM nom_fiscal_uma_valores " &
            "WHERE activo AND vigente_desde <= @f ORDER BY vigente_desde DESC LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@f", fecha.Date)
            Dim valor = cmd.ExecuteScalar()
            If valor Is Nothing OrElse Convert.IsDBNull(valor) Then Return Nothing
            Return Convert.ToDecimal(valor)
        End Using
    End Function

    ''' <summary>
    ''' El SBC vigente que se capturo a mano para el empleado a la fecha.
    ''' El salario base de cotizacion NO se deriva del sueldo base ni de ningun
    ''' otro dato: se captura en Nomina > Fiscal > SBC. Si no hay uno, se
    ''' regresa Nothing y el calculo se detiene con el mensaje para capturarlo.
    ''' </summary>
    Private Function ObtenerSbcVigente(cn As NpgsqlConnection,
                                       empleadoId As Integer,
                                       fecha As Date) As Decimal?
        ' The newest active capture on or before the date is used. An SBC captured with a future
        ' vigente_desde does not apply until that date.
        Using cmd As New NpgsqlCommand(
            "SELECT sbc FROM nom_fiscal_sbc_historico " &
            "WHERE empleado_id=@e AND activo AND vigente_desde <= @f " &
            "ORDER BY vigente_desde DESC LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@e", empleadoId)
            cmd.Parameters.AddWithValue("@f", fecha.Date)
            Dim valor = cmd.ExecuteScalar()
            If valor Is Nothing OrElse Convert.IsDBNull(valor) Then Return Nothing
            Return Convert.ToDecimal(valor)
        End Using
    End Function

    ''' <summary>
    ''' El IMSS obrero del periodo con las tasas oficiales vigentes a la fecha
    ''' (la mas reciente de cada concepto), cada una sobre su base: el SBC
    ''' completo o el excedente del SBC sobre 3 UMA, por los dias cotizados.
    ''' </summary>
    Private Function CalcularImssObrero(cn As NpgsqlConnection,
                                        sbcDiario As Decimal,
                                        diasCotizados As Integer,
                                        fecha As Date) As Decimal?
        ' The UMA is required even when every rate is on SBC_COMPLETO. Without it the whole IMSS
        ' step reports missing data.
        Dim valorUmaDiaria As Decimal? = ObtenerUma(cn, fecha, "valor_diario")
        If Not valorUmaDiaria.HasValue Then Return Nothing

        Dim totalMensual As Decimal = 0D
        Dim hayTasas As Boolean = False
        ' The correlated subquery keeps, for each concepto, only the rows with its newest
        ' vigente_desde on or before the date. Every such row is added up, so each concepto should
        ' have a single row per date.
        Using cmd As New NpgsqlCommand(
            "SELECT t1.base_calculo, t1.porcentaje FROM nom_fiscal_imss_tasas t1 " &
            "WHERE t1.activo AND t1.vigente_desde <= @f " &
            "AND t1.vigente_desde = ( " &
            " SELECT MAX(t2.vigente_desde) FROM nom_fiscal_imss_tasas t2  " &
            " WHERE t2.concepto = t1.concepto AND t2.activo AND t2.vigente_desde <= @f)", cn)
            cmd.Parameters.AddWithValue("@f", fecha.Date)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    ' The flag is set for any row read, even one whose base is unknown and
                    ' skipped. Rates with only unknown bases therefore give 0 rather than Nothing.
                    hayTasas = True
                    Dim baseCalculo As String = dr.GetString(0)
                    Dim baseImporte As Decimal
                    Select Case baseCalculo
                        Case "SBC_COMPLETO"
                            baseImporte = sbcDiario
                        Case "SBC_EXCEDENTE_3UMA"
                            ' The excedente base is the SBC above three daily UMAs, and never
                            ' below zero. Example: SBC 400.00 with UMA 100.00 gives 100.00; SBC
                            ' 250.00 gives 0.
                            baseImporte = Math.Max(0D, sbcDiario - (valorUmaDiaria.Value * 3D))
                        Case Else
                            Continue While
                    End Select
                    ' Example: 0.4 percent on an SBC of 400.00 for 7 days is 400 × 0.4 / 100 × 7 =
                    ' 11.20. Rounding happens only once, on the total.
                    totalMensual += (baseImporte * dr.GetDecimal(1) / 100D) * diasCotizados
                End While
            End Using
        End Using
        If Not hayTasas Then Return Nothing
        Return Math.Round(totalMensual, 2)
    End Function
#End Region

    ''' <summary>
    ''' Revisa que las tablas fiscales de publicacion periodica esten al
    ''' corriente: si lo mas reciente cargado de una tabla ya tiene mas de 13
    ''' meses, probablemente ya se publico un periodo nuevo que todavia no se
    ''' cargo. Devuelve los avisos que se deben dar (vacio = todo al dia).
    ''' No bloquea nada.
    ''' </summary>
    Public Function VerificarVigenciaTablasFiscales() As List(Of String)
        Dim avisos As New List(Of String)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            VerificarVigencia(cn, "nom_fiscal_isr_tablas",
                              "Tablas de ISR (Art. 96 LISR / Anexo 8 RMF, cada diciembre-enero)", avisos)
            VerificarVigencia(cn, "nom_fiscal_uma_valores",
                              "Valores de UMA (INEGI, cada febrero)", avisos)
            VerificarVigencia(cn, "nom_fiscal_subsidio_config",
                              "Subsidio para el Empleo (decreto DOF, cada diciembre-enero)", avisos)
            VerificarVigencia(cn, "nom_fiscal_imss_tasas",
                              "Cuotas IMSS (LSS; rara vez cambia, pero hay que confirmarlo cada anio)", avisos)
        End Using
        Return avisos
    End Function

    Private Sub VerificarVigencia(cn As NpgsqlConnection, tabla As String,
                                  etiqueta As String, avisos As List(Of String))
        '-- tabla siempre es un nombre fijo de este modulo, nunca texto que
        '-- venga de afuera, por eso se puede armar el SQL sin riesgo
        Using cmd As New NpgsqlCommand($"SELECT MAX(vigente_desde) FROM {tabla} WHERE activo", cn)
            Dim resultado = cmd.ExecuteScalar()
            If resultado Is Nothing OrElse Convert.IsDBNull(resultado) Then
                avisos.Add(etiqueta & ": no hay ninguna tabla cargada todavia.")
                Return
            End If
            Dim vigenteDesde As Date = Convert.ToDateTime(resultado)
            '-- Margen de un mes sobre el año antes de avisar
            If vigenteDesde.AddMonths(13) < Date.Today Then
                avisos.Add(etiqueta & ": lo mas reciente cargado es del " &
                           vigenteDesde.ToString("yyyy-MM-dd") &
                           " (hace mas de 13 meses). Verificar si ya se publico una tabla mas nueva y cargarla leyendo la fuente oficial de ese anio.")
            End If
        End Using
    End Sub

#Region "Timbrado del CFDI de nomina (complemento Nomina 1.2) "

    ''' <summary>
    ''' Los datos del patron para el complemento de nomina. Si la sucursal de la
    ''' prenomina tiene asignado un emisor, se usa ese; si no, el emisor activo
    ''' por default. Si el emisor no trae credenciales del PAC, se toman de la
    ''' configuracion de facturacion electronica de la empresa.
    ''' </summary>
    Private Function ObtenerEmisorParaPrenomina(cn As NpgsqlConnection,
                                                prenominaId As Integer,
                                                errores As List(Of String)) As EmisorNominaDTO
        ' With no branch on the prenomina, sucursalId stays 0. That matches no assignment, and the
        ' default emisor is chosen.
        Dim sucursalId As Integer = 0
        Using cmd As New NpgsqlCommand("SELECT sucursal_id FROM nom_prenominas WHERE id=@p", cn)
            cmd.Parameters.AddWithValue("@p", prenominaId)
            Dim v = cmd.ExecuteScalar()
            If v IsNot Nothing AndAlso Not Convert.IsDBNull(v) Then
                sucursalId = Convert.ToInt32(v)
            End If
        End Using

        Dim sql As String =
            "SELECT c.id, c.rfc_emisor, c.nombre_emisor, c.regimen_fiscal_emisor, c.codigo_postal_expedicion, " &
            "COALESCE(c.registro_patronal,''), COALESCE(c.serie,''), c.forma_pago, COALESCE(c.curp_emisor,''), " &
            "COALESCE(c.facturama_usuario,''), COALESCE(c.facturama_password,''), c.facturama_sandbox, " &
            "c.activo, c.es_default " &
            "FROM nom_fiscal_config c " &
            "LEFT JOIN nom_fiscal_emisor_sucursal es ON es.config_id = c.id AND es.sucursal_id=@s " &
            "WHERE c.activo " &
            "ORDER BY (es.sucursal_id IS NOT NULL) DESC, c.es_default DESC, c.id LIMIT 1"
        Using cmd As New NpgsqlCommand(sql, cn)
            cmd.Parameters.AddWithValue("@s", sucursalId)
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then
                    errores.Add("No hay un emisor fiscal de nomina activo. Hay que capturarlo en Nomina > Fiscal > Emisor.")
                    Return Nothing
                End If
                Dim e As New EmisorNominaDTO With {
                    .Id = dr.GetInt32(0),
                    .RfcEmisor = NominaPos.NuloTexto(dr, 1),
                    .NombreEmisor = NominaPos.NuloTexto(dr, 2),
                    .RegimenFiscalEmisor = NominaPos.NuloTexto(dr, 3),
                    .CodigoPostalExpedicion = NominaPos.NuloTexto(dr, 4),
                    .RegistroPatronal = dr.GetString(5),
                    .Serie = dr.GetString(6),
                    .FormaPago = dr.GetString(7),
                    .CurpEmisor = dr.GetString(8),
                    .FacturamaUsuario = dr.GetString(9),
                    .FacturamaPassword = dr.GetString(10),
                    .FacturamaSandbox = dr.GetBoolean(11),
                    .Activo = dr.GetBoolean(12),
                    .EsDefault = dr.GetBoolean(13)}
                ' The reader must be closed before CompletarCredenciales runs its own command on
                ' this connection.
                dr.Close()
                CompletarCredenciales(cn, e, errores)
                If errores.Count > 0 Then Return Nothing
                Return e
            End Using
        End Using
    End Function

    Private Sub CompletarCredenciales(cn As NpgsqlConnection,
                                      e As EmisorNominaDTO,
                                      errores As List(Of String))
        ' If either credential of the emisor is blank, both are replaced from the company
        ' configuration. The sandbox flag is replaced too, overriding the emisor's own setting.
        If String.IsNullOrWhiteSpace(e.FacturamaUsuario) OrElse String.IsNullOrWhiteSpace(e.FacturamaPassword) Then
            Using cmd As New NpgsqlCommand(
                "SELECT COALESCE(facturama_usuario,''), COALESCE(facturama_api_key,''), " &
                "COALESCE(facturama_modo,'SANDBOX') FROM sis_empresa_configuracion WHERE id=1", cn)
                Using dr = cmd.ExecuteReader()
                    If dr.Read() Then
                        e.FacturamaUsuario = dr.GetString(0)
                        e.FacturamaPassword = dr.GetString(1)
                        ' Any mode other than PRODUCCION, including a missing one, which becomes
                        ' SANDBOX, means sandbox.
                        e.FacturamaSandbox = Not dr.GetString(2).
                            Equals("PRODUCCION", StringComparison.OrdinalIgnoreCase)
                    End If
                End Using
            End Using
            ' This check runs after the fallback, so it reports only when neither source has both
            ' values.
            If String.IsNullOrWhiteSpace(e.FacturamaUsuario) OrElse
               String.IsNullOrWhiteSpace(e.FacturamaPassword) Then
                errores.Add("No hay credenciales del PAC. Se capturan en Sistema > Configuracion " &
                            "de empresa > Facturacion electronica (son las mismas que usan las " &
                            "facturas), o en el emisor de nomina si esta empresa timbra con una cuenta propia.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' El folio que se va a usar para el CFDI de nomina: el mayor folio numerico
    ''' ya registrado mas uno.
    ''' </summary>
    Private Function ObtenerFolioSiguiente(cn As NpgsqlConnection) As Integer
        Try
            Using cmd As New NpgsqlCommand(
                "SELECT COALESCE(MAX(NULLIF(folio,'')::bigint),0) + 1 " &
                "FROM nom_fiscal_timbres WHERE folio ~ '^[0-9]+$'", cn)
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        Catch
            '-- Si no se puede consultar, se empieza el consecutivo en 1
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Manda el CFDI ya armado al PAC y devuelve lo que regreso; si algo sale
    ''' mal, agrega un mensaje a la lista de errores y devuelve Nothing.
    ''' Antes de mandar, consulta la disponibilidad de timbres; al mandar,
    ''' registra el consumo (acepte o rechace).
    ''' </summary>
    Private Function EnviarAFacturama(emisor As EmisorNominaDTO,
                                      payloadJson As String,
                                      errores As List(Of String)) As RespuestaPac
        ' The stamp quota is checked before any HTTP call. A denial adds the message and records
        ' no consumption.
        Dim autorizacion = TimbresPos.Autorizar(emisor.RfcEmisor, Not emisor.FacturamaSandbox, "NOMINA")
        If Not autorizacion.Permitido Then
            errores.Add(autorizacion.Mensaje)
            Return Nothing
        End If

        ' intentado marks whether consumption was already recorded after the response. An
        ' exception raised later, while parsing or downloading the XML, must not record it a
        ' second time in the catch.
        Dim intentado As Boolean = False
        Try
            Using http As New HttpClient()
                http.BaseAddress = New Uri(FacturacionElectronicaPos.ObtenerBaseUrl(If(emisor.FacturamaSandbox,
                    "SANDBOX", "PRODUCCION")))
                Dim credencial As String = Convert.ToBase64String(Encoding.UTF8.GetBytes(
                    emisor.FacturamaUsuario & ":" & emisor.FacturamaPassword))
                http.DefaultRequestHeaders.Authorization =
                    New AuthenticationHeaderValue("Basic", credencial)
                Dim cuerpo = New StringContent(payloadJson, Encoding.UTF8, "application/json")
                Dim respuesta = http.PostAsync("/api-lite/3/cfdis", cuerpo).GetAwaiter().GetResult()
                Dim contenido = respuesta.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                intentado = True
                ' Consumption is recorded for rejections as well as successes. The response body
                ' is kept only when the call failed.
                TimbresPos.RegistrarConsumo(TimbresPos.EmpresaDeRfc(emisor.RfcEmisor),
                                            emisor.RfcEmisor, "NOMINA", Not emisor.FacturamaSandbox,
                                            CInt(respuesta.StatusCode),
                                            If(respuesta.IsSuccessStatusCode, "", contenido), 0L)

                If Not respuesta.IsSuccessStatusCode Then
                    errores.Add("El PAC rechazo el timbrado (" & CInt(respuesta.StatusCode).ToString &
                                "): " & contenido)
                    Return Nothing
                End If

                Dim facturamaId As String = ""
                Dim uuid As String = ""
                Dim folio As String = ""
                ' Only Id is required. A response without Complement.TaxStamp.Uuid still counts as
                ' a success, with an empty UUID. Folio uses ToString because it may come back as a
                ' number or as text.
                Using doc = JsonDocument.Parse(contenido)
                    Dim raiz = doc.RootElement
                    Dim prop As JsonElement
                    If raiz.TryGetProperty("Id", prop) Then facturamaId = prop.GetString()
                    Dim complemento As JsonElement
                    Dim timbre As JsonElement
                    If raiz.TryGetProperty("Complement", complemento) AndAlso
                       complemento.TryGetProperty("TaxStamp", timbre) AndAlso
                       timbre.TryGetProperty("Uuid", prop) Then
                        uuid = prop.GetString()
                    End If
                    If raiz.TryGetProperty("Folio", prop) Then folio = prop.ToString()
                End Using

                ' The Id is what DescargarXml uses, both now and in the later re-download from
                ' TimbrarEmpleado.
                If String.IsNullOrWhiteSpace(facturamaId) Then
                    errores.Add("El PAC devolvio un timbrado sin Id: " & contenido)
                    Return Nothing
                End If

                Return New RespuestaPac With {
                    .FacturamaId = facturamaId,
                    .Uuid = uuid,
                    .Folio = folio,
                    .Xml = DescargarXml(emisor, facturamaId)}
            End Using
        Catch ex As Exception
            If Not intentado Then
                TimbresPos.RegistrarConsumo(TimbresPos.EmpresaDeRfc(emisor.RfcEmisor),
                                            emisor.RfcEmisor, "NOMINA", Not emisor.FacturamaSandbox,
                                            0, ex.Message, 0L)
            End If
            errores.Add("No se pudo contactar al PAC: " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Baja el XML del CFDI ya timbrado para guardarlo. Si no se puede,
    ''' regresa una cadena vacia.
    ''' </summary>
    Private Function DescargarXml(emisor As EmisorNominaDTO, facturamaId As String) As String
        Try
            Using http As New HttpClient()
                http.BaseAddress = New Uri(FacturacionElectronicaPos.ObtenerBaseUrl(If(emisor.FacturamaSandbox,
                    "SANDBOX", "PRODUCCION")))
                Dim credencial As String = Convert.ToBase64String(Encoding.UTF8.GetBytes(
                    emisor.FacturamaUsuario & ":" & emisor.FacturamaPassword))
                http.DefaultRequestHeaders.Authorization =
                    New AuthenticationHeaderValue("Basic", credencial)
                Dim respuesta = http.GetAsync("/api/Cfdi/xml/issuedLite/" & facturamaId).GetAwaiter().GetResult()
                If Not respuesta.IsSuccessStatusCode Then Return ""
                Dim contenido = respuesta.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                Using doc = JsonDocument.Parse(contenido)
                    Dim prop As JsonElement
                    If Not doc.RootElement.TryGetProperty("Content", prop) Then Return ""
                    ' The PAC returns the XML as Base64 in Content, and it is decoded as UTF-8.
                    Return Encoding.UTF8.GetString(Convert.FromBase64String(prop.GetString()))
                End Using
            End Using
        Catch
            '-- El XML es para guardarlo; si no baja ahora, se puede traer despues
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Timbra la nomina de un empleado: calcula, obtiene el emisor, arma el
    ''' JSON, manda y guarda el resultado. Si la nomina ya esta timbrada para ese
    ''' empleado, se regresa el timbre que ya existe en lugar de mandar otro
    ''' igual al PAC. Si falla algo, se deja registrado el intento con ERROR y su
    ''' mensaje para poder corregir y reintentar.
    ''' </summary>
    Public Function TimbrarEmpleado(prenominaId As Integer,
                                    empleadoId As Integer) As ResultadoTimbreNominaDTO
        Using cn = Conexion.ObtenerConexion()
            cn.Open()

            Dim timbradoPrevio As ResultadoTimbreNominaDTO = Nothing
            Dim jsonPrevio As String = ""
            Dim sinXmlPrevio As Boolean = False
            ' Column 4 is facturama_id. jsonPrevio holds that id and is what gets passed to
            ' DescargarXml.
            Using cmd As New NpgsqlCommand(
                "SELECT id, COALESCE(uuid,''), COALESCE(serie,''), COALESCE(folio,''), " &
                "COALESCE(facturama_id,''), COALESCE(xml,'') = '' AS sin_xml " &
                "FROM nom_fiscal_timbres WHERE prenomina_id=@p AND empleado_id=@e " &
                "AND estado='TIMBRADO' LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@p", prenominaId)
                cmd.Parameters.AddWithValue("@e", empleadoId)
                Using dr = cmd.ExecuteReader()
                    If dr.Read() Then
                        timbradoPrevio = New ResultadoTimbreNominaDTO With {
                            .Exitoso = True,
                            .TimbreId = dr.GetInt64(0),
                            .Uuid = dr.GetString(1),
                            .Serie = dr.GetString(2),
                            .Folio = dr.GetString(3),
                            .MensajeError = "Ya estaba timbrado; no se volvio a timbrar."}
                        jsonPrevio = dr.GetString(4)
                        sinXmlPrevio = dr.GetBoolean(5)
                    End If
                End Using
            End Using
            If timbradoPrevio IsNot Nothing Then
                ' The XML is fetched again only when the earlier stamp has no XML and has a PAC
                ' id. A failed fetch is ignored, and the earlier stamp is still returned without
                ' stamping again.
                If sinXmlPrevio AndAlso jsonPrevio <> "" Then
                    '-- Reintento de traer el XML que no se trajo en el momento
                    '-- del timbrado, sin volver a timbrar
                    Dim erroresReXml As New List(Of String)
                    ' The emisor, and with it the PAC credentials, is resolved from the
                    ' prenomina's current branch assignment, not from the one in force at stamping
                    ' time.
                    Dim emisorReXml = ObtenerEmisorParaPrenomina(cn, prenominaId, erroresReXml)
                    If emisorReXml IsNot Nothing Then
                        Dim xmlReXml = DescargarXml(emisorReXml, jsonPrevio)
                        If xmlReXml <> "" Then
                            Using cmd As New NpgsqlCommand(
                                "UPDATE nom_fiscal_timbres SET xml=@x WHERE id=@id", cn)
                                cmd.Parameters.AddWithValue("@x", xmlReXml)
                                cmd.Parameters.AddWithValue("@id", timbradoPrevio.TimbreId)
                                cmd.ExecuteNonQuery()
                            End Using
                        End If
                    End If
                End If
                ' Returned with Exitoso True and a message saying it was already stamped.
                ' TimbrarPrenomina relies on this to make repeated runs skip employees who are
                ' already stamped.
                Return timbradoPrevio
            End If

            Dim errores As New List(Of String)
            ' The calculation is run again here, not reused from the preview, so the stamp
            ' reflects the data as of now.
            Dim calculo As CalculoFiscalNominaDTO = CalcularParaTimbrar(cn, prenominaId, empleadoId)
            If Not calculo.Exitoso Then
                ' Every failure path inserts its own ERROR row. The check above looks only at
                ' TIMBRADO, so ERROR rows pile up as history and never block a retry.
                Return GuardarTimbreConError(cn, prenominaId, empleadoId, calculo.Errores)
            End If

            Dim emisor = ObtenerEmisorParaPrenomina(cn, prenominaId, errores)
            If emisor Is Nothing Then
                Return GuardarTimbreConError(cn, prenominaId, empleadoId, errores)
            End If

            Dim payloadJson As String = ArmarJsonTimbrado(cn, prenominaId, empleadoId,
                                                          calculo, emisor, errores)
            If payloadJson Is Nothing Then
                Return GuardarTimbreConError(cn, prenominaId, empleadoId, errores)
            End If

            Dim resultadoPac As RespuestaPac = EnviarAFacturama(emisor, payloadJson, errores)
            If resultadoPac Is Nothing Then
                Return GuardarTimbreConError(cn, prenominaId, empleadoId, errores)
            End If

            '-- El timbrado salio bien: se guarda y se registra lo exento de cada
            '-- percepcion en el historial de exenciones del empleado
            Dim timbreId As Long
            Using cmd As New NpgsqlCommand(
                "INSERT INTO nom_fiscal_timbres (prenomina_id, empleado_id, estado, " &
                "facturama_id, uuid, serie, folio, fecha_timbrado, " &
                "total_percepciones, total_deducciones, xml, request_json, usuario) " &
                "VALUES (@p,@e,'TIMBRADO',@fid,@uuid,@serie,@folio,now(),@tp,@td,@xml,@req,@usr) " &
                "RETURNING id", cn)
                cmd.Parameters.AddWithValue("@p", prenominaId)
                cmd.Parameters.AddWithValue("@e", empleadoId)
                cmd.Parameters.AddWithValue("@fid", NominaPos.TextoOpcional(resultadoPac.FacturamaId))
                cmd.Parameters.AddWithValue("@uuid", NominaPos.TextoOpcional(resultadoPac.Uuid))
                cmd.Parameters.AddWithValue("@serie", NominaPos.TextoOpcional(emisor.Serie))
                cmd.Parameters.AddWithValue("@folio", NominaPos.TextoOpcional(resultadoPac.Folio))
                ' Otros pagos are counted in total_percepciones. For example, 5,000.00 of
                ' percepciones plus a 69.08 subsidy stores 5,069.08.
                cmd.Parameters.AddWithValue("@tp", calculo.TotalPercepciones + calculo.TotalOtrosPagos)
                cmd.Parameters.AddWithValue("@td", calculo.TotalDeducciones)
                cmd.Parameters.AddWithValue("@xml", NominaPos.TextoOpcional(resultadoPac.Xml))
                cmd.Parameters.AddWithValue("@req", payloadJson)
                cmd.Parameters.AddWithValue("@usr", If(Sesion.Actual.NombreUsuarioActual, ""))
                timbreId = Convert.ToInt64(cmd.ExecuteScalar())
            End Using

            ' Exemption consumption is written only after the TIMBRADO row exists.
            ' ObtenerExencionConsumida counts only rows joined to a TIMBRADO stamp, so a failed or
            ' ERROR attempt never uses up the employee's annual exempt amount.
            RegistrarConsumoExencion(cn, timbreId, empleadoId, calculo.FechaPago, calculo.Percepciones)

            Bitacora.RegistrarBitacora("TIMBRAR_NOMINA", "nom_fiscal_timbres", timbreId,
                "CFDI de nomina timbrado. Prenomina " & prenominaId.ToString &
                ", empleado " & empleadoId.ToString & ", UUID " &
                If(resultadoPac.Uuid = "", "(sin uuid)", resultadoPac.Uuid) & ".")

            Return New ResultadoTimbreNominaDTO With {
                .Exitoso = True,
                .TimbreId = timbreId,
                .Uuid = resultadoPac.Uuid,
                .Serie = emisor.Serie,
                .Folio = resultadoPac.Folio}
        End Using
    End Function

    ''' <summary>
    ''' Timbra todos los empleados de una prenomina, uno por uno. Si uno falla,
    ''' los demas se siguen timbrando.
    ''' </summary>
    Public Function TimbrarPrenomina(prenominaId As Integer) As List(Of ResultadoTimbreNominaDTO)
        ' The employee list is read and that connection closed before the loop. Each
        ' TimbrarEmpleado opens its own connection.
        Dim empleados As New List(Of Integer)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT empleado_id FROM nom_prenomina_detalle WHERE prenomina_id=@p ORDER BY empleado", cn)
                cmd.Parameters.AddWithValue("@p", prenominaId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        empleados.Add(dr.GetInt32(0))
                    End While
                End Using
            End Using
        End Using

        Dim resultados As New List(Of ResultadoTimbreNominaDTO)
        For Each empleadoId In empleados
            ' An exception in one employee is turned into a failed result and the loop continues.
            ' No ERROR row is written for it, because it never reached GuardarTimbreConError.
            Try
                resultados.Add(TimbrarEmpleado(prenominaId, empleadoId))
            Catch ex As Exception
                resultados.Add(New ResultadoTimbreNominaDTO With {
                    .Exitoso = False,
                    .MensajeError = "Empleado " & empleadoId.ToString & ": " & ex.Message})
            End Try
        Next
        Return resultados
    End Function

    Private Function GuardarTimbreConError(cn As NpgsqlConnection,
                                           prenominaId As Integer,
                                           empleadoId As Integer,
                                           errores As List(Of String)) As ResultadoTimbreNominaDTO
        ' All messages are joined with newlines into error_detalle and into the returned message.
        Dim detalle As String = String.Join(Environment.NewLine, errores)
        Dim timbreId As Long
        Using cmd As New NpgsqlCommand(
            "INSERT INTO nom_fiscal_timbres (prenomina_id, empleado_id, estado, error_detalle, usuario) " &
            "VALUES (@p,@e,'ERROR',@err,@usr) RETURNING id", cn)
            cmd.Parameters.AddWithValue("@p", prenominaId)
            cmd.Parameters.AddWithValue("@e", empleadoId)
            cmd.Parameters.AddWithValue("@err", detalle)
            cmd.Parameters.AddWithValue("@usr", If(Sesion.Actual.NombreUsuarioActual, ""))
            timbreId = Convert.ToInt64(cmd.ExecuteScalar())
        End Using
        Return New ResultadoTimbreNominaDTO With {
            .Exitoso = False, .TimbreId = timbreId, .MensajeError = detalle}
    End Function

    Private Sub RegistrarConsumoExencion(cn As NpgsqlConnection,
                                         timbreId As Long,
                                         empleadoId As Integer,
                                         fechaPago As Date,
                                         percepciones As List(Of LineaFiscalNominaDTO))
        For Each linea In percepciones
            ' Only percepciones with a positive exempt part are recorded.
            If linea.ImporteExento > 0D Then
                Using cmd As New NpgsqlCommand(
                    "INSERT INTO nom_fiscal_exencion_consumo (timbre_id, empleado_id, ejercicio, " &
                    "clave_sat, monto_exento, fecha_pago) " &
                    "VALUES (@t,@e,@ej,@c,@m,@f) ON CONFLICT (timbre_id, clave_sat) " &
                    "DO UPDATE SET monto_exento=nom_fiscal_exencion_consumo.monto_exento + EXCLUDED.monto_exento", cn)
                    cmd.Parameters.AddWithValue("@t", timbreId)
                    cmd.Parameters.AddWithValue("@e", empleadoId)
                    ' The ejercicio is the pay date's year, the same filter
                    ' ObtenerExencionConsumida uses when reading consumption back.
                    cmd.Parameters.AddWithValue("@ej", CShort(fechaPago.Year))
                    cmd.Parameters.AddWithValue("@c", linea.Codigo)
                    cmd.Parameters.AddWithValue("@m", linea.ImporteExento)
                    cmd.Parameters.AddWithValue("@f", fechaPago)
                    cmd.ExecuteNonQuery()
                End Using
            End If
        Next
    End Sub

    ''' <summary>
    ''' Arma el JSON que se le manda a Facturama para timbrar el CFDI de nomina.
    ''' Antes valida que los datos esten completos, porque el PAC no explica bien
    ''' que falta: datos del emisor (y su CURP si es persona fisica), RFC y CURP
    ''' del empleado, su ficha fiscal y su codigo postal, el registro patronal
    ''' cuando el tipo de contrato cotiza al IMSS y el NSS cuando hay registro
    ''' patronal. Si falta algo, agrega el error y regresa Nothing.
    ''' </summary>
    Private Function ArmarJsonTimbrado(cn As NpgsqlConnection,
                                       prenominaId As Integer,
                                       empleadoId As Integer,
                                       calculo As CalculoFiscalNominaDTO,
                                       emisor As EmisorNominaDTO,
                                       errores As List(Of String)) As String
        ' These checks return on the first missing item, so the user fixes one message at a time,
        ' unlike the calculation's step 3.
        If String.IsNullOrWhiteSpace(emisor.RfcEmisor) OrElse
           String.IsNullOrWhiteSpace(emisor.CodigoPostalExpedicion) OrElse
           String.IsNullOrWhiteSpace(emisor.NombreEmisor) OrElse
           String.IsNullOrWhiteSpace(emisor.RegimenFiscalEmisor) Then
            errores.Add("Falta el RFC, nombre, regimen fiscal o codigo postal de expedicion " &
                        "del emisor en la configuracion fiscal de nomina.")
            Return Nothing
        End If
        ' This uses the raw length. An RFC of 13 characters is treated as a persona fisica and
        ' requires the emisor's CURP.
        If emisor.RfcEmisor.Length = 13 AndAlso String.IsNullOrWhiteSpace(emisor.CurpEmisor) Then
            errores.Add("El RFC emisor es de persona fisica (13 caracteres): falta " &
                        "capturar su CURP en la configuracion fiscal.")
            Return Nothing
        End If

        Dim rfcEmpleado As String = ""
        Dim curpEmpleado As String = ""
        Dim nssEmpleado As String = ""
        Dim numeroEmpleado As String = ""
        Dim puesto As String = ""
        Dim banco As String = ""
        Dim cuentaBancaria As String = ""
        Dim nombreEmpleado As String = ""
        ' With no fecha_ingreso captured, the stamping date is sent as StartDateLaborRelations.
        Dim fechaAlta As Date = Date.Today
        Using cmd As New NpgsqlCommand(
            "SELECT COALESCE(rfc::text,''), COALESCE(curp::text,''), COALESCE(nss,''), " &
            "COALESCE(numero_empleado::text,''), COALESCE(puesto,''), COALESCE(banco,''), " &
            "COALESCE(cuenta_bancaria,''), TRIM(COALESCE(nombre,'') || ' ' || COALESCE(apellido,'')), " &
            "fecha_ingreso FROM nom_empleados WHERE id=@e", cn)
            cmd.Parameters.AddWithValue("@e", empleadoId)
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then
                    errores.Add("El empleado " & empleadoId.ToString & " no existe.")
                    Return Nothing
                End If
                rfcEmpleado = dr.GetString(0)
                curpEmpleado = dr.GetString(1)
                nssEmpleado = dr.GetString(2)
                numeroEmpleado = dr.GetString(3)
                puesto = dr.GetString(4)
                banco = dr.GetString(5)
                cuentaBancaria = dr.GetString(6)
                nombreEmpleado = dr.GetString(7)
                If Not dr.IsDBNull(8) Then fechaAlta = dr.GetDateTime(8)
            End Using
        End Using

        If String.IsNullOrWhiteSpace(rfcEmpleado) Then
            errores.Add("El empleado " & empleadoId.ToString & " no tiene RFC capturado.")
            Return Nothing
        End If
        If String.IsNullOrWhiteSpace(curpEmpleado) Then
            errores.Add("El empleado " & empleadoId.ToString & " no tiene CURP capturado.")
            Return Nothing
        End If

        ' ObtenerFiscalEmpleado opens its own connection and returns only an active fiscal row. An
        ' inactive row blocks stamping.
        Dim fiscal = ObtenerFiscalEmpleado(empleadoId)
        If fiscal Is Nothing Then
            errores.Add("El empleado " & empleadoId.ToString & " no tiene datos fiscales " &
                        "capturados (regimen, tipo de jornada, riesgo de puesto, uso de CFDI). " &
                        "Hay que darlo de alta en Nomina > Fiscal > Empleados antes de timbrar.")
            Return Nothing
        End If
        '-- El codigo postal no se toma de la empresa: el SAT valida el CP de
        '-- quien recibe el CFDI de nomina con el domicilio registrado de ese RFC
        If String.IsNullOrWhiteSpace(fiscal.CodigoPostal) Then
            errores.Add("Falta el codigo postal del domicilio fiscal del empleado " &
                        empleadoId.ToString & ". El SAT lo valida contra el domicilio " &
                        "registrado de ese RFC, asi que no se puede sustituir por el del patron.")
            Return Nothing
        End If

        ' Anything other than SEMANAL maps to 04. CalcularParaTimbrar lets only SEMANAL and
        ' QUINCENAL through, so no other value reaches this point.
        Dim periodicidadSat As String =
            If(calculo.PeriodicidadSat = "SEMANAL", "02", "04")

        '-- Solo los contratos 09, 10 o 99 (SAT) no cotizan al seguro social; el resto exige registro patronal
        If Not {"09", "10", "99"}.Contains(If(fiscal.ContratoTipoSat, "01")) AndAlso
           String.IsNullOrWhiteSpace(emisor.RegistroPatronal) Then
            errores.Add("El empleado " & empleadoId.ToString & " tiene un tipo de contrato " &
                        "sujeto al IMSS (" & fiscal.ContratoTipoSat & "), y para eso el " &
                        "emisor '" & emisor.RfcEmisor & "' necesita su REGISTRO PATRONAL " &
                        "capturado en Nomina > Fiscal > Emisor. Si de verdad no cotiza al " &
                        "IMSS, su tipo de contrato debe ser 09, 10 o 99.")
            Return Nothing
        End If
        ' Whether the social security fields are sent depends on the emisor having a registro
        ' patronal, not on the employee's contract type.
        Dim conPatronal As Boolean = Not String.IsNullOrWhiteSpace(emisor.RegistroPatronal)
        If conPatronal AndAlso String.IsNullOrWhiteSpace(nssEmpleado) Then
            errores.Add("El empleado " & empleadoId.ToString & " no tiene NSS capturado, y es " &
                        "obligatorio porque el emisor declara registro patronal.")
            Return Nothing
        End If
        Dim employee As New Dictionary(Of String, Object) From {
            {"Curp", curpEmpleado},
            {"ContractType", fiscal.ContratoTipoSat},
            {"RegimeType", fiscal.RegimeType},
            {"Unionized", fiscal.Unionizado},
            {"TypeOfJourney", fiscal.TipoJornada},
            {"FrequencyPayment", periodicidadSat},
            {"FederalEntityKey", If(fiscal.EntidadFederativa, "")}}
        If conPatronal Then
            employee("SocialSecurityNumber") = nssEmpleado
            employee("PositionRisk") = fiscal.RiesgoPuesto
            employee("StartDateLaborRelations") = fechaAlta.ToString("yyyy-MM-ddTHH:mm:ss")
            ' The daily salary is the adjusted 001 base over the period days. Example: 3,500.00
            ' over 7 days gives 500.00. The Max guards against dividing by zero.
            employee("DailySalary") = Math.Round(
                calculo.PercepcionSueldoBase / Math.Max(1, calculo.DiasPeriodo), 2)
        End If
        If numeroEmpleado <> "" Then employee("EmployeeNumber") = numeroEmpleado
        If puesto <> "" Then employee("Position") = puesto
        If banco <> "" Then employee("Bank") = banco
        If cuentaBancaria <> "" Then employee("BankAccount") = cuentaBancaria

        '-- Clave 001: el sueldo base, todo gravado. Despues, las demas percepciones
        Dim percepcionesSat As New List(Of Object) From {
            New Dictionary(Of String, Object) From {
            {"PerceptionType", "001"},
            {"Code", "001"},
            {"Description", "Sueldos, Salarios Rayas y Jornales"},
            {"TaxedAmount", calculo.PercepcionSueldoBase},
            {"ExemptAmount", 0D}}}
        For Each linea In calculo.Percepciones
            Dim detalle As New Dictionary(Of String, Object) From {
                {"PerceptionType", linea.Codigo},
                {"Code", linea.Codigo},
                {"Description", linea.Descripcion},
                {"TaxedAmount", linea.ImporteGravado},
                {"ExemptAmount", linea.ImporteExento}}
            If linea.Codigo = "019" AndAlso linea.HorasExtra.HasValue AndAlso
               linea.HorasExtra.Value > 0D Then
                detalle("ExtraHours") = New List(Of Object) From {
                    New Dictionary(Of String, Object) From {
                        {"Days", If(linea.DiasHorasExtra.HasValue AndAlso linea.DiasHorasExtra.Value > 0,
                                    linea.DiasHorasExtra.Value, 1)},
                        {"HoursType", If(String.IsNullOrWhiteSpace(linea.TipoHorasSat), "01", linea.TipoHorasSat)},
                        {"ExtraHours", Math.Round(linea.HorasExtra.Value, 0)},
                        {"PaidAmount", linea.Importe}}}
            End If
            percepcionesSat.Add(detalle)
        Next

        '-- Deducciones
        Dim deduccionesSat As New List(Of Object)
        For Each linea In calculo.Deducciones
            deduccionesSat.Add(New Dictionary(Of String, Object) From {
                {"DeduccionType", linea.Codigo},
                {"Code", linea.Codigo},
                {"Description", linea.Descripcion},
                {"Amount", linea.Importe}})
        Next

        '-- Otros pagos; el "002" (subsidio para el empleo) lleva su bloque EmploymentSubsidy
        Dim otrosPagosSat As New List(Of Object)
        Dim clavesOtrosPagos As New List(Of String)
        For Each linea In calculo.OtrosPagos
            clavesOtrosPagos.Add(linea.Codigo)
            Dim otroPago As New Dictionary(Of String, Object) From {
                {"OtherPaymentType", linea.Codigo},
                {"Code", linea.Codigo},
                {"Description", linea.Descripcion},
                {"Amount", linea.Importe}}
            ' EmploymentSubsidy takes SubsidioCausadoInformativo when it is set, which is the
            ' minimum-wage case where Importe is 0. Otherwise it takes the line's Importe.
            If linea.Codigo = "002" Then
                otroPago("EmploymentSubsidy") = New Dictionary(Of String, Object) From {
                    {"Amount", If(linea.SubsidioCausadoInformativo, linea.Importe)}}
            End If
            otrosPagosSat.Add(otroPago)
        Next
        '-- En regimen 02 (sueldos y salarios) se informa el 002 en cero cuando
        '-- no hay ningun otro pago 002, 007 u 008
        If fiscal.RegimeType = "02" AndAlso
           Not clavesOtrosPagos.Contains("002") AndAlso Not clavesOtrosPagos.Contains("007") AndAlso Not clavesOtrosPagos.Contains("008") Then
            otrosPagosSat.Add(New Dictionary(Of String, Object) From {
                {"OtherPaymentType", "002"},
                {"Code", "002"},
                {"Description", "Subsidio para el empleo (efectivamente entregado al trabajador)."},
                {"Amount", 0D},
                {"EmploymentSubsidy", New Dictionary(Of String, Object) From {{"Amount", 0D}}}})
        End If

        '-- Registro patronal del emisor, solo si lo hay; y la CURP si es persona fisica
        Dim issuer As New Dictionary(Of String, Object)
        If Not String.IsNullOrWhiteSpace(emisor.RegistroPatronal) Then
            issuer("EmployerRegistration") = emisor.RegistroPatronal.Trim()
        End If

        If emisor.RfcEmisor.Length = 13 Then
            issuer("Curp") = emisor.CurpEmisor
        End If

        Dim payroll As New Dictionary(Of String, Object) From {
            {"Type", "O"},
            {"PaymentDate", calculo.FechaPago.ToString("yyyy-MM-ddTHH:mm:ss")},
            {"InitialPaymentDate", calculo.FechaPago.AddDays(-(calculo.DiasPeriodo - 1)).
                ToString("yyyy-MM-ddTHH:mm:ss")},
            {"FinalPaymentDate", calculo.FechaPago.ToString("yyyy-MM-ddTHH:mm:ss")},
            {"DaysPaid", calculo.DiasPeriodo},
            {"Issuer", issuer},
            {"Employee", employee},
            {"Perceptions", New Dictionary(Of String, Object) From {{"Details", percepcionesSat}}},
            {"Deductions", New Dictionary(Of String, Object) From {{"Details", deduccionesSat}}}}
        ' The OtherPayments key is left out entirely when the list is empty.
        If otrosPagosSat.Count > 0 Then payroll("OtherPayments") = otrosPagosSat

        Dim issuerCfdi As New Dictionary(Of String, Object) From {
            {"FiscalRegime", emisor.RegimenFiscalEmisor},
            {"Rfc", emisor.RfcEmisor},
            {"Name", emisor.NombreEmisor}}
        If emisor.RfcEmisor.Length = 13 Then
            issuerCfdi("Curp") = emisor.CurpEmisor
        End If

        ' This folio is only what is requested. The stored folio is the one the PAC returns.
        Dim payload As New Dictionary(Of String, Object) From {
            {"NameId", 1},
            {"ExpeditionPlace", emisor.CodigoPostalExpedicion},
            {"CfdiType", "N"},
            {"PaymentMethod", "PUE"},
            {"Folio", ObtenerFolioSiguiente(cn)},
            {"Issuer", issuerCfdi},
            {"Receiver", New Dictionary(Of String, Object) From {
                {"Rfc", rfcEmpleado.Trim()},
                {"Name", nombreEmpleado.Trim()},
                {"CfdiUse", fiscal.CfdiUse},
                {"FiscalRegime", fiscal.RegimenFiscalReceptor},
                {"TaxZipCode", fiscal.CodigoPostal}}},
            {"Complemento", New Dictionary(Of String, Object) From {
                {"Payroll", payroll}}}}
        ' Serie is sent only when the emisor has one.
        If Not String.IsNullOrWhiteSpace(emisor.Serie) Then payload("Serie") = emisor.Serie

        Return JsonSerializer.Serialize(payload)
    End Function

    ''' <summary>
    ''' Lo que regresa Facturama al timbrar: el Id de Facturama, el UUID, el
    ''' folio y el XML descargado.
    ''' </summary>
    Private Class RespuestaPac
        Public Property FacturamaId As String = ""
        Public Property Uuid As String = ""
        Public Property Folio As String = ""
        Public Property Xml As String = ""
    End Class

#End Region

#Region "API de la pantalla"

    Public Function ObtenerEmisores() As DataTable
        Return NominaPos.ConsultarTabla(
            "SELECT id, rfc_emisor, nombre_emisor, regimen_fiscal_emisor, " &
            "codigo_postal_expedicion, COALESCE(registro_patronal,'') AS registro_patronal, " &
            "COALESCE(serie,'') AS serie, COALESCE(curp_emisor,'') AS curp_emisor, " &
            "facturama_sandbox, activo, es_default, csd_cargado_fecha " &
            "FROM nom_fiscal_config ORDER BY es_default DESC, rfc_emisor")
    End Function

    Public Function GuardarEmisor(dto As EmisorNominaDTO) As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The save and the clearing of the other defaults commit together, so no more than one
            ' emisor is default afterwards.
            Using tx = cn.BeginTransaction()
                Dim sql As String =
                    "rfc_emisor=@rfc, nombre_emisor=@nom, regimen_fiscal_emisor=@reg, " &
                    "codigo_postal_expedicion=@cp, registro_patronal=@rp, serie=@serie, " &
                    "forma_pago=@fp, curp_emisor=@curp, facturama_usuario=@fu, " &
                    "facturama_password=@fpw, facturama_sandbox=@fs, activo=@act, " &
                    "es_default=@def, updated_at=now(), updated_by=@usr"
                Dim cmdSql As String = If(dto.Id > 0,
                    $"UPDATE nom_fiscal_config SET {sql} WHERE id=@id RETURNING id",
                    "INSERT INTO nom_fiscal_config (rfc_emisor, nombre_emisor, " &
                    "regimen_fiscal_emisor, codigo_postal_expedicion, registro_patronal, " &
                    "serie, forma_pago, curp_emisor, facturama_usuario, facturama_password, " &
                    "facturama_sandbox, activo, es_default, updated_at, updated_by) VALUES " &
                    "(@rfc,@nom,@reg,@cp,@rp,@serie,@fp,@curp,@fu,@fpw,@fs,@act,@def,now(),@usr) " &
                    "RETURNING id")
                Dim id As Integer
                Using cmd As New NpgsqlCommand(cmdSql, cn, tx)
                    If dto.Id > 0 Then cmd.Parameters.AddWithValue("@id", dto.Id)
                    cmd.Parameters.AddWithValue("@rfc", NominaPos.TextoOpcional(dto.RfcEmisor))
                    cmd.Parameters.AddWithValue("@nom", NominaPos.TextoOpcional(dto.NombreEmisor))
                    cmd.Parameters.AddWithValue("@reg", NominaPos.TextoOpcional(dto.RegimenFiscalEmisor))
                    cmd.Parameters.AddWithValue("@cp", NominaPos.TextoOpcional(dto.CodigoPostalExpedicion))
                    cmd.Parameters.AddWithValue("@rp", NominaPos.TextoOpcional(dto.RegistroPatronal))
                    cmd.Parameters.AddWithValue("@serie", NominaPos.TextoOpcional(dto.Serie))
                    ' With no forma de pago given, 03 is stored.
                    cmd.Parameters.AddWithValue("@fp", If(dto.FormaPago, "03"))
                    cmd.Parameters.AddWithValue("@curp", NominaPos.TextoOpcional(dto.CurpEmisor))
                    cmd.Parameters.AddWithValue("@fu", NominaPos.TextoOpcional(dto.FacturamaUsuario))
                    cmd.Parameters.AddWithValue("@fpw", NominaPos.TextoOpcional(dto.FacturamaPassword))
                    cmd.Parameters.AddWithValue("@fs", dto.FacturamaSandbox)
                    cmd.Parameters.AddWithValue("@act", dto.Activo)
                    cmd.Parameters.AddWithValue("@def", dto.EsDefault)
                    cmd.Parameters.AddWithValue("@usr", If(Sesion.Actual.NombreUsuarioActual, ""))
                    id = Convert.ToInt32(cmd.ExecuteScalar())
                End Using
                ' Others are cleared only when this emisor is marked default. Unmarking it can
                ' leave no default, and emisor selection then falls back to the lowest id.
                If dto.EsDefault Then
                    Using cmd As New NpgsqlCommand(
                        "UPDATE nom_fiscal_config SET es_default=FALSE WHERE id <> @id", cn, tx)
                        cmd.Parameters.AddWithValue("@id", id)
                        cmd.ExecuteNonQuery()
                    End Using
                End If
                tx.Commit()
                Return id
            End Using
        End Using
    End Function

    Public Function ObtenerEmisorPorSucursal() As DataTable
        Return NominaPos.ConsultarTabla(
            "SELECT s.id AS sucursal_id, s.nombre AS sucursal, es.config_id, " &
            "COALESCE(c.rfc_emisor,'') AS rfc_emisor, COALESCE(c.nombre_emisor,'') AS emisor " &
            "FROM sis_sucursales s " &
            "LEFT JOIN nom_fiscal_emisor_sucursal es ON es.sucursal_id = s.id " &
            "LEFT JOIN nom_fiscal_config c ON c.id = es.config_id " &
            "WHERE s.activo ORDER BY s.nombre")
    End Function

    Public Sub AsignarEmisorASucursal(sucursalId As Integer, configId As Integer?)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' A null or non-positive configId removes the branch's assignment, and the branch then
            ' uses the default emisor.
            If Not configId.HasValue OrElse configId.Value <= 0 Then
                Using cmd As New NpgsqlCommand(
                    "DELETE FROM nom_fiscal_emisor_sucursal WHERE sucursal_id=@s", cn)
                    cmd.Parameters.AddWithValue("@s", sucursalId)
                    cmd.ExecuteNonQuery()
                End Using
            Else
                ' The conflict target is sucursal_id, so each branch has at most one emisor.
                Using cmd As New NpgsqlCommand(
                    "INSERT INTO nom_fiscal_emisor_sucursal (sucursal_id, config_id, updated_at) " &
                    "VALUES (@s,@c,now()) ON CONFLICT (sucursal_id) " &
                    "DO UPDATE SET config_id=EXCLUDED.config_id, updated_at=now()", cn)
                    cmd.Parameters.AddWithValue("@s", sucursalId)
                    cmd.Parameters.AddWithValue("@c", configId.Value)
                    cmd.ExecuteNonQuery()
                End Using
            End If
        End Using
    End Sub

    Public Function ObtenerFiscalEmpleado(empleadoId As Integer) As FiscalEmpleadoDTO
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT empleado_id, regimen_fiscal_receptor, regime_type, tipo_jornada, " &
                "riesgo_puesto, COALESCE(entidad_federativa,''), COALESCE(codigo_postal,''), " &
                "contrato_tipo_sat, unionizado, cfdi_use, activo " &
                "FROM nom_fiscal_empleados WHERE empleado_id=@e AND activo", cn)
                cmd.Parameters.AddWithValue("@e", empleadoId)
                Using dr = cmd.ExecuteReader()
                    If Not dr.Read() Then Return Nothing
                    Return New FiscalEmpleadoDTO With {
                        .EmpleadoId = dr.GetInt32(0),
                        .RegimenFiscalReceptor = dr.GetString(1),
                        .RegimeType = dr.GetString(2),
                        .TipoJornada = dr.GetString(3),
                        .RiesgoPuesto = dr.GetString(4),
                        .EntidadFederativa = dr.GetString(5),
                        .CodigoPostal = dr.GetString(6),
                        .ContratoTipoSat = dr.GetString(7),
                        .Unionizado = dr.GetBoolean(8),
                        .CfdiUse = dr.GetString(9),
                        .Activo = dr.GetBoolean(10)}
                End Using
            End Using
        End Using
    End Function

    Public Sub GuardarFiscalEmpleado(dto As FiscalEmpleadoDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "INSERT INTO nom_fiscal_empleados (empleado_id, regimen_fiscal_receptor, " &
                "regime_type, tipo_jornada, riesgo_puesto, entidad_federativa, codigo_postal, contrato_tipo_sat, unionizado, cfdi_use, activo) " &
                "VALUES (@e,@rf,@rt,@tj,@rp,@ef,@cp,@ct,@u,@cu,@a) " &
                "ON CONFLICT (empleado_id) DO UPDATE SET regimen_fiscal_receptor=EXCLUDED.regimen_fiscal_receptor, " &
                "regime_type=EXCLUDED.regime_type, tipo_jornada=EXCLUDED.tipo_jornada, riesgo_puesto=EXCLUDED.riesgo_puesto, " &
                "entidad_federativa=EXCLUDED.entidad_federativa, codigo_postal=EXCLUDED.codigo_postal, contrato_tipo_sat=EXCLUDED.contrato_tipo_sat, " &
                "unionizado=EXCLUDED.unionizado, cfdi_use=EXCLUDED.cfdi_use, activo=EXCLUDED.activo, " &
                "updated_at=now()", cn)
                cmd.Parameters.AddWithValue("@e", dto.EmpleadoId)
                ' Missing values are stored with these defaults. An employee saved this way can be
                ' stamped without capturing every field.
                cmd.Parameters.AddWithValue("@rf", If(dto.RegimenFiscalReceptor, "605"))
                cmd.Parameters.AddWithValue("@rt", If(dto.RegimeType, "02"))
                cmd.Parameters.AddWithValue("@tj", If(dto.TipoJornada, "01"))
                cmd.Parameters.AddWithValue("@rp", If(dto.RiesgoPuesto, "1"))
                cmd.Parameters.AddWithValue("@ef", NominaPos.TextoOpcional(dto.EntidadFederativa))
                cmd.Parameters.AddWithValue("@cp", NominaPos.TextoOpcional(dto.CodigoPostal))
                cmd.Parameters.AddWithValue("@ct", If(dto.ContratoTipoSat, "01"))
                cmd.Parameters.AddWithValue("@u", dto.Unionizado)
                cmd.Parameters.AddWithValue("@cu", If(dto.CfdiUse, "CN01"))
                cmd.Parameters.AddWithValue("@a", dto.Activo)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Lista de empleados activos con su ficha fiscal (si ya la tienen) y su SBC
    ''' vigente, para la pantalla.
    ''' </summary>
    Public Function ObtenerEmpleadosFiscal() As DataTable
        Return NominaPos.ConsultarTabla(
            "SELECT e.id AS empleado_id, " &
            "TRIM(COALESCE(e.nombre,'') || ' ' || COALESCE(e.apellido,'')) AS empleado, " &
            "e.numero_empleado, COALESCE(e.rfc::text,'') AS rfc, COALESCE(e.curp::text,'') AS curp, " &
            "COALESCE(e.nss,'') AS nss, " &
            "f.id IS NOT NULL AS tiene_datos_fiscales, " &
            "COALESCE(f.regimen_fiscal_receptor,'') AS regimen_fiscal_receptor, " &
            "COALESCE(f.codigo_postal,'') AS codigo_postal, " &
            "COALESCE(f.entidad_federativa,'') AS entidad_federativa, " &
            "(SELECT sbc FROM nom_fiscal_sbc_historico h WHERE h.empleado_id = e.id AND h.activo " &
            " AND h.vigente_desde <= CURRENT_DATE " &
            " ORDER BY h.vigente_desde DESC LIMIT 1) AS sbc_vigente " &
            "FROM nom_empleados e " &
            "LEFT JOIN nom_fiscal_empleados f ON f.empleado_id = e.id AND f.activo " &
            "WHERE e.activo ORDER BY e.nombre, e.apellido")
    End Function


    ''' <summary>
    ''' El historial de SBC capturado para el empleado.
    ''' </summary>
    Public Function ObtenerHistorialSbc(empleadoId As Integer) As DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT id, sbc, vigente_desde, activo, usuario, created_at " &
                "FROM nom_fiscal_sbc_historico WHERE empleado_id=@e ORDER BY vigente_desde DESC", cn)
                cmd.Parameters.AddWithValue("@e", empleadoId)
                Return NominaPos.Llenar(cmd)
            End Using
        End Using
    End Function

    Public Function GuardarSbc(empleadoId As Integer,
                               sbc As Decimal,
                               vigenteDesde As Date) As Integer
        ' Zero and negative SBC values are rejected. Every save inserts a new row, and the history
        ' is chosen from by vigente_desde.
        If sbc <= 0D Then
            Throw New ArgumentException("El SBC tiene que ser mayor a cero.")
        End If
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "INSERT INTO nom_fiscal_sbc_historico (empleado_id, sbc, vigente_desde, activo, usuario) " &
                "VALUES (@e,@s,@f,TRUE,@u) RETURNING id", cn)
                cmd.Parameters.AddWithValue("@e", empleadoId)
                cmd.Parameters.AddWithValue("@s", sbc)
                cmd.Parameters.AddWithValue("@f", vigenteDesde)
                cmd.Parameters.AddWithValue("@u", If(Sesion.Actual.NombreUsuarioActual, ""))
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    Public Function ObtenerMapeoConceptos() As DataTable
        Return NominaPos.ConsultarTabla(
            "SELECT m.id, m.concepto_id, COALESCE(c.nombre, m.nombre_referencia) AS concepto, " &
            "COALESCE(m.origen_especial,'') AS origen_especial, COALESCE(m.concepto_especial,'') AS concepto_especial, " &
            "m.tratamiento, COALESCE(m.catalogo_sat,'') AS catalogo_sat, COALESCE(m.codigo_sat,'') AS codigo_sat, " &
            "COALESCE(m.descripcion_sat,'') AS descripcion_sat, m.otorgado_forma_general, m.activo " &
            "FROM nom_fiscal_conceptos_mapeo m LEFT JOIN nom_conceptos c ON c.id = m.concepto_id " &
            "ORDER BY m.tratamiento, concepto")
    End Function

    ''' <summary>
    ''' Los conceptos registrados en las prenominas que todavia no tienen mapeo
    ''' fiscal. Los descuentos de prestamo se excluyen cuando ya existe el mapeo
    ''' general de prestamos.
    ''' </summary>
    Public Function ObtenerConceptosSinMapeo() As DataTable
        Return NominaPos.ConsultarTabla(
            "SELECT DISTINCT d.concepto_id, d.concepto, d.tipo, d.origen " &
            "FROM nom_prenomina_detalle_conceptos d " &
            "LEFT JOIN nom_fiscal_conceptos_mapeo m ON ((m.concepto_id = d.concepto_id AND d.concepto_id > 0) " &
            "   OR (d.concepto_id = 0 AND m.origen_especial = d.origen AND m.concepto_especial = d.concepto)) AND m.activo " &
            "WHERE d.importe <> 0 AND UPPER(COALESCE(d.tipo,'')) <> 'INFO' AND m.id IS NULL  " &
            " AND NOT (d.origen = 'PRESTAMO' AND d.concepto_id > 0 AND EXISTS (" &
            "SELECT 1 FROM nom_fiscal_conceptos_mapeo x " &
            "           WHERE x.origen_especial = 'PRESTAMO' AND " &
            "x.concepto_especial = 'Prestamo' AND x.activo)) " &
            "ORDER BY d.concepto")
    End Function

    Public Function GuardarMapeoConcepto(dto As MapeoConceptoFiscalDTO) As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Concepts with an id upsert on concept_id. Special concepts store concept_id as NULL
            ' and upsert on origen_especial plus concepto_especial, the same keys
            ' ObtenerMapeoDirecto reads.
            Dim esPorId As Boolean = dto.ConceptoId.HasValue AndAlso dto.ConceptoId.Value > 0
            Dim sql As String =
                "INSERT INTO nom_fiscal_conceptos_mapeo (concepto_id, origen_especial, " &
                "concepto_especial, nombre_referencia, tratamiento, catalogo_sat, codigo_sat, " &
                "descripcion_sat, otorgado_forma_general, activo) VALUES " &
                "(@c,@oe,@ce,@nr,@t,@cs,@cod,@ds,@ofg,@a) " &
                If(esPorId, "ON CONFLICT (concepto_id) ",
                   "ON CONFLICT (origen_especial, concepto_especial) ") &
                "DO UPDATE SET nombre_referencia=EXCLUDED.nombre_referencia, " &
                "tratamiento=EXCLUDED.tratamiento, catalogo_sat=EXCLUDED.catalogo_sat, " &
                "codigo_sat=EXCLUDED.codigo_sat, descripcion_sat=EXCLUDED.descripcion_sat, " &
                "otorgado_forma_general=EXCLUDED.otorgado_forma_general, activo=EXCLUDED.activo, " &
                "updated_at=now() RETURNING id"
            Using cmd As New NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@c",
                    If(esPorId, CType(dto.ConceptoId.Value, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@oe", NominaPos.TextoOpcional(dto.OrigenEspecial))
                cmd.Parameters.AddWithValue("@ce", NominaPos.TextoOpcional(dto.ConceptoEspecial))
                cmd.Parameters.AddWithValue("@nr", If(dto.NombreReferencia, ""))
                ' A mapping saved without a treatment becomes NO_TIMBRAR. A nonzero line with that
                ' treatment blocks stamping in CalcularParaTimbrar.
                cmd.Parameters.AddWithValue("@t", If(dto.Tratamiento, "NO_TIMBRAR"))
                cmd.Parameters.AddWithValue("@cs", NominaPos.TextoOpcional(dto.CatalogoSat))
                cmd.Parameters.AddWithValue("@cod", NominaPos.TextoOpcional(dto.CodigoSat))
                cmd.Parameters.AddWithValue("@ds", NominaPos.TextoOpcional(dto.DescripcionSat))
                cmd.Parameters.AddWithValue("@ofg", dto.OtorgadoFormaGeneral)
                cmd.Parameters.AddWithValue("@a", dto.Activo)
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Las claves activas de un catalogo del SAT, con su descripcion, para que
    ''' el usuario las seleccione.
    ''' </summary>
    Public Function ObtenerCatalogoSat(catalogo As String) As DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT codigo, descripcion FROM nom_fiscal_catalogos " &
                "WHERE catalogo=@c AND activo ORDER BY codigo", cn)
                cmd.Parameters.AddWithValue("@c", catalogo)
                Return NominaPos.Llenar(cmd)
            End Using
        End Using
    End Function

    Public Function ObtenerTimbres(prenominaId As Integer) As DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT t.id, t.empleado_id, TRIM(COALESCE(e.nombre,'') || ' ' || " &
                "COALESCE(e.apellido,'')) AS empleado, e.numero_empleado, t.estado, " &
                "COALESCE(t.uuid,'') AS uuid, COALESCE(t.serie,'') AS serie, " &
                "COALESCE(t.folio,'') AS folio, t.fecha_timbrado, t.total_percepciones, " &
                "t.total_deducciones, COALESCE(t.error_detalle,'') AS error_detalle, t.usuario " &
                "FROM nom_fiscal_timbres t INNER JOIN nom_empleados e ON e.id = t.empleado_id " &
                "WHERE t.prenomina_id=@p ORDER BY e.nombre, t.id DESC", cn)
                cmd.Parameters.AddWithValue("@p", prenominaId)
                Return NominaPos.Llenar(cmd)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' El PDF del timbre: si hay XML se regenera con el formato actual; si no
    ''' se puede, se entrega el guardado.
    ''' </summary>
    Public Function ObtenerPdfTimbre(timbreId As Long) As Byte()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim pdfGuardado As Byte() = Nothing
            Dim xmlTimbre As String = ""
            Using cmd As New NpgsqlCommand(
                "SELECT pdf, COALESCE(xml,'') FROM nom_fiscal_timbres WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", timbreId)
                Using dr = cmd.ExecuteReader()
                    If Not dr.Read() Then Return Nothing
                    If Not dr.IsDBNull(0) Then pdfGuardado = CType(dr(0), Byte())
                    xmlTimbre = dr.GetString(1)
                End Using
            End Using

            ' Without XML nothing can be redrawn, so the stored PDF is returned, or Nothing when
            ' none exists.
            If xmlTimbre = "" Then
                Return If(pdfGuardado IsNot Nothing AndAlso pdfGuardado.Length > 0,
                          pdfGuardado, Nothing)
            End If

            Dim regenerado As Byte() = Nothing
            Try
                ' The PDF is redrawn from the XML on every call, so the current print format is
                ' used. A drawing failure is logged, and the stored PDF is used instead.
                regenerado = FormatoImpresoPos.PdfDeCfdi(cn, xmlTimbre,
                    Sesion.Actual.EmpresaActivaId, 0L)
            Catch ex As Exception
                Log.Warning(ex, "No se pudo dibujar el CFDI de nomina {Timbre}; se entrega el PDF guardado", timbreId)
            End Try

            If regenerado Is Nothing OrElse regenerado.Length = 0 Then
                Return If(pdfGuardado IsNot Nothing AndAlso pdfGuardado.Length > 0,
                          pdfGuardado, Nothing)
            End If
            ' The redrawn PDF is saved only when none is stored. An existing stored PDF is never
            ' overwritten, though the redrawn one is what gets returned.
            If pdfGuardado Is Nothing OrElse pdfGuardado.Length = 0 Then
                Using cmd As New NpgsqlCommand(
                    "UPDATE nom_fiscal_timbres SET pdf=@p WHERE id=@id", cn)
                    cmd.Parameters.AddWithValue("@p", regenerado)
                    cmd.Parameters.AddWithValue("@id", timbreId)
                    cmd.ExecuteNonQuery()
                End Using
            End If
            Return regenerado
        End Using
    End Function

    Public Function ObtenerTimbreDe(prenominaId As Integer, empleadoId As Integer) As Long
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT id FROM nom_fiscal_timbres WHERE prenomina_id=@p AND empleado_id=@e " &
                "AND estado='TIMBRADO' ORDER BY id DESC LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@p", prenominaId)
                cmd.Parameters.AddWithValue("@e", empleadoId)
                Dim id = cmd.ExecuteScalar()
                ' Missing or NULL both come back as 0.
                If id Is Nothing OrElse Convert.IsDBNull(id) Then Return 0L
                Return Convert.ToInt64(id)
            End Using
        End Using
    End Function

    Public Function ObtenerXmlTimbre(timbreId As Long) As String
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT COALESCE(xml,'') FROM nom_fiscal_timbres WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", timbreId)
                Dim xml = cmd.ExecuteScalar()
                Return If(xml Is Nothing OrElse Convert.IsDBNull(xml), "", xml.ToString())
            End Using
        End Using
    End Function

#End Region

End Module
