''' <summary>
''' Facturacion electronica de documentos capturados en la tienda -- tickets, ventas
''' y documentos nativos del sistema central -- en un rango de fechas y por sucursal.
''' Ofrece dos modos: timbrar un documento individualmente o
''' agruparlos en UNA factura global.
''' </summary>
Public Class FacturarDocumentosCapturadosForm
    Inherits Form

    ''' <summary>
    ''' Its data source is built in CargarSucursales. The first entry, "Todas (con acceso)", has id
    ''' 0, and each later entry is the id of a branch the session is allowed to see.
    ''' </summary>
    Private ReadOnly cboSucursal As New ComboBox()
    Private ReadOnly dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly btnFacturarUno As New Button() With {.Text = "Facturar seleccionado"}
    Private ReadOnly btnFacturaGlobal As New Button() With {.Text = "Generar factura global"}
    Private ReadOnly btnUsoCfdi As New Button() With {.Text = "Cambiar uso del CFDI (F9)"}

    ''' <summary>
    ''' Order matters. Construir creates the controls, CargarSucursales fills the combo, and only
    ''' then can Buscar read a branch and the two dates. The theme is applied last so it reaches
    ''' every control already added.
    ''' </summary>
    Public Sub New()
        Text = "Facturar documentos capturados"
        Width = 1000
        Height = 620
        Construir()
        CargarSucursales()
        Buscar(Nothing, EventArgs.Empty)
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Controls.Add(New Label() With {.Text = "Sucursal", .Left = 20, .Top = 20, .Width = 60})
        cboSucursal.SetBounds(85, 17, 220, 24)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList
        Controls.Add(cboSucursal)

        Controls.Add(New Label() With {.Text = "Desde", .Left = 330, .Top = 20, .Width = 50})
        dtpDesde.SetBounds(385, 17, 120, 24)
        ' Both pickers start at today, so the first search in the constructor lists only today's
        ' documents.
        dtpDesde.Value = Date.Today
        Controls.Add(dtpDesde)

        Controls.Add(New Label() With {.Text = "Hasta", .Left = 520, .Top = 20, .Width = 50})
        dtpHasta.SetBounds(575, 17, 120, 24)
        dtpHasta.Value = Date.Today
        Controls.Add(dtpHasta)

        Dim btnBuscar As New Button() With {.Text = "Buscar", .Left = 720, .Top = 16, .Width = 100}
        AddHandler btnBuscar.Click, AddressOf Buscar
        Controls.Add(btnBuscar)

        Dim btnHoy As New Button() With {.Text = "Tickets de hoy", .Left = 830, .Top = 16, .Width = 130}
        ' Resets both ends of the range to today and searches again with the branch currently
        ' chosen.
        AddHandler btnHoy.Click, Sub()
                                     dtpDesde.Value = Date.Today
                                     dtpHasta.Value = Date.Today
                                     Buscar(Nothing, EventArgs.Empty)
                                 End Sub
        Controls.Add(btnHoy)

        grid.SetBounds(20, 56, 940, 440)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        ' Only the columns declared below are shown. Other columns returned by the API stay in the
        ' bound DataTable, where CambiarUsoCfdi still reads them: cliente_id and uso_cambiable.
        grid.AutoGenerateColumns = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        ' Bound to the "seleccionado" column that Buscar appends to each table it loads. It is the
        ' only editable column.
        grid.Columns.Add(New DataGridViewCheckBoxColumn() With {.Name = "seleccionado", .DataPropertyName = "seleccionado", .HeaderText = "", .Width = 40, .AutoSizeMode = DataGridViewAutoSizeColumnMode.None})
        ' Hidden, but ObtenerSeleccionados and CambiarUsoCfdi read it as the document id passed to
        ' the API.
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "id", .DataPropertyName = "id", .HeaderText = "ID", .Visible = False})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "fecha", .DataPropertyName = "fecha", .HeaderText = "Fecha/hora", .FillWeight = 140, .ReadOnly = True})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "folio", .DataPropertyName = "folio", .HeaderText = "Folio", .FillWeight = 90, .ReadOnly = True})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "tipo", .DataPropertyName = "tipo", .HeaderText = "Tipo", .FillWeight = 140, .ReadOnly = True})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "sucursal", .DataPropertyName = "sucursal", .HeaderText = "Sucursal", .FillWeight = 120, .ReadOnly = True})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "cliente", .DataPropertyName = "cliente", .HeaderText = "Cliente", .FillWeight = 200, .ReadOnly = True})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "total", .DataPropertyName = "total", .HeaderText = "Total", .FillWeight = 100, .ReadOnly = True, .DefaultCellStyle = New DataGridViewCellStyle() With {.Alignment = DataGridViewContentAlignment.MiddleRight}})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "uso_cfdi", .DataPropertyName = "uso_cfdi", .HeaderText = "Uso CFDI", .FillWeight = 70, .ReadOnly = True})
        ' Commits each checkbox toggle straight to the bound DataRow, so the routines that scan
        ' "seleccionado" see the change without waiting for the cell to end its edit.
        AddHandler grid.CurrentCellDirtyStateChanged, Sub()
                                                          If grid.IsCurrentCellDirty Then grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
                                                      End Sub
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

        ' KeyPreview lets the form see F9 even while the grid has focus. SuppressKeyPress keeps
        ' the key from also reaching the focused control.
        KeyPreview = True
        AddHandler KeyDown, Sub(s, e)
                                If e.KeyCode = Keys.F9 Then
                                    e.SuppressKeyPress = True
                                    CambiarUsoCfdi()
                                End If
                            End Sub

        For Each b In {btnFacturarUno, btnFacturaGlobal, btnUsoCfdi}
            b.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Next
    End Sub

    ''' <summary>
    ''' Builds a local id/nombre table rather than binding the catalog directly. This puts the "all"
    ''' entry first and leaves out branches for which Sesion.PuedeVerSucursal is false.
    ''' </summary>
    Private Sub CargarSucursales()
        Dim tabla As New DataTable()
        tabla.Columns.Add("id", GetType(Integer))
        tabla.Columns.Add("nombre", GetType(String))
        tabla.Rows.Add(0, "Todas (con acceso)")
        Dim sucursales As DataTable = ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True)
        For Each fila As DataRow In sucursales.Rows
            If Sesion.PuedeVerSucursal(fila("id")) Then
                tabla.Rows.Add(Convert.ToInt32(fila("id")), fila("nombre").ToString())
            End If
        Next
        ' DataSource is set before ValueMember, so SelectedValue can briefly be a DataRowView.
        ' Buscar guards against that case.
        cboSucursal.DataSource = tabla
        cboSucursal.DisplayMember = "nombre"
        cboSucursal.ValueMember = "id"
    End Sub

    ''' <summary>
    ''' If SelectedValue is missing or still a DataRowView, idSucursal stays Nothing. Choosing
    ''' "Todas" sends 0, not Nothing.
    ''' </summary>
    Private Sub Buscar(sender As Object, e As EventArgs)
        Dim idSucursal As Integer? = Nothing
        If cboSucursal.SelectedValue IsNot Nothing AndAlso Not TypeOf cboSucursal.SelectedValue Is DataRowView Then
            idSucursal = CInt(cboSucursal.SelectedValue)
        End If
        Dim tabla As DataTable = ClienteApi.ObtenerDocumentosPorFacturar(idSucursal, dtpDesde.Value, dtpHasta.Value)
        ' The column is added after the rows already exist, so those rows hold DBNull rather than
        ' False. That is why every reader checks IsNull before converting. Replacing DataSource
        ' also discards any earlier marks.
        tabla.Columns.Add("seleccionado", GetType(Boolean)).DefaultValue = False
        grid.DataSource = tabla
    End Sub

    ''' <summary>
    ''' Returns the ids of the marked rows in table order. The list is empty when nothing is marked
    ''' or nothing is bound.
    ''' </summary>
    Private Function ObtenerSeleccionados() As List(Of Long)
        Dim seleccionados As New List(Of Long)()
        Dim tabla As DataTable = TryCast(grid.DataSource, DataTable)
        If tabla Is Nothing Then Return seleccionados
        For Each fila As DataRow In tabla.Rows
            If Not fila.IsNull("seleccionado") AndAlso Convert.ToBoolean(fila("seleccionado")) Then
                seleccionados.Add(Convert.ToInt64(fila("id")))
            End If
        Next
        Return seleccionados
    End Function

    ''' <summary>Fila del grid sobre la que aplica el cambio de uso del CFDI:
    ''' la fila seleccionada con checkbox si hay exactamente una; si no, la fila
    ''' del cursor. Devuelve Nothing si no hay una sola fila de donde elegir.</summary>
    Private Function FilaParaUso() As DataRow
        Dim tabla As DataTable = TryCast(grid.DataSource, DataTable)
        If tabla Is Nothing Then Return Nothing
        ' The marked rows take priority over the cursor. One marked row returns that row. Two or
        ' more return Nothing even if the cursor is on a row. With none marked, the cursor row is
        ' used.
        Dim marcadas = tabla.AsEnumerable().Where(Function(f) Not f.IsNull("seleccionado") AndAlso Convert.ToBoolean(f("seleccionado"))).ToList()
        If marcadas.Count = 1 Then Return marcadas(0)
        If marcadas.Count > 1 Then Return Nothing
        ' With no current row, or a current row that is not backed by a DataRowView, the result is
        ' Nothing.
        Dim vista = TryCast(grid.CurrentRow?.DataBoundItem, DataRowView)
        Return If(vista Is Nothing, Nothing, vista.Row)
    End Function

    Private Sub CambiarUsoCfdi()
        Dim fila = FilaParaUso()
        If fila Is Nothing Then
            MessageBox.Show("Marca (o coloca el cursor en) un solo documento para cambiarle el uso del CFDI.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' The block applies only when the table has uso_cambiable and its value is explicitly
        ' False. A missing column or a null value allows the change.
        If fila.Table.Columns.Contains("uso_cambiable") AndAlso Not fila.IsNull("uso_cambiable") AndAlso Not Convert.ToBoolean(fila("uso_cambiable")) Then
            MessageBox.Show("El uso de este documento lo fija el SAT (" & Convert.ToString(fila("uso_cfdi")) & "): factura global S01, nota de credito G02.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' A null cliente_id is passed as Nothing, so the dialog opens without a client.
        Dim idCliente As Integer? = If(fila.IsNull("cliente_id"), CType(Nothing, Integer?), Convert.ToInt32(fila("cliente_id")))
        Dim idDoc As Long = Convert.ToInt64(fila("id"))
        Using buscador As New BuscarUsoCfdiForm(idCliente, Convert.ToString(fila("uso_cfdi")), "")
            ' Cancelling the dialog, or accepting with an empty key, leaves the document
            ' untouched.
            If buscador.ShowDialog(Me) = DialogResult.OK AndAlso buscador.SelectedClave <> "" Then
                Try
                    ' The row shows the value returned by the API, not the key picked in the
                    ' dialog. If the call throws, the row keeps its old value.
                    fila("uso_cfdi") = ClienteApi.CambiarUsoCfdi(idDoc, buscador.SelectedClave, Sesion.UsuarioActualID)
                Catch ex As Exception
                    MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If
        End Using
    End Sub

    Private Sub FacturarUno(sender As Object, e As EventArgs)
        Dim seleccionados = ObtenerSeleccionados()
        ' Zero or several marks are rejected; several documents go through the global flow
        ' instead.
        If seleccionados.Count <> 1 Then
            MessageBox.Show("Marca exactamente un documento para facturarlo individualmente (para varios, usa 'Generar factura global').", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim infoUso As String = ""
        ' Exactly one row is marked at this point, so FilaParaUso returns that marked row rather
        ' than the cursor row.
        Dim filaUso = FilaParaUso()
        If filaUso IsNot Nothing AndAlso filaUso.Table.Columns.Contains("uso_cfdi") Then
            infoUso = Environment.NewLine & "Uso del CFDI: " & Convert.ToString(filaUso("uso_cfdi"))
        End If
        ' MessageBoxDefaultButton.Button2 makes "No" the default, so pressing Enter does not
        ' consume a stamp.
        If MessageBox.Show("¿Timbrar este documento ante el SAT?" & infoUso & Environment.NewLine & "Esto consume un timbre real segun la cuenta de Facturama configurada.", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Dim resultado = ClienteApi.TimbrarDocumento(seleccionados(0), Sesion.UsuarioActualID, Nothing)
        If resultado.Exitoso Then
            ' On success the email offer comes first, then the list is reloaded. On failure the
            ' list is not reloaded and the mark is kept so the user can retry.
            EnviarCfdiCorreoForm.OfrecerTrasTimbrar(Me, seleccionados(0), resultado.Uuid, Nothing, False)
            Buscar(sender, e)
        Else
            MessageBox.Show("No se pudo timbrar: " & resultado.MensajeError, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    ''' <summary>
    ''' Grouping is the first of two steps. This creates the global document without stamping it,
    ''' and FacturarUno stamps it later once it appears in the reloaded list. A single marked
    ''' document is accepted here too.
    ''' </summary>
    Private Sub FacturarGlobal(sender As Object, e As EventArgs)
        Dim seleccionados = ObtenerSeleccionados()
        If seleccionados.Count = 0 Then
            MessageBox.Show("Marca uno o mas documentos para agruparlos en una factura global.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If MessageBox.Show("¿Generar una factura global con " & seleccionados.Count & " documento(s) seleccionado(s)?" & Environment.NewLine & "Esto NO timbra todavia ni consume timbre -- solo agrupa los documentos. Despues selecciona la factura global generada en esta lista y usa 'Facturar seleccionado' para timbrarla.", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Try
            ' Returns the new document's id, which is shown to the user. If the call throws, the
            ' error is shown and the list is not reloaded, so the marks stay in place.
            Dim idGlobal = ClienteApi.GenerarFacturaGlobal(seleccionados, Sesion.UsuarioActualID)
            MessageBox.Show("Factura global generada (documento " & idGlobal & "). Ya aparece en la lista de abajo -- seleccionala y presiona 'Facturar seleccionado' para timbrarla ante el SAT.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Buscar(sender, e)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
