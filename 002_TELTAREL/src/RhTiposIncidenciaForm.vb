''' <summary>
''' Maintains the catalogue of incidence types: a searchable grid, an edit panel with key, name,
''' linked payroll concept and eight flags, and buttons to activate or deactivate. Cargar fetches
''' DTOs through ClienteApi and binds a reduced projection. Selecting a row makes PintarSeleccion
''' fetch the list again and fill the panel from the full DTO with that Id. idSeleccionado ties the
''' panel to a record: 0 means a new type, so Guardar sends Id 0 and CambiarActivo does nothing.
''' After each save or status change, the grid is reloaded with the current search text and the
''' panel is cleared.
''' </summary>
Public Class RhTiposIncidenciaForm

    Private idSeleccionado As Integer = 0
    ''' <summary>
    ''' Set while Cargar rebinds the grid, so the SelectionChanged events raised by binding do not
    ''' trigger a server fetch in PintarSeleccion.
    ''' </summary>
    Private cargando As Boolean = False

    Public Sub New()
        Text = "Tipos de incidencia"
        Width = 1060
        Height = 620
        MinimumSize = New Size(960, 560)
        StartPosition = FormStartPosition.CenterScreen

        ' --- Barra de busqueda ---
        Dim gbBuscar As New GroupBox() With {
            .Text = "Buscar",
            .Left = 15,
            .Top = 10,
            .Width = 1010,
            .Height = 62,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        Controls.Add(gbBuscar)
        UiHelpers.AgregarCampo(gbBuscar, "Clave o nombre", 15, 26, txtBuscar, 300, 24, 110, Nothing)
        Dim btnBuscar As New Button() With {.Text = "Buscar", .Left = 440, .Top = 24, .Width = 100}
        Dim btnTodos As New Button() With {.Text = "Ver todos", .Left = 550, .Top = 24, .Width = 100}
        gbBuscar.Controls.AddRange(New Control() {btnBuscar, btnTodos})
        AddHandler btnBuscar.Click, Sub(s, ev) Cargar(txtBuscar.Text)
        ' Clearing the box matters because later reloads after Guardar or CambiarActivo reuse
        ' txtBuscar.Text, so they also show every type.
        AddHandler btnTodos.Click, Sub(s, ev)
                                       txtBuscar.Clear()
                                       Cargar("")
                                   End Sub

        ' --- Formulario ---
        Dim gbForm As New GroupBox() With {
            .Text = "Tipo de incidencia",
            .Left = 15,
            .Top = 80,
            .Width = 1010,
            .Height = 200,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        Controls.Add(gbForm)
        UiHelpers.AgregarCampo(gbForm, "Clave", 15, 30, txtClave, 140, 24, 60, Nothing)
        UiHelpers.AgregarCampo(gbForm, "Nombre", 240, 30, txtNombre, 280, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(gbForm, "Concepto de nomina", 15, 62, cboConcepto, 505, 24, 140, Nothing)

        chkAfectaAsistencia.SetBounds(20, 100, 230, 22)
        chkConGoce.SetBounds(20, 126, 230, 22)
        chkCuentaDia.SetBounds(20, 152, 230, 22)
        chkDescuentaSeptimo.SetBounds(270, 100, 230, 22)
        chkRequiereAut.SetBounds(270, 126, 230, 22)
        chkRequiereDoc.SetBounds(270, 152, 230, 22)
        chkAfectaImss.SetBounds(520, 100, 240, 22)
        chkActivo.SetBounds(520, 126, 240, 22)
        gbForm.Controls.AddRange(New Control() {chkAfectaAsistencia, chkConGoce, chkCuentaDia, chkDescuentaSeptimo,
                                                chkRequiereAut, chkRequiereDoc, chkAfectaImss, chkActivo})

        btnNuevo.SetBounds(790, 30, 110, 28)
        btnGuardar.SetBounds(790, 64, 110, 28)
        btnActivar.SetBounds(790, 120, 110, 28)
        btnDesactivar.SetBounds(790, 154, 110, 28)
        gbForm.Controls.AddRange(New Control() {btnNuevo, btnGuardar, btnActivar, btnDesactivar})
        AddHandler btnNuevo.Click, Sub(s, ev) Limpiar()
        AddHandler btnGuardar.Click, AddressOf Guardar
        AddHandler btnActivar.Click, Sub(s, ev) CambiarActivo(True)
        AddHandler btnDesactivar.Click, Sub(s, ev) CambiarActivo(False)

        ' --- Grilla ---
        grid.SetBounds(15, 290, 1010, 280)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        modNominaUi.PrepararGrid(grid)
        Controls.Add(grid)
        AddHandler grid.SelectionChanged, AddressOf PintarSeleccion

        ' Concepts must load before Limpiar, which only selects value 0 when the combo has items.
        ' Limpiar runs last so the panel starts blank whatever row the binding selected.
        CargarConceptos()
        Cargar()
        Limpiar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub CargarConceptos()
        Try
            Dim conceptos As DataTable = ClienteApi.NominaConceptos(False)
            ' Prepends a "(ninguno)" row with id 0 so a type can have no concept; Guardar turns 0
            ' into Nothing. If the table lacks "id" or "nombre", the Catch shows the error and the
            ' combo stays empty.
            Dim fila As DataRow = conceptos.NewRow()
            fila("id") = 0
            fila("nombre") = "(ninguno)"
            conceptos.Rows.InsertAt(fila, 0)
            cboConcepto.DisplayMember = "nombre"
            cboConcepto.ValueMember = "id"
            cboConcepto.DataSource = conceptos
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar los conceptos de nomina: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Cargar(Optional filtro As String = "")
        Try
            cargando = True
            Dim lista As List(Of RhIncidenciaTipoDTO) = ClienteApi.RhIncidenciaTipos(filtro, False)
            ' Anonymous projection showing booleans as "Si"/"No". Id is kept but hidden so
            ' PintarSeleccion can find the full record.
            grid.DataSource = lista.Select(Function(t) New With {
                .Id = t.Id,
                .Clave = t.Clave,
                .Nombre = t.Nombre,
                .Goce = If(t.ConGoceSueldo, "Si", "No"),
                .Activo = If(t.Activo, "Si", "No")
            }).ToList()
            modNominaUi.OcultarColumnasGrid(grid, "Id")
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            cargando = False
        End Try
    End Sub

    Private Sub PintarSeleccion(sender As Object, e As EventArgs)
        If cargando OrElse grid.CurrentRow Is Nothing OrElse grid.CurrentRow.DataBoundItem Is Nothing Then Return
        ' The bound items are of an anonymous type, so Id is read through reflection.
        Dim id As Integer = CInt(grid.CurrentRow.DataBoundItem.GetType().GetProperty("Id").GetValue(grid.CurrentRow.DataBoundItem))
        Dim item As RhIncidenciaTipoDTO = Nothing
        Try
            ' Fetches the unfiltered list and looks the type up by Id, because the grid projection
            ' lacks most of the flags. If no match is found (Nothing), the method returns and the
            ' panel keeps its previous contents.
            item = ClienteApi.RhIncidenciaTipos("", False).FirstOrDefault(Function(t) t.Id = id)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        If item Is Nothing Then Return
        idSeleccionado = item.Id
        txtClave.Text = item.Clave
        txtNombre.Text = item.Nombre
        chkAfectaAsistencia.Checked = item.AfectaAsistencia
        chkConGoce.Checked = item.ConGoceSueldo
        chkCuentaDia.Checked = item.CuentaComoDiaLaborado
        chkDescuentaSeptimo.Checked = item.DescuentaSeptimoDia
        chkRequiereAut.Checked = item.RequiereAutorizacion
        chkRequiereDoc.Checked = item.RequiereDocumento
        chkAfectaImss.Checked = item.AfectaImss
        chkActivo.Checked = item.Activo
        ' A null ConceptoId maps to 0, which selects the "(ninguno)" row.
        cboConcepto.SelectedValue = If(item.ConceptoId, 0)
        ' Only the opposite of the current status can be applied.
        btnActivar.Enabled = Not item.Activo
        btnDesactivar.Enabled = item.Activo
    End Sub

    Private Sub Limpiar()
        idSeleccionado = 0
        txtClave.Clear()
        txtNombre.Clear()
        ' Guards against an empty combo when the concept load has failed.
        If cboConcepto.Items.Count > 0 Then cboConcepto.SelectedValue = 0
        ' Defaults for a new type are: affects attendance, requires authorization and active;
        ' every other flag is off.
        chkAfectaAsistencia.Checked = True
        chkConGoce.Checked = False
        chkCuentaDia.Checked = False
        chkDescuentaSeptimo.Checked = False
        chkRequiereAut.Checked = True
        chkRequiereDoc.Checked = False
        chkAfectaImss.Checked = False
        chkActivo.Checked = True
        ' With no record selected (idSeleccionado is 0) neither status action applies, and
        ' CambiarActivo would return anyway.
        btnActivar.Enabled = False
        btnDesactivar.Enabled = False
        txtClave.Focus()
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        Try
            Dim conceptoId As Integer = 0
            If cboConcepto.SelectedValue IsNot Nothing Then
                ' A value that does not parse leaves conceptoId at 0, which is treated as no
                ' concept.
                Integer.TryParse(cboConcepto.SelectedValue.ToString(), conceptoId)
            End If
            Dim tipo As New RhIncidenciaTipoDTO() With {
                .Id = idSeleccionado,
                .Clave = txtClave.Text,
                .Nombre = txtNombre.Text,
                .AfectaAsistencia = chkAfectaAsistencia.Checked,
                .ConGoceSueldo = chkConGoce.Checked,
                .CuentaComoDiaLaborado = chkCuentaDia.Checked,
                .DescuentaSeptimoDia = chkDescuentaSeptimo.Checked,
                .RequiereAutorizacion = chkRequiereAut.Checked,
                .RequiereDocumento = chkRequiereDoc.Checked,
                .AfectaImss = chkAfectaImss.Checked
            }
            ' Zero or negative means no concept. "(ninguno)" (id 0) gives Nothing, while a concept
            ' with id 7 gives 7.
            tipo.ConceptoId = If(conceptoId <= 0, CType(Nothing, Integer?), conceptoId)
            tipo.Activo = chkActivo.Checked
            ' If the save throws, Cargar and Limpiar are skipped, so the user's input stays in the
            ' panel for correction.
            ClienteApi.RhGuardarIncidenciaTipo(tipo)
            Cargar(txtBuscar.Text)
            Limpiar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub CambiarActivo(activo As Boolean)
        ' Nothing is selected, so there is no record to change.
        If idSeleccionado = 0 Then Return
        Try
            ClienteApi.RhCambiarActivoIncidenciaTipo(idSeleccionado, activo)
            ' Reloads with the current search text so the grid's Activo column reflects the
            ' server.
            Cargar(txtBuscar.Text)
            Limpiar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class
