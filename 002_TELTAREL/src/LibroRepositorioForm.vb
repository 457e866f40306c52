' Shows the ledger of one money repository for a date range and lets the user narrow it down,
' record money going out, and print it. Cargar fetches the period into the shared libro table,
' adds a readable movement name to each row and sets the balance label. Filtrar then wraps that
' table in a DataView using the type and text filters, so filtering never goes back to the server.
' With a repository id the form loads itself in OnLoad; with 0 it fills a chooser whose selection
' sets repositorioId and titulo and then loads. Entrada and Salida reload after their dialogs
' close with OK, and Imprimir prints the rows the grid currently shows.
Imports System.Drawing.Printing

''' <summary>
''' El libro de un repositorio de dinero (caja, banco, efectivo de un responsable): el saldo con que
''' empieza el periodo, cada movimiento con su saldo corrido, filtros por tipo y texto, entrada y salida
''' de dinero e impresion. Sale de GET /api/tesoreria/{id}/libro; sin repositorio dado se elige entre los
''' libros que el usuario ve (/api/tesoreria/libros-que-veo). Tambien da el dialogo de autorizados de un
''' repositorio (ElegirAutorizados), que usa el catalogo de cajas y bancos.
''' </summary>
Public Class LibroRepositorioForm
    Inherits Form

    ' Nombre legible de cada tipo de movimiento del libro.
    Private Shared ReadOnly TiposLegibles As New Dictionary(Of String, String) From {
        {"PAGO_CXP", "Pago a proveedor"}, {"REVERSO_PAGO_CXP", "Pago a proveedor cancelado"}, {"GASTO", "Gasto"}, {"PAGO_GASTO", "Gasto"},
        {"TRASPASO", "Traspaso"}, {"REVERSO_TRASPASO", "Traspaso cancelado"}, {"DEPOSITO", "Deposito"}, {"RETIRO", "Retiro"},
        {"COBRO_CXC", "Cobro a cliente"}, {"VENTA_EFECTIVO", "Venta en efectivo"}, {"VENTA_NO_EFECTIVO", "Venta con tarjeta o transferencia"},
        {"COMISION_TERMINAL", "Comision de terminal"}, {"LIQUIDACION_CAJA", "Liquidacion de caja"}, {"DEPOSITO_CAJA", "Deposito de caja"},
        {"RETIRO_CAJA", "Retiro de caja"}, {"AJUSTE", "Ajuste"}, {"SALDO_ANTERIOR", "Saldo anterior"}}

    Private ReadOnly cboRepositorio As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly dtpDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly cboTipo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtTexto As New TextBox
    Private ReadOnly lblSaldo As New Label With {.Font = New Font("Segoe UI", 11, FontStyle.Bold)}
    Private ReadOnly grid As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}

    ''' <summary>
    ''' A value of 0 means no repository has been chosen yet. Cargar and Salida do nothing in that
    ''' state.
    ''' </summary>
    Private repositorioId As Integer
    Private titulo As String = ""
    ''' <summary>
    ''' Holds the last ledger fetched. Filtrar builds its view over this table, and Nothing means
    ''' nothing has been loaded yet.
    ''' </summary>
    Private libro As DataTable

    Public Sub New()
        Me.New(0, "")
    End Sub

    Public Sub New(repositorioId As Integer, titulo As String)
        Me.repositorioId = repositorioId
        Me.titulo = If(titulo, "")
        Text = If(repositorioId > 0, "Libro de " & Me.titulo, "Libro de caja y bancos")
        Width = 1100
        Height = 650
        StartPosition = FormStartPosition.CenterScreen

        Dim x = 20
        ' Only chooser mode shows the Libro combo, which pushes the date fields and the Ver button
        ' to the right, starting at x = 350.
        If repositorioId = 0 Then
            UiHelpers.AgregarCampo(Me, "Libro", 20, 14, cboRepositorio, 260, 24, 50)
            x = 350
        End If
        ' Sets the first day of the current month: on the 17th, AddDays(1 - 17) goes back 16 days
        ' to the 1st.
        dtpDesde.Value = Date.Today.AddDays(1 - Date.Today.Day)
        UiHelpers.AgregarCampo(Me, "Del", x, 14, dtpDesde, 110, 24, 35)
        UiHelpers.AgregarCampo(Me, "al", x + 155, 14, dtpHasta, 110, 24, 25)
        UiHelpers.AgregarCampo(Me, "Tipo", 20, 48, cboTipo, 220, 24, 50)
        UiHelpers.AgregarCampo(Me, "Texto", 300, 48, txtTexto, 200, 24, 45)
        Dim btnVer As New Button With {.Text = "Ver", .Left = x + 300, .Top = 12, .Width = 80, .Height = 28}
        Dim btnEntrada As New Button With {.Text = "Entrada…", .Left = 560, .Top = 46, .Width = 100, .Height = 28}
        Dim btnSalida As New Button With {.Text = "Salida", .Left = 670, .Top = 46, .Width = 100, .Height = 28}
        Dim btnImprimir As New Button With {.Text = "Imprimir", .Left = 780, .Top = 46, .Width = 100, .Height = 28}
        lblSaldo.SetBounds(20, 82, 1000, 24)
        grid.SetBounds(20, 110, 1050, 490)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.AddRange({btnVer, btnEntrada, btnSalida, btnImprimir, lblSaldo, grid})
        ' GASTO and PAGO_GASTO share the name "Gasto". Distinct lists it once, and since Filtrar
        ' compares the readable name, picking it matches both codes.
        cboTipo.Items.Add("Todos")
        For Each t In TiposLegibles.Values.Distinct()
            cboTipo.Items.Add(t)
        Next
        cboTipo.SelectedIndex = 0
        AddHandler btnVer.Click, Sub() Cargar()
        AddHandler btnEntrada.Click, Sub() Entrada()
        AddHandler btnSalida.Click, Sub() Salida()
        AddHandler btnImprimir.Click, Sub() Imprimir()
        AddHandler cboTipo.SelectedIndexChanged, Sub() Filtrar()
        AddHandler txtTexto.TextChanged, Sub() Filtrar()
        ' Selecting a ledger, including the first one selected in OnLoad, switches the form to
        ' that repository and loads it.
        AddHandler cboRepositorio.SelectedIndexChanged, Sub()
                                                            Dim e = TryCast(cboRepositorio.SelectedItem, ElementoCombo)
                                                            If e Is Nothing Then Return
                                                            Me.repositorioId = e.Id : Me.titulo = e.Etiqueta
                                                            Cargar()
                                                        End Sub
        TemaVisual.AplicarTema(Me)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' A fixed repository skips the chooser and loads directly.
        If repositorioId > 0 Then Cargar() : Return
        Try
            For Each r As DataRow In ClienteApi.ObtenerLibrosQueVeo().Rows
                cboRepositorio.Items.Add(New ElementoCombo(CInt(r("id")), Convert.ToString(r("nombre"))))
            Next
            ' Setting index 0 fires SelectedIndexChanged, and that handler is what loads the first
            ' ledger.
            If cboRepositorio.Items.Count > 0 Then cboRepositorio.SelectedIndex = 0 Else lblSaldo.Text = "No tienes libros de dinero a la vista."
        Catch ex As Exception
            lblSaldo.Text = ex.Message
        End Try
    End Sub

    Private Sub Cargar()
        If repositorioId <= 0 Then Return
        Try
            libro = ClienteApi.ObtenerLibroRepositorio(repositorioId, dtpDesde.Value.Date, dtpHasta.Value.Date)
            ' The readable column is added to each fresh table. Codes missing from TiposLegibles
            ' are shown exactly as they arrive.
            libro.Columns.Add("movimiento", GetType(String))
            For Each r As DataRow In libro.Rows
                Dim t = Convert.ToString(r("tipo_movimiento"))
                r("movimiento") = If(TiposLegibles.ContainsKey(t), TiposLegibles(t), t)
            Next
            Filtrar()
            ' The balance is taken from the last row of the full table, not the filtered view, so
            ' the filters never change it. It shows 0 when there are no rows or the saldo is null.
            Dim ultimo = libro.Rows.Cast(Of DataRow)().LastOrDefault()
            lblSaldo.Text = titulo & " — saldo al " & dtpHasta.Value.ToString("dd/MM/yyyy") & ": " &
                FormatoPos.MonedaConSigno(If(ultimo Is Nothing OrElse IsDBNull(ultimo("saldo")), 0D, Convert.ToDecimal(ultimo("saldo"))))
        Catch ex As Exception
            lblSaldo.Text = "No se pudo leer el libro: " & ex.Message
        End Try
    End Sub

    Private Sub Filtrar()
        If libro Is Nothing Then Return
        Dim filtros As New List(Of String)
        ' The opening-balance row is kept under any type filter, so the starting amount stays
        ' visible.
        If cboTipo.SelectedIndex > 0 Then filtros.Add($"(movimiento = '{cboTipo.Text}' OR tipo_movimiento = 'SALDO_ANTERIOR')")
        ' Escapes the text for RowFilter: quotes are doubled, and [, % and * are wrapped in
        ' brackets so they match literally. "[" is replaced first so the brackets added afterwards
        ' are not escaped again: "10%" becomes "10[%]".
        Dim t = txtTexto.Text.Trim().Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
        If t <> "" Then filtros.Add($"(concepto LIKE '%{t}%' OR repositorio_contraparte LIKE '%{t}%' OR usuario LIKE '%{t}%')")
        ' When the list is empty, joining it gives "", which shows every row. A new DataView
        ' regenerates the columns, so the formatting below is reapplied on each call.
        grid.DataSource = New DataView(libro) With {.RowFilter = String.Join(" AND ", filtros)}
        ' Amount columns are shown with thousands separators and two decimals.
        For Each c As DataGridViewColumn In grid.Columns : If c.ValueType Is GetType(Decimal) Then c.DefaultCellStyle.Format = "N2"
        Next
        For Each col In {"id", "tipo_movimiento", "documento_id"}
            If grid.Columns.Contains(col) Then grid.Columns(col).Visible = False
        Next
        ' Places the readable movement name second, right after the first visible column.
        If grid.Columns.Contains("movimiento") Then grid.Columns("movimiento").DisplayIndex = 1
    End Sub

    Private Sub Entrada()
        ' The deposit/withdrawal dialog receives the current repository. The ledger reloads only
        ' when that dialog returns OK.
        Using f As New DepositoRetiroForm(repositorioId)
            If f.ShowDialog(Me) = DialogResult.OK Then Cargar()
        End Using
    End Sub

    ''' <summary>Salida de dinero: retiro del repositorio o traspaso a otro de los libros que se ven.</summary>
    Private Sub Salida()
        If repositorioId <= 0 Then Return
        Using f As New Form With {.Text = "Salida de " & titulo, .Width = 480, .Height = 250, .StartPosition = FormStartPosition.CenterParent,
                                  .FormBorderStyle = FormBorderStyle.FixedDialog, .MaximizeBox = False, .MinimizeBox = False}
            Dim cboDestino As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
            Dim txtImporte As New TextBox With {.TextAlign = HorizontalAlignment.Right}
            Dim txtConcepto As New TextBox
            Dim lblError As New Label With {.ForeColor = Color.Firebrick, .Left = 20, .Top = 150, .Width = 430, .Height = 40}
            UiHelpers.AgregarCampo(f, "Sale a", 20, 20, cboDestino, 300, 24, 90)
            UiHelpers.AgregarCampo(f, "Importe", 20, 54, txtImporte, 140, 24, 90)
            UiHelpers.AgregarCampo(f, "Concepto", 20, 88, txtConcepto, 320, 24, 90)
            Dim btnOk As New Button With {.Text = "Registrar", .Left = 240, .Top = 118, .Width = 100, .Height = 28}
            Dim btnNo As New Button With {.Text = "Cancelar", .Left = 350, .Top = 118, .Width = 100, .Height = 28, .DialogResult = DialogResult.Cancel}
            f.Controls.AddRange({btnOk, btnNo, lblError})
            f.AcceptButton = btnOk : f.CancelButton = btnNo
            ' An Id of 0 marks a plain withdrawal. Every other entry is a transfer to one of the
            ' visible ledgers other than this one.
            cboDestino.Items.Add(New ElementoCombo(0, "Retiro (sale de la tesoreria)"))
            Try
                For Each r As DataRow In ClienteApi.ObtenerLibrosQueVeo().Rows
                    If CInt(r("id")) <> repositorioId Then cboDestino.Items.Add(New ElementoCombo(CInt(r("id")), "Traspaso a " & Convert.ToString(r("nombre"))))
                Next
            Catch ex As Exception
                lblError.Text = ex.Message
            End Try
            cboDestino.SelectedIndex = 0
            ' btnOk sets no DialogResult of its own, so failed validation or a failed server call
            ' keeps the dialog open. Only the assignment after a successful call closes it.
            AddHandler btnOk.Click, Sub()
                                        Dim importe As Decimal
                                        ' Parsing uses the current culture's decimal separator.
                                        If Not Decimal.TryParse(txtImporte.Text.Trim(), importe) OrElse importe <= 0 Then lblError.Text = "Escribe un importe mayor a cero." : Return
                                        If txtConcepto.Text.Trim() = "" Then lblError.Text = "Escribe el concepto de la salida." : Return
                                        Dim destino = CType(cboDestino.SelectedItem, ElementoCombo)
                                        Try
                                            If destino.Id = 0 Then
                                                ClienteApi.RegistrarDepositoRetiro(repositorioId, "RETIRO", importe, Nothing, txtConcepto.Text.Trim())
                                            Else
                                                ClienteApi.RegistrarTraspasoTesoreria(repositorioId, destino.Id, importe, txtConcepto.Text.Trim())
                                            End If
                                            f.DialogResult = DialogResult.OK
                                        Catch ex As Exception
                                            lblError.Text = "No se registro: " & ex.Message
                                        End Try
                                    End Sub
            TemaVisual.AplicarTema(f)
            If f.ShowDialog(Me) = DialogResult.OK Then Cargar()
        End Using
    End Sub

    ''' <summary>Vista previa de la impresion de lo que muestra la rejilla.</summary>
    Private Sub Imprimir()
        ' The visible columns, in on-screen order, are captured once before printing begins.
        Dim columnas = grid.Columns.Cast(Of DataGridViewColumn)().Where(Function(c) c.Visible).OrderBy(Function(c) c.DisplayIndex).ToList()
        ' This row counter lives in the closure, so each PrintPage call continues where the
        ' previous page stopped.
        Dim renglon = 0
        Using doc As New PrintDocument With {.DocumentName = Text}
            doc.DefaultPageSettings.Landscape = True
            ' Resetting the counter at the start of each print run means printing again from the
            ' preview starts from the first row.
            AddHandler doc.BeginPrint, Sub() renglon = 0
            AddHandler doc.PrintPage, Sub(s, e)
                                          Using fuente As New Font("Arial", 8), negrita As New Font("Arial", 9, FontStyle.Bold)
                                              Dim y As Single = e.MarginBounds.Top
                                              ' All columns get an equal share of the page width.
                                              ' Math.Max avoids dividing by zero when no column is
                                              ' visible.
                                              Dim ancho = e.MarginBounds.Width / Math.Max(1, columnas.Count)
                                              ' Every page repeats the title, the balance line and
                                              ' the column headers.
                                              e.Graphics.DrawString(Text & "   " & lblSaldo.Text, negrita, Brushes.Black, e.MarginBounds.Left, y) : y += 22
                                              For i = 0 To columnas.Count - 1
                                                  e.Graphics.DrawString(columnas(i).HeaderText, negrita, Brushes.Black, New RectangleF(e.MarginBounds.Left + i * ancho, y, ancho, 16))
                                              Next
                                              y += 18
                                              ' Rows are drawn until the page bottom is reached.
                                              ' The grid rows are the filtered view, so hidden
                                              ' rows are not printed.
                                              While renglon < grid.Rows.Count AndAlso y < e.MarginBounds.Bottom
                                                  For i = 0 To columnas.Count - 1
                                                      e.Graphics.DrawString(Convert.ToString(grid.Rows(renglon).Cells(columnas(i).Index).FormattedValue), fuente, Brushes.Black,
                                                                            New RectangleF(e.MarginBounds.Left + i * ancho, y, ancho, 14))
                                                  Next
                                                  y += 15 : renglon += 1
                                              End While
                                              ' Requests another page while rows remain, and
                                              ' PrintPage runs again with the counter kept.
                                              e.HasMorePages = renglon < grid.Rows.Count
                                          End Using
                                      End Sub
            Using vista As New PrintPreviewDialog With {.Document = doc, .Width = 1000, .Height = 700}
                vista.ShowDialog(Me)
            End Using
        End Using
    End Sub

    ''' <summary>Los ids de una lista separada por comas (como la guarda el repositorio); los que no son numero se ignoran.</summary>
    Public Shared Function IdsDe(lista As String) As List(Of Integer)
        Dim ids As New List(Of Integer)
        ' Nothing is treated as empty. For example, " 3, x,3,0,7" gives {3, 7}, because text,
        ' duplicates and values of zero or below are dropped.
        For Each p In If(lista, "").Split(","c)
            Dim n As Integer
            If Integer.TryParse(p.Trim(), n) AndAlso n > 0 AndAlso Not ids.Contains(n) Then ids.Add(n)
        Next
        Return ids
    End Function

    ''' <summary>
    ''' Dialogo para elegir los usuarios autorizados a sacar dinero de un repositorio. usuarios (Nothing:
    ''' los del sistema) trae id y nombre; devuelve los ids elegidos, o Nothing si se cancela.
    ''' </summary>
    Public Shared Function ElegirAutorizados(duenio As IWin32Window, nombreRepositorio As String, elegidos As List(Of Integer),
                                             usuarios As DataTable, titulo As String) As List(Of Integer)
        Try
            ' A failure loading the users returns Nothing, the same result as cancelling.
            If usuarios Is Nothing Then usuarios = ClienteApi.ObtenerUsuariosActivos()
        Catch ex As Exception
            MessageBox.Show("No se pudo leer la lista de usuarios: " & ex.Message, "Autorizados", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End Try
        ' Falls back to the second column when the table has no "nombre" column.
        Dim colNombre = If(usuarios.Columns.Contains("nombre"), "nombre", usuarios.Columns(1).ColumnName)
        Using f As New Form With {.Text = If(titulo, "Autorizados de " & nombreRepositorio), .Width = 380, .Height = 480,
                                  .StartPosition = FormStartPosition.CenterParent, .FormBorderStyle = FormBorderStyle.FixedDialog}
            Dim lista As New CheckedListBox With {.Left = 15, .Top = 15, .Width = 335, .Height = 370, .CheckOnClick = True}
            Dim btnOk As New Button With {.Text = "Aceptar", .Left = 140, .Top = 395, .Width = 100, .Height = 30, .DialogResult = DialogResult.OK}
            Dim btnNo As New Button With {.Text = "Cancelar", .Left = 250, .Top = 395, .Width = 100, .Height = 30, .DialogResult = DialogResult.Cancel}
            f.Controls.AddRange({lista, btnOk, btnNo})
            f.AcceptButton = btnOk : f.CancelButton = btnNo
            ' These ids run parallel to the list items by position, which is what lets the checked
            ' indices be mapped back to ids at the end.
            Dim ids As New List(Of Integer)
            For Each r As DataRow In usuarios.Rows
                Dim id = Convert.ToInt32(r("id"))
                ids.Add(id)
                ' An item starts checked when its id is in elegidos. Passing Nothing leaves every
                ' item unchecked.
                lista.Items.Add(Convert.ToString(r(colNombre)), elegidos IsNot Nothing AndAlso elegidos.Contains(id))
            Next
            TemaVisual.AplicarTema(f)
            If f.ShowDialog(duenio) <> DialogResult.OK Then Return Nothing
            ' The returned ids follow the order of the users table, not the order of elegidos.
            Return lista.CheckedIndices.Cast(Of Integer)().Select(Function(i) ids(i)).ToList()
        End Using
    End Function

    ''' <summary>
    ''' The ComboBox displays each item through ToString, so it shows Etiqueta while Id carries the
    ''' repository or the destination.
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
