''' <summary>
''' Maintains work centers in one form, with editing fields above a read-only grid. The hidden txtId
''' holds the id of the record being edited, and a blank id means a new record. Selecting a grid row
''' copies its values into the fields, and Nuevo clears them back to defaults. Guardar sends the
''' fields to ClienteApi.GuardarCentroTrabajo, keeps the returned id for IFormAltaRapida.IdGuardado,
''' logs the action and reloads the grid. Eliminar lets ClienteApi.EliminarOBaja either delete or
''' deactivate the record, then logs the result and resets the form.
''' </summary>
Public Class CentrosTrabajoForm
    Inherits Form
    Implements IFormAltaRapida

    Public ReadOnly Property IdGuardado As Integer Implements IFormAltaRapida.IdGuardado
        Get
            Return campoIdGuardado
        End Get
    End Property

    ''' <summary>
    ''' Stays 0 until a save; it then holds the id returned by the last Guardar, whether the record
    ''' was new or existing.
    ''' </summary>
    Private campoIdGuardado As Integer = 0
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly txtId As New TextBox()
    Private ReadOnly txtCodigo As New TextBox()
    Private ReadOnly txtNombre As New TextBox()
    Private ReadOnly cboTipo As New ComboBox()
    Private ReadOnly txtCostoHora As New TextBox()
    Private ReadOnly txtDescripcion As New TextBox()
    Private ReadOnly chkActivo As New CheckBox() With {.Text = "Activo"}

    Public Sub New()
        Text = "Centros de trabajo (procesos)"
        Width = 820
        Height = 560
        Construir()
        Limpiar()
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        ' Holds form state only and is never shown. A blank value makes Guardar create a record
        ' and makes Eliminar do nothing.
        txtId.Visible = False
        Controls.Add(txtId)
        UiHelpers.AgregarCampo(Me, "Codigo", 25, 25, txtCodigo, 150, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        UiHelpers.AgregarCampo(Me, "Nombre", 300, 25, txtNombre, 300, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        UiHelpers.AgregarCampo(Me, "Tipo", 25, 62, cboTipo, 150, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        cboTipo.DropDownStyle = ComboBoxStyle.DropDownList
        ' DropDownList restricts the choice to these two values. Guardar still falls back to
        ' "MAQUINA" when the text is blank.
        cboTipo.Items.AddRange(New Object() {"MAQUINA", "MANO_OBRA"})
        UiHelpers.AgregarCampo(Me, "Costo x hora", 300, 62, txtCostoHora, 150, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        txtCostoHora.TextAlign = HorizontalAlignment.Right
        UiHelpers.AgregarCampo(Me, "Descripcion", 25, 99, txtDescripcion, 575, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        chkActivo.SetBounds(25, 136, 120, 24)
        Controls.Add(chkActivo)

        Dim btnNuevo As New Button() With {.Text = "Nuevo", .Left = 25, .Top = 175, .Width = 110}
        Dim btnGuardar As New Button() With {.Text = "Guardar", .Left = 145, .Top = 175, .Width = 110}
        Dim btnEliminar As New Button() With {.Text = "Eliminar", .Left = 265, .Top = 175, .Width = 110}
        Controls.AddRange(New Control() {btnNuevo, btnGuardar, btnEliminar})
        AddHandler btnNuevo.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, AddressOf Guardar
        AddHandler btnEliminar.Click, AddressOf Eliminar

        grid.SetBounds(25, 220, 760, 280)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)
        AddHandler grid.SelectionChanged, AddressOf GridSeleccion
    End Sub

    ''' <summary>
    ''' Rebinds the grid to a fresh query. Headers and widths are applied only to columns the result
    ''' actually contains.
    ''' </summary>
    Private Sub Cargar()
        Dim datos = ClienteApi.ObtenerCentrosTrabajo()
        grid.DataSource = datos
        ConfigurarColumna("id", "ID", 45)
        ConfigurarColumna("codigo", "Codigo", 90)
        ConfigurarColumna("nombre", "Nombre", 200)
        ConfigurarColumna("tipo", "Tipo", 100)
        ConfigurarColumna("costo_hora", "Costo/hora", 90)
        ConfigurarColumna("descripcion", "Descripcion", 200)
        ConfigurarColumna("activo", "Activo", 55)
    End Sub

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    ''' <summary>
    ''' Reads cells by column name, so each of these columns must exist in the bound data.
    ''' Descripcion goes through ValorTexto to also cover Nothing. The checkbox is checked only when
    ''' activo reads exactly "Si".
    ''' </summary>
    Private Sub GridSeleccion(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        txtId.Text = grid.CurrentRow.Cells("id").Value.ToString()
        txtCodigo.Text = grid.CurrentRow.Cells("codigo").Value.ToString()
        txtNombre.Text = grid.CurrentRow.Cells("nombre").Value.ToString()
        cboTipo.Text = grid.CurrentRow.Cells("tipo").Value.ToString()
        txtCostoHora.Text = grid.CurrentRow.Cells("costo_hora").Value.ToString()
        txtDescripcion.Text = ValorTexto(grid.CurrentRow.Cells("descripcion").Value)
        chkActivo.Checked = grid.CurrentRow.Cells("activo").Value.ToString() = "Si"
    End Sub

    ''' <summary>
    ''' Resets to a new-record state: blank id, type MAQUINA, cost 0 and active.
    ''' </summary>
    Private Sub Limpiar()
        txtId.Clear()
        txtCodigo.Clear()
        txtNombre.Clear()
        cboTipo.Text = "MAQUINA"
        txtCostoHora.Text = "0"
        txtDescripcion.Clear()
        chkActivo.Checked = True
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(txtCodigo.Text) OrElse String.IsNullOrWhiteSpace(txtNombre.Text) Then
            MessageBox.Show("Captura codigo y nombre.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim esNuevo = String.IsNullOrWhiteSpace(txtId.Text)
        ' Id 0 tells GuardarCentroTrabajo to insert. Otherwise, the id of the selected record is
        ' updated.
        Dim id = If(esNuevo, 0, CInt(txtId.Text))
        ' A blank cost is saved as 0. Decimal.TryParse uses the current culture, so "12.50" or
        ' "12,50" parses only in a matching culture; otherwise the save stops with a warning.
        Dim costoHora As Decimal
        If Not Decimal.TryParse(If(String.IsNullOrWhiteSpace(txtCostoHora.Text), "0", txtCostoHora.Text), costoHora) Then
            MessageBox.Show("Captura un costo por hora valido.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        campoIdGuardado = ClienteApi.GuardarCentroTrabajo(id, txtCodigo.Text.Trim(), txtNombre.Text.Trim(), _
                                                          If(String.IsNullOrWhiteSpace(cboTipo.Text), "MAQUINA", cboTipo.Text), _
                                                          costoHora, txtDescripcion.Text.Trim(), chkActivo.Checked)
        ' For a new record, storing the returned id (say 17) makes the log entry use 17. The next
        ' Guardar then updates that record instead of inserting a second one.
        If esNuevo Then txtId.Text = campoIdGuardado.ToString()
        ClienteApi.RegistrarBitacora(If(esNuevo, "CREAR", "ACTUALIZAR"), "centros_trabajo", txtId.Text, _
                                     txtCodigo.Text & " - " & txtNombre.Text)
        Cargar()
    End Sub

    ''' <summary>
    ''' Does nothing when no record is loaded. EliminarOBaja returns True when the row was deleted
    ''' and False when it was deactivated instead. The log action and the information message follow
    ''' that result.
    ''' </summary>
    Private Sub Eliminar(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(txtId.Text) Then Return
        If MessageBox.Show("¿Eliminar el centro de trabajo seleccionado?", Text, _
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Dim eliminadoFisico = ClienteApi.EliminarOBaja("pro_centros_trabajo", CInt(txtId.Text), "")
        ClienteApi.RegistrarBitacora(If(eliminadoFisico, "ELIMINAR", "DESACTIVAR"), "centros_trabajo", txtId.Text, _
                                     txtCodigo.Text & " - " & txtNombre.Text)
        If Not eliminadoFisico Then
            MessageBox.Show("El centro de trabajo tiene datos relacionados, se desactivo en vez de eliminarse.", _
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        Limpiar()
        Cargar()
    End Sub

    ''' <summary>
    ''' Turns Nothing and DBNull into "" so grid values can be copied into text boxes without
    ''' special cases.
    ''' </summary>
    Private Shared Function ValorTexto(valor As Object) As String
        If valor Is Nothing OrElse IsDBNull(valor) Then Return ""
        Return valor.ToString()
    End Function

End Class
