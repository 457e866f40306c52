''' <summary>
''' Correccion de costos de una compra ya guardada: se abre la compra (por su id o buscando su folio),
''' se escribe el costo correcto de los renglones equivocados (columna "nuevo") y los cargos, se ve
''' la vista previa (totales, saldo y kardex antes y despues) y, con un motivo, se aplica en
''' /api/compras/{id}/corregir-costos (el servidor pide la autorizacion de un supervisor a quien no
''' tiene el permiso de ajustar costos sin clave).
''' </summary>
Public Class CorregirCostosCompraForm
    Inherits Form

    ''' <summary>
    ''' The folio typed to look up a compra when the form was opened without an id.
    ''' </summary>
    Private ReadOnly txtFolio As New TextBox
    Private ReadOnly grid As New DataGridView With {.AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.CellSelect}
    Private ReadOnly lblCompra As New Label With {.AutoSize = False, .Font = New Font("Segoe UI", 10.0!, FontStyle.Bold)}
    Private ReadOnly txtFlete As New TextBox With {.TextAlign = HorizontalAlignment.Right}
    Private ReadOnly txtIndirectos As New TextBox With {.TextAlign = HorizontalAlignment.Right}
    Private ReadOnly txtManiobras As New TextBox With {.TextAlign = HorizontalAlignment.Right}
    Private ReadOnly chkKardex As New CheckBox With {.Text = "Recalcular el kardex", .Checked = True, .AutoSize = True}
    Private ReadOnly txtMotivo As New TextBox
    Private ReadOnly lblDetalle As New Label With {.AutoSize = False}
    ''' <summary>
    ''' Both are set only after the server returns a view in Cargar. While vista is Nothing no
    ''' compra is open, and Solicitud refuses to build a request.
    ''' </summary>
    Private documentoId As Long
    Private vista As CorreccionCostosVistaDTO

    Public Sub New(documentoId As Long)
        Text = "Corregir costos de una compra"
        Width = 1100
        Height = 720
        StartPosition = FormStartPosition.CenterScreen

        UiHelpers.AgregarCampo(Me, "Folio", 16, 16, txtFolio, 140, 24, 60)
        Dim btnAbrir As New Button With {.Text = "Abrir compra", .Left = 230, .Top = 14, .Width = 130, .Height = 28}
        lblCompra.SetBounds(380, 14, 680, 28)
        ' The grid ends 200 px above the bottom. The correction group starts at ClientSize.Height
        ' - 192, leaving an 8 px gap between them.
        grid.SetBounds(16, 52, ClientSize.Width - 32, ClientSize.Height - 52 - 200)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Dim pie As New GroupBox With {.Text = "Correccion", .Left = 16, .Top = ClientSize.Height - 192, .Width = ClientSize.Width - 32, .Height = 180}
        pie.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        UiHelpers.AgregarCampo(pie, "Flete", 14, 26, txtFlete, 100, 24, 80)
        UiHelpers.AgregarCampo(pie, "Indirectos", 220, 26, txtIndirectos, 100, 24, 80)
        UiHelpers.AgregarCampo(pie, "Maniobras", 426, 26, txtManiobras, 100, 24, 80)
        chkKardex.Location = New Point(650, 28)
        UiHelpers.AgregarCampo(pie, "Motivo", 14, 60, txtMotivo, 510, 24, 80)
        Dim btnVista As New Button With {.Text = "Vista previa", .Width = 150, .Height = 34}
        Dim btnAplicar As New Button With {.Text = "Aplicar correccion", .Width = 180, .Height = 34}
        ' Both buttons are placed from the group's right edge and anchored right, so they stay
        ' there when the form is resized.
        btnAplicar.Location = New Point(pie.Width - 14 - btnAplicar.Width, 56)
        btnVista.Location = New Point(btnAplicar.Left - 8 - btnVista.Width, 56)
        btnAplicar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnVista.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        lblDetalle.SetBounds(14, 96, pie.Width - 28, 76)
        lblDetalle.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        pie.Controls.AddRange({chkKardex, btnVista, btnAplicar, lblDetalle})
        Controls.AddRange({btnAbrir, lblCompra, grid, pie})

        AddHandler btnAbrir.Click, Sub() AbrirPorFolio()
        AddHandler txtFolio.KeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then AbrirPorFolio()
        AddHandler btnVista.Click, Sub() Corregir(False)
        AddHandler btnAplicar.Click, Sub() Corregir(True)
        ' On closing, any typed but unapplied costs are offered for review.
        AddHandler FormClosing, AddressOf OfrecerAlCerrar
        TemaVisual.AplicarTema(Me)
        ' A compra loads only for a positive id. An id of 0, as the touch form passes, opens an
        ' empty form that waits for a folio.
        If documentoId > 0 Then Cargar(documentoId)
    End Sub

    Private Sub AbrirPorFolio()
        Dim folio As Long
        If Not Long.TryParse(txtFolio.Text.Trim(), folio) Then
            Avisar("Escribe el folio de la compra.", True)
            Return
        End If
        Try
            ' Only compras from the last two years up to today are searched, so an older folio is
            ' reported as not found. If several rows come back, the first one is opened.
            Dim t = ClienteApi.ObtenerComprasParaConsulta(Nothing, "", Date.Today.AddYears(-2), Date.Today, folio, "", "")
            If t.Rows.Count = 0 Then
                Avisar("No hay una compra con el folio " & folio & ".", True)
                Return
            End If
            Cargar(Convert.ToInt64(t.Rows(0)("id")))
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    Private Sub Cargar(id As Long)
        Try
            vista = ClienteApi.ObtenerCorreccionCostosCompra(id)
            ' Set after the server call succeeds, so a failed load keeps the previously opened
            ' compra and its id.
            documentoId = id
            lblCompra.Text = vista.Tipo & " " & vista.Folio & "  ·  " & vista.Proveedor & "  ·  " & vista.Fecha.ToString("dd/MM/yyyy") &
                             "  ·  total " & FormatoPos.MonedaConSigno(vista.Total) & "  ·  saldo " & FormatoPos.MonedaConSigno(vista.Saldo)
            Dim t As New DataTable
            t.Columns.Add("detalle_id", GetType(Long))
            t.Columns.Add("codigo", GetType(String))
            t.Columns.Add("nombre", GetType(String))
            t.Columns.Add("cantidad", GetType(Decimal))
            t.Columns.Add("unidad", GetType(String))
            t.Columns.Add("costo", GetType(Decimal))
            t.Columns.Add("nuevo", GetType(Decimal))
            For Each r In vista.Renglones
                ' Every row starts with "nuevo" empty (DBNull). Only the cells the user fills
                ' become corrections in Solicitud.
                t.Rows.Add(r.DetalleId, r.Codigo, r.Nombre, r.Cantidad, r.Unidad, r.PrecioCapturado, DBNull.Value)
            Next
            grid.DataSource = t
            grid.Columns("detalle_id").Visible = False
            For Each c As DataGridViewColumn In grid.Columns
                ' Every column except "nuevo" is made read-only, so only the new cost can be
                ' typed.
                c.ReadOnly = c.Name <> "nuevo"
            Next
            grid.Columns("nombre").Width = 360
            grid.Columns("nuevo").DefaultCellStyle.BackColor = Color.LightYellow
            ' The charges are written with the invariant culture and a dot as the decimal sign,
            ' matching how Cargo parses them back.
            txtFlete.Text = vista.Flete.ToString("0.00", CultureInfo.InvariantCulture)
            txtIndirectos.Text = vista.Indirectos.ToString("0.00", CultureInfo.InvariantCulture)
            txtManiobras.Text = vista.Maniobras.ToString("0.00", CultureInfo.InvariantCulture)
            ' A Bloqueo text, when present, is shown as an error. An empty one clears the notice
            ' area.
            Avisar(If(String.IsNullOrEmpty(vista.Bloqueo), "", vista.Bloqueo), Not String.IsNullOrEmpty(vista.Bloqueo))
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when the text is not a number or equals the loaded value, so that charge is
    ''' left out of the request. Example: with flete loaded as 150.00, typing "150" gives Nothing
    ''' and "175.5" gives 175.5.
    ''' </summary>
    Private Function Cargo(caja As TextBox, antes As Decimal) As Decimal?
        Dim valor As Decimal
        If Not Decimal.TryParse(caja.Text.Trim(), NumberStyles.Number, CultureInfo.InvariantCulture, valor) OrElse valor = antes Then Return Nothing
        Return valor
    End Function

    ''' <summary>Lo escrito (renglones y cargos) como peticion simulada; Nothing, con su aviso, si no hay nada que corregir.</summary>
    Private Function Solicitud() As CorregirCostosCompraRequestDTO
        ' Commits the cell being edited so its value is read below.
        grid.EndEdit()
        If vista Is Nothing Then
            Avisar("Abre primero la compra.", True)
            Return Nothing
        End If
        ' The reason is sent in both modes; only Corregir, when applying, requires it to be filled
        ' in.
        Dim req As New CorregirCostosCompraRequestDTO With {.DocumentoId = documentoId, .ConKardex = chkKardex.Checked,
            .UsuarioId = Sesion.UsuarioActualID, .Motivo = txtMotivo.Text.Trim(),
            .FleteNuevo = Cargo(txtFlete, vista.Flete), .IndirectosNuevo = Cargo(txtIndirectos, vista.Indirectos),
            .ManiobrasNuevo = Cargo(txtManiobras, vista.Maniobras)}
        ' The first negative new cost aborts the whole request with a notice. Zero is accepted.
        For Each fila As DataGridViewRow In grid.Rows
            Dim nuevo = fila.Cells("nuevo").Value
            If nuevo IsNot Nothing AndAlso Not IsDBNull(nuevo) Then
                If CDec(nuevo) < 0 Then
                    Avisar("El costo de " & CStr(fila.Cells("codigo").Value) & " no puede ser negativo.", True)
                    Return Nothing
                End If
                req.Renglones.Add(New CorregirCostosCompraRenglonDTO With {.DetalleId = CLng(fila.Cells("detalle_id").Value), .PrecioNuevo = CDec(nuevo)})
            End If
        Next
        ' There is nothing to correct when no row has a new cost and all three charges equal the
        ' loaded ones.
        If req.Renglones.Count = 0 AndAlso Not req.FleteNuevo.HasValue AndAlso Not req.IndirectosNuevo.HasValue AndAlso Not req.ManiobrasNuevo.HasValue Then
            Avisar("Escribe el costo correcto de algun renglon (columna nuevo) o un cargo distinto.", True)
            Return Nothing
        End If
        Return req
    End Function

    Private Sub Corregir(aplicar As Boolean)
        Dim req = Solicitud()
        If req Is Nothing Then Return
        ' The preview button passes False and the apply button True. Both build the same request.
        req.Aplicar = aplicar
        If aplicar AndAlso req.Motivo = "" Then
            Avisar("Escribe el motivo de la correccion.", True)
            txtMotivo.Focus()
            Return
        End If
        Try
            Dim r = ClienteApi.CorregirCostosCompra(req)
            Dim texto = If(aplicar, "Listo: costos corregidos. ", "Vista previa: ") &
                "total " & FormatoPos.MonedaConSigno(r.TotalAntes) & " -> " & FormatoPos.MonedaConSigno(r.TotalDespues) &
                ", saldo " & FormatoPos.MonedaConSigno(r.SaldoAntes) & " -> " & FormatoPos.MonedaConSigno(r.SaldoDespues) & Environment.NewLine &
                String.Join("; ", r.Renglones.Select(Function(c) c.Codigo & " " & c.PrecioAntes.ToString("N2") & " -> " & c.PrecioDespues.ToString("N2"))) &
                If(r.Avisos.Count > 0, Environment.NewLine & String.Join(" ", r.Avisos), "")
            Avisar(texto, False)
            ' Reloading the compra empties the "nuevo" column and calls Avisar with the Bloqueo
            ' text. The result is therefore shown again afterwards so it is not overwritten.
            If aplicar Then Cargar(documentoId)
            If aplicar Then Avisar(texto, False)
        Catch ex As Exception
            Avisar("No se pudo corregir: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>Al cerrar con costos escritos que no se aplicaron, ofrece revisarlos y aplicarlos.</summary>
    Private Sub OfrecerAlCerrar(sender As Object, e As FormClosingEventArgs)
        grid.EndEdit()
        ' Returns without asking when no compra is open or no "nuevo" cell holds a value. Charges
        ' changed on their own do not trigger the offer.
        If vista Is Nothing OrElse Not grid.Rows.Cast(Of DataGridViewRow)().Any(Function(f) f.Cells("nuevo").Value IsNot Nothing AndAlso Not IsDBNull(f.Cells("nuevo").Value)) Then Return
        ' Whether the answer is No or RevisarYAplicar has finished, the close goes ahead, because
        ' e.Cancel is never set here.
        If MessageBox.Show(Me, "Escribiste costos que no se aplicaron. ¿Revisarlos y aplicarlos antes de cerrar?", Text,
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then RevisarYAplicar()
    End Sub

    ''' <summary>
    ''' La vista previa de todo lo que mueve la correccion (RecalculoVistaPreviaForm): ahi se escribe el
    ''' motivo, se pide la autorizacion a quien no ajusta costos sin clave y se aplica con esa ficha.
    ''' </summary>
    Private Sub RevisarYAplicar()
        Dim req = Solicitud()
        If req Is Nothing Then Return
        Try
            ' The first call sends the request without setting Aplicar. It obtains the
            ' recalculation and the LlaveFicha that the preview form needs.
            Dim r = ClienteApi.CorregirCostosCompra(req)
            Using prev As New RecalculoVistaPreviaForm(Text, r.Recalculo, r.LlaveFicha, "inv_costo_compra", lblCompra.Text,
                                                       Function(motivo, ficha)
                                                           ' The callback reuses the same request, now with
                                                           ' Aplicar True plus the reason and ficha supplied by
                                                           ' the preview form, and returns the server's
                                                           ' recalculation.
                                                           req.Aplicar = True : req.Motivo = motivo : req.Ficha = ficha
                                                           Return ClienteApi.CorregirCostosCompra(req).Recalculo
                                                       End Function, Nothing, req.Motivo)
                ' The compra is reloaded only when the preview form reports OK.
                If prev.ShowDialog(Me) = DialogResult.OK Then Cargar(documentoId)
            End Using
        Catch ex As Exception
            Avisar("No se pudo corregir: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' The single place for messages. Errors show in firebrick and anything else in the normal text
    ''' color, and each call replaces the previous text.
    ''' </summary>
    Private Sub Avisar(texto As String, esError As Boolean)
        lblDetalle.ForeColor = If(esError, Color.Firebrick, SystemColors.ControlText)
        lblDetalle.Text = texto
    End Sub

End Class
