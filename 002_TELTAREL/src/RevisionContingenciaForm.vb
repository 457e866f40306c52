''' <summary>
''' Las ventas sin servidor que quedaron por revisar; aqui el encargado las marca atendidas.
''' Arriba las ventas entregadas; abajo, por terminal, lo que la tableta declara contra lo que
''' el servidor recibio: los folios faltantes son los que no han llegado.
''' </summary>
Public Class RevisionContingenciaForm

    ''' <summary>
    ''' Revisions from the last successful load. MarcarSeleccionada looks rows up here by id rather
    ''' than trusting the grid cells. If a later load fails, this list keeps its previous content.
    ''' </summary>
    Private revisiones As New List(Of RevisionVentaDTO)
    ''' <summary>
    ''' Terminal rows from the last successful conciliation read. AtenderFaltantes finds the
    ''' selected terminal here by series and sends that row's Faltantes list to the server.
    ''' </summary>
    Private conciliacion As New List(Of ConciliacionTerminalDTO)

    Public Sub New()
        Text = "Ventas sin servidor por revisar"
        Width = 1500 : Height = 700
        MinimumSize = New Size(1100, 520)
        StartPosition = FormStartPosition.CenterScreen

        ' These keys match the DataTable columns built in Cargar. The "id" column is not declared
        ' because it is hidden after binding.
        SelectorColumnasGrid.Declarar(grid, {
            SelectorColumnasGrid.ColumnaVisible("creado", "Entregada", 140),
            SelectorColumnasGrid.ColumnaVisible("terminal", "Terminal", 200),
            SelectorColumnasGrid.ColumnaVisible("venta", "Venta", 110),
            SelectorColumnasGrid.ColumnaVisible("motivo", "Motivo", 200),
            SelectorColumnasGrid.ColumnaVisible("detalle", "Detalle", 520),
            SelectorColumnasGrid.ColumnaVisible("estado", "Estado", 110)
        })

        ' These keys match the table built in CargarConciliacion. "serie" is left out because it
        ' serves only as a lookup key and is hidden after binding.
        SelectorColumnasGrid.Declarar(gridConciliacion, {
            SelectorColumnasGrid.ColumnaVisible("terminal", "Terminal", 170),
            SelectorColumnasGrid.ColumnaVisible("caja", "Caja", 150),
            SelectorColumnasGrid.ColumnaVisible("contacto", "Ultimo contacto", 140),
            SelectorColumnasGrid.ColumnaVisible("declarado", "Ultimo folio", 90),
            SelectorColumnasGrid.ColumnaVisible("recibidas", "Recibidas", 90),
            SelectorColumnasGrid.ColumnaVisible("importe", "Importe recibido", 120),
            SelectorColumnasGrid.ColumnaVisible("enCola", "En cola", 80),
            SelectorColumnasGrid.ColumnaVisible("importeCola", "Importe en cola", 120),
            SelectorColumnasGrid.ColumnaVisible("rechazadas", "Rechazadas", 90),
            SelectorColumnasGrid.ColumnaVisible("faltantes", "Folios faltantes", 200),
            SelectorColumnasGrid.ColumnaVisible("atendidos", "Atendidos (nota)", 260),
            SelectorColumnasGrid.ColumnaVisible("estado", "Estado", 100)
        })

        ' Layout comes before the first load. The same Cargar is then handed to
        ' CambiosEnVivo.Vincular and used by the refresh button and the checkbox, so every reload
        ' follows one path.
        Construir()
        PanelModulo.MostrarResumen(grid, "motivo", "")
        Cargar()
        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.Vincular(Me, AddressOf Cargar, Nothing)
    End Sub

    Private Sub Construir()
        PanelModulo.AgregarBusqueda(Me, 20, 20, grid, AddressOf Filtrar, 320, "Buscar")

        chkTodas.Location = New Point(430, 24)
        Controls.Add(chkTodas)
        ' Cargar passes the negation of this box to the API, so a checked box sends False.
        AddHandler chkTodas.CheckedChanged, Sub(s, e) Cargar()

        Dim grpAccion As New GroupBox With {
            .Text = "Sobre la revision seleccionada",
            .Left = 1080, .Top = 8, .Width = 380, .Height = 58,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        btnAtendida.Location = New Point(14, 18)
        btnRefrescar.Location = New Point(196, 18)
        grpAccion.Controls.AddRange({btnAtendida, btnRefrescar})
        Controls.Add(grpAccion)

        AddHandler btnAtendida.Click, AddressOf MarcarSeleccionada
        AddHandler btnRefrescar.Click, Sub(s, e) Cargar()
        ' Both action buttons are hidden without the "posRevisionContingencia" permission. Their
        ' click handlers are still attached.
        btnAtendida.Visible = Sesion.TienePermiso("posRevisionContingencia")

        grid.SetBounds(20, 96, 1440, 330)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        Controls.Add(grid)

        ' The button sits inside the conciliation group at y 164, just below gridConciliacion,
        ' which ends at 24 + 134 = 158.
        btnAtenderFaltantes.Location = New Point(10, 164)
        btnAtenderFaltantes.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        btnAtenderFaltantes.Visible = Sesion.TienePermiso("posRevisionContingencia")
        AddHandler btnAtenderFaltantes.Click, AddressOf AtenderFaltantes
        grpConciliacion.Controls.Add(btnAtenderFaltantes)

        grpConciliacion.SetBounds(20, 436, 1440, 204)
        grpConciliacion.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        gridConciliacion.SetBounds(10, 24, 1420, 134)
        gridConciliacion.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        gridConciliacion.ReadOnly = True
        gridConciliacion.AllowUserToAddRows = False
        gridConciliacion.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridConciliacion.MultiSelect = False
        grpConciliacion.Controls.Add(gridConciliacion)
        Controls.Add(grpConciliacion)

        lblNadie.Location = New Point(24, 64)
        lblNadie.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        Controls.Add(lblNadie)
    End Sub

    Private Sub Cargar()
        Try
            ' On failure the method returns before rebuilding either grid, so both tables keep
            ' what they showed before.
            revisiones = ClienteApi.ObtenerRevisionesContingencia(Not chkTodas.Checked)
        Catch ex As Exception
            MessageBox.Show("No se pudieron leer las revisiones: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' "id" is Long to match r.Id. MarcarSeleccionada reads it back with Convert.ToInt64 after
        ' it is hidden.
        Dim t As New DataTable
        t.Columns.Add("id", GetType(Long))
        t.Columns.Add("creado", GetType(Date))
        t.Columns.Add("terminal", GetType(String))
        t.Columns.Add("venta", GetType(String))
        t.Columns.Add("motivo", GetType(String))
        t.Columns.Add("detalle", GetType(String))
        t.Columns.Add("estado", GetType(String))
        For Each r In revisiones
            ' The Venta text joins series and folio. Serie "A" with Folio 15 gives "A-15". No
            ' series gives "-15", no folio gives "A", and neither gives an empty cell.
            t.Rows.Add(r.Id, r.Creado, If(r.Terminal, ""),
                $"{If(String.IsNullOrEmpty(r.Serie), "", r.Serie)}{If(r.Folio.HasValue, "-" & r.Folio.Value, "")}",
                EtiquetaMotivo(r.Motivo), If(r.Detalle, ""), If(r.RevisadoEn.HasValue, "Atendida", "Pendiente"))
        Next
        grid.DataSource = t
        ' Columns are generated on binding, so "id" can only be hidden after DataSource is set.
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        PanelModulo.RefrescarResumen(grid)
        ' The empty notice depends on the fetched list, not on the rows left visible after a
        ' search.
        lblNadie.Text = If(revisiones.Count = 0, "No hay ventas sin servidor por revisar.", "")

        ' Conciliation is reloaded only after the revisions load succeeds.
        CargarConciliacion()
    End Sub

    Private Sub CargarConciliacion()
        Dim filas As List(Of ConciliacionTerminalDTO)
        Try
            filas = ClienteApi.ObtenerConciliacionContingencia()
            ' The field is replaced only on success. On failure the error goes into the group
            ' caption instead of a dialog, and gridConciliacion keeps its old rows.
            conciliacion = filas
        Catch ex As Exception
            grpConciliacion.Text = "Correspondencia por terminal: no se pudo leer (" & ex.Message & ")"
            Return
        End Try

        Dim t As New DataTable
        t.Columns.Add("terminal", GetType(String))
        t.Columns.Add("caja", GetType(String))
        t.Columns.Add("contacto", GetType(String))
        t.Columns.Add("declarado", GetType(Long))
        t.Columns.Add("recibidas", GetType(Integer))
        t.Columns.Add("importe", GetType(Decimal))
        t.Columns.Add("enCola", GetType(Integer))
        t.Columns.Add("importeCola", GetType(Decimal))
        t.Columns.Add("rechazadas", GetType(Integer))
        t.Columns.Add("faltantes", GetType(String))
        t.Columns.Add("atendidos", GetType(String))
        t.Columns.Add("estado", GetType(String))
        ' Extra column that lets AtenderFaltantes map the selected row back to its entry in
        ' conciliacion.
        t.Columns.Add("serie", GetType(String))

        For Each c In filas
            t.Rows.Add(If(c.Terminal, ""), If(c.CajaNombre, ""),
                If(c.UltimoContacto Is Nothing, "sin contacto", c.UltimoContacto.Value.ToString(FormatoPos.FormatoFechaHora)),
                c.UltimoFolioDeclarado, c.Recibidas, c.ImporteRecibido,
                c.EnCola, c.ImporteEnCola, c.Rechazadas,
                String.Join(", ", c.Faltantes.Select(Function(f) $"{c.Serie}-{f}")),
                String.Join("; ", c.Atendidos.Select(Function(a) $"{c.Serie}-{a.Folio}: {a.Nota} ({a.Usuario})")),
                If(c.Estado = "CUADRA", "Cuadra", If(c.Estado = "EN_COLA", "En cola", "FALTAN")),
                c.Serie)
        Next
        gridConciliacion.DataSource = t
        If gridConciliacion.Columns.Contains("serie") Then gridConciliacion.Columns("serie").Visible = False
        grpConciliacion.Text = "Correspondencia por terminal: lo que la tableta declara contra lo que el servidor recibio" _
            & If(filas.Count = 0, " (ninguna terminal ha declarado aun)", "")

        ' Los faltantes resaltan en rojo; lo que sigue en cola, en dorado.
        For Each fila As DataGridViewRow In gridConciliacion.Rows
            ' This compares against the display texts written above, not the server codes.
            ' "Cuadra" rows keep the default colour. It must run after binding, because the rows
            ' exist only then.
            Select Case Convert.ToString(fila.Cells("estado").Value)
                Case "FALTAN"
                    fila.DefaultCellStyle.ForeColor = Color.Firebrick
                Case "En cola"
                    fila.DefaultCellStyle.ForeColor = Color.DarkGoldenrod
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Unknown codes are returned unchanged, so a new server code still appears, just untranslated.
    ''' </summary>
    Private Shared Function EtiquetaMotivo(m As String) As String
        Select Case m
            Case "FIRMA_INVALIDA" : Return "Firma no verifico"
            Case "FOLIO_CHOCO" : Return "Folio repetido"
            Case "SIN_EXISTENCIA" : Return "Sin existencia"
            Case "PRECIO_CAMBIO" : Return "Precio cambio"
            Case "BAJO_COSTO" : Return "Bajo el costo"
            Case "CAMBIO_PRECIO_MANUAL" : Return "Precio cambiado a mano"
            Case "TOTAL_DIFERENTE" : Return "Total diferente"
            Case "FECHA_AJUSTADA" : Return "Fecha ajustada"
            Case "CREDITO_EXCEDIDO" : Return "Credito fuera de limite"
            Case Else : Return m
        End Select
    End Function

    Private Sub AtenderFaltantes(sender As Object, e As EventArgs)
        ' Index below zero is treated the same as having no row selected.
        If gridConciliacion.CurrentRow Is Nothing OrElse gridConciliacion.CurrentRow.Index < 0 Then
            MessageBox.Show("Elige la terminal en la tabla de correspondencia.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim serie As String = Convert.ToString(gridConciliacion.CurrentRow.Cells("serie").Value)
        ' The row is matched by series. If two rows shared a series, the first one would be used.
        Dim fila = conciliacion.FirstOrDefault(Function(x) x.Serie = serie)
        ' Also stops when the selected series is not in conciliacion, for example after the list
        ' changed since the grid was drawn.
        If fila Is Nothing OrElse fila.Faltantes.Count = 0 Then
            MessageBox.Show("Esa terminal no tiene folios faltantes.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' The prompt lists every missing folio of the terminal in the same "serie-folio" form as
        ' the grid.
        Dim nota As String = modNominaUi.PedirTexto(Me, "Dar por atendidos",
            $"Folios {String.Join(", ", fila.Faltantes.Select(Function(f) $"{serie}-{f}"))} de {fila.Terminal}." & vbCrLf &
            "¿Por que se dan por atendidos? (obligatorio, queda con tu nombre para el auditor)")
        ' A blank or whitespace-only note stops here without calling the API, so a note is always
        ' required.
        If String.IsNullOrWhiteSpace(nota) Then Return

        Try
            ' The whole Faltantes list of the terminal is sent together with the note. There is no
            ' per-folio selection.
            ClienteApi.AtenderFaltantesContingencia(serie, fila.Faltantes, nota)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        ' A full reload refreshes both grids, so the attended folios move from "Folios faltantes"
        ' to the notes column as the server reports them.
        Cargar()
    End Sub

    ''' <summary>
    ''' Passed to AgregarBusqueda as the search callback. It only refreshes the grid summary.
    ''' </summary>
    Private Sub Filtrar()
        PanelModulo.RefrescarResumen(grid)
    End Sub

    Private Sub MarcarSeleccionada(sender As Object, e As EventArgs)
        ' The Contains("id") check covers a grid that no successful load has bound yet.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.Index < 0 OrElse Not grid.Columns.Contains("id") Then
            MessageBox.Show("Elige la revision que ya atendiste.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim id = grid.CurrentRow.Cells("id").Value
        ' An empty id cell ends the action silently instead of failing the conversion.
        If id Is Nothing OrElse IsDBNull(id) Then Return
        Dim rid As Long = Convert.ToInt64(id)
        Dim rev = revisiones.FirstOrDefault(Function(r) r.Id = rid)
        ' A revision that is already attended, which can appear when all revisions are shown, is
        ' skipped silently.
        If rev Is Nothing OrElse rev.RevisadoEn.HasValue Then Return

        ' Button2 (No) is the default, so pressing Enter does not mark the revision.
        If MessageBox.Show(
            $"Marcar como atendida la venta {rev.Serie}{If(rev.Folio.HasValue, "-" & rev.Folio.Value, "")} ({EtiquetaMotivo(rev.Motivo)})?" & vbCrLf & vbCrLf &
            "Ya no aparecera entre las pendientes.",
            Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return

        Try
            ' Only the revision id is sent, and no note is asked for here, unlike
            ' AtenderFaltantes.
            ClienteApi.MarcarRevisionContingencia(rid)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        Cargar()
    End Sub
End Class
