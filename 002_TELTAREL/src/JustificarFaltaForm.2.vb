''' <summary>
''' Modal para justificar los faltantes y retardos de la semana de un
''' empleado. Muestra en una lista tickeada todos los dias con
''' incidencia (falta o retardo) del periodo; el gerente desmarca lo que
''' NO se deba justificar y elige el tipo, solo aplica para faltas
''' (los retardos se justifican con estatus RETARDO_JUSTIFICADO).
''' </summary>
Public Class JustificarFaltaForm
    Inherits Form

    ''' <summary>
    ''' Both ids are sent with every save in Guardar, and sucursalId goes only into the retardo
    ''' permits.
    ''' </summary>
    Private ReadOnly empleadoId As Integer
    Private ReadOnly sucursalId As Integer

    Private ReadOnly clbFechas As New CheckedListBox With {.CheckOnClick = True}
    Private ReadOnly cboTipo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtObservaciones As New TextBox With {.Multiline = True, .MaxLength = 255}
    ''' <summary>
    ''' False when the period has no incidences or loading failed, which disables Guardar and
    ''' changes the summary text.
    ''' </summary>
    Private ReadOnly hayItems As Boolean

    ''' <summary>Un dia con incidencia = falta o retardo en el periodo.</summary>
    Private Class IncidenciaItem
        ''' <summary>
        ''' Stored without time so that each permit or justification covers exactly that day.
        ''' </summary>
        Public Fecha As Date
        Public EsRetardo As Boolean
        ''' <summary>
        ''' Taken from the attendance entry, and an empty value drops the "(entrada ...)" part of
        ''' the display text.
        ''' </summary>
        Public Hora As String

        Public Overrides Function ToString() As String
            ' Prefixes the weekday name to the date in FormatoPos.FormatoFecha, using the current
            ' culture.
            Dim txt As String = Fecha.ToString("dddd " & FormatoPos.FormatoFecha, Globalization.CultureInfo.CurrentCulture)
            If Not EsRetardo Then Return $"{txt}  -  FALTA"
            Return $"{txt}  -  RETARDO" & If(Hora <> "", $" (entrada {Hora})", "")
        End Function
    End Class

    Public Sub New(empleadoId As Integer, sucursalId As Integer, nombreEmpleado As String, inicio As Date, fin As Date)
        Me.empleadoId = empleadoId
        Me.sucursalId = sucursalId

        Dim incidencias As New List(Of IncidenciaItem)
        Try
            Dim asist = ClienteApi.NominaReporteAsistencia(inicio, fin, empleadoId, 0, True)
            ' The list shows all retardos by date first, then all faltas by date, so it is not one
            ' chronological sequence.
            For Each a In asist.Where(Function(x) x.Estado = "RETARDO").OrderBy(Function(x) x.Fecha)
                incidencias.Add(New IncidenciaItem With {.Fecha = a.Fecha.Date, .EsRetardo = True, .Hora = a.Entrada})
            Next
            For Each a In asist.Where(Function(x) x.Estado = "FALTA").OrderBy(Function(x) x.Fecha)
                incidencias.Add(New IncidenciaItem With {.Fecha = a.Fecha.Date, .EsRetardo = False})
            Next
        Catch ex As Exception
            ' On failure the dialog still opens with an empty list and Guardar disabled.
            MessageBox.Show("No se pudieron cargar las incidencias: " & ex.Message, "Prenomina",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        hayItems = incidencias.Count > 0

        Dim hayFaltas As Boolean = incidencias.Any(Function(i) Not i.EsRetardo)
        Dim hayRetardos As Boolean = incidencias.Any(Function(i) i.EsRetardo)

        Text = "Justificar faltas y retardos"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent

        ' Posiciones en Y; si no hay faltas el Tipo se oculta y lo demas sube.
        Dim tipoTop As Integer = 215
        ' With no faltas the hidden tipo row's slot (215) is reused, so observations and buttons
        ' move up 38 pixels, and the client height is 365 with faltas or 327 without.
        Dim obsTop As Integer = If(hayFaltas, 253, 215)
        Dim btnTop As Integer = If(hayFaltas, 320, 282)

        ClientSize = New Size(465, btnTop + 45)

        Dim lblEmpl As New Label With {.Text = "Empleado", .Left = 18, .Top = 18, .AutoSize = True}
        Dim txtEmpl As New TextBox With {.Text = nombreEmpleado, .Left = 110, .Top = 15, .Width = 330,
                                          .ReadOnly = True}
        ' Resumen de cuantos dias hay de cada tipo.
        Dim partes As New List(Of String)
        If hayRetardos Then
            ' E.g. 2 retardos and 1 falta produce "2 retardo(s) y 1 falta(s) en el periodo ...".
            partes.Add(incidencias.Where(Function(i) i.EsRetardo).Count() & " retardo(s)")
        End If
        If hayFaltas Then
            partes.Add(incidencias.Where(Function(i) Not i.EsRetardo).Count() & " falta(s)")
        End If
        Dim lblRango As New Label With {
            .Text = If(hayItems,
                       String.Join(" y ", partes) & " en el periodo (desmarca lo que NO se deba justificar)", "No hay faltas ni retardos pendientes de justificar en este periodo."),
            .Left = 18, .Top = 52, .AutoSize = True}

        ' --- Lista tickeada de dias con incidencia ---
        clbFechas.SetBounds(18, 72, 422, 130)


        For Each it In incidencias
            ' Every day starts checked, so the manager only unchecks what should not be justified.
            clbFechas.Items.Add(it, True) ' ya ticadas
        Next


        ' --- Tipo (solo aplica a las faltas) ---
        Dim lblTipo As New Label With {.Text = "Tipo (faltas)", .Left = 18, .Top = tipoTop + 4, .AutoSize = True,
                                        .Visible = hayFaltas}
        cboTipo.SetBounds(110, tipoTop, 210, 24)
        cboTipo.Items.AddRange({"Trabajo sin checar", "Permiso autorizado", "Otro"})
        ' Preselecting the first type means cboTipo.Text is never empty when faltas are saved.
        cboTipo.SelectedIndex = 0
        cboTipo.Visible = hayFaltas

        ' --- Observacion ---
        Dim lblObs As New Label With {.Text = "Observacion", .Left = 18, .Top = obsTop + 4, .AutoSize = True}
        txtObservaciones.SetBounds(110, obsTop, 330, 60)

        Dim btnGuardar As New Button With {.Text = "Guardar", .Left = 235, .Top = btnTop, .Width = 95, .Height = 30,
                                            .Enabled = hayItems}
        Dim btnCancelar As New Button With {.Text = "Cancelar", .Left = 345, .Top = btnTop, .Width = 95, .Height = 30,
                                             .DialogResult = DialogResult.Cancel}

        Controls.AddRange(New Control() {lblEmpl, txtEmpl, lblRango, clbFechas, lblTipo, cboTipo, lblObs, txtObservaciones,
                                          btnGuardar, btnCancelar})
        ' Enter triggers Guardar, which does nothing while the button is disabled.
        AcceptButton = btnGuardar
        CancelButton = btnCancelar

        ' Guardar sets DialogResult itself only after success, so an error leaves the form open.
        AddHandler btnGuardar.Click, AddressOf Guardar

        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>Crea un permiso RETARDO_JUSTIFICADO por cada retardo tickeado; las faltas tickeadas se guardan como justificacion.</summary>
    Private Sub Guardar(sender As Object, e As EventArgs)
        ' The cast holds because only IncidenciaItem objects are added to the list.
        Dim marcadas = clbFechas.CheckedItems.Cast(Of IncidenciaItem)().ToList()
        If marcadas.Count = 0 Then
            MessageBox.Show("No seleccionaste ninguna fecha para justificar.", Me.Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Try
            Dim obs = txtObservaciones.Text.Trim()
            ' Items are sent one at a time, so if a call throws, the ones already sent stay saved
            ' and the loop stops.
            For Each it In marcadas
                If it.EsRetardo Then
                    ' Each retardo becomes a one-day RETARDO_JUSTIFICADO permit with the same
                    ' start and end date.
                    ClienteApi.NominaCrearPermiso(New PermisoEmpleadoDTO With {
                        .EmpleadoId = Me.empleadoId, .SucursalId = Me.sucursalId,
                        .Tipo = "RETARDO_JUSTIFICADO", .FechaInicio = it.Fecha,
                        .FechaFin = it.Fecha, .Observaciones = obs})
                Else
                    ' Each falta is saved with the chosen type text and the shared observation.
                    ClienteApi.NominaGuardarJustificacion(Me.empleadoId, it.Fecha, cboTipo.Text, obs)
                End If
            Next
            ' Reached only when every call has succeeded, which is how the caller learns the save
            ' completed.
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class
