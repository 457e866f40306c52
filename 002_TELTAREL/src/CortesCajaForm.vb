''' <summary>
''' Lets a user browse cash-register closings ("cortes") by branch and date range, inspect each
''' one's movements, and reprint, view, correct, reopen or re-close the chosen one. The constructor
''' builds the controls, loads the branches and runs a first search. Buscar binds the closings grid
''' and ends by calling CargarDetalle, which the grid's SelectionChanged also triggers, so the lower
''' grid, the summary label and the reopen button's caption always follow the current row. Every
''' action reads the selected closing's id through SesionSeleccionada, and the reopen and correction
''' paths call Buscar again and reselect that id.
''' </summary>
Public Class CortesCajaForm
    Inherits Form

    Private ReadOnly cboSucursal As New ComboBox()
    Private ReadOnly dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    ''' <summary>
    ''' Upper grid of closings; its hidden "id" column is what every action reads to identify the
    ''' selected closing.
    ''' </summary>
    Private ReadOnly grid As New DataGridView
    Private ReadOnly gridDetalle As New DataGridView
    Private ReadOnly lblTotales As New Label
    ''' <summary>
    ''' AutoSize is off so the label keeps the fixed 1280x45 bounds set in Construir, and a long
    ''' per-category summary wraps inside that box.
    ''' </summary>
    Private ReadOnly lblResumenMovimientos As New Label With {.AutoSize = False}
    ''' <summary>
    ''' Kept as a field, unlike the other buttons, because CargarDetalle rewrites its caption on
    ''' every selection change.
    ''' </summary>
    Private ReadOnly btnReabrir As New Button With {.Text = "Reabrir corte"}

    Public Sub New()
        Text = "Cortes de caja"
        Width = 1330
        Height = 720
        MinimumSize = New Size(1100, 640)
        StartPosition = FormStartPosition.CenterScreen
        ' Order matters: the combo must exist before CargarSucursales binds it, and Buscar reads
        ' the selected branch. The theme is applied last, after every control has been created and
        ' added.
        Construir()
        CargarSucursales()
        Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        UiHelpers.AgregarCampo(Me, "Sucursal", 20, 20, cboSucursal, 220, 24, 65, Nothing)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList

        Controls.Add(New Label With {.Text = "Desde", .Left = 320, .Top = 20, .Width = 50})
        dtpDesde.SetBounds(370, 17, 120, 24)
        dtpDesde.Value = Date.Today.AddMonths(-1)
        Controls.Add(dtpDesde)

        Controls.Add(New Label With {.Text = "Hasta", .Left = 500, .Top = 20, .Width = 50})
        dtpHasta.SetBounds(550, 17, 120, 24)
        dtpHasta.Value = Date.Today
        Controls.Add(dtpHasta)

        Dim btnBuscar As New Button With {.Text = "Buscar", .Left = 690, .Top = 17, .Width = 80}
        AddHandler btnBuscar.Click, AddressOf Buscar
        Controls.Add(btnBuscar)

        Dim btnReimprimir As New Button With {.Text = "Reimprimir corte", .Left = 780, .Top = 17, .Width = 110}
        AddHandler btnReimprimir.Click, AddressOf Reimprimir
        Controls.Add(btnReimprimir)

        Dim btnCarta As New Button With {.Text = "Reimprimir carta", .Left = 895, .Top = 17, .Width = 110}
        AddHandler btnCarta.Click, AddressOf ReimprimirCarta
        Controls.Add(btnCarta)

        Dim btnVerTexto As New Button With {.Text = "Ver el texto", .Left = 1010, .Top = 17, .Width = 85}
        AddHandler btnVerTexto.Click, AddressOf VerTexto
        Controls.Add(btnVerTexto)

        Dim btnCorregir As New Button With {.Text = "Corregir corte", .Left = 1100, .Top = 17, .Width = 95}
        ' Only the button's visibility depends on the permission; the click handler is attached
        ' either way.
        btnCorregir.Visible = Sesion.TienePermiso("posCorregirCorte")
        AddHandler btnCorregir.Click, AddressOf CorregirCorte
        Controls.Add(btnCorregir)

        'Reabrir es EL caso de uso frecuente (corte por hora), con el permiso
        '    posReabrirCorte. EL MISMO botón hace ambas cosas (lo reabre y lo
        '    cierra con la captura): el cajero no necesita otro botón.
        btnReabrir.SetBounds(1200, 17, 100, 26)
        ' Same button, two jobs: ReabrirOCerrar chooses reopen or re-close through EsReabiertoMio.
        btnReabrir.Visible = Sesion.TienePermiso("posReabrirCorte")
        AddHandler btnReabrir.Click, AddressOf ReabrirOCerrar
        Controls.Add(btnReabrir)

        lblTotales.SetBounds(20, 52, 900, 20)
        Controls.Add(lblTotales)

        Controls.Add(New Label With {.Text = "Cortes", .Left = 20, .Top = 80, .Width = 200})
        FiltrosColumna.Agregar(Me, grid, 240, 72,
            ("cajero_apertura", "Cajero"))
        grid.SetBounds(20, 100, 1280, 290)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)
        AddHandler grid.SelectionChanged, AddressOf CargarDetalle
        AddHandler grid.CellDoubleClick, Sub(s, e)
                                             ' Header double-clicks arrive with RowIndex -1 and
                                             ' are ignored, so only a data row opens the detail
                                             ' window.
                                             If e.RowIndex >= 0 Then AbrirDetalle()
                                         End Sub

        Controls.Add(New Label With {.Text = "Movimientos de la sesion seleccionada", .Left = 20, .Top = 398, .Width = 300})
        gridDetalle.SetBounds(20, 420, 1280, 190)
        gridDetalle.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        gridDetalle.ReadOnly = True
        gridDetalle.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridDetalle.AllowUserToAddRows = False
        gridDetalle.RowHeadersVisible = False
        gridDetalle.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(gridDetalle)

        lblResumenMovimientos.SetBounds(20, 618, 1280, 45)
        lblResumenMovimientos.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(lblResumenMovimientos)
    End Sub

    Private Sub CargarSucursales()
        Dim tabla = ClienteApi.ObtenerSucursalesConAcceso()

        ' DataSource is set before DisplayMember and ValueMember, so while binding SelectedValue
        ' can briefly be the whole DataRowView rather than the "id" value; Buscar handles that
        ' case.
        cboSucursal.DataSource = tabla
        cboSucursal.DisplayMember = "nombre"
        cboSucursal.ValueMember = "id"
    End Sub

    Private Sub Buscar()
        ' When there is no selection, or SelectedValue is still a DataRowView, 0 is sent as the
        ' branch id instead of casting the row object. Only the date part of each picker is
        ' passed.
        Dim tabla = ClienteApi.ObtenerCortesCaja(
            If(cboSucursal.SelectedValue Is Nothing OrElse TypeOf cboSucursal.SelectedValue Is DataRowView, 0, CInt(cboSucursal.SelectedValue)),
            dtpDesde.Value.Date,
            dtpHasta.Value.Date)

        grid.DataSource = tabla

        ' Rebinding recreates the columns from the returned table, so the hiding, headers, widths
        ' and alignments below are reapplied on every search.
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        ConfigurarColumna(grid, "sucursal", "Sucursal", 110)
        ConfigurarColumna(grid, "caja", "Caja", 100)
        ConfigurarColumna(grid, "fecha_apertura", "Apertura", 130)
        ConfigurarColumna(grid, "fecha_cierre", "Cierre", 130)
        ConfigurarColumna(grid, "cajero_apertura", "Cajero apertura", 120)
        ConfigurarColumna(grid, "cajero_cierre", "Cajero cierre", 120)
        ConfigurarColumna(grid, "fondo_inicial", "Fondo inicial", 95)
        ConfigurarColumna(grid, "efectivo_esperado", "Esperado", 95)
        ConfigurarColumna(grid, "efectivo_contado", "Contado", 95)
        ConfigurarColumna(grid, "diferencia", "Diferencia", 90)
        ConfigurarColumna(grid, "correcciones", "Correcciones", 90)
        ConfigurarColumna(grid, "reabierto_por", "Reabierto por", 110)
        If grid.Columns.Contains("reabierta_por_usuario_id") Then grid.Columns("reabierta_por_usuario_id").Visible = False

        For Each c In {"fondo_inicial", "efectivo_esperado", "efectivo_contado", "diferencia"}
            If grid.Columns.Contains(c) Then grid.Columns(c).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Next

        ' Null differences count as zero. For example, rows with -50, null and 20 give a total of
        ' -30.00.
        Dim totalDiferencia As Decimal = tabla.AsEnumerable().Sum(Function(r) If(r.IsNull("diferencia"), 0D, r.Field(Of Decimal)("diferencia")))
        lblTotales.Text = tabla.Rows.Count & " cortes -- Diferencia acumulada: " & totalDiferencia.ToString("N2") & "  (doble clic en un corte: ver su detalle)"

        ' Called by hand because rebinding does not necessarily fire SelectionChanged; this
        ' refreshes the detail grid and the button caption for whatever row is now current.
        CargarDetalle(grid, EventArgs.Empty)
    End Sub

    Private Sub CargarDetalle(ByVal sender As Object, ByVal e As EventArgs)
        ' Both are cleared first, so if the method returns early below, nothing from the previous
        ' closing is left on screen.
        gridDetalle.DataSource = Nothing
        lblResumenMovimientos.Text = ""

        ' El texto del botón según el corte elegido: si ES el reabierto por ti,
        '    el botón lo CIERRA; si es cualquier otro, lo reabre.
        btnReabrir.Text = If(EsReabiertoMio(), "Cerrar de nuevo", "Reabrir corte")

        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return

        Dim sesion As Long = Convert.ToInt64(grid.CurrentRow.Cells("id").Value)
        Dim detalle = ClienteApi.ObtenerMovimientosSesionCaja(sesion)

        'Línea de total por tipo de movimiento: el cajero cierra con esto en el
        '    sistema, así que debe poder verificarlo aquí, no solo en el ticket impreso.
        Dim partes As New List(Of String)
        Dim resumen = ClienteApi.ObtenerResumenMovimientosSesionCaja(sesion)
        For Each r As DataRow In resumen.Rows
            ' Each category is turned into its display label by TicketPos.EtiquetaMovimientoCorte.
            ' Two categories with totals 1200 and 300 give "Resumen: <label1>: 1,200.00   |
            ' <label2>: 300.00".
            partes.Add(TicketPos.EtiquetaMovimientoCorte(r("categoria").ToString()) & ": " & Convert.ToDecimal(r("total")).ToString("N2"))
        Next
        lblResumenMovimientos.Text = "Resumen: " & String.Join("   |   ", partes)

        gridDetalle.DataSource = detalle
        ConfigurarColumna(gridDetalle, "fecha", "Fecha", 140)
        ConfigurarColumna(gridDetalle, "tipo_movimiento", "Tipo", 150)
        ConfigurarColumna(gridDetalle, "naturaleza", "Naturaleza", 90)
        ConfigurarColumna(gridDetalle, "importe", "Importe", 100)
        ConfigurarColumna(gridDetalle, "concepto", "Concepto", 300)
        If gridDetalle.Columns.Contains("importe") Then gridDetalle.Columns("importe").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
    End Sub

    'Abre el detalle de ESE corte en su propia ventana.
    Private Sub AbrirDetalle()
        Dim idSesion = SesionSeleccionada()
        If idSesion <= 0 Then Return
        ' Shown modally; the Using block disposes the window once it closes.
        Using f As New CorteDetalleForm(idSesion)
            f.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Returns 0 when there is no row, no "id" column, or a null id. Every caller treats a value of
    ''' 0 or less as "nothing selected".
    ''' </summary>
    Private Function SesionSeleccionada() As Long
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return 0
        If Not grid.Columns.Contains("id") Then Return 0
        Dim v = grid.CurrentRow.Cells("id").Value
        If v Is Nothing OrElse IsDBNull(v) Then Return 0
        Return Convert.ToInt64(v)
    End Function

    ' Para cuando la impresora fisica no andaba en el momento del cierre: se
    '    vuelve a imprimir desde aqui el arqueo del corte elegido.
    Private Sub Reimprimir()
        Dim idSesion = SesionSeleccionada()
        If idSesion <= 0 Then
            MessageBox.Show("Elige primero el corte que vas a reimprimir.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        'Junto con el arqueo se vuelve a sacar tambien el pagare del
        '    faltante, si lo hay.
        Dim aviso = TicketPos.IntentarAccion(Sub()
                                                 TicketPos.ImprimirTicketCorte(idSesion)
                                                 TicketPos.ImprimirPagareFaltanteSiHay(idSesion)
                                             End Sub)
        If aviso <> "" Then
            MessageBox.Show("No se pudo reimprimir el corte." & aviso &
                            Environment.NewLine & Environment.NewLine &
                            "Con ""Ver el texto"" se puede leer en pantalla.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    'Segunda forma de reimpresión: la hoja del corte en tamaño carta.
    Private Sub ReimprimirCarta()
        Dim idSesion = SesionSeleccionada()
        If idSesion <= 0 Then
            MessageBox.Show("Elige primero el corte que vas a reimprimir.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Try
            ' Unlike Reimprimir, failures here surface as exceptions, and the exception message is
            ' shown to the user.
            CorteDetalleForm.ImprimirHojaCorte(idSesion, False)
        Catch ex As Exception
            MessageBox.Show("No se pudo imprimir la hoja del corte." & Environment.NewLine & ex.Message,
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' Alternativa a la impresion en si: muestra en pantalla el texto de ESE
    '    corte exacto, con la opcion de imprimirlo desde ahi.
    Private Sub VerTexto()
        Dim idSesion = SesionSeleccionada()
        If idSesion <= 0 Then
            MessageBox.Show("Elige primero el corte que quieres ver.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Try
            ' The text is built by the API for this exact id. The callback passed to the viewer
            ' prints the closing ticket through the same call that Reimprimir uses, but without
            ' the shortfall note.
            Dim texto = ClienteApi.ConstruirTextoCorte(idSesion)
            Using f As New VerTextoTicketForm("Corte de caja #" & idSesion, texto,
                                              Sub() TicketPos.ImprimirTicketCorte(idSesion))
                f.ShowDialog(Me)
            End Using
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' Para corregir un corte: abre la captura de la correccion sobre el
    '    renglon elegido.
    Private Sub CorregirCorte()
        Dim idSesion = SesionSeleccionada()
        If idSesion <= 0 Then
            MessageBox.Show("Elige primero el corte que vas a corregir.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' The correction form receives the bound DataRow itself, so it needs the row object and
        ' not just the id.
        Dim fila = TryCast(grid.CurrentRow.DataBoundItem, DataRowView)
        If fila Is Nothing Then Return

        ' Nothing as the second argument is the plain-correction case; ReabrirOCerrar passes the
        ' reopened closing there instead.
        Using f As New CorregirCorteForm(fila.Row, Nothing)
            ' Cancelling leaves the grid untouched. Only an OK result reaches the refresh below.
            If f.ShowDialog(Me) <> DialogResult.OK Then Return
        End Using

        'Se refresca y se deja el renglon del corte corregido de nuevo a la vista.
        Buscar()
        For Each r As DataGridViewRow In grid.Rows
            If Convert.ToInt64(r.Cells("id").Value) = idSesion Then
                ' The first visible column is used because the "id" column is hidden, and
                ' DataGridView refuses a hidden cell as CurrentCell. Moving the current cell fires
                ' SelectionChanged, which reloads the detail.
                grid.CurrentCell = r.Cells(grid.Columns.GetFirstColumn(DataGridViewElementStates.Visible).Index)
                Exit For
            End If
        Next
    End Sub

    'Si el corte elegido lo tiene reabierto ESTE usuario: en ese caso el botón
    '    sirve para cerrarlo de nuevo.
    Private Function EsReabiertoMio() As Boolean
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow _
        OrElse Not grid.Columns.Contains("reabierta_por_usuario_id") Then Return False
        Dim u = grid.CurrentRow.Cells("reabierta_por_usuario_id").Value
        ' A null value means the closing is not reopened. Otherwise the closing is "mine" only
        ' when the stored user id equals the logged-in user's id, and only then does the button
        ' re-close it.
        Return u IsNot Nothing AndAlso Not IsDBNull(u) AndAlso Convert.ToInt32(u) = Sesion.UsuarioActualID
    End Function


    'Un usuario con permiso reabre el corte con un motivo; mientras lo tenga
    '    reabierto, sus cobros, pagos, movimientos de caja y cancelaciones caen
    '    en ese corte. Para cerrarlo de nuevo se elige ESE corte y se le da cerrar.
    Private Sub ReabrirOCerrar()
        Dim idSesion = SesionSeleccionada()
        If idSesion <= 0 Then
            MessageBox.Show("Elige primero el corte.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim fila = TryCast(grid.CurrentRow.DataBoundItem, DataRowView)
        If fila Is Nothing Then Return

        Try
            If EsReabiertoMio() Then
                'Si el corte lo tengo YO reabierto: este mismo botón sirve para
                '    cerrarlo de nuevo.
                Dim corte = ClienteApi.ObtenerCorteReabierto(idSesion)
                ' Re-closing reuses the correction form, handing it the reopened closing data
                ' fetched just above. As in CorregirCorte, cancelling returns before any refresh.
                Using f As New CorregirCorteForm(fila.Row, corte)
                    If f.ShowDialog(Me) <> DialogResult.OK Then Return
                End Using
            Else
                Dim cajero As String = Convert.ToString(fila("cajero_apertura"))
                Dim motivo = PedirTexto(Me, "Reabrir corte #" & idSesion,
                                        "Por que se reabre el corte de " & cajero & " (queda en su rastro):")
                ' An empty or whitespace-only reason cancels the reopen before anything is sent.
                If String.IsNullOrWhiteSpace(motivo) Then Return
                ' Button2 (No) is the default, so pressing Enter cancels instead of reopening.
                If MessageBox.Show("Reabrir el corte #" & idSesion & " de " & cajero &
                                   " (" & Convert.ToString(fila("caja")) & ")?" & Environment.NewLine &
                                   Environment.NewLine &
                                   "Mientras lo tengas reabierto, TUS cobros, pagos, movimientos de caja " &
                                   "y cancelaciones caen en ese corte, no en tu turno." & Environment.NewLine &
                                   "Al terminar, eliges el corte aqui y le das ""Cerrar de nuevo"".",
                                   Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question,
                                   MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
                ' The reason is trimmed before sending. The cashier name in the confirmation below
                ' comes from the API's result, not from the grid row.
                Dim corte = ClienteApi.ReabrirCorte(idSesion, motivo.Trim())
                MessageBox.Show("Listo: el corte #" & idSesion & " de " & corte.Cajero &
                                " esta reabierto a tu nombre." & Environment.NewLine & Environment.NewLine &
                                "Captura lo que falto desde tus pantallas de siempre y luego ci" & ChrW(233) &
                                "rralo de nuevo aqui.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' On any failure the error message is shown and the grid is not refreshed, so it still
            ' reflects the previous state.
            Return
        End Try

        ' Runs after either a reopen or a re-close. The rebind also updates the reopened-by
        ' columns, so the button caption flips between "Reabrir corte" and "Cerrar de nuevo" once
        ' the row is reselected.
        Buscar()
        'El aviso de corte reabierto se revisa de inmediato, sin esperar al reloj.
        AvisoCorteReabierto.Revisar()
        'Se deja el cursor donde estaba el corte para verlo destacado.
        For Each r As DataGridViewRow In grid.Rows
            If Convert.ToInt64(r.Cells("id").Value) = idSesion Then
                grid.CurrentCell = r.Cells(grid.Columns.GetFirstColumn(DataGridViewElementStates.Visible).Index)
                Exit For
            End If
        Next
    End Sub

    Private Sub ConfigurarColumna(ByVal g As DataGridView, ByVal nombre As String, ByVal encabezado As String, ByVal ancho As Integer)
        ' A column missing from the returned table is skipped silently, so the configuration calls
        ' never fail on a narrower result.
        If Not g.Columns.Contains(nombre) Then Return

        g.Columns(nombre).HeaderText = encabezado
        g.Columns(nombre).Width = ancho
    End Sub
End Class
