' Lists the sister companies from ClienteApi.ObtenerHermanas in a grid whose rows are added in
' list order, so a selected row's index picks its DTO from hermanas. Selecting a row copies that
' DTO's rules into the checkboxes, the cost combo and the date picker, and shows its balances on
' each side. Guardar sends the edited rules for the selected company's client account and then
' reloads. The SelectionChanged handler is detached during each reload so that half-filled rows
' are never read.
Imports HermanasAlCostoPos

''' <summary>
''' Empresas hermanas: cada empresa del grupo con su cuenta de cliente y de proveedor aqui, lo que se
''' deben (aqui y alla) y sus reglas: si se le vende al costo, con que costo (promedio o ultimo), si
''' acepta surtido parcial y si sus pagos se aplican solos desde una fecha. La lista sale de
''' /api/hermanas; Guardar manda las reglas a /api/hermanas/{clienteId}/config.
''' </summary>
Public Class EmpresasHermanasForm
    Inherits Form

    ''' <summary>
    ''' Columns are not generated: the constructor adds six, which Rows.Add fills by position.
    ''' </summary>
    Private ReadOnly grid As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False, .AutoGenerateColumns = False}
    Private ReadOnly chkAlCosto As New CheckBox With {.Text = "Se le vende al costo", .AutoSize = True}
    Private ReadOnly cboCosto As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly chkParcial As New CheckBox With {.Text = "Acepta surtido parcial", .AutoSize = True}
    Private ReadOnly chkPagosAuto As New CheckBox With {.Text = "Sus pagos se aplican solos", .AutoSize = True}
    ''' <summary>
    ''' An unchecked box means no start date, and Guardar then sends Nothing.
    ''' </summary>
    Private ReadOnly dtpPagosDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short, .ShowCheckBox = True, .Checked = False}
    Private ReadOnly lblCuentas As New Label With {.AutoSize = False}
    Private ReadOnly lblEstado As New Label With {.AutoSize = False}

    ''' <summary>
    ''' Replaced on each Cargar; grid row i shows hermanas(i).
    ''' </summary>
    Private hermanas As New List(Of HermanaCatalogoDTO)
    ''' <summary>
    ''' Nothing until a row is selected; Guardar refuses to run without it.
    ''' </summary>
    Private actual As HermanaCatalogoDTO

    Public Sub New()
        Text = "Empresas hermanas"
        Width = 1200
        Height = 640
        StartPosition = FormStartPosition.CenterScreen

        For Each c In {("Nombre", "Empresa", 200), ("Rfc", "RFC", 110), ("Cliente", "Cliente aqui", 90), ("Proveedor", "Proveedor aqui", 90),
                       ("NosDebe", "Nos debe", 100), ("LeDebemos", "Le debemos", 100)}
            grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = c.Item1, .HeaderText = c.Item2, .Width = c.Item3})
        Next
        grid.SetBounds(20, 20, 700, 560)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
        Dim reglas As New GroupBox With {.Text = "Reglas de la hermana", .Left = 740, .Top = 14, .Width = 420, .Height = 220}
        chkAlCosto.SetBounds(14, 28, 250, 24)
        UiHelpers.AgregarCampo(reglas, "Costo base", 14, 66, cboCosto, 150)
        chkParcial.SetBounds(14, 98, 250, 24)
        chkPagosAuto.SetBounds(14, 130, 250, 24)
        UiHelpers.AgregarCampo(reglas, "Pagos desde", 14, 172, dtpPagosDesde, 150)
        reglas.Controls.AddRange({chkAlCosto, chkParcial, chkPagosAuto})
        ' Only these two cost bases are offered.
        cboCosto.Items.AddRange({CostoPromedio, CostoUltimo})
        lblCuentas.SetBounds(740, 242, 420, 110)
        Dim btnGuardar As New Button With {.Text = "Guardar", .Left = 740, .Top = 360, .Width = 120, .Height = 34}
        lblEstado.SetBounds(740, 404, 420, 80)
        Controls.AddRange({grid, reglas, lblCuentas, btnGuardar, lblEstado})
        AddHandler btnGuardar.Click, AddressOf Guardar
        AddHandler grid.SelectionChanged, AddressOf Elegir

        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Cargar()
        Try
            hermanas = ClienteApi.ObtenerHermanas()
            RemoveHandler grid.SelectionChanged, AddressOf Elegir
            grid.Rows.Clear()
            For Each h In hermanas
                ' Each balance column adds both sides: for example 1,000 owed here plus 250 owed
                ' there shows 1,250.
                grid.Rows.Add(h.Nombre, h.Rfc, h.ClienteCodigo, h.ProveedorCodigo, FormatoPos.Moneda(h.NosDebeAqui + h.NosDebeAlla),
                              FormatoPos.Moneda(h.LeDebemosAqui + h.LeDebemosAlla))
            Next
            grid.ClearSelection()
            AddHandler grid.SelectionChanged, AddressOf Elegir
            If hermanas.Count = 0 Then Avisar("No hay empresas hermanas: se declaran desde la ficha del cliente o del proveedor.", False)
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub Elegir(sender As Object, e As EventArgs)
        If grid.SelectedRows.Count = 0 Then Return
        ' Valid because Cargar added one row per list entry in the same order.
        actual = hermanas(grid.SelectedRows(0).Index)
        chkAlCosto.Checked = actual.VendeAlCosto
        ' Any CostoBase other than CostoUltimo shows as CostoPromedio.
        cboCosto.SelectedItem = If(actual.CostoBase = CostoUltimo, CostoUltimo, CostoPromedio)
        chkParcial.Checked = actual.SurtidoParcial
        chkPagosAuto.Checked = actual.PagosAutomatico
        ' Without a date the picker is only unchecked; its old Value stays but is not sent.
        dtpPagosDesde.Checked = actual.PagosDesde.HasValue
        If actual.PagosDesde.HasValue Then dtpPagosDesde.Value = actual.PagosDesde.Value
        lblCuentas.Text = $"Nos debe aqui: {FormatoPos.Moneda(actual.NosDebeAqui)}   alla: {FormatoPos.Moneda(actual.NosDebeAlla)}{Environment.NewLine}" &
            $"Le debemos aqui: {FormatoPos.Moneda(actual.LeDebemosAqui)}   alla: {FormatoPos.Moneda(actual.LeDebemosAlla)}{Environment.NewLine}" &
            $"Sus pagos llegan a: {If(actual.PagosRepositorio = "", "(sin cuenta)", actual.PagosRepositorio)} {actual.PagosBanco}"
        lblEstado.Text = ""
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        If actual Is Nothing Then
            Avisar("Elige la empresa hermana cuyas reglas quieres guardar.", False)
            Return
        End If
        ' The rules are stored under the client account, so a sister company that has only a
        ' supplier account cannot save them.
        If actual.ClienteId = 0 Then
            Avisar("Esta hermana no tiene cuenta de cliente aqui; declarala primero en el catalogo de clientes.", False)
            Return
        End If
        Try
            Dim r = ClienteApi.GuardarConfigHermana(actual.ClienteId, chkAlCosto.Checked, CStr(cboCosto.SelectedItem), chkParcial.Checked,
                                                    If(dtpPagosDesde.Checked, dtpPagosDesde.Value.Date, CType(Nothing, Date?)), chkPagosAuto.Checked)
            Cargar()
            ' The server's Mensaje is shown when it comes back, and "Guardado." otherwise.
            Avisar(If(r?.Mensaje, "Guardado."), True)
        Catch ex As Exception
            Avisar("No se pudo guardar: " & ex.Message, False)
        End Try
    End Sub

    Private Sub Avisar(texto As String, bien As Boolean)
        lblEstado.ForeColor = If(bien, Color.SeaGreen, Color.Firebrick)
        lblEstado.Text = texto
    End Sub
End Class
