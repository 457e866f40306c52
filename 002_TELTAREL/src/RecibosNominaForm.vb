''' <summary>
''' Recibos de nomina: las prenominas guardadas de la sucursal en el rango (/api/nomina/prenominas),
''' sus empleados con el estado de su timbre (/api/nomina/prenomina/{id}/empleados), el recibo del
''' elegido a la derecha y los recibos marcados (o todos) en un PDF
''' (/api/nomina/prenomina/{id}/recibos/pdf), que se guarda y se abre en el visor.
''' </summary>
Public Class RecibosNominaForm
    Inherits Form

    Private ReadOnly cboSucursal As New ComboBox With {.Name = "cboSucursal"}
    Private ReadOnly dtpDesde As New DateTimePicker With {.Name = "dtpDesde", .Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Name = "dtpHasta", .Format = DateTimePickerFormat.Short}
    Private ReadOnly gridPrenominas As New DataGridView With {.Name = "gridPrenominas"}
    Private ReadOnly gridEmpleados As New DataGridView With {.Name = "gridEmpleados"}
    Private ReadOnly txtRecibo As New TextBox With {.Name = "txtRecibo", .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical,
        .Font = New Font(FontFamily.GenericMonospace, 9)}
    Private ReadOnly chkChecadas As New CheckBox With {.Text = "Con checadas", .AutoSize = True}
    Private ReadOnly lblEstado As New Label With {.Name = "lblEstado"}
    ''' <summary>
    ''' The payroll whose employees are listed. A value of 0 means none has been chosen, which
    ''' MostrarRecibo and GenerarPdf check.
    ''' </summary>
    Private prenominaId As Integer

    ''' <summary>Ruta del ultimo PDF de recibos que se guardo.</summary>
    Public Property UltimoPdf As String = ""

    ''' <summary>
    ''' A positive prenominaId opens the form with that payroll's employees already loaded, after
    ''' the first search.
    ''' </summary>
    Public Sub New(prenominaId As Integer)
        Text = "Recibos de nomina"
        Width = 1250
        Height = 700
        StartPosition = FormStartPosition.CenterScreen

        UiHelpers.AgregarCampo(Me, "Sucursal", 12, 16, cboSucursal, 220)
        UiHelpers.AgregarCampo(Me, "Del", 345, 16, dtpDesde, 110, 24, 40)
        UiHelpers.AgregarCampo(Me, "al", 505, 16, dtpHasta, 110, 24, 30)
        ' These buttons are locals; only their Click handlers below refer to them.
        Dim btnBuscar As New Button With {.Text = "Buscar", .Name = "bBuscar", .Left = 660, .Top = 10, .Width = 100, .Height = 32}
        chkChecadas.Location = New Point(780, 16)
        Dim btnPdf As New Button With {.Text = "Recibos en PDF", .Name = "bPdf", .Left = 900, .Top = 10, .Width = 150, .Height = 32}
        lblEstado.SetBounds(12, 46, 1200, 24)
        modNominaUi.PrepararGrid(gridPrenominas)
        gridPrenominas.SetBounds(12, 74, 700, 220)
        gridPrenominas.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        gridEmpleados.SetBounds(12, 302, 700, 350)
        gridEmpleados.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
        gridEmpleados.AllowUserToAddRows = False
        gridEmpleados.RowHeadersVisible = False
        gridEmpleados.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridEmpleados.MultiSelect = False
        txtRecibo.SetBounds(725, 74, 495, 578)
        txtRecibo.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.AddRange({btnBuscar, chkChecadas, btnPdf, lblEstado, gridPrenominas, gridEmpleados, txtRecibo})
        ' The default range is the last 31 days through today.
        dtpDesde.Value = Date.Today.AddDays(-31)
        dtpHasta.Value = Date.Today

        AddHandler btnBuscar.Click, Sub() Buscar()
        AddHandler btnPdf.Click, Sub() GenerarPdf()
        AddHandler gridPrenominas.SelectionChanged, Sub() ElegirPrenomina()
        AddHandler gridEmpleados.SelectionChanged, Sub() MostrarRecibo()
        ' A failed branch load is reported in the status label instead of stopping the form, and
        ' the search below still runs.
        Try
            modNominaUi.PoblarComboSucursales(cboSucursal, True)
            modNominaUi.SeleccionarSucursalDeSesion(cboSucursal)
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
        ' The search runs before the requested payroll is loaded, so that payroll's employees are
        ' what end up on screen.
        Buscar()
        If prenominaId > 0 Then CargarEmpleados(prenominaId)
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Avisar(texto As String, esError As Boolean)
        ' One label carries both kinds of message: errors in red, confirmations in green.
        lblEstado.ForeColor = If(esError, Color.Firebrick, Color.SeaGreen)
        lblEstado.Text = texto
    End Sub

    Private Sub Buscar()
        ' Only the dates are compared, so the time of day held by the pickers does not matter.
        If dtpHasta.Value.Date < dtpDesde.Value.Date Then
            Avisar("La fecha final no puede ser anterior a la inicial.", True)
            Return
        End If
        Try
            gridPrenominas.DataSource = ClienteApi.NominaPrenominas(modNominaUi.IdSeleccionado(cboSucursal), dtpDesde.Value.Date, dtpHasta.Value.Date)
            SelectorColumnasGrid.NuncaOfrecer(gridPrenominas, {"periodo_id", "sucursal_id"})
            modNominaUi.FormatearColumnasMoneda(gridPrenominas, "total_neto", "neto", "pagado")
            ' Clears any earlier message after a successful search.
            lblEstado.Text = ""
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    Private Sub ElegirPrenomina()
        ' Ignores the change when there is no current row or nothing is selected, such as during a
        ' rebind.
        If gridPrenominas.CurrentRow Is Nothing OrElse gridPrenominas.SelectedRows.Count = 0 Then Return
        CargarEmpleados(Convert.ToInt32(gridPrenominas.CurrentRow.Cells("id").Value))
    End Sub

    Private Sub CargarEmpleados(id As Integer)
        ' Set first, so any MostrarRecibo call raised while the employee grid is rebound reads the
        ' new payroll.
        prenominaId = id
        Try
            Dim dt = ClienteApi.NominaEmpleadosDePrenomina(id)
            ' Adds a Boolean imprimir column at position 0 so it shows first. DefaultValue covers
            ' only new rows, so the loop marks each existing row and every receipt starts
            ' selected.
            Dim marca As New DataColumn("imprimir", GetType(Boolean)) With {.DefaultValue = True}
            dt.Columns.Add(marca)
            marca.SetOrdinal(0)
            For Each r As DataRow In dt.Rows
                r("imprimir") = True
            Next
            gridEmpleados.DataSource = dt
            ' Only the checkbox column is editable.
            For Each c As DataGridViewColumn In gridEmpleados.Columns
                c.ReadOnly = c.Name <> "imprimir"
            Next
            SelectorColumnasGrid.NuncaOfrecer(gridEmpleados, {"empleado_id"})
            modNominaUi.FormatearColumnasMoneda(gridEmpleados, "neto")
            Avisar($"Prenomina #{id}: {dt.Rows.Count} recibo(s).", False)
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    Private Sub MostrarRecibo()
        ' Nothing is shown without a payroll or a current employee. A null receipt from the server
        ' leaves the previous text in place.
        If prenominaId = 0 OrElse gridEmpleados.CurrentRow Is Nothing Then Return
        Try
            Dim r = ClienteApi.NominaRecibo(prenominaId, Convert.ToInt32(gridEmpleados.CurrentRow.Cells("empleado_id").Value), chkChecadas.Checked)
            If r Is Nothing Then Return
            ' Builds a fixed-width text receipt for the monospace box. Labels are left-aligned in
            ' 30 characters and amounts right-aligned in 14, so an amount's last digit always
            ' falls at column 46 after the two-space indent.
            Dim sb As New StringBuilder
            sb.AppendLine($"{r.Numero}  {r.Empleado}").AppendLine($"{r.Puesto}  {r.Sucursal}")
            sb.AppendLine($"RFC {r.Rfc}  CURP {r.Curp}  NSS {r.Nss}")
            sb.AppendLine($"Periodo {r.FechaInicio:dd/MM/yyyy} al {r.FechaFin:dd/MM/yyyy} ({r.TipoPago})")
            sb.AppendLine($"Dias {r.DiasTrabajados}  Faltas {r.Faltas}  Retardos {r.Retardos}").AppendLine()
            sb.AppendLine("PERCEPCIONES")
            sb.AppendLine($"  {"Sueldo",-30}{FormatoPos.Moneda(r.SueldoBase),14}")
            For Each p In r.Percepciones
                sb.AppendLine($"  {p.Concepto,-30}{FormatoPos.Moneda(p.Importe),14}")
            Next
            sb.AppendLine("DEDUCCIONES")
            For Each d In r.Deducciones
                sb.AppendLine($"  {d.Concepto,-30}{FormatoPos.Moneda(d.Importe),14}")
            Next
            sb.AppendLine().AppendLine($"  {"Percepciones",-30}{FormatoPos.Moneda(r.TotalPercepciones),14}")
            sb.AppendLine($"  {"Deducciones",-30}{FormatoPos.Moneda(r.TotalDeducciones),14}")
            sb.AppendLine($"  {"NETO",-30}{FormatoPos.Moneda(r.Neto),14}")
            ' The stamping line appears only when Uuid is not empty.
            If r.Uuid <> "" Then sb.AppendLine().AppendLine("Timbrado: " & r.Uuid)
            For Each c In r.Checadas
                ' Each check-in prints the date, then entry and exit padded to 6 characters, then
                ' status and remark.
                sb.AppendLine($"  {c.Fecha:dd/MM}  {c.Entrada,-6} {c.Salida,-6} {c.Estado} {c.Observacion}")
            Next
            txtRecibo.Text = sb.ToString()
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    Private Sub GenerarPdf()
        If prenominaId = 0 Then
            Avisar("Elige la prenomina.", True)
            Return
        End If
        ' Commits a checkbox click still in edit, so its last state counts.
        gridEmpleados.EndEdit()
        ' Collects the employee ids of the marked rows in grid order; unmarked rows are skipped.
        Dim ids = CType(gridEmpleados.DataSource, DataTable).AsEnumerable().
            Where(Function(r) r.Field(Of Boolean)("imprimir")).Select(Function(r) Convert.ToInt32(r("empleado_id"))).ToList()
        If ids.Count = 0 Then
            Avisar("Marca al menos un recibo.", True)
            Return
        End If
        Try
            Cursor = Cursors.WaitCursor
            Dim pdf = ClienteApi.NominaRecibosPdf(prenominaId, ids, chkChecadas.Checked, False)
            ' A null or zero-length response is reported and no file is written.
            If pdf Is Nothing OrElse pdf.Length = 0 Then
                Avisar("El servidor no devolvio los recibos.", True)
                Return
            End If
            ' The file name depends only on the payroll id, so exporting the same payroll again
            ' overwrites the earlier file in the temp folder.
            UltimoPdf = IO.Path.Combine(IO.Path.GetTempPath(), $"TELTAREL-recibos-{prenominaId}.pdf")
            IO.File.WriteAllBytes(UltimoPdf, pdf)
            Avisar($"{ids.Count} recibo(s) en {UltimoPdf}", False)
            Try
                ' UseShellExecute opens the file with whatever application the system associates
                ' with it.
                Process.Start(New ProcessStartInfo(UltimoPdf) With {.UseShellExecute = True})
            Catch
                ' Sin visor de PDF en el equipo: el archivo queda donde dice el aviso.
            End Try
        Catch ex As Exception
            Avisar(ex.Message, True)
        Finally
            ' Restores the cursor on every way out, including the early return for an empty
            ' response.
            Cursor = Cursors.Default
        End Try
    End Sub
End Class
