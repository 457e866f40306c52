''' <summary>
''' Catalogo de empresas: la lista sale de /api/empresas/grid; elegir una trae su detalle, sus cinco
''' impuestos y los nombres de sus listas de precio. Guardar da de alta (sin id; la empresa nueva
''' clona los catalogos del maestro) o cambia la empresa en /api/empresas/guardar; Desactivar la da
''' de baja en /api/empresas/{id}/desactivar. Las secciones ocultas del corte se conservan.
''' </summary>
Public Class EmpresasForm
    Inherits Form
    Implements IFormAltaRapida

    ''' <summary>La ultima empresa guardada aqui (0 = ninguna): el alta rapida de otro catalogo la deja elegida.</summary>
    Public ReadOnly Property IdGuardado As Integer Implements IFormAltaRapida.IdGuardado

    ''' <summary>
    ''' Read-only and single-row, so SelectionChanged always refers to one company, read from
    ''' CurrentRow.
    ''' </summary>
    Private ReadOnly grid As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}
    ''' <summary>
    ''' Sixteen data fields, in the same order as the campos array that lays them out and the list
    ''' that Limpiar clears.
    ''' </summary>
    Private ReadOnly txtCodigo As New TextBox, txtNombre As New TextBox, txtNombreFiscal As New TextBox, txtRfc As New TextBox
    Private ReadOnly txtRegimen As New TextBox, txtRepresentante As New TextBox, txtDireccion As New TextBox, txtCp As New TextBox
    Private ReadOnly txtCiudad As New TextBox, txtEstado As New TextBox, txtTelefono As New TextBox, txtTelefono2 As New TextBox
    Private ReadOnly txtCelular As New TextBox, txtWeb As New TextBox, txtCorreo As New TextBox, txtLimiteCaja As New TextBox
    Private ReadOnly chkActivo As New CheckBox With {.Text = "Activa", .Checked = True, .AutoSize = True}
    Private ReadOnly chkSinExistencia As New CheckBox With {.Text = "Vende sin existencia", .AutoSize = True}
    Private ReadOnly chkInsumo As New CheckBox With {.Text = "Exige insumo para producir", .Checked = True, .AutoSize = True}
    ''' <summary>
    ''' With a VB upper bound of 4 these arrays hold five slots: index i shows server tax slot i +
    ''' 1.
    ''' </summary>
    Private ReadOnly txtImpuestos(4) As TextBox
    Private ReadOnly chkImpuestos(4) As CheckBox
    ''' <summary>
    ''' Index i shows the price list whose code is CodigosLista(i).
    ''' </summary>
    Private ReadOnly txtListas(4) As TextBox
    Private ReadOnly lblEstado As New Label With {.AutoSize = False}

    ''' <summary>
    ''' The order fixes which txtListas box each price list code fills. A server code is matched
    ''' after ToUpperInvariant, so "mayoreo" lands in box 2.
    ''' </summary>
    Private Shared ReadOnly CodigosLista As String() = {"PUBLICO", "MEDIO", "MAYOREO", "ESPDIST", "RUTA"}
    ''' <summary>
    ''' 0 means an unsaved company. It is set when a row is shown and replaced by GuardarEmpresa's
    ''' return. Guardar sends it as Id and Desactivar refuses 0.
    ''' </summary>
    Private empresaId As Integer
    ''' <summary>
    ''' Read from the detail, never shown or edited here, and sent back as is by Guardar; Limpiar
    ''' sets it to Nothing so a new company does not inherit another's.
    ''' </summary>
    Private seccionesOcultas As String

    Public Sub New()
        Text = "Empresas"
        Width = 1260
        Height = 720
        StartPosition = FormStartPosition.CenterScreen

        grid.SetBounds(20, 20, 480, 640)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
        Dim tabs As New TabControl With {.Left = 520, .Top = 14, .Width = 710, .Height = 540}
        Dim datos = UiHelpers.NuevaPestana(tabs, "Datos")
        Dim campos = {("Codigo", txtCodigo), ("Nombre", txtNombre), ("Nombre fiscal", txtNombreFiscal), ("RFC", txtRfc),
                      ("Regimen fiscal", txtRegimen), ("Representante", txtRepresentante), ("Direccion", txtDireccion), ("Codigo postal", txtCp),
                      ("Ciudad", txtCiudad), ("Estado", txtEstado), ("Telefono", txtTelefono), ("Telefono 2", txtTelefono2),
                      ("Celular", txtCelular), ("Pagina web", txtWeb), ("Correo", txtCorreo), ("Limite de diferencia en caja", txtLimiteCaja)}
        For i = 0 To campos.Length - 1
            ' Two columns: even i goes to x = 12 and odd i to x = 357, with rows 34 px apart. For
            ' example i = 5 (Representante) lands at x = 357, y = 20 + 2*34 = 88.
            UiHelpers.AgregarCampo(datos, campos(i).Item1, 12 + (i Mod 2) * 345, 20 + (i \ 2) * 34, campos(i).Item2, 200)
        Next
        ' Checkboxes go at y = 300, below the last field row (i = 14 and 15, at y = 258).
        chkActivo.SetBounds(12, 300, 100, 24)
        chkSinExistencia.SetBounds(130, 300, 200, 24)
        chkInsumo.SetBounds(350, 300, 250, 24)
        datos.Controls.AddRange({chkActivo, chkSinExistencia, chkInsumo})
        Dim impuestos = UiHelpers.NuevaPestana(tabs, "Impuestos y listas")
        ' Each pass builds one tax row at y = 22 + i*34 and one price list row at y = 220 + i*34,
        ' labelled with its code.
        For i = 0 To 4
            txtImpuestos(i) = New TextBox
            chkImpuestos(i) = New CheckBox With {.Text = "Activo", .Left = 330, .Top = 20 + i * 34, .Width = 80}
            UiHelpers.AgregarCampo(impuestos, "Impuesto " & (i + 1), 12, 22 + i * 34, txtImpuestos(i), 180)
            impuestos.Controls.Add(chkImpuestos(i))
            txtListas(i) = New TextBox
            UiHelpers.AgregarCampo(impuestos, "Lista " & CodigosLista(i), 12, 220 + i * 34, txtListas(i), 180)
        Next
        Dim btnNuevo As New Button With {.Text = "Nueva", .Left = 520, .Top = 566, .Width = 120, .Height = 34}
        Dim btnGuardar As New Button With {.Text = "Guardar", .Left = 650, .Top = 566, .Width = 120, .Height = 34}
        Dim btnDesactivar As New Button With {.Text = "Desactivar", .Left = 780, .Top = 566, .Width = 120, .Height = 34}
        lblEstado.SetBounds(520, 606, 710, 60)
        Controls.AddRange({grid, tabs, btnNuevo, btnGuardar, btnDesactivar, lblEstado})
        AddHandler btnNuevo.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, AddressOf Guardar
        AddHandler btnDesactivar.Click, AddressOf Desactivar
        ' The id column is hidden after every bind, but MostrarSeleccionado still reads it from
        ' the row's cells.
        AddHandler grid.DataBindingComplete, Sub() modNominaUi.OcultarColumnasGrid(grid, {"id"})
        AddHandler grid.SelectionChanged, AddressOf MostrarSeleccionado

        ' Cargar runs first and clears the selection; Limpiar then leaves a blank ficha with
        ' empresaId = 0.
        Cargar()
        Limpiar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Cargar()
        Try
            ' The handler is detached while rebinding so that binding and ClearSelection don't
            ' load a detail, then attached again.
            RemoveHandler grid.SelectionChanged, AddressOf MostrarSeleccionado
            grid.DataSource = ClienteApi.ObtenerEmpresasParaGrid()
            grid.ClearSelection()
            AddHandler grid.SelectionChanged, AddressOf MostrarSeleccionado
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub Limpiar()
        empresaId = 0
        seccionesOcultas = Nothing
        For Each t In {txtCodigo, txtNombre, txtNombreFiscal, txtRfc, txtRegimen, txtRepresentante, txtDireccion, txtCp, txtCiudad,
                       txtEstado, txtTelefono, txtTelefono2, txtCelular, txtWeb, txtCorreo, txtLimiteCaja}
            t.Clear()
        Next
        chkActivo.Checked = True : chkSinExistencia.Checked = False : chkInsumo.Checked = True
        For i = 0 To 4
            ' A new company starts with slot 1 named IVA and active, the other four tax slots
            ' blank and inactive, and no price list names.
            txtImpuestos(i).Text = If(i = 0, "IVA", "")
            chkImpuestos(i).Checked = (i = 0)
            txtListas(i).Text = ""
        Next
        lblEstado.Text = ""
        txtCodigo.Focus()
    End Sub

    Private Sub MostrarSeleccionado(sender As Object, e As EventArgs)
        ' The SelectedRows check skips the SelectionChanged raised when the selection is cleared.
        If grid.CurrentRow Is Nothing OrElse grid.SelectedRows.Count = 0 Then Return
        Dim id = Convert.ToInt32(grid.CurrentRow.Cells("id").Value)
        Try
            Dim d = ClienteApi.ObtenerEmpresaDetalle(id)
            ' An empty detail leaves the fields and empresaId as they were.
            If d.Rows.Count = 0 Then Return
            Dim r = d.Rows(0)
            empresaId = id
            ' Turns DBNull into "" and any other value into its string form.
            Dim texto = Function(c As String) If(IsDBNull(r(c)), "", Convert.ToString(r(c)))
            txtCodigo.Text = texto("codigo") : txtNombre.Text = texto("nombre") : txtNombreFiscal.Text = texto("nombre_fiscal")
            txtRfc.Text = texto("rfc") : txtRegimen.Text = texto("regimen_fiscal") : txtRepresentante.Text = texto("representante_legal")
            txtDireccion.Text = texto("direccion") : txtCp.Text = texto("codigo_postal") : txtCiudad.Text = texto("ciudad")
            txtEstado.Text = texto("estado") : txtTelefono.Text = texto("telefono") : txtTelefono2.Text = texto("telefono2")
            txtCelular.Text = texto("celular") : txtWeb.Text = texto("pagina_web") : txtCorreo.Text = texto("correo")
            txtLimiteCaja.Text = texto("limite_diferencia_caja")
            seccionesOcultas = texto("corte_secciones_ocultas")
            ' A DBNull flag shows as unchecked.
            chkActivo.Checked = Not IsDBNull(r("activo")) AndAlso Convert.ToBoolean(r("activo"))
            chkSinExistencia.Checked = Not IsDBNull(r("permite_vender_sin_existencia")) AndAlso Convert.ToBoolean(r("permite_vender_sin_existencia"))
            chkInsumo.Checked = Not IsDBNull(r("exigir_insumo_para_producir")) AndAlso Convert.ToBoolean(r("exigir_insumo_para_producir"))
            ' All five slots are cleared first so that slots missing from this company's reply
            ' don't keep the previous company's values.
            For i = 0 To 4
                txtImpuestos(i).Text = "" : chkImpuestos(i).Checked = False : txtListas(i).Text = ""
            Next
            For Each imp As DataRow In ClienteApi.ObtenerConfiguracionImpuestosEmpresaArticulos(id).Rows
                ' Slots 1 to 5 map to indexes 0 to 4, so slot 3 fills txtImpuestos(2); any other
                ' slot number is ignored.
                Dim slot = Convert.ToInt32(imp("slot"))
                If slot < 1 OrElse slot > 5 Then Continue For
                txtImpuestos(slot - 1).Text = Convert.ToString(imp("nombre"))
                chkImpuestos(slot - 1).Checked = Not IsDBNull(imp("activo")) AndAlso Convert.ToBoolean(imp("activo"))
            Next
            For Each lista As DataRow In ClienteApi.ObtenerListasPrecioEmpresa(id).Rows
                ' Codes not in CodigosLista give -1 and are skipped.
                Dim i = Array.IndexOf(CodigosLista, Convert.ToString(lista("codigo")).ToUpperInvariant())
                If i >= 0 Then txtListas(i).Text = Convert.ToString(lista("nombre"))
            Next
            lblEstado.Text = ""
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        If txtCodigo.Text.Trim() = "" OrElse txtNombre.Text.Trim() = "" Then
            Avisar("La empresa necesita codigo y nombre.", False)
            Return
        End If
        Dim rfc = txtRfc.Text.Trim().ToUpperInvariant()
        ' An empty RFC is allowed. Otherwise the trimmed, uppercased RFC must have 12 or 13
        ' characters, so 11 is rejected.
        If rfc <> "" AndAlso (rfc.Length < 12 OrElse rfc.Length > 13) Then
            Avisar("El RFC lleva 12 caracteres (persona moral) o 13 (persona fisica).", False)
            Return
        End If
        Dim limite As Decimal
        ' An empty limit is sent as Nothing. Other text must parse as a Decimal under the current
        ' culture, so "abc" is rejected.
        If txtLimiteCaja.Text.Trim() <> "" AndAlso Not Decimal.TryParse(txtLimiteCaja.Text.Trim(), limite) Then
            Avisar("El limite de diferencia en caja debe ser un importe.", False)
            Return
        End If
        Try
            ' Each of the three arrays holds five entries in slot or CodigosLista order. The
            ' returned id becomes empresaId, so a following Guardar or Desactivar acts on this
            ' company.
            empresaId = ClienteApi.GuardarEmpresa(New EmpresaGuardarDTO With {
                .Id = empresaId, .Codigo = txtCodigo.Text.Trim(), .Nombre = txtNombre.Text.Trim(), .NombreFiscal = txtNombreFiscal.Text.Trim(),
                .Rfc = rfc, .RegimenFiscal = txtRegimen.Text.Trim(), .RepresentanteLegal = txtRepresentante.Text.Trim(),
                .Direccion = txtDireccion.Text.Trim(), .CodigoPostal = txtCp.Text.Trim(), .Ciudad = txtCiudad.Text.Trim(),
                .Estado = txtEstado.Text.Trim(), .Telefono = txtTelefono.Text.Trim(), .Telefono2 = txtTelefono2.Text.Trim(),
                .Celular = txtCelular.Text.Trim(), .PaginaWeb = txtWeb.Text.Trim(), .Correo = txtCorreo.Text.Trim(),
                .Activo = chkActivo.Checked, .PermiteVenderSinExistencia = chkSinExistencia.Checked, .ExigirInsumoParaProducir = chkInsumo.Checked,
                .LimiteDiferenciaCaja = If(txtLimiteCaja.Text.Trim() = "", CType(Nothing, Decimal?), limite),
                .CorteSeccionesOcultas = seccionesOcultas,
                .NombresImpuesto = txtImpuestos.Select(Function(t) t.Text.Trim()).ToArray(),
                .ActivosImpuesto = chkImpuestos.Select(Function(c) c.Checked).ToArray(),
                .NombresLista = txtListas.Select(Function(t) t.Text.Trim()).ToArray()})
            ' Updated only after a successful save; this is what IdGuardado reports to the
            ' quick-add caller.
            _IdGuardado = empresaId
            ClienteApi.RegistrarBitacora("GUARDAR", "tes_empresas", empresaId.ToString(), txtNombre.Text.Trim())
            ' Reloading clears the grid selection, while the ficha keeps the saved values and
            ' empresaId.
            Cargar()
            Avisar("Empresa guardada.", True)
        Catch ex As Exception
            Avisar("No se pudo guardar: " & ex.Message, False)
        End Try
    End Sub

    Private Sub Desactivar(sender As Object, e As EventArgs)
        If empresaId = 0 Then
            Avisar("Elige la empresa que quieres desactivar.", False)
            Return
        End If
        Try
            ClienteApi.DesactivarEmpresa(empresaId)
            ClienteApi.RegistrarBitacora("DESACTIVAR", "tes_empresas", empresaId.ToString(), txtNombre.Text.Trim())
            ' Unchecked locally so that the ficha matches, and a following Guardar sends Activo =
            ' False.
            chkActivo.Checked = False
            Cargar()
            Avisar("Empresa desactivada.", True)
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' True paints the message green and False paints it red.
    ''' </summary>
    Private Sub Avisar(texto As String, bien As Boolean)
        lblEstado.ForeColor = If(bien, Color.SeaGreen, Color.Firebrick)
        lblEstado.Text = texto
    End Sub
End Class
