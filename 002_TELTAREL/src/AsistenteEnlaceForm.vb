' A Windows Forms dialog that creates or edits an inter-company link rule and saves it as an
' EnlaceEmpresaDTO. The constructor builds the controls, loads the catalogs through ClienteApi,
' applies an existing DTO if one is given, and only then clears the `cargando` flag so change
' handlers start rebuilding the sentence preview. The destination company comes either from the
' company selector or from cboOtraEmpresa (a company in another schema). EsquemaDestino,
' EmpresaDestinoId and EmpresaDestinoTexto decide which source wins, and RecargarDestino reloads
' the destination catalogs in that schema. Guardar checks the required ids, sends the DTO and
' closes with OK only if the call succeeds.
Imports TELTAREL.Core.Modelos

''' <summary>
''' Alta de un enlace entre empresas, construido para que sea autoexplicativo. Es DTO
''' contra DTO. Los catálogos se traen por API: documentos, contrapartes, almacenes
''' y las otras empresas de la instalación.
'''
''' El texto de la regla se arma solo ("Cuando X emita Y a Z → genera en W un V
''' a nombre de S").
''' </summary>
Public Class AsistenteEnlaceForm
    Inherits Form

    ''' <summary>
    ''' Nothing when creating a link; otherwise its Id is copied into the saved DTO, and a new link
    ''' is sent with Id 0.
    ''' </summary>
    Private ReadOnly original As EnlaceEmpresaDTO
    Private ReadOnly txtNombre As New TextBox()
    Private ReadOnly selEmpresaOrigen As New SelectorEmpresa(False)
    Private ReadOnly cboTipoOrigen As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboContraparteOrigen As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly selEmpresaDestino As New SelectorEmpresa(False)
    Private ReadOnly cboOtraEmpresa As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboTipoDestino As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboContraparteDestino As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboAlmacenDestino As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboModo As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly chkActivo As New CheckBox() With {.Text = "Activo", .Checked = True}
    Private ReadOnly lblFrase As New Label() With {.Font = New Font("Segoe UI", 11.0!, FontStyle.Bold), .AutoSize = False}
    Private ReadOnly lblAviso As New Label() With {.ForeColor = Color.DimGray, .AutoSize = False}
    Private ReadOnly btnGuardar As New Button() With {.Text = "Guardar enlace"}
    Private ReadOnly btnCancelar As New Button() With {.Text = "Cancelar"}
    Private grpGenera As GroupBox
    ''' <summary>
    ''' While True, Actualizar returns at once and the cboOtraEmpresa handler skips its reload, so
    ''' filling combos and applying a DTO do not trigger repeated catalog calls.
    ''' </summary>
    Private cargando As Boolean = True

    Public Sub New(enlace As EnlaceEmpresaDTO)
        original = enlace
        Text = If(enlace Is Nothing, "Nuevo enlace entre empresas", "Editar enlace entre empresas")
        Width = 1120 : Height = 700 : MinimumSize = New Size(1000, 640)
        StartPosition = FormStartPosition.CenterScreen

        ' Order matters: handlers and controls must exist before catalogs fill them, Aplicar
        ' selects by id and so needs the catalogs loaded, and Actualizar is called explicitly
        ' because its handler calls were suppressed during loading.
        Construir()
        CargarCatalogos()
        If enlace IsNot Nothing Then Aplicar(enlace)
        cargando = False
        Actualizar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim grpOrigen As New GroupBox() With {.Text = "1. Qué documento dispara el enlace", .Left = 16, .Top = 12, .Width = 1070, .Height = 150, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(grpOrigen)
        selEmpresaOrigen.Colocar(Me, grpOrigen, "Empresa", 16, 32, 350, 95)
        UiHelpers.AgregarCampo(grpOrigen, "Documento", 16, 68, cboTipoOrigen, 380, 24, UiHelpers.AnchoLabelEstandar)
        UiHelpers.AgregarCampo(grpOrigen, "Al cliente", 520, 32, cboContraparteOrigen, 380, 24, UiHelpers.AnchoLabelEstandar)
        grpOrigen.Controls.Add(New Label() With {.Text = "Vacío = cualquier cliente dispara la regla. Con un cliente, sólo los documentos que van a él.", .Left = 525, .Top = 70, .Width = 500, .ForeColor = Color.DimGray})

        grpGenera = New GroupBox() With {.Text = "2. Qué se genera del otro lado", .Left = 16, .Top = 172, .Width = 1070, .Height = 190, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(grpGenera)
        selEmpresaDestino.Colocar(Me, grpGenera, "Empresa", 16, 32, 350, 95)
        UiHelpers.AgregarCampo(grpGenera, "Documento", 16, 68, cboTipoDestino, 380, 24, UiHelpers.AnchoLabelEstandar)
        UiHelpers.AgregarCampo(grpGenera, "Almacen", 16, 104, cboAlmacenDestino, 380, 24, UiHelpers.AnchoLabelEstandar)
        UiHelpers.AgregarCampo(grpGenera, "Otra empresa", 16, 140, cboOtraEmpresa, 380, 24, UiHelpers.AnchoLabelEstandar)
        UiHelpers.AgregarCampo(grpGenera, "A nombre de", 520, 32, cboContraparteDestino, 380, 24, UiHelpers.AnchoLabelEstandar)
        UiHelpers.AgregarCampo(grpGenera, "Modo", 520, 68, cboModo, 380, 24, UiHelpers.AnchoLabelEstandar)
        grpGenera.Controls.Add(New Label() With {.Text = "Almacén vacío = el primero de la empresa destino.", .Left = 520, .Top = 106, .Width = 400, .ForeColor = Color.DimGray})
        ' The Name is what lets CargarCatalogos find and hide this note when no other-schema
        ' companies exist.
        grpGenera.Controls.Add(New Label() With {.Name = "lblOtraEmpresaNota", .Text = "Una empresa de OTRO esquema de esta instalación (traspasos entre empresas).", .Left = 520, .Top = 142, .Width = 520, .ForeColor = Color.DimGray})

        Dim grpRegla As New GroupBox() With {.Text = "3. La regla, en palabras", .Left = 16, .Top = 372, .Width = 1070, .Height = 190, .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(grpRegla)
        UiHelpers.AgregarCampo(grpRegla, "Nombre", 16, 30, txtNombre, 380, 24, UiHelpers.AnchoLabelEstandar)
        lblFrase.SetBounds(16, 66, 1030, 60)
        grpRegla.Controls.Add(lblFrase)
        lblAviso.SetBounds(16, 128, 1030, 44)
        grpRegla.Controls.Add(lblAviso)
        chkActivo.SetBounds(520, 32, 100, 24)
        grpRegla.Controls.Add(chkActivo)

        btnGuardar.SetBounds(16, 578, 170, 38)
        btnCancelar.SetBounds(196, 578, 120, 38)
        For Each b In {btnGuardar, btnCancelar}
            b.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
            Controls.Add(b)
        Next
        ' Saving does not close the dialog by itself; Guardar closes it only after a successful
        ' API call.
        AddHandler btnGuardar.Click, Sub() Guardar()
        AddHandler btnCancelar.Click, Sub()
                                          DialogResult = DialogResult.Cancel
                                          Close()
                                      End Sub
        CancelButton = btnCancelar

        ' The item order is a contract: indexes 0, 1 and 2 map to BORRADOR, APLICADO and AVISO in
        ' Aplicar, Actualizar and Guardar.
        cboModo.Items.AddRange({"BORRADOR - queda pendiente y alguien lo genera", "APLICADO - se genera solo, sin revisión", "AVISO - sólo se anuncia, no se genera nada"})
        cboModo.SelectedIndex = 0

        ' cboOtraEmpresa is left out here because it has its own handler that also reloads
        ' destination catalogs.
        For Each combo In {cboTipoOrigen, cboContraparteOrigen, cboTipoDestino, cboContraparteDestino, cboAlmacenDestino, cboModo}
            AddHandler combo.SelectedIndexChanged, Sub() Actualizar()
        Next
        AddHandler selEmpresaOrigen.Cambio, Sub()
                                                ' The origin side is always in the current schema
                                                ' (""), and its client list gets a "(cualquiera)"
                                                ' entry because an empty origin client means any
                                                ' client.
                                                RecargarContraparte(selEmpresaOrigen.EmpresaId, "", cboContraparteOrigen, True, True)
                                                Actualizar()
                                            End Sub
        AddHandler selEmpresaDestino.Cambio, Sub()
                                                 ' Resetting the other-schema combo fires its own
                                                 ' handler, which reloads the destination, so the
                                                 ' reload is not repeated here.
                                                 If cboOtraEmpresa.SelectedIndex > 0 Then
                                                     cboOtraEmpresa.SelectedIndex = 0 ' elegir una acá limpia la otra; el cambio dispara la recarga
                                                 Else
                                                     RecargarDestino()
                                                 End If
                                                 Actualizar()
                                             End Sub
        AddHandler cboOtraEmpresa.SelectedIndexChanged, Sub()
                                                            ' In this single-line If, both the reload and
                                                            ' Actualizar are skipped while loading.
                                                            If Not cargando Then RecargarDestino() : Actualizar()
                                                        End Sub
    End Sub

    Private Sub CargarCatalogos()
        Try
            ' An empty schema asks for the current schema's document types; neither list has an
            ' empty entry because both document types are required.
            Poblar(cboTipoOrigen, ClienteApi.ObtenerTiposDocumentoParaEnlace(""), False)
            Poblar(cboTipoDestino, ClienteApi.ObtenerTiposDocumentoParaEnlace(""), False)
            Dim otras = ClienteApi.ObtenerOtrasEmpresasParaEnlace()
            ' The Id 0 sentinel at index 0 means "use the selector above"; EsquemaDestino and
            ' EmpresaDestinoId treat any Id <= 0 that way.
            Dim lista As New List(Of OpcionEnlaceDTO) From {New OpcionEnlaceDTO() With {.Id = 0, .Texto = "(ninguna: la empresa de arriba)"}}
            lista.AddRange(otras)
            cboOtraEmpresa.DisplayMember = "Texto"
            ' No ValueMember is set, so this combo is read through SelectedItem rather than
            ' SelectedValue.
            cboOtraEmpresa.DataSource = lista
            cboOtraEmpresa.SelectedIndex = 0
            ' With no other companies, the combo is hidden together with any label whose text
            ' starts with "Otra empresa" and the named note.
            If otras.Count = 0 Then
                cboOtraEmpresa.Visible = False
                For Each ctl As Control In grpGenera.Controls
                    If TypeOf ctl Is Label AndAlso (ctl.Text.StartsWith("Otra empresa") _
                                                    OrElse ctl.Name = "lblOtraEmpresaNota") Then ctl.Visible = False
                Next
            End If
        Catch ex As Exception
            ' A failure here leaves the remaining combos unfilled, but the form still opens.
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a fresh list each time, with an optional Id 0 "(cualquiera)" first, and binds Texto
    ''' for display and Id as value. An empty list with no empty entry leaves nothing selected, so
    ''' ValorDe gives 0 and TextoDe gives "...".
    ''' </summary>
    Private Shared Sub Poblar(cbo As ComboBox, opciones As List(Of OpcionEnlaceDTO), permitirVacio As Boolean)
        Dim lista As New List(Of OpcionEnlaceDTO)
        If permitirVacio Then lista.Add(New OpcionEnlaceDTO() With {.Id = 0, .Texto = "(cualquiera)"})
        lista.AddRange(opciones)
        cbo.DisplayMember = "Texto"
        cbo.ValueMember = "Id"
        cbo.DataSource = lista
        If lista.Count > 0 Then cbo.SelectedIndex = 0
    End Sub

    ' ─── Destino: puede ser otra empresa de ESTA instalación (normal) o de
    ' OTRO esquema (traspaso entre empresas). Los catálogos de contraparte y
    ' almacén se piden en el esquema de la empresa elegida.

    Private Function EsquemaDestino() As String
        Dim op = TryCast(cboOtraEmpresa.SelectedItem, OpcionEnlaceDTO)
        ' An empty result tells the ClienteApi catalog calls to use the current schema.
        Return If(op Is Nothing OrElse op.Id <= 0, "", op.Esquema)
    End Function

    Private Function EmpresaDestinoId() As Integer
        Dim op = TryCast(cboOtraEmpresa.SelectedItem, OpcionEnlaceDTO)
        ' An other-schema company wins over the selector: with an entry of Id 7 chosen, this
        ' returns 7 even if the selector holds 3.
        Return If(op IsNot Nothing AndAlso op.Id > 0, op.Id, selEmpresaDestino.EmpresaId)
    End Function

    Private Function EmpresaDestinoTexto() As String
        Dim op = TryCast(cboOtraEmpresa.SelectedItem, OpcionEnlaceDTO)
        Return If(op IsNot Nothing AndAlso op.Id > 0, op.Texto, selEmpresaDestino.Caja.Text)
    End Function

    Private Sub RecargarContraparte(empresaId As Integer, esquema As String, cboContraparte As ComboBox, esCliente As Boolean, permitirVacio As Boolean)
        ' A non-positive company loads nothing, so the combo keeps its previous contents.
        If empresaId <= 0 Then Exit Sub
        Try
            Poblar(cboContraparte, ClienteApi.ObtenerContrapartesParaEnlace(empresaId, esCliente, esquema), permitirVacio)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub RecargarDestino()
        Dim esquema = EsquemaDestino()
        ' Each catalog has its own Try so that one failing call does not stop the other
        ' destination lists from loading.
        Try : Poblar(cboTipoDestino, ClienteApi.ObtenerTiposDocumentoParaEnlace(esquema), False) : Catch ex As Exception : MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : End Try
        Dim emp = EmpresaDestinoId()
        ' Without a destination company, the contraparte and almacén combos keep whatever they
        ' held before.
        If emp > 0 Then
            ' The destination counterparty is loaded with esCliente False and no empty entry,
            ' because Guardar requires a positive ContraparteDestinoId.
            RecargarContraparte(emp, esquema, cboContraparteDestino, False, False)
            ' The empty entry here (Id 0) is saved as Nothing, which the form explains as "the
            ' first warehouse of the destination company".
            Try : Poblar(cboAlmacenDestino, ClienteApi.ObtenerAlmacenesParaEnlace(emp, esquema), True) : Catch ex As Exception : MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : End Try
        End If
    End Sub

    Private Shared Function ValorDe(cbo As ComboBox) As Integer
        ' A missing selection, a DataRowView value and the Id 0 sentinels all yield 0, so callers
        ' treat 0 as "nothing chosen".
        Return If(cbo.SelectedValue Is Nothing OrElse TypeOf cbo.SelectedValue Is DataRowView, 0, Convert.ToInt32(cbo.SelectedValue))
    End Function

    Private Shared Sub Seleccionar(cbo As ComboBox, id As Integer)
        ' Linear search by Id; if no item matches, the selection stays as Poblar left it, usually
        ' the first item.
        For i = 0 To cbo.Items.Count - 1
            Dim op = TryCast(cbo.Items(i), OpcionEnlaceDTO)
            If op IsNot Nothing AndAlso op.Id = id Then
                cbo.SelectedIndex = i
                Return
            End If
        Next
    End Sub

    ' ─── Entrada/salida contra el DTO ───

    Private Sub Aplicar(e As EnlaceEmpresaDTO)
        txtNombre.Text = e.Nombre
        ' The origin company is set before its clients are reloaded, and the reload must come
        ' before the saved client is selected.
        selEmpresaOrigen.Fijar(e.EmpresaOrigenId)
        Seleccionar(cboTipoOrigen, e.TipoDocumentoOrigenId)
        RecargarContraparte(e.EmpresaOrigenId, "", cboContraparteOrigen, True, True)
        ' A null origin client becomes 0, which selects the "(cualquiera)" entry.
        Seleccionar(cboContraparteOrigen, If(e.ContraparteOrigenId.HasValue, e.ContraparteOrigenId.Value, 0))
        ' Destino: si el enlace es cross-esquema, se reabre apuntándolo ahí.
        If Not String.IsNullOrWhiteSpace(e.EsquemaDestino) Then
            ' Entries are matched by schema only, case-insensitively; the loop does not stop, so
            ' the last matching entry wins, and with no match the sentinel stays selected.
            For i = 0 To cboOtraEmpresa.Items.Count - 1
                Dim op = TryCast(cboOtraEmpresa.Items(i), OpcionEnlaceDTO)
                If op IsNot Nothing AndAlso String.Equals(op.Esquema, e.EsquemaDestino, StringComparison.OrdinalIgnoreCase) Then cboOtraEmpresa.SelectedIndex = i
            Next
        Else
            selEmpresaDestino.Fijar(e.EmpresaDestinoId)
        End If
        ' Called explicitly because `cargando` suppresses the handlers; it must run before the
        ' destination ids below can be found in their lists.
        RecargarDestino()
        Seleccionar(cboTipoDestino, e.TipoDocumentoDestinoId)
        Seleccionar(cboContraparteDestino, e.ContraparteDestinoId)
        Seleccionar(cboAlmacenDestino, If(e.AlmacenDestinoId.HasValue, e.AlmacenDestinoId.Value, 0))
        ' Any Modo other than APLICADO or AVISO falls back to index 0, BORRADOR.
        cboModo.SelectedIndex = If(e.Modo = "APLICADO", 1, If(e.Modo = "AVISO", 2, 0))
        chkActivo.Checked = e.Activo
    End Sub

    Private Sub Actualizar()
        If cargando Then Exit Sub
        Dim empOrig = selEmpresaOrigen.Caja.Text
        Dim docOrig = TextoDe(cboTipoOrigen)
        Dim cliOrig = TextoDe(cboContraparteOrigen)
        Dim empDest = EmpresaDestinoTexto()
        Dim docDest = TextoDe(cboTipoDestino)
        Dim contra = TextoDe(cboContraparteDestino)

        ' Unselected combos show "..." in the sentence, for example "Cuando A emita ... a
        ' (cualquiera)" when no origin document type is chosen.
        lblFrase.Text = "Cuando " & empOrig & " emita " & docOrig & " a " & cliOrig & Environment.NewLine &
                        "   →   genera en " & empDest & " un " & docDest & " a nombre de " & contra & "."

        Dim errores As New List(Of String)
        ' Sólo tiene sentido la restricción de "misma empresa" dentro del mismo
        ' esquema; entre empresas distintas (cross) es el caso normal.
        If EsquemaDestino() = "" AndAlso selEmpresaOrigen.HayEmpresa AndAlso selEmpresaOrigen.EmpresaId = selEmpresaDestino.EmpresaId Then
            ' Only checked when no other-schema company is chosen and the origin has a company; it
            ' compares the two selector ids.
            errores.Add("El origen y el destino son la MISMA empresa: eso generaría un documento espejo en la misma contabilidad.")
        End If
        ' Entries in this list only turn the label red and replace the notice; Guardar does not
        ' read them, so saving is still possible.
        If cboModo.SelectedIndex = 1 Then errores.Add("Modo APLICADO: el documento entra al inventario y al CxP de la empresa destino sin que nadie lo revise.")
        Dim avisoTex As String = If(EsquemaDestino() <> "",
            "Otra empresa de la instalación: los artículos y sus unidades se buscan por su CÓDIGO allá; lo que no exista queda señalado.",
            "Los efectos (inventario, CxC/CxP, caja) los pone el tipo de documento destino, igual que si alguien lo capturara a mano.")
        lblAviso.ForeColor = If(errores.Count > 0, Color.Firebrick, Color.DimGray)
        ' When there are errors, they replace the schema-dependent notice entirely.
        lblAviso.Text = If(errores.Count > 0, String.Join(Environment.NewLine, errores), avisoTex)
    End Sub

    Private Shared Function TextoDe(cbo As ComboBox) As String
        Dim op = TryCast(cbo.SelectedItem, OpcionEnlaceDTO)
        Return If(op Is Nothing, "...", op.Texto)
    End Function

    Private Sub Guardar()
        ' A 0 from the origin client or the warehouse is stored as Nothing rather than as 0.
        Dim contraOrig As Integer = ValorDe(cboContraparteOrigen)
        Dim almaDest As Integer = ValorDe(cboAlmacenDestino)
        Dim dto As New EnlaceEmpresaDTO() With {
            .Id = If(original Is Nothing, 0, original.Id),
            .Nombre = txtNombre.Text.Trim(),
            .EmpresaOrigenId = selEmpresaOrigen.EmpresaId,
            .TipoDocumentoOrigenId = ValorDe(cboTipoOrigen),
            .ContraparteOrigenId = If(contraOrig > 0, CType(contraOrig, Integer?), Nothing),
            .EmpresaDestinoId = EmpresaDestinoId(),
            .EsquemaDestino = EsquemaDestino(),
            .TipoDocumentoDestinoId = ValorDe(cboTipoDestino),
            .ContraparteDestinoId = ValorDe(cboContraparteDestino),
            .AlmacenDestinoId = If(almaDest > 0, CType(almaDest, Integer?), Nothing),
            .Modo = If(cboModo.SelectedIndex = 1, "APLICADO", If(cboModo.SelectedIndex = 2, "AVISO", "BORRADOR")),
            .Activo = chkActivo.Checked
        }
        ' Origin client and warehouse are optional; every other id must be positive, and the form
        ' stays open if one is missing.
        If dto.EmpresaOrigenId <= 0 OrElse dto.TipoDocumentoOrigenId <= 0 OrElse dto.EmpresaDestinoId <= 0 OrElse dto.TipoDocumentoDestinoId <= 0 OrElse dto.ContraparteDestinoId <= 0 Then
            MessageBox.Show("Faltan datos: empresa y documento de los dos lados, y el proveedor a nombre de quien se genera.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' The default name is built only after validation passes; origin "A" and destination "B"
        ' give "A -> B".
        If String.IsNullOrWhiteSpace(dto.Nombre) Then dto.Nombre = selEmpresaOrigen.Caja.Text & " -> " & EmpresaDestinoTexto()
        Try
            ' If the call throws, the dialog stays open with the entered data so the user can
            ' retry.
            ClienteApi.GuardarEnlaceEmpresa(dto)
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class
