' Defines and runs periodic counting cycles. Each cycle ties a warehouse to an optional family and
' classification, a frequency in months and a day of the month. The constructor builds the
' controls and fills the warehouse and family combos before Cargar binds the grid and calls
' Limpiar. Selecting a row copies its values into the edit controls, and the hidden txtId says
' which cycle is being edited. Guardar sends them to GuardarCicloConteo. Ejecutar starts a
' physical inventory for the selected row through EjecutarCicloConteo. Both reload the grid when
' they succeed.
Partial Public Class CiclosConteoForm

#Region " Constructor "
    Public Sub New()
        Me.Text = "Ciclo de conteos"
        Me.Width = 1500
        Me.Height = 880
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.MinimumSize = New Size(1100, 620)

        Me.Construir()
        ' Must come before Cargar: Cargar ends in Limpiar, which selects the family combo's first
        ' entry only if it already has items.
        Me.CargarCombos()
        Me.Cargar()
        TemaVisual.AplicarTema(Me)

    End Sub
#End Region

#Region " Construir interfaz "
    Private Sub Construir()
        Dim pnl As New GroupBox With {.Text = "Programacion", .Left = 14, .Top = 10, .Width = 1460, .Height = 170, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Me.Controls.Add(pnl)

        pnl.AgregarCampo("Almacen", 14, 30, cboAlmacen, 320, 24, 110)
        cboAlmacen.DropDownStyle = ComboBoxStyle.DropDownList
        pnl.AgregarCampo("Familia", 480, 30, cboFamilia, 320, 24, 90)
        cboFamilia.DropDownStyle = ComboBoxStyle.DropDownList
        pnl.AgregarCampo("Clasificacion", 14, 70, cboClasificacion, 320, 24, 110)
        cboClasificacion.DropDownStyle = ComboBoxStyle.DropDownList
        ' Index 0 means "no classification", and Guardar sends it as an empty string.
        cboClasificacion.Items.AddRange(New Object() {"(cualquiera)", "ALTO_RIESGO", "ALTA_ROTACION", "NORMAL"})
        cboClasificacion.SelectedIndex = 0

        pnl.AgregarCampo("Cada (meses)", 480, 70, numFrecuencia, 80, 24, 100)
        pnl.AgregarCampo("Dia del mes", 700, 70, numDia, 80, 24, 90)
        chkActivo.SetBounds(130, 116, 100, 22)
        pnl.Controls.Add(chkActivo)
        pnl.Controls.Add(New Label With {.Text = "Un ciclo tiene que decir QUE cuenta: una familia, una clasificacion, o las dos. El dia llega hasta 28 para que exista en todos los meses.",
             .Left = 250, .Top = 118, .AutoSize = True, .ForeColor = System.Drawing.SystemColors.GrayText})

        Dim btnNuevo As New Button With {.Text = "Nuevo", .Left = 1180, .Top = 26, .Width = 130, .Height = 30, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        AddHandler btnNuevo.Click, Sub() Me.Limpiar()
        pnl.Controls.Add(btnNuevo)
        Dim btnGuardar As New Button With {.Text = "Guardar", .Left = 1180, .Top = 64, .Width = 130, .Height = 30, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        AddHandler btnGuardar.Click, AddressOf Me.Guardar
        pnl.Controls.Add(btnGuardar)
        Dim btnEjecutar As New Button With {.Text = "Ejecutar ahora", .Left = 1180, .Top = 102, .Width = 130, .Height = 30, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        AddHandler btnEjecutar.Click, AddressOf Me.Ejecutar
        pnl.Controls.Add(btnEjecutar)

        Me.grid.SetBounds(14, 194, 1460, 620)
        Me.grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Me.grid.ReadOnly = True
        Me.grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        Me.grid.AllowUserToAddRows = False
        Me.grid.RowHeadersVisible = False
        Me.grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        AddHandler Me.grid.SelectionChanged, AddressOf Me.GridSeleccion
        Me.Controls.Add(Me.grid)
    End Sub
#End Region

#Region " Cargar combos "
    Private Sub CargarCombos()
        Dim dt As DataTable = ClienteApi.ObtenerCatalogoGenerico("cat_almacenes", True)
        ' Builds a fresh table whose label joins name and code, so a warehouse named "Central"
        ' with code "A1" shows as "Central (A1)".
        Dim dtEtiquetado = New DataTable
        '  etiquetado
        dtEtiquetado.Columns.Add("id", GetType(Integer))
        dtEtiquetado.Columns.Add("etiqueta", GetType(String))
        dtEtiquetado.Columns.Add("sucursal_id", GetType(Integer))

        For Each row As DataRow In dt.Rows
            ' A null sucursal_id stays DBNull; the Integer column accepts it.
            dtEtiquetado.Rows.Add(Convert.ToInt32(row("id")), row("nombre").ToString() & " (" & row("codigo").ToString() & ")",
                If(IsDBNull(row("sucursal_id")), DBNull.Value, System.Convert.ToInt32(row("sucursal_id"))))
        Next
        '  almacenes al combo
        dtEtiquetado = Sesion.FiltrarAlmacenesPermitidos(dtEtiquetado, "id")
        ' DisplayMember and ValueMember are set before DataSource, so SelectedValue is the id
        ' rather than a row object; Guardar still treats a DataRowView as no selection.
        Me.cboAlmacen.DisplayMember = "etiqueta"
        Me.cboAlmacen.ValueMember = "id"
        Me.cboAlmacen.DataSource = dtEtiquetado

        Dim dtLineas As DataTable = ClienteApi.ObtenerCatalogoGenerico("cat_lineas_articulo", True)
        Dim dtFamilias = New DataTable
        dtFamilias.Columns.Add("id", GetType(Integer))
        dtFamilias.Columns.Add("etiqueta", GetType(String))
        ' Id 0 stands for "all families": Guardar turns it into Nothing, and GridSeleccion turns a
        ' null linea_id back into 0.
        dtFamilias.Rows.Add(0, "(todas)")
        For Each row As DataRow In dtLineas.Rows
            dtFamilias.Rows.Add(Convert.ToInt32(row("id")), row("descripcion").ToString())
        Next
        Me.cboFamilia.DisplayMember = "etiqueta"
        Me.cboFamilia.ValueMember = "id"
        Me.cboFamilia.DataSource = dtFamilias
    End Sub
#End Region

#Region " Cargar "
    Private Sub Cargar()
        Me.grid.DataSource = ClienteApi.ObtenerCiclosConteo(Nothing)

        ' These id columns are hidden but still read from the row cells by GridSeleccion and
        ' Ejecutar.
        If Me.grid.Columns.Contains("id") Then Me.grid.Columns("id").Visible = False
        If Me.grid.Columns.Contains("almacen_id") Then Me.grid.Columns("almacen_id").Visible = False
        If Me.grid.Columns.Contains("linea_id") Then Me.grid.Columns("linea_id").Visible = False

        'Se envian las columnas que se mostraran en la malla

        Me.Configurar("almacen", "Almacen", 240)
        Me.Configurar("familia", "Familia", 240)
        Me.Configurar("clasificacion", "Clasificacion", 140)
        Me.Configurar("frecuencia_meses", "Cada (meses)", 110)
        Me.Configurar("dia_del_mes", "Dia", 60)
        Me.Configurar("ultima_fecha", "Ultimo conteo", 120)
        Me.Configurar("desde_el_ultimo", "Desde entonces", 130)
        Me.Configurar("toca", "Toca", 70)
        Me.Configurar("activo", "Activo", 70)
        ' Clearing after the reload leaves txtId empty, so Guardar creates a cycle until a row is
        ' selected.
        Me.Limpiar()
    End Sub

    Private Sub Configurar(ByVal nombre As String, ByVal encabezado As String, ByVal ancho As Integer)
        If Me.grid.Columns.Contains(nombre) Then
            Me.grid.Columns(nombre).HeaderText = encabezado
            Me.grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub GridSeleccion(sender As Object, e As EventArgs)
        If Me.grid.CurrentRow Is Nothing OrElse Me.grid.CurrentRow.IsNewRow Then Exit Sub
        Me.txtId.Text = Me.grid.CurrentRow.Cells("id").Value.ToString()
        ' If the warehouse assignment throws, the family line is skipped too, and the form
        ' continues with the other fields.
        Try
            Me.cboAlmacen.SelectedValue = Convert.ToInt32(Me.grid.CurrentRow.Cells("almacen_id").Value)
            ' A null linea_id selects "(todas)", the row with id 0.
            Me.cboFamilia.SelectedValue = If(IsDBNull(Me.grid.CurrentRow.Cells("linea_id").Value), 0, Convert.ToInt32(Me.grid.CurrentRow.Cells("linea_id").Value))
        Catch
            '  almacen o familia fuera de los filtros del combo
        End Try
        Dim clasificacion As String = Me.grid.CurrentRow.Cells("clasificacion").Value.ToString()
        ' IndexOf gives -1 for an empty or unknown value, and Math.Max turns that into
        ' "(cualquiera)": "" gives -1, then 0, while "NORMAL" gives 3.
        Me.cboClasificacion.SelectedIndex = Math.Max(0, Me.cboClasificacion.Items.IndexOf(clasificacion))
        Me.numFrecuencia.Value = Convert.ToInt32(Me.grid.CurrentRow.Cells("frecuencia_meses").Value)
        Me.numDia.Value = Convert.ToInt32(Me.grid.CurrentRow.Cells("dia_del_mes").Value)
        ' The activo cell arrives as text, and only the exact value "Si" checks the box.
        Me.chkActivo.Checked = (Me.grid.CurrentRow.Cells("activo").Value.ToString() = "Si")
    End Sub
#End Region

#Region " Limpiar "
    Private Sub Limpiar()
        Me.txtId.Clear()
        ' Guarded because the family combo can have no items when this runs.
        If Me.cboFamilia.Items.Count > 0 Then Me.cboFamilia.SelectedIndex = 0
        Me.cboClasificacion.SelectedIndex = 0
        Me.numFrecuencia.Value = 1
        Me.numDia.Value = 1
        Me.chkActivo.Checked = True
    End Sub
#End Region

#Region " Guardar "
    Private Sub Guardar(sender As Object, e As EventArgs)
        ' Stops when no warehouse is selected, or when SelectedValue is a DataRowView instead of
        ' an id.
        If Me.cboAlmacen.SelectedValue Is Nothing OrElse TypeOf Me.cboAlmacen.SelectedValue Is DataRowView Then
            MessageBox.Show(Me, "Selecciona el almacen.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        'familia es opcional: (todas) se manda como nulo
        Dim familiaId As Integer? = Nothing
        If Me.cboFamilia.SelectedValue IsNot Nothing AndAlso Not TypeOf Me.cboFamilia.SelectedValue Is DataRowView Then
            Dim valor As Integer = Convert.ToInt32(Me.cboFamilia.SelectedValue)
            ' A value of 0 ("(todas)") stays Nothing; family 7 is sent as 7.
            If valor > 0 Then familiaId = valor
        End If
        ' Index 0 or -1 both give an empty classification.
        Dim clasificacion As String = If(Me.cboClasificacion.SelectedIndex <= 0, "", Me.cboClasificacion.SelectedItem.ToString())
        Try
            ' Id 0 creates a cycle, and any other id updates it; the server's error text is shown
            ' in a message box, and then the grid is not reloaded.
            ClienteApi.GuardarCicloConteo(If(String.IsNullOrWhiteSpace(Me.txtId.Text), 0, CInt(Me.txtId.Text)),
                CInt(Me.cboAlmacen.SelectedValue), familiaId, clasificacion,
                Convert.ToInt32(Me.numFrecuencia.Value), Convert.ToInt32(Me.numDia.Value), Me.chkActivo.Checked)
            Me.Cargar()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "No se puede guardar el ciclo", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
#End Region

#Region " Ejecutar el ciclo "
    Private Sub Ejecutar(sender As Object, e As EventArgs)
        ' Runs the row selected in the grid, not the edit fields, so unsaved edits play no part.
        If Me.grid.CurrentRow Is Nothing OrElse Me.grid.CurrentRow.IsNewRow Then
            MessageBox.Show(Me, "Selecciona el ciclo que quieres correr.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim cicloId As Integer = Convert.ToInt32(Me.grid.CurrentRow.Cells("id").Value)
        Dim almacen = Me.grid.CurrentRow.Cells("almacen").Value.ToString()
        Dim familia = Me.grid.CurrentRow.Cells("familia").Value.ToString()
        ' The default button is No, so pressing Enter does not start an inventory that blocks
        ' stock moves.
        If MessageBox.Show(Me, "Se va a iniciar el inventario fisico de:" & vbCrLf & vbCrLf &
            "  Almacen: " & almacen & vbCrLf &
            "  Familia: " & familia & vbCrLf & vbCrLf &
            "Mientras este abierto no se podran mover existencias de ese almacen. ¿Continuar?",
            Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
            ' The branch comes from the session's main branch, not from the warehouse's
            ' sucursal_id loaded in the combo.
            Dim sucursalId As Integer = Sesion.SucursalPrincipalID
            Try
                ' The returned physical-inventory id goes into the message, and the reload brings
                ' the cycle's listed values back from the server.
                Dim fisicoId As Long = ClienteApi.EjecutarCicloConteo(cicloId, sucursalId, Sesion.UsuarioActualID)
                MessageBox.Show(Me, "Inventario fisico #" & CStr(fisicoId) & " iniciado.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Me.Cargar()
            Catch ex As Exception
                MessageBox.Show(Me, ex.Message, "No se puede ejecutar el ciclo", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End If
    End Sub
#End Region

End Class
