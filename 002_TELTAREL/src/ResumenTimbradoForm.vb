' Shows a read-only summary of an invoice fetched from ClienteApi and lets the cashier confirm the
' SAT payment method and form before stamping. Callers go through Pedir, which loads the summary,
' runs the dialog modally and, only on OK, copies FormaPago and MetodoPago back through its ByRef
' arguments. Construir lays out the header, combos, warning label, line grid and totals once.
' OnLoad then preselects the payment form and calls PintarEstado, which each combo change reruns
' to rebuild the warnings, block or enable the stamp button and relabel it. Timbrar stores the
' choice in the public properties just before closing.
Imports FacturacionElectronicaPos
''' <summary>
''' El resumen de la factura antes de mandarla a timbrar: lo que el
''' sistema arma por sí solo (folio, fecha, cliente, importes), y lo que el
''' cajero confirma o completa. El documento trae el método y la forma de
''' pago propuestos; el cajero puede cambiarlos antes de timbrar.
''' </summary>
Public Class ResumenTimbradoForm
    Inherits Form

    ' Cambiable si el cajero elige o corrige la forma o el método de pago.
    Public ReadOnly Property FormaPago As String = ""
    Public ReadOnly Property MetodoPago As String = ""

    Private ReadOnly resumen As ResumenTimbradoDTO
    Private ReadOnly cboMetodo As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboForma As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly lblAviso As New Label() With {.AutoSize = False}
    Private ReadOnly btnTimbrar As New Button() With {.Text = "Timbrar"}
    Private formas As DataTable

    ''' <summary>
    ''' Abre el resumen y pregunta. Devuelve si el cajero confirmó; en ese
    ''' caso, la forma y el método (por si el cajero los cambió) vienen de
    ''' vuelta por ref.
    ''' </summary>
    Public Shared Function Pedir(owner As IWin32Window, documentoId As Long,
                                 ByRef formaPago As String, ByRef metodoPago As String) As Boolean
        Dim r As ResumenTimbradoDTO
        Try
            ' If the summary cannot be fetched, the error is shown and False is returned without
            ' opening the dialog, leaving the caller's ByRef values untouched.
            r = ClienteApi.ObtenerResumenTimbrado(documentoId)
        Catch ex As Exception
            MessageBox.Show(owner, "No se pudo armar el resumen de la factura: " & ex.Message,
                            "Timbrar", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
        Using form = New ResumenTimbradoForm(r)
            ' Cancel or Esc also leave the ByRef values as the caller passed them.
            If form.ShowDialog(owner) <> DialogResult.OK Then Return False
            ' For a global document Timbrar never sets the properties, so the caller receives
            ' empty strings here.
            formaPago = form.FormaPago
            metodoPago = form.MetodoPago
            Return True
        End Using
    End Function

    Public Sub New(r As ResumenTimbradoDTO)
        resumen = r
        Text = "Resumen de la factura - " & r.TipoDocumento & " " & r.Folio
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(780, 540)
        ' KeyPreview lets the form's KeyDown handler see Esc even while a combo or the grid has
        ' focus.
        KeyPreview = True
        Construir()
        TemaVisual.AplicarTema(Me)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' Key 99 is never added to the list, so a proposed 99 or Nothing maps to the empty
        ' placeholder key. A key missing from the catalog leaves no selection, and the next line
        ' falls back to the placeholder at index 0. This runs in OnLoad, after the bound list is
        ' filled.
        cboForma.SelectedValue = If(resumen.FormaPago <> "99", If(resumen.FormaPago, ""), "")
        If cboForma.SelectedIndex < 0 Then cboForma.SelectedIndex = 0
        btnTimbrar.FlatStyle = FlatStyle.Flat
        PintarEstado()
    End Sub

    Private Sub Construir()
        Dim money = Function(v As Decimal) FormatoPos.MonedaConSigno(v)
        Dim bold = New Font("Segoe UI", 10.0F, FontStyle.Bold)
        Dim normal = New Font("Segoe UI", 10.0F)
        ' The fila lambda reads y when called, so each pair of calls at x 16 and x 400 lands on
        ' the same row and each y += moves down to the next row.
        Dim y = 14

        ' Bloque de encabezado: folio, fecha, cliente y fiscal.
        Dim fila = Sub(etiqueta As String, valor As String, x As Integer, ancho As Integer)
                       Controls.Add(New Label() With {.Text = etiqueta, .Left = x, .Top = y,
                                                      .Width = 110, .Height = 22, .Font = normal,
                                                      .ForeColor = Color.DimGray})
                       Controls.Add(New Label() With {.Text = valor, .Left = x + 110, .Top = y,
                                                      .Width = ancho, .Height = 22, .Font = bold,
                                                      .AutoEllipsis = True})
                   End Sub
        fila("Folio", resumen.Folio, 16, 270)
        fila("Fecha", resumen.Fecha.ToString("dd/MM/yyyy HH:mm"), 400, 250)
        y += 26
        fila("Cliente", resumen.Cliente, 16, 630)
        y += 26
        fila("RFC", resumen.Rfc, 16, 270)
        fila("Uso CFDI", resumen.UsoCfdi, 400, 250)
        y += 26
        fila("Régimen", resumen.RegimenFiscal, 16, 270)
        fila("CP fiscal", resumen.CpFiscal, 400, 250)
        y += 26
        fila("Sucursal", resumen.Sucursal, 16, 270)
        fila("Pagado según", resumen.PagosRegistrados, 400, 250)
        y += 30

        ' La elección de forma y método de pago; ambos parten de lo que
        ' trae el documento.
        Controls.Add(New Label() With {.Text = "Método SAT", .Left = 16, .Top = y + 3,
                                       .Width = 110, .Height = 22, .Font = normal,
                                       .ForeColor = Color.DimGray})
        cboMetodo.SetBounds(126, y, 260, 26)
        cboMetodo.Font = normal
        cboMetodo.Items.AddRange({"PUE - Pago en una sola exhibición",
                                  "PPD - Pago en parcialidades o diferido"})
        ' Any method other than PPD, including Nothing, starts as PUE.
        cboMetodo.SelectedIndex = If(resumen.MetodoPago = "PPD", 1, 0)
        Controls.Add(cboMetodo)

        Controls.Add(New Label() With {.Text = "Forma SAT", .Left = 400, .Top = y + 3,
                                       .Width = 110, .Height = 22, .Font = normal,
                                       .ForeColor = Color.DimGray})
        cboForma.SetBounds(510, y, 254, 26)
        cboForma.Font = normal
        Controls.Add(cboForma)
        y += 30
        Controls.Add(New Label() With {.Text = "Propuesta: " & resumen.FormaPagoOrigen,
                                       .Left = 510, .Top = y, .Width = 254, .Height = 18,
                                       .Font = New Font("Segoe UI", 8.5F), .ForeColor = Color.DimGray,
                                       .AutoEllipsis = True})
        y += 22
        formas = New DataTable()
        formas.Columns.Add("clave", GetType(String))
        formas.Columns.Add("texto", GetType(String))
        ' The placeholder comes first with an empty key, which FormaElegida reports as no form
        ' chosen.
        formas.Rows.Add("", "(elige la forma de pago)")
        ' A failed catalog fetch is swallowed; the combo then holds only the placeholder, so a
        ' non-global PUE invoice stays blocked.
        Try
            Dim catalogo = ClienteApi.ObtenerCatalogoSatCombo("cat_sat_forma_pago")
            If catalogo IsNot Nothing Then
                For Each renglonCatalogo As DataRow In catalogo.Rows
                    Dim clave = renglonCatalogo("id").ToString().Trim()
                    Dim desc = renglonCatalogo("descripcion").ToString().Trim()
                    ' 99 is left out because PPD implies it. The key is prefixed unless the
                    ' description already starts with it: key 01 with description Efectivo
                    ' displays as 01 - Efectivo.
                    If clave <> "99" Then formas.Rows.Add(clave, If(desc.StartsWith(clave), desc, clave & " - " & desc))
                Next
            End If
        Catch
        End Try
        ' Until ValueMember is set, SelectedValue can be the row object itself, which FormaElegida
        ' treats as no selection.
        cboForma.DataSource = formas
        cboForma.DisplayMember = "texto"
        cboForma.ValueMember = "clave"

        ' These handlers are attached only after both combos are filled and preselected, so those
        ' initial selections do not run PintarEstado before the warning label and grid exist.
        AddHandler cboMetodo.SelectedIndexChanged, Sub(s, e) PintarEstado()
        AddHandler cboForma.SelectedIndexChanged, Sub(s, e) PintarEstado()

        ' Aviso y renglones: se llena el aviso con los faltantes y se
        ' acomodan la grilla y los importes según su altura real.
        lblAviso.SetBounds(16, y, 748, 0)
        lblAviso.Font = bold
        lblAviso.ForeColor = AvisoBajoCosto.ColorTexto
        lblAviso.BackColor = AvisoBajoCosto.ColorFondo
        Controls.Add(lblAviso)
        ' The top of the warning area, kept so the grid can be placed below the label at whatever
        ' height it reaches.
        Dim yAviso = y

        Dim grid As New DataGridView() With {.Left = 16, .ReadOnly = True,
                                             .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
                                             .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                                             .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill, .Width = 748}
        grid.Columns.Add("c", "Código")
        grid.Columns.Add("d", "Descripción")
        grid.Columns.Add("q", "Cantidad")
        grid.Columns.Add("u", "Unidad")
        grid.Columns.Add("p", "Precio")
        grid.Columns.Add("i", "Importe")
        grid.Columns.Add("f", "Le falta")
        grid.Columns("d").FillWeight = 240
        For Each n In {"q", "p", "i"}
            grid.Columns(n).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Next
        For Each ren In resumen.Renglones
            Dim idx = grid.Rows.Add(ren.Codigo, ren.Descripcion, ren.Cantidad.ToString("N2"), ren.Unidad,
                                    money(ren.Precio), money(ren.Importe), If(ren.Falta, ""))
            If Not String.IsNullOrEmpty(ren.Falta) Then grid.Rows(idx).DefaultCellStyle.ForeColor = AvisoBajoCosto.ColorTexto
        Next

        ' Desglose de importes y pie.
        Dim filas As New List(Of (Nombre As String, Valor As Decimal)) From {
            ("Subtotal", resumen.Subtotal), ("IVA", resumen.Iva)}
        ' IEPS and other taxes only get a row when nonzero.
        If resumen.Ieps <> 0 Then filas.Add(("IEPS", resumen.Ieps))
        If resumen.OtrosImpuestos <> 0 Then filas.Add(("Otros impuestos", resumen.OtrosImpuestos))
        ' Withholdings show as a negative row and reduce the shown total: Total 1160 with
        ' Retenciones 100 shows -100 and a Total of 1060.
        If resumen.Retenciones <> 0 Then
            filas.Add(("Retenciones", -resumen.Retenciones))
            filas.Add(("Total", resumen.Total - resumen.Retenciones))
        Else
            filas.Add(("Total", resumen.Total))
        End If
        ' With the 540 px client height the footer starts at 484.
        Dim yPie As Integer = ClientSize.Height - 56
        Dim altoFilas As Integer = filas.Count * 24

        ' Measures the text wrapped at 748 px plus 8 px padding, or 0 for empty text, which hides
        ' the label. The grid sits 6 px below it and ends 12 px above the totals block: with 3
        ' total rows, 484 - 72 - 12 puts the grid bottom at 400.
        Dim ajustarAviso As Action = Sub()
                                         Dim h As Integer = If(lblAviso.Text = "", 0,
                                             TextRenderer.MeasureText(lblAviso.Text, bold,
                                             New Size(748, 0), TextFormatFlags.WordBreak).Height + 8)
                                         lblAviso.Height = h
                                         lblAviso.Visible = h > 0
                                         grid.Top = yAviso + h + If(h > 0, 6, 0)
                                         grid.Height = yPie - altoFilas - 12 - grid.Top
                                     End Sub
        ' Each text change from PintarEstado resizes the label and moves the grid, keeping the
        ' totals in place.
        AddHandler lblAviso.TextChanged, Sub() ajustarAviso()
        Controls.Add(grid)
        ajustarAviso()

        ' Totals start 6 px below the grid's bottom edge and step 24 px per row.
        Dim yFilas As Integer = yPie - altoFilas - 6
        For Each f In filas
            ' The Total row is found by its name and gets the larger bold font.
            Dim total As Boolean = (f.Nombre = "Total")
            Controls.Add(New Label() With {.Text = f.Nombre, .Left = 480, .Top = yFilas, .Width = 130,
                                           .Height = 22, .TextAlign = ContentAlignment.MiddleRight,
                                           .Font = If(total, bold, normal)})
            Controls.Add(New Label() With {.Text = money(f.Valor), .Left = 614, .Top = yFilas, .Width = 150,
                                           .Height = 22, .TextAlign = ContentAlignment.MiddleRight,
                                           .Font = If(total, New Font("Segoe UI", 12.0F, FontStyle.Bold), bold)})
            yFilas += 24
        Next

        btnTimbrar.SetBounds(16, yPie, 240, 40)
        btnTimbrar.Font = New Font("Segoe UI", 11.0F, FontStyle.Bold)
        btnTimbrar.BackColor = Color.FromArgb(46, 125, 50)
        btnTimbrar.ForeColor = Color.White
        btnTimbrar.FlatStyle = FlatStyle.Flat
        AddHandler btnTimbrar.Click, AddressOf Timbrar
        Controls.Add(btnTimbrar)
        Controls.Add(New Label() With {.Text = "Consume un timbre real. Esc para salir sin timbrar.",
                                       .Left = 270, .Top = yPie + 11, .Width = 400, .Height = 20,
                                       .Font = New Font("Segoe UI", 9.0F), .ForeColor = Color.DimGray})
        ' Esc closes with Cancel, so Pedir returns False and nothing is stamped.
        AddHandler KeyDown, Sub(s, e)
                                If e.KeyCode = Keys.Escape Then
                                    DialogResult = DialogResult.Cancel
                                    Close()
                                End If
                            End Sub
    End Sub

    Private ReadOnly Property MetodoElegido As String
        Get
            ' Index 1 is PPD; every other index, including none, counts as PUE.
            Return If(cboMetodo.SelectedIndex = 1, "PPD", "PUE")
        End Get
    End Property

    Private ReadOnly Property FormaElegida As String
        Get
            Dim v = cboForma.SelectedValue
            ' Returns empty when nothing is selected or the value is still a row object, matching
            ' the placeholder's key.
            Return If(v Is Nothing OrElse TypeOf v Is DataRowView, "", v.ToString())
        End Get
    End Property

    Private Sub PintarEstado()
        ' For a global document both combos are locked, the warnings are exactly the server's
        ' list, and stamping is allowed only when that list is empty.
        If resumen.EsGlobal Then
            cboMetodo.Enabled = False
            cboForma.Enabled = False
            lblAviso.Text = String.Join(Environment.NewLine, resumen.Faltantes)
            btnTimbrar.Enabled = (resumen.Faltantes.Count = 0)
            PintarBoton()
            Return
        End If

        Dim ppd As Boolean = (MetodoElegido = "PPD")
        cboForma.Enabled = Not ppd
        ' The server's own pick-a-form warning is dropped because it is rechecked below against
        ' the current combo choice.
        Dim avisos As List(Of String) = resumen.Faltantes.Where(
             Function(f) Not f.StartsWith("Elige la forma de pago", StringComparison.OrdinalIgnoreCase)).ToList()
        If Not ppd AndAlso FormaElegida = "" Then avisos.Add("Elige la forma de pago: el documento no trae una que sirva para el CFDI.")
        If ppd Then avisos.Add("PPD: sale con forma 99 - Por definir; el pago se ampara después con su complemento de pago.")
        ' Any other server warning blocks stamping regardless of the choice; otherwise only PUE
        ' with no form blocks, since PPD never needs one.
        Dim bloqueado As Boolean = resumen.Faltantes.Any(
             Function(f) Not f.StartsWith("Elige la forma de pago", StringComparison.OrdinalIgnoreCase)) _
                     OrElse (Not ppd AndAlso FormaElegida = "")
        lblAviso.Text = String.Join(Environment.NewLine, avisos)
        ' The PPD note is informational, so it gets neutral colors instead of alert colors.
        If ppd AndAlso Not bloqueado Then
            ' Listo pero sin forma de pago que informar, no es una alerta.
            lblAviso.ForeColor = Color.DimGray
            lblAviso.BackColor = SystemColors.Control
        Else
            lblAviso.ForeColor = AvisoBajoCosto.ColorTexto
            lblAviso.BackColor = AvisoBajoCosto.ColorFondo
        End If
        btnTimbrar.Enabled = Not bloqueado
        ' When ready the label spells out the choice, for example Timbrar PUE · 01 or Timbrar PPD.
        btnTimbrar.Text = If(bloqueado, "Timbrar",
             "Timbrar " & MetodoElegido & If(ppd, "", " · " & FormaElegida))
        PintarBoton()
    End Sub

    Private Sub PintarBoton()
        ' The flat button's colors are set by hand, so this must follow every change to Enabled to
        ' show the disabled state.
        btnTimbrar.BackColor = If(btnTimbrar.Enabled, Color.FromArgb(46, 125, 50), Color.FromArgb(189, 189, 189))
        btnTimbrar.ForeColor = If(btnTimbrar.Enabled, Color.White, Color.FromArgb(97, 97, 97))
    End Sub

    Private Sub Timbrar(sender As Object, e As EventArgs)
        ' Global documents leave both properties empty because their method and form were never
        ' editable.
        If Not resumen.EsGlobal Then
            _MetodoPago = MetodoElegido
            ' PPD returns an empty form even if one is still selected in the disabled combo.
            _FormaPago = If(MetodoElegido = "PPD", "", FormaElegida)
        End If
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
