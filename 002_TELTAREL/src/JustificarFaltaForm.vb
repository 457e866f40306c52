''' <summary>
''' Lets the user justify an employee's absences and late arrivals within a date range. The
''' constructor fetches the attendance report once and lists every late arrival, then every absence,
''' each group sorted by date and all checked. It also resizes or hides controls depending on
''' whether any absences exist. Guardar sends each checked entry: a late arrival becomes a
''' RETARDO_JUSTIFICADO permission covering that single day, and an absence is saved as a
''' justification with the chosen type text. Both kinds carry the trimmed observation, and the
''' dialog returns OK only after every call succeeds.
''' </summary>
Public Class JustificarFaltaForm
    Inherits Form

    ''' <summary>
    ''' These are kept for Guardar, which sends them with every record it saves.
    ''' </summary>
    Private ReadOnly empleadoId, sucursalId As Integer
    Private ReadOnly clbFechas As New CheckedListBox() With {.CheckOnClick = True}
    Private ReadOnly cboTipo As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtObservaciones As New TextBox() With {.Multiline = True, .MaxLength = 255}
    Private ReadOnly hayItems As Boolean

    Private Class IncidenciaItem
        Public Fecha As Date
        Public EsRetardo As Boolean
        Public Hora As String
        Public Overrides Function ToString() As String
            ' Formats the weekday name plus the application's date format, using the current
            ' culture.
            Dim diaHora = Fecha.ToString("dddd " & FormatoPos.FormatoFecha, System.Globalization.CultureInfo.CurrentCulture)
            If Not EsRetardo Then Return $"{diaHora}  -  FALTA"
            ' In VB, Nothing compares equal to "". A missing or empty entry time therefore adds no
            ' suffix.
            Return $"{diaHora}  -  RETARDO" & If(Hora <> "", $" (entrada {Hora})", "")
        End Function
    End Class

    Public Sub New(empleadoId As Integer, sucursalId As Integer, nombreEmpleado As String, inicio As Date, fin As Date)
        Me.empleadoId = empleadoId
        Me.sucursalId = sucursalId
        Dim items As New List(Of IncidenciaItem)
        Try
            ' If this call throws, a warning is shown and the form still opens with an empty list,
            ' and Guardar is disabled.
            Dim dias = ClienteApi.NominaReporteAsistencia(inicio, fin, empleadoId, 0, True)
            ' Late arrivals are added before absences, so the list is grouped by kind and not
            ' interleaved by date. Dates are truncated to midnight.
            For Each d In dias.Where(Function(x) x.Estado = "RETARDO").OrderBy(Function(x) x.Fecha)
                items.Add(New IncidenciaItem() With {.Fecha = d.Fecha.Date, .EsRetardo = True, .Hora = d.Entrada})
            Next
            For Each d In dias.Where(Function(x) x.Estado = "FALTA").OrderBy(Function(x) x.Fecha)
                items.Add(New IncidenciaItem() With {.Fecha = d.Fecha.Date, .EsRetardo = False})
            Next
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar las incidencias: " & ex.Message, "Prenomina", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        hayItems = items.Count > 0
        Dim hayFaltas = items.Any(Function(i) Not i.EsRetardo)
        Dim hayRetardos = items.Any(Function(i) i.EsRetardo)
        Text = "Justificar faltas y retardos"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ' Without absences the type row is hidden, and the observation and buttons move up 38 px
        ' (253→215, 320→282). The client height is then 327 instead of 365.
        Dim yTipo = 215, yObs = If(hayFaltas, 253, 215), yBtn = If(hayFaltas, 320, 282)
        ClientSize = New Size(465, yBtn + 45)
        Dim lblEmp As New Label() With {.Text = "Empleado", .Left = 18, .Top = 18, .AutoSize = True}
        Dim txtEmp As New TextBox() With {.Text = nombreEmpleado, .Left = 110, .Top = 15, .Width = 330, .ReadOnly = True}
        Dim partes As New List(Of String)
        ' For example, two late arrivals and one absence give "2 retardo(s) y 1 falta(s) en el
        ' periodo …".
        If hayRetardos Then partes.Add(CStr(items.Where(Function(i) i.EsRetardo).Count()) & " retardo(s)")
        If hayFaltas Then partes.Add(CStr(items.Where(Function(i) Not i.EsRetardo).Count()) & " falta(s)")
        Dim lblInfo As New Label() With {.Text = If(hayItems, String.Join(" y ", partes) & " en el periodo (desmarca lo que NO se deba justificar)", "No hay faltas ni retardos pendientes de justificar en este periodo."), .Left = 18, .Top = 52, .AutoSize = True}
        clbFechas.SetBounds(18, 72, 422, 130)
        For Each it In items
            ' Every entry starts checked, so the user only unchecks the entries to exclude.
            clbFechas.Items.Add(it, True)
        Next
        Dim lblTipo As New Label() With {.Text = "Tipo (faltas)", .Left = 18, .Top = yTipo + 4, .AutoSize = True, .Visible = hayFaltas}
        cboTipo.SetBounds(110, yTipo, 210, 24)
        cboTipo.Visible = hayFaltas
        cboTipo.Items.AddRange({"Trabajo sin checar", "Permiso autorizado", "Otro"})
        ' The first type is preselected. Its text is sent only for absences and is ignored for
        ' late arrivals.
        cboTipo.SelectedIndex = 0
        Dim lblObs As New Label() With {.Text = "Observacion", .Left = 18, .Top = yObs + 4, .AutoSize = True}
        txtObservaciones.SetBounds(110, yObs, 330, 60)
        Dim btnGuardar As New Button() With {.Text = "Guardar", .Left = 235, .Top = yBtn, .Width = 95, .Height = 30, .Enabled = hayItems}
        Dim btnCancelar As New Button() With {.Text = "Cancelar", .Left = 345, .Top = yBtn, .Width = 95, .Height = 30, .DialogResult = DialogResult.Cancel}
        Controls.AddRange({lblEmp, txtEmp, lblInfo, clbFechas, lblTipo, cboTipo, lblObs, txtObservaciones, btnGuardar, btnCancelar})
        AcceptButton = btnGuardar
        CancelButton = btnCancelar
        AddHandler btnGuardar.Click, AddressOf Guardar
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        ' The checked list only ever holds IncidenciaItem objects, so this cast holds.
        Dim marcadas = clbFechas.CheckedItems.Cast(Of IncidenciaItem)().ToList()
        If marcadas.Count = 0 Then
            MessageBox.Show("No seleccionaste ninguna fecha para justificar.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            Dim observaciones = txtObservaciones.Text.Trim()
            ' Calls run one at a time. If one fails, the loop stops and the message is shown.
            ' Entries already sent are not undone here, and the form stays open.
            For Each it In marcadas
                If it.EsRetardo Then
                    ClienteApi.NominaCrearPermiso(New PermisoEmpleadoDTO() With {.EmpleadoId = empleadoId, .SucursalId = sucursalId, .Tipo = "RETARDO_JUSTIFICADO", .FechaInicio = it.Fecha, .FechaFin = it.Fecha, .Observaciones = observaciones})
                Else
                    ClienteApi.NominaGuardarJustificacion(empleadoId, it.Fecha, cboTipo.Text, observaciones)
                End If
            Next
            ' This is reached only after every checked entry has been sent without an exception.
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
