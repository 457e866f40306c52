''' <summary>
''' Lists customers in a read-only, multi-select grid filled by ClienteApi.ObtenerCatalogoClientes
''' from the search text and the invoicing combo, and shows a row count with the summed saldo_total.
''' Every refresh goes through Buscar, which runs at construction, on combo changes, after batch
''' actions and through the callbacks handed to CambiosEnVivo.Vincular and
''' modBusquedaDinamica.Vincular. Single-customer actions read the current row's hidden id through
''' ClienteElegido, where 0 means no choice, while suspend and delete act on every selected row via
''' IdsSeleccionados. Opening a customer closes this catalog and opens ClientesForm under the same
''' MDI parent; the account actions open their forms without closing it.
''' </summary>
Public Class CatalogoClientesForm
    Inherits Form

    ''' <summary>
    ''' Columns are declared on the grid before Construir adds it and before the first Buscar binds
    ''' data; the theme is applied only after the controls exist and are filled, and maximizing
    ''' waits for Shown.
    ''' </summary>
    Public Sub New()
        Text = "Catalogo general de clientes"
        Width = 1100
        Height = 650
        ' Each entry pairs a data column name from the catalog query with a header and a width in
        ' pixels; the first thirteen use ColumnaVisible and the last fourteen ColumnaOpcional, and
        ' falta_fiscal is still hidden by Buscar unless the combo is on its fourth entry.
        SelectorColumnasGrid.Declarar(grid, New SelectorColumnasGrid.ColumnaRejilla() {
            SelectorColumnasGrid.ColumnaVisible("codigo", "Codigo", 100),
            SelectorColumnasGrid.ColumnaVisible("nombre", "Nombre", 300),
            SelectorColumnasGrid.ColumnaVisible("rfc", "RFC", 130),
            SelectorColumnasGrid.ColumnaVisible("telefono", "Telefono", 110),
            SelectorColumnasGrid.ColumnaVisible("email", "Email", 200),
            SelectorColumnasGrid.ColumnaVisible("poblacion", "Poblacion", 130),
            SelectorColumnasGrid.ColumnaVisible("estado", "Estado", 110),
            SelectorColumnasGrid.ColumnaVisible("lista_precio", "Lista de precio", 120),
            SelectorColumnasGrid.ColumnaVisible("activo", "Activo", 55),
            SelectorColumnasGrid.ColumnaVisible("saldo_total", "Saldo total", 110),
            SelectorColumnasGrid.ColumnaVisible("saldo_a_favor", "Anticipo a favor", 110),
            SelectorColumnasGrid.ColumnaVisible("fecha_ultimo_cobro", "Ultimo cobro", 110),
            SelectorColumnasGrid.ColumnaVisible("falta_fiscal", "Falta para facturar", 280),
            SelectorColumnasGrid.ColumnaOpcional("razon_social", "Razon social (SAT)", 260),
            SelectorColumnasGrid.ColumnaOpcional("regimen_fiscal", "Regimen", 70),
            SelectorColumnasGrid.ColumnaOpcional("cp_fiscal", "CP fiscal", 75),
            SelectorColumnasGrid.ColumnaOpcional("uso_cfdi", "Uso CFDI", 70),
            SelectorColumnasGrid.ColumnaOpcional("validado_sat", "Validado SAT", 95),
            SelectorColumnasGrid.ColumnaOpcional("calle_numero", "Calle y numero", 200),
            SelectorColumnasGrid.ColumnaOpcional("colonia", "Colonia", 140),
            SelectorColumnasGrid.ColumnaOpcional("codigo_postal", "CP", 60),
            SelectorColumnasGrid.ColumnaOpcional("telefono2", "Telefono 2", 110),
            SelectorColumnasGrid.ColumnaOpcional("limite_credito", "Limite de credito", 110),
            SelectorColumnasGrid.ColumnaOpcional("plazo_credito_dias", "Dias de credito", 90),
            SelectorColumnasGrid.ColumnaOpcional("credito_disponible", "Credito disponible", 115),
            SelectorColumnasGrid.ColumnaOpcional("bloqueado", "Venta bloqueada", 100),
            SelectorColumnasGrid.ColumnaOpcional("fecha_alta", "Alta", 85)
        })
        Construir()
        Buscar()
        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.Vincular(Me, AddressOf Buscar, Nothing)
        AddHandler Shown, Sub() WindowState = FormWindowState.Maximized
    End Sub

    Private Sub Construir()
        Controls.Add(New Label() With {.Text = "Buscar (codigo, nombre o RFC)", .Left = 15, .Top = 15, .Width = 300, .Anchor = AnchorStyles.Left Or AnchorStyles.Top})
        ' Vertical layout: label at 15, search box from 39 to 65, button row from 72 to 114, count
        ' label from 118 to 138, grid from 140 down.
        txtFiltro.SetBounds(15, 39, 480, 26)
        txtFiltro.Anchor = AnchorStyles.Left Or AnchorStyles.Top
        Controls.Add(txtFiltro)
        ' Buscar is handed over as the callback, so the same refresh path serves typing and every
        ' other trigger.
        modBusquedaDinamica.Vincular(txtFiltro, grid, AddressOf Buscar)

        ' Renglon de conteo: acomodado DEBAJO del filtro para no traslapar el cuadro
        ' de busqueda.
        lblConteo.SetBounds(15, 118, 400, 20)
        lblConteo.Anchor = AnchorStyles.Left Or AnchorStyles.Top
        Controls.Add(lblConteo)
        ' Filtro de lista: para dejar lista la facturacion en caja, por ejemplo listar
        ' solo quienes ya pueden timbrar o solo a quienes les falta un dato.
        cboFacturar.Items.AddRange(New Object() {"Todos", "Listos para facturar",
            "Pendientes de validar en el SAT", "No listos (les falta un dato)"})
        ' Index 0 is set before the SelectedIndexChanged handler is attached, so construction does
        ' not fire an extra search; Buscar tests these indexes directly, so the item order must
        ' stay in step with it.
        cboFacturar.SelectedIndex = 0
        Dim lblFacturar As Label = Nothing
        ' The created label comes back through lblFacturar so the Load handler can align it with
        ' the combo.
        UiHelpers.AgregarCampo(Me, "Facturar", 510, 39, cboFacturar, 230, 24, 60, lblFacturar)
        AddHandler cboFacturar.SelectedIndexChanged, Sub() Buscar()

        ' FILA DE ACCIONES individual debajo del filtro. Los botones se acomodan solos.
        Dim filaBotones = FilaAcciones()
        ' Visibility comes from permission checks made once at construction; the suspend and
        ' delete buttons are always shown, and the handlers given Nothing and EventArgs.Empty
        ' ignore both.
        BotonDeFila(filaBotones, "Estado de cuenta", Sesion.TienePermiso("cxcEstadoCuenta"), Sub() AbrirMovimientos(Nothing, EventArgs.Empty))
        BotonDeFila(filaBotones, "Cobrar", Sesion.TienePermiso("cxcCobranza"), Sub() AbrirCuenta("cobrar"), True)
        BotonDeFila(filaBotones, "Agregar cargo", Sesion.TienePermiso("cxcCargo"), Sub() AbrirCuenta("cargo"))
        BotonDeFila(filaBotones, "Nuevo", Sesion.TienePermiso("posClientes"), Sub() SesionUI.AbrirFormularioConPermiso("posClientes", New ClientesForm(Nothing), MdiParent))
        BotonDeFila(filaBotones, "Validar en el SAT...", Sesion.TienePermiso("posClientes"), Sub() SesionUI.AbrirFormularioConPermiso("posClientes", New ValidarClientesSatForm(), MdiParent))
        BotonDeFila(filaBotones, "Suspender seleccionados", True, Sub() DesactivarSeleccionados(Nothing, EventArgs.Empty))
        BotonDeFila(filaBotones, "Eliminar seleccionados", True, Sub() EliminarSeleccionados(Nothing, EventArgs.Empty))

        ' Width minus 30 leaves 15 pixels on each side, and height minus 155 covers the 140-pixel
        ' top plus a 15-pixel bottom margin; anchoring on all four sides keeps those margins when
        ' the form is maximized.
        grid.SetBounds(15, 140, ClientSize.Width - 30, ClientSize.Height - 155)
        grid.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right Or AnchorStyles.Bottom
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        ' Seleccion multiple para ejecutar cambios en LOTE (suspender o eliminar).
        grid.MultiSelect = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)
        ' Double-click and Enter both end in AbrirCliente, which opens the current row.
        AddHandler grid.CellDoubleClick, AddressOf AbrirCliente
        AddHandler grid.KeyDown, AddressOf GridKeyDown
        ' Alignment runs at Load, after Construir has placed every control, and lines the Facturar
        ' label and combo up with the search box.
        AddHandler Load, Sub() UiHelpers.AlinearEnFila(txtFiltro, New Control() {lblFacturar, cboFacturar})
    End Sub

    ''' <summary>
    ''' Crea una fila con FlowLayoutPanel para que los botones se acomoden automaticamente segun
    ''' su texto, sin recortes ni traslapes pese a renderizaciones distintas.
    ''' </summary>
    Private Function FilaAcciones() As FlowLayoutPanel
        ' WrapContents False keeps every button on one line; the 42-pixel height fits a 34-pixel
        ' button plus its 2-pixel top and bottom margins.
        Dim fila As New FlowLayoutPanel() With {.FlowDirection = FlowDirection.LeftToRight, .WrapContents = False}
        fila.SetBounds(15, 72, ClientSize.Width - 30, 42)
        fila.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
        Controls.Add(fila)
        Return fila
    End Function

    Private Shared Function BotonDeFila(fila As FlowLayoutPanel, texto As String, visible As Boolean,
            alClic As Action, Optional principal As Boolean = False) As Button
        ' GrowOnly autosizing with a 110 by 34 minimum lets a long caption widen its button while
        ' short ones stay at that minimum; the 8-pixel right margin spaces them.
        Dim boton As New Button() With {
            .Text = texto, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowOnly,
            .MinimumSize = New Drawing.Size(110, 34), .Padding = New Padding(6, 0, 6, 0),
            .Margin = New Padding(0, 2, 8, 2), .Visible = visible
        }
        ' Only the Cobrar button passes principal, so it alone gets the green background with
        ' white text.
        If principal Then
            boton.BackColor = Drawing.Color.FromArgb(39, 174, 96)
            boton.ForeColor = Drawing.Color.White
        End If
        AddHandler boton.Click, Sub() alClic()
        fila.Controls.Add(boton)
        Return boton
    End Function

    Private Sub GridKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then AbrirCliente(sender, e)
    End Sub

    Private Sub Buscar()
        Dim tabla = ClienteApi.ObtenerCatalogoClientes(txtFiltro.Text.Trim(),
                cboFacturar.SelectedIndex = 3,
                cboFacturar.SelectedIndex = 1,
                cboFacturar.SelectedIndex = 2)
        grid.DataSource = tabla
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        ' The falta_fiscal column only makes sense when listing customers who lack a datum, so it
        ' is shown only for index 3.
        If grid.Columns.Contains("falta_fiscal") Then grid.Columns("falta_fiscal").Visible = cboFacturar.SelectedIndex = 3
        If grid.Rows.Count > 0 Then grid.Rows(0).Selected = True
        ' Null balances count as zero; for example saldo_total values 150.50, null and 49.50 give
        ' 200.00.
        Dim deudaTotal = tabla.AsEnumerable().Sum(Function(r) If(r.IsNull("saldo_total"), 0D, Convert.ToDecimal(r("saldo_total"))))
        lblConteo.Text = grid.Rows.Count & " cliente(s)" & If(cboFacturar.SelectedIndex > 0, " " & cboFacturar.Text.ToLowerInvariant(), "") & "  ·  Deuda total: $" & FormatoPos.Moneda(deudaTotal)
    End Sub

    Private Sub AbrirCliente(sender As Object, e As EventArgs)
        ' Returns quietly when nothing is current, unlike ClienteElegido, which shows a message.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        Dim clienteId = CInt(grid.CurrentRow.Cells("id").Value)
        ' MdiParent is kept in a local before Close so the editor opens under the same parent
        ' window the catalog had.
        Dim padre = MdiParent
        Close()
        SesionUI.AbrirFormularioConPermiso("posClientes", New ClientesForm(clienteId), padre)
    End Sub

    Private Sub AbrirMovimientos(sender As Object, e As EventArgs)
        Dim clienteId = ClienteElegido()
        If clienteId = 0 Then Return
        SesionUI.AbrirFormularioConPermiso("cxcEstadoCuenta", New EstadoCuentaClienteForm(clienteId), MdiParent)
    End Sub

    Private Sub AbrirCuenta(que As String)
        Dim clienteId = ClienteElegido()
        If clienteId = 0 Then Return
        ' Any value other than "cobrar" opens the charge form.
        If que = "cobrar" Then
            SesionUI.AbrirFormularioConPermiso("cxcCobranza", New CobranzaForm(clienteId, Nothing), MdiParent)
        Else
            SesionUI.AbrirFormularioConPermiso("cxcCargo", New CargoForm(FamiliaCobranza.Normal, clienteId), MdiParent)
        End If
    End Sub

    ''' <summary>
    ''' Returns the hidden id of the current row, or 0 after asking the user to pick one; callers
    ''' treat 0 as a cancel.
    ''' </summary>
    Private Function ClienteElegido() As Integer
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            MessageBox.Show("Elige un cliente de la lista.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return 0
        End If
        Return CInt(grid.CurrentRow.Cells("id").Value)
    End Function

    ''' <summary>Ids de los clientes seleccionados (sin duplicados, sin fila nueva).</summary>
    Private Function IdsSeleccionados() As List(Of Integer)
        ' Only highlighted rows in SelectedRows count, not just the current cell; Distinct drops
        ' repeats, and an empty list means nothing was selected.
        Return grid.SelectedRows.Cast(Of DataGridViewRow)().
            Where(Function(r) Not r.IsNewRow).
            Select(Function(r) CInt(r.Cells("id").Value)).Distinct().ToList()
    End Function

    ''' <summary>Suspende a los clientes seleccionados, en lote.</summary>
    Private Sub DesactivarSeleccionados(sender As Object, e As EventArgs)
        Dim ids = IdsSeleccionados()
        If ids.Count = 0 Then
            MessageBox.Show("Selecciona al menos un cliente.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Button2 makes No the default, so pressing Enter cancels.
        If MessageBox.Show($"¿Suspender los {ids.Count} cliente(s) seleccionados?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        ClienteApi.DesactivarLote("cat_clientes", ids, "")
        ' The log gets the ids joined by commas; for ids 4 and 9 it records "4,9" with "2
        ' cliente(s) desactivados por lote".
        ClienteApi.RegistrarBitacora("DESACTIVAR_LOTE", "clientes", String.Join(",", ids), ids.Count & " cliente(s) desactivados por lote")
        MessageBox.Show($"{ids.Count} cliente(s) suspendidos.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Buscar()
    End Sub

    ''' <summary>
    ''' Elimina a los clientes seleccionados. Los que tengan ventas o saldos relacionados
    ''' se suspenden en su lugar para no romper el historial.
    ''' </summary>
    Private Sub EliminarSeleccionados(sender As Object, e As EventArgs)
        Dim ids = IdsSeleccionados()
        If ids.Count = 0 Then
            MessageBox.Show("Selecciona al menos un cliente.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If MessageBox.Show($"¿Eliminar los {ids.Count} cliente(s) seleccionados?" & Environment.NewLine &
                "Los que tengan ventas o saldos relacionados se desactivaran en vez de eliminarse.",
                Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Dim eliminados = 0, suspendidos = 0
        ' Each id is handled and logged separately: a True from EliminarOBaja is counted and
        ' logged as ELIMINAR, a False as DESACTIVAR.
        For Each id In ids
            Dim eliminado = ClienteApi.EliminarOBaja("cat_clientes", id, "")
            ClienteApi.RegistrarBitacora(If(eliminado, "ELIMINAR", "DESACTIVAR"), "clientes", id, "Eliminacion por lote")
            If eliminado Then eliminados += 1 Else suspendidos += 1
        Next
        Dim mensaje = $"{eliminados} cliente(s) eliminados."
        ' For 3 selected where one returns False the message is "2 cliente(s) eliminados." plus a
        ' second line starting "1 tenian".
        If suspendidos > 0 Then mensaje &= Environment.NewLine & $"{suspendidos} tenian ventas o saldos relacionados y se desactivaron en su lugar."
        MessageBox.Show(mensaje, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Buscar()
    End Sub

End Class
