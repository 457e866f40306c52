Imports System.Data
Imports System.Windows.Forms

Public Module modNominaUi

    ' Combo de sucursales para los formularios del modulo. No permite
    ' texto libre. Respeta el prefiltro del usuario por sucursal.
    Public Sub PoblarComboSucursales(ByVal cbo As ComboBox, Optional ByVal incluirTodas As Boolean = True)
        Dim crudo As DataTable = Sesion.FiltrarSucursalesPermitidas(ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True), "id")
        Dim dt As New DataTable()
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("descripcion", GetType(String))
        ' Row 0 "(Todas)" must stay first; SeleccionarSucursalDeSesion relies on it.
        If incluirTodas Then dt.Rows.Add(0, "(Todas)")
        ' An empty filter keeps every allowed row. The second argument sorts by nombre after the
        ' session filter.
        For Each fila As DataRow In crudo.Select("", "nombre")
            dt.Rows.Add(Convert.ToInt32(fila("id")), fila("nombre").ToString())
        Next
        cbo.DataSource = dt
        cbo.DisplayMember = "descripcion"
        cbo.ValueMember = "id"
        ' DropDownList forbids free text, so SelectedValue always comes from the table.
        cbo.DropDownStyle = ComboBoxStyle.DropDownList
    End Sub

    ' Preselecciona la sucursal de la sesion: la principal del usuario si
    ' existe en el combo o, si no, la primera opcion concreta (la 0
    ' "(Todas)" va siempre primero). Cada formulario la cambia si hace
    ' falta.
    Public Sub SeleccionarSucursalDeSesion(ByVal cbo As ComboBox)
        Dim dt As DataTable = TryCast(cbo.DataSource, DataTable)
        If dt Is Nothing Then Return
        If dt.Select("id = " & Sesion.SucursalPrincipalID).Length > 0 Then
            cbo.SelectedValue = Sesion.SucursalPrincipalID
        ElseIf dt.Rows.Count > 1 AndAlso Convert.ToInt32(dt.Rows(0)("id")) = 0 Then
            cbo.SelectedIndex = 1
        End If
    End Sub

    ' Combo generico "Nombre/Titulo". 'textoOpcionVacia' agrega la
    ' opcion 0 (p. ej. "(Sin departamento)").
    Public Sub PoblarComboDe(ByVal cbo As ComboBox, ByVal dt As DataTable, ByVal columnaId As String, ByVal columnaTexto As String, Optional ByVal textoOpcionVacia As String = Nothing)
        Dim dtCombo As New DataTable()
        dtCombo.Columns.Add("id", GetType(Integer))
        dtCombo.Columns.Add("descripcion", GetType(String))
        If textoOpcionVacia IsNot Nothing Then
            dtCombo.Rows.Add(0, textoOpcionVacia)
        End If
        For Each fila As DataRow In dt.Rows
            dtCombo.Rows.Add(Convert.ToInt32(fila(columnaId)), fila(columnaTexto).ToString())
        Next
        cbo.DataSource = dtCombo
        cbo.DisplayMember = "descripcion"
        cbo.ValueMember = "id"
        cbo.DropDownStyle = ComboBoxStyle.DropDownList
    End Sub

    Public Function IdSeleccionado(ByVal cbo As ComboBox) As Integer
        ' No selection and option 0 both give 0, so callers cannot tell them apart.
        If cbo.SelectedValue Is Nothing OrElse TypeOf cbo.SelectedValue Is DataRowView Then Return 0
        Return Convert.ToInt32(cbo.SelectedValue)
    End Function

    Public Sub SeleccionarId(ByVal cbo As ComboBox, ByVal id As Integer)
        ' Ids of 0 or less leave the current selection untouched, so option 0 is never chosen
        ' here.
        If id <= 0 Then Return
        Dim dt As DataTable = TryCast(cbo.DataSource, DataTable)
        If dt Is Nothing Then Return
        ' The row position is used as the combo index, which holds for the unsorted tables built
        ' in this module.
        For i As Integer = 0 To dt.Rows.Count - 1
            If Convert.ToInt32(dt.Rows(i)("id")) = id Then
                cbo.SelectedIndex = i
                Exit For
            End If
        Next
    End Sub

    ' Si ya tenemos el id del empleado (lo resolvimos por codigo al salir
    ' de la caja o por el F9), lo cambiamos al combo de sucursal
    ' automaticamente: capturar a una persona de otra sucursal no es un
    ' error. Devuelve True si el combo quedo siguiendo al empleado.
    Public Function SeguirAlEmpleado(ByVal cboSucursal As ComboBox, ByVal empleadoId As Integer) As Boolean
        ' The combo may be Nothing, because AgregarCampoEmpleado passes it only optionally.
        If cboSucursal Is Nothing OrElse empleadoId <= 0 Then Return False
        Try
            Dim em As EmpleadoNominaDTO = ClienteApi.NominaEmpleado(empleadoId)
            If em Is Nothing OrElse Not em.SucursalId.HasValue OrElse em.SucursalId.Value <= 0 Then Return False
            ' Returns True only when the combo actually changed. Being on the branch already
            ' returns False.
            If IdSeleccionado(cboSucursal) = em.SucursalId.Value Then Return False
            SeleccionarId(cboSucursal, em.SucursalId.Value)
            ' Stays False when the employee's branch is not in the combo, for example because the
            ' session filter removed it.
            Return IdSeleccionado(cboSucursal) = em.SucursalId.Value
        Catch
            Return False
        End Try
    End Function

    ' Campo de empleado (codigo, boton de busqueda F9 y leyenda). Cuando
    ' se sabe la sucursal donde se va a trabajar, el empleado que se
    ' elija se la cambia solo al combo (SeguirAlEmpleado): pedirle al
    ' usuario que verifique la sucursal cada vez es muy proclive a error
    ' y aqui se trabajan varias sucursales a la vez. Devuelve la caja de
    ' texto para que el form la conecte a su logica de carga por codigo.
    Public Function AgregarCampoEmpleado(ByVal form As Form, ByVal contenedor As Control, ByVal texto As String, ByVal left As Integer, ByVal top As Integer, ByVal caja As TextBox, ByVal lblNombre As Label, ByVal alSeleccionar As Action(Of Integer), Optional ByVal cboSucursal As ComboBox = Nothing) As Control
        Dim lblTexto As Label = Nothing
        UiHelpers.AgregarCampo(contenedor, texto, left, top, caja, 90, 24, UiHelpers.AnchoLabelEstandar, lblTexto)
        modBusquedaRapida.AgregarBotonBusqueda(form, caja, "Buscar empleado (F9)",
            Function() New BuscarEmpleadoNominaForm(caja.Text),
            Sub(id)
                ' Switch the branch before calling alSeleccionar so the form's handler already
                ' sees the employee's branch.
                SeguirAlEmpleado(cboSucursal, id)
                alSeleccionar.Invoke(id)
            End Sub,
            Nothing)

        ' La leyenda va despues del boton de busqueda, dimensionada al
        ' contenedor: si no, el Panel (AutoScroll) la sobrepone al propio
        ' combo.
        Dim lejosIzq As Integer = caja.Right + 34
        Dim ancho As Integer = contenedor.ClientSize.Width - lejosIzq - 10
        ' Width is clamped to 120..280. With caja.Right 200 and a 600 px container: left 234, room
        ' 356, width 280. A narrow container still gets 120 even if it overflows.
        lblNombre.SetBounds(lejosIzq, top, Math.Max(120, Math.Min(280, ancho)), 22)
        contenedor.Controls.Add(lblNombre)

        Return caja
    End Function

    ' Config comun de los grids de captura (nomina, operaciones): filas
    ' completas, solo seleccion.
    Public Sub PrepararGrid(ByVal grid As DataGridView)
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.RowHeadersVisible = False
        grid.MultiSelect = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
    End Sub

    ' Valor monetario configurable con miles (1,234.50).
    Public Sub FormatearColumnasMoneda(ByVal grid As DataGridView, ByVal ParamArray columnas As String())
        For Each col In columnas
            If grid.Columns.Contains(col) Then
                grid.Columns(col).DefaultCellStyle.Format = FormatoPos.FormatoGrid()
                grid.Columns(col).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
        Next
    End Sub

    Public Sub OcultarColumnasGrid(ByVal grid As DataGridView, ByVal ParamArray columnas As String())
        For Each col In columnas
            If grid.Columns.Contains(col) Then grid.Columns(col).Visible = False
        Next
    End Sub

    Public Sub TitularColumnas(ByVal grid As DataGridView, ByVal titulos As Dictionary(Of String, String))
        For Each kv In titulos
            If grid.Columns.Contains(kv.Key) Then grid.Columns(kv.Key).HeaderText = kv.Value
        Next
    End Sub

    ' Cuadro de captura rapida de texto (equivalente al InputBox de VB6).
    Public Function PedirTexto(ByVal propietario As Form, ByVal titulo As String, ByVal mensaje As String) As String
        Using f As New Form()
            f.Text = titulo
            f.Width = 520
            f.Height = 210
            f.FormBorderStyle = FormBorderStyle.FixedDialog
            f.StartPosition = FormStartPosition.CenterParent
            f.MaximizeBox = False
            f.MinimizeBox = False

            Dim lbl As New Label() With {.Text = mensaje, .Left = 15, .Top = 15, .Width = 470, .Height = 34}
            Dim txt As New TextBox() With {.Left = 15, .Top = 55, .Width = 470, .Height = 60, .Multiline = True}
            Dim okButton As New Button() With {.Text = "Aceptar", .Left = 265, .Top = 125, .Width = 105, .DialogResult = DialogResult.OK}
            Dim cancelButton As New Button() With {.Text = "Cancelar", .Left = 380, .Top = 125, .Width = 105, .DialogResult = DialogResult.Cancel}

            f.Controls.AddRange(New Control() {lbl, txt, okButton, cancelButton})
            f.AcceptButton = okButton
            f.CancelButton = cancelButton
            ' The theme is applied after the controls are added so it reaches them too.
            TemaVisual.AplicarTema(f)

            ' Cancel or closing the box returns "", the same as an empty entry. Accepted text is
            ' trimmed.
            If f.ShowDialog(propietario) <> DialogResult.OK Then Return ""
            Return txt.Text.Trim()
        End Using
    End Function

    Public Function ConfirmarAccion(ByVal propietario As Form, ByVal titulo As String, ByVal mensaje As String) As Boolean
        ' No is the default button, so Enter does not confirm.
        Return MessageBox.Show(propietario, mensaje, titulo, MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2) = DialogResult.Yes
    End Function

    ' Aviso (vb6): si hay algo que revisar, pregunta antes de guardar;
    ' si no, deja pasar. Mismo comportamiento que los formularios viejos.
    Public Function ConfirmarAviso(ByVal aviso As String, ByVal titulo As String) As Boolean
        ' A blank or whitespace-only warning passes without asking.
        If String.IsNullOrWhiteSpace(aviso) Then Return True
        Return MessageBox.Show(aviso & Environment.NewLine & Environment.NewLine & "¿Guardar de todas formas?", titulo, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) = DialogResult.Yes
    End Function

End Module
