''' <summary>
''' El mantenimiento de un catalogo simple (unidades, marcas, zonas, monedas...): la lista a la
''' izquierda y los campos del renglon elegido a la derecha. Los campos salen de la definicion del
''' catalogo (CatalogosSimplesDefinicion); se lee y se guarda por el servidor.
''' </summary>
Public Class CatalogoSimpleForm
    Inherits Form
    Implements IFormModoAlta

    Private ReadOnly _definicion As CatalogoSimpleDTO
    Private ReadOnly _soloLectura As Boolean
    Private ReadOnly grid As New DataGridView() With {.ReadOnly = True, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False, .RowHeadersVisible = False,
        .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
    Private ReadOnly chkInactivos As New CheckBox() With {.Text = "Ver tambien los de baja", .AutoSize = True}
    Private ReadOnly chkActivo As New CheckBox() With {.Text = "Activo", .Checked = True, .AutoSize = True}
    Private ReadOnly btnNuevo As New Button() With {.Text = "Nuevo", .Width = 110, .Height = 32}
    Private ReadOnly btnGuardar As New Button() With {.Text = "Guardar", .Width = 110, .Height = 32}
    Private ReadOnly btnEliminar As New Button() With {.Text = "Eliminar", .Width = 110, .Height = 32}
    Private ReadOnly lblNota As New Label() With {.ForeColor = Color.Gray, .AutoEllipsis = True}
    ''' <summary>
    ''' Maps each field name from the definition to its edit control, ignoring case, so grid column
    ''' names match regardless of case.
    ''' </summary>
    Private ReadOnly _campos As New Dictionary(Of String, Control)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Id of the row being edited; 0 means a new row not yet saved.
    ''' </summary>
    Private _id As Integer = 0
    ''' <summary>
    ''' Last id returned by the server on save, exposed through IdGuardado to whoever opened this
    ''' form.
    ''' </summary>
    Private _idGuardado As Integer = 0

    ''' <summary>El formulario del catalogo de esa tabla.</summary>
    Public Shared Function Para(tabla As String, soloLectura As Boolean) As CatalogoSimpleForm
        Return New CatalogoSimpleForm(tabla, soloLectura)
    End Function

    Public Sub New(tabla As String, soloLectura As Boolean)
        ' If the table has no definition, a fallback with a single required "descripcion" field is
        ' used and the table name becomes the title.
        _definicion = If(CatalogosSimplesDefinicion.DeTabla(tabla),
                         New CatalogoSimpleDTO With {.Tabla = tabla, .Titulo = tabla,
                            .Campos = New List(Of CampoCatalogoSimpleDTO) From {New CampoCatalogoSimpleDTO With {.Nombre = "descripcion", .Etiqueta = "Descripcion", .Requerido = True}}})
        _soloLectura = soloLectura
        Text = _definicion.Titulo
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(900, 520)
        MinimumSize = New Size(760, 420)

        lblNota.SetBounds(16, 10, 860, 20)
        lblNota.Text = _definicion.Nota
        grid.SetBounds(16, 36, 460, 430)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        chkInactivos.Location = New Point(16, 476)
        chkInactivos.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Controls.AddRange(New Control() {lblNota, grid, chkInactivos})

        Dim panel As New Panel() With {.Left = 490, .Top = 36, .Width = 394, .Height = 430, .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right, .AutoScroll = True}
        Controls.Add(panel)
        Dim y = 8
        ' Each field gets a checkbox if it is yes/no, otherwise a labelled text box; required
        ' fields get " *" in their label. Rows are 36 pixels apart, and the Activo box and buttons
        ' go below the last one.
        For Each c In _definicion.Campos
            Dim caja As Control
            If c.SiNo Then
                caja = New CheckBox() With {.Text = c.Etiqueta, .AutoSize = True, .Location = New Point(8, y)}
                panel.Controls.Add(caja)
            Else
                caja = New TextBox()
                UiHelpers.AgregarCampo(panel, c.Etiqueta & If(c.Requerido, " *", ""), 8, y, caja, 240, 24, 120, Nothing)
            End If
            _campos(c.Nombre) = caja
            y += 36
        Next
        chkActivo.Location = New Point(8, y)
        panel.Controls.Add(chkActivo)
        y += 40
        btnNuevo.Location = New Point(8, y)
        btnGuardar.Location = New Point(124, y)
        btnEliminar.Location = New Point(240, y)
        panel.Controls.AddRange(New Control() {btnNuevo, btnGuardar, btnEliminar})
        ' Read-only mode only disables the three buttons; the fields can still be typed in but
        ' never saved.
        btnGuardar.Enabled = Not _soloLectura
        btnEliminar.Enabled = Not _soloLectura
        btnNuevo.Enabled = Not _soloLectura

        AddHandler btnNuevo.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, Sub() Guardar()
        AddHandler btnEliminar.Click, Sub() Eliminar()
        AddHandler chkInactivos.CheckedChanged, Sub() Cargar()
        AddHandler grid.SelectionChanged, Sub() MostrarElegido()
        AddHandler Load, Sub() Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Public ReadOnly Property IdGuardado As Integer Implements IFormAltaRapida.IdGuardado
        Get
            Return _idGuardado
        End Get
    End Property

    ''' <summary>Abre listo para dar de alta uno nuevo.</summary>
    Public Sub ActivarModoAlta() Implements IFormModoAlta.ActivarModoAlta
        ' Clearing on Shown runs after Load has bound the grid and the first selected row has
        ' filled the fields, so the form opens empty for a new entry.
        AddHandler Shown, Sub() Limpiar()
    End Sub

    Private Sub Cargar()
        Try
            ' With the box unchecked, only active rows are requested; on failure the grid keeps
            ' its previous contents.
            grid.DataSource = ClienteApi.ObtenerCatalogoGenerico(_definicion.Tabla, Not chkInactivos.Checked)
        Catch ex As Exception
            MessageBox.Show("No se pudo leer el catalogo: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        For Each col As DataGridViewColumn In grid.Columns
            Dim campo = _definicion.Campos.FirstOrDefault(Function(c) String.Equals(c.Nombre, col.Name, StringComparison.OrdinalIgnoreCase))
            ' Only columns named by the definition, plus "activo", are shown, and defined columns
            ' take the field label as header; id and any other columns stay hidden.
            col.Visible = campo IsNot Nothing OrElse col.Name = "activo"
            If campo IsNot Nothing Then col.HeaderText = campo.Etiqueta
        Next
    End Sub

    Private Sub MostrarElegido()
        Dim fila = TryCast(grid.CurrentRow?.DataBoundItem, DataRowView)
        If fila Is Nothing Then Return
        ' Without an "id" column the row is treated as new (0), so saving would create a new row.
        _id = If(fila.Row.Table.Columns.Contains("id"), Convert.ToInt32(fila("id")), 0)
        For Each par In _campos
            ' A field whose column is missing from the result, or holds DBNull, shows as empty
            ' text or an unchecked box.
            Dim v = If(fila.Row.Table.Columns.Contains(par.Key), fila(par.Key), Nothing)
            If TypeOf par.Value Is CheckBox Then
                DirectCast(par.Value, CheckBox).Checked = v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso Convert.ToBoolean(v)
            Else
                par.Value.Text = If(v Is Nothing OrElse IsDBNull(v), "", Convert.ToString(v))
            End If
        Next
        ' A row counts as active when there is no "activo" column or its value is null; only an
        ' explicit false unchecks it.
        chkActivo.Checked = Not fila.Row.Table.Columns.Contains("activo") OrElse IsDBNull(fila("activo")) OrElse Convert.ToBoolean(fila("activo"))
    End Sub

    Private Sub Limpiar()
        _id = 0
        ' Clearing the selection keeps SelectionChanged from refilling the fields from a row.
        grid.ClearSelection()
        For Each par In _campos
            If TypeOf par.Value Is CheckBox Then DirectCast(par.Value, CheckBox).Checked = False Else par.Value.Text = ""
        Next
        chkActivo.Checked = True
        _campos.Values.FirstOrDefault()?.Focus()
    End Sub

    Private Sub Guardar()
        Dim valores As New Dictionary(Of String, String)
        For Each c In _definicion.Campos
            Dim caja = _campos(c.Nombre)
            ' Checkboxes are sent as the strings "true" or "false", and text is trimmed, so a
            ' field of only spaces counts as empty.
            Dim v = If(TypeOf caja Is CheckBox, If(DirectCast(caja, CheckBox).Checked, "true", "false"), caja.Text.Trim())
            ' Yes/no fields are exempt from the required check because a checkbox always has a
            ' value.
            If c.Requerido AndAlso Not c.SiNo AndAlso v = "" Then
                MessageBox.Show("Falta " & c.Etiqueta & ".", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                caja.Focus()
                Return
            End If
            valores(c.Nombre) = v
        Next
        Try
            _idGuardado = ClienteApi.GuardarCatalogoSimple(_definicion.Tabla, _id, valores, chkActivo.Checked)
            ' Keeps the returned id as the current one, so saving again after creating a row
            ' updates that row instead of inserting another.
            _id = _idGuardado
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        ' Reloading only on success; validation or server errors leave the typed values in place
        ' for correction.
        Cargar()
    End Sub

    Private Sub Eliminar()
        ' Nothing to delete for a new or unselected row (id 0).
        If _id <= 0 Then Return
        If MessageBox.Show("¿Eliminar este renglon? Si ya se usa en otros registros, solo se da de baja.", Text,
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Try
            ' The result tells apart a real deletion (True) from a row kept and only marked
            ' inactive because other records use it (False).
            Dim eliminado = ClienteApi.EliminarOBaja(_definicion.Tabla, _id, "")
            MessageBox.Show(If(eliminado, "Se elimino.", "Se uso en otros registros: quedo dado de baja."), Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        ' Clears the fields and id before reloading, so the removed row is no longer the one being
        ' edited.
        Limpiar()
        Cargar()
    End Sub

End Class
