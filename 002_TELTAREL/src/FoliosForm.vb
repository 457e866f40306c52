''' <summary>Pantalla de detalle de una serie de folio: corrige el consecutivo o siembra una serie.
''' Desde aqui se regresa al catalogo de series.</summary>
Public Class FoliosForm

    ''' <summary>
    ''' Id of the series to open when the form is created; when it has no value, the form starts
    ''' blank, ready to create a new series.
    ''' </summary>
    Private ReadOnly idInicial As Integer?
    ''' <summary>
    ''' Holds ultimo_folio as last read by CargarSerie. Guardar uses it as the "before" value for an
    ''' existing series, both in the confirmation text and in the log entry.
    ''' </summary>
    Private folioCargado As Long

    ''' <summary>
    ''' The order of calls matters. Construir places the controls, the catalogs fill the combos,
    ''' Limpiar can then select the general caja row, and CargarSerie runs afterwards so its values
    ''' replace the defaults. The theme is applied last, so it reaches every control already built.
    ''' </summary>
    Public Sub New(Optional serieFolioId As Integer? = Nothing)
        idInicial = serieFolioId
        Text = "Serie de folio"
        Width = 1120
        Height = 560
        MinimumSize = New Size(900, 480)
        StartPosition = FormStartPosition.CenterScreen
        Construir()
        CargarTipos()
        CargarSucursales()
        CargarCajas()
        Limpiar()
        If idInicial.HasValue Then CargarSerie(idInicial.Value)
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        ' The hidden txtId holds the id of the loaded series. An empty value means a new series,
        ' and Guardar and MarcarActiva both decide on that basis.
        txtId.Visible = False
        Controls.Add(txtId)

        Dim grupo As New GroupBox With {.Text = "Serie de folio", .Left = 15, .Top = 12, .Width = ClientSize.Width - 30, .Height = 250, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(grupo)

        cboTipo.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(grupo, "Documento", 18, 36, cboTipo, 400, 24, UiHelpers.AnchoLabelEstandar, Nothing)

        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(grupo, "Sucursal", 18, 76, cboSucursal, 400, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        ' Changing the branch rebuilds the caja list, so the caja picked before is lost.
        AddHandler cboSucursal.SelectedIndexChanged, Sub() CargarCajas()

        cboCaja.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(grupo, "Caja", 560, 76, cboCaja, 340, 24, UiHelpers.AnchoLabelEstandar, Nothing)

        UiHelpers.AgregarCampo(grupo, "Serie", 18, 116, txtSerie, 260, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        UiHelpers.AgregarCampo(grupo, "Ultimo folio", 560, 116, txtFolio, 140, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        txtFolio.TextAlign = HorizontalAlignment.Right

        chkActivo.SetBounds(113, 152, 120, 24)
        grupo.Controls.Add(chkActivo)
        grupo.Controls.Add(New Label With {
            .Text = "Deja Caja en ""(General, sin caja)"" para una serie compartida por toda la sucursal." & Environment.NewLine &
                    "La serie estructurada la deriva el sistema al emitir (empresa+sucursal+punto de emision); aqui se corrige un consecutivo o se siembra una serie que falte.",
            .Left = 18,
            .Top = 184,
            .Width = grupo.Width - 40,
            .Height = 48,
            .ForeColor = Color.Gray,
            .Font = New Font(Font.FontFamily, 8),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        })

        lblResumen.SetBounds(18, 274, ClientSize.Width - 40, 40)
        lblResumen.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblResumen.ForeColor = Color.FromArgb(23, 42, 74)
        Controls.Add(lblResumen)

        Dim btnNew As New Button With {.Text = "Nueva serie", .Left = 15, .Top = 326, .Width = 140, .Height = 32}
        Dim btnGuardar As New Button With {.Text = "Guardar", .Left = 165, .Top = 326, .Width = 140, .Height = 32}
        Dim btnActivar As New Button With {.Text = "Marcar como activa", .Left = 315, .Top = 326, .Width = 180, .Height = 32}
        Dim btnVolver As New Button With {.Text = "Volver al catalogo", .Left = 505, .Top = 326, .Width = 170, .Height = 32}
        Controls.AddRange(New Control() {btnNew, btnGuardar, btnActivar, btnVolver})
        AddHandler btnNew.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, AddressOf Guardar
        AddHandler btnActivar.Click, AddressOf MarcarActiva
        AddHandler btnVolver.Click, AddressOf VolverAlCatalogo
    End Sub

    Private Sub VolverAlCatalogo(sender As Object, e As EventArgs)
        ' The parent is read before Close so the catalog opens in the same MDI container this form
        ' was in.
        Dim padre = MdiParent
        Close()
        SesionUI.AbrirFormularioConPermiso("posFolios", New CatalogoFoliosForm, padre)
    End Sub

    Private Sub CargarTipos()
        cboTipo.DataSource = ClienteApi.ObtenerCatalogoGenerico("ven_tipos_documento", True)
        cboTipo.DisplayMember = "nombre"
        cboTipo.ValueMember = "id"
    End Sub

    Private Sub CargarSucursales()
        ' Only the branches the session is allowed to use, matched by their id column, are
        ' offered.
        Dim dt = Sesion.FiltrarSucursalesPermitidas(ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True), "id")
        cboSucursal.DataSource = dt
        cboSucursal.DisplayMember = "nombre"
        cboSucursal.ValueMember = "id"
    End Sub

    ''' <summary>
    ''' Builds a local list whose first row has a DBNull id, standing for no caja. After it come the
    ''' cajas of the selected branch.
    ''' </summary>
    Private Sub CargarCajas()
        Dim dt As New DataTable
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("etiqueta", GetType(String))
        Dim general = dt.NewRow
        general("id") = DBNull.Value
        general("etiqueta") = "(General, sin caja)"
        dt.Rows.Add(general)

        ' While CargarSucursales binds DataSource before setting ValueMember, SelectedValue can
        ' briefly be the row object itself, so the lookup is skipped in that case.
        If cboSucursal.SelectedValue IsNot Nothing AndAlso TypeOf cboSucursal.SelectedValue IsNot DataRowView Then
            Dim valor = CInt(cboSucursal.SelectedValue)
            ' Reads the whole cat_cajas catalog and filters it in memory; for branch 3 the filter
            ' is "sucursal_id=3", sorted by codigo.
            Dim cajas = ClienteApi.ObtenerCatalogoGenerico("cat_cajas", True).Select(String.Format("sucursal_id={0}", valor), "codigo")
            For Each r In cajas
                ' Each label joins code and description, e.g. "C01" and "Mostrador" give "C01 -
                ' Mostrador".
                dt.Rows.Add(r("id"), String.Format("{0} - {1}", r("codigo"), r("descripcion")))
            Next
        End If

        cboCaja.DataSource = dt
        cboCaja.DisplayMember = "etiqueta"
        cboCaja.ValueMember = "id"
    End Sub

    Private Sub CargarSerie(id As Integer)
        ' Fetches the whole folio grid with an empty filter and finds the row by id. If no row is
        ' found, the fields keep whatever they held before.
        Dim rows = ClienteApi.ObtenerGridFolios("").Select("id=" & id)
        If rows.Length = 0 Then
            MessageBox.Show("Esa serie de folio ya no existe o no esta dentro de tu acceso.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim r = rows(0)
        txtId.Text = Convert.ToString(r("id"))
        cboTipo.SelectedValue = CInt(r("tipo_id"))
        cboSucursal.SelectedValue = CInt(r("sucursal_id"))
        ' Called explicitly because reselecting the same branch may not raise
        ' SelectedIndexChanged, which would leave the caja list out of step.
        CargarCajas()
        Dim caja = r("caja_id")
        ' A null caja becomes DBNull, which matches the id of the general row, so that row is
        ' selected.
        cboCaja.SelectedValue = If(caja Is Nothing OrElse IsDBNull(caja), DBNull.Value, caja)
        txtSerie.Text = Convert.ToString(r("serie"))
        txtFolio.Text = Convert.ToString(r("ultimo_folio"))
        folioCargado = Convert.ToInt64(r("ultimo_folio"))
        ' The activo column arrives as text; only "Si" checks the box.
        chkActivo.Checked = Convert.ToString(r("activo")) = "Si"
        Text = "Serie de folio - " & Convert.ToString(r("serie"))
        ' The next folio is the last one plus one, e.g. ultimo_folio 41 shows "proximo folio: 42".
        lblResumen.Text = String.Format("{0}  |  {1} {2}  |  proximo folio: {3}",
                                        Convert.ToString(r("sucursal")),
                                        Convert.ToString(r("tipo_codigo")),
                                        Convert.ToString(r("tipo_documento")),
                                        Convert.ToInt64(r("ultimo_folio")) + 1L)
    End Sub

    Private Function TipoSeleccionado() As DataRowView
        ' Returns Nothing when no type is selected or the item is not a bound row.
        Return TryCast(cboTipo.SelectedItem, DataRowView)
    End Function

    ''' <summary>
    ''' Clears the series fields and the id so the next save creates a record. The document type and
    ''' branch selections are kept.
    ''' </summary>
    Private Sub Limpiar()
        txtId.Clear()
        txtSerie.Clear()
        txtFolio.Text = "0"
        chkActivo.Checked = True
        ' Index 0 is the "(General, sin caja)" row added by CargarCajas.
        If cboCaja.Items.Count > 0 Then cboCaja.SelectedIndex = 0
        lblResumen.Text = ""
        Text = "Serie de folio"
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        ' Uses the same DataRowView check as CargarCajas, so a combo that is still binding is
        ' treated as having no selection.
        If TipoSeleccionado() Is Nothing OrElse cboSucursal.SelectedValue Is Nothing OrElse TypeOf cboSucursal.SelectedValue Is DataRowView Then
            MessageBox.Show("Selecciona tipo de documento y sucursal.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim folio As Long
        ' The folio must parse as a non-negative Long: "0" passes, while "-1" or "abc" are
        ' rejected.
        If Not Long.TryParse(txtFolio.Text.Trim, folio) OrElse folio < 0 Then
            MessageBox.Show("Captura un numero de folio valido.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim tipoId = CInt(TipoSeleccionado()("id"))
        Dim tipoNombre = TipoSeleccionado()("nombre").ToString
        Dim sucursalId = CInt(cboSucursal.SelectedValue)
        Dim sucursalNombre = CType(cboSucursal.SelectedItem, DataRowView)("nombre").ToString
        Dim serie = txtSerie.Text.Trim
        Dim cajaValor = cboCaja.SelectedValue
        Dim cajaNula = cajaValor Is Nothing OrElse IsDBNull(cajaValor)
        Dim esNueva = String.IsNullOrWhiteSpace(txtId.Text)
        ' Looks for a series with the same branch, document type and series text. For a new
        ' series, its UltimoFolio serves as the "before" value.
        Dim enMemoria = ClienteApi.BuscarSerieFolioExistente(sucursalId, tipoId, serie)
        Dim folioActual = If(esNueva, CLng(enMemoria.UltimoFolio), folioCargado)

        ' A match blocks the save when creating, or when it has a different id from the series
        ' being edited. For example, editing id 7 with a match on id 7 continues, but a match on
        ' id 9 stops.
        If enMemoria.Id.HasValue AndAlso (esNueva OrElse enMemoria.Id.Value <> CInt(txtId.Text)) Then
            MessageBox.Show("Ya existe una serie '" & serie & "' para " & tipoNombre & " en " & sucursalNombre & ". Abrela desde el catalogo para editarla en vez de crear una nueva.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim mensaje As String
        If esNueva Then
            mensaje = "Vas a crear la serie '" & serie & "' para " & tipoNombre & " en " & sucursalNombre & ", arrancando en folio " & CStr(folio) & ". ¿Continuar?"
        Else
            mensaje = "Vas a cambiar el consecutivo de la serie '" & serie & "' (" & tipoNombre & " / " & sucursalNombre & ") de " & CStr(folioActual) & " a " & CStr(folio) & ". ¿Continuar?"
        End If
        ' No is the default button, so pressing Enter does not confirm the change.
        If MessageBox.Show(mensaje, "Precaucion", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return

        ' Id 0 marks a new record. A CajaId of Nothing means a series shared by the whole branch.
        Dim guardar As New SerieFolioGuardarDTO With {
            .Id = If(esNueva, 0, CInt(txtId.Text)),
            .SucursalId = sucursalId,
            .TipoDocumentoId = tipoId,
            .CajaId = If(cajaNula, CType(Nothing, Integer?), CInt(cajaValor)),
            .Serie = serie,
            .UltimoFolio = folio,
            .Activo = chkActivo.Checked
        }
        ' The id returned by the save is written back, so further saves edit this record and the
        ' log entry gets its id.
        txtId.Text = ClienteApi.GuardarSerieFolio(guardar).ToString
        ' The log records the action together with the before and after values, e.g. "41 -> 50".
        ClienteApi.RegistrarBitacora(If(esNueva, "CREAR_SERIE_FOLIO", "CORREGIR_FOLIO"), "documentos_folios", txtId.Text, tipoNombre & " (" & sucursalNombre & ", serie '" & serie & "'): " & CStr(folioActual) & " -> " & CStr(folio))
        MessageBox.Show("Serie de folio guardada.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' Reloading from the grid refreshes folioCargado, the title and the summary with the saved
        ' data.
        CargarSerie(CInt(txtId.Text))
    End Sub

    Private Sub MarcarActiva(sender As Object, e As EventArgs)
        ' Activation works only on a series that is already loaded; only its id is sent, and the
        ' form is then reloaded from the grid.
        If String.IsNullOrWhiteSpace(txtId.Text) Then
            MessageBox.Show("Abre una serie desde el catalogo primero.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim id = CInt(txtId.Text)
        ClienteApi.MarcarSerieFolioActiva(id)
        chkActivo.Checked = True
        ClienteApi.RegistrarBitacora("ACTIVAR_SERIE_FOLIO", "documentos_folios", id, "Serie marcada como activa (" & txtSerie.Text & ")")
        CargarSerie(id)
    End Sub

End Class
