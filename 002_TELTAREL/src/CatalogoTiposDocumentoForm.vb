''' <summary>
''' Catalogo de tipos de documento: cada tipo con su codigo, nombre, genero, naturaleza, modulo,
''' proceso de negocio y orden, lo que afecta (inventario, caja, contabilidad, cuentas, apartados) y
''' lo que requiere; abajo sus series de folios. La lista sale de /api/tipos-documento-admin/grid;
''' Guardar da de alta o cambia el tipo en /api/tipos-documento-admin/guardar (el servidor no deja
''' cambiar lo que afecta un tipo que ya tiene documentos) y Desactivar lo da de baja.
''' </summary>
Public Class CatalogoTiposDocumentoForm
    Inherits Form

    Private ReadOnly cboFiltroGenero As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboFiltroModulo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtFiltro As New TextBox
    ''' <summary>
    ''' Single full-row selection feeds the editor: MostrarSeleccionado casts
    ''' CurrentRow.DataBoundItem to DataRowView, so the DataSource returned by
    ''' ObtenerTiposDocumentoGrid has to be a DataTable or DataView.
    ''' </summary>
    Private ReadOnly grid As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}
    ''' <summary>
    ''' Holds the folio series of the type being edited; MostrarSeleccionado fills it and Limpiar
    ''' empties it.
    ''' </summary>
    Private ReadOnly gridFolios As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False}
    Private ReadOnly txtCodigo As New TextBox, txtNombre As New TextBox
    ''' <summary>
    ''' These combos keep the default editable style, so a value that is not in the list can be
    ''' typed; Guardar sends their Text, not SelectedItem.
    ''' </summary>
    Private ReadOnly cboGenero As New ComboBox, cboNaturaleza As New ComboBox, cboModulo As New ComboBox, cboProceso As New ComboBox
    Private ReadOnly txtOrden As New TextBox
    Private ReadOnly chkInventario As New CheckBox With {.Text = "Afecta inventario"}, chkCaja As New CheckBox With {.Text = "Afecta caja"}
    Private ReadOnly chkContabilidad As New CheckBox With {.Text = "Afecta contabilidad"}, chkCuentas As New CheckBox With {.Text = "Afecta CxC / CxP"}
    Private ReadOnly chkApartados As New CheckBox With {.Text = "Afecta apartados"}, chkReferencia As New CheckBox With {.Text = "Requiere documento de referencia"}
    Private ReadOnly chkAutorizacion As New CheckBox With {.Text = "Requiere autorizacion"}, chkActivo As New CheckBox With {.Text = "Activo", .Checked = True}
    Private ReadOnly lblEstado As New Label With {.AutoSize = False}

    ''' <summary>
    ''' The id of the type in the editor, where 0 means a new type. MostrarSeleccionado sets it from
    ''' the row, Guardar replaces it with the id the server returns, and Desactivar refuses to run
    ''' while it is 0.
    ''' </summary>
    Private tipoId As Integer

    Public Sub New()
        Text = "Tipos de documento"
        Width = 1300
        Height = 760
        StartPosition = FormStartPosition.CenterScreen

        UiHelpers.AgregarCampo(Me, "Genero", 20, 18, cboFiltroGenero, 140, 24, 55)
        UiHelpers.AgregarCampo(Me, "Modulo", 230, 18, cboFiltroModulo, 140, 24, 55)
        UiHelpers.AgregarCampo(Me, "Buscar", 440, 18, txtFiltro, 180, 24, 55)
        grid.SetBounds(20, 52, 700, 470)
        gridFolios.SetBounds(20, 532, 700, 170)
        gridFolios.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
        Dim datos As New GroupBox With {.Text = "Tipo de documento", .Left = 740, .Top = 14, .Width = 530, .Height = 520}
        UiHelpers.AgregarCampo(datos, "Codigo", 12, 30, txtCodigo, 120)
        UiHelpers.AgregarCampo(datos, "Nombre", 12, 64, txtNombre, 320)
        UiHelpers.AgregarCampo(datos, "Genero", 12, 98, cboGenero, 200)
        UiHelpers.AgregarCampo(datos, "Naturaleza", 12, 132, cboNaturaleza, 200)
        UiHelpers.AgregarCampo(datos, "Modulo", 12, 166, cboModulo, 200)
        UiHelpers.AgregarCampo(datos, "Proceso", 12, 200, cboProceso, 320)
        UiHelpers.AgregarCampo(datos, "Orden en el proceso", 12, 234, txtOrden, 80)
        Dim casillas = {chkInventario, chkCaja, chkContabilidad, chkCuentas, chkApartados, chkReferencia, chkAutorizacion, chkActivo}
        For i = 0 To casillas.Length - 1
            ' Two columns of check boxes: i Mod 2 picks the column and i \ 2 the row. For
            ' chkActivo, i = 7, so x = 12 + 260 = 272 and y = 272 + 3 * 32 = 368.
            casillas(i).SetBounds(12 + (i Mod 2) * 260, 272 + (i \ 2) * 32, 250, 24)
        Next
        datos.Controls.AddRange(casillas)
        ' Naturaleza is a fixed list here, while genero, modulo and proceso come from the server
        ' in CargarOpciones.
        cboNaturaleza.Items.AddRange({"ENTRADA", "SALIDA", "CARGO", "ABONO", "INGRESO", "EGRESO"})
        Dim btnNuevo As New Button With {.Text = "Nuevo", .Left = 740, .Top = 546, .Width = 120, .Height = 34}
        Dim btnGuardar As New Button With {.Text = "Guardar", .Left = 870, .Top = 546, .Width = 120, .Height = 34}
        Dim btnDesactivar As New Button With {.Text = "Desactivar", .Left = 1000, .Top = 546, .Width = 120, .Height = 34}
        lblEstado.SetBounds(740, 590, 530, 80)
        Controls.AddRange({grid, gridFolios, datos, btnNuevo, btnGuardar, btnDesactivar, lblEstado})
        AddHandler btnNuevo.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, AddressOf Guardar
        AddHandler btnDesactivar.Click, AddressOf Desactivar
        ' Every filter change reloads the grid from the server, and that includes each keystroke
        ' in txtFiltro.
        AddHandler cboFiltroGenero.SelectedIndexChanged, Sub() Cargar()
        AddHandler cboFiltroModulo.SelectedIndexChanged, Sub() Cargar()
        AddHandler txtFiltro.TextChanged, Sub() Cargar()
        ' The id column is hidden after each bind but stays in the row, where MostrarSeleccionado
        ' reads it.
        AddHandler grid.DataBindingComplete, Sub() modNominaUi.OcultarColumnasGrid(grid, {"id"})
        AddHandler grid.SelectionChanged, AddressOf MostrarSeleccionado

        ' The handlers are attached first, so setting the filter indexes inside CargarOpciones
        ' already fires Cargar. Limpiar runs last so the editor starts empty, as a new type.
        CargarOpciones()
        Cargar()
        Limpiar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub CargarOpciones()
        Try
            Dim generos = ClienteApi.ObtenerGenerosTiposDocumento()
            Dim modulos = ClienteApi.ObtenerModulosDistintosTiposDocumento()
            cboFiltroGenero.Items.Add("(todos)") : cboFiltroGenero.Items.AddRange(generos.ToArray())
            cboFiltroModulo.Items.Add("(todos)") : cboFiltroModulo.Items.AddRange(modulos.ToArray())
            cboGenero.Items.AddRange(generos.ToArray())
            cboModulo.Items.AddRange(modulos.ToArray())
            cboProceso.Items.AddRange(ClienteApi.ObtenerProcesosTiposDocumento().ToArray())
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
        ' Each of these assignments raises SelectedIndexChanged. On the first one the modulo
        ' filter is still at -1, so Cargar's guard returns; the second one loads the grid.
        cboFiltroGenero.SelectedIndex = 0
        cboFiltroModulo.SelectedIndex = 0
    End Sub

    Private Shared Function Filtro(cbo As ComboBox) As String
        Return If(cbo.SelectedIndex <= 0, "", CStr(cbo.SelectedItem))
    End Function

    Private Sub Cargar()
        ' Nothing is loaded until both filters have a selection, which matters while the
        ' constructor is still filling them.
        If cboFiltroGenero.SelectedIndex < 0 OrElse cboFiltroModulo.SelectedIndex < 0 Then Return
        Try
            ' The handler is detached while rebinding, so that binding and ClearSelection do not
            ' push a row into the editor, overwrite what is typed there and fetch its folios. It
            ' is attached again after the selection is cleared.
            RemoveHandler grid.SelectionChanged, AddressOf MostrarSeleccionado
            grid.DataSource = ClienteApi.ObtenerTiposDocumentoGrid(Filtro(cboFiltroGenero), Filtro(cboFiltroModulo), txtFiltro.Text.Trim())
            grid.ClearSelection()
            AddHandler grid.SelectionChanged, AddressOf MostrarSeleccionado
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the editor to the state of a new type: id 0, empty fields, every flag off except
    ''' Activo.
    ''' </summary>
    Private Sub Limpiar()
        tipoId = 0
        txtCodigo.Clear() : txtNombre.Clear() : txtOrden.Clear()
        For Each c In {cboGenero, cboNaturaleza, cboModulo, cboProceso}
            ' The combos are editable, so clearing Text is what empties them; SelectedIndex alone
            ' would not clear typed text.
            c.Text = ""
        Next
        For Each c In {chkInventario, chkCaja, chkContabilidad, chkCuentas, chkApartados, chkReferencia, chkAutorizacion}
            c.Checked = False
        Next
        chkActivo.Checked = True
        gridFolios.DataSource = Nothing
        lblEstado.Text = ""
        txtCodigo.Focus()
    End Sub

    Private Sub MostrarSeleccionado(sender As Object, e As EventArgs)
        ' SelectionChanged also fires when the selection is cleared; without a selected row there
        ' is nothing to show.
        If grid.CurrentRow Is Nothing OrElse grid.SelectedRows.Count = 0 Then Return
        Dim r = CType(grid.CurrentRow.DataBoundItem, DataRowView).Row
        tipoId = CInt(r("id"))
        ' Null columns become "", and any other value goes through Convert.ToString, so an empty
        ' orden_proceso shows as a blank box.
        Dim texto = Function(c As String) If(IsDBNull(r(c)), "", Convert.ToString(r(c)))
        txtCodigo.Text = texto("codigo") : txtNombre.Text = texto("nombre")
        cboGenero.Text = texto("genero") : cboNaturaleza.Text = texto("naturaleza")
        cboModulo.Text = texto("modulo_codigo") : cboProceso.Text = texto("proceso_negocio")
        txtOrden.Text = texto("orden_proceso")
        ' The grid sends the flags as text: only exactly "Si" checks the box, and any other value,
        ' null included, leaves it unchecked.
        chkInventario.Checked = texto("afecta_inventario") = "Si"
        chkCaja.Checked = texto("afecta_caja") = "Si"
        chkContabilidad.Checked = texto("afecta_contabilidad") = "Si"
        chkCuentas.Checked = texto("afecta_cxc_cxp") = "Si"
        chkApartados.Checked = texto("afecta_apartados") = "Si"
        chkReferencia.Checked = texto("requiere_documento_referencia") = "Si"
        chkAutorizacion.Checked = texto("requiere_autorizacion") = "Si"
        chkActivo.Checked = texto("activo") = "Si"
        Try
            gridFolios.DataSource = ClienteApi.ObtenerFoliosTipoDocumento(tipoId)
            ' The status label is cleared only when the folios load; if they fail, the error stays
            ' visible.
            lblEstado.Text = ""
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        ' Only codigo, nombre and genero are required; naturaleza, modulo and proceso may go
        ' blank.
        If txtCodigo.Text.Trim() = "" OrElse txtNombre.Text.Trim() = "" OrElse cboGenero.Text.Trim() = "" Then
            Avisar("El tipo de documento necesita codigo, nombre y genero.", False)
            Return
        End If
        Dim orden As Integer
        ' Orden is optional. A blank box is sent as Nothing, "3" is sent as 3, and "3.5" or "tres"
        ' stops the save.
        If txtOrden.Text.Trim() <> "" AndAlso Not Integer.TryParse(txtOrden.Text.Trim(), orden) Then
            Avisar("El orden en el proceso es un numero entero.", False)
            Return
        End If
        Try
            ' With Id 0 the server creates the type, otherwise it changes that one. The codigo
            ' goes uppercase, so " fac " becomes "FAC". Keeping the returned id means pressing
            ' Guardar again changes the same type instead of adding another.
            tipoId = ClienteApi.GuardarTipoDocumento(New TipoDocumentoGuardarDTO With {
                .Id = tipoId, .Codigo = txtCodigo.Text.Trim().ToUpperInvariant(), .Nombre = txtNombre.Text.Trim(), .Genero = cboGenero.Text.Trim(),
                .Naturaleza = cboNaturaleza.Text.Trim(), .ModuloCodigo = cboModulo.Text.Trim(), .ProcesoNegocio = cboProceso.Text.Trim(),
                .OrdenProceso = If(txtOrden.Text.Trim() = "", CType(Nothing, Integer?), orden),
                .AfectaInventario = chkInventario.Checked, .AfectaCaja = chkCaja.Checked, .AfectaContabilidad = chkContabilidad.Checked,
                .AfectaCxcCxp = chkCuentas.Checked, .AfectaApartados = chkApartados.Checked, .RequiereDocumentoReferencia = chkReferencia.Checked,
                .RequiereAutorizacion = chkAutorizacion.Checked, .Activo = chkActivo.Checked})
            ClienteApi.RegistrarBitacora("GUARDAR", "ven_tipos_documento", tipoId.ToString(), txtCodigo.Text.Trim())
            ' The reload leaves no row selected and does not touch the editor, so the saved values
            ' stay on screen.
            Cargar()
            Avisar("Tipo de documento guardado.", True)
        Catch ex As Exception
            Avisar("No se pudo guardar: " & ex.Message, False)
        End Try
    End Sub

    Private Sub Desactivar(sender As Object, e As EventArgs)
        If tipoId = 0 Then
            Avisar("Elige el tipo de documento que quieres desactivar.", False)
            Return
        End If
        Try
            ' The server deactivates the type; then the action is logged under the same table name
            ' that Guardar uses, and the grid is reloaded.
            ClienteApi.DesactivarTipoDocumento(tipoId)
            ClienteApi.RegistrarBitacora("DESACTIVAR", "ven_tipos_documento", tipoId.ToString(), txtCodigo.Text.Trim())
            Cargar()
            ' Cargar does not refresh the editor, so the Activo box is set by hand to match the
            ' new state.
            chkActivo.Checked = False
            Avisar("Tipo de documento desactivado.", True)
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub Avisar(texto As String, bien As Boolean)
        ' bien = True shows green for a success message; False shows red for an error.
        lblEstado.ForeColor = If(bien, Color.SeaGreen, Color.Firebrick)
        lblEstado.Text = texto
    End Sub
End Class
