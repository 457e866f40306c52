''' <summary>
''' Lists sales documents still to be invoiced for a branch and date range, and lets the user stamp
''' one, group several into a global invoice, or change a document's client, CFDI use, payment
''' method or payment form. Buscar rebuilds the grid from ClienteApi and is called again after
''' client changes, stampings and global-invoice generation, so those changes show the server's
''' state. The `cargando` flag is raised whenever the code itself writes to bound rows, so
''' CambioDeCelda ignores those writes instead of calling the server. PintarFilas and
''' PintarBotonFacturar recompute cell read-only states and the main button caption from the bound
''' DataTable after loads and edits. A single marked cash sale (PUE/01) that is above the cash limit
''' or already partly invoiced is sent to FacturarEnPartes instead of being stamped as one invoice.
''' </summary>
Public Class FacturarDocumentosCapturadosForm

    ''' <summary>
    ''' True while the code itself rebinds the grid or writes values into bound rows; CambioDeCelda
    ''' returns at once while it is set, so those writes do not send another change to the server.
    ''' </summary>
    Private cargando As Boolean

    Public Sub New()
        MyBase.New()
        Text = "Facturar documentos capturados"
        Width = 1240
        Height = 620
        ' Construir has to run first because it creates the combo, date pickers and grid columns
        ' that CargarSucursales and Buscar fill; the first Buscar runs with both dates at today,
        ' so the form opens on today's documents.
        Construir()
        CargarSucursales()
        Buscar(Nothing, EventArgs.Empty)
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Controls.Add(New Label With {.Text = "Sucursal", .Left = 20, .Top = 20, .Width = 60})
        cboSucursal.SetBounds(85, 17, 220, 24)
        ' DropDownList keeps the user to the branch entries loaded by CargarSucursales.
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList
        Controls.Add(cboSucursal)

        Controls.Add(New Label With {.Text = "Desde", .Left = 330, .Top = 20, .Width = 50})
        dtpDesde.SetBounds(385, 17, 120, 24)
        dtpDesde.Value = Date.Today
        Controls.Add(dtpDesde)

        Controls.Add(New Label With {.Text = "Hasta", .Left = 520, .Top = 20, .Width = 50})
        dtpHasta.SetBounds(575, 17, 120, 24)
        dtpHasta.Value = Date.Today
        Controls.Add(dtpHasta)

        Dim btnBuscar As New Button With {.Text = "Buscar", .Left = 720, .Top = 16, .Width = 100}
        ' Buscar has the EventHandler signature, so it can be wired directly and also called by
        ' hand with Nothing and EventArgs.Empty.
        AddHandler btnBuscar.Click, AddressOf Buscar
        Controls.Add(btnBuscar)

        Dim btnHoy As New Button With {.Text = "Tickets de hoy", .Left = 830, .Top = 16, .Width = 130}
        ' Resets both dates to today before searching, whatever range was set before.
        AddHandler btnHoy.Click, Sub()
                                     dtpDesde.Value = Date.Today
                                     dtpHasta.Value = Date.Today
                                     Buscar(Nothing, EventArgs.Empty)
                                 End Sub
        Controls.Add(btnHoy)

        grid.SetBounds(20, 56, 1180, 440)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        ' Only the columns defined below are shown; other server columns such as cliente_id,
        ' forma_cambiable, uso_cambiable and facturado_partes stay in the DataTable, where the
        ' code reads them, but are not displayed.
        grid.AutoGenerateColumns = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        ' The only column the user can tick; it binds to the "seleccionado" column that Buscar
        ' adds to each loaded table.
        grid.Columns.Add(New DataGridViewCheckBoxColumn With {.Name = "seleccionado", .DataPropertyName = "seleccionado", .HeaderText = "", .Width = 40, .AutoSizeMode = DataGridViewAutoSizeColumnMode.None})
        ' Hidden, but its value is the document id sent in every server call made from this form.
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "id", .DataPropertyName = "id", .HeaderText = "ID", .Visible = False})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "fecha", .DataPropertyName = "fecha", .HeaderText = "Fecha/hora", .FillWeight = 140, .ReadOnly = True})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "folio", .DataPropertyName = "folio", .HeaderText = "Folio", .FillWeight = 90, .ReadOnly = True})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "tipo", .DataPropertyName = "tipo", .HeaderText = "Tipo", .FillWeight = 140, .ReadOnly = True})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "sucursal", .DataPropertyName = "sucursal", .HeaderText = "Sucursal", .FillWeight = 120, .ReadOnly = True})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "cliente", .DataPropertyName = "cliente", .HeaderText = "Cliente", .FillWeight = 170, .ReadOnly = True})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "total", .DataPropertyName = "total", .HeaderText = "Total", .FillWeight = 100, .ReadOnly = True, .DefaultCellStyle = New DataGridViewCellStyle With {.Alignment = DataGridViewContentAlignment.MiddleRight}})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "uso_cfdi", .DataPropertyName = "uso_cfdi", .HeaderText = "Uso CFDI", .FillWeight = 70, .ReadOnly = True})
        ' The method list is fixed locally to the two keys PUE and PPD; PintarFilas, CambioDeCelda
        ' and EsEfectivoEnPartes compare against these literal keys.
        Dim metodos As New DataTable
        metodos.Columns.Add("clave", GetType(String))
        metodos.Columns.Add("texto", GetType(String))
        metodos.Rows.Add("PUE", "PUE - Una exhibición")
        metodos.Rows.Add("PPD", "PPD - Parcialidades")
        grid.Columns.Add(New DataGridViewComboBoxColumn With {.Name = "metodo_pago", .DataPropertyName = "metodo_pago", .HeaderText = "Método", .FillWeight = 165,
                                                              .DataSource = metodos, .ValueMember = "clave", .DisplayMember = "texto", .FlatStyle = FlatStyle.Flat, .DisplayStyle = DataGridViewComboBoxDisplayStyle.ComboBox})
        ' The payment-form list is built once, when the form is constructed, and is not reloaded
        ' by later searches.
        grid.Columns.Add(New DataGridViewComboBoxColumn With {.Name = "forma_pago", .DataPropertyName = "forma_pago", .HeaderText = "Forma de pago", .FillWeight = 170,
                                                              .DataSource = CatalogoFormas(), .ValueMember = "clave", .DisplayMember = "texto", .FlatStyle = FlatStyle.Flat, .DisplayStyle = DataGridViewComboBoxDisplayStyle.ComboBox})
        ' Commits a checkbox or combo edit as soon as the cell becomes dirty, so CellValueChanged
        ' fires on the click or selection itself; without it, marking a row would not refresh the
        ' button caption until the user left the cell.
        AddHandler grid.CurrentCellDirtyStateChanged, Sub() If grid.IsCurrentCellDirty Then grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
        AddHandler grid.CellValueChanged, AddressOf CambioDeCelda
        ' A bound value missing from a combo's list, for example a forma_pago key the catalog
        ' lacks, would raise DataError; the exception is suppressed so the grid keeps working.
        AddHandler grid.DataError, Sub(s, ev) ev.ThrowException = False
        ' Per-cell ReadOnly depends on row data, so it is reapplied each time binding completes.
        AddHandler grid.DataBindingComplete, Sub() PintarFilas()
        Controls.Add(grid)

        btnFacturarUno.SetBounds(20, 510, 220, 34)
        AddHandler btnFacturarUno.Click, AddressOf FacturarUno
        Controls.Add(btnFacturarUno)

        btnFacturaGlobal.SetBounds(260, 510, 220, 34)
        AddHandler btnFacturaGlobal.Click, AddressOf FacturarGlobal
        Controls.Add(btnFacturaGlobal)

        btnUsoCfdi.SetBounds(500, 510, 220, 34)
        AddHandler btnUsoCfdi.Click, Sub() CambiarUsoCfdi()
        Controls.Add(btnUsoCfdi)

        btnCliente.SetBounds(740, 510, 220, 34)
        AddHandler btnCliente.Click, Sub() CambiarCliente()
        Controls.Add(btnCliente)

        ' KeyPreview lets the form see F8 and F9 before the focused control, the grid included,
        ' handles them.
        KeyPreview = True
        AddHandler KeyDown, Sub(s, e)
                                If e.KeyCode = Keys.F9 Then
                                    e.SuppressKeyPress = True
                                    CambiarUsoCfdi()
                                End If
                                If e.KeyCode = Keys.F8 Then
                                    e.SuppressKeyPress = True
                                    CambiarCliente()
                                End If
                            End Sub

        ' Bottom-left anchoring keeps the buttons below the grid, which grows with the form.
        For Each b As Button In {btnFacturarUno, btnFacturaGlobal, btnUsoCfdi, btnCliente}
            b.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Next
    End Sub

    ''' <summary>
    ''' Builds the branch list with an entry of id 0 first and then only the branches
    ''' Sesion.PuedeVerSucursal allows; Buscar passes that 0 to ObtenerDocumentosPorFacturar like
    ''' any other id.
    ''' </summary>
    Private Sub CargarSucursales()
        Dim suc As New DataTable
        suc.Columns.Add("id", GetType(Integer))
        suc.Columns.Add("nombre", GetType(String))
        suc.Rows.Add(0, "Todas (con acceso)")
        For Each drs As DataRow In ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True).Rows
            If Sesion.PuedeVerSucursal(drs("id")) Then suc.Rows.Add(Convert.ToInt32(drs("id")), drs("nombre").ToString())
        Next
        ' Until ValueMember is set, SelectedValue returns the DataRowView itself; Buscar checks
        ' for that case and sends Nothing instead of failing on CInt.
        cboSucursal.DataSource = suc
        cboSucursal.DisplayMember = "nombre"
        cboSucursal.ValueMember = "id"
    End Sub

    Private Sub Buscar(sender As Object, e As EventArgs)
        ' Nothing when no branch is selected or the combo returns a row view; otherwise the
        ' selected integer id, 0 included.
        Dim sucId As Integer? = If(cboSucursal.SelectedValue IsNot Nothing AndAlso Not TypeOf cboSucursal.SelectedValue Is DataRowView, CType(CInt(cboSucursal.SelectedValue), Integer?), Nothing)
        Dim lista As DataTable = ClienteApi.ObtenerDocumentosPorFacturar(sucId, dtpDesde.Value, dtpHasta.Value)
        ' Rows already in the table get DBNull here, not False, because DefaultValue is set only
        ' after the column is added; each reader of seleccionado therefore checks IsNull first.
        ' Each reload is a new table, so all marks are lost.
        lista.Columns.Add("seleccionado", GetType(Boolean)).DefaultValue = False
        ' Adds the two editable columns as strings when the server omits them, so the combo
        ' columns and the code reading metodo_pago and forma_pago always find them.
        For Each c In {"metodo_pago", "forma_pago"}
            If Not lista.Columns.Contains(c) Then lista.Columns.Add(c, GetType(String))
        Next
        ' Rebinding raises CellValueChanged for the loaded values; the flag makes CambioDeCelda
        ' skip them.
        cargando = True
        grid.DataSource = lista
        cargando = False
        ' After a reload no row is marked, so this resets the caption to the single-invoice text.
        PintarBotonFacturar()
    End Sub

    ''' <summary>
    ''' -1 means the limit has not been fetched yet; after the first successful call, the value is
    ''' kept for the life of the form.
    ''' </summary>
    Private _tope As Decimal = -1D
    Private Function TopeEfectivo() As Decimal
        ' The server is asked again only while the cached value is negative, so a negative answer
        ' leads to a new query on the next call.
        If _tope < 0D Then
            Try
                _tope = ClienteApi.LimiteEfectivoFactura()
            Catch
                ' If the call fails, 2000 is used and cached, so the server is not asked again for
                ' this form.
                _tope = 2000D
            End Try
        End If
        Return _tope
    End Function

    ''' <summary>
    ''' Builds the payment-form list: an empty key "(elegir)" first, then the SAT catalog, then "99"
    ''' if the catalog lacked it. A description that already starts with its key is used as is;
    ''' otherwise the key is prefixed, so id "03" with "Transferencia" becomes "03 - Transferencia".
    ''' Any catalog error is swallowed, leaving just the empty and 99 entries.
    ''' </summary>
    Private Shared Function CatalogoFormas() As DataTable
        Dim t As New DataTable
        t.Columns.Add("clave", GetType(String))
        t.Columns.Add("texto", GetType(String))
        t.Rows.Add("", "(elegir)")
        Try
            Dim formas As DataTable = ClienteApi.ObtenerCatalogoSatCombo("cat_sat_forma_pago")
            If formas IsNot Nothing Then
                For Each dr As DataRow In formas.Rows
                    Dim clave As String = dr("id").ToString().Trim()
                    Dim texto As String = dr("descripcion").ToString().Trim()
                    t.Rows.Add(clave, If(texto.StartsWith(clave), texto, clave & " - " & texto))
                Next
            End If
        Catch
        End Try
        ' Needed because CambioDeCelda writes "99" into forma_pago for PPD rows; without this
        ' entry those cells would hit DataError and show blank.
        If t.Select("clave='99'").Length = 0 Then t.Rows.Add("99", "99 - Por definir")
        Return t
    End Function

    ''' <summary>
    ''' Method and form are editable only when the row's forma_cambiable is true; a missing column
    ''' or null value counts as not changeable. The form is also locked for PPD rows, whose form is
    ''' shown as 99.
    ''' </summary>
    Private Sub PintarFilas()
        For Each r As DataGridViewRow In grid.Rows
            Dim rv As DataRowView = TryCast(r.DataBoundItem, DataRowView)
            If rv Is Nothing Then Continue For
            Dim cambiable As Boolean = rv.Row.Table.Columns.Contains("forma_cambiable") AndAlso Not rv.Row.IsNull("forma_cambiable") AndAlso Convert.ToBoolean(rv.Row("forma_cambiable"))
            r.Cells("metodo_pago").ReadOnly = Not cambiable
            r.Cells("forma_pago").ReadOnly = Not cambiable OrElse Convert.ToString(rv.Row("metodo_pago")) = "PPD"
        Next
    End Sub

    Private Sub CambioDeCelda(sender As Object, e As DataGridViewCellEventArgs)
        ' Ignores edits made by the code itself and header events, which carry a row index of -1.
        If cargando OrElse e.RowIndex < 0 Then Return
        Dim columna As String = grid.Columns(e.ColumnIndex).Name
        ' Ticking a row only changes which row is marked, so only the button caption needs
        ' refreshing.
        If columna = "seleccionado" Then
            PintarBotonFacturar()
            Return
        End If
        If columna = "metodo_pago" OrElse columna = "forma_pago" Then
            Dim drv As DataRowView = TryCast(grid.Rows(e.RowIndex).DataBoundItem, DataRowView)
            If drv Is Nothing Then Return
            Dim r As DataRow = drv.Row
            Dim metodo As String = Convert.ToString(r("metodo_pago"))
            Dim forma As String = Convert.ToString(r("forma_pago"))
            ' For PPD the form is not sent: an empty string goes to the server instead of whatever
            ' the cell showed.
            If metodo = "PPD" Then forma = ""
            ' A PUE row still carrying the PPD placeholder 99 is sent with an empty form. For
            ' example, switching a row from PPD to PUE sends ("", "PUE"), and the server's answer
            ' decides what the row shows.
            If metodo = "PUE" AndAlso forma = "99" Then forma = ""
            ' The server's answer is written back into the row below; the flag stops those writes
            ' from calling back into this method.
            cargando = True
            Try
                Dim res As FacturacionElectronicaPos.ResumenTimbradoDTO = ClienteApi.CambiarFormaPagoCfdi(Convert.ToInt64(r("id")), forma, metodo)
                r("metodo_pago") = res.MetodoPago
                ' The grid shows 99 for PPD, the returned form for PUE, or empty when the server
                ' returns none.
                r("forma_pago") = If(res.MetodoPago = "PPD", "99", If(res.FormaPago, ""))
            Catch ex As Exception
                MessageBox.Show("No se pudo cambiar la forma de pago: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                ' After a failed change, the row is reset to the server's stored values; if that
                ' read also fails, the row keeps the user's unsaved edit.
                Try
                    Dim res As FacturacionElectronicaPos.ResumenTimbradoDTO = ClienteApi.ObtenerResumenTimbrado(Convert.ToInt64(r("id")))
                    r("metodo_pago") = res.MetodoPago
                    r("forma_pago") = If(res.MetodoPago = "PPD", "99", If(res.FormaPago, ""))
                Catch
                End Try
            Finally
                cargando = False
            End Try
            ' The method may have changed, so the form cell's read-only state and the button
            ' caption are recomputed.
            PintarFilas()
            PintarBotonFacturar()
        End If
    End Sub

    ''' <summary>Un documento se puede facturar "en partes de efectivo" cuando su contado
    ''' (PUE/01) supera el tope legal del efectivo o ya se facturo en parte: se programa
    ''' la cantidad de facturas de efectivo y se van emitiendo.</summary>
    Private Function EsEfectivoEnPartes(fila As DataRow) As Boolean
        If fila Is Nothing Then Return False
        Dim tope As Decimal = TopeEfectivo()
        ' A limit of zero or less, or Decimal.MaxValue, turns splitting off entirely.
        If tope <= 0D OrElse tope = Decimal.MaxValue Then Return False
        ' Also requires a changeable form, a client on the document, and the row currently showing
        ' exactly PUE with form 01.
        If Not fila.Table.Columns.Contains("forma_cambiable") OrElse fila.IsNull("forma_cambiable") OrElse Not Convert.ToBoolean(fila("forma_cambiable")) Then Return False
        If fila.IsNull("cliente_id") Then Return False
        If Convert.ToString(fila("metodo_pago")) <> "PUE" OrElse Convert.ToString(fila("forma_pago")) <> "01" Then Return False
        Dim facturado As Decimal = If(fila.Table.Columns.Contains("facturado_partes") AndAlso Not fila.IsNull("facturado_partes"), Convert.ToDecimal(fila("facturado_partes")), 0D)
        ' With a limit of 2000: a total of 3500 qualifies; a total of 1500 with 500 already
        ' invoiced in parts qualifies; a total of 1500 with nothing invoiced does not.
        Return Convert.ToDecimal(fila("total")) > tope OrElse facturado > 0D
    End Function

    ''' <summary>El documento marcado con el checkbox, si hay exactamente uno.</summary>
    Private Function FilaMarcadaUnica() As DataRow
        Dim t As DataTable = TryCast(grid.DataSource, DataTable)
        If t Is Nothing Then Return Nothing
        ' Returns Nothing both when no row is marked and when two or more are.
        Dim marcados As List(Of DataRow) = t.AsEnumerable().Where(Function(f) Not f.IsNull("seleccionado") AndAlso Convert.ToBoolean(f("seleccionado"))).ToList()
        Return If(marcados.Count = 1, marcados(0), Nothing)
    End Function

    ''' <summary>
    ''' Shows the split caption with the cash limit only when exactly one marked row qualifies for
    ''' split invoicing; otherwise it shows the plain single-invoice text.
    ''' </summary>
    Private Sub PintarBotonFacturar()
        Dim fila As DataRow = FilaMarcadaUnica()
        If EsEfectivoEnPartes(fila) Then
            btnFacturarUno.Text = "Facturar en partes de $" & FormatoPos.Moneda(TopeEfectivo())
        Else
            btnFacturarUno.Text = "Facturar seleccionado"
        End If
    End Sub

    ''' <summary>
    ''' Ids of the marked rows in table order; an empty list when no table is bound.
    ''' </summary>
    Private Function ObtenerSeleccionados() As List(Of Long)
        Dim ids As New List(Of Long)
        Dim t As DataTable = TryCast(grid.DataSource, DataTable)
        If t Is Nothing Then Return ids
        For Each r As DataRow In t.Rows
            If Not r.IsNull("seleccionado") AndAlso Convert.ToBoolean(r("seleccionado")) Then ids.Add(Convert.ToInt64(r("id")))
        Next
        Return ids
    End Function

    ''' <summary>
    ''' One marked row wins; two or more marked rows give Nothing even if the cursor is on a row;
    ''' with none marked, the row under the cursor is used, or Nothing if there is none.
    ''' </summary>
    Private Function FilaParaUso() As DataRow
        Dim t As DataTable = TryCast(grid.DataSource, DataTable)
        If t Is Nothing Then Return Nothing
        Dim marcados As List(Of DataRow) = t.AsEnumerable().Where(Function(f) Not f.IsNull("seleccionado") AndAlso Convert.ToBoolean(f("seleccionado"))).ToList()
        If marcados.Count = 1 Then Return marcados(0)
        If marcados.Count > 1 Then Return Nothing
        Dim drv As DataRowView = TryCast(grid.CurrentRow?.DataBoundItem, DataRowView)
        Return If(drv Is Nothing, Nothing, drv.Row)
    End Function

    ''' <summary>
    ''' Used by the button and by F8. A successful change reloads the whole list, so all marks are
    ''' cleared.
    ''' </summary>
    Private Sub CambiarCliente()
        Dim fila As DataRow = FilaParaUso()
        If fila Is Nothing Then MessageBox.Show("Marca (o coloca el cursor en) un solo documento para cambiarle el cliente.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        Using f As New BusquedaClienteForm(False)
            ' Cancelling, or a dialog result without a valid client id, ends here with nothing
            ' changed.
            If f.ShowDialog(Me) <> DialogResult.OK OrElse f.SelectedClienteId <= 0 Then Return
            Try
                ClienteApi.CambiarClienteDocumento(Convert.ToInt64(fila("id")), f.SelectedClienteId, Sesion.UsuarioActualID)
                Buscar(Nothing, EventArgs.Empty)
            Catch ex As Exception
                MessageBox.Show("No se pudo cambiar el cliente: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    Private Sub CambiarUsoCfdi()
        Dim fila As DataRow = FilaParaUso()
        If fila Is Nothing Then MessageBox.Show("Marca (o coloca el cursor en) un solo documento para cambiarle el uso del CFDI.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        ' Only an explicit false blocks the change; a missing column or null value lets the user
        ' pick a new use.
        If fila.Table.Columns.Contains("uso_cambiable") AndAlso Not fila.IsNull("uso_cambiable") AndAlso Not Convert.ToBoolean(fila("uso_cambiable")) Then
            MessageBox.Show("El uso de este documento lo fija el SAT (" & Convert.ToString(fila("uso_cfdi")) & "): factura global S01, nota de credito G02.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The document's client, or Nothing if it has none, goes to the picker along with the
        ' current use.
        Dim clienteId As Integer? = If(Not fila.IsNull("cliente_id"), CType(Convert.ToInt32(fila("cliente_id")), Integer?), Nothing)
        Dim docId As Long = Convert.ToInt64(fila("id"))
        Using f As New BuscarUsoCfdiForm(clienteId, Convert.ToString(fila("uso_cfdi")), "")
            ' An empty key from the picker means no choice was made.
            If f.ShowDialog(Me) <> DialogResult.OK OrElse f.SelectedClave = "" Then Return
            Try
                ' The use returned by the server is written straight into the row instead of
                ' reloading, so marks and scroll position are kept.
                fila("uso_cfdi") = ClienteApi.CambiarUsoCfdi(docId, f.SelectedClave, Sesion.UsuarioActualID)
            Catch ex As Exception
                MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    Private Sub FacturarUno(sender As Object, e As EventArgs)
        ' Exactly one mark is required, so FilaMarcadaUnica below returns that same row.
        Dim sel As List(Of Long) = ObtenerSeleccionados()
        If sel.Count <> 1 Then
            MessageBox.Show("Marca exactamente un documento para facturarlo individualmente (para varios, usa 'Generar factura global').", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim fila As DataRow = FilaMarcadaUnica()
        If EsEfectivoEnPartes(fila) Then
            ' el forma_pago capturado por el cajero (generalmente una tarjeta) se
            ' reemplaza por contado: cada factura de efectivo lleva 01 con PUE
            FacturarEnPartes(fila)
            Return
        End If
        Dim formaSug As String = ""
        Dim metodoSug As String = ""
        ' Pedir returns False when the user cancels the summary; nothing is stamped then. On True,
        ' formaSug and metodoSug decide the path below.
        If ResumenTimbradoForm.Pedir(Me, sel(0), formaSug, metodoSug) Then
            If fila IsNot Nothing AndAlso metodoSug = "PUE" AndAlso formaSug = "01" Then
                ' dejan el PUE puesto desde el desplegable (por si ya no se capturo
                ' el documento asi) y la guardan ellos mismos antes de timbrar
                cargando = True
                ' These local writes run under cargando, so CambioDeCelda does not send them; the
                ' server gets the pair only through the explicit call below.
                fila("metodo_pago") = "PUE"
                fila("forma_pago") = "01"
                cargando = False
                ' The split test is repeated with the PUE/01 pair just chosen. The server is
                ' updated first, and the document is split only if that update succeeds.
                If EsEfectivoEnPartes(fila) Then
                    Try
                        ClienteApi.CambiarFormaPagoCfdi(sel(0), formaSug, metodoSug)
                    Catch ex As Exception
                        MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return
                    End Try
                    FacturarEnPartes(fila)
                    Return
                End If
            End If
            ' Any other choice, or a PUE/01 document that does not need splitting, is stamped as a
            ' single invoice with the chosen form and method.
            Cursor = Cursors.WaitCursor
            Dim res As FacturacionElectronicaPos.ResultadoTimbradoDTO
            Try
                res = ClienteApi.TimbrarDocumento(sel(0), Sesion.UsuarioActualID, Nothing, formaSug, metodoSug)
            Catch ex As Exception
                Cursor = Cursors.Default
                MessageBox.Show("No se pudo timbrar: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try
            Cursor = Cursors.Default
            ' On success, sending the CFDI by email is offered before the reload; on failure, the
            ' grid is left as it was.
            If res.Exitoso Then
                EnviarCfdiCorreoForm.OfrecerTrasTimbrar(Me, sel(0), res.Uuid, Nothing, False)
                Buscar(sender, e)
            Else
                MessageBox.Show("No se pudo timbrar: " & res.MensajeError, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
    End Sub

    ''' <summary>Factura en partes de $tope un documento capturado de contado que rebasa
    ''' el tope legal del efectivo. Igual aplica cuando un ticket ya se facturo en
    ''' partes y quedo resto.</summary>
    Private Sub FacturarEnPartes(fila As DataRow)
        ' Asks the server for the split plan first; an empty plan means nothing is left to
        ' invoice, so the list is reloaded to drop the document.
        Dim docId As Long = Convert.ToInt64(fila("id"))
        Dim folio As String = Convert.ToString(fila("folio"))
        Dim cliente As String = Convert.ToString(fila("cliente"))
        Dim propuesta As FacturacionElectronicaPos.PropuestaPartesTicketDTO
        Try
            propuesta = ClienteApi.ProponerPartesTicket(docId)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        If propuesta.Facturas.Count = 0 Then
            MessageBox.Show(folio & " ya está facturado completo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Buscar(Nothing, EventArgs.Empty)
            Return
        End If
        Dim resumen As New System.Text.StringBuilder
        For Each fac As FacturacionElectronicaPos.ParteFacturaTicketDTO In propuesta.Facturas
            ' One line per planned invoice with its total and line count, followed by an indented
            ' line per ticket line.
            resumen.AppendLine("  Factura " & fac.Numero & " · $" & FormatoPos.Moneda(fac.Total) & " · " & fac.Renglones.Count & If(fac.Renglones.Count = 1, " renglón", " renglones"))
            For Each r As FacturacionElectronicaPos.ParteRenglonTicketDTO In fac.Renglones
                resumen.AppendLine("      " & FormatoPos.CantidadPrecisa(r.Cantidad) & " " & r.Descripcion & " · $" & FormatoPos.Moneda(r.Total))
            Next
        Next
        ' Added to the question only when part of the ticket has already been invoiced.
        Dim ya As String = If(propuesta.YaFacturado > 0D, "Ya se facturaron $" & FormatoPos.Moneda(propuesta.YaFacturado) & "; se factura lo que falta." & vbCrLf, "")
        ' The default button is No, so pressing Enter does not stamp.
        If MessageBox.Show("¿Facturar " & folio & " a " & cliente & " en " & propuesta.Facturas.Count & If(propuesta.Facturas.Count = 1, " factura", " facturas") & " de efectivo (01, PUE), de hasta $" & FormatoPos.Moneda(propuesta.Tope) & " cada una?" & vbCrLf &
                           ya & vbCrLf & resumen.ToString() & vbCrLf &
                           "Esto timbra ante el SAT y consume un timbre real por factura.", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Cursor = Cursors.WaitCursor
        Dim res As FacturacionElectronicaPos.ResultadoFacturaEnPartesDTO = Nothing
        Dim mensajeError As String = ""
        Try
            ' All parts are stamped in one server call. It may stamp some invoices and still
            ' report an error; an exception leaves res as Nothing, so the message counts zero
            ' stamped.
            res = ClienteApi.FacturarTicketEnPartes(docId, Sesion.UsuarioActualID)
            mensajeError = res.MensajeError
        Catch ex As Exception
            mensajeError = ex.Message
        End Try
        Cursor = Cursors.Default
        If Not String.IsNullOrEmpty(mensajeError) Then
            MessageBox.Show("No se pudo timbrar todo: " & mensajeError & vbCrLf & vbCrLf &
                            "Se timbraron " & If(res Is Nothing, 0, res.Facturas.Count) & " de " & propuesta.Facturas.Count & ". " &
                            "Lo que falta se vuelve a facturar en partes desde aquí.", Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
        ' Sending by email is offered for each invoice that was stamped, even when the run ended
        ' with an error.
        If res IsNot Nothing Then
            For Each r As FacturacionElectronicaPos.ResultadoTimbradoDTO In res.Facturas
                EnviarCfdiCorreoForm.OfrecerTrasTimbrar(Me, r.DocumentoId, r.Uuid, Nothing, False)
            Next
        End If
        ' Reloads in every case after the call, so the remaining balance or the finished document
        ' shows as the server now has it.
        Buscar(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Needs at least one marked document and a confirmation; the server only groups the documents
    ''' and returns the new document's id. The list is reloaded afterwards, and the new document can
    ''' then be stamped through FacturarUno.
    ''' </summary>
    Private Sub FacturarGlobal(sender As Object, e As EventArgs)
        Dim sel As List(Of Long) = ObtenerSeleccionados()
        If sel.Count = 0 Then
            MessageBox.Show("Marca uno o mas documentos para agruparlos en una factura global.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If MessageBox.Show("¿Generar una factura global con " & sel.Count & " documento(s) seleccionado(s)?" & Environment.NewLine &
                           "Esto NO timbra todavia ni consume timbre -- solo agrupa los documentos. " &
                           "Despues selecciona la factura global generada en esta lista y usa 'Facturar seleccionado' para timbrarla.", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Try
            Dim docGlobalId As Long = ClienteApi.GenerarFacturaGlobal(sel, Sesion.UsuarioActualID)
            MessageBox.Show("Factura global generada (documento " & docGlobalId & "). Ya aparece en la " &
                            "lista de abajo -- seleccionala y presiona 'Facturar seleccionado' para timbrarla ante el SAT.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Buscar(sender, e)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
