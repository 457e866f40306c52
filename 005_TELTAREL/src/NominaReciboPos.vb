Imports System.Text.Json
Imports Npgsql

Public Module NominaReciboPos
    ' Construye y lee el recibo de nomina del empleado: el recibo completo
    ' (percepciones agrupadas / deducciones / neto) + SDI + estado de cuenta
    ' + checadas, y lo entrega para listarlo y generar los PDF

    ' Prefijos del Observacion de una DEDUCCION que solo sirven para
    ' identificar el origen al capturarla; a la hora de listar o
    ' imprimir se deben omitir
    Private Const SeparadorUsuario As String = " — "

    ''' <summary>
    ''' A prefix is matched at the start, ignoring case and leading spaces. A match hides the whole
    ''' observation.
    ''' </summary>
    Private ReadOnly PrefijosInternos As String() = {"Dado de baja", "Autorizado", "No aplica"}

    ''' <summary>
    ''' Limpia el texto de una DEDUCCION; devuelve "" cuando la
    ''' observacion no es un motivo real, solo identifica el origen.
    ''' Usa los prefijos internos
    ''' </summary>
    Public Function ObservacionDeduccion(observacion As String) As String
        If String.IsNullOrWhiteSpace(observacion) Then Return ""
        Dim obs = observacion.TrimStart
        For Each prefijo In PrefijosInternos
            If obs.StartsWith(prefijo, StringComparison.OrdinalIgnoreCase) Then Return ""
        Next
        ' The original text is returned untrimmed.
        Return observacion
    End Function

    ''' <summary>
    ''' Quita de la observacion de una PERCEPCION todo lo que hay
    ''' despues del separador " — ", que es el usuario que autorizo; si se
    ''' pide quien autorizo, la devuelve sin cambios
    ''' </summary>
    Public Function ObservacionPercepcion(observacion As String, Optional mostrarQuienAutorizo As Boolean = False) As String
        If String.IsNullOrWhiteSpace(observacion) Then Return ""
        Dim obs = observacion.Trim
        If mostrarQuienAutorizo Then Return obs
        Return SinQuienAutorizo(obs)
    End Function

    ''' <summary>
    ''' Quita del Observacion de una percepcion lo que hay despues del
    ''' separador " — " (usuario que autorizo)
    ''' </summary>
    Public Function SinQuienAutorizo(observacion As String) As String
        If String.IsNullOrWhiteSpace(observacion) Then Return ""
        Dim obs = observacion.Trim
        ' Only observations starting with "Autorizado" lose the user part; others keep any
        ' separator they contain.
        If Not obs.StartsWith("Autorizado", StringComparison.OrdinalIgnoreCase) Then Return obs
        ' The last separator is used, so "Autorizado bono — extra — usuario" becomes "Autorizado
        ' bono — extra". The separator is an em dash between spaces, and a plain hyphen does not
        ' match.
        Dim pos = obs.LastIndexOf(SeparadorUsuario, StringComparison.Ordinal)
        If pos < 0 Then Return obs
        Return obs.Substring(0, pos).TrimEnd
    End Function

    ''' <summary>
    ''' Completa un recibo con lo que se lee aparte: salario diario integrado
    ''' (SDI), estado de cuenta y, si se pide, las checadas del periodo
    ''' </summary>
    Public Sub Enriquecer(cn As NpgsqlConnection, recibo As ReciboNominaDTO, incluirChecadas As Boolean)
        ' A missing receipt is ignored. Checadas is left untouched when not requested.
        If recibo Is Nothing Then Return
        recibo.Sdi = LeerSdi(cn, recibo.EmpleadoId, recibo.FechaPago)
        EstadoDeCuenta(cn, recibo)
        If incluirChecadas Then recibo.Checadas = LeerChecadas(cn, recibo)
    End Sub


    ''' <summary>
    ''' Genera el PDF de los recibos de nomina de un lote (una hoja por empleado).
    ''' Toma siempre el estilo VIGENTE de la plantilla de formatos.
    ''' Devuelve Nothing si la prenomina no puede verse o no hay
    ''' empleados a imprimir
    ''' </summary>
    Public Function PdfLote(prenominaId As Integer, empleadoIds As IEnumerable(Of Integer), incluirChecadas As Boolean, mostrarQuienAutorizo As Boolean, Optional conEncabezado As Boolean = True) As Byte()

        ' This is checked before opening a connection, so a prenomina that cannot be seen produces
        ' no PDF.
        If Not OrigenDatosRecibosPos.PrenominaVisible(prenominaId) Then Return Nothing

        Using cn = Conexion.ObtenerConexion()
            cn.Open()

            ' Sin ids se toman los empleados de la prenomina
            Dim ids As New List(Of Integer)
            If empleadoIds IsNot Nothing Then ids.AddRange(empleadoIds)
            ' An empty or missing id list means every employee of the prenomina, ordered by
            ' sucursal and then empleado.
            If ids.Count = 0 Then
                Using cmd As New NpgsqlCommand("SELECT empleado_id FROM nom_prenomina_detalle WHERE prenomina_id=@p ORDER BY sucursal, empleado", cn)
                    cmd.Parameters.AddWithValue("@p", prenominaId)
                    Using dr = cmd.ExecuteReader()
                        While dr.Read()
                            ids.Add(dr.GetInt32(0))
                        End While
                    End Using
                End Using
            End If

            ' Se juntan los recibos con sus datos y se deja lista la plantilla
            Dim recibos As New List(Of ReciboNominaDTO)
            For Each eid In ids
                Dim r = NominaReportesPos.ObtenerRecibo(prenominaId, eid)
                ' Employees without a receipt in this prenomina are skipped without error.
                If r Is Nothing Then Continue For
                Enriquecer(cn, r, incluirChecadas)
                recibos.Add(r)
            Next
            If recibos.Count = 0 Then Return Nothing

            Dim emp As String = "", sue As String = ""
            Dim logo As Byte() = Nothing
            FormatoVacacionesPos.LeerEmpresa(cn, emp, sue, logo)
            Dim fuente As String = "Arial"
            ' These defaults stay when the template has no style or cannot be read.
            Dim tamano As Double = 8.5
            LeerEstiloImpreso(cn, fuente, tamano)
            Return GenerarPdfRecibosNomina.Generar(recibos, emp, sue, logo, fuente, tamano, incluirChecadas, mostrarQuienAutorizo, conEncabezado)
        End Using
    End Function

    ''' <summary>
    ''' Margen de la pagina del recibo (puntos) tomado de su plantilla de
    ''' FORMATOS ("pagina.margen" de la definicion), para que el PDF de recibos
    ''' y nomina respete lo configurado ahi. Si no hay plantilla o no define
    ''' margen toma el valor por defecto
    ''' </summary>
    Friend Function LeerMargenImpreso(cn As NpgsqlConnection) As Double
        Try
            ' Company ids below 1 fall back to company 1.
            Dim pl = FormatoImpresoPos.ParaDocumento(cn, "RECIBO_NOMINA", "RECIBO_NOMINA", Math.Max(1, Sesion.EmpresaActivaId))
            If pl IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(pl.Definicion) Then
                Using doc = JsonDocument.Parse(pl.Definicion)
                    Dim pag As JsonElement
                    Dim m As JsonElement
                    If doc.RootElement.TryGetProperty("pagina", pag) AndAlso pag.TryGetProperty("margen", m) AndAlso m.ValueKind = JsonValueKind.Number Then
                        ' The margin is clamped to 14–72 points, so 100 gives 72 and 5 gives 14.
                        Return Math.Max(14.0, Math.Min(72.0, m.GetDouble))
                    End If
                End Using
            End If
        Catch
        End Try
        ' 36 points is used when there is no template, no numeric margin, or the definition fails
        ' to parse.
        Return 36
    End Function

    ''' <summary>
    ''' Toma la fuente y el tamaño de letra del estilo vigente ("estilo.fuente",
    ''' "estilo.tamano" de la definicion) para que el recibo tenga una letra mas
    ''' pequeña y ocupe menos espacio, sin tener que reducirlo a mano
    ''' </summary>
    Friend Sub LeerEstiloImpreso(cn As NpgsqlConnection, ByRef fuente As String, ByRef tamano As Double)
        ' Each value is overwritten only if present with the right JSON type. Any error keeps the
        ' values passed in, and the size is not clamped.
        Try
            Dim pl = FormatoImpresoPos.ParaDocumento(cn, "RECIBO_NOMINA", "RECIBO_NOMINA", Math.Max(1, Sesion.EmpresaActivaId))
            If pl IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(pl.Definicion) Then
                Using doc = JsonDocument.Parse(pl.Definicion)
                    Dim est As JsonElement
                    If doc.RootElement.TryGetProperty("estilo", est) Then
                        Dim v As JsonElement
                        If est.TryGetProperty("fuente", v) AndAlso v.ValueKind = JsonValueKind.String Then fuente = v.GetString
                        If est.TryGetProperty("tamano", v) AndAlso v.ValueKind = JsonValueKind.Number Then tamano = v.GetDouble
                    End If
                End Using
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Genera el PDF del RESUMEN DE PRENOMINA del periodo, con el mismo
    ''' calculo que la pantalla
    ''' </summary>
    Public Function PdfResumen(periodoId As Integer, sucursalId As Integer, inicio As Date, fin As Date) As Byte()
        ' The prenomina is recalculated here, so the PDF matches the screen calculation at the
        ' moment it is generated.
        Return PdfResumen(NominaPrenominaPos.Calcular(periodoId, sucursalId, inicio, fin))
    End Function

    ''' <summary>
    ''' Genera el PDF del RESUMEN DE PRENOMINA a partir de un calculo ya hecho,
    ''' para abrir la previsualizacion antes de autorizar la prenomina
    ''' </summary>
    Public Function PdfResumen(calculo As PrenominaCalculoDTO) As Byte()
        ' Nothing is returned when there are no employees to print.
        If calculo Is Nothing OrElse calculo.Empleados.Count = 0 Then Return Nothing
        Dim sucursalId = calculo.SucursalId
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim emp As String = "", sue As String = "", logo As Byte() = Nothing
            FormatoVacacionesPos.LeerEmpresa(cn, emp, sue, logo)
            Dim fuente As String = "Arial"
            Dim tamano As Double = 8.5
            LeerEstiloImpreso(cn, fuente, tamano)
            ' "Todas" is kept when no branch is given or its id is not found.
            Dim nombreSucursal As String = "Todas"
            If sucursalId > 0 Then
                Using cmd As New NpgsqlCommand("SELECT nombre FROM sis_sucursales WHERE id=@s", cn)
                    cmd.Parameters.AddWithValue("@s", sucursalId)
                    Dim o = cmd.ExecuteScalar()
                    If o IsNot Nothing AndAlso o IsNot DBNull.Value Then nombreSucursal = o.ToString
                End Using
            End If
            Return GenerarPdfResumenPrenomina.Generar(calculo, emp, sue, logo, fuente, tamano, nombreSucursal, LeerMargenImpreso(cn))
        End Using
    End Function

    Private Function LeerSdi(cn As NpgsqlConnection, empleadoId As Integer, fecha As Date) As Decimal
        Try
            ' This reads the latest salary in force on the pay date; ties on the same date go to
            ' the highest id. No row, a null or any error gives 0.
            Using cmd As New NpgsqlCommand("SELECT COALESCE(salario_diario_integrado,0) FROM rh_salarios WHERE empleado_id=@e AND vigencia_desde <= @f ORDER BY vigencia_desde DESC, id DESC LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@e", empleadoId)
                cmd.Parameters.AddWithValue("@f", fecha.Date)
                Dim v = cmd.ExecuteScalar()
                If v Is Nothing OrElse v Is DBNull.Value Then Return 0D
                Return Convert.ToDecimal(v)
            End Using
        Catch
            Return 0D
        End Try
    End Function

    Private Sub EstadoDeCuenta(cn As NpgsqlConnection, recibo As ReciboNominaDTO)
        ' Adeudo real = suma de los saldos de los prestamos del empleado
        Dim adeudoReal As Decimal = 0
        ' This becomes true if any loan has a payment snapshot for this prenomina. The whole total
        ' is then taken as already after the payment, so Abono is not subtracted again, even from
        ' active loans counted at their full pending balance.
        Dim tieneSnap As Boolean = False
        ' Se cruza por la referencia "PRENOMINA-<id>", no por la fecha: las fechas
        ' pierden sentido si la prenomina se arma en una nomina papel ya hecha
        Dim refPrenomina As String = "PRENOMINA-" & recibo.PrenominaId.ToString()
        ' Los prestamos ACTIVOS o LIQUIDADOS reflejan su saldo real:
        ' el snapshot del abono en esta prenomina si existe; si no, el saldo pendiente
        Using cmd As New NpgsqlCommand("SELECT p.id, p.estado, COALESCE(p.saldo_pendiente,0), " &
            "(SELECT m.saldo_despues FROM nom_prestamos_movimientos m WHERE m.prestamo_id = p.id AND m.tipo = 'PAGO' " &
            "   AND m.referencia = @ref ORDER BY m.id DESC LIMIT 1) " &
            "FROM nom_prestamos p WHERE p.empleado_id=@e AND p.estado IN ('ACTIVO','LIQUIDADO')", cn)
            cmd.Parameters.AddWithValue("@e", recibo.EmpleadoId)
            cmd.Parameters.AddWithValue("@ref", refPrenomina)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    ' Column 3 is the balance after the last PAGO movement referencing this
                    ' prenomina.
                    If Not dr.IsDBNull(3) Then
                        ' Hay snapshot de esta prenomina: saldo despues del abono
                        tieneSnap = True
                        adeudoReal += dr.GetDecimal(3)
                    Else
                        Dim est = dr.GetString(1)
                        ' Activo sin snapshot = aun no pagado: su saldo es real (recien dado de alta)
                        ' Liquidado sin snapshot = de una prenomina papel: no debe
                        If est = "ACTIVO" Then
                            adeudoReal += dr.GetDecimal(2)
                        End If
                    End If
                End While
            End Using
        End Using
        ' Prestamo nuevo que se va a descontar hoy (se excluyen CANCELADO)
        Using cmd As New NpgsqlCommand("SELECT COALESCE(SUM(monto_total),0) FROM nom_prestamos WHERE empleado_id=@e AND estado <> 'CANCELADO' AND fecha_prestamo BETWEEN @d AND @h", cn)
            cmd.Parameters.AddWithValue("@e", recibo.EmpleadoId)
            cmd.Parameters.AddWithValue("@d", recibo.FechaInicio.Date)
            cmd.Parameters.AddWithValue("@h", recibo.FechaFin.Date)
            recibo.PrestamoNuevo = Convert.ToDecimal(cmd.ExecuteScalar())
        End Using
        ' Nuevo adeudo real: si hay snapshot = saldo despues del abono; si no, saldo pendiente menos el abono
        recibo.NuevaDeuda = If(tieneSnap, adeudoReal, Math.Max(0D, adeudoReal - recibo.Abono))
        ' Adeudo anterior = nuevo adeudo + abono - prestamo nuevo
        recibo.Adeudo = Math.Max(0D, recibo.NuevaDeuda + recibo.Abono - recibo.PrestamoNuevo)
    End Sub

    Private Function LeerChecadas(cn As NpgsqlConnection, recibo As ReciboNominaDTO) As List(Of ReciboChecadaDTO)
        Dim lista As New List(Of ReciboChecadaDTO)
        Dim dias = NominaReportesPos.ReporteAsistencia(recibo.FechaInicio.Date, recibo.FechaFin.Date, recibo.EmpleadoId, 0, False)
        Dim checador As New Dictionary(Of Date, String)
        ' Clock-ins with no employee are matched by the receipt's Numero. An empty number disables
        ' that match, so blank-number clock-ins are not taken.
        Using cmd As New NpgsqlCommand("SELECT c.fecha_hora::date, " &
            "STRING_AGG(DISTINCT COALESCE(r.nombre,''), ', ') " &
            "FROM chk_checadas c LEFT JOIN chk_relojes r ON r.id = c.reloj_id " &
            "WHERE (c.empleado_id = @e OR (c.empleado_id IS NULL AND @n <> '' AND TRIM(c.numero_checada::text) = @n)) " &
            "AND c.fecha_hora::date BETWEEN @d AND @h GROUP BY c.fecha_hora::date", cn)
            cmd.Parameters.AddWithValue("@e", recibo.EmpleadoId)
            cmd.Parameters.AddWithValue("@n", (If(recibo.Numero, "")).Trim())
            cmd.Parameters.AddWithValue("@d", recibo.FechaInicio.Date)
            cmd.Parameters.AddWithValue("@h", recibo.FechaFin.Date)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    checador(dr.GetDateTime(0).Date) = dr.GetString(1)
                End While
            End Using
        End Using
        For Each dia In dias
            Dim tipo As String
            Dim obs = dia.Observacion
            Select Case dia.Estado
                ' Rest and pending days are left out of the receipt list.
                Case "DESCANSO", "PENDIENTE"
                    Continue For
                Case "FESTIVO" : tipo = "Festivo"
                Case "FALTA" : tipo = "Falta"
                Case "JUSTIFICADA" : tipo = "Justificada"
                ' RETARDO and any other state show as "Checada". A late day without its own
                ' observation gets the minutes late.
                Case Else
                    tipo = "Checada"
                    If dia.Estado = "RETARDO" AndAlso String.IsNullOrEmpty(obs) Then
                        obs = "Retardo " & dia.MinutosRetardo & " min"
                    End If
            End Select
            lista.Add(New ReciboChecadaDTO With {
                .Fecha = dia.Fecha, .Entrada = dia.Entrada, .Salida = dia.Salida,
                .Estado = tipo,
                .Checador = If(checador.ContainsKey(dia.Fecha.Date), checador(dia.Fecha.Date), ""),
                .Observacion = obs})
        Next
        Return lista
    End Function

End Module

Public Class DiaAsistenciaDTO
    Public Property Fecha As Date
    Public Property EmpleadoId As Integer
    Public Property Empleado As String
    Public Property Numero As String
    Public Property Sucursal As String
    ''' <summary>
    ''' Entrada and Salida start as empty strings, not Nothing.
    ''' </summary>
    Public Property Entrada As String = ""
    Public Property Salida As String = ""
    Public Property HorasTrabajadas As Decimal
    Public Property Estado As String
    Public Property MinutosRetardo As Integer ' minutos de tiempo de tolerancia en que se excedio
    Public Property Observacion As String = "" ' motivo de la incidencia del dia
End Class
