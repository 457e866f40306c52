''' <summary>
''' Cobros aprobados por un punto de pago que no traen venta (cobro sin venta)
''' y hay que amarrarlos a la venta que cobraron. Amarrar no mueve dinero.
''' </summary>
Partial Public Class CobrosTerminalForm

    ''' <summary>
    ''' Construir runs before Cargar because Cargar fills the grid that Construir places on the
    ''' form. The theme is applied last, after both have added their controls.
    ''' </summary>
    Public Sub New()
        Text = "Cobros de terminal sin venta"
        Width = 1500
        Height = 880
        MinimumSize = New Drawing.Size(1100, 640)
        StartPosition = FormStartPosition.CenterScreen
        Construir()
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim grupoRevisar As New GroupBox() With {.Text = "Que revisar", .Left = 20, .Top = 15, .Width = 640, .Height = 100}
        Controls.Add(grupoRevisar)
        UiHelpers.AgregarCampo(grupoRevisar, "Ultimos", 20, 32, cboDias, 160, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        cboDias.Items.AddRange(New Object() {"1 dia", "7 dias", "30 dias", "90 dias"})
        ' Index 1 means 7 days in DiasElegidos. It is set before the SelectedIndexChanged handler
        ' is attached, so choosing this default does not start a load of its own. The first load
        ' comes from the constructor.
        cboDias.SelectedIndex = 1
        AddHandler cboDias.SelectedIndexChanged, Sub() Cargar()
        Dim btnBuscar As New Button() With {.Text = "Buscar", .Left = 300, .Top = 30, .Width = 110, .Height = 28}
        grupoRevisar.Controls.Add(btnBuscar)
        AddHandler btnBuscar.Click, Sub() Cargar()

        Dim grupoAmarrar As New GroupBox() With {.Text = "Amarrar el cobro elegido a su venta", .Left = 680, .Top = 15, .Width = 780, .Height = 100, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(grupoAmarrar)
        UiHelpers.AgregarCampo(grupoAmarrar, "Venta", 20, 32, txtDocumento, 150, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        ' The search dialog's callback writes the chosen sale's id into txtDocumento as text, and
        ' Amarrar later parses it back into a number.
        modBusquedaRapida.AgregarBotonBusquedaDocumento(Me, txtDocumento, "Buscar la venta que cobro este dinero (F9)", Function() New BuscarDocumentoForm("VENTAS", txtDocumento.Text, Nothing), Sub(id As Long) txtDocumento.Text = id.ToString(), Nothing)
        Dim btnAmarrar As New Button() With {.Text = "Amarrar", .Left = 320, .Top = 29, .Width = 120, .Height = 28}
        grupoAmarrar.Controls.Add(btnAmarrar)
        AddHandler btnAmarrar.Click, AddressOf Amarrar
        lblAyuda.SetBounds(460, 24, 300, 62)
        lblAyuda.Text = "Amarrar NO mueve dinero: solo dice de que venta era el cobro que ya aprobo el banco. Si el cobro no tiene venta porque nunca se emitio, la venta hay que capturarla."
        grupoAmarrar.Controls.Add(lblAyuda)

        grid.SetBounds(20, 130, 1440, 660)
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grid)
    End Sub

    ''' <summary>
    ''' Maps the combo position to a day window for the server query. Index 1, and any index not
    ''' listed (such as -1 when nothing is selected), falls to 7 days.
    ''' </summary>
    Private Function DiasElegidos() As Integer
        Select Case cboDias.SelectedIndex
            Case 0 : Return 1
            Case 2 : Return 30
            Case 3 : Return 90
            Case Else : Return 7
        End Select
    End Function

    ''' <summary>
    ''' Each call fetches the charges again for the chosen window and builds a fresh DataTable,
    ''' which replaces the grid's source. The column names "id", "importe" and "autorizacion" are
    ''' the ones Amarrar reads back from the selected row. If the call fails, only a warning is
    ''' shown and the grid keeps its previous contents.
    ''' </summary>
    Private Sub Cargar()
        Try
            Dim cobros = ClienteApi.ObtenerCobrosTerminalHuerfanos(DiasElegidos())
            Dim tabla As New DataTable()
            tabla.Columns.Add("id", GetType(Long))
            tabla.Columns.Add("fecha", GetType(DateTime))
            tabla.Columns.Add("proveedor", GetType(String))
            tabla.Columns.Add("referencia", GetType(String))
            tabla.Columns.Add("autorizacion", GetType(String))
            tabla.Columns.Add("importe", GetType(Decimal))
            tabla.Columns.Add("terminal_id", GetType(Integer))
            tabla.Columns.Add("mensaje", GetType(String))
            For Each c In cobros
                tabla.Rows.Add(c.Id, c.Fecha, c.Proveedor, c.Referencia, c.Autorizacion, c.Importe, c.TerminalId, c.Mensaje)
            Next
            grid.DataSource = tabla
            ' Headers are renamed only when the column exists, because binding generates the grid
            ' columns from the table.
            If grid.Columns.Contains("id") Then grid.Columns("id").HeaderText = "Cobro"
            If grid.Columns.Contains("terminal_id") Then grid.Columns("terminal_id").HeaderText = "Terminal"
            If grid.Columns.Contains("autorizacion") Then grid.Columns("autorizacion").HeaderText = "Autorizacion"
            ConteoGrid.FijarSustantivo(grid, "cobros sin venta")
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Amarrar(sender As Object, e As EventArgs)
        ' Both the row and its bound item are checked, so a grid with no rows or no current row
        ' stops here before any cast.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.DataBoundItem Is Nothing Then
            MessageBox.Show("Elige primero el cobro que vas a amarrar.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim documentoId As Long
        ' Only a positive whole number passes. For example, " 1234 " trims to 1234 and is
        ' accepted, while "0", "-5" or "abc" are rejected and focus goes back to the box.
        If Not Long.TryParse(txtDocumento.Text.Trim(), documentoId) OrElse documentoId <= 0 Then
            MessageBox.Show("Busca la venta a la que pertenece este cobro (F9).", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtDocumento.Focus()
            Exit Sub
        End If
        ' The bound item is a DataRowView because Cargar binds the grid to a DataTable.
        Dim fila = DirectCast(grid.CurrentRow.DataBoundItem, DataRowView)
        Dim transaccionId = Convert.ToInt64(fila("id"))
        Dim detalle = "Amarrar el cobro " & CStr(transaccionId) & " por " & FormatoPos.MonedaConSigno(Convert.ToDecimal(fila("importe"))) &
                      " (autorizacion " & Convert.ToString(fila("autorizacion")) & ") al documento " & CStr(documentoId) & "?"
        ' The default button is No (Button2), so pressing Enter on the question does not link the
        ' charge.
        If MessageBox.Show(detalle, Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Exit Sub
        Try
            ' The box is cleared and the list reloaded only after the server call succeeds. If the
            ' call fails, the typed sale id stays in the box so the user can try again.
            ClienteApi.AmarrarCobroTerminal(transaccionId, documentoId)
            txtDocumento.Text = ""
            Cargar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
