' Records an advance payment received from a customer or handed to a supplier, and applies its
' unused credit against that party's open documents. The constructor builds the controls and fills
' the combos. Picking an entity in cboEntidad runs RecargarDeEntidad, which fetches the anticipos
' and deuda lists from ClienteApi and repaints both grids, the summary and the applications list.
' AnticipoSeleccionado maps the current grid row back to the anticipos list by id, and the
' summary, apply, spread and undo actions all read the DTO it returns. Registering, applying and
' undoing each call ClienteApi and then reload from the server.
Option Strict On
Option Explicit On

Imports System.Windows.Forms

''' <summary>
''' Recepcion de anticipo de un cliente o proveedor y su aplicacion a los
''' documentos a cobrar / a pagar. El dinero puede entrar o salir por cuenta
''' de tesoreria o por la caja abierta del usuario.
''' </summary>
Public Class AnticipoForm
    Inherits Form

    ''' <summary>
    ''' Chooses the CXC or CXP side and is passed to every ClienteApi call that takes a family.
    ''' esCliente is derived from it once and drives every label, the entity list and which
    ''' open-document query runs.
    ''' </summary>
    Private ReadOnly familia As FamiliaCobranza
    Private ReadOnly esCliente As Boolean

    Private ReadOnly grpNuevo As New GroupBox
    Private ReadOnly cboEntidad As New ComboBox
    Private ReadOnly txtImporte As New TextBox
    Private ReadOnly cboFormaPago As New ComboBox
    Private ReadOnly cboRepositorio As New ComboBox
    Private ReadOnly cboConcepto As New ComboBox
    Private ReadOnly txtConcepto As New TextBox
    ''' <summary>
    ''' Tells the user which money channel a new advance will use. Its text is set once by
    ''' CargarCombosDinero.
    ''' </summary>
    Private ReadOnly lblCaja As New Label With {.AutoSize = False, .ForeColor = Color.FromArgb(23, 42, 74)}

    Private ReadOnly grpDisponibles As New GroupBox
    Private ReadOnly gridAnticipos As New DataGridView
    Private ReadOnly gridAplicaciones As New DataGridView
    Private ReadOnly lblTituloAplicaciones As New Label With {.AutoSize = False, .Font = New Font("Segoe UI", 9.0!, FontStyle.Bold)}

    Private ReadOnly grpAplicar As New GroupBox
    Private ReadOnly gridDeuda As New DataGridView
    Private ReadOnly lblResumen As New Label With {.AutoSize = False, .Font = New Font("Segoe UI", 10.0!, FontStyle.Bold)}

    ''' <summary>
    ''' Both lists are replaced as a whole on each successful RecargarDeEntidad. The grids, summary
    ''' and selection lookup all read them, so they must be reloaded together.
    ''' </summary>
    Private anticipos As New List(Of DocumentoAbiertoDTO)
    Private deuda As New List(Of DocumentoAbiertoDTO)
    ''' <summary>
    ''' Set once at load. When it has a value, RegistrarAnticipo sends it and no treasury account,
    ''' and the account combo stays disabled.
    ''' </summary>
    Private sesionCajaId As Long? = Nothing

    ''' <param name="familiaCobranza">CXC para anticipos de cliente, CXP para anticipos a proveedor.</param>
    Public Sub New(ByVal familiaCobranza As FamiliaCobranza)
        familia = familiaCobranza
        esCliente = (familia = FamiliaCobranza.CXC)

        Text = If(esCliente, "Anticipos de cliente", "Anticipos a proveedor")
        Width = 1500
        Height = 880
        MinimumSize = New Size(1180, 640)
        StartPosition = FormStartPosition.CenterScreen

        ' Construir must run first because the loaders bind data to controls it creates, and it
        ' attaches the cboEntidad handler. Binding the entity list may therefore already trigger a
        ' reload for the first entity.
        Construir()
        CargarEntidades()
        CargarConceptos()
        CargarCombosDinero()
        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.NoAplica(Me)
    End Sub

    Private Sub Construir()
        ' ----- Bloque superior: registro del anticipo nuevo.
        grpNuevo.Text = If(esCliente, "Recibir anticipo", "Entregar anticipo")
        ' Sizes are taken from ClientSize at construction time. Later resizing is handled only by
        ' the Anchor settings.
        grpNuevo.SetBounds(16, 12, ClientSize.Width - 32, 176)
        grpNuevo.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grpNuevo)

        Dim y As Integer = 30
        UiHelpers.AgregarCampo(grpNuevo, If(esCliente, "Cliente", "Proveedor"), 16, y, cboEntidad, 340, 24, 95, Nothing)
        cboEntidad.DropDownStyle = ComboBoxStyle.DropDownList
        ' Every change of entity refetches advances and debt and discards any amounts typed in the
        ' debt grid.
        AddHandler cboEntidad.SelectedIndexChanged, Sub() RecargarDeEntidad()
        Dim btnNuevoEntidad As Button = modAltaRapidaCombo.CrearBotonAltaRapida(If(esCliente, "Agregar cliente nuevo", "Agregar proveedor nuevo"))
        modAltaRapidaCombo.AgregarJuntoA(btnNuevoEntidad, cboEntidad)
        btnNuevoEntidad.Location = New Point(cboEntidad.Right + 4, cboEntidad.Top)
        btnNuevoEntidad.Size = New Size(26, cboEntidad.Height)
        If esCliente Then
            ' The quick-add helper is handed CargarEntidades as the routine that rebinds the
            ' entity list. It receives a factory for the matching entry form.
            modAltaRapidaCombo.VincularAltaRapida(btnNuevoEntidad, cboEntidad, "posClientes", Function() New ClientesForm(Nothing), AddressOf CargarEntidades)
        Else
            modAltaRapidaCombo.VincularAltaRapida(btnNuevoEntidad, cboEntidad, "posProveedores", Function() New ProveedoresForm(Nothing, Nothing), AddressOf CargarEntidades)
        End If
        ' The factory returns the customer or supplier search dialog. DirectCast to Form gives
        ' both branches of If a common type. The chosen id comes back through
        ' SeleccionarEntidadBuscada.
        modBusquedaRapida.AgregarBotonBusqueda(Me, cboEntidad, If(esCliente, "Buscar cliente (F9)", "Buscar proveedor (F9)"),
            Function() If(esCliente,
                DirectCast(New BuscarClienteForm("", Sesion.EmpresaActivaId, False), Form),
                New BuscarProveedorForm("", Sesion.EmpresaActivaId, False, Nothing, False, False)),
            Sub(id) SeleccionarEntidadBuscada(id), btnNuevoEntidad)
        UiHelpers.AgregarCampo(grpNuevo, "Importe", 530, y, txtImporte, 120, 24, 70, Nothing)
        txtImporte.TextAlign = HorizontalAlignment.Right

        y += 38
        UiHelpers.AgregarCampo(grpNuevo, "Concepto", 16, y, cboConcepto, 340, 24, 95, Nothing)
        cboConcepto.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(grpNuevo, "Forma de pago", 530, y, cboFormaPago, 180, 24, 95, Nothing)
        cboFormaPago.DropDownStyle = ComboBoxStyle.DropDownList

        y += 38
        UiHelpers.AgregarCampo(grpNuevo, "Cuenta", 16, y, cboRepositorio, 330, 24, 95, Nothing)
        cboRepositorio.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(grpNuevo, "Detalle", 530, y, txtConcepto, 260, 24, 95, Nothing)

        lblCaja.SetBounds(16, y + 32, 800, 20)
        grpNuevo.Controls.Add(lblCaja)

        Dim btnRegistrar As New Button With {.Text = If(esCliente, "Recibir anticipo", "Entregar anticipo"), .Width = 180, .Height = 32}
        btnRegistrar.Location = New Point(grpNuevo.Width - 200, 30)
        btnRegistrar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnRegistrar.BackColor = Color.FromArgb(39, 174, 96)
        btnRegistrar.ForeColor = Color.White
        AddHandler btnRegistrar.Click, AddressOf RegistrarAnticipo
        grpNuevo.Controls.Add(btnRegistrar)

        ' ----- Panel inferior: anticipos disponibles a la izquierda y la
        '       deuda, a la que se aplican, a la derecha.
        Dim anchoPanelIzq As Integer = CInt((ClientSize.Width - 48) / 2)
        Dim topPaneles As Integer = grpNuevo.Bottom + 12
        ' Leaves 64 px under the panels for lblResumen, which is placed at ClientSize.Height - 52.
        Dim altoPaneles As Integer = ClientSize.Height - topPaneles - 64

        grpDisponibles.Text = "Anticipos con credito sin aplicar"
        grpDisponibles.SetBounds(16, topPaneles, anchoPanelIzq, altoPaneles)
        grpDisponibles.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Top
        Controls.Add(grpDisponibles)

        ' El grid de anticipos toma la parte alta; la lista de aplicaciones del
        ' anticipo seleccionado va debajo, con su propio titulo y un boton para
        ' deshacer una aplicacion.
        Dim altoGridAnticipos As Integer = CInt((grpDisponibles.Height - 120) * 0.55)
        ConfigurarGrid(gridAnticipos)
        gridAnticipos.SetBounds(12, 24, grpDisponibles.Width - 24, altoGridAnticipos)
        gridAnticipos.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        AddHandler gridAnticipos.SelectionChanged, Sub() AnticipoSeleccionadoCambio()
        grpDisponibles.Controls.Add(gridAnticipos)

        lblTituloAplicaciones.SetBounds(12, 24 + altoGridAnticipos + 8, grpDisponibles.Width - 24, 18)
        lblTituloAplicaciones.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblTituloAplicaciones.Text = "Aplicaciones del anticipo seleccionado"
        grpDisponibles.Controls.Add(lblTituloAplicaciones)

        ConfigurarGrid(gridAplicaciones)
        gridAplicaciones.ReadOnly = True
        ' Starts 30 px below the advances grid: an 8 px gap, the 18 px title and a small margin.
        ' Its height stops 46 px above the bottom so the undo button at Height - 40 stays clear.
        Dim topGridAplicaciones As Integer = 24 + altoGridAnticipos + 30
        gridAplicaciones.SetBounds(12, topGridAplicaciones, grpDisponibles.Width - 24, grpDisponibles.Height - topGridAplicaciones - 46)
        gridAplicaciones.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grpDisponibles.Controls.Add(gridAplicaciones)

        Dim btnDeshacer As New Button With {.Text = "Deshacer esta aplicacion", .Width = 220, .Height = 30}
        btnDeshacer.Location = New Point(12, grpDisponibles.Height - 40)
        btnDeshacer.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        AddHandler btnDeshacer.Click, AddressOf DeshacerAplicacion
        grpDisponibles.Controls.Add(btnDeshacer)

        grpAplicar.Text = If(esCliente, "Aplicar a documentos por cobrar", "Aplicar a documentos por pagar")
        grpAplicar.SetBounds(24 + anchoPanelIzq, topPaneles, anchoPanelIzq, altoPaneles)
        grpAplicar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right Or AnchorStyles.Top
        Controls.Add(grpAplicar)

        ConfigurarGrid(gridDeuda)
        ' Leaves 76 px at the bottom of the group for the two buttons placed at Height - 44.
        gridDeuda.SetBounds(12, 24, grpAplicar.Width - 24, grpAplicar.Height - 76)
        gridDeuda.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grpAplicar.Controls.Add(gridDeuda)

        Dim btnAplicar As New Button With {.Text = "Aplicar el importe capturado", .Width = 240, .Height = 30}
        btnAplicar.Location = New Point(12, grpAplicar.Height - 44)
        btnAplicar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        AddHandler btnAplicar.Click, AddressOf AplicarAnticipo
        grpAplicar.Controls.Add(btnAplicar)

        Dim btnRepartirTodo As New Button With {.Text = "Aplicar todo lo posible", .Width = 200, .Height = 30}
        btnRepartirTodo.Location = New Point(262, grpAplicar.Height - 44)
        btnRepartirTodo.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        AddHandler btnRepartirTodo.Click, AddressOf RepartirTodo
        grpAplicar.Controls.Add(btnRepartirTodo)

        lblResumen.SetBounds(16, ClientSize.Height - 52, ClientSize.Width - 32, 44)
        lblResumen.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(lblResumen)
    End Sub

    ''' <summary>
    ''' Ids of zero or less are ignored. After the assignment, the check catches an id the bound
    ''' list does not contain, because the combo then does not hold that value.
    ''' </summary>
    Private Sub SeleccionarEntidadBuscada(ByVal entidadId As Integer)
        If entidadId <= 0 Then Exit Sub
        cboEntidad.SelectedValue = entidadId
        If cboEntidad.SelectedValue Is Nothing OrElse Convert.ToInt32(cboEntidad.SelectedValue) <> entidadId Then
            MessageBox.Show((If(esCliente, "Ese cliente", "Ese proveedor")) & " no esta en la lista (puede estar inactivo o ser de otra empresa).",
                Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ''' <summary>
    ''' Single full-row selection makes CurrentRow identify exactly one record. Turning off the add
    ''' row keeps the loops over Rows in RepartirTodo and AplicarAnticipo from meeting a blank row
    ''' with no id.
    ''' </summary>
    Private Sub ConfigurarGrid(ByVal grid As DataGridView)
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
    End Sub

    ''' <summary>
    ''' Keeps catalog rows whose family is this side or AMBAS, sorted by nombre. Each entry shows
    ''' code and name, with id as its value.
    ''' </summary>
    Private Sub CargarConceptos()
        Dim catalogo As DataTable = ClienteApi.ObtenerCatalogoGenerico("cat_conceptos_cobranza", True)
        Dim familiaTexto As String = If(esCliente, "CXC", "CXP")
        Dim filtradas() As DataRow = catalogo.Select("familia = 'AMBAS' OR familia = '" & familiaTexto & "'", "nombre")
        UiHelpers.PoblarCombo(cboConcepto, filtradas, "id", Function(r) r("codigo").ToString() & " - " & r("nombre").ToString())
    End Sub

    ''' <summary>
    ''' Joins the catalog concept and the free detail. Example: "ANT - Anticipo" plus "pedido 15"
    ''' gives "ANT - Anticipo -- pedido 15". If only one is filled, it is returned alone, and if
    ''' neither is, the result is empty text.
    ''' </summary>
    Private Function ConceptoCapturado() As String
        Dim deCatalogo As String = If(cboConcepto.SelectedIndex >= 0, cboConcepto.Text, "")
        Dim libre As String = txtConcepto.Text.Trim()
        If String.IsNullOrWhiteSpace(libre) Then Return deCatalogo
        If String.IsNullOrWhiteSpace(deCatalogo) Then Return libre
        Return deCatalogo & " -- " & libre
    End Function

    ''' <summary>
    ''' DisplayMember and ValueMember are set before DataSource so the binding uses them from the
    ''' start.
    ''' </summary>
    Private Sub CargarEntidades()
        Dim tabla As DataTable = If(esCliente, ClienteApi.ObtenerClientesParaCombo(), ClienteApi.ObtenerProveedoresParaCombo())
        cboEntidad.DisplayMember = "nombre"
        cboEntidad.ValueMember = "id"
        cboEntidad.DataSource = tabla
    End Sub

    ''' <summary>
    ''' Binds the payment methods and treasury accounts, then asks whether the user has an open cash
    ''' session at the main branch.
    ''' </summary>
    Private Sub CargarCombosDinero()
        Dim formas As DataTable = ClienteApi.ObtenerFormasPagoContadoParaCombo()
        cboFormaPago.DisplayMember = "nombre"
        cboFormaPago.ValueMember = "id"
        cboFormaPago.DataSource = formas

        Dim repositorios As DataTable = ClienteApi.ObtenerRepositoriosParaCombo()
        cboRepositorio.DisplayMember = "etiqueta"
        cboRepositorio.ValueMember = "id"
        cboRepositorio.DataSource = repositorios

        Try
            Dim sesionAbierta As CajaSesionDTO = ClienteApi.ObtenerSesionAbiertaDelUsuario(Sesion.SucursalPrincipalID, Sesion.UsuarioActualID)
            If sesionAbierta IsNot Nothing Then
                sesionCajaId = sesionAbierta.Id
            End If
        Catch
            sesionCajaId = Nothing
        End Try
        If sesionCajaId.HasValue Then
            cboRepositorio.Enabled = False
            lblCaja.Text = "El anticipo entra por tu caja abierta (sesion #" & sesionCajaId.Value & "), no por una cuenta de tesoreria."
            Return
        End If
        lblCaja.Text = "Sin caja abierta: el anticipo se registra contra la cuenta de tesoreria seleccionada."
    End Sub

    ''' <summary>
    ''' Returns Nothing when nothing is selected or the bound value is DBNull. Callers treat that as
    ''' no entity chosen.
    ''' </summary>
    Private Function EntidadSeleccionada() As Integer?
        If cboEntidad.SelectedValue Is Nothing OrElse IsDBNull(cboEntidad.SelectedValue) Then Return Nothing
        Return CInt(cboEntidad.SelectedValue)
    End Function

    ''' <summary>
    ''' Lee los anticipos disponibles y los documentos abiertos del
    ''' cliente o proveedor seleccionado, y repinta las dos mitades.
    ''' </summary>
    Private Sub RecargarDeEntidad()
        Dim entidadId As Integer? = EntidadSeleccionada()
        ' Without a selection the grids keep whatever they showed before.
        If Not entidadId.HasValue Then Return
        ' If either fetch fails, the error is shown and the previous lists, grids and summary stay
        ' as they were.
        Try
            anticipos = ClienteApi.ObtenerAnticiposDisponibles(familia, entidadId.Value)
            deuda = If(esCliente,
                ClienteApi.ObtenerDocumentosAbiertosCliente(entidadId.Value),
                ClienteApi.ObtenerDocumentosAbiertosProveedor(entidadId.Value))
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try
        ' Painting the advances comes first because ActualizarResumen and CargarAplicaciones read
        ' gridAnticipos.CurrentRow.
        PintarAnticipos()
        PintarDeuda()
        ActualizarResumen()
        CargarAplicaciones()
    End Sub

    ''' <summary>
    ''' Builds a local table from the DTOs, showing Total as received and Saldo as available. The
    ''' hidden id column is what AnticipoSeleccionado reads to find the DTO again.
    ''' </summary>
    Private Sub PintarAnticipos()
        Dim tabla As New DataTable
        tabla.Columns.Add("id", GetType(Long))
        tabla.Columns.Add("folio", GetType(String))
        tabla.Columns.Add("fecha", GetType(Date))
        tabla.Columns.Add("recibido", GetType(Decimal))
        tabla.Columns.Add("disponible", GetType(Decimal))
        For Each a As DocumentoAbiertoDTO In anticipos
            tabla.Rows.Add(a.DocumentoId, a.Folio, a.Fecha, a.Total, a.Saldo)
        Next
        gridAnticipos.DataSource = tabla
        gridAnticipos.Columns("id").Visible = False
        Encabezado(gridAnticipos, "folio", "Folio", 190)
        Encabezado(gridAnticipos, "fecha", "Fecha", 90)
        Encabezado(gridAnticipos, "recibido", If(esCliente, "Recibido", "Entregado"), 110)
        Encabezado(gridAnticipos, "disponible", "Disponible", 110)
        FormatoImportes(gridAnticipos, "recibido", "disponible")
        gridAnticipos.ReadOnly = True
    End Sub

    ''' <summary>
    ''' Se dispara al cambiar el anticipo seleccionado: actualiza el resumen
    ''' general y muestra la lista de documentos sobre los que ese anticipo
    ''' ya se aplico.
    ''' </summary>
    Private Sub AnticipoSeleccionadoCambio()
        ActualizarResumen()
        CargarAplicaciones()
    End Sub

    ''' <summary>
    ''' Muestra la lista de documentos sobre los que se ha aplicado el anticipo
    ''' seleccionado. Cada renglon tiene el documento, el importe aplicado, el
    ''' saldo que le queda y quien hizo la aplicacion.
    ''' </summary>
    Private Sub CargarAplicaciones()
        ' Clears the list and resets its title when no advance is selected.
        Dim anticipo As DocumentoAbiertoDTO = AnticipoSeleccionado()
        If anticipo Is Nothing Then
            gridAplicaciones.DataSource = Nothing
            lblTituloAplicaciones.Text = "Aplicaciones del anticipo seleccionado"
            Exit Sub
        End If

        Dim tabla As DataTable
        Try
            ' The server returns the table as is. Columns are labeled only if they exist, through
            ' Encabezado and Contains, and a read failure is shown in the title label instead of a
            ' dialog.
            tabla = ClienteApi.ObtenerAplicacionesDeAnticipo(familia, anticipo.DocumentoId)
        Catch ex As Exception
            gridAplicaciones.DataSource = Nothing
            lblTituloAplicaciones.Text = "No se pudieron leer las aplicaciones: " & ex.Message
            Exit Sub
        End Try

        gridAplicaciones.DataSource = tabla
        ' The column is hidden but stays in the row, because DeshacerAplicacion reads the document
        ' id from it.
        If gridAplicaciones.Columns.Contains("documento_cargo_id") Then
            gridAplicaciones.Columns("documento_cargo_id").Visible = False
        End If
        Encabezado(gridAplicaciones, "tipo", "Tipo", 150)
        Encabezado(gridAplicaciones, "folio", "Folio", 150)
        Encabezado(gridAplicaciones, "fecha", "Aplicado el", 100)
        Encabezado(gridAplicaciones, "importe_aplicado", "Aplicado", 100)
        Encabezado(gridAplicaciones, "total_documento", "Total", 100)
        Encabezado(gridAplicaciones, "saldo_documento", "Saldo", 100)
        Encabezado(gridAplicaciones, "estatus", "Estatus", 90)
        Encabezado(gridAplicaciones, "aplico", "Lo aplico", 130)
        FormatoImportes(gridAplicaciones, "importe_aplicado", "total_documento", "saldo_documento")
        If gridAplicaciones.Columns.Contains("fecha") Then
            gridAplicaciones.Columns("fecha").DefaultCellStyle.Format = FormatoPos.FormatoFecha
        End If

        ' Sums the applied amounts for the title. Example: rows of 300 and 200 give "2
        ' documento(s) por $500".
        Dim aplicado As Decimal = 0D
        For Each fila As DataRow In tabla.Rows
            aplicado += Convert.ToDecimal(fila("importe_aplicado"))
        Next
        lblTituloAplicaciones.Text = "Aplicaciones del anticipo " & anticipo.Folio &
            " -- mostrando " & tabla.Rows.Count & " documento(s) por $" & FormatoPos.Moneda(aplicado)
    End Sub

    ''' <summary>
    ''' Deshace una aplicacion. Es el reverso de aplicar el anticipo: el credito
    ''' vuelve al anticipo y la deuda del documento sube otra vez. No hay
    ''' reembolso: ningun dinero cambia de mano, solo la imputacion.
    ''' </summary>
    Private Sub DeshacerAplicacion(ByVal sender As Object, ByVal e As EventArgs)
        Dim anticipo As DocumentoAbiertoDTO = AnticipoSeleccionado()
        ' Two selections are needed: the advance in the upper grid and one application row in the
        ' lower grid.
        If anticipo Is Nothing Then
            MessageBox.Show("Selecciona primero el anticipo de la lista de arriba.",
                Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        If gridAplicaciones.CurrentRow Is Nothing OrElse gridAplicaciones.CurrentRow.Index < 0 Then
            MessageBox.Show("Selecciona la aplicacion que vas a deshacer.",
                Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' The document id comes from the hidden column. Amount and folio are read only for the
        ' confirmation text.
        Dim cargoId As Long = Convert.ToInt64(gridAplicaciones.CurrentRow.Cells("documento_cargo_id").Value)
        Dim importeAplicado As Decimal = Convert.ToDecimal(gridAplicaciones.CurrentRow.Cells("importe_aplicado").Value)
        Dim folioDoc As String = gridAplicaciones.CurrentRow.Cells("folio").Value.ToString()

        Dim confirmacion As DialogResult = MessageBox.Show(
            "Deshacer la aplicacion de $" & FormatoPos.Moneda(importeAplicado) & " del anticipo " & anticipo.Folio &
            " sobre el documento " & folioDoc & "?" & Environment.NewLine & Environment.NewLine &
            "El credito regresa al anticipo y el documento vuelve a deber ese importe. No se mueve dinero.",
            Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
        ' The dialog defaults to No (Button2), so pressing Enter does not undo anything.
        If confirmacion <> DialogResult.Yes Then Exit Sub

        ' InputBox returns empty text when cancelled, so cancelling is treated the same as giving
        ' a blank reason, and nothing is undone.
        Dim motivo As String = InputBox("¿Por que se deshace esta aplicacion? (obligatorio, queda en la bitacora)",
            "Deshacer aplicacion de anticipo", "")
        If String.IsNullOrWhiteSpace(motivo) Then
            MessageBox.Show("Debes indicar un motivo para deshacer la aplicacion.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Try
            ' The server returns the advance's new available balance, which is shown to the user.
            Dim disponibleAhora As Decimal = ClienteApi.DesaplicarAnticipo(familia, anticipo.DocumentoId, cargoId,
                Sesion.UsuarioActualID, motivo)
            MessageBox.Show("Aplicacion deshecha. El anticipo vuelve a tener $" & FormatoPos.Moneda(disponibleAhora) & " disponible.",
                Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try
        ' Reloads so the advance's credit and the document's restored balance appear in both grids
        ' and the summary.
        RecargarDeEntidad()
    End Sub

    ''' <summary>
    ''' Builds the debt table with an aplicar column set to 0 on every row. That column is the only
    ''' editable one, and AplicarAnticipo reads it. Amounts typed earlier are lost on each reload.
    ''' </summary>
    Private Sub PintarDeuda()
        Dim tabla As New DataTable
        tabla.Columns.Add("id", GetType(Long))
        tabla.Columns.Add("folio", GetType(String))
        tabla.Columns.Add("fecha", GetType(Date))
        tabla.Columns.Add("total", GetType(Decimal))
        tabla.Columns.Add("saldo", GetType(Decimal))
        tabla.Columns.Add("aplicar", GetType(Decimal))
        For Each d As DocumentoAbiertoDTO In deuda
            tabla.Rows.Add(d.DocumentoId, d.Folio, d.Fecha, d.Total, d.Saldo, 0D)
        Next
        gridDeuda.DataSource = tabla
        gridDeuda.Columns("id").Visible = False
        Encabezado(gridDeuda, "folio", "Folio", 180)
        Encabezado(gridDeuda, "fecha", "Fecha", 90)
        Encabezado(gridDeuda, "total", "Total", 100)
        Encabezado(gridDeuda, "saldo", "Saldo", 100)
        Encabezado(gridDeuda, "aplicar", "Aplicar", 100)
        FormatoImportes(gridDeuda, "total", "saldo", "aplicar")
        For Each columna As String In {"folio", "fecha", "total", "saldo"}
            gridDeuda.Columns(columna).ReadOnly = True
        Next
        gridDeuda.Columns("aplicar").ReadOnly = False
    End Sub

    ''' <summary>
    ''' Sets the header and width only if the column exists, so tables from the server without a
    ''' given column are left as they are.
    ''' </summary>
    Private Sub Encabezado(ByVal grid As DataGridView, ByVal columna As String, ByVal encabezado As String, ByVal ancho As Integer)
        If grid.Columns.Contains(columna) Then
            grid.Columns(columna).HeaderText = encabezado
            grid.Columns(columna).Width = ancho
        End If
    End Sub

    ''' <summary>
    ''' Applies the shared amount format and right alignment to each named column that exists.
    ''' Missing names are skipped.
    ''' </summary>
    Private Sub FormatoImportes(ByVal grid As DataGridView, ByVal ParamArray columnas() As String)
        For Each columna As String In columnas
            If grid.Columns.Contains(columna) Then
                grid.Columns(columna).DefaultCellStyle.Format = FormatoPos.FormatoGrid()
                grid.Columns(columna).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
        Next
    End Sub

    ''' <summary>
    ''' Looks the DTO up by id in the anticipos list rather than reading cells, so callers get the
    ''' current Saldo. Returns Nothing when there is no current row or the id is not in the list.
    ''' </summary>
    Private Function AnticipoSeleccionado() As DocumentoAbiertoDTO
        If gridAnticipos.CurrentRow Is Nothing OrElse gridAnticipos.CurrentRow.Index < 0 Then Return Nothing
        Dim idSeleccionado As Long = Convert.ToInt64(gridAnticipos.CurrentRow.Cells("id").Value)
        Return anticipos.FirstOrDefault(Function(a) a.DocumentoId = idSeleccionado)
    End Function

    Private Sub ActualizarResumen()
        ' Both totals are sums of Saldo. Example: advances with 1000 and 250 available show $1,250
        ' in 2 advances, and empty lists show $0 and a count of 0.
        Dim disponible As Decimal = anticipos.Sum(Function(a) a.Saldo)
        Dim deudaTotal As Decimal = deuda.Sum(Function(d) d.Saldo)
        Dim activo As DocumentoAbiertoDTO = AnticipoSeleccionado()
        Dim textoActivo As String = If(activo Is Nothing, "ninguno seleccionado",
            activo.Folio & " con $" & FormatoPos.Moneda(activo.Saldo) & " disponible")
        lblResumen.Text = "Credito sin aplicar: $" & FormatoPos.Moneda(disponible) & " en " & anticipos.Count &
            " anticipo(s)   -   " & If(esCliente, "Deuda del cliente", "Deuda con el proveedor") & ": $" &
            FormatoPos.Moneda(deudaTotal) & " en " & deuda.Count & " documento(s)   -   Anticipo activo: " & textoActivo
    End Sub

    ''' <summary>
    ''' Validates in order: entity, a positive amount, then a treasury account only when there is no
    ''' open cash session. The payment method is optional and becomes Nothing if none is selected.
    ''' </summary>
    Private Sub RegistrarAnticipo(ByVal sender As Object, ByVal e As EventArgs)
        Dim entidadId As Integer? = EntidadSeleccionada()
        If Not entidadId.HasValue Then
            MessageBox.Show("Selecciona " & If(esCliente, "un cliente", "un proveedor") & ".",
                Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim importe As Decimal
        ' Parsing uses the current culture. Text that does not parse, zero and negative amounts
        ' are all rejected.
        If Not Decimal.TryParse(txtImporte.Text, importe) OrElse importe <= 0 Then
            MessageBox.Show("Captura un importe valido mayor a cero.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim repositorioId As Integer? = Nothing
        ' With an open session, repositorioId stays Nothing and the session id is sent instead.
        If Not sesionCajaId.HasValue Then
            If cboRepositorio.SelectedValue Is Nothing OrElse IsDBNull(cboRepositorio.SelectedValue) Then
                MessageBox.Show("Sin caja abierta hay que indicar la cuenta de tesoreria por la que entra el dinero.",
                    Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
            repositorioId = CInt(cboRepositorio.SelectedValue)
        End If
        Dim formaPagoId As Integer? = Nothing
        If cboFormaPago.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cboFormaPago.SelectedValue) Then
            formaPagoId = CInt(cboFormaPago.SelectedValue)
        End If

        ' The confirmation names the channel the money uses and defaults to No.
        Dim confirmacion As DialogResult = MessageBox.Show(
            If(esCliente, "Recibir un anticipo de ", "Entregar un anticipo a ") & cboEntidad.Text &
            Environment.NewLine & "Importe: $" & FormatoPos.Moneda(importe) &
            Environment.NewLine & Environment.NewLine &
            If(sesionCajaId.HasValue, "Entra por tu caja abierta.", "Entra por: " & cboRepositorio.Text),
            Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
        If confirmacion <> DialogResult.Yes Then Exit Sub

        Dim cobroId As Long
        Try
            cobroId = ClienteApi.RegistrarAnticipo(familia, entidadId.Value, Sesion.SucursalPrincipalID,
                Sesion.UsuarioActualID, importe, ConceptoCapturado(), formaPagoId, sesionCajaId, repositorioId)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try
        ' Receipt printing uses the id returned by the server. Only a non-empty result from
        ' IntentarImprimir produces a message, shown as a warning after "Anticipo registrado.".
        Dim infoTicketAnticipo As String = TicketPos.IntentarImprimir(Function() ClienteApi.ConstruirTextoReciboCobranza(cobroId))
        If infoTicketAnticipo <> "" Then
            MessageBox.Show("Anticipo registrado." & infoTicketAnticipo, Me.Text, MessageBoxButtons.OK,
                MessageBoxIcon.Warning)
        End If

        ' Clears only the amount and the detail. Entity, concept and payment method stay for the
        ' next capture, and the reload makes the new advance appear.
        txtImporte.Clear()
        txtConcepto.Clear()
        RecargarDeEntidad()
    End Sub

    ''' <summary>
    ''' Fills the aplicar column greedily in grid order and saves nothing. Example: 1000 available
    ''' against balances 600, 300 and 500 gives 600, 300 and 100.
    ''' </summary>
    Private Sub RepartirTodo(ByVal sender As Object, ByVal e As EventArgs)
        Dim anticipo As DocumentoAbiertoDTO = AnticipoSeleccionado()
        If anticipo Is Nothing Then
            MessageBox.Show("Selecciona primero un anticipo de la lista de la izquierda.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim porRepartir As Decimal = anticipo.Saldo
        For Each renglon As DataGridViewRow In gridDeuda.Rows
            ' Once the balance is used up, every remaining row is set to 0, which also clears
            ' amounts typed there earlier.
            If porRepartir <= 0 Then
                renglon.Cells("aplicar").Value = 0D
                Continue For
            End If
            Dim aAplicar As Decimal = Math.Min(Convert.ToDecimal(renglon.Cells("saldo").Value), porRepartir)
            renglon.Cells("aplicar").Value = aAplicar
            porRepartir -= aAplicar
        Next
    End Sub

    ''' <summary>
    ''' Collects a (document id, amount) pair for each row with a positive aplicar value. Blank,
    ''' DBNull and non-positive cells are skipped. The amounts are sent as typed in the grid.
    ''' </summary>
    Private Sub AplicarAnticipo(ByVal sender As Object, ByVal e As EventArgs)
        Dim anticipo As DocumentoAbiertoDTO = AnticipoSeleccionado()
        If anticipo Is Nothing Then
            MessageBox.Show("Selecciona el anticipo que vas a aplicar.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim asignaciones As New List(Of Tuple(Of Long, Decimal))
        For Each renglon As DataGridViewRow In gridDeuda.Rows
            Dim valor As Object = renglon.Cells("aplicar").Value
            If valor Is Nothing OrElse IsDBNull(valor) Then Continue For
            Dim aAplicar As Decimal = Convert.ToDecimal(valor)
            If aAplicar <= 0 Then Continue For
            asignaciones.Add(Tuple.Create(Convert.ToInt64(renglon.Cells("id").Value), aAplicar))
        Next
        If asignaciones.Count = 0 Then
            MessageBox.Show("Captura cuanto aplicar en al menos un documento, o usa 'Aplicar todo lo posible'.",
                Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' The confirmation shows the total of all pairs and the number of documents, and defaults
        ' to No.
        Dim totalAplicar As Decimal = asignaciones.Sum(Function(a) a.Item2)
        Dim confirmacion As DialogResult = MessageBox.Show(
            "Aplicar $" & FormatoPos.Moneda(totalAplicar) & " del anticipo " & anticipo.Folio & " a " &
            asignaciones.Count & " documento(s)?",
            Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
        If confirmacion <> DialogResult.Yes Then Exit Sub

        Dim quedaAnticipo As Decimal
        Try
            ' The server returns the balance left on the advance, which is used in the notice.
            quedaAnticipo = ClienteApi.AplicarAnticipo(familia, anticipo.DocumentoId, Sesion.UsuarioActualID, asignaciones)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try
        ' The receipt is built and shown using the advance's own document id.
        Dim aplicacionId As Long = anticipo.DocumentoId
        Dim infoTicket As String = TicketPos.IntentarImprimir(Function() ClienteApi.ConstruirTextoReciboCobranza(aplicacionId))
        AvisoDocumentoGuardado.MostrarRecibo(Me, "Aplicado. Al anticipo le queda $" & FormatoPos.Moneda(quedaAnticipo) & " disponible." & infoTicket,
            Me.Text, If(infoTicket = "", MessageBoxIcon.Information, MessageBoxIcon.Warning), aplicacionId)
        ' Reloads so applied documents drop or show their new balances and the advance shows its
        ' remaining credit.
        RecargarDeEntidad()
    End Sub

End Class
