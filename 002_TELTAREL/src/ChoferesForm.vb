' Maintains the drivers catalog. The grid is filled from ClienteApi, and picking a row loads that
' driver's detail into the fields. Guardar sends the fields to GuardarChofer, writes a log entry
' and reloads the grid. Eliminar either deletes the driver or deactivates it. The hidden txtId
' marks the state: empty means a new record, a number means editing that one. The constructor must
' run Construir, Limpiar and Cargar in that order so the combo is bound before defaults are set.
' IdGuardado gives IFormAltaRapida callers the id from the last save.
Partial Public Class ChoferesForm
    Implements IFormAltaRapida

    ''' <summary>
    ''' Stays 0 until a save succeeds; after that it holds the id GuardarChofer returned.
    ''' </summary>
    Private campoIdGuardado As Integer = 0
    Private ReadOnly catPanel As CatalogoPanel

    '  Property: accesor de lectura
    Public ReadOnly Property IdGuardado As Integer Implements IFormAltaRapida.IdGuardado
        Get
            Return Me.campoIdGuardado
        End Get
    End Property

    ''' <summary>
    ''' Chains to the parameterless constructor so catPanel already exists, and waits for Shown so
    ''' AbrirEn runs on a displayed form.
    ''' </summary>
    Public Sub New(ByVal abrirEn As Integer)
        Me.New()
        AddHandler Me.Shown, Sub() Me.catPanel.AbrirEn(abrirEn)
    End Sub

    Public Sub New()
        Me.Text = "Choferes"
        Me.Width = 900
        Me.Height = 640

        '  Construir
        Me.Construir()
        ' Must follow Construir: the figure-type combo has to be bound before Limpiar sets its
        ' SelectedValue.
        Me.Limpiar()
        Me.Cargar()
        '  alta rapida: catalogo para captura multiple y panel integrado
        Me.catPanel = CatalogoPanel.Aplicar(Me, Me.grid, New String() {})
        TemaVisual.AplicarTema(Me)

    End Sub

    Private Sub Construir()
        ' Hidden, but its text decides insert or update: Guardar sends id 0 when it is blank.
        Me.txtId.Visible = False
        Me.Controls.Add(Me.txtId)

        UiHelpers.AgregarCampo(Me, "Codigo", 25, 25, Me.txtCodigo, 130, 24, UiHelpers.AnchoLabelEstandar)
        UiHelpers.AgregarCampo(Me, "Nombre", 270, 25, Me.txtNombre, 300, 24, UiHelpers.AnchoLabelEstandar)

        UiHelpers.AgregarCampo(Me, "Telefono", 25, 62, Me.txtTelefono, 140, 24, UiHelpers.AnchoLabelEstandar)
        UiHelpers.AgregarCampo(Me, "No. licencia", 270, 62, Me.txtLicenciaNumero, 200, 24, 90)
        UiHelpers.AgregarCampo(Me, "Vigencia licencia", 570, 62, Me.dtpLicenciaVigencia, 140, 24, 120)

        UiHelpers.AgregarCampo(Me, "RFC", 25, 99, Me.txtRfc, 140, 24, UiHelpers.AnchoLabelEstandar)
        UiHelpers.AgregarCampo(Me, "Tipo de figura", 270, 99, Me.cboTipoFigura, 220, 24, 90)
        ' DropDownList blocks free text, so SelectedValue is either a bound entry or Nothing.
        Me.cboTipoFigura.DropDownStyle = ComboBoxStyle.DropDownList

        Me.chkActivo.SetBounds(25, 136, 90, 24)
        Me.Controls.Add(Me.chkActivo)

        Dim btnNuevo As New Button With {.Text = "Nuevo", .Left = 25, .Top = 177, .Width = 110}
        Dim btnGuardar As New Button With {.Text = "Guardar", .Left = 145, .Top = 177, .Width = 110}
        Dim btnEliminar As New Button With {.Text = "Eliminar", .Left = 265, .Top = 177, .Width = 110}
        Me.Controls.AddRange({btnNuevo, btnGuardar, btnEliminar})
        AddHandler btnNuevo.Click, Sub() Me.Limpiar()
        AddHandler btnGuardar.Click, AddressOf Guardar
        AddHandler btnEliminar.Click, AddressOf Eliminar

        Me.grid.SetBounds(25, 222, 840, 350)
        Me.grid.ReadOnly = True
        Me.grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        Me.grid.AllowUserToAddRows = False
        Me.grid.RowHeadersVisible = False
        Me.grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Me.Controls.Add(Me.grid)
        AddHandler Me.grid.SelectionChanged, AddressOf GridSeleccion
        ' Binding here, inside Construir, means the combo is filled before the constructor calls
        ' Limpiar.
        Me.CargarTipoFigura()
    End Sub

    Private Sub CargarTipoFigura()
        Dim tabla As DataTable = ClienteApi.ObtenerTiposFiguraTransporte()
        Me.cboTipoFigura.DataSource = tabla
        Me.cboTipoFigura.DisplayMember = "descripcion"
        Me.cboTipoFigura.ValueMember = "id"
    End Sub

#Region "Datos"
    Private Sub Cargar()
        Dim tabla = ClienteApi.ObtenerChoferesCatalogo()
        Me.grid.DataSource = tabla
        ' ConfigurarColumna skips any name the query does not return, so a missing column leaves
        ' the grid as bound.
        Me.ConfigurarColumna("id", "ID", 45)
        Me.ConfigurarColumna("codigo", "Codigo", 90)
        Me.ConfigurarColumna("nombre", "Nombre", 220)
        Me.ConfigurarColumna("telefono", "Telefono", 120)
        Me.ConfigurarColumna("licencia_numero", "No. licencia", 130)
        Me.ConfigurarColumna("licencia_vigencia_hasta", "Licencia vence", 110)
        Me.ConfigurarColumna("activo", "Activo", 55)
    End Sub

    Private Sub ConfigurarColumna(ByVal nombre As String, ByVal encabezado As String, ByVal ancho As Integer)
        If Me.grid.Columns.Contains(nombre) Then
            Me.grid.Columns(nombre).HeaderText = encabezado
            Me.grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub GridSeleccion(sender As Object, e As EventArgs)
        ' Ignores the event when there is no current row, such as an empty grid.
        If Me.grid.CurrentRow Is Nothing OrElse Me.grid.CurrentRow.IsNewRow Then Exit Sub
        Dim registroId = CInt(Me.grid.CurrentRow.Cells("id").Value)
        ' Each selection makes a new detail request; if no row comes back, the fields keep their
        ' previous values.
        Dim tabla = ClienteApi.ObtenerChoferDetalle(registroId)
        If tabla.Rows.Count = 0 Then Exit Sub

        Dim fila = tabla.Rows(0)
        Me.txtId.Text = registroId.ToString()
        Me.txtCodigo.Text = fila("codigo").ToString()
        Me.txtNombre.Text = fila("nombre").ToString()
        Me.txtTelefono.Text = If(IsDBNull(fila("telefono")), "", fila("telefono").ToString())
        Me.txtLicenciaNumero.Text = If(IsDBNull(fila("licencia_numero")), "", fila("licencia_numero").ToString())
        ' A DateTimePicker cannot be empty, so a null expiry shows as today, and saving that
        ' record then sends today's date.
        Me.dtpLicenciaVigencia.Value = If(IsDBNull(fila("licencia_vigencia_hasta")), Date.Today, CDate(fila("licencia_vigencia_hasta")))
        Me.chkActivo.Checked = Convert.ToBoolean(fila("activo"))
        Me.txtRfc.Text = If(IsDBNull(fila("rfc")), "", fila("rfc").ToString())
        Me.cboTipoFigura.SelectedValue = fila("tipo_figura_clave").ToString()
    End Sub
#End Region

#Region "CRUD"
    ''' <summary>
    ''' Restores the new-record state: blank txtId, active checked, expiry today and the default
    ''' figure key.
    ''' </summary>
    Private Sub Limpiar()
        Me.txtId.Clear()
        Me.txtCodigo.Clear()
        Me.txtNombre.Clear()
        Me.txtTelefono.Clear()
        Me.txtLicenciaNumero.Clear()
        Me.dtpLicenciaVigencia.Value = Date.Today
        Me.chkActivo.Checked = True
        Me.txtRfc.Clear()
        Me.cboTipoFigura.SelectedValue = "01"

    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        ' Only codigo and nombre are required; the other fields go as they are.
        If String.IsNullOrWhiteSpace(Me.txtCodigo.Text) OrElse String.IsNullOrWhiteSpace(Me.txtNombre.Text) Then
            MessageBox.Show("Captura codigo y nombre.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim esNuevo = String.IsNullOrWhiteSpace(Me.txtId.Text)
        Dim figura As String
        ' With nothing selected, it sends the same default key that Limpiar sets.
        figura = If(Me.cboTipoFigura.SelectedValue Is Nothing, "01", Me.cboTipoFigura.SelectedValue.ToString())
        ' Codigo and nombre are trimmed, RFC is upper-cased, and only the date part of the picker
        ' is sent.
        Me.campoIdGuardado = ClienteApi.GuardarChofer(If(esNuevo, 0, CInt(Me.txtId.Text)),
            Me.txtCodigo.Text.Trim(), Me.txtNombre.Text.Trim(), Me.txtTelefono.Text,
            Me.txtLicenciaNumero.Text, Me.dtpLicenciaVigencia.Value.Date, Me.chkActivo.Checked, Me.txtRfc.Text.ToUpperInvariant, figura)
        ' Keeping the returned id in txtId makes the next Guardar update this same driver instead
        ' of inserting again.
        Me.txtId.Text = Me.campoIdGuardado.ToString()

        ' esNuevo was taken before the save, so on a cleared form the first press logs CREAR and a
        ' second press logs ACTUALIZAR.
        ClienteApi.RegistrarBitacora(If(esNuevo, "CREAR", "ACTUALIZAR"), "choferes", Me.txtId.Text, Me.txtCodigo.Text & " - " & Me.txtNombre.Text)
        ' Only the grid reloads; the fields keep what was just saved.
        Me.Cargar()
    End Sub

    Private Sub Eliminar(sender As Object, e As EventArgs)
        ' With no record loaded there is nothing to delete, so it returns quietly.
        If String.IsNullOrWhiteSpace(Me.txtId.Text) Then Exit Sub
        Dim respuesta = MessageBox.Show("¿Eliminar el chofer seleccionado?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If respuesta = DialogResult.Yes Then
            ' A True result means the row was deleted; False means it was deactivated, which the
            ' message below explains to the user.
            Dim eliminado As Boolean = ClienteApi.EliminarOBaja("log_choferes", CInt(Me.txtId.Text), "")
            ' The logged action follows the actual outcome, not what the user asked for.
            ClienteApi.RegistrarBitacora(If(eliminado, "ELIMINAR", "DESACTIVAR"), "choferes", Me.txtId.Text, Me.txtCodigo.Text & " - " & Me.txtNombre.Text)
            If Not eliminado Then
                MessageBox.Show("El chofer tiene movimientos relacionados, se desactivo en vez de eliminarse.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

            ' Clearing first returns the form to new-record state, so the removed id cannot be
            ' saved again by accident.
            Me.Limpiar()
            Me.Cargar()

        End If
    End Sub
#End Region

End Class
