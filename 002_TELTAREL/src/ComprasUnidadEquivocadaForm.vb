''' <summary>
''' Compras capturadas en la unidad equivocada (piezas por cajas, kilos por bultos): el servidor
''' lista los renglones cuyo costo no cuadra con el precio de venta y propone la unidad y la
''' cantidad corregida. Se marcan, se ve la vista previa y, con un motivo, se corrigen en
''' /api/inventario/unidad-compra/corregir (con la autorizacion de un supervisor si no se tiene el permiso).
''' </summary>
Public Class ComprasUnidadEquivocadaForm
    Inherits Form

    ''' <summary>
    ''' Starts three months back; Buscar sends only the date part of both pickers.
    ''' </summary>
    Private ReadOnly dtpDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    ''' <summary>
    ''' Left editable here; Buscar makes every column except corregir read-only after binding.
    ''' </summary>
    Private ReadOnly grid As New DataGridView With {.AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect}
    Private ReadOnly chkKardex As New CheckBox With {.Text = "Recalcular el kardex", .Checked = True, .AutoSize = True}
    Private ReadOnly txtMotivo As New TextBox
    Private ReadOnly lblEstado As New Label With {.AutoSize = False}
    ''' <summary>
    ''' Read by grid row index in Corregir, so grid row i must match renglones(i). Buscar rebuilds
    ''' both from the same list in the same order.
    ''' </summary>
    Private renglones As New List(Of RenglonUnidadSospechosaDTO)

    Public Sub New()
        Text = "Compras con unidad equivocada"
        Width = 1200
        Height = 700
        StartPosition = FormStartPosition.CenterScreen
        dtpDesde.Value = Date.Today.AddMonths(-3)
        UiHelpers.AgregarCampo(Me, "Desde", 16, 16, dtpDesde, 120, 24, 50)
        UiHelpers.AgregarCampo(Me, "Hasta", 200, 16, dtpHasta, 120, 24, 50)
        Dim btnBuscar As New Button With {.Text = "Buscar", .Left = 390, .Top = 14, .Width = 100, .Height = 28}
        chkKardex.Location = New Point(520, 18)
        ' The bottom 110 pixels are reserved for the footer built below.
        grid.SetBounds(16, 52, ClientSize.Width - 32, ClientSize.Height - 52 - 110)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ' Footer positions come from the initial client size; the bottom anchors keep them in
        ' place when the window is resized.
        Dim yPie = ClientSize.Height - 100
        Dim lblMotivo As New Label With {.Text = "Motivo", .Left = 16, .Top = yPie + 4, .AutoSize = True}
        txtMotivo.SetBounds(80, yPie, 500, 24)
        Dim btnVista As New Button With {.Text = "Vista previa", .Left = 600, .Top = yPie - 2, .Width = 130, .Height = 30}
        Dim btnCorregir As New Button With {.Text = "Corregir marcados", .Left = 740, .Top = yPie - 2, .Width = 170, .Height = 30}
        lblEstado.SetBounds(16, yPie + 34, ClientSize.Width - 32, 56)
        For Each c As Control In {lblMotivo, txtMotivo, btnVista, btnCorregir, lblEstado}
            c.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Next
        Controls.AddRange({btnBuscar, chkKardex, grid, lblMotivo, txtMotivo, btnVista, btnCorregir, lblEstado})
        AddHandler btnBuscar.Click, Sub() Buscar()
        AddHandler btnVista.Click, Sub() Corregir(False)
        AddHandler btnCorregir.Click, Sub() Corregir(True)
        ' Commits a checkbox click at once, so the cell Value already holds the new mark when
        ' Corregir reads it.
        AddHandler grid.CurrentCellDirtyStateChanged, Sub() If grid.IsCurrentCellDirty Then grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
        TemaVisual.AplicarTema(Me)
        ' The first search runs on Shown, using the default range from three months ago to today.
        AddHandler Shown, Sub() Buscar()
    End Sub

    Private Sub Buscar()
        Try
            renglones = ClienteApi.ObtenerComprasUnidadSospechosa(dtpDesde.Value.Date, dtpHasta.Value.Date)
            Dim t As New DataTable
            ' A Boolean first column makes the grid show a checkbox; every row starts unmarked.
            t.Columns.Add("corregir", GetType(Boolean))
            t.Columns.Add("folio", GetType(String))
            t.Columns.Add("fecha", GetType(Date))
            t.Columns.Add("proveedor", GetType(String))
            t.Columns.Add("codigo", GetType(String))
            t.Columns.Add("descripcion", GetType(String))
            t.Columns.Add("cantidad", GetType(Decimal))
            t.Columns.Add("unidad", GetType(String))
            t.Columns.Add("costo", GetType(Decimal))
            t.Columns.Add("precio_venta", GetType(Decimal))
            t.Columns.Add("unidad_sugerida", GetType(String))
            t.Columns.Add("cantidad_corregida", GetType(Decimal))
            t.Columns.Add("bloqueo", GetType(String))
            For Each r In renglones
                t.Rows.Add(False, r.Folio, r.Fecha, r.Proveedor, r.Codigo, r.Descripcion, r.Cantidad, r.Unidad, r.Costo, r.PrecioVenta,
                           r.UnidadSugerida, r.CantidadCorregida, r.Bloqueo)
            Next
            grid.DataSource = t
            For Each c As DataGridViewColumn In grid.Columns
                ' Only the mark column stays editable; the server's data and proposals are
                ' display-only.
                c.ReadOnly = c.Name <> "corregir"
            Next
            Avisar(renglones.Count & " renglon(es) sospechoso(s).", False)
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    Private Sub Corregir(aplicar As Boolean)
        ' Closes any pending edit before the marks are read.
        grid.EndEdit()
        Dim ids As New List(Of Long)
        For i = 0 To grid.Rows.Count - 1
            If CBool(grid.Rows(i).Cells("corregir").Value) Then
                ' One marked row that is blocked aborts the whole request, so nothing is sent. In
                ' VB a Nothing Bloqueo compares equal to "", so it counts as not blocked.
                If renglones(i).Bloqueo <> "" Then
                    Avisar(renglones(i).Codigo & " no se puede corregir: " & renglones(i).Bloqueo, True)
                    Return
                End If
                ids.Add(renglones(i).DetalleId)
            End If
        Next
        If ids.Count = 0 Then
            Avisar("Marca los renglones que se corrigen.", True)
            Return
        End If
        ' A reason is required only when applying; the preview runs without one.
        If aplicar AndAlso txtMotivo.Text.Trim() = "" Then
            Avisar("Escribe el motivo de la correccion.", True)
            txtMotivo.Focus()
            Return
        End If
        Dim req As New CorregirUnidadCompraRequestDTO With {.DetalleIds = ids, .Motivo = txtMotivo.Text.Trim(),
            .UsuarioId = Sesion.UsuarioActualID, .ConKardex = chkKardex.Checked}
        Try
            req.Aplicar = aplicar
            ' The preview and the actual correction go to different ClienteApi calls with the same
            ' request.
            Dim r = If(aplicar, ClienteApi.CorregirUnidadCompra(req), ClienteApi.CorregirUnidadCompraVistaPrevia(req))
            ' For example, 3 rows in 2 purchases with 1 label-only row reads "Listo: 3 renglon(es)
            ' en 2 compra(s), 1 solo de etiqueta."; the zero counts are omitted.
            Dim texto = If(aplicar, "Listo: ", "Vista previa: ") & r.Renglones & " renglon(es) en " & r.Compras & " compra(s)" &
                If(r.SoloEtiqueta > 0, ", " & r.SoloEtiqueta & " solo de etiqueta", "") & If(r.SoloCosto > 0, ", " & r.SoloCosto & " solo de costo", "") & "."
            ' Reloads the list after applying. Buscar sets its own status, so the summary is
            ' written after it to remain visible.
            If aplicar Then Buscar()
            Avisar(texto, False)
        Catch ex As Exception
            Avisar("No se pudo corregir: " & ex.Message, True)
        End Try
    End Sub

    Private Sub Avisar(texto As String, esError As Boolean)
        lblEstado.ForeColor = If(esError, Color.Firebrick, SystemColors.ControlText)
        lblEstado.Text = texto
    End Sub

End Class
