''' <summary>
''' Catalogo de conceptos de gasto: cada concepto es de una familia, con su cuenta contable y sus candados
''' (autorizacion siempre o arriba de un monto). La lista sale de /api/gastos/conceptos; elegir un renglon
''' trae su detalle (/api/gastos/concepto/{id}) y Guardar da de alta (id 0) o cambia en /api/gastos/concepto/guardar.
''' Desde la caja o el selector de gastos se abre en modo alta, con la familia fija (FamiliaFijaId) y la
''' sesion de caja (CajaSesionId), y al guardar se cierra devolviendo el id (IdGuardado).
''' </summary>
Public Class ConceptosGastoForm
    Inherits Form
    Implements IFormModoAlta

    ''' <summary>
    ''' The grid is read-only: a row is edited through the detail panel that MostrarSeleccionado
    ''' fills.
    ''' </summary>
    Private ReadOnly grid As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}
    Private ReadOnly txtBuscar As New TextBox
    ''' <summary>
    ''' Holds the server's proposed code for a new concept or the stored code of the loaded one; the
    ''' user cannot type it.
    ''' </summary>
    Private ReadOnly txtCodigo As New TextBox With {.ReadOnly = True}
    Private ReadOnly txtNombre As New TextBox
    Private ReadOnly cboFamilia As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboCuenta As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly chkActivo As New CheckBox With {.Text = "Activo", .Checked = True}
    Private ReadOnly chkRequiereAutorizacion As New CheckBox With {.Text = "Siempre pide autorizacion"}
    ''' <summary>
    ''' Left blank means Guardar sends no amount (Nothing); otherwise it must parse as a
    ''' non-negative Decimal.
    ''' </summary>
    Private ReadOnly txtMontoMaximo As New TextBox With {.TextAlign = HorizontalAlignment.Right}
    Private ReadOnly chkSinEmpleado As New CheckBox With {.Text = "No pide empleado"}
    Private ReadOnly lblEstado As New Label
    Private ReadOnly btnNuevo As New Button With {.Text = "Nuevo"}

    ''' <summary>
    ''' The full list from the server; Filtrar only builds views over it and never queries again.
    ''' </summary>
    Private conceptos As DataTable
    ' 0 = concepto nuevo.
    Private idActual As Integer
    ''' <summary>
    ''' Set by ActivarModoAlta. It hides the list, can lock the family, and makes Guardar close with
    ''' OK.
    ''' </summary>
    Private modoAlta As Boolean
    ''' <summary>
    ''' Zero until a save succeeds, then the id the server returned.
    ''' </summary>
    Private _idGuardado As Integer

    ''' <summary>La familia en la que se esta (caja, selector de gastos): el alta queda en ella.</summary>
    Public Property FamiliaFijaId As Integer?
    ''' <summary>
    ''' Used only by FijarFamilia to add the fixed family by hand when it is still missing after the
    ''' families are reloaded.
    ''' </summary>
    Public Property FamiliaFijaNombre As String
    ''' <summary>La sesion de caja desde la que se da de alta; sin permiso del catalogo el servidor la exige.</summary>
    Public Property CajaSesionId As Long?

    ''' <summary>
    ''' Read by the caller after an OK result to get the id of the concept just saved.
    ''' </summary>
    Public ReadOnly Property IdGuardado As Integer Implements IFormAltaRapida.IdGuardado
        Get
            Return _idGuardado
        End Get
    End Property

    Public Sub New()
        Text = "Conceptos de gasto"
        Width = 1050
        Height = 620
        StartPosition = FormStartPosition.CenterScreen

        UiHelpers.AgregarCampo(Me, "Buscar", 20, 16, txtBuscar, 260, 24, UiHelpers.AnchoLabelCompacto)
        grid.SetBounds(20, 50, 600, 520)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
        Dim datos As New GroupBox With {.Text = "Datos del concepto", .Left = 640, .Top = 44, .Width = 380, .Height = 300}
        UiHelpers.AgregarCampo(datos, "Codigo", 15, 30, txtCodigo, 120, 24, 100)
        UiHelpers.AgregarCampo(datos, "Nombre", 15, 64, txtNombre, 250, 24, 100)
        UiHelpers.AgregarCampo(datos, "Familia", 15, 98, cboFamilia, 250, 24, 100)
        UiHelpers.AgregarCampo(datos, "Cuenta", 15, 132, cboCuenta, 250, 24, 100)
        UiHelpers.AgregarCampo(datos, "Sin autorizacion hasta", 15, 166, txtMontoMaximo, 120, 24, 100)
        chkRequiereAutorizacion.SetBounds(115, 198, 250, 24)
        chkSinEmpleado.SetBounds(115, 226, 250, 24)
        chkActivo.SetBounds(115, 254, 100, 24)
        datos.Controls.AddRange({chkRequiereAutorizacion, chkSinEmpleado, chkActivo})
        btnNuevo.SetBounds(640, 356, 120, 34)
        Dim btnGuardar As New Button With {.Text = "Guardar", .Left = 770, .Top = 356, .Width = 120, .Height = 34}
        lblEstado.SetBounds(640, 400, 380, 80)
        Controls.AddRange({grid, datos, btnNuevo, btnGuardar, lblEstado})
        AddHandler btnNuevo.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, Sub() Guardar()
        AddHandler txtBuscar.TextChanged, Sub() Filtrar()
        AddHandler grid.SelectionChanged, AddressOf MostrarSeleccionado
        AcceptButton = btnGuardar

        ' Combos are filled before Limpiar so it can select the "(sin cuenta)" entry and the fixed
        ' family.
        CargarCombos()
        Cargar()
        Limpiar()
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>Modo alta: sin la lista, solo la ficha de un concepto nuevo en la familia fija.</summary>
    Public Sub ActivarModoAlta() Implements IFormModoAlta.ActivarModoAlta
        ' Set before Limpiar is called below so the family combo is disabled when a fixed family
        ' exists.
        modoAlta = True
        Text = "Nuevo concepto de gasto"
        grid.Visible = False : txtBuscar.Visible = False : btnNuevo.Visible = False
        ' Moves every control except the grid 620 pixels left, so the detail box and buttons at
        ' 640/770 end up at 20/150 within the 440-wide form.
        For Each c As Control In Controls
            If c IsNot grid Then c.Left -= 620
        Next
        Width = 440
        Limpiar()
    End Sub

    ' Al mostrarse, la rejilla elige sola su primer renglon: la ficha empieza vacia, como concepto nuevo.
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        grid.ClearSelection()
        Limpiar()
    End Sub

    Private Sub CargarCombos()
        Try
            ' Items are cleared first, so a reload from FijarFamilia replaces the lists instead of
            ' duplicating them; this also drops the account selection.
            cboFamilia.Items.Clear()
            For Each r As DataRow In ClienteApi.ObtenerFamiliasGasto(False).Rows
                cboFamilia.Items.Add(New ElementoCombo(CInt(r("id")), Convert.ToString(r("nombre"))))
            Next
            cboCuenta.Items.Clear()
            ' Id 0 stands for no account: Guardar sends it as Nothing, and the selection falls
            ' back to this index when the stored account is missing.
            cboCuenta.Items.Add(New ElementoCombo(0, "(sin cuenta)"))
            For Each r As DataRow In ClienteApi.ObtenerCuentasGastoParaCombo().Rows
                cboCuenta.Items.Add(New ElementoCombo(CInt(r("id")), Convert.ToString(r("etiqueta"))))
            Next
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub Cargar()
        Try
            conceptos = ClienteApi.ObtenerConceptosGasto()
            Filtrar()
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub Filtrar()
        If conceptos Is Nothing Then Return
        Dim vista As New DataView(conceptos)
        ' Escapes the text for a DataView LIKE filter. Quotes are doubled and [, % and * are
        ' wrapped in brackets, so "50%" is searched as "50[%]" instead of as a wildcard.
        Dim t = txtBuscar.Text.Trim().Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
        If t <> "" Then vista.RowFilter = $"nombre LIKE '%{t}%' OR familia LIKE '%{t}%' OR codigo LIKE '%{t}%'"
        ' The handler is detached while rebinding so the automatic row selection during binding
        ' does not load a detail over what is being typed; it is reattached once the selection is
        ' cleared.
        RemoveHandler grid.SelectionChanged, AddressOf MostrarSeleccionado
        grid.DataSource = vista
        grid.ClearSelection()
        AddHandler grid.SelectionChanged, AddressOf MostrarSeleccionado
        ' The ids stay in the bound rows, where MostrarSeleccionado reads id, but are hidden from
        ' view.
        For Each col In {"id", "familia_id"}
            If grid.Columns.Contains(col) Then grid.Columns(col).Visible = False
        Next
    End Sub

    Private Sub Limpiar()
        ' An id of 0 makes Guardar create a concept instead of changing one.
        idActual = 0
        ' Asks the server every time the form is cleared; an empty result leaves the code for the
        ' server to assign on save.
        txtCodigo.Text = CodigoPropuesto()
        txtNombre.Clear()
        txtMontoMaximo.Clear()
        chkRequiereAutorizacion.Checked = False
        chkSinEmpleado.Checked = False
        chkActivo.Checked = True
        cboCuenta.SelectedIndex = If(cboCuenta.Items.Count > 0, 0, -1)
        cboFamilia.SelectedIndex = -1
        ' Outside alta mode a fixed family is only preselected and can still be changed; it is
        ' locked only in alta mode.
        If FamiliaFijaId.HasValue Then FijarFamilia(FamiliaFijaId.Value)
        cboFamilia.Enabled = Not (modoAlta AndAlso FamiliaFijaId.HasValue)
        lblEstado.Text = ""
        txtNombre.Focus()
    End Sub

    ' El codigo que el servidor propone para el concepto nuevo (vacio si no lo da: lo genera al guardar).
    Private Shared Function CodigoPropuesto() As String
        ' Any failure yields an empty code instead of stopping the form.
        Try
            Return ClienteApi.SiguienteCodigoGasto("conceptos-gasto")
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>Elige la familia por id; si no esta en la lista (recien dada de alta) recarga las familias.</summary>
    Private Sub FijarFamilia(familiaId As Integer)
        ' Tries the current list, then reloads the families once, then falls back to adding the
        ' fixed family's name. That last step happens only when the id is the fixed one and a name
        ' was given.
        If Not Elegir(cboFamilia, familiaId) Then
            CargarCombos()
            If Not Elegir(cboFamilia, familiaId) AndAlso Not String.IsNullOrEmpty(FamiliaFijaNombre) AndAlso FamiliaFijaId = familiaId Then
                cboFamilia.Items.Add(New ElementoCombo(familiaId, FamiliaFijaNombre))
                Elegir(cboFamilia, familiaId)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Casts every item to ElementoCombo. It returns False and leaves the selection unchanged when
    ''' no item has the id.
    ''' </summary>
    Private Shared Function Elegir(cbo As ComboBox, id As Integer) As Boolean
        For i = 0 To cbo.Items.Count - 1
            If CType(cbo.Items(i), ElementoCombo).Id = id Then cbo.SelectedIndex = i : Return True
        Next
        Return False
    End Function

    Private Sub MostrarSeleccionado(sender As Object, e As EventArgs)
        ' Returns when nothing is selected, for example after ClearSelection, so the form is not
        ' overwritten.
        If grid.CurrentRow Is Nothing OrElse grid.SelectedRows.Count = 0 Then Return
        Dim id = Convert.ToInt32(grid.CurrentRow.Cells("id").Value)
        Try
            Dim d = ClienteApi.ObtenerConceptoGastoDetalle(id)
            ' When the server returns no row, the form keeps its previous contents and idActual is
            ' unchanged.
            If d Is Nothing OrElse d.Rows.Count = 0 Then Return
            Dim r = d.Rows(0)
            ' Set only after the detail is read, so a later Guardar updates this concept.
            idActual = id
            txtCodigo.Text = Convert.ToString(r("codigo"))
            txtNombre.Text = Convert.ToString(r("nombre"))
            ' DBNull flags are read as False.
            chkActivo.Checked = Not IsDBNull(r("activo")) AndAlso Convert.ToBoolean(r("activo"))
            chkRequiereAutorizacion.Checked = Not IsDBNull(r("requiere_autorizacion")) AndAlso Convert.ToBoolean(r("requiere_autorizacion"))
            chkSinEmpleado.Checked = Not IsDBNull(r("sin_empleado")) AndAlso Convert.ToBoolean(r("sin_empleado"))
            txtMontoMaximo.Text = If(IsDBNull(r("monto_maximo_sin_autorizacion")), "", Convert.ToDecimal(r("monto_maximo_sin_autorizacion")).ToString("0.00"))
            ' Cleared first so a concept with no family, or an unknown one, does not keep the
            ' previous concept's family. The family is resolved before the account because a
            ' reload in FijarFamilia empties the account combo too.
            cboFamilia.SelectedIndex = -1
            If Not IsDBNull(r("familia_id")) Then FijarFamilia(Convert.ToInt32(r("familia_id")))
            ' A missing or unknown account falls back to the "(sin cuenta)" entry.
            If IsDBNull(r("cuenta_contable_id")) OrElse Not Elegir(cboCuenta, Convert.ToInt32(r("cuenta_contable_id"))) Then cboCuenta.SelectedIndex = 0
            lblEstado.Text = ""
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub Guardar()
        Dim familia = TryCast(cboFamilia.SelectedItem, ElementoCombo)
        If txtNombre.Text.Trim() = "" Then Avisar("Escribe el nombre del concepto.", False) : Return
        If familia Is Nothing Then Avisar("Elige la familia del concepto: todo concepto de gasto pertenece a una.", False) : Return
        Dim monto As Decimal? = Nothing
        If txtMontoMaximo.Text.Trim() <> "" Then
            Dim m As Decimal
            ' Parsed with the current culture, the same one used to display the stored amount;
            ' negative values are rejected.
            If Not Decimal.TryParse(txtMontoMaximo.Text.Trim(), m) OrElse m < 0 Then Avisar("El monto sin autorizacion no es un importe valido.", False) : Return
            monto = m
        End If
        Dim cuenta = TryCast(cboCuenta.SelectedItem, ElementoCombo)
        Try
            ' The server returns the concept's id. Storing it means a new concept saved as id 0
            ' that comes back as, say, 17 is updated, not duplicated, on the next save.
            idActual = ClienteApi.GuardarConceptoGasto(New GuardarConceptoGastoRequestDTO With {
                .Id = idActual, .Codigo = txtCodigo.Text.Trim(), .Nombre = txtNombre.Text.Trim(),
                .CuentaContableId = If(cuenta Is Nothing OrElse cuenta.Id = 0, CType(Nothing, Integer?), cuenta.Id),
                .Activo = chkActivo.Checked, .RequiereAutorizacion = chkRequiereAutorizacion.Checked,
                .MontoMaximoSinAutorizacion = monto, .FamiliaId = familia.Id, .CajaSesionId = CajaSesionId})
            _idGuardado = idActual
            Avisar("Concepto guardado.", True)
            ' In alta mode the caller receives OK and reads IdGuardado. Setting DialogResult
            ' closes a modal form, so Close is called only when the form is not modal.
            If modoAlta Then
                DialogResult = DialogResult.OK
                If Not Modal Then Close()
                Return
            End If
            ' Reloads the list through Filtrar with the current search text; the panel keeps the
            ' saved data and idActual.
            Cargar()
        Catch ex As Exception
            Avisar("No se pudo guardar: " & ex.Message, False)
        End Try
    End Sub

    Private Sub Avisar(texto As String, bien As Boolean)
        ' True shows the text in green; False shows it in red.
        lblEstado.ForeColor = If(bien, Color.SeaGreen, Color.Firebrick)
        lblEstado.Text = texto
    End Sub

    ''' <summary>
    ''' Pairs an id with its text; ToString supplies the text the combo displays, and Elegir matches
    ''' on Id.
    ''' </summary>
    Private NotInheritable Class ElementoCombo
        Public ReadOnly Id As Integer
        Public ReadOnly Etiqueta As String
        Public Sub New(id As Integer, etiqueta As String)
            Me.Id = id
            Me.Etiqueta = etiqueta
        End Sub
        Public Overrides Function ToString() As String
            Return Etiqueta
        End Function
    End Class
End Class
