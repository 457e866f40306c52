' Closes a cash register shift in a modal dialog. At construction it checks whether the opening
' float is still pending withdrawal; if so, it records a block that the Shown handler later uses
' to cancel the form. Construir then lays out the float, the expected and counted cash, the
' difference, notes and a summary of sales by payment method. For MXN registers a denomination
' grid supplies the counted total, and the accept button acts on single versus double taps.
' Aceptar may require a manager authorization before calling CerrarCaja, and a second one if the
' server rejects the difference; it then prints the cut documents and returns OK.
Imports TELTAREL.Core.Entidades.TELTAREL
Public Class CajaCierreForm
    Inherits Form

    ''' <summary>
    ''' Supplies Id, CajaId and SucursalId to the API, authorization and printing calls.
    ''' </summary>
    Private ReadOnly sesionCaja As CajaSesionDTO
    Private ReadOnly lblEsperado As New Label()
    Private ReadOnly txtContado As New TextBox()
    Private ReadOnly lblDiferencia As New Label()
    ''' <summary>
    ''' Nothing when the server gives no expected cash; then the difference stays blank and the
    ''' double-tap summary omits the expected amount and the difference.
    ''' </summary>
    Private esperadoVisible As Decimal?
    Private ReadOnly txtObservaciones As New TextBox()
    Private ReadOnly etiquetaCaja As String
    Private ReadOnly conteo As New ConteoDenominacionesControl()
    ''' <summary>
    ''' True only when the register currency code is MXN, compared case-insensitively; it selects
    ''' the wide layout with the grid and the tap-based accept flow.
    ''' </summary>
    Private esMoneda As Boolean = False
    Private esSupervisor As Boolean = False
    Private ReadOnly desdeSupervision As Boolean
    ''' <summary>
    ''' Written by OfrecerRetiroDelFondo during construction and read only in the Shown handler.
    ''' </summary>
    Private bloqueadoPorFondo As Boolean
    ' Antes de contar: si el turno abrio con fondo y todavia no se le entregaba
    ' a la cajera, este proceso NO se puede escapar por el NO del dialogo.
    Private Sub OfrecerRetiroDelFondo()
        ' Any exception is swallowed before the flag is set, so a failure to read the notice never
        ' blocks the close.
        Try
            Dim aviso = ClienteApi.ObtenerAvisoFondo(sesionCaja.Id)
            ' No notice, or nothing pending: the close proceeds normally.
            If aviso Is Nothing OrElse Not aviso.Pendiente Then Return
            ' Anything other than Yes, including closing the box, blocks the close; the form is
            ' still built, but it cancels itself when shown.
            If MessageBox.Show("Este turno abrio con un fondo de " & FormatoPos.MonedaConSigno(aviso.Fondo) & " y aun no se ha retirado." & Environment.NewLine & Environment.NewLine & "Para cerrar hay que entregarlo ANTES de contar: regresa al repositorio de la cajera y el corte no lo trae dentro." & Environment.NewLine & Environment.NewLine & "¿Retirar el fondo ahora?", "Fondo del turno", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then
                bloqueadoPorFondo = True
                Return
            End If
            ' The movement form's result is ignored; the notice is queried again instead.
            Using f As New CajaMovimientoForm(sesionCaja, "FONDO")
                f.ShowDialog()
            End Using
            Dim avisoDespues = ClienteApi.ObtenerAvisoFondo(sesionCaja.Id)
            ' Cancelling the movement form leaves the float pending, so the re-query blocks the
            ' close just as answering No does.
            If avisoDespues IsNot Nothing AndAlso avisoDespues.Pendiente Then bloqueadoPorFondo = True
        Catch
        End Try
    End Sub
    ' Cierre rapido: un toque Aceptar avanza/guarda la denominacion; DOBLE
    ' toque en CUALQUIER parte del flujo = cerrar el turno con lo contado.
    Private ultimoToque As Date = Date.MinValue
    ''' <summary>
    ''' Uses the system double-click time, but never less than 700 ms; with a 500 ms setting the
    ''' window is 700 ms.
    ''' </summary>
    Private Shared ReadOnly VentanaDobleToque As TimeSpan = TimeSpan.FromMilliseconds(Math.Max(SystemInformation.DoubleClickTime, 700))

    Public Sub New(sesionCaja As CajaSesionDTO, Optional desdeSupervision As Boolean = False)
        Me.sesionCaja = sesionCaja
        Me.desdeSupervision = desdeSupervision
        Text = If(desdeSupervision, "Cierre de caja (supervision)", "Cierre de caja")
        esMoneda = String.Equals(ClienteApi.ObtenerMonedaCodigoDeCaja(sesionCaja.CajaId), "MXN", StringComparison.OrdinalIgnoreCase)
        ' These are only starting sizes; Construir can increase the height to fit its content, but
        ' never reduces it.
        Width = If(esMoneda, 1050, 420)
        Height = If(esMoneda, 540, 330)
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        etiquetaCaja = If(Not String.IsNullOrWhiteSpace(sesionCaja.CajaDescripcion), sesionCaja.CajaDescripcion, "Caja #" & sesionCaja.CajaId)
        ' A supervisor (administrator profile, or a register supervisor for this branch) skips the
        ' up-front close authorization in Aceptar.
        esSupervisor = Sesion.EsAdministradorPerfil OrElse ClienteApi.EsSupervisorCaja(Sesion.UsuarioActualID, sesionCaja.SucursalId)
        ' El aviso va ANTES de construir.
        OfrecerRetiroDelFondo()
        Construir()
        ConteoGrid.NoAplica(Me)
        CambiosEnVivo.NoAplica(Me)
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        If sesionCaja.CajaId.HasValue Then
            ' Appends the code and description of the matching register from the branch list, or
            ' "Caja N" when no register matches.
            Text &= " - " & (ClienteApi.ObtenerCajasSucursal(sesionCaja.SucursalId).Where(Function(c) c.Id = sesionCaja.CajaId.Value).
                Select(Function(c) c.Codigo & " - " & c.Descripcion).DefaultIfEmpty("Caja " & sesionCaja.CajaId.Value).First)
        End If

        Controls.Add(New Label() With {.Text = "Fondo inicial", .Left = 20, .Top = 20, .Width = 150})
        Controls.Add(New Label() With {.Text = sesionCaja.FondoInicial.ToString("N2"), .Left = 190, .Top = 20, .Width = 150})
        Controls.Add(New Label() With {.Text = "Efectivo esperado", .Left = 20, .Top = 55, .Width = 150})
        lblEsperado.SetBounds(190, 55, 150, 24)
        lblEsperado.Font = New Font(Font, FontStyle.Bold)
        esperadoVisible = ClienteApi.CalcularEfectivoEsperado(sesionCaja.Id)
        ' Without a value, the label shows an italic note in place of a number, and
        ' ActualizarDiferencia then leaves the difference blank.
        lblEsperado.Text = If(esperadoVisible.HasValue, esperadoVisible.Value.ToString("N2"), "lo dice el ticket del corte")
        If Not esperadoVisible.HasValue Then
            lblEsperado.Width = 205
            lblEsperado.Font = New Font(Font, FontStyle.Italic)
        End If
        Controls.Add(lblEsperado)

        Controls.Add(New Label() With {.Text = "Efectivo contado", .Left = 20, .Top = 92, .Width = 150})
        txtContado.SetBounds(190, 89, 150, 26)
        txtContado.TextAlign = HorizontalAlignment.Right
        Controls.Add(txtContado)
        ' Also fires when the grid writes its total, so the difference follows the denomination
        ' count.
        AddHandler txtContado.TextChanged, AddressOf ActualizarDiferencia
        Controls.Add(New Label() With {.Text = "Diferencia", .Left = 20, .Top = 129, .Width = 150})
        lblDiferencia.SetBounds(190, 129, 150, 24)
        Controls.Add(lblDiferencia)

        Controls.Add(New Label() With {.Text = "Observaciones", .Left = 20, .Top = 166, .Width = 150})
        txtObservaciones.SetBounds(20, 189, 340, If(esMoneda, 110, 55))
        txtObservaciones.Multiline = True
        Controls.Add(txtObservaciones)
        TecladoFlotante.Vincular(txtObservaciones, "Observaciones del cierre")

        Dim yFP = txtObservaciones.Bottom + 10
        Controls.Add(New Label() With {.Text = "Formas de pago (ventas y cobros)", .Left = 20, .Top = yFP, .Width = 340,
                .Font = New Font(Font, FontStyle.Bold)})
        Dim lineasFP As New System.Collections.Generic.List(Of String)
        Try
            For Each r In ClienteApi.ObtenerVentasPorFormaPago(sesionCaja.Id)
                ' TDC and TDD rows count their operations as vouchers and other rows as
                ' operations; for example, Codigo TDC with 1 operation gives "1 voucher".
                Dim txtCant = If(r.Codigo = "TDC" OrElse r.Codigo = "TDD", CStr(r.Operaciones) & If(r.Operaciones = 1, " voucher", " vouchers"), CStr(r.Operaciones) & If(r.Operaciones = 1, " operacion", " operaciones"))
                ' A negative total is shown as counted in the drawer rather than as an amount.
                lineasFP.Add(r.Forma & " (" & txtCant & "):  " & If(r.Total < 0, "se cuenta en el cajon", FormatoPos.MonedaConSigno(r.Total)))
            Next
        Catch ex As Exception
            ' A read failure becomes one summary line instead of aborting the dialog.
            lineasFP.Add("No se pudo leer: " & ex.Message)
        End Try
        If lineasFP.Count = 0 Then lineasFP.Add("Sin ventas en este turno.")
        ' Allows 20 px per line plus 6; for example, three lines give a height of 66.
        Dim lblFP = New Label() With {.Text = String.Join(Environment.NewLine, lineasFP), .Left = 20, .Top = yFP + 24, .Width = 360, .Height = 20 * lineasFP.Count + 6}
        Controls.Add(lblFP)

        If esMoneda Then ConstruirGridDenominaciones()
        ' Altura segun el contenido real (grid vs la columna de la izquierda).
        Dim yFinal = Math.Max(If(esMoneda, conteo.Bottom + 10, 255), lblFP.Bottom + 12)
        ClientSize = New Size(ClientSize.Width, Math.Max(ClientSize.Height, yFinal + 66))

        Dim aceptar As New Button() With {.Text = "Aceptar", .Left = If(esMoneda, 750, 20), .Top = yFinal, .Width = 260, .Height = 56, .Font = New Font("Segoe UI", 12.0F, FontStyle.Bold), .BackColor = Color.FromArgb(40, 140, 70), .ForeColor = Color.White}
        Dim cancelar As New Button() With {.Text = "Cancelar", .Left = 20, .Top = yFinal, .Width = 160, .Height = 56}
        Controls.AddRange({aceptar, cancelar})
        AddHandler Shown,
            Sub()
                ' Antes de contar: si el turno abrio con fondo y todavia no
                ' se le entregaba a la cajera, no se puede escapar el aviso.
                If bloqueadoPorFondo Then
                    MessageBox.Show("El turno NO se cerro: falta entregar el fondo. Usa Retirar el fondo (Depositos y retiros) y vuelve a cerrar.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    DialogResult = DialogResult.Cancel
                    Close()
                    Return
                End If
                ' Set again on display, after the constructor's TemaVisual call has run.
                aceptar.BackColor = Color.FromArgb(40, 140, 70)
                aceptar.ForeColor = Color.White
            End Sub
        If esMoneda Then
            ' El boton grande cierra el turno con DOBLE toque.
            conteo.MostrarAplicar = False
            Dim nota = New Label() With {
                .Text = "Un toque en Aceptar: guarda y pasa al siguiente." & Environment.NewLine & "Dos toques seguidos: CERRAR EL TURNO.",
                .Left = 400, .Top = yFinal, .Width = 340, .Height = 56,
                .TextAlign = ContentAlignment.MiddleRight,
                .Font = New Font("Segoe UI", 9.5F, FontStyle.Bold),
                .ForeColor = Color.FromArgb(40, 110, 60)}
            Controls.Add(nota)
            AddHandler aceptar.Click, AddressOf AceptarToque
        Else
            AddHandler aceptar.Click, AddressOf Me.Aceptar
        End If
        AddHandler cancelar.Click, AddressOf Me.Cancelar
        ' Enter also clicks accept, so two quick Enters count as a double tap in the grid mode.
        AcceptButton = aceptar
        CancelButton = cancelar
        ' Fills the difference once at start-up; it stays blank when no expected value exists.
        ActualizarDiferencia(Nothing, EventArgs.Empty)
    End Sub

    Private Sub ConstruirGridDenominaciones()
        Controls.Add(New Label() With {.Text = "Denominaciones (MXN)", .Left = 400, .Top = 20, .Width = 300, .Font = New Font(Font, FontStyle.Bold)})
        ' The height is at least a 34 px header, plus 44 px per denomination, plus 8; for example,
        ' 11 denominations need 34 + 484 + 8 = 526.
        Dim altoConteo = Math.Max(conteo.Height, 34 + ConteoDenominacionesControl.DenominacionesMexico.Length * 44 + 8)
        conteo.SetBounds(400, 45, conteo.Width, altoConteo)
        Controls.Add(conteo)
        AddHandler conteo.TotalCambio, Sub(total) txtContado.Text = total.ToString("0.00")
        ' Read-only, so in MXN mode the counted amount comes only from the grid's TotalCambio
        ' event.
        txtContado.ReadOnly = True
        txtContado.BackColor = SystemColors.Control
        txtContado.Text = "0.00"
    End Sub

    Private Function ObtenerDenominacionesContadas() As System.Collections.Generic.List(Of DenominacionConteoDTO)
        ' Nothing for registers in other currencies; it is passed as-is to CerrarCaja.
        Return If(esMoneda, conteo.ObtenerConteo(), Nothing)
    End Function

    Private Sub ActualizarDiferencia(sender As Object, e As EventArgs)
        If Not esperadoVisible.HasValue Then
            lblDiferencia.Text = ""
            Return
        End If
        Dim contado As Decimal
        Dim esperado As Decimal
        ' Parses the expected amount back from the N2 label text. For example, 1,250.00 expected
        ' and 1200 counted give -50.00.
        Decimal.TryParse(lblEsperado.Text, esperado)
        If Decimal.TryParse(txtContado.Text, contado) Then
            lblDiferencia.Text = (contado - esperado).ToString("N2")
        Else
            lblDiferencia.Text = ""
        End If
    End Sub

    ' Cierre rapido: primer toque avanza/guarda la denominacion. Segundo
    ' toque DENTRO de la ventana = CERRAR EL TURNO, pase por donde pase,
    ' siempre con confirmacion.
    Private Sub AceptarToque(sender As Object, e As EventArgs)
        Dim ahora = DateTime.Now
        ' On the first tap ultimoToque is MinValue, so the gap always exceeds the window. A second
        ' tap inside the window resets the clock so a third tap starts fresh, and applies the
        ' pending entry so the total includes it.
        If ahora - ultimoToque <= VentanaDobleToque Then
            ultimoToque = Date.MinValue
            conteo.AplicarPendiente()
            Dim resumen = "Efectivo contado: " & FormatoPos.MonedaConSigno(conteo.Total)
            If esperadoVisible.HasValue Then
                ' For example, 980 counted against 1000 expected gives "FALTANTE: " and 20.
                Dim dif = conteo.Total - esperadoVisible.Value
                resumen &= Environment.NewLine & "Efectivo esperado: " & FormatoPos.MonedaConSigno(esperadoVisible.Value) & Environment.NewLine & If(dif = 0, "Cuadra.", If(dif < 0, "FALTANTE: ", "SOBRANTE: ") & FormatoPos.MonedaConSigno(Math.Abs(dif)))
            End If
            ' No is the default button, so a stray Enter declines. After declining, the next tap
            ' is treated as a first tap.
            If MessageBox.Show("¿Cerrar el turno de " & etiquetaCaja & "?" & Environment.NewLine & Environment.NewLine & resumen, "Cerrar turno", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
                Aceptar(sender, e)
                Return
            End If
        Else
            ' A single tap stores its time and saves or advances the current denomination.
            ultimoToque = ahora
            conteo.AplicarYAvanzar()
        End If
    End Sub

    Private Sub Aceptar(sender As Object, e As EventArgs)
        Dim contado As Decimal
        ' Zero is accepted; only negative or unparsable amounts are rejected.
        If Not Decimal.TryParse(txtContado.Text, contado) OrElse contado < 0 Then
            MessageBox.Show("Captura el efectivo contado.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim fichaUsada As String = Nothing
        ' Authorization is needed unless the user is a supervisor, holds posCerrarTurnoSinClave,
        ' or the register is in kiosk mode. The ficha it returns goes to CerrarCaja.
        If Not esSupervisor AndAlso Not Sesion.TienePermiso("posCerrarTurnoSinClave") AndAlso Not ClienteApi.CajaEsModoKiosco(sesionCaja.SucursalId, sesionCaja.CajaId) Then
            Dim auth = MotorAutorizacionesPos.SolicitarAutorizacion(True, "Cierre de caja", etiquetaCaja & ": cerrar el turno con " & FormatoPos.MonedaConSigno(contado) & " contados. El encargado autoriza y recibe el dinero.",
                Nothing, Nothing, "ven_caja_sesiones", sesionCaja.Id.ToString(), Nothing, Nothing, "CIERRE_CAJA", sesionCaja.SucursalId, False)
            If Not auth.Autorizado Then
                MessageBox.Show("La caja NO se cerro: falta la autorizacion del encargado." & Environment.NewLine & Environment.NewLine & "El encargado autoriza el cierre y recibe el dinero. Tu conteo sigue en pantalla.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            fichaUsada = auth.Ficha
        End If
        Dim fichaLimite As String = Nothing
        Dim fichaFaltante As String = Nothing
        Dim cerroPorKiosco = False
        ' At most two attempts; the second runs only after a difference authorization is granted.
        For intento = 1 To 2
            Try
                ClienteApi.CerrarCaja(sesionCaja.Id, Sesion.UsuarioActualID, contado, txtObservaciones.Text.Trim(), ObtenerDenominacionesContadas(), fichaLimite, fichaFaltante, desdeSupervision, fichaUsada)
                ' Set on any successful close; it alone gates the printing and the OK result.
                cerroPorKiosco = True
                Exit For
            Catch ex As Exception
                ' Retries only on the first attempt, only when no up-front ficha was used, and
                ' only when the error text contains "autoriz". Otherwise the server message is
                ' shown as an error and the form stays open with the count.
                If intento = 1 AndAlso fichaUsada Is Nothing AndAlso fichaFaltante Is Nothing AndAlso ex.Message.IndexOf("autoriz", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Dim auth = MotorAutorizacionesPos.SolicitarAutorizacion(True, "DIFERENCIA_CAJA_EXCEDE_LIMITE", etiquetaCaja & ": el corte tiene una diferencia que necesita autorizacion de un supervisor" & If(contado = 0, " (cierre declarando $0.00)", ""),
                        Nothing, Nothing, "ven_caja_sesiones", sesionCaja.Id.ToString(), Nothing, Nothing, "DIFERENCIA_CAJA_EXCEDE_LIMITE", sesionCaja.SucursalId, False)
                    If Not auth.Autorizado Then
                        MessageBox.Show("La caja NO se cerro: el corte tiene una diferencia" & If(contado = 0, " (declaraste $0.00)", "") & " que necesita autorizacion de un supervisor." & Environment.NewLine & Environment.NewLine & "Cuenta el efectivo del cajon y captura lo que hay, o pide al supervisor que autorice cerrar asi.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Return
                    End If
                    fichaFaltante = auth.Ficha
                    ' Repeats CerrarCaja, now carrying fichaFaltante.
                    Continue For
                End If
                MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try
        Next
        If cerroPorKiosco Then
            ' Each print step has its own Try, so one failure neither skips the rest nor undoes
            ' the close.
            Try
                TicketPos.ImprimirTicketCorte(sesionCaja.Id)
            Catch ex As Exception
                MessageBox.Show("La caja se cerro correctamente, pero no se pudo imprimir el ticket de corte: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
            Try
                ' The letter-size sheet prints only when online and a sheet printer is configured.
                If Not Offline.ModoOffline.Activo AndAlso ImpresionHojas.CargarImpresoraHojas() <> "" Then
                    CorteDetalleForm.ImprimirHojaCorte(sesionCaja.Id, True)
                End If
            Catch ex As Exception
                MessageBox.Show("El ticket de corte salio, pero no se pudo imprimir la hoja carta del corte: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
            Try
                If Not Offline.ModoOffline.Activo Then TicketPos.ImprimirPagareFaltanteSiHay(sesionCaja.Id)
            Catch ex As Exception
                MessageBox.Show("El corte salio, pero no se pudo imprimir el PAGARE del faltante: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
            ' OK is returned only after a successful close; every earlier Return leaves the dialog
            ' open.
            DialogResult = DialogResult.OK
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Also reached through Esc, because cancelar is the CancelButton.
    ''' </summary>
    Private Sub Cancelar(sender As Object, e As EventArgs)
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

End Class
