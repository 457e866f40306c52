''' <summary>
''' A Windows Forms screen for recording job-interview candidates, built entirely in code: it lists
''' interviews from ClienteApi in a grid, fills a detail panel from the selected row, saves the
''' panel back through the API, and uploads or opens one attached file per interview. The vacancy id
''' given to the constructor is passed to every RhEntrevistas call, and when positive it is also
''' stamped on saved records. idSeleccionado and entrevistaActual are the shared state: grid
''' selection sets them, Limpiar clears them, Guardar uses them to choose between update and create,
''' and the file buttons need a non-zero id. The cargando flag stops selection painting while Cargar
''' rebinds the grid.
''' </summary>
Public Class RhEntrevistaForm
    Inherits Form

    ''' <summary>
    ''' Zero means no vacancy context (a general listing); any positive value is sent with every
    ''' listing call and overrides the vacancy of saved records.
    ''' </summary>
    Private ReadOnly _vacanteId As Integer
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly txtBuscar As New TextBox()
    Private ReadOnly lblConteo As New Label() With {.AutoSize = True}
    Private ReadOnly txtCandidato As New TextBox() With {.MaxLength = 150}
    Private ReadOnly txtTelefono As New TextBox() With {.MaxLength = 20}
    Private ReadOnly txtResidencia As New TextBox() With {.MaxLength = 150}
    Private ReadOnly txtEscolaridad As New TextBox() With {.MaxLength = 60}
    Private ReadOnly txtExpectativa As New TextBox() With {.TextAlign = HorizontalAlignment.Right}
    Private ReadOnly dtpFecha As New DateTimePicker() With {.Format = DateTimePickerFormat.Custom, .CustomFormat = FormatoPos.FormatoFecha}
    Private ReadOnly cboEntrevistador As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboPuesto As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboEstado As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboRecomendacion As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtObservaciones As New TextBox() With {.Multiline = True, .Height = 56, .ScrollBars = ScrollBars.Vertical}
    Private ReadOnly lblArchivo As New Label() With {.AutoSize = True, .Text = "(sin archivo)"}
    Private ReadOnly btnNuevo As New Button() With {.Text = "Nuevo", .Width = 110}
    Private ReadOnly btnGuardar As New Button() With {.Text = "Guardar", .Width = 110}
    Private ReadOnly btnAdjuntar As New Button() With {.Text = "Adjuntar...", .Width = 110}
    Private ReadOnly btnDescargar As New Button() With {.Text = "Ver archivo", .Width = 110}

    ''' <summary>
    ''' Zero marks an unsaved, new interview; after Guardar it holds the id the API returned, so
    ''' later saves update that same record.
    ''' </summary>
    Private idSeleccionado As Integer = 0
    ''' <summary>
    ''' Record last painted from the grid; Guardar copies VacanteId, SucursalId and EmpleadoId from
    ''' it, because the form has no fields for them and an update would otherwise send them as
    ''' Nothing.
    ''' </summary>
    Private entrevistaActual As RhEntrevistaDTO = Nothing
    ''' <summary>
    ''' True only while Cargar runs, so SelectionChanged events raised by rebinding the grid do not
    ''' each trigger an API round trip in PintarSeleccion.
    ''' </summary>
    Private cargando As Boolean = False

    Public Sub New()
        Me.New(0)
    End Sub

    Public Sub New(vacanteId As Integer)
        _vacanteId = vacanteId
        Text = If(vacanteId > 0, "Entrevistas de la vacante", "Entrevistas de seleccion")
        Width = 1120 : Height = 700 : MinimumSize = New Size(1000, 640) : StartPosition = FormStartPosition.CenterScreen

        Dim gbBuscar As New GroupBox() With {.Text = "Buscar", .Left = 15, .Top = 10, .Width = 1070, .Height = 62, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(gbBuscar)
        UiHelpers.AgregarCampo(gbBuscar, "Candidato", 15, 26, txtBuscar, 300, 24, 80, Nothing)
        Dim btnBuscar As New Button() With {.Text = "Buscar", .Left = 410, .Top = 24, .Width = 100}
        Dim btnTodas As New Button() With {.Text = "Ver todas", .Left = 520, .Top = 24, .Width = 100}
        gbBuscar.Controls.AddRange(New Control() {btnBuscar, btnTodas})
        AddHandler btnBuscar.Click, Sub() Cargar()
        AddHandler btnTodas.Click, Sub()
                                       txtBuscar.Clear()
                                       Cargar()
                                   End Sub

        Dim gb As New GroupBox() With {.Text = "Entrevista", .Left = 15, .Top = 80, .Width = 1070, .Height = 265, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(gb)
        UiHelpers.AgregarCampo(gb, "Candidato", 15, 30, txtCandidato, 320, 24, 90, Nothing)
        UiHelpers.AgregarCampo(gb, "Telefono", 450, 30, txtTelefono, 150, 24, 80, Nothing)
        UiHelpers.AgregarCampo(gb, "Fecha", 700, 30, dtpFecha, 120, 24, 60, Nothing)
        UiHelpers.AgregarCampo(gb, "Residencia", 15, 62, txtResidencia, 320, 24, 90, Nothing)
        UiHelpers.AgregarCampo(gb, "Escolaridad", 450, 62, txtEscolaridad, 150, 24, 80, Nothing)
        UiHelpers.AgregarCampo(gb, "Expectativa $", 700, 62, txtExpectativa, 120, 24, 90, Nothing)
        UiHelpers.AgregarCampo(gb, "Puesto", 15, 94, cboPuesto, 320, 24, 90, Nothing)
        UiHelpers.AgregarCampo(gb, "Entrevistador", 450, 94, cboEntrevistador, 250, 24, 90, Nothing)
        UiHelpers.AgregarCampo(gb, "Estado", 15, 126, cboEstado, 180, 24, 90, Nothing)
        UiHelpers.AgregarCampo(gb, "Recomendacion", 320, 126, cboRecomendacion, 180, 24, 105, Nothing)
        UiHelpers.AgregarCampo(gb, "Observaciones", 15, 158, txtObservaciones, 700, 24, 90, Nothing)

        cboEstado.Items.AddRange(New Object() {"PROGRAMADA", "REALIZADA", "NO SE PRESENTO", "CANCELADA"})
        cboEstado.SelectedIndex = 0
        ' The empty first item lets "no recommendation" be stored and is the default that Limpiar
        ' restores.
        cboRecomendacion.Items.AddRange(New Object() {"", "CONTRATAR", "SEGUNDA", "RESERVA", "NO"})
        cboRecomendacion.SelectedIndex = 0

        lblArchivo.SetBounds(20, 226, 500, 20)
        gb.Controls.Add(lblArchivo)
        btnNuevo.SetBounds(945, 28, 110, 28) : btnGuardar.SetBounds(945, 62, 110, 28)
        btnAdjuntar.SetBounds(945, 120, 110, 28) : btnDescargar.SetBounds(945, 154, 110, 28)
        gb.Controls.AddRange(New Control() {btnNuevo, btnGuardar, btnAdjuntar, btnDescargar})
        AddHandler btnNuevo.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, AddressOf Guardar
        AddHandler btnAdjuntar.Click, AddressOf Adjuntar
        AddHandler btnDescargar.Click, AddressOf Descargar

        lblConteo.SetBounds(15, 353, 900, 20) : Controls.Add(lblConteo)
        grid.SetBounds(15, 377, 1070, 265) : grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        modNominaUi.PrepararGrid(grid) : Controls.Add(grid)
        AddHandler grid.SelectionChanged, AddressOf PintarSeleccion

        ' Catalogs load before any row can be painted, so cboPuesto already has data for
        ' SelectedValue; Limpiar runs last so the form opens in new-record state with
        ' idSeleccionado at 0.
        CargarCatalogos()
        Cargar()
        Limpiar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub CargarCatalogos()
        Try
            Dim puestos = ClienteApi.NominaPuestos(False)
            ' DisplayMember and ValueMember are set before DataSource so SelectedValue yields the
            ' puesto id rather than the whole item.
            cboPuesto.DisplayMember = "descripcion" : cboPuesto.ValueMember = "id"
            cboPuesto.DataSource = puestos
            ' The interviewer combo is bound to names only, so interviews store the interviewer's
            ' name text, not an id.
            cboEntrevistador.DataSource = ClienteApi.RhEntrevistadores(True).Select(Function(x) x.Nombre).ToList()
        Catch ex As Exception
            ' On failure the combos stay empty; cboPuesto.SelectedValue is then Nothing and
            ' Guardar refuses to save.
            MessageBox.Show("No se pudieron cargar los catalogos: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Cargar()
        Try
            cargando = True
            Dim lista = ClienteApi.RhEntrevistas(_vacanteId, txtBuscar.Text, True)
            ' Rows are projected to an anonymous type whose property names become the grid
            ' columns; Archivo shows "Si" when ArchivoBytes is above 0 and Contratado when
            ' EmpleadoId has a value.
            grid.DataSource = lista.Select(Function(e) New With {.Id = e.Id, .Fecha = e.Fecha.ToString(FormatoPos.FormatoFecha), .Candidato = e.Candidato, .Puesto = e.PuestoNombre, .Telefono = e.Telefono, .Entrevistador = e.Entrevistador, .Estado = e.Estado, .Recomendacion = e.Recomendacion, .Archivo = If(e.ArchivoBytes > 0, "Si", ""), .Contratado = If(e.EmpleadoId.HasValue, "Si", "")}).ToList()
            ' Id stays in the projection because PintarSeleccion reads it back, but it is hidden
            ' from view.
            modNominaUi.OcultarColumnasGrid(grid, "Id")
            Dim contratados = lista.Where(Function(e) e.EmpleadoId.HasValue).Count()
            ' For example 5 interviews, 2 with an EmpleadoId, inside a vacancy give "Mostrando: 5
            ' entrevista(s) de esta vacante  ·  contratados: 2".
            lblConteo.Text = $"Mostrando: {lista.Count} entrevista(s)" & If(_vacanteId > 0, " de esta vacante", "") & $"  ·  contratados: {contratados}"
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            ' Reset in Finally so a failed load does not leave selection painting permanently
            ' disabled.
            cargando = False
        End Try
    End Sub

    Private Sub PintarSeleccion(sender As Object, e As EventArgs)
        If cargando OrElse grid.CurrentRow Is Nothing OrElse grid.CurrentRow.DataBoundItem Is Nothing Then Return
        Dim item = grid.CurrentRow.DataBoundItem
        ' The row object is of the anonymous type built in Cargar, so Id can only be read through
        ' reflection.
        Dim id = CInt(item.GetType().GetProperty("Id").GetValue(item))
        ' Grid rows hold display columns only, so the full record is fetched again with an empty
        ' search and matched by id; if it is no longer returned, the fields keep their previous
        ' contents.
        Dim entrevista = ClienteApi.RhEntrevistas(_vacanteId, "", True).FirstOrDefault(Function(x) x.Id = id)
        If entrevista Is Nothing Then Return
        entrevistaActual = entrevista : idSeleccionado = entrevista.Id
        txtCandidato.Text = entrevista.Candidato : txtTelefono.Text = entrevista.Telefono
        txtResidencia.Text = entrevista.Residencia : txtEscolaridad.Text = entrevista.Escolaridad
        ' An empty expectation stays empty instead of showing 0; Guardar parses this N2 text back
        ' with Decimal.TryParse under the same current culture.
        txtExpectativa.Text = If(entrevista.ExpectativaSalarial.HasValue, entrevista.ExpectativaSalarial.Value.ToString("N2"), "")
        dtpFecha.Value = entrevista.Fecha : cboPuesto.SelectedValue = entrevista.PuestoId
        cboEntrevistador.Text = entrevista.Entrevistador : cboEstado.Text = entrevista.Estado
        cboRecomendacion.Text = entrevista.Recomendacion : txtObservaciones.Text = entrevista.Observaciones
        ' Size in KB rounded to one decimal, e.g. 3584 bytes gives 3584 / 1024 = 3.5, shown as
        ' "3.5 KB".
        lblArchivo.Text = If(entrevista.ArchivoBytes > 0, $"Archivo: {entrevista.ArchivoNombre} ({Math.Round(entrevista.ArchivoBytes / 1024, 1)} KB)", "(sin archivo)")
    End Sub

    Private Sub Limpiar()
        ' Returns to new-record state; cboPuesto and cboEntrevistador are not reset, so their last
        ' choice carries over to the next entry.
        idSeleccionado = 0 : entrevistaActual = Nothing
        txtCandidato.Clear() : txtTelefono.Clear() : txtResidencia.Clear() : txtEscolaridad.Clear() : txtExpectativa.Clear()
        dtpFecha.Value = Date.Today
        If cboEstado.Items.Count > 0 Then cboEstado.SelectedIndex = 0
        If cboRecomendacion.Items.Count > 0 Then cboRecomendacion.SelectedIndex = 0
        txtObservaciones.Clear() : lblArchivo.Text = "(sin archivo)" : txtCandidato.Focus()
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        If txtCandidato.Text.Trim() = "" Then
            MessageBox.Show("El nombre del candidato es obligatorio.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtCandidato.Focus() : Return
        End If
        If cboPuesto.SelectedValue Is Nothing Then
            MessageBox.Show("Elige el puesto al que aspira.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            ' SelectedValue is read through its string form; if parsing fails puestoId stays 0.
            Dim puestoId As Integer = 0 : Integer.TryParse(cboPuesto.SelectedValue.ToString(), puestoId)
            Dim exp As Decimal
            ' Blank or unparseable text sends Nothing as the salary expectation rather than 0.
            Dim hasExp = Decimal.TryParse(txtExpectativa.Text, exp)
            ' VacanteId uses the form's vacancy when positive, otherwise the edited record's own,
            ' otherwise Nothing; SucursalId and EmpleadoId come only from an existing record.
            ' Fecha drops the time part, and the returned id is kept so Adjuntar works right after
            ' the first save.
            idSeleccionado = ClienteApi.RhGuardarEntrevista(New RhEntrevistaDTO With {.Id = idSeleccionado, .VacanteId = If(_vacanteId > 0, CType(_vacanteId, Integer?), If(idSeleccionado > 0 AndAlso entrevistaActual IsNot Nothing, entrevistaActual.VacanteId, CType(Nothing, Integer?))), .SucursalId = If(idSeleccionado > 0 AndAlso entrevistaActual IsNot Nothing, entrevistaActual.SucursalId, CType(Nothing, Integer?)), .EmpleadoId = If(idSeleccionado > 0 AndAlso entrevistaActual IsNot Nothing, entrevistaActual.EmpleadoId, CType(Nothing, Integer?)), .PuestoId = puestoId, .Candidato = txtCandidato.Text, .Telefono = txtTelefono.Text, .Residencia = txtResidencia.Text, .Escolaridad = txtEscolaridad.Text, .ExpectativaSalarial = If(hasExp, CType(exp, Decimal?), Nothing), .Fecha = dtpFecha.Value.Date, .Entrevistador = cboEntrevistador.Text, .Estado = cboEstado.Text, .Recomendacion = cboRecomendacion.Text, .Observaciones = txtObservaciones.Text, .Activo = True})
            ' Only the grid is refreshed; the detail fields keep what the user typed.
            Cargar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Adjuntar(sender As Object, e As EventArgs)
        ' The upload is keyed by the interview id, so a record must be saved first.
        If idSeleccionado = 0 Then
            MessageBox.Show("Guarda primero la entrevista y despues adjunta el archivo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Using dialogo As New OpenFileDialog() With {.Filter = "Documentos|*.pdf;*.jpg;*.jpeg;*.png;*.docx|Todos|*.*"}
            If dialogo.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                ' The whole file is read into memory and only its bare name, without folders, is
                ' sent.
                ClienteApi.RhGuardarArchivoEntrevista(idSeleccionado, IO.Path.GetFileName(dialogo.FileName), IO.File.ReadAllBytes(dialogo.FileName))
                ' Reloading makes the Archivo column show "Si"; lblArchivo updates only when a row
                ' is painted again.
                Cargar()
                MessageBox.Show("Archivo adjuntado.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    Private Sub Descargar(sender As Object, e As EventArgs)
        ' With no saved interview selected the button silently does nothing.
        If idSeleccionado = 0 Then Return
        Try
            Dim datos = ClienteApi.RhArchivoEntrevista(idSeleccionado)
            If datos Is Nothing OrElse datos.Length = 0 Then
                MessageBox.Show("Esta entrevista no tiene archivo adjunto.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            ' The download returns only bytes, so the stored file name is looked up from a fresh
            ' listing.
            Dim actual = ClienteApi.RhEntrevistas(_vacanteId, "", True).FirstOrDefault(Function(x) x.Id = idSeleccionado)
            Dim nombre = If(actual IsNot Nothing AndAlso actual.ArchivoNombre <> "", IO.Path.GetFileName(actual.ArchivoNombre), "")
            ' GetFileName has already dropped any folders; blank names or names made only of dots,
            ' such as "..", fall back to "entrevista".
            If String.IsNullOrWhiteSpace(nombre) OrElse nombre.Trim("."c) = "" Then nombre = "entrevista"
            Dim carpeta = IO.Path.GetFullPath(IO.Path.GetTempPath())
            Dim ruta = IO.Path.GetFullPath(IO.Path.Combine(carpeta, nombre))
            ' The resolved path must sit directly in the temp folder (compared case-insensitively,
            ' after trimming the trailing separator that GetTempPath returns); otherwise the fixed
            ' name "entrevista" is used.
            If Not String.Equals(IO.Path.GetDirectoryName(ruta), carpeta.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar), StringComparison.OrdinalIgnoreCase) Then
                ruta = IO.Path.Combine(carpeta, "entrevista")
            End If
            ' Any earlier temp file of the same name is overwritten.
            IO.File.WriteAllBytes(ruta, datos)
            ' UseShellExecute hands the file to the program the operating system associates with
            ' its extension.
            Process.Start(New ProcessStartInfo(ruta) With {.UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
