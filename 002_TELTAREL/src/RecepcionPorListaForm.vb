''' <summary>
''' Lets the user enter, for the maquilador whose id the constructor receives, the kilos delivered
''' of each product on its maquila price list, and registers each product as its own reception
''' before printing one sheet for all of them. Cargar fills a DataTable from ClienteApi and binds it
''' to the grid. Editing Kilos, the only writable column, runs KilosCambio, which asks the server
''' for a proposed consumption, caches it in consumos and recomputes the row. Resumir totals the
''' captured rows, and Registrar sends them one at a time, stopping at the first failure. The
''' cargando flag keeps the grid handler from reacting to cells the code writes itself.
''' </summary>
Public Class RecepcionPorListaForm
    Inherits Form

    Private ReadOnly maquiladorId As Integer
    Private maquilador As MaquiladorInfoDTO
    Private ReadOnly cboAlmacenPt As New ComboBox
    Private ReadOnly txtObservaciones As New TextBox
    Private ReadOnly grid As New DataGridView
    Private ReadOnly lblResumen As New Label With {
        .Font = New Font(DefaultFont.FontFamily, 11, FontStyle.Bold),
        .Height = 30
    }
    Private ReadOnly btnRegistrar As New Button With {.Text = "Registrar la visita e imprimir la hoja", .Width = 330, .Height = 40}

    ' Consumos propuestos (BOM) por fila, indexados por la posición de la fila en la tabla.
    Private ReadOnly consumos As New Dictionary(Of Integer, List(Of LineaConsumoMaquilaDTO))
    Private tabla As DataTable
    ''' <summary>
    ''' Must be set around every write the code makes to Kilos; otherwise CellValueChanged would
    ''' call KilosCambio again from inside KilosCambio or Registrar.
    ''' </summary>
    Private cargando As Boolean = False

    Public Sub New(maquiladorId As Integer)
        Me.maquiladorId = maquiladorId
        Text = "Recepcion por lista"
        Width = 1400 : Height = 800
        MinimumSize = New Size(1100, 600)
        StartPosition = FormStartPosition.CenterScreen

        ' Construir has to run before Cargar, because Cargar binds data to the grid and sets
        ' column properties on it.
        Construir()
        modMaquilaUi.EnlazarCombo(cboAlmacenPt, modMaquilaUi.TablaAlmacenesPropios())
        Cargar()

        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.NoAplica(Me)
    End Sub

    Private Sub Construir()
        Dim grupo As New GroupBox With {.Text = "Visita", .Left = 16, .Top = 12, .Height = 112, .Width = Me.ClientSize.Width - 32, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Me.Controls.Add(grupo)

        cboAlmacenPt.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(grupo, "Entra al almacen", 16, 30, cboAlmacenPt, 360, 24, 130, Nothing)
        UiHelpers.AgregarCampo(grupo, "Observaciones", 16, 68, txtObservaciones, grupo.Width - 190, 24, 130, Nothing)
        txtObservaciones.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right

        grid.SetBounds(16, 134, Me.ClientSize.Width - 32, Me.ClientSize.Height - 134 - 120)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Bottom Or AnchorStyles.Right
        modMaquilaUi.ConfigurarGridLectura(grid)
        grid.ReadOnly = False
        Me.Controls.Add(grid)

        AddHandler grid.CurrentCellDirtyStateChanged, Sub()
                                                          ' Commits the pending edit as soon as the cell turns
                                                          ' dirty, so CellValueChanged is raised without
                                                          ' waiting for the user to leave the cell.
                                                          If grid.IsCurrentCellDirty Then grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
                                                      End Sub
        AddHandler grid.CellValueChanged, Sub(s, e)
                                              ' A negative row index means a header cell.
                                              If e.RowIndex < 0 OrElse cargando Then Return
                                              If grid.Columns(e.ColumnIndex).Name = "Kilos" Then KilosCambio(e.RowIndex)
                                          End Sub

        lblResumen.SetBounds(16, Me.ClientSize.Height - 108, Me.ClientSize.Width - 32, 30)
        lblResumen.Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        Me.Controls.Add(lblResumen)

        btnRegistrar.SetBounds(Me.ClientSize.Width - 346, Me.ClientSize.Height - 62, btnRegistrar.Width, btnRegistrar.Height)
        btnRegistrar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Me.Controls.Add(btnRegistrar)
        AddHandler btnRegistrar.Click, Sub() Registrar()
    End Sub

    Private Sub Cargar()
        cargando = True
        Try
            maquilador = ClienteApi.ObtenerMaquilador(maquiladorId)
            Text = "Recepcion por lista - " & maquilador.ProveedorNombre

            tabla = New DataTable
            tabla.Columns.Add("ArticuloId", GetType(Integer))
            tabla.Columns.Add("Codigo", GetType(String))
            tabla.Columns.Add("Producto", GetType(String))
            tabla.Columns.Add("Presentacion", GetType(String))
            tabla.Columns.Add("Precio", GetType(Decimal))
            tabla.Columns.Add("Kilos", GetType(Decimal))
            tabla.Columns.Add("Valor", GetType(Decimal))
            tabla.Columns.Add("Maquila", GetType(Decimal))
            tabla.Columns.Add("CostoTotal", GetType(Decimal))

            ' Los precios de maquila viven como articulos: solo se listan los surtidos y activos.
            For Each linea In ClienteApi.ListarPreciosMaquila(maquiladorId, True)
                ' The computed columns start at 0 rather than DBNull, so the CDec calls in Resumir
                ' and Registrar work on rows nobody has edited.
                tabla.Rows.Add(linea.ArticuloId, linea.Codigo, linea.Articulo, linea.Presentacion, linea.Precio, 0D, 0D, 0D, 0D)
            Next
            grid.DataSource = tabla

            modMaquilaUi.OcultarColumnas(grid, "ArticuloId")
            modMaquilaUi.Encabezado(grid, "Codigo", "Codigo")
            modMaquilaUi.Encabezado(grid, "Producto", "Producto")
            modMaquilaUi.Encabezado(grid, "Presentacion", "Presentacion")
            modMaquilaUi.Encabezado(grid, "Precio", "Precio por kilo")
            modMaquilaUi.Encabezado(grid, "Kilos", "Kilos que trajo")
            modMaquilaUi.Encabezado(grid, "Valor", "Valor de la mercancia")
            modMaquilaUi.Encabezado(grid, "Maquila", "Total de maquila")
            modMaquilaUi.Encabezado(grid, "CostoTotal", "Costo total")
            modMaquilaUi.FormatoNumerico(grid, "Precio", "Kilos", "Valor", "Maquila", "CostoTotal")
            For Each c As DataGridViewColumn In grid.Columns
                ' Every other column comes from the price list or is calculated, so only Kilos
                ' accepts input.
                c.ReadOnly = c.Name <> "Kilos"
            Next
            grid.Columns("Kilos").DefaultCellStyle.BackColor = Color.FromArgb(255, 251, 224)

            ' This message stays visible because Resumir returns before it overwrites the label
            ' when the table has no rows.
            If tabla.Rows.Count = 0 Then
                lblResumen.Text = "Este maquilador no tiene lista de precios: se arma en Maquila > Lista de precios de maquila."
            End If
        Catch ex As Exception
            ' If ObtenerMaquilador fails, tabla stays Nothing and Resumir then disables the
            ' register button.
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            cargando = False
        End Try
        Resumir()
    End Sub

    Private Sub KilosCambio(indice As Integer)
        ' After sorting, the grid index can differ from the table position, so the row is found
        ' through its bound DataRowView and the index is recomputed against tabla.
        Dim fila = CType(grid.Rows(indice).DataBoundItem, DataRowView).Row
        indice = tabla.Rows.IndexOf(fila)
        ' A cleared cell comes back as DBNull; it is reset to 0 with cargando set, so the write
        ' does not re-enter this method.
        If IsDBNull(fila("Kilos")) Then
            cargando = True
            fila("Kilos") = 0D
            cargando = False
        End If
        Dim kilos As Decimal = CDec(fila("Kilos"))
        Dim valor As Decimal = 0D

        ' The old proposal is dropped first, so zero kilos or a failed request leaves no
        ' consumption cached, and Registrar then sends an empty list for this row.
        consumos.Remove(indice)
        If kilos > 0 Then
            Try
                Dim consumo = ClienteApi.ProponerConsumoMaquila(CInt(fila("ArticuloId")), kilos, maquilador.AlmacenId)
                consumos(indice) = consumo
                ' Valor is the sum of declared quantity times unit cost over the proposed lines,
                ' e.g. 2 × 15 + 0.5 × 40 = 50.
                valor = consumo.Sum(Function(l) l.CantidadDeclarada * l.CostoUnitario)
            Catch ex As Exception
                MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If

        ' Maquila is kilos times the price per kilo, e.g. 12.5 kg × 8 = 100. It is computed even
        ' when the proposal failed, so CostoTotal is then 0 + 100.
        Dim maquila As Decimal = kilos * CDec(fila("Precio"))
        cargando = True
        fila("Valor") = valor
        fila("Maquila") = maquila
        ' CostoTotal is 0 for kilos at or below zero; otherwise it is Valor plus Maquila, e.g. 50
        ' + 100 = 150.
        fila("CostoTotal") = If(kilos > 0, valor + maquila, 0D)
        cargando = False
        Resumir()
    End Sub

    Private Sub Resumir()
        If tabla Is Nothing Then
            btnRegistrar.Enabled = False
            Return
        End If
        Dim capturados As Integer = 0
        Dim kilos As Decimal = 0D
        Dim valor As Decimal = 0D
        Dim maquila As Decimal = 0D
        For Each fila As DataRow In tabla.Rows
            ' Rows with zero or negative kilos count neither in the totals nor toward enabling the
            ' button.
            If CDec(fila("Kilos")) <= 0 Then Continue For
            capturados += 1
            kilos += CDec(fila("Kilos"))
            valor += CDec(fila("Valor"))
            maquila += CDec(fila("Maquila"))
        Next
        If tabla.Rows.Count = 0 Then
            Return
        End If
        ' Example: 2 rows of 10 and 5 kg give "2 producto(s) · 15 kg", followed by the summed
        ' Valor, Maquila and their sum, formatted as money.
        lblResumen.Text = capturados & " producto(s) · " & FormatoPos.CantidadPrecisa(kilos) & " kg · mercancia " & FormatoPos.MonedaConSigno(valor) & " · maquila " & FormatoPos.MonedaConSigno(maquila) & " · costo total " & FormatoPos.MonedaConSigno(valor + maquila)
        btnRegistrar.Enabled = capturados > 0
    End Sub

    Private Sub Registrar()
        ' Pushes any cell still in edit mode into the table before the rows are read.
        grid.EndEdit()
        Dim almacenId As Integer? = modMaquilaUi.ValorCombo(cboAlmacenPt)
        If Not almacenId.HasValue Then
            MessageBox.Show("Selecciona el almacen donde entra el producto terminado.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Uses the same rule as Resumir, kilos above zero, so the confirmation count matches the
        ' summary.
        Dim capturados = tabla.Rows.Cast(Of DataRow)().Where(Function(r) CDec(r("Kilos")) > 0).ToList()
        If capturados.Count = 0 Then
            MessageBox.Show("Captura los kilos que trajo de al menos un producto.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim subtotal As Decimal = capturados.Sum(Function(r) CDec(r("Maquila")))
        Dim tasaAplicada As Decimal = If(maquilador.AplicaIva, maquilador.TasaIva, 0D)
        ' Tax applies only to the Maquila subtotal and is rounded to 4 decimals, e.g. 1000 at 0.16
        ' gives 1160; it appears only in the confirmation text.
        Dim total As Decimal = subtotal + Math.Round(subtotal * tasaAplicada, 4)
        ' The default button is No, so pressing Enter does not register anything.
        If MessageBox.Show("Vas a registrar la visita de " & maquilador.ProveedorNombre & ":" & vbCrLf & capturados.Count & " producto(s), una recepcion y una CxP por cada uno." & vbCrLf & "Total a pagar por la maquila: " & FormatoPos.MonedaConSigno(total) & vbCrLf & vbCrLf & "Confirmas?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return

        Dim registradas As New List(Of Long)
        Dim fallo As String = ""
        For Each fila In capturados
            Dim indice = tabla.Rows.IndexOf(fila)
            ' The position in tabla is the key into consumos; only lines with a declared quantity
            ' above 0 are sent.
            Dim consumo = If(consumos.ContainsKey(indice), consumos(indice).Where(Function(l) l.CantidadDeclarada > 0).ToList(), New List(Of LineaConsumoMaquilaDTO))
            Try
                Dim resultado = ClienteApi.RegistrarRecepcionMaquila(maquiladorId, CInt(fila("ArticuloId")), CDec(fila("Kilos")), almacenId.Value, CDec(fila("Precio")), consumo, Sesion.UsuarioActualID, txtObservaciones.Text.Trim(), Nothing, Nothing, fila("Presentacion").ToString())
                registradas.Add(resultado.RecepcionId)
                ' A registered row is cleared so pressing the button again does not send it twice.
                cargando = True
                fila("Kilos") = 0D
                fila("Valor") = 0D
                fila("Maquila") = 0D
                fila("CostoTotal") = 0D
                cargando = False
                consumos.Remove(indice)
            Catch ex As Exception
                ' The loop stops at the first failure: earlier rows are already registered and
                ' cleared, and later rows keep their kilos.
                fallo = fila("Producto").ToString() & ": " & ex.Message
                Exit For
            End Try
        Next

        ' The sheet covers only the receptions that were registered; if printing fails, those
        ' receptions are not undone.
        If registradas.Count > 0 Then
            Try
                FormatosImpresosForm.ImprimirPdf(ClienteApi.PdfRecepcionesMaquila(registradas), "recepcion-maquila.pdf")
            Catch ex As Exception
                MessageBox.Show("Las recepciones quedaron, pero no se pudo armar la hoja: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End If

        If fallo <> "" Then
            ' Recomputes the summary so it shows only the rows still pending; the form stays open
            ' after a partial failure and closes only when every row succeeded.
            Resumir()
            MessageBox.Show("Se registraron " & registradas.Count & " de " & capturados.Count & ". Fallo " & fallo & vbCrLf & vbCrLf & "Lo ya registrado no se repite: abre la pantalla de nuevo para capturar lo que falta.", Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            Close()
        End If
    End Sub
End Class
