''' <summary>
''' Schedules cyclic counts for an almacen and starts a physical inventory from a chosen schedule. A
''' schedule targets a familia, a clasificacion or both, and repeats every N months on a given day
''' of the month. The constructor builds the layout, binds the almacen and familia combos, then
''' loads the grid; Cargar always ends with Limpiar, so every reload resets the editor. Picking a
''' grid row copies its values into the editor, with the hidden txtId holding the id. Guardar saves
''' the editor's contents, while Ejecutar works from the grid's current row. Both reload the grid
''' when they succeed and show any exception's message when they fail.
''' </summary>
Public Class CiclosConteoForm
    Inherits Form

    ' Programacion de conteos ciclicos: que familias contar, cada cuanto y en que dia.

    Public Sub New()
        Text = "Ciclo de conteos"
        Width = 1500
        Height = 880
        StartPosition = FormStartPosition.CenterScreen
        ' The group box and the grid are anchored to grow with the form, and this minimum keeps
        ' the right-anchored buttons from overlapping the fields.
        MinimumSize = New Size(1100, 620)
        Construir()
        CargarCombos()
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim grupo As New GroupBox() With {.Text = "Programacion", .Left = 14, .Top = 10, .Width = 1460, .Height = 170, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(grupo)

        UiHelpers.AgregarCampo(grupo, "Almacen", 14, 30, cboAlmacen, 320, 24, 110)
        cboAlmacen.DropDownStyle = ComboBoxStyle.DropDownList

        UiHelpers.AgregarCampo(grupo, "Familia", 480, 30, cboFamilia, 320, 24, 90)
        cboFamilia.DropDownStyle = ComboBoxStyle.DropDownList

        UiHelpers.AgregarCampo(grupo, "Clasificacion", 14, 70, cboClasificacion, 320, 24, 110)
        cboClasificacion.DropDownStyle = ComboBoxStyle.DropDownList
        ' Index 0, "(cualquiera)", stands for no clasificacion, and Guardar sends it as an empty
        ' string. The other three texts are sent exactly as listed, and GridSeleccion finds them
        ' by the same text, so a value stored under another spelling falls back to index 0.
        cboClasificacion.Items.AddRange(New Object() {"(cualquiera)", "ALTO_RIESGO", "ALTA_ROTACION", "NORMAL"})
        cboClasificacion.SelectedIndex = 0

        UiHelpers.AgregarCampo(grupo, "Cada (meses)", 480, 70, numFrecuencia, 80, 24, 100)
        UiHelpers.AgregarCampo(grupo, "Dia del mes", 700, 70, numDia, 80, 24, 90)

        chkActivo.SetBounds(130, 116, 100, 22)
        grupo.Controls.Add(chkActivo)

        ' The form itself never checks this rule before saving; whatever GuardarCicloConteo throws
        ' is shown by Guardar's catch.
        grupo.Controls.Add(New Label() With {
            .Text = "Un ciclo tiene que decir QUE cuenta: una familia, una clasificacion, o las dos." & _
                    " El dia llega hasta 28 para que exista en todos los meses.",
            .Left = 250, .Top = 118, .AutoSize = True, .ForeColor = SystemColors.GrayText
        })

        Dim btnNuevo As New Button() With {.Text = "Nuevo", .Left = 1180, .Top = 26, .Width = 130, .Height = 30, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        AddHandler btnNuevo.Click, Sub() Limpiar()
        grupo.Controls.Add(btnNuevo)
        Dim btnGuardar As New Button() With {.Text = "Guardar", .Left = 1180, .Top = 64, .Width = 130, .Height = 30, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        AddHandler btnGuardar.Click, AddressOf Guardar
        grupo.Controls.Add(btnGuardar)
        Dim btnEjecutar As New Button() With {.Text = "Ejecutar ahora", .Left = 1180, .Top = 102, .Width = 130, .Height = 30, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        AddHandler btnEjecutar.Click, AddressOf Ejecutar
        grupo.Controls.Add(btnEjecutar)

        grid.SetBounds(14, 194, 1460, 620)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        AddHandler grid.SelectionChanged, AddressOf GridSeleccion
        Controls.Add(grid)
    End Sub

    Private Sub CargarCombos()
        ' En el combo de almacenes el texto visible es "Nombre (codigo)".
        Dim almacenes As DataTable = ClienteApi.ObtenerCatalogoGenerico("cat_almacenes", True)
        ' A new table is built so that each option can show a composite label, for example nombre
        ' "Central" with codigo "A1" becomes "Central (A1)". Sucursal_id is copied along, with
        ' nulls kept as DBNull.
        Dim etiquetas As New DataTable()
        etiquetas.Columns.Add("id", GetType(Integer))
        etiquetas.Columns.Add("etiqueta", GetType(String))
        etiquetas.Columns.Add("sucursal_id", GetType(Integer))
        For Each r As DataRow In almacenes.Rows
            etiquetas.Rows.Add(Convert.ToInt32(r("id")),
                               r("nombre").ToString() & " (" & r("codigo").ToString() & ")",
                               If(IsDBNull(r("sucursal_id")), DBNull.Value, CObj(Convert.ToInt32(r("sucursal_id")))))
        Next
        ' Filtering by the session happens before binding, so the user can only pick almacenes
        ' that Sesion allows.
        etiquetas = Sesion.FiltrarAlmacenesPermitidos(etiquetas, "id")
        cboAlmacen.DisplayMember = "etiqueta"
        cboAlmacen.ValueMember = "id"
        ' DisplayMember and ValueMember are set before DataSource, so SelectedValue yields the
        ' integer id and not a DataRowView; Guardar still rejects the DataRowView case.
        cboAlmacen.DataSource = etiquetas

        Dim familias As DataTable = ClienteApi.ObtenerCatalogoGenerico("cat_lineas_articulo", True)
        Dim opciones As New DataTable()
        opciones.Columns.Add("id", GetType(Integer))
        opciones.Columns.Add("etiqueta", GetType(String))
        ' La primera opcion: "toda la tienda", es decir clasificacion sola.
        opciones.Rows.Add(0, "(todas)")
        For Each r As DataRow In familias.Rows
            opciones.Rows.Add(Convert.ToInt32(r("id")), r("descripcion").ToString())
        Next
        cboFamilia.DisplayMember = "etiqueta"
        cboFamilia.ValueMember = "id"
        cboFamilia.DataSource = opciones
    End Sub

    Private Sub Cargar()
        grid.DataSource = ClienteApi.ObtenerCiclosConteo(Nothing)
        ' The id columns are only hidden, not removed, because GridSeleccion and Ejecutar still
        ' read them from the current row.
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        If grid.Columns.Contains("almacen_id") Then grid.Columns("almacen_id").Visible = False
        If grid.Columns.Contains("linea_id") Then grid.Columns("linea_id").Visible = False
        Configurar("almacen", "Almacen", 240)
        Configurar("familia", "Familia", 240)
        Configurar("clasificacion", "Clasificacion", 140)
        Configurar("frecuencia_meses", "Cada (meses)", 110)
        Configurar("dia_del_mes", "Dia", 60)
        Configurar("ultima_fecha", "Ultimo conteo", 120)
        Configurar("desde_el_ultimo", "Desde entonces", 130)
        Configurar("toca", "Toca", 70)
        Configurar("activo", "Activo", 70)
        ' Limpiar leaves cboAlmacen as it is, so after a save the next new schedule starts on the
        ' same almacen.
        Limpiar()
    End Sub

    Private Sub Configurar(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub GridSeleccion(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        txtId.Text = grid.CurrentRow.Cells("id").Value.ToString()
        ' A failure while converting or selecting the almacen or familia is swallowed, so the
        ' remaining fields are still copied; in that case those combos keep their previous values.
        Try
            cboAlmacen.SelectedValue = Convert.ToInt32(grid.CurrentRow.Cells("almacen_id").Value)
            ' A null linea_id selects "(todas)", the row with id 0.
            cboFamilia.SelectedValue = If(IsDBNull(grid.CurrentRow.Cells("linea_id").Value), 0, Convert.ToInt32(grid.CurrentRow.Cells("linea_id").Value))
        Catch
        End Try
        Dim clasif As String = grid.CurrentRow.Cells("clasificacion").Value.ToString()
        ' IndexOf returns -1 for an empty or unknown clasificacion, and Math.Max turns that into
        ' 0. For example, "" gives -1, which becomes 0, which selects "(cualquiera)".
        cboClasificacion.SelectedIndex = Math.Max(0, cboClasificacion.Items.IndexOf(clasif))
        numFrecuencia.Value = Convert.ToInt32(grid.CurrentRow.Cells("frecuencia_meses").Value)
        numDia.Value = Convert.ToInt32(grid.CurrentRow.Cells("dia_del_mes").Value)
        ' Activo comes in as display text, so only the exact value "Si" checks the box.
        chkActivo.Checked = grid.CurrentRow.Cells("activo").Value.ToString() = "Si"
    End Sub

    Private Sub Limpiar()
        txtId.Clear()
        ' The familia combo may be empty if the catalog returned no rows, and setting index 0 on
        ' an empty combo would throw.
        If cboFamilia.Items.Count > 0 Then cboFamilia.SelectedIndex = 0
        cboClasificacion.SelectedIndex = 0
        numFrecuencia.Value = 1
        numDia.Value = 1
        chkActivo.Checked = True
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        If cboAlmacen.SelectedValue Is Nothing OrElse TypeOf cboAlmacen.SelectedValue Is DataRowView Then
            MessageBox.Show(Me, "Selecciona el almacen.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim familiaId As Integer? = Nothing
        ' For example, "(todas)" gives 0, which stays Nothing, while a familia with id 7 gives
        ' familiaId 7.
        If cboFamilia.SelectedValue IsNot Nothing AndAlso Not TypeOf cboFamilia.SelectedValue Is DataRowView Then
            Dim valor As Integer = Convert.ToInt32(cboFamilia.SelectedValue)
            If valor > 0 Then familiaId = valor
        End If
        ' Both index 0 ("(cualquiera)") and -1 (nothing selected) send an empty clasificacion.
        Dim clasificacion As String = If(cboClasificacion.SelectedIndex <= 0, "", cboClasificacion.SelectedItem.ToString())
        Try
            ' An empty txtId sends 0, so the schedule is saved as new. A selected row's id sends
            ' an update for that schedule.
            ClienteApi.GuardarCicloConteo(If(String.IsNullOrWhiteSpace(txtId.Text), 0, CInt(txtId.Text)), CInt(cboAlmacen.SelectedValue),
                                          familiaId, clasificacion, CInt(numFrecuencia.Value), CInt(numDia.Value), chkActivo.Checked)
            Cargar()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "No se puede guardar el ciclo", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Ejecutar(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            MessageBox.Show(Me, "Selecciona el ciclo que quieres correr.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' The schedule to run comes from the grid row, not from the editor, so unsaved edits in
        ' the fields have no effect on what runs.
        Dim cicloId As Integer = Convert.ToInt32(grid.CurrentRow.Cells("id").Value)
        Dim almacenNombre As String = grid.CurrentRow.Cells("almacen").Value.ToString()
        Dim familiaNombre As String = grid.CurrentRow.Cells("familia").Value.ToString()
        If MessageBox.Show(Me, "Se va a iniciar el inventario fisico de:" & vbCrLf & vbCrLf & _
                           "  Almacen: " & almacenNombre & vbCrLf & _
                           "  Familia: " & familiaNombre & vbCrLf & vbCrLf & _
                           "Mientras este abierto no se podran mover existencias de ese almacen. ¿Continuar?",
                           Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Return
        End If
        ' El inventario del ciclo corre contra la sucursal principal del sistema.
        Dim sucursalId As Integer = Sesion.SucursalPrincipalID
        Try
            ' The Long that comes back is shown to the user as the number of the new physical
            ' inventory. The grid is then reloaded so its columns show what the server now
            ' returns.
            Dim f As Long = ClienteApi.EjecutarCicloConteo(cicloId, sucursalId, Sesion.UsuarioActualID)
            MessageBox.Show(Me, "Inventario fisico #" & f & " iniciado.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Cargar()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "No se puede ejecutar el ciclo", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class
