' A Windows Forms window edits a catalog of interview questions through ClienteApi. Cargar fetches
' the filtered list and binds it to the grid as anonymous rows. Selecting a row makes
' PintarSeleccion fetch that question again by Id and fill the editor. Guardar sends the editor as
' a RhPreguntaDTO carrying idSeleccionado, then reloads the list and clears the editor. The
' cargando flag is shared between Cargar and PintarSeleccion, so rebinding the grid does not
' overwrite the editor; the constructor calls CargarSkills before Limpiar so the competency combo
' already has its items when it is reset.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms

''' <summary>Banco de preguntas de entrevista en el puesto. Tabla fija: de aqui se eligen y
''' modifican las preguntas que se quieren para cada proceso, sin capturar a diario. Lleva tipo de
''' respuesta, competencia relacionada, cuando aplica para cualquier candidato y orden.</summary>
Public Class RhBancoPreguntasForm
    Inherits Form

    Private ReadOnly grid As New DataGridView()
    Private ReadOnly txtBuscar As New TextBox()
    Private ReadOnly chkVerInactivas As New CheckBox() With {.Text = "Ver tambien las inactivas"}
    Private ReadOnly lblConteo As New Label() With {.AutoSize = True}

    Private ReadOnly txtTexto As New TextBox() With {.Multiline = True, .Height = 56, .ScrollBars = ScrollBars.Vertical, .MaxLength = 500}
    Private ReadOnly cboTipo As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    ''' <summary>
    ''' This combo accepts typed text, so a category outside the five listed ones can be saved,
    ''' because Guardar sends cboCategoria.Text.
    ''' </summary>
    Private ReadOnly cboCategoria As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDown}
    Private ReadOnly cboSkill As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    ''' <summary>
    ''' The ranges 1–20 and 0–999 used by these two spinners are the same bounds PintarSeleccion
    ''' clamps to.
    ''' </summary>
    Private ReadOnly numRenglones As New NumericUpDown() With {.Minimum = 1, .Maximum = 20, .Value = 1}
    Private ReadOnly numOrden As New NumericUpDown() With {.Minimum = 0, .Maximum = 999, .Value = 0}
    Private ReadOnly chkGeneral As New CheckBox() With {.Text = "Para cualquier candidato"}
    Private ReadOnly chkActivo As New CheckBox() With {.Text = "Activa", .Checked = True}
    Private ReadOnly btnNuevo As New Button() With {.Text = "Nuevo", .Width = 110}
    Private ReadOnly btnGuardar As New Button() With {.Text = "Guardar", .Width = 110}

    ''' <summary>
    ''' A value of 0 means the editor holds a new question, and Guardar always sends this value as
    ''' the Id.
    ''' </summary>
    Private idSeleccionado As Integer = 0
    ''' <summary>
    ''' While this flag is True, PintarSeleccion ignores the SelectionChanged events raised as the
    ''' grid is rebound.
    ''' </summary>
    Private cargando As Boolean = False

    Public Sub New()
        Text = "Banco de preguntas de entrevista"
        Width = 1060
        Height = 640
        MinimumSize = New Size(960, 580)
        StartPosition = FormStartPosition.CenterScreen

        Dim gbBuscar As New GroupBox() With {.Text = "Buscar", .Left = 15, .Top = 10, .Width = 1010, .Height = 62, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(gbBuscar)
        AgregarCampo(gbBuscar, "Texto o categoria", 15, 26, txtBuscar, 320, 24, 125)
        Dim btnBuscar As New Button() With {.Text = "Buscar", .Left = 475, .Top = 24, .Width = 100}
        Dim btnTodas As New Button() With {.Text = "Ver todas", .Left = 585, .Top = 24, .Width = 100}
        gbBuscar.Controls.AddRange(New Control() {btnBuscar, btnTodas})
        AddHandler btnBuscar.Click, Sub(a, e) Cargar()
        ' The text filter is cleared but the inactive checkbox is kept, so "Ver todas" still shows
        ' only active questions unless that box is ticked.
        AddHandler btnTodas.Click, Sub(a, e)
                                       txtBuscar.Clear()
                                       Cargar()
                                   End Sub

        Dim gbPregunta As New GroupBox() With {.Text = "Pregunta", .Left = 15, .Top = 80, .Width = 1010, .Height = 190, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(gbPregunta)
        AgregarCampo(gbPregunta, "Pregunta", 15, 28, txtTexto, 600, 24, 80)
        AgregarCampo(gbPregunta, "Tipo", 15, 96, cboTipo, 180, 24, 80)
        AgregarCampo(gbPregunta, "Categoria", 320, 96, cboCategoria, 200, 24, 80)
        AgregarCampo(gbPregunta, "Competencia", 15, 128, cboSkill, 300, 24, 80)
        AgregarCampo(gbPregunta, "Renglones", 500, 128, numRenglones, 60, 24, 80)
        AgregarCampo(gbPregunta, "Orden", 670, 128, numOrden, 60, 24, 50)
        chkGeneral.SetBounds(710, 26, 170, 22)
        chkActivo.SetBounds(710, 52, 170, 22)
        gbPregunta.Controls.AddRange(New Control() {chkGeneral, chkActivo})
        btnNuevo.SetBounds(890, 96, 110, 28)
        btnGuardar.SetBounds(890, 130, 110, 28)
        gbPregunta.Controls.AddRange(New Control() {btnNuevo, btnGuardar})
        AddHandler btnNuevo.Click, Sub(a, e) Limpiar()
        AddHandler btnGuardar.Click, AddressOf Guardar

        cboTipo.Items.AddRange(New Object() {"ABIERTA", "SI_NO", "ESCALA", "NUMERO"})
        cboTipo.SelectedIndex = 0
        cboCategoria.Items.AddRange(New Object() {"GENERAL", "EXPERIENCIA", "TECNICA", "ACTITUD", "DISPONIBILIDAD"})

        chkVerInactivas.SetBounds(15, 278, 220, 22)
        Controls.Add(chkVerInactivas)
        AddHandler chkVerInactivas.CheckedChanged, Sub(a, e) Cargar()
        lblConteo.SetBounds(250, 280, 700, 20)
        Controls.Add(lblConteo)

        grid.SetBounds(15, 306, 1010, 282)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        modNominaUi.PrepararGrid(grid)
        Controls.Add(grid)
        AddHandler grid.SelectionChanged, AddressOf PintarSeleccion

        CargarSkills()
        Cargar()
        Limpiar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub CargarSkills()
        Try
            ' The placeholder with key 0 stands for no competency, and Guardar turns that 0 into
            ' Nothing.
            Dim opciones As New List(Of KeyValuePair(Of Integer, String)) From {
                New KeyValuePair(Of Integer, String)(0, "(ninguna)")}
            opciones.AddRange(ClienteApi.RhSkills("", True).Select(Function(s) New KeyValuePair(Of Integer, String)(s.Id, s.Nombre)))
            ' Display and value members are set before the DataSource, so the binding uses Value
            ' as the shown text and Key as SelectedValue from the start.
            cboSkill.DisplayMember = "Value"
            cboSkill.ValueMember = "Key"
            cboSkill.DataSource = opciones
        Catch ex As Exception
            ' If this load fails, the combo is left without items, and Limpiar's Items.Count check
            ' then skips resetting it.
            MessageBox.Show("No se pudieron cargar las competencias: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Cargar()
        Try
            cargando = True
            ' An unchecked "ver inactivas" box passes True, which matches the "(solo activas)"
            ' wording of the counter.
            Dim lista = ClienteApi.RhPreguntas(txtBuscar.Text, Not chkVerInactivas.Checked)
            ' The rows are projected into an anonymous type, so General becomes "Si" or blank and
            ' Activo becomes "Activa"/"Inactiva"; Id is kept so PintarSeleccion can read it.
            grid.DataSource = lista.Select(Function(p) New With {
                p.Id, p.Texto, p.Tipo, p.Categoria,
                .General = If(p.General, "Si", ""), p.Renglones, p.Orden,
                .Estado = If(p.Activo, "Activa", "Inactiva")}).ToList()
            OcultarColumnasGrid(grid, "Id")
            ' The Estado column is only useful when inactive questions are listed, so it is shown
            ' only then.
            If grid.Columns.Contains("Estado") Then grid.Columns("Estado").Visible = chkVerInactivas.Checked
            ' For example, 12 questions with 3 of them general and the box unchecked produce
            ' "Mostrando: 12  (solo activas)  ·  generales: 3".
            lblConteo.Text = String.Format("Mostrando: {0}  {1}  ·  generales: {2}",
                lista.Count, If(chkVerInactivas.Checked, "(activas e inactivas)", "(solo activas)"),
                lista.Where(Function(p) p.General).Count)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            ' The flag is reset in Finally, so a failed load does not leave selection handling
            ' switched off.
            cargando = False
        End Try
    End Sub

    Private Sub PintarSeleccion(sender As Object, e As EventArgs)
        If cargando OrElse grid.CurrentRow Is Nothing OrElse grid.CurrentRow.DataBoundItem Is Nothing Then Return
        Dim item = grid.CurrentRow.DataBoundItem
        ' The bound item is an anonymous type, so its Id can only be read through reflection.
        Dim id = CInt(item.GetType().GetProperty("Id").GetValue(item))
        ' The grid rows do not carry SkillId, so the full list is fetched again and matched by Id;
        ' if the question is not found, the editor is left unchanged.
        Dim p = ClienteApi.RhPreguntas("", False).FirstOrDefault(Function(x) x.Id = id)
        If p Is Nothing Then Return
        idSeleccionado = p.Id
        txtTexto.Text = p.Texto
        cboTipo.Text = p.Tipo
        cboCategoria.Text = p.Categoria
        chkGeneral.Checked = p.General
        ' Values are clamped because a NumericUpDown throws when Value falls outside
        ' Minimum–Maximum; for example, 0 renglones shows as 1 and 35 shows as 20.
        numRenglones.Value = New Decimal(Math.Max(1, Math.Min(20, p.Renglones)))
        numOrden.Value = New Decimal(Math.Max(0, Math.Min(999, p.Orden)))
        ' A question with no SkillId selects the "(ninguna)" entry with key 0.
        cboSkill.SelectedValue = If(p.SkillId, 0)
        chkActivo.Checked = p.Activo
    End Sub

    Private Sub Limpiar()
        idSeleccionado = 0
        txtTexto.Clear()
        ' These checks keep the reset from failing when a combo has no items, for example after
        ' CargarSkills failed.
        If cboTipo.Items.Count > 0 Then cboTipo.SelectedIndex = 0
        cboCategoria.Text = ""
        If cboSkill.Items.Count > 0 Then cboSkill.SelectedValue = 0
        numRenglones.Value = 1
        numOrden.Value = 0
        chkGeneral.Checked = False
        chkActivo.Checked = True
        txtTexto.Focus()
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        ' Text made only of spaces counts as empty, but the text that is stored is not trimmed.
        If txtTexto.Text.Trim() = "" Then
            MessageBox.Show("La pregunta no puede ir vacia.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtTexto.Focus()
            Return
        End If
        Try
            Dim skillId As Integer = 0
            ' If SelectedValue does not parse as an integer, skillId stays 0 and the question is
            ' saved without a competency.
            If cboSkill.SelectedValue IsNot Nothing Then Integer.TryParse(cboSkill.SelectedValue.ToString(), skillId)
            ClienteApi.RhGuardarPregunta(New RhPreguntaDTO With {
                .Id = idSeleccionado, .Texto = txtTexto.Text, .Tipo = cboTipo.Text,
                .Categoria = cboCategoria.Text, .General = chkGeneral.Checked,
                .Renglones = CInt(numRenglones.Value), .Orden = CInt(numOrden.Value),
                .SkillId = If(skillId > 0, CType(skillId, Integer?), Nothing),
                .Activo = chkActivo.Checked})
            ' Clearing after the reload sets idSeleccionado back to 0, so the next save creates a
            ' new question instead of overwriting the one just saved.
            Cargar()
            Limpiar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
