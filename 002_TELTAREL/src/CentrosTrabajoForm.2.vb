''' <summary>
''' Maintains the list of work centres through a form with edit fields above a read-only grid that
''' is filled from ClienteApi. Selecting a grid row copies its values into the fields, including the
''' hidden txtId. When txtId is empty the next save creates a record, and when it holds an id the
''' save updates that record. Guardar and Eliminar call ClienteApi, record the action with
''' RegistrarBitacora, then reload the grid through Cargar. The id returned by the last save is
''' exposed through IdGuardado for callers that use the form as an IFormAltaRapida.
''' </summary>
Public Class CentrosTrabajoForm
    Inherits Form
    Implements IFormAltaRapida

    ''' <summary>
    ''' Stays 0 until a save runs, then holds the id returned by the last GuardarCentroTrabajo call,
    ''' for both new and updated records.
    ''' </summary>
    Private campoIdGuardado As Integer = 0

    Public ReadOnly Property IdGuardado As Integer Implements IFormAltaRapida.IdGuardado
        Get
            Return campoIdGuardado
        End Get
    End Property

    Private ReadOnly grid As New DataGridView()
    ''' <summary>
    ''' With "As New" on several names, VB creates a separate TextBox for each variable.
    ''' </summary>
    Private ReadOnly txtId, txtCodigo, txtNombre As New TextBox()
    Private ReadOnly cboTipo As New ComboBox()
    Private ReadOnly txtCostoHora, txtDescripcion As New TextBox()
    Private ReadOnly chkActivo As New CheckBox() With {.Text = "Activo"}

    Public Sub New()
        Text = "Centros de trabajo (procesos)"
        Width = 820 : Height = 560
        ' Construir must run first so that the fields and the grid exist before Limpiar sets
        ' defaults and Cargar binds data.
        Construir()
        Limpiar()
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        ' The hidden txtId holds the selected row's id, and whether it is empty decides between
        ' create and update in Guardar and whether Eliminar does anything.
        txtId.Visible = False : Controls.Add(txtId)
        UiHelpers.AgregarCampo(Me, "Codigo", 25, 25, txtCodigo, 150, 24, 95, Nothing)
        UiHelpers.AgregarCampo(Me, "Nombre", 300, 25, txtNombre, 300, 24, 95, Nothing)
        UiHelpers.AgregarCampo(Me, "Tipo", 25, 62, cboTipo, 150, 24, 95, Nothing)
        cboTipo.DropDownStyle = ComboBoxStyle.DropDownList
        ' DropDownList limits the user to these two values, while Limpiar and GridSeleccion set
        ' Text from code.
        cboTipo.Items.AddRange({"MAQUINA", "MANO_OBRA"})
        UiHelpers.AgregarCampo(Me, "Costo x hora", 300, 62, txtCostoHora, 150, 24, 95, Nothing)
        txtCostoHora.TextAlign = HorizontalAlignment.Right
        UiHelpers.AgregarCampo(Me, "Descripcion", 25, 99, txtDescripcion, 575, 24, 95, Nothing)

        chkActivo.SetBounds(25, 136, 120, 24)
        Controls.Add(chkActivo)

        Dim bNuevo As New Button() With {.Text = "Nuevo", .Left = 25, .Top = 175, .Width = 110}
        Dim bGuardar As New Button() With {.Text = "Guardar", .Left = 145, .Top = 175, .Width = 110}
        Dim bEliminar As New Button() With {.Text = "Eliminar", .Left = 265, .Top = 175, .Width = 110}
        Controls.AddRange({bNuevo, bGuardar, bEliminar})
        AddHandler bNuevo.Click, Sub() Limpiar()
        AddHandler bGuardar.Click, AddressOf Guardar
        AddHandler bEliminar.Click, AddressOf Eliminar

        grid.SetBounds(25, 220, 760, 280)
        grid.ReadOnly = True : grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False : grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)
        AddHandler grid.SelectionChanged, AddressOf GridSeleccion
    End Sub

    ''' <summary>
    ''' Each call binds a new DataTable, so the columns are regenerated and must be renamed and
    ''' resized every time.
    ''' </summary>
    Private Sub Cargar()
        Dim dt As DataTable = ClienteApi.ObtenerCentrosTrabajo()
        grid.DataSource = dt
        ConfigurarColumna("id", "ID", 45)
        ConfigurarColumna("codigo", "Codigo", 90)
        ConfigurarColumna("nombre", "Nombre", 200)
        ConfigurarColumna("tipo", "Tipo", 100)
        ConfigurarColumna("costo_hora", "Costo/hora", 90)
        ConfigurarColumna("descripcion", "Descripcion", 200)
        ConfigurarColumna("activo", "Activo", 55)
    End Sub

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        ' Columns missing from the API result are skipped instead of throwing.
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub GridSeleccion(sender As Object, e As EventArgs)
        ' Does nothing while the grid has no current row, for example when the table is empty.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        txtId.Text = grid.CurrentRow.Cells("id").Value.ToString()
        txtCodigo.Text = grid.CurrentRow.Cells("codigo").Value.ToString()
        txtNombre.Text = grid.CurrentRow.Cells("nombre").Value.ToString()
        cboTipo.Text = grid.CurrentRow.Cells("tipo").Value.ToString()
        txtCostoHora.Text = grid.CurrentRow.Cells("costo_hora").Value.ToString()
        ' Only descripcion goes through ValorTexto, so a DBNull value there becomes an empty
        ' string.
        txtDescripcion.Text = ValorTexto(grid.CurrentRow.Cells("descripcion").Value)
        ' The activo column is text, and the box is checked only for exactly "Si".
        chkActivo.Checked = (grid.CurrentRow.Cells("activo").Value.ToString() = "Si")
    End Sub

    Private Sub Limpiar()
        txtId.Clear() : txtCodigo.Clear() : txtNombre.Clear()
        cboTipo.Text = "MAQUINA" : txtCostoHora.Text = "0" : txtDescripcion.Clear()
        chkActivo.Checked = True
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(txtCodigo.Text) OrElse String.IsNullOrWhiteSpace(txtNombre.Text) Then
            MessageBox.Show("Captura codigo y nombre.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' After selecting row 7, txtId is "7", so id 7 is updated. After Nuevo, txtId is empty, so
        ' 0 is sent and the returned id is written back into txtId, which makes a second click
        ' update the record instead of creating a duplicate.
        Dim nuevo As Boolean = String.IsNullOrWhiteSpace(txtId.Text)
        Dim id As Integer = If(nuevo, 0, CInt(txtId.Text))
        Dim costo As Decimal
        ' A blank cost counts as 0, while any other text that fails to parse stops the save.
        If Not Decimal.TryParse(If(String.IsNullOrWhiteSpace(txtCostoHora.Text), "0", txtCostoHora.Text), costo) Then
            MessageBox.Show("Captura un costo por hora valido.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Codigo, nombre and descripcion are trimmed before sending, and an empty tipo falls back
        ' to MAQUINA.
        campoIdGuardado = ClienteApi.GuardarCentroTrabajo(id, txtCodigo.Text.Trim(), txtNombre.Text.Trim(), If(String.IsNullOrWhiteSpace(cboTipo.Text), "MAQUINA", cboTipo.Text), costo, txtDescripcion.Text.Trim(), chkActivo.Checked)
        If nuevo Then txtId.Text = campoIdGuardado.ToString()
        ' For a new record, txtId already holds the returned id at this point, so the log entry
        ' gets the real id.
        ClienteApi.RegistrarBitacora(If(nuevo, "CREAR", "ACTUALIZAR"), "centros_trabajo", txtId.Text, txtCodigo.Text & " - " & txtNombre.Text)
        Cargar()
    End Sub

    Private Sub Eliminar(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(txtId.Text) Then Return
        If MessageBox.Show("¿Eliminar el centro de trabajo seleccionado?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        ' A False result means the row was not deleted, so the code logs DESACTIVAR and tells the
        ' user it was deactivated instead.
        Dim borrado As Boolean = ClienteApi.EliminarOBaja("pro_centros_trabajo", CInt(txtId.Text), "")
        ClienteApi.RegistrarBitacora(If(borrado, "ELIMINAR", "DESACTIVAR"), "centros_trabajo", txtId.Text, txtCodigo.Text & " - " & txtNombre.Text)
        If Not borrado Then MessageBox.Show("El centro de trabajo tiene datos relacionados, se desactivo en vez de eliminarse.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' Limpiar clears txtId so that a following Guardar creates a new record rather than
        ' targeting the removed one.
        Limpiar() : Cargar()
    End Sub

    Private Shared Function ValorTexto(valor As Object) As String
        ' Returns an empty string for Nothing or DBNull, and the value's text otherwise.
        Return If(valor Is Nothing OrElse IsDBNull(valor), "", valor.ToString())
    End Function
End Class
