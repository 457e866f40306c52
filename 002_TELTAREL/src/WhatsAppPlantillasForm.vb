' Lists the WhatsApp templates and edits one at a time in the side panel. Cargar fetches the list
' and fills the grid in the same order, so a row's index is also its index in plantillas. Elegir
' passes the selected template to Mostrar, which makes it `actual` and copies its fields into the
' editor. Guardar checks the editor, writes it back into `actual`, posts it, reloads, and shows
' the saved template again by the id that came back. Adoptar sends `actual`'s id to take the
' factory update and then reloads the list.
Imports WhatsAppPlantillasPos

''' <summary>
''' Catalogo de plantillas de WhatsApp de la empresa (las de fabrica y las propias): la lista sale de
''' GET /api/whatsapp/plantillas; elegir una la pone en el editor y Guardar la da de alta o la cambia en
''' POST /api/whatsapp/plantillas (una de fabrica se guarda como plantilla propia). Si la fabrica trae
''' una version nueva de una plantilla editada aqui, "Adoptar la de fabrica" la toma.
''' </summary>
Public Class WhatsAppPlantillasForm
    Inherits Form

    ''' <summary>
    ''' Rows are never sorted or added by the user, so row index i always matches plantillas(i).
    ''' </summary>
    Private ReadOnly grid As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False, .AutoGenerateColumns = False}
    Private ReadOnly txtCodigo As New TextBox
    Private ReadOnly txtNombre As New TextBox
    Private ReadOnly txtNombreMeta As New TextBox
    Private ReadOnly txtIdioma As New TextBox
    Private ReadOnly cboCategoria As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboEncabezado As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtEncabezado As New TextBox
    Private ReadOnly txtCuerpo As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Vertical}
    Private ReadOnly txtPie As New TextBox
    Private ReadOnly txtVariables As New TextBox
    Private ReadOnly chkActiva As New CheckBox With {.Text = "Activa", .Checked = True}
    Private ReadOnly btnAdoptar As New Button With {.Text = "Adoptar la de fabrica", .Enabled = False}
    Private ReadOnly lblEstado As New Label With {.AutoSize = False}

    ''' <summary>
    ''' This list is in the same order as the grid rows, and Elegir indexes it by row number.
    ''' </summary>
    Private plantillas As New List(Of PlantillaDTO)
    ''' <summary>
    ''' This is the template shown in the editor; Guardar writes into this object, so editing an
    ''' existing one changes the instance held in plantillas.
    ''' </summary>
    Private actual As PlantillaDTO

    Public Sub New()
        Text = "TELTAREL - Plantillas de WhatsApp"
        StartPosition = FormStartPosition.CenterScreen
        Size = New Size(1200, 700)

        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Nombre", .HeaderText = "Nombre", .Width = 200})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Categoria", .HeaderText = "Categoria", .Width = 90})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Estado", .HeaderText = "Estado Meta", .Width = 100})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Origen", .HeaderText = "Origen", .Width = 80})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Activa", .HeaderText = "Activa", .Width = 60})
        grid.SetBounds(20, 20, 560, 620)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
        Dim datos As New GroupBox With {.Text = "Plantilla", .Left = 600, .Top = 14, .Width = 570, .Height = 520}
        UiHelpers.AgregarCampo(datos, "Codigo", 12, 30, txtCodigo, 200)
        UiHelpers.AgregarCampo(datos, "Nombre", 12, 62, txtNombre, 400)
        UiHelpers.AgregarCampo(datos, "Nombre en Meta", 12, 94, txtNombreMeta, 250)
        UiHelpers.AgregarCampo(datos, "Idioma", 12, 126, txtIdioma, 80)
        UiHelpers.AgregarCampo(datos, "Categoria", 12, 158, cboCategoria, 180)
        UiHelpers.AgregarCampo(datos, "Encabezado", 12, 190, cboEncabezado, 120)
        UiHelpers.AgregarCampo(datos, "Texto encabezado", 12, 222, txtEncabezado, 400)
        UiHelpers.AgregarCampo(datos, "Cuerpo", 12, 254, txtCuerpo, 400, 140)
        UiHelpers.AgregarCampo(datos, "Pie", 12, 406, txtPie, 400)
        UiHelpers.AgregarCampo(datos, "Variables (,)", 12, 438, txtVariables, 400)
        chkActiva.SetBounds(140, 472, 100, 24)
        datos.Controls.Add(chkActiva)
        cboCategoria.Items.AddRange({"UTILITY", "MARKETING", "AUTHENTICATION"})
        cboEncabezado.Items.AddRange({"NINGUNO", "TEXT"})
        Dim btnNuevo As New Button With {.Text = "Nueva", .Left = 600, .Top = 544, .Width = 120, .Height = 34}
        Dim btnGuardar As New Button With {.Text = "Guardar", .Left = 730, .Top = 544, .Width = 120, .Height = 34}
        btnAdoptar.SetBounds(860, 544, 180, 34)
        lblEstado.SetBounds(600, 586, 570, 60)
        Controls.AddRange({grid, datos, btnNuevo, btnGuardar, btnAdoptar, lblEstado})
        ' "Nueva" starts from an empty DTO, so the next Guardar creates a template instead of
        ' changing the selected one.
        AddHandler btnNuevo.Click, Sub() Mostrar(New PlantillaDTO())
        AddHandler btnGuardar.Click, AddressOf Guardar
        AddHandler btnAdoptar.Click, AddressOf Adoptar
        AddHandler grid.SelectionChanged, AddressOf Elegir

        ' An empty template is shown first so that `actual` is set even before any row is picked
        ' or if loading fails.
        Mostrar(New PlantillaDTO())
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Cargar()
        Try
            plantillas = If(ClienteApi.ObtenerPlantillasWhatsApp(), New List(Of PlantillaDTO)())
            ' The handler is detached while rows are rebuilt, so clearing, adding and
            ' ClearSelection do not call Elegir and overwrite the editor.
            RemoveHandler grid.SelectionChanged, AddressOf Elegir
            grid.Rows.Clear()
            For Each p In plantillas
                grid.Rows.Add(p.Nombre, p.Categoria, p.EstadoMeta, If(p.EmpresaId.HasValue, "Propia", "Fabrica"), If(p.Activa, "Si", "No"))
            Next
            ' Without this, the grid would select the first row and nothing in the editor would
            ' say so.
            grid.ClearSelection()
            AddHandler grid.SelectionChanged, AddressOf Elegir
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub Elegir(sender As Object, e As EventArgs)
        ' With no selection, for example right after a reload, the editor keeps what it shows.
        If grid.SelectedRows.Count = 0 Then Return
        Dim i = grid.SelectedRows(0).Index
        ' The bounds check guards against a row index past the end of plantillas.
        If i >= 0 AndAlso i < plantillas.Count Then Mostrar(plantillas(i))
    End Sub

    Private Sub Mostrar(p As PlantillaDTO)
        actual = p
        txtCodigo.Text = p.Codigo
        txtNombre.Text = p.Nombre
        txtNombreMeta.Text = p.NombreMeta
        txtIdioma.Text = p.Idioma
        ' A category or header type that is not among the items falls back to UTILITY and NINGUNO,
        ' so the DropDownList never ends up with no selection.
        cboCategoria.SelectedItem = If(cboCategoria.Items.Contains(p.Categoria), p.Categoria, "UTILITY")
        cboEncabezado.SelectedItem = If(cboEncabezado.Items.Contains(p.EncabezadoTipo), p.EncabezadoTipo, "NINGUNO")
        txtEncabezado.Text = p.EncabezadoTexto
        txtCuerpo.Text = p.Cuerpo
        txtPie.Text = p.Pie
        ' Nothing becomes an empty list; ["cliente", "total"] shows as "cliente, total".
        txtVariables.Text = String.Join(", ", If(p.Variables, New List(Of String)()))
        chkActiva.Checked = p.Activa
        ' Adopting is only offered for a template that is already saved (Id > 0) and has a newer
        ' factory version waiting.
        btnAdoptar.Enabled = p.Id > 0 AndAlso p.ActualizacionDisponible > 0
        Avisar(If(p.ActualizacionDisponible > 0, $"Hay una version de fabrica nueva ({p.ActualizacionDisponible}) de esta plantilla.", ""), True)
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        ' The text "cliente, , total " gives ["cliente", "total"]; blank pieces are dropped before
        ' the placeholders are numbered.
        Dim variables = txtVariables.Text.Split(","c).Select(Function(v) v.Trim()).Where(Function(v) v <> "").ToList()
        If txtNombre.Text.Trim() = "" OrElse txtCuerpo.Text.Trim() = "" Then
            Avisar("La plantilla necesita nombre y cuerpo.", False)
            Return
        End If
        ' Variable n needs a {{n}} in the body, so two variables require {{1}} and {{2}};
        ' placeholders beyond the number of variables are not checked.
        For n = 1 To variables.Count
            If Not txtCuerpo.Text.Contains("{{" & n & "}}") Then
                ' The doubled braces in the interpolated string print "{{2}}" for n = 2.
                Avisar($"El cuerpo no tiene el lugar {{{{{n}}}}} de la variable '{variables(n - 1)}'.", False)
                Return
            End If
        Next
        actual.Codigo = txtCodigo.Text.Trim()
        actual.Nombre = txtNombre.Text.Trim()
        actual.NombreMeta = txtNombreMeta.Text.Trim()
        actual.Idioma = txtIdioma.Text.Trim()
        actual.Categoria = CStr(cboCategoria.SelectedItem)
        actual.EncabezadoTipo = CStr(cboEncabezado.SelectedItem)
        actual.EncabezadoTexto = txtEncabezado.Text.Trim()
        actual.Cuerpo = txtCuerpo.Text.Trim()
        actual.Pie = txtPie.Text.Trim()
        actual.Variables = variables
        actual.Activa = chkActiva.Checked
        Try
            ' The id returned is the server's id for the saved template, and it is used below to
            ' find the template in the reloaded list.
            Dim id = ClienteApi.GuardarPlantillaWhatsApp(actual)
            Cargar()
            ' If the id is not in the reloaded list, the editor keeps the values just typed.
            Dim guardada = plantillas.FirstOrDefault(Function(p) p.Id = id)
            If guardada IsNot Nothing Then Mostrar(guardada)
            Avisar("Plantilla guardada.", True)
        Catch ex As Exception
            Avisar("No se pudo guardar: " & ex.Message, False)
        End Try
    End Sub

    Private Sub Adoptar(sender As Object, e As EventArgs)
        Try
            ' This sends the id of the template in the editor, which Mostrar only allows when that
            ' id is greater than zero.
            Dim r = ClienteApi.AdoptarPlantillaDeFabricaWhatsApp(actual.Id)
            Cargar()
            Avisar(If(r?.Mensaje, ""), r IsNot Nothing AndAlso r.Exito)
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub Avisar(texto As String, bien As Boolean)
        ' Green means success or information, and red means an error or a rule the input failed.
        lblEstado.ForeColor = If(bien, Color.SeaGreen, Color.Firebrick)
        lblEstado.Text = texto
    End Sub
End Class
