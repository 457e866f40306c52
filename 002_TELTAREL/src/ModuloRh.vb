''' <summary>
''' Pantallas de RH del escritorio. Catalogos (tipos de documento) y reportes
''' (incumplimiento). Todo se lee y escribe por la API.
''' </summary>

#Region "Reporte de incumplimiento"
''' <summary>
''' Form listing employee documents that are expired, about to expire or never delivered. The
''' branch, the day count and the missing-documents checkbox feed one API call in Cargar. Cargar
''' then binds the rows, hides and renames columns, colors each row by its situation and tallies the
''' counts into the label.
''' </summary>
Public Class RhDocumentosPorVencerForm
    Inherits Form

    Private ReadOnly cboSucursal As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly nudDias As New NumericUpDown() With {.Minimum = 1, .Maximum = 365, .Value = 30}
    Private ReadOnly chkFaltantes As New CheckBox() With {.Text = "Incluir los que nunca se entregaron", .Checked = True}
    Private ReadOnly btnActualizar As New Button() With {.Text = "Actualizar", .Width = 120}
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly lblConteo As New Label() With {.AutoSize = False, .Width = 1000, .Font = New Font("Segoe UI Semibold", 10, FontStyle.Bold)}
    ''' <summary>
    ''' Bold copy of the grid font used for alert rows. Pintar builds it on first use and rebuilds
    ''' it, disposing the old one, whenever the grid font's name or size no longer matches.
    ''' </summary>
    Private fuenteAlerta As Font

    Public Sub New()
        Me.Text = "Documentos vencidos, por vencer y faltantes"
        Me.Width = 1500
        Me.Height = 880
        Me.MinimumSize = New Size(1150, 640)
        Me.StartPosition = FormStartPosition.CenterScreen

        Dim filtros As New GroupBox() With {.Text = "Filtros", .Left = 15, .Top = 12, .Width = 1450, .Height = 80, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Me.Controls.Add(filtros)
        UiHelpers.AgregarCampo(filtros, "Sucursal", 15, 32, cboSucursal, 260, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(filtros, "Vencen dentro de", 380, 32, nudDias, 70, 24, 130, Nothing)
        Dim lblDias As New Label() With {.Text = "dias", .AutoSize = True, .Left = 590, .Top = 35}
        filtros.Controls.Add(lblDias)
        chkFaltantes.SetBounds(650, 33, 280, 22)
        filtros.Controls.Add(chkFaltantes)
        btnActualizar.SetBounds(960, 29, 120, 30)
        filtros.Controls.Add(btnActualizar)
        ' A change of branch or of the checkbox reloads at once. The day count has no handler of
        ' its own, so a new value only takes effect on the next reload.
        AddHandler btnActualizar.Click, Sub(a, b) Cargar()
        AddHandler cboSucursal.SelectedIndexChanged, Sub(a, b) Cargar()
        AddHandler chkFaltantes.CheckedChanged, Sub(a, b) Cargar()

        Dim panel As New GroupBox() With {.Text = "Pendientes", .Left = 15, .Top = 100, .Width = 1450, .Height = 712, .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Me.Controls.Add(panel)
        lblConteo.SetBounds(16, 24, 1000, 22)
        panel.Controls.Add(lblConteo)
        grid.SetBounds(16, 52, 1418, 644)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.MultiSelect = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        panel.Controls.Add(grid)

        ' Binding the branch list selects its first row, "Todas", and the resulting
        ' SelectedIndexChanged runs the first Cargar. If loading the branches fails, the combo
        ' stays empty and Cargar exits at its guard.
        CargarSucursales()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub CargarSucursales()
        Try
            Dim tabla = ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True)
            ' Adds a synthetic first row with id 0 so the combo can offer "Todas". When it is
            ' chosen, that 0 is what Cargar sends as the branch id.
            Dim todas = tabla.NewRow()
            todas("id") = 0
            todas("nombre") = "Todas"
            tabla.Rows.InsertAt(todas, 0)
            cboSucursal.DisplayMember = "nombre"
            cboSucursal.ValueMember = "id"
            cboSucursal.DataSource = tabla
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar las sucursales: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Cargar()
        ' Guards against selection events that fire before the combo has a bound value, or when
        ' the branch list never loaded.
        If cboSucursal.SelectedValue Is Nothing Then Exit Sub
        Try
            ' The NumericUpDown holds a Decimal limited to 1–365, so the conversion to Int32
            ' cannot overflow.
            Dim tabla = ClienteApi.RhDocumentosPorVencer(CType(cboSucursal.SelectedValue, Integer), Convert.ToInt32(nudDias.Value), chkFaltantes.Checked)
            grid.DataSource = tabla
            ' Must run after the DataSource is assigned, because the grid's columns are generated
            ' from the table at that moment.
            AjustarColumnas()
            Pintar()
            ' Only the exact strings "FALTA" and "VENCIDO" are counted, and everything else falls
            ' into "por vencer" by subtraction. For example, 10 rows with 3 FALTA and 2 VENCIDO
            ' give 10 − 3 − 2 = 5 por vencer.
            Dim faltan As Integer = 0
            Dim vencidos As Integer = 0
            For Each r As DataRow In tabla.Rows
                Select Case Convert.ToString(r("situacion"))
                    Case "FALTA" : faltan += 1
                    Case "VENCIDO" : vencidos += 1
                End Select
            Next
            lblConteo.Text = "Mostrando: " & tabla.Rows.Count & "  |  nunca entregados " & faltan & "  |  vencidos " & vencidos & "  |  por vencer " & (tabla.Rows.Count - faltan - vencidos)
            ' The color is set from the row count before the text is replaced. An empty result
            ' therefore shows the "nothing pending" message in green, and any rows show the tally
            ' in red.
            lblConteo.ForeColor = If(tabla.Rows.Count = 0, Color.ForestGreen, Color.Firebrick)
            If tabla.Rows.Count = 0 Then lblConteo.Text = "Nada pendiente con estos filtros."
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Shows only the columns named in the dictionary, with friendly headers, and hides any other
    ''' column the API returns. A new column from the server stays invisible until it is added here.
    ''' </summary>
    Private Sub AjustarColumnas()
        Dim nombres As New Dictionary(Of String, String) From {
            {"numero_empleado", "No."}, {"empleado", "Empleado"}, {"sucursal", "Sucursal"},
            {"documento", "Documento"}, {"situacion", "Situacion"}, {"vencimiento", "Vence"}, {"dias", "Dias"}
        }
        For Each col As DataGridViewColumn In grid.Columns
            If nombres.ContainsKey(col.Name) Then
                col.HeaderText = nombres(col.Name)
            Else
                col.Visible = False
            End If
        Next
    End Sub

    Private Sub Pintar()
        ' Rebuilding only on a mismatch avoids creating a new Font on every reload while still
        ' following a font change, for example one made by the theme applied after the
        ' constructor.
        If fuenteAlerta Is Nothing OrElse fuenteAlerta.Size <> grid.Font.Size OrElse fuenteAlerta.Name <> grid.Font.Name Then
            If fuenteAlerta IsNot Nothing Then fuenteAlerta.Dispose()
            fuenteAlerta = New Font(grid.Font, FontStyle.Bold)
        End If
        For Each fila As DataGridViewRow In grid.Rows
            ' A null cell becomes an empty string, and Convert.ToString turns DBNull into an empty
            ' string too. Such rows therefore fall into the orange "por vencer" branch.
            Dim situacion As String = Convert.ToString(If(fila.Cells("situacion").Value, ""))
            If situacion = "FALTA" OrElse situacion = "VENCIDO" Then
                fila.DefaultCellStyle.ForeColor = Color.Firebrick
                fila.DefaultCellStyle.Font = fuenteAlerta
            Else
                ' Only the color is set here; no font is assigned for these rows.
                fila.DefaultCellStyle.ForeColor = Color.DarkOrange
            End If
        Next
    End Sub
End Class
#End Region

#Region "Catalogo de tipos de documento"
''' <summary>
''' Catalog editor for document types. Selecting a grid row copies its values into the detail fields
''' and records its id in idSeleccionado. Guardar and CambiarActivo send that id to the API and then
''' reload, which puts the form back in new-type mode.
''' </summary>
Public Class RhDocumentoTiposForm
    Inherits Form

    Private ReadOnly grid As New DataGridView()
    Private ReadOnly txtClave As New TextBox() With {.CharacterCasing = CharacterCasing.Upper, .MaxLength = 30}
    Private ReadOnly txtNombre As New TextBox() With {.MaxLength = 120}
    Private ReadOnly chkObligatorio As New CheckBox() With {.Text = "Obligatorio para todos los puestos"}
    Private ReadOnly chkVence As New CheckBox() With {.Text = "Vence"}
    Private ReadOnly nudDias As New NumericUpDown() With {.Minimum = 1, .Maximum = 365, .Value = 30}
    Private ReadOnly chkActivo As New CheckBox() With {.Text = "Activo", .Checked = True}
    Private ReadOnly chkVerInactivos As New CheckBox() With {.Text = "Ver tambien los inactivos"}
    Private ReadOnly btnNuevo As New Button() With {.Text = "Nuevo", .Width = 110}
    Private ReadOnly btnGuardar As New Button() With {.Text = "Guardar", .Width = 110}
    Private ReadOnly btnActivar As New Button() With {.Text = "Activar", .Width = 110}
    Private ReadOnly btnDesactivar As New Button() With {.Text = "Desactivar", .Width = 110}
    Private ReadOnly lblConteo As New Label() With {.AutoSize = False, .Width = 420, .Font = New Font("Segoe UI Semibold", 9, FontStyle.Bold)}

    ''' <summary>
    ''' Zero means no existing type is loaded. Guardar sends it as the Id as it stands, while
    ''' CambiarActivo refuses to act until a row is picked.
    ''' </summary>
    Private idSeleccionado As Integer = 0

    Public Sub New()
        Me.Text = "Tipos de documento del expediente"
        Me.Width = 1500
        Me.Height = 880
        Me.MinimumSize = New Size(1100, 660)
        Me.StartPosition = FormStartPosition.CenterScreen

        Dim detalle As New GroupBox() With {.Text = "Tipo de documento", .Left = 15, .Top = 12, .Width = 1450, .Height = 150, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Me.Controls.Add(detalle)
        UiHelpers.AgregarCampo(detalle, "Clave", 15, 32, txtClave, 160, 24, 60, Nothing)
        UiHelpers.AgregarCampo(detalle, "Nombre", 260, 32, txtNombre, 360, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        chkObligatorio.SetBounds(20, 70, 280, 22)
        chkVence.SetBounds(320, 70, 90, 22)
        ' Keeps the alert-days field usable only for types that expire. This also fires when
        ' FilaSeleccionada or Limpiar set the checkbox in code.
        AddHandler chkVence.CheckedChanged, Sub(a, b) nudDias.Enabled = chkVence.Checked
        detalle.Controls.AddRange(New Control() {chkObligatorio, chkVence})
        UiHelpers.AgregarCampo(detalle, "Avisar con", 420, 68, nudDias, 70, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        Dim lblDias As New Label() With {.Text = "dias de anticipacion", .AutoSize = True, .Left = 580, .Top = 71}
        detalle.Controls.Add(lblDias)
        ' Starts disabled because chkVence starts unchecked, and the CheckedChanged handler does
        ' not run until the box actually changes.
        nudDias.Enabled = False
        chkActivo.SetBounds(20, 102, 120, 22)
        detalle.Controls.Add(chkActivo)

        btnNuevo.SetBounds(1150, 30, 110, 28)
        btnGuardar.SetBounds(1270, 30, 110, 28)
        btnActivar.SetBounds(1150, 66, 110, 28)
        btnDesactivar.SetBounds(1270, 66, 110, 28)
        ' Anchoring to the top-right keeps the four buttons against the right edge of the detail
        ' box as the form is resized.
        For Each boton In {btnNuevo, btnGuardar, btnActivar, btnDesactivar}
            boton.Anchor = AnchorStyles.Top Or AnchorStyles.Right
            detalle.Controls.Add(boton)
        Next
        AddHandler btnNuevo.Click, Sub(a, b) Limpiar()
        AddHandler btnGuardar.Click, AddressOf Guardar
        AddHandler btnActivar.Click, Sub(a, b) CambiarActivo(True)
        AddHandler btnDesactivar.Click, Sub(a, b) CambiarActivo(False)

        Dim catalogo As New GroupBox() With {.Text = "Catalogo", .Left = 15, .Top = 172, .Width = 1450, .Height = 640, .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Me.Controls.Add(catalogo)
        chkVerInactivos.SetBounds(16, 24, 220, 22)
        AddHandler chkVerInactivos.CheckedChanged, Sub(a, b) Cargar()
        catalogo.Controls.Add(chkVerInactivos)
        lblConteo.SetBounds(260, 26, 420, 20)
        catalogo.Controls.Add(lblConteo)
        grid.SetBounds(16, 54, 1418, 566)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.MultiSelect = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        ' Every selection change reloads the detail fields from the current row, which is how a
        ' row becomes the edit target.
        AddHandler grid.SelectionChanged, AddressOf FilaSeleccionada
        catalogo.Controls.Add(grid)

        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Cargar()
        Try
            ' The checkbox is negated, so the flag sent is True when inactive types are hidden.
            Dim tabla = ClienteApi.RhDocumentoTipos(Not chkVerInactivos.Checked)
            grid.DataSource = tabla
            AjustarColumnas()
            ' grid.Rows.Count matches the bound row count because AllowUserToAddRows is off, so no
            ' placeholder row is added.
            lblConteo.Text = "Mostrando: " & grid.Rows.Count & If(chkVerInactivos.Checked, " (activos e inactivos)", " activos")
            ' Binding selects the first row and fills the fields through FilaSeleccionada. Limpiar
            ' then clears the selection and resets them, so every load, including after a save,
            ' leaves the form in new-type mode.
            Limpiar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub AjustarColumnas()
        Dim nombres As New Dictionary(Of String, String) From {
            {"clave", "Clave"}, {"nombre", "Documento"}, {"obligatorio_texto", "Obligatorio"},
            {"vence_texto", "Vence"}, {"dias_alerta", "Avisa (dias)"}, {"puestos", "Puestos que lo piden"},
            {"entregados", "Entregados"}, {"activo", "Activo"}
        }
        For Each col As DataGridViewColumn In grid.Columns
            If nombres.ContainsKey(col.Name) Then
                col.HeaderText = nombres(col.Name)
            Else
                col.Visible = False
            End If
        Next
    End Sub

    Private Sub FilaSeleccionada(remitente As Object, e As EventArgs)
        ' Skips events with no current bound row, such as those raised while the grid is empty.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.DataBoundItem Is Nothing Then Exit Sub
        Dim fila As DataRowView = CType(grid.CurrentRow.DataBoundItem, DataRowView)
        idSeleccionado = Convert.ToInt32(fila("id"))
        txtClave.Text = Convert.ToString(fila("clave"))
        txtNombre.Text = Convert.ToString(fila("nombre"))
        chkObligatorio.Checked = Convert.ToBoolean(fila("obligatorio"))
        chkVence.Checked = Convert.ToBoolean(fila("vence"))
        ' Assigning a value outside the control's 1–365 range raises an exception, which nothing
        ' in this handler catches.
        nudDias.Value = Convert.ToInt32(fila("dias_alerta"))
        chkActivo.Checked = Convert.ToBoolean(fila("activo"))
    End Sub

    ''' <summary>
    ''' Puts the form in new-type mode: no selection, id 0 and default values.
    ''' </summary>
    Private Sub Limpiar()
        ' Clearing the selection first matters, because the SelectionChanged it raises can refill
        ' the fields from the current row. The resets that follow then overwrite whatever that
        ' handler wrote.
        grid.ClearSelection()
        idSeleccionado = 0
        txtClave.Clear()
        txtNombre.Clear()
        chkObligatorio.Checked = False
        chkVence.Checked = False
        ' Same default as the constructor. With chkVence unchecked on the line above, the field is
        ' also disabled again.
        nudDias.Value = 30
        chkActivo.Checked = True
        txtClave.Focus()
    End Sub

    ''' <summary>
    ''' Builds the DTO from the trimmed fields and the current id, then reloads the catalog so
    ''' totals such as the delivered counts refresh. If the API call throws, the fields keep their
    ''' values so the user can correct and retry.
    ''' </summary>
    Private Sub Guardar(remitente As Object, e As EventArgs)
        Try
            ClienteApi.RhGuardarDocumentoTipo(New RhDocumentoTipoDTO() With {
                .Id = idSeleccionado,
                .Clave = txtClave.Text.Trim(),
                .Nombre = txtNombre.Text.Trim(),
                .Obligatorio = chkObligatorio.Checked,
                .Vence = chkVence.Checked,
                .DiasAlerta = Convert.ToInt32(nudDias.Value),
                .Activo = chkActivo.Checked
            })
            Cargar()
            MessageBox.Show("Guardado.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles the active flag of the loaded type through the API. The reload that follows clears
    ''' the selection, so each further toggle needs the row picked again.
    ''' </summary>
    Private Sub CambiarActivo(activo As Boolean)
        If idSeleccionado = 0 Then
            MessageBox.Show("Elige un tipo de documento de la lista.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        Try
            ClienteApi.RhCambiarActivoDocumentoTipo(idSeleccionado, activo)
            Cargar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
#End Region
