''' <summary>
''' La politica de las cajas: desde cuanto faltante se vuelve prestamo al cajero y en cuantos
''' descuentos se cobra, y el bono por tickets del dia. Una sola politica para toda la
''' instalacion (GET/POST /api/caja/politica); las periodicidades son las que la nomina tiene activas.
''' </summary>
Public Class PoliticaCajaForm
    Inherits Form

    ''' <summary>
    ''' `NumericUpDown` throws if `Value` leaves `Minimum` to `Maximum`, which is why `Cargar`
    ''' clamps each server value into these ranges.
    ''' </summary>
    Private ReadOnly nudUmbral As New NumericUpDown() With {.Maximum = 1000000D, .DecimalPlaces = 2, .ThousandsSeparator = True}
    Private ReadOnly chkAcumulado As New CheckBox() With {.Text = "El umbral cuenta los faltantes acumulados del periodo", .AutoSize = True}
    Private ReadOnly nudMinimo As New NumericUpDown() With {.Maximum = 1000000D, .DecimalPlaces = 2, .ThousandsSeparator = True}
    Private ReadOnly chkSoloExcedente As New CheckBox() With {.Text = "Se descuenta solo lo que pasa del umbral", .AutoSize = True}
    ''' <summary>
    ''' The number of discounts is limited to 1 through 52.
    ''' </summary>
    Private ReadOnly nudPeriodos As New NumericUpDown() With {.Minimum = 1, .Maximum = 52}
    Private ReadOnly cboPeriodicidad As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly nudBonoTickets As New NumericUpDown() With {.Maximum = 100000}
    Private ReadOnly nudBonoMonto As New NumericUpDown() With {.Maximum = 1000000D, .DecimalPlaces = 2, .ThousandsSeparator = True}
    Private ReadOnly chkBonoTumba As New CheckBox() With {.Text = "Un faltante en el dia quita el bono", .AutoSize = True}
    Private ReadOnly lblEstado As New Label()
    Private ReadOnly btnGuardar As New Button() With {.Text = "Guardar"}
    ''' <summary>
    ''' With `DialogResult` set to Cancel, this button closes the dialog without running any code.
    ''' </summary>
    Private ReadOnly btnCerrar As New Button() With {.Text = "Cerrar", .DialogResult = DialogResult.Cancel}

    ' Lo leido del servidor: guardar manda lo que la pantalla no muestra (el concepto del faltante) tal cual.
    Private politica As PoliticaCajaDTO

    Public Sub New()
        Text = "Politica de cajas"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ' `CenterParent` only takes effect when the form is shown as a dialog of another window.
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(640, 450)

        UiHelpers.AgregarCampo(Me, "Faltante a prestamo desde", 20, 20, nudUmbral, 140, 24, 230, Nothing)
        chkAcumulado.Location = New Point(20, 54)
        UiHelpers.AgregarCampo(Me, "Descuento minimo", 20, 86, nudMinimo, 140, 24, 230, Nothing)
        chkSoloExcedente.Location = New Point(20, 120)
        UiHelpers.AgregarCampo(Me, "Descuentos del prestamo", 20, 156, nudPeriodos, 80, 24, 230, Nothing)
        UiHelpers.AgregarCampo(Me, "Cada", 20, 192, cboPeriodicidad, 200, 24, 230, Nothing)
        UiHelpers.AgregarCampo(Me, "Tickets en el dia para el bono", 20, 240, nudBonoTickets, 80, 24, 230, Nothing)
        UiHelpers.AgregarCampo(Me, "Monto del bono", 20, 276, nudBonoMonto, 140, 24, 230, Nothing)
        chkBonoTumba.Location = New Point(20, 310)
        lblEstado.SetBounds(20, 342, 600, 40)
        btnGuardar.SetBounds(380, 396, 120, 36)
        btnCerrar.SetBounds(506, 396, 120, 36)
        Controls.AddRange({chkAcumulado, chkSoloExcedente, chkBonoTumba, lblEstado, btnGuardar, btnCerrar})
        ' Enter runs `Guardar`. A successful save does not close the dialog; only Cerrar or Esc
        ' does.
        AcceptButton = btnGuardar
        CancelButton = btnCerrar
        AddHandler btnGuardar.Click, AddressOf Guardar
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Cargar()
        Try
            ' A Nothing reply is replaced with an empty DTO, so the assignments below never read
            ' from Nothing.
            politica = If(ClienteApi.ObtenerPoliticaCaja(), New PoliticaCajaDTO())
        Catch ex As Exception
            politica = New PoliticaCajaDTO()
            lblEstado.ForeColor = Color.Firebrick
            lblEstado.Text = "No se pudo leer la politica: " & ex.Message
            ' After a failed read, the screen shows defaults. Disabling Guardar stops those
            ' defaults from being posted as the installation's policy.
            btnGuardar.Enabled = False
        End Try
        ' For example, a stored threshold of -5 shows as 0 and one of 2,000,000 shows as
        ' 1,000,000.
        nudUmbral.Value = Math.Min(nudUmbral.Maximum, Math.Max(0D, politica.FaltanteUmbralPrestamo))
        chkAcumulado.Checked = politica.FaltanteUmbralAcumulado
        nudMinimo.Value = Math.Min(nudMinimo.Maximum, Math.Max(0D, politica.FaltanteMinimoDescuento))
        chkSoloExcedente.Checked = politica.FaltanteSoloExcedente
        ' Here a stored 0 shows as 1 and a stored 60 shows as 52.
        nudPeriodos.Value = Math.Min(nudPeriodos.Maximum, Math.Max(1, politica.PrestamoPeriodos))
        cboPeriodicidad.Items.Clear()
        ' The choices are the pay periodicities the server reports as active. The list is cleared
        ' first so it is rebuilt on each load.
        If politica.PeriodicidadesActivas IsNot Nothing Then cboPeriodicidad.Items.AddRange(politica.PeriodicidadesActivas.ToArray())
        ' A stored periodicity that is no longer active is still added, so the current setting can
        ' be selected and kept.
        If Not String.IsNullOrEmpty(politica.PrestamoPeriodicidad) AndAlso Not cboPeriodicidad.Items.Contains(politica.PrestamoPeriodicidad) Then
            cboPeriodicidad.Items.Add(politica.PrestamoPeriodicidad)
        End If
        ' If no periodicity is stored, nothing is selected and `Guardar` will ask for one.
        cboPeriodicidad.SelectedItem = politica.PrestamoPeriodicidad
        nudBonoTickets.Value = Math.Min(nudBonoTickets.Maximum, Math.Max(0, politica.BonoTicketsDia))
        nudBonoMonto.Value = Math.Min(nudBonoMonto.Maximum, Math.Max(0D, politica.BonoMonto))
        chkBonoTumba.Checked = politica.BonoLoTumbaElFaltante
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        If cboPeriodicidad.SelectedItem Is Nothing Then
            lblEstado.ForeColor = Color.Firebrick
            lblEstado.Text = "Elige cada cuando se descuenta el prestamo."
            cboPeriodicidad.Focus()
            Return
        End If
        ' The values are written into the object that was read, so fields without a control on
        ' this form go back unchanged.
        politica.FaltanteUmbralPrestamo = nudUmbral.Value
        politica.FaltanteUmbralAcumulado = chkAcumulado.Checked
        politica.FaltanteMinimoDescuento = nudMinimo.Value
        politica.FaltanteSoloExcedente = chkSoloExcedente.Checked
        politica.PrestamoPeriodos = CInt(nudPeriodos.Value)
        politica.PrestamoPeriodicidad = CStr(cboPeriodicidad.SelectedItem)
        politica.BonoTicketsDia = CInt(nudBonoTickets.Value)
        politica.BonoMonto = nudBonoMonto.Value
        politica.BonoLoTumbaElFaltante = chkBonoTumba.Checked
        Try
            Dim r = ClienteApi.GuardarPoliticaCaja(politica)
            lblEstado.ForeColor = Color.SeaGreen
            ' The server's message is shown when it sends one; otherwise a fixed text is used.
            lblEstado.Text = If(r?.Mensaje, "Politica guardada.")
            ' The log key is always "1" because there is only one policy.
            ClienteApi.RegistrarBitacora("GUARDAR", "nom_politica_caja", "1", "Politica de cajas")
        Catch ex As Exception
            lblEstado.ForeColor = Color.Firebrick
            lblEstado.Text = "No se pudo guardar: " & ex.Message
        End Try
    End Sub
End Class
