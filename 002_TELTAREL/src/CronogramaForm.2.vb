' Lists the open receivables or payables expected from today up to a chosen number of days ahead,
' and lets a user with permission set or clear the date each one is expected without touching the
' document. The constructor builds the controls, the DataTable and its view, then calls Cargar.
' Cargar fetches from ClienteApi, rebuilds the rows, reapplies Filtrar and restores the previous
' selection by id. Selection changes go through AlElegir to PintarBotones, which sets the picker
' and buttons. Mover and VolverAlOriginal send a date or Nothing and then reload, while
' VerHistorial and AbrirDocumento only read.
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>La fecha con la que se espera el cobro o pago registrado en otro sistema (VENDO,
''' XML): lo que esta en el documento no se toca. Por aqui solo se dice con que fecha lo esperas
''' en TELTAREL para que la lista "cobrar hoy" y los recordatorios no sigan marcandolo vencido. No
''' cobra, no paga: solo mueve la fecha y deja constancia de quien y cuando la tocó.</summary>
Partial Public Class CronogramaForm
    Inherits Form

    ' Cuantos dias hacia adelante se traen las cuentas (el cronograma no pagina abajo, trae desde
    ' hoy en delante). Pasarse a 90: mas alla casi nunca se gestiona la fecha "recien".
    Private Shared ReadOnly Rangos As Integer() = {7, 30, 60, 90}

    Public Sub New(modulo As String)
        ' The module is normalized first because the title, the "cxp" check, the permission and
        ' every ClienteApi call use this value.
        Me.modulo = CronogramaPos.Normalizar(modulo)
        Dim esCxP = (Me.modulo = "cxp")
        Text = If(esCxP, "Cronograma de pagos", "Cronograma de cobros")
        StartPosition = FormStartPosition.CenterScreen : Size = New Size(1500, 880)
        MinimumSize = New Size(1100, 640)
        ' Permission is read once here, so a change to the session's permissions is not seen until
        ' the form is opened again.
        puedeMover = Sesion.TienePermiso(CronogramaPos.PermisoReprogramar(Me.modulo))

        Dim gbBuscar As New GroupBox() With {.Text = "Buscar", .Left = 12, .Top = 8, .Width = 700, .Height = 100,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(gbBuscar)
        For Each r In Rangos : cboRango.Items.Add($"{r} dias") : Next
        ' Index 1 of Rangos makes the default horizon 30 days.
        cboRango.SelectedIndex = 1
        UiHelpers.AgregarCampo(gbBuscar, "Hasta", 12, 26, cboRango, 120, 24, 70, Nothing)
        AddHandler cboRango.SelectedIndexChanged, Sub() Cargar()
        txtBuscar = PanelModulo.AgregarBusqueda(gbBuscar, 12, 62, grid, AddressOf Filtrar, 520, "Buscar")

        ' El panel de la fecha a elegir va arriba, a la derecha, para no tapar la lista.
        Dim gbFecha As New GroupBox() With {.Text = "La fecha del renglon elegido", .Left = 724, .Top = 8,
            .Width = 750, .Height = 100, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        dtpNueva.SetBounds(14, 30, 120, 28)
        btnMover.Location = New Point(146, 27)
        btnOriginal.Location = New Point(346, 27)
        btnHistorial.Location = New Point(546, 27)
        gbFecha.Controls.AddRange({dtpNueva, btnMover, btnOriginal, btnHistorial})
        gbFecha.Controls.Add(New Label() With {
            .Text = "El documento no se toca: solo cambia cuando lo esperas.", .Left = 14, .Top = 70, .AutoSize = True})
        Controls.Add(gbFecha)
        ' With MinDate at today, any value set on the picker must not be in the past, which is why
        ' AlElegir clamps to today.
        dtpNueva.MinDate = Date.Today
        AddHandler dtpNueva.ValueChanged, Sub() PintarBotones()
        AddHandler btnMover.Click, AddressOf Mover
        AddHandler btnOriginal.Click, AddressOf VolverAlOriginal
        AddHandler btnHistorial.Click, AddressOf VerHistorial

        grid.SetBounds(12, 150, 1462, 600)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grid)
        lblDetalle.SetBounds(12, 780, 1462, 44)
        lblDetalle.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(lblDetalle)

        ' These column names are the keys read back by AlElegir, PintarBotones, IdElegido and the
        ' filter, and Cargar adds values in exactly this column order.
        For Each c In {"folio", "tipo", "tercero", "sucursal", "estado", "nota"}
            tabla.Columns.Add(c, GetType(String))
        Next
        For Each c In {"efectiva", "vencimiento", "promesa"}
            tabla.Columns.Add(c, GetType(Date))
        Next
        tabla.Columns.Add("saldo", GetType(Decimal))
        tabla.Columns.Add("id", GetType(Long))
        ' The grid is bound to the view rather than the table, so vista.Filter hides rows without
        ' reloading.
        vista.DataSource = tabla : grid.DataSource = vista
        SelectorColumnasGrid.Declarar(grid,
            SelectorColumnasGrid.ColumnaVisible("efectiva", "Se espera", 100),
            SelectorColumnasGrid.ColumnaVisible("estado", "Estado", 90),
            SelectorColumnasGrid.ColumnaVisible("folio", "Folio", 110),
            SelectorColumnasGrid.ColumnaVisible("tipo", "Tipo", 130),
            SelectorColumnasGrid.ColumnaVisible("tercero", If(esCxP, "Proveedor", "Cliente"), 260),
            SelectorColumnasGrid.ColumnaVisible("sucursal", "Sucursal", 150),
            SelectorColumnasGrid.ColumnaVisible("vencimiento", "Vence (oficial)", 110),
            SelectorColumnasGrid.ColumnaVisible("saldo", "Saldo", 120),
            SelectorColumnasGrid.ColumnaVisible("nota", "Nota", 200),
            New SelectorColumnasGrid.ColumnaRejilla("promesa", "Fecha prometida", 110, True),
            New SelectorColumnasGrid.ColumnaRejilla("id", "Documento", 80, True))
        PanelModulo.MostrarResumen(grid, "estado", "saldo")
        ConteoGrid.FijarSustantivo(grid, "documentos abiertos")
        ConteoGrid.FijarTope(grid, 2000) : ConteoGrid.Mostrar(grid, False)

        AddHandler grid.SelectionChanged, Sub() AlElegir()
        AddHandler grid.CellDoubleClick, AddressOf AbrirDocumento
        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.Vincular(Me, AddressOf Cargar, Nothing)
        Cargar()
    End Sub

    Private Sub Cargar()
        Try
            ' The id is saved before the rows are cleared, because clearing loses the current row.
            Dim seleccionado = IdElegido()
            ' Math.Max turns a -1 index (nothing chosen) into 0, i.e. 7 days. With index 1 the
            ' query runs from today to today plus 30 days.
            cargado = ClienteApi.ObtenerCronograma(modulo, Date.Today,
                Date.Today.AddDays(Rangos(Math.Max(0, cboRango.SelectedIndex))))
            tabla.Rows.Clear()
            For Each item In cargado.Items
                ' Overdue wins over moved: an item expected yesterday shows "Atrasado" even with a
                ' promise. One expected tomorrow with a promise shows "Movida", and without one
                ' shows "En fecha".
                Dim estado As String = If(item.Efectiva.Date < Date.Today, "Atrasado",
                    If(item.Promesa IsNot Nothing, "Movida", "En fecha"))
                ' Missing due or promise dates become DBNull so the Date columns accept them. The
                ' DBNull checks in AlElegir, FechaTexto and PintarBotones rely on this.
                tabla.Rows.Add(item.Folio, item.Tipo, item.Tercero, item.Sucursal, estado, item.Nota,
                    item.Efectiva, If(item.Vencimiento IsNot Nothing, CObj(item.Vencimiento.Value), DBNull.Value),
                    If(item.Promesa IsNot Nothing, CObj(item.Promesa.Value), DBNull.Value), item.Saldo, item.DocumentoId)
            Next
            Filtrar()
            ' The selection is restored only if the row is still visible after filtering, and it
            ' is placed on the first cell.
            If seleccionado > 0 Then
                For Each f As DataGridViewRow In grid.Rows
                    If Convert.ToInt64(CType(f.DataBoundItem, DataRowView)("id")) = seleccionado Then
                        grid.CurrentCell = f.Cells(0) : Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            ' The API call comes before Rows.Clear, so a failed query leaves the previous rows on
            ' screen.
            MessageBox.Show(Me, "No se pudo consultar el cronograma: " & ex.Message, Text,
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Filtrar()
        ' Text is escaped for the DataView LIKE syntax: quotes are doubled, and "[", "%" and "*"
        ' are wrapped in brackets. For example "50%" becomes "50[%]". The null check covers a
        ' moment when txtBuscar has not been assigned.
        Dim txt = (If(txtBuscar?.Text, "")).Trim().Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
        vista.Filter = If(txt = "", "",
            $"(tercero LIKE '%{txt}%' OR folio LIKE '%{txt}%' OR sucursal LIKE '%{txt}%')")
        ' Filtering can change the current row, so the summary, the detail label and the buttons
        ' are refreshed here.
        PanelModulo.RefrescarResumen(grid) : AlElegir()
    End Sub

    Private Function Elegido() As DataRowView
        Return If(grid.CurrentRow Is Nothing, Nothing, TryCast(grid.CurrentRow.DataBoundItem, DataRowView))
    End Function

    Private Function IdElegido() As Long
        Dim d = Elegido()
        Return If(d Is Nothing, CLng(0), Convert.ToInt64(d("id")))
    End Function

    ' La rejilla mueve: al elegir una fila se pone la fecha ahi mismo, para confirmar o mover desde
    ' ahi, sin salir del grid a buscar otro pendiente.
    Private Sub AlElegir()
        Dim d = Elegido()
        If d IsNot Nothing Then
            ' The picker starts at the date the item is currently expected. An overdue item starts
            ' at today instead, since the picker cannot hold a past date.
            Dim h = Convert.ToDateTime(d("efectiva")).Date
            dtpNueva.Value = If(h < Date.Today, Date.Today, h)     ' nunca se espera en el pasado
            lblDetalle.Text = d("tipo").ToString() & " " & d("folio").ToString() & " de " &
                d("tercero").ToString() & ": saldo " & MonedaConSigno(CDec(d("saldo"))) & ". Vence " &
                FechaTexto(d("vencimiento")) & " (oficial)" &
                If(IsDBNull(d("promesa")), ".", "; lo esperas el " & FechaTexto(d("promesa")) & ".")
        Else
            lblDetalle.Text = ""
        End If
        PintarBotones()
    End Sub
    Private Shared Function FechaTexto(v As Object) As String
        Return If(IsDBNull(v), "sin fecha", Convert.ToDateTime(v).ToString(FormatoFecha))
    End Function
    Private Sub PintarBotones()
        Dim d = Elegido()
        Dim hay = d IsNot Nothing
        Dim estaMovido = hay AndAlso Not IsDBNull(d("promesa"))
        ' Without permission the picker and the move button are hidden, but history stays
        ' available.
        dtpNueva.Visible = puedeMover : btnMover.Visible = puedeMover
        btnOriginal.Visible = puedeMover AndAlso estaMovido : btnHistorial.Enabled = hay
        dtpNueva.Enabled = hay
        ' Moving is allowed only to a date different from both the current promise and the
        ' expected date. For an item expected on the 10th, choosing the 10th leaves the button
        ' disabled.
        btnMover.Enabled = hay AndAlso (Not estaMovido OrElse Convert.ToDateTime(d("promesa")).Date <> dtpNueva.Value.Date) AndAlso
            Convert.ToDateTime(d("efectiva")).Date <> dtpNueva.Value.Date
        btnMover.Text = "Mover al " & dtpNueva.Value.ToString(FormatoFecha)
        ' The text is updated only for moved items, because the button is hidden for the others.
        If estaMovido Then btnOriginal.Text = "Volver al " & FechaTexto(d("vencimiento"))
    End Sub

    Private Sub Mover(sender As Object, e As EventArgs)
        Dim id = IdElegido()
        If id > 0 Then
            Try
                ' Only the date is sent, with an empty note.
                ClienteApi.ReprogramarCobroPago(modulo, id, dtpNueva.Value.Date, "")
            Catch ex As Exception
                MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
            ' The form reloads even after a failed call, so the grid shows what the server holds.
            Cargar()
        End If
    End Sub

    Private Sub VolverAlOriginal(sender As Object, e As EventArgs)
        Dim id = IdElegido()
        If id > 0 Then
            Try
                ' Sending Nothing clears the promise, so the item is again expected on its
                ' official due date.
                ClienteApi.ReprogramarCobroPago(modulo, id, Nothing, "")
            Catch ex As Exception
                MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
            Cargar()
        End If
    End Sub

    ' Las fechas que se le han dado a ese documento, con quien y cuando. Sirve para sostener la
    ' promesa: si se alargo una y otra vez, alli queda a mano para la llamada.
    Private Sub VerHistorial(sender As Object, e As EventArgs)
        Dim d = Elegido()
        If d Is Nothing Then Return
        Try
            Dim movimientos = ClienteApi.ObtenerHistorialCronograma(modulo, Convert.ToInt64(d("id")))
            Dim sb As New System.Text.StringBuilder()
            ' An empty list means the expected date was never changed. Otherwise, each Nothing
            ' date in an entry is shown as the original due date.
            If movimientos.Count = 0 Then
                sb.Append("Esta fecha nunca se ha movido.")
            Else
                For Each m In movimientos
                    sb.AppendLine(m.Cuando.ToString(FormatoFechaHora) & "  " & m.Usuario & ":  " &
                        If(m.FechaAnterior IsNot Nothing, m.FechaAnterior.Value.ToString(FormatoFecha), "vencimiento original") &
                        "  ->  " & If(m.FechaNueva IsNot Nothing, m.FechaNueva.Value.ToString(FormatoFecha), "vencimiento original"))
                Next
            End If
            MessageBox.Show(Me, sb.ToString(), "Fechas de " & d("folio").ToString(),
                MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo leer el historial: " & ex.Message, Text,
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub AbrirDocumento(sender As Object, e As DataGridViewCellEventArgs)
        ' A double-click on the header row has RowIndex -1 and is ignored. Otherwise the document
        ' opened is the one in the current row.
        If e.RowIndex < 0 Then Return
        Dim id = IdElegido()
        If id > 0 Then
            Using f As New DocumentoVentaConsultaForm(id) : f.ShowDialog(Me) : End Using
        End If
    End Sub
End Class
