''' <summary>
''' Metas de pago a proveedor: que facturas de un proveedor se pagan, desde que sucursal y en que dias
''' (parcialidades con su monto), con lo pagado y lo que falta. La lista sale de GET /api/metas-pago, el
''' detalle de /api/metas-pago/{id} y Guardar da de alta o cambia en /api/metas-pago/guardar.
''' </summary>
Public Class MetasPagoForm
    Inherits Form

    ''' <summary>
    ''' Read-only list of metas; each selection change loads that meta's full detail into the panel
    ''' on the right through MostrarSeleccionada.
    ''' </summary>
    Private ReadOnly gridMetas As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}
    Private ReadOnly chkCumplidas As New CheckBox With {.Text = "Ver tambien las cumplidas"}
    Private ReadOnly cboSucursal As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboProveedor As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtConcepto As New TextBox
    Private ReadOnly chkJuntaEnCaja As New CheckBox With {.Text = "Se junta en caja", .Checked = True}
    Private ReadOnly chkActivo As New CheckBox With {.Text = "Activa", .Checked = True}
    Private ReadOnly lstFacturas As New CheckedListBox With {.CheckOnClick = True}
    ''' <summary>
    ''' Each non-new row is one payment day. Guardar reads column 0 as a dd/MM/yyyy date and column
    ''' 1 as a decimal amount.
    ''' </summary>
    Private ReadOnly gridDias As New DataGridView With {.AllowUserToAddRows = True, .RowHeadersVisible = False}
    Private ReadOnly lblEstado As New Label

    ''' <summary>
    ''' The metas from the last Cargar; the grid shows a projection of them, not the list itself.
    ''' </summary>
    Private metas As New List(Of MetaPagoDTO)
    ''' <summary>
    ''' Zero means the panel holds a new meta. Guardar sends it as the Id and stores the id that
    ''' comes back, so pressing Guardar again changes the same meta instead of creating another.
    ''' </summary>
    Private metaId As Integer
    ''' <summary>
    ''' Kept parallel to lstFacturas: item i of the list box is document facturas(i). Both are
    ''' always cleared and filled together, and Guardar maps the checked indices through this list.
    ''' </summary>
    Private facturas As New List(Of Long)
    ' Mientras se muestra una meta, cambiar el proveedor no recarga sus facturas.
    Private cargando As Boolean

    Public Sub New()
        Text = "Metas de pago a proveedores"
        Width = 1180
        Height = 660
        StartPosition = FormStartPosition.CenterScreen

        chkCumplidas.SetBounds(20, 14, 220, 24)
        gridMetas.SetBounds(20, 44, 560, 560)
        gridMetas.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
        Dim datos As New GroupBox With {.Text = "Meta de pago", .Left = 600, .Top = 10, .Width = 550, .Height = 500}
        UiHelpers.AgregarCampo(datos, "Sucursal que paga", 15, 26, cboSucursal, 280, 24, 120)
        UiHelpers.AgregarCampo(datos, "Proveedor", 15, 60, cboProveedor, 280, 24, 120)
        UiHelpers.AgregarCampo(datos, "Concepto", 15, 94, txtConcepto, 280, 24, 120)
        chkJuntaEnCaja.SetBounds(420, 26, 130, 24)
        chkActivo.SetBounds(420, 56, 100, 24)
        Dim lblFacturas As New Label With {.Text = "Facturas por pagar", .Left = 15, .Top = 130, .Width = 250}
        lstFacturas.SetBounds(15, 152, 520, 150)
        Dim lblDias As New Label With {.Text = "Dias de pago (fecha y monto)", .Left = 15, .Top = 310, .Width = 250}
        gridDias.SetBounds(15, 332, 520, 155)
        datos.Controls.AddRange({chkJuntaEnCaja, chkActivo, lblFacturas, lstFacturas, lblDias, gridDias})
        Dim btnNueva As New Button With {.Text = "Nueva", .Left = 600, .Top = 520, .Width = 120, .Height = 34}
        Dim btnGuardar As New Button With {.Text = "Guardar", .Left = 730, .Top = 520, .Width = 120, .Height = 34}
        lblEstado.SetBounds(600, 560, 550, 50)
        Controls.AddRange({chkCumplidas, gridMetas, datos, btnNueva, btnGuardar, lblEstado})
        gridDias.Columns.Add("fecha", "Fecha (dd/mm/aaaa)")
        gridDias.Columns.Add("monto", "Monto")
        gridDias.Columns(0).Width = 180 : gridDias.Columns(1).Width = 150
        AddHandler chkCumplidas.CheckedChanged, Sub() Cargar()
        ' Picking a provider by hand lists its open invoices, none checked.
        AddHandler cboProveedor.SelectedIndexChanged, Sub() If Not cargando Then CargarFacturas(Nothing)
        AddHandler btnNueva.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, Sub() Guardar()
        ' A named handler is used so Cargar can detach it with RemoveHandler while rebinding.
        AddHandler gridMetas.SelectionChanged, AddressOf MostrarSeleccionada

        Try
            ' El renglon 0 ("todas") no es una sucursal que pague.
            For Each r As DataRow In ClienteApi.ObtenerSucursalesConAcceso().Rows
                If CInt(r("id")) > 0 Then cboSucursal.Items.Add(New ElementoCombo(CInt(r("id")), Convert.ToString(r("nombre"))))
            Next
            For Each r As DataRow In ClienteApi.ObtenerProveedoresParaCombo().Rows
                cboProveedor.Items.Add(New ElementoCombo(CInt(r("id")), Convert.ToString(r("nombre"))))
            Next
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
        ' Limpiar runs before Cargar so the panel starts as a new meta. Cargar detaches the
        ' selection handler, so binding the list does not load a meta over it.
        Limpiar()
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    ' Al mostrarse, la rejilla elige sola su primer renglon: la ficha empieza vacia.
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        gridMetas.ClearSelection()
        Limpiar()
    End Sub

    Private Sub Cargar()
        Try
            ' The checkbox decides whether fulfilled metas come back too; its CheckedChanged
            ' handler calls Cargar again.
            metas = ClienteApi.ObtenerMetasPago(0, chkCumplidas.Checked)
            ' Detached while binding and clearing the selection, because both raise
            ' SelectionChanged, which would fetch and show a meta nobody chose.
            RemoveHandler gridMetas.SelectionChanged, AddressOf MostrarSeleccionada
            ' The anonymous type's property names become the column names, so an "Id" column
            ' exists; it is hidden below but MostrarSeleccionada still reads it.
            gridMetas.DataSource = metas.Select(Function(m) New With {m.Id, m.Proveedor, m.Sucursal, m.Concepto, m.Objetivo, m.Pagado, m.Falta}).ToList()
            gridMetas.ClearSelection()
            AddHandler gridMetas.SelectionChanged, AddressOf MostrarSeleccionada
            If gridMetas.Columns.Contains("Id") Then gridMetas.Columns("Id").Visible = False
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Back to a new meta. Setting the provider to -1 raises SelectedIndexChanged; CargarFacturas
    ''' then finds no provider and leaves the invoice list empty.
    ''' </summary>
    Private Sub Limpiar()
        metaId = 0
        txtConcepto.Clear()
        cboProveedor.SelectedIndex = -1
        ' The session's main branch is preselected. If it is not among the loaded branches, Elegir
        ' leaves nothing selected.
        Elegir(cboSucursal, Sesion.SucursalPrincipalID)
        chkJuntaEnCaja.Checked = True : chkActivo.Checked = True
        lstFacturas.Items.Clear() : facturas.Clear()
        gridDias.Rows.Clear()
        lblEstado.Text = ""
    End Sub

    ''' <summary>Las facturas abiertas del proveedor, mas las ya ligadas a la meta (marcadas).</summary>
    Private Sub CargarFacturas(meta As MetaPagoDTO)
        ' Invoices linked to the meta come first and checked, then the provider's open invoices
        ' not already listed, unchecked. Example: meta documents 10 and 11, open documents 11 and
        ' 12, gives 10 checked, 11 checked, 12 unchecked.
        lstFacturas.Items.Clear() : facturas.Clear()
        Dim prov = TryCast(cboProveedor.SelectedItem, ElementoCombo)
        ' Without a provider the list stays empty, so Guardar stops at "choose at least one
        ' invoice".
        If prov Is Nothing Then Return
        Try
            If meta IsNot Nothing Then
                For Each d In meta.Documentos
                    facturas.Add(d.DocumentoId)
                    lstFacturas.Items.Add($"{d.Folio}  {d.Fecha:dd/MM/yyyy}  total {FormatoPos.MonedaConSigno(d.Total)}  saldo {FormatoPos.MonedaConSigno(d.Saldo)}", True)
                Next
            End If
            ' A null answer is treated as no open invoices. On an exception, whatever was added so
            ' far stays listed and the error shows in the status label.
            For Each d In If(ClienteApi.ObtenerDocumentosAbiertosProveedor(prov.Id), New List(Of DocumentoAbiertoDTO))
                ' The duplicate check works on document ids, so an invoice already linked and
                ' still open appears once, checked.
                If facturas.Contains(d.DocumentoId) Then Continue For
                facturas.Add(d.DocumentoId)
                lstFacturas.Items.Add($"{d.Folio}  {d.Fecha:dd/MM/yyyy}  total {FormatoPos.MonedaConSigno(d.Total)}  saldo {FormatoPos.MonedaConSigno(d.Saldo)}", False)
            Next
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub MostrarSeleccionada(sender As Object, e As EventArgs)
        ' After ClearSelection no row is selected. Both checks make sure a cleared selection does
        ' not reload a meta.
        If gridMetas.CurrentRow Is Nothing OrElse gridMetas.SelectedRows.Count = 0 Then Return
        Try
            ' Detail comes from the server using the hidden Id cell. If nothing comes back, the
            ' panel keeps what it had.
            Dim m = ClienteApi.ObtenerMetaPago(CInt(gridMetas.CurrentRow.Cells("Id").Value))
            If m Is Nothing Then Return
            metaId = m.Id
            Elegir(cboSucursal, m.SucursalId)
            cargando = True
            Elegir(cboProveedor, m.ProveedorId)
            cargando = False
            txtConcepto.Text = m.Concepto
            chkJuntaEnCaja.Checked = m.JuntaEnCaja : chkActivo.Checked = m.Activo
            ' Loading happens here with the meta itself, so its linked invoices come out checked.
            ' That would not happen from the provider handler, which passes Nothing.
            CargarFacturas(m)
            gridDias.Rows.Clear()
            For Each p In m.Parcialidades
                ' Written in the same dd/MM/yyyy and 0.00 shapes that Guardar parses back, both
                ' under the current culture.
                gridDias.Rows.Add(p.Fecha.ToString("dd/MM/yyyy"), p.Monto.ToString("0.00"))
            Next
            Avisar($"Objetivo {FormatoPos.MonedaConSigno(m.Objetivo)}, pagado {FormatoPos.MonedaConSigno(m.Pagado)}, falta {FormatoPos.MonedaConSigno(m.Falta)}.", True)
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Clearing first means an id not in the list leaves nothing selected. Every item must be an
    ''' ElementoCombo or the cast throws.
    ''' </summary>
    Private Shared Sub Elegir(cbo As ComboBox, id As Integer)
        cbo.SelectedIndex = -1
        For i = 0 To cbo.Items.Count - 1
            If CType(cbo.Items(i), ElementoCombo).Id = id Then cbo.SelectedIndex = i
        Next
    End Sub

    Private Sub Guardar()
        Dim sucursal = TryCast(cboSucursal.SelectedItem, ElementoCombo)
        Dim prov = TryCast(cboProveedor.SelectedItem, ElementoCombo)
        ' Checks run in order (branch, provider, at least one checked invoice, then each day row),
        ' and the first one that fails stops with its message.
        If sucursal Is Nothing Then Avisar("Elige la sucursal que paga.", False) : Return
        If prov Is Nothing Then Avisar("Elige el proveedor.", False) : Return
        If lstFacturas.CheckedIndices.Count = 0 Then Avisar("Elige al menos una factura por pagar.", False) : Return
        Dim dias As New List(Of MetaParcialidadDTO)
        For Each r As DataGridViewRow In gridDias.Rows
            ' Only the grid's blank new row is skipped. Any other row with a bad or empty date or
            ' amount stops the whole save, and nothing is sent.
            If r.IsNewRow Then Continue For
            Dim fecha As Date, monto As Decimal
            If Not Date.TryParseExact(Convert.ToString(r.Cells(0).Value), "dd/MM/yyyy", Nothing, Globalization.DateTimeStyles.None, fecha) OrElse
               Not Decimal.TryParse(Convert.ToString(r.Cells(1).Value), monto) Then
                Avisar("Cada dia de pago lleva su fecha (dd/mm/aaaa) y su monto.", False) : Return
            End If
            dias.Add(New MetaParcialidadDTO With {.Fecha = fecha, .Monto = monto})
        Next
        Try
            ' Checked indices are translated to document ids through facturas. Example: facturas
            ' {10, 11, 12} with indices 0 and 2 checked sends 10 and 12.
            metaId = ClienteApi.GuardarMetaPago(New GuardarMetaPagoRequestDTO With {.Id = metaId, .SucursalId = sucursal.Id, .ProveedorId = prov.Id,
                .Concepto = txtConcepto.Text.Trim(), .JuntaEnCaja = chkJuntaEnCaja.Checked, .Activo = chkActivo.Checked,
                .Documentos = lstFacturas.CheckedIndices.Cast(Of Integer)().Select(Function(i) facturas(i)).ToList(), .Parcialidades = dias})
            Avisar("Meta de pago guardada.", True)
            ' The list is reloaded so the new totals show; the panel keeps the saved meta and its
            ' new metaId.
            Cargar()
        Catch ex As Exception
            Avisar("No se pudo guardar: " & ex.Message, False)
        End Try
    End Sub

    Private Sub Avisar(texto As String, bien As Boolean)
        ' Green for success, red for errors; the same label holds the pending-balance summary for
        ' a selected meta.
        lblEstado.ForeColor = If(bien, Color.SeaGreen, Color.Firebrick)
        lblEstado.Text = texto
    End Sub

    ''' <summary>
    ''' Combo item carrying an id; ToString gives the label the ComboBox displays.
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
