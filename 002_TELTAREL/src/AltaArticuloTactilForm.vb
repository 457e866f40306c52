''' <summary>
''' Alta rapida de articulo en tactil: solo lo indispensable. El resto (clave
''' SAT, presentaciones, stock, etc.) se completa despues en la pantalla de
''' Articulos. Se abre desde el autocompletar de compra cuando el articulo no
''' esta en el catalogo.
''' </summary>
Public Class AltaArticuloTactilForm
    Inherits Form
    Implements IFormModoAlta

    ''' <summary>
    ''' Guardar reads these four text boxes directly. The constructor changes their fonts after the
    ''' theme is applied, so those fonts are the last values set.
    ''' </summary>
    Private ReadOnly txtDescripcion As New TextBox
    Private ReadOnly txtPrecio As New TextBox
    Private ReadOnly txtCodigo As New TextBox
    Private ReadOnly txtBarras As New TextBox

    ''' <summary>
    ''' Each option panel holds one button per catalog row, and Marcar tints the chosen one. The
    ''' matching id field below holds the actual selection; the tint only shows it.
    ''' </summary>
    Private ReadOnly panelFamilias As New FlowLayoutPanel With {.AutoScroll = True}
    Private ReadOnly panelUnidades As New FlowLayoutPanel With {.AutoScroll = True}
    Private ReadOnly panelIva As New FlowLayoutPanel
    Private ReadOnly panelIeps As New FlowLayoutPanel With {.AutoScroll = True}
    Private ReadOnly lblIeps As New Label With {.Text = "IEPS"}
    Private ReadOnly aviso As New Label With {.Text = "Clave SAT, presentaciones y lo demas se completan despues en Articulos.", .ForeColor = Color.DimGray}
    Private ReadOnly btnGuardar As New Button With {.Text = "Guardar y comprar"}
    Private ReadOnly lblError As New Label With {.ForeColor = Color.FromArgb(185, 28, 28)}

    ''' <summary>
    ''' proveedorId is fixed at construction and copied unchanged into the saved article. The
    ''' constructor stores non-positive values as Nothing.
    ''' </summary>
    Private ReadOnly proveedorId As Integer?
    ''' <summary>
    ''' Option buttons set these selections, and only lineaId can be preset. Guardar refuses to save
    ''' without lineaId, unidadId and impuestoId. impuesto2Id may stay Nothing, which means "Sin
    ''' IEPS".
    ''' </summary>
    Private lineaId As Integer?
    Private unidadId As Integer?
    ''' <summary>
    ''' unidadFraccion starts True, and clicking any unit button overwrites it. It only matters once
    ''' unidadId is set.
    ''' </summary>
    Private unidadFraccion As Boolean = True
    Private impuestoId As Integer?
    Private impuesto2Id As Integer?
    ''' <summary>
    ''' Set only after a successful save to the id the API returned; it stays 0 otherwise.
    ''' </summary>
    Private campoIdGuardado As Integer

    Public ReadOnly Property IdGuardado As Integer Implements IFormAltaRapida.IdGuardado
        Get
            Return campoIdGuardado
        End Get
    End Property

    ' El alta tactil es parte del flujo de compra: no tiene modos Grabar/Editar.
    Public Sub ActivarModoAlta() Implements IFormModoAlta.ActivarModoAlta
    End Sub

    ''' <summary>
    ''' The call order matters: Construir creates and places the controls, CargarOpciones fills the
    ''' panels and may shrink the form, and then the theme is applied. Large fonts and the save
    ''' button colors come after TemaVisual.AplicarTema, so they are the final values.
    ''' </summary>
    Public Sub New(Optional lineaInicial As Integer? = Nothing, Optional proveedorId As Integer? = Nothing, Optional textoInicial As String = "")
        ' Example: a proveedorId of 0 or -1 becomes Nothing and 7 stays 7; lineaInicial follows
        ' the same rule.
        Me.proveedorId = If(proveedorId.HasValue AndAlso proveedorId.Value > 0, proveedorId, Nothing)
        Me.lineaId = If(lineaInicial.HasValue AndAlso lineaInicial.Value > 0, lineaInicial, Nothing)
        Text = "Nuevo articulo"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Construir()
        CargarOpciones()
        TemaVisual.AplicarTema(Me)
        For Each txt In {txtDescripcion, txtPrecio, txtCodigo, txtBarras}
            txt.Font = New Font("Segoe UI", 16, FontStyle.Bold)
        Next
        btnGuardar.Font = New Font("Segoe UI", 16, FontStyle.Bold)
        btnGuardar.BackColor = Color.FromArgb(0, 150, 60)
        btnGuardar.ForeColor = Color.White
        btnGuardar.FlatStyle = FlatStyle.Flat
        ' Caller text such as " coca cola " arrives as "COCA COLA".
        If Not String.IsNullOrWhiteSpace(textoInicial) Then
            txtDescripcion.Text = textoInicial.Trim.ToUpperInvariant
        End If
        ' Focus is deferred to Shown because a control cannot take focus before its form is
        ' visible.
        AddHandler Shown, Sub() txtDescripcion.Focus()
    End Sub

    ''' <summary>
    ''' UnidadesVisibles caps how many unit buttons appear inline. todasUnidades keeps the whole
    ''' table so ElegirOtraUnidad can offer every unit.
    ''' </summary>
    Private Const UnidadesVisibles As Integer = 4
    Private todasUnidades As New DataTable
    Private Shared ReadOnly ColorElegido As Color = Color.FromArgb(210, 230, 250)

    ''' <summary>
    ''' Lays the controls out top to bottom with a running offset y. Each block adds its height plus
    ''' a gap to y, and w = 736 is the usable width inside a client width of w + 40.
    ''' </summary>
    Private Sub Construir()
        Dim f11 As New Font("Segoe UI", 11, FontStyle.Bold)
        Dim w As Integer = 736
        Dim y = 8
        Controls.Add(New Label With {.Text = "Descripcion (obligatoria)", .Left = 20, .Top = y, .Width = 400, .Height = 20, .Font = f11})
        txtDescripcion.SetBounds(20, y + 20, w, 48)
        txtDescripcion.CharacterCasing = CharacterCasing.Upper
        txtDescripcion.MaxLength = 200
        Controls.Add(txtDescripcion)
        y += 72
        ' Example: (736 - 20) \ 3 = 238, which gives three columns at x = 20, 268 and 516 with 10
        ' px gaps between them.
        Dim colW As Integer = (w - 20) \ 3
        Controls.Add(New Label With {.Text = "Precio de venta con impuestos", .Left = 20, .Top = y, .Width = colW, .Height = 20, .Font = f11})
        Controls.Add(New Label With {.Text = "Clave (sugerida)", .Left = 30 + colW, .Top = y, .Width = colW, .Height = 20, .Font = f11})
        Controls.Add(New Label With {.Text = "Codigo de barras (opcional)", .Left = 40 + 2 * colW, .Top = y, .Width = colW, .Height = 20, .Font = f11})
        txtPrecio.SetBounds(20, y + 20, colW, 48)
        txtPrecio.TextAlign = HorizontalAlignment.Right
        txtCodigo.SetBounds(30 + colW, y + 20, colW, 48)
        txtCodigo.CharacterCasing = CharacterCasing.Upper
        txtBarras.SetBounds(40 + 2 * colW, y + 20, colW, 48)
        Controls.AddRange({txtPrecio, txtCodigo, txtBarras})
        CodigoSugerido.Prellenar(txtCodigo, "articulos")
        y += 72
        Controls.Add(New Label With {.Text = "Familia", .Left = 20, .Top = y, .Width = 300, .Height = 20, .Font = f11})
        panelFamilias.SetBounds(20, y + 20, w, 112)
        Controls.Add(panelFamilias)
        y += 136
        ' The IVA panel takes the right 230 px of this row and units get 736 - 230 - 10 = 496 px.
        ' That fits four 74 px buttons plus "Otra..." at 84 px, counting their 3 px margins.
        Dim ivaW As Integer = 230
        Controls.Add(New Label With {.Text = "Unidad base", .Left = 20, .Top = y, .Width = 300, .Height = 20, .Font = f11})
        Controls.Add(New Label With {.Text = "IVA", .Left = 20 + w - ivaW, .Top = y, .Width = 100, .Height = 20, .Font = f11})
        panelUnidades.SetBounds(20, y + 20, w - ivaW - 10, 56)
        panelIva.SetBounds(20 + w - ivaW, y + 20, ivaW, 56)
        ' Each button is 48 px tall plus 3 px margins, 54 px in all, so only one row fits in the
        ' 56 px height. With scrolling off, extra units must go behind "Otra...".
        panelUnidades.AutoScroll = False
        Controls.Add(panelUnidades)
        Controls.Add(panelIva)
        y += 82
        lblIeps.SetBounds(20, y, 300, 20)
        lblIeps.Font = f11
        Controls.Add(lblIeps)
        panelIeps.SetBounds(20, y + 20, w, 56)
        Controls.Add(panelIeps)
        ' The IEPS block takes 82 px, and CargarIeps subtracts exactly this amount when it hides
        ' the block.
        y += 82

        TecladoFlotante.Vincular(txtDescripcion, "Descripcion del articulo")
        TecladoFlotante.Vincular(txtCodigo, "Clave del articulo")
        TecladoFlotante.Vincular(txtBarras, "Codigo de barras")
        ' The numeric capture dialog opens only when TecladoFlotante.EnCaja is true; otherwise the
        ' box is typed into normally. A Nothing result leaves the current text unchanged.
        AddHandler txtPrecio.Click, Sub()
            If TecladoFlotante.EnCaja() Then
                Dim resultado = TecladoFlotante.CapturarNumero(Me, "Precio de venta con IVA", txtPrecio.Text, True)
                If resultado IsNot Nothing Then txtPrecio.Text = resultado
            End If
        End Sub
        ' Enter is swallowed in the barcode box, so a scan that ends in Enter stays in the field
        ' and triggers nothing.
        AddHandler txtBarras.KeyDown, Sub(sender, e)
                                          If e.KeyCode = Keys.Enter Then e.SuppressKeyPress = True
                                      End Sub
        ' Enter moves focus from description to price to barcode. The code box is skipped because
        ' CodigoSugerido already prefilled it.
        AddHandler txtDescripcion.KeyDown, Sub(sender, e)
                                               If e.KeyCode = Keys.Enter Then e.SuppressKeyPress = True : txtPrecio.Focus()
                                           End Sub
        AddHandler txtPrecio.KeyDown, Sub(sender, e)
                                          If e.KeyCode = Keys.Enter Then e.SuppressKeyPress = True : txtBarras.Focus()
                                      End Sub

        ' The message area and the button share the last row: lblError and aviso take the left w -
        ' 270 px and the button takes the right 250 px.
        Dim yMsg As Integer = y + 4
        lblError.SetBounds(20, yMsg, w - 270, 28)
        lblError.Font = New Font("Segoe UI", 10, FontStyle.Bold)
        Controls.Add(lblError)
        aviso.SetBounds(20, yMsg + 28, w - 270, 34)
        Controls.Add(aviso)
        btnGuardar.SetBounds(20 + w - 250, yMsg, 250, 60)
        Controls.Add(btnGuardar)
        AddHandler btnGuardar.Click, AddressOf Guardar

        ' The client height follows the button's bottom edge plus a 12 px margin.
        ClientSize = New Size(w + 40, btnGuardar.Bottom + 12)
        ' En monitores mas pequenos usa todo el alto util y permite desplazarse.
        Dim util = Screen.FromPoint(Cursor.Position).WorkingArea
        ' The height is capped to the working area of the screen under the cursor, and AutoScroll
        ' lets the user still reach the button.
        If Height > util.Height Then
            AutoScroll = True
            Height = util.Height
        End If
    End Sub

    ''' <summary>
    ''' Shared factory for all option buttons. UseMnemonic is off, so an ampersand in a catalog text
    ''' shows as a character instead of becoming an access key.
    ''' </summary>
    Private Function BotonOpcion(texto As String, ancho As Integer) As Button
        Return New Button With {
            .Text = texto, .Width = ancho, .Height = 48, .Margin = New Padding(3),
            .FlatStyle = FlatStyle.Flat, .UseMnemonic = False, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
    End Function

    ''' <summary>
    ''' Tints the chosen button and resets every other Button in the panel, so at most one per panel
    ''' looks selected.
    ''' </summary>
    Private Shared Sub Marcar(panel As FlowLayoutPanel, elegido As Button)
        For Each b As ButtonBase In panel.Controls.OfType(Of Button)()
            b.BackColor = If(b Is elegido, ColorElegido, SystemColors.Control)
        Next
    End Sub

    ''' <summary>
    ''' Fills the family, unit, IVA and IEPS panels from the API. An exception stops loading at that
    ''' point and shows its message; later panels stay empty and their ids unset, so Guardar will
    ''' ask for them.
    ''' </summary>
    Private Sub CargarOpciones()
        Try
            Dim imp As DataTable
            For Each r As DataRow In ClienteApi.ObtenerLineasParaVenta(Nothing, False).Rows
                Dim id = Convert.ToInt32(r("id"))
                Dim b = BotonOpcion(r("descripcion").ToString, 140)
                AddHandler b.Click, Sub()
                                        lineaId = id
                                        Marcar(panelFamilias, b)
                                    End Sub
                panelFamilias.Controls.Add(b)
                ' Highlights the family that matches lineaInicial.
                If lineaId.HasValue AndAlso lineaId.Value = id Then Marcar(panelFamilias, b)
            Next
            ' If the preset line is not among the returned families, no button was highlighted.
            ' The preset is then dropped so the user must choose one.
            If lineaId.HasValue AndAlso Not panelFamilias.Controls.OfType(Of Button).Any(Function(b) b.BackColor = ColorElegido) Then lineaId = Nothing

            ' Las unidades mas usadas como botones; el resto cabe detras de "Otra...".
            todasUnidades = ClienteApi.ObtenerUnidadesMasUsadas()
            ' Only the first four rows, in the order the API returns them, get inline buttons.
            ' "Otra..." is added only when there are more than four.
            For Each r As DataRow In todasUnidades.Rows.Cast(Of DataRow)().Take(UnidadesVisibles)
                panelUnidades.Controls.Add(BotonUnidad(r))
            Next
            If todasUnidades.Rows.Count > UnidadesVisibles Then
                Dim otra = BotonOpcion("Otra...", 84)
                AddHandler otra.Click, Sub() ElegirOtraUnidad(otra)
                panelUnidades.Controls.Add(otra)
            End If
            imp = ClienteApi.ObtenerCatalogoGenerico("cat_impuestos", True)
            For Each r As DataRow In imp.Rows
                ' IVA buttons come only from rows whose tipo is IVA and whose codigo does not
                ' contain EXENTO. Without a tipo column no IVA button appears, and Guardar keeps
                ' asking for the IVA.
                If imp.Columns.Contains("tipo") AndAlso String.Equals(r("tipo").ToString, "IVA", StringComparison.OrdinalIgnoreCase) AndAlso Not r("codigo").ToString.ToUpperInvariant.Contains("EXENTO") Then
                    Dim iid = Convert.ToInt32(r("id"))
                    Dim tasa = Convert.ToDecimal(r("tasa"))
                    ' The rate is stored as a fraction, so a tasa of 0.16 shows as "IVA 16%" and
                    ' 0.08 as "IVA 8%".
                    Dim b = BotonOpcion("IVA " & (tasa * 100D).ToString("0.##") & "%", 100)
                    AddHandler b.Click, Sub()
                                            impuestoId = iid
                                            Marcar(panelIva, b)
                                        End Sub
                    panelIva.Controls.Add(b)
                End If
            Next
            ' IEPS: botones para altas comunes sin salir del flujo. "Sin IEPS"
            ' viene ya elegido.
            CargarIeps(imp)
        Catch ex As Exception
            lblError.Text = "No se pudieron leer los catalogos: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Requires both the slot and tasa columns, then keeps rows with slot 2 and a non-null,
    ''' non-negative tasa.
    ''' </summary>
    Private Sub CargarIeps(imp As DataTable)
        ' IEPS sobre el precio de venta (slot=2).
        Dim ieps As New List(Of DataRow)
        If imp.Columns.Contains("slot") AndAlso imp.Columns.Contains("tasa") Then
            ieps = imp.Rows.Cast(Of DataRow)().Where(Function(r) Not IsDBNull(r("slot")) AndAlso Convert.ToInt32(r("slot")) = 2 AndAlso Not IsDBNull(r("tasa")) AndAlso Convert.ToDecimal(r("tasa")) >= 0).ToList()
        End If
        ' With no IEPS rows, the controls below move up by the block's 82 px and the client height
        ' is recomputed from the button.
        If ieps.Count = 0 Then
            ' Sin catalogo de IEPS no se pregunta: se quita el bloque.
            lblIeps.Visible = False
            panelIeps.Visible = False
            For Each c As Control In {lblError, aviso, btnGuardar}
                c.Top -= 82
            Next
            ClientSize = New Size(ClientSize.Width, btnGuardar.Bottom + 12)
            Return
        End If
        ' "Sin IEPS" is highlighted directly through BackColor because impuesto2Id already starts
        ' as Nothing, so no click is needed.
        Dim sin = BotonOpcion("Sin IEPS", 120)
        AddHandler sin.Click, Sub()
                                  impuesto2Id = Nothing
                                  Marcar(panelIeps, sin)
                              End Sub
        panelIeps.Controls.Add(sin)
        For Each r As DataRow In ieps
            Dim iid = Convert.ToInt32(r("id"))
            Dim b = BotonOpcion(r("nombre").ToString, 160)
            AddHandler b.Click, Sub()
                                    impuesto2Id = iid
                                    Marcar(panelIeps, b)
                                End Sub
            panelIeps.Controls.Add(b)
        Next
        sin.BackColor = ColorElegido
    End Sub

    ''' <summary>
    ''' Builds an inline unit button that captures the unit id and fraction flag when it is created.
    ''' Clicking it copies both into the form's fields.
    ''' </summary>
    Private Function BotonUnidad(u As DataRow) As Button
        Dim uid = Convert.ToInt32(u("id"))
        ' A null permite_decimales counts as allowing fractions. Otherwise only si, true, 1 or t,
        ' in any case, allow them, so "no" or "0" gives False.
        Dim fraccion = IsDBNull(u("permite_decimales")) OrElse {"si", "true", "1", "t"}.Contains(u("permite_decimales").ToString.ToLowerInvariant)
        Dim b = BotonOpcion(u("codigo").ToString, 74)
        ' Each button owns its ToolTip, which is disposed together with the button.
        Dim tip As New ToolTip()
        tip.SetToolTip(b, u("descripcion").ToString)  ' descripcion completa al pasar el cursor
        AddHandler b.Disposed, Sub() tip.Dispose()
        AddHandler b.Click, Sub()
                                unidadId = uid
                                unidadFraccion = fraccion
                                Marcar(panelUnidades, b)
                            End Sub
        Return b
    End Function

    ''' <summary>
    ''' Modal picker that lists every unit, including the four shown inline. Picking one renames
    ''' "Otra..." to the unit code and highlights it, so the choice stays visible without a button
    ''' of its own. Closing without picking changes nothing.
    ''' </summary>
    Private Sub ElegirOtraUnidad(otra As Button)
        Using dlg As New Form With {.Text = "Unidad base", .StartPosition = FormStartPosition.CenterParent, .FormBorderStyle = FormBorderStyle.FixedDialog, .MaximizeBox = False, .MinimizeBox = False, .ClientSize = New Size(560, 420)}
            Dim grid As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True, .Padding = New Padding(8)}
            For Each u As DataRow In todasUnidades.Rows.Cast(Of DataRow)()
                Dim b = BotonOpcion(u("codigo").ToString & " · " & u("descripcion").ToString, 250)
                AddHandler b.Click, Sub()
                                        unidadId = Convert.ToInt32(u("id"))
                                        unidadFraccion = IsDBNull(u("permite_decimales")) OrElse {"si", "true", "1", "t"}.Contains(u("permite_decimales").ToString.ToLowerInvariant)
                                        otra.Text = u("codigo").ToString
                                        Marcar(panelUnidades, otra)
                                        dlg.Close()
                                    End Sub
                grid.Controls.Add(b)
            Next
            dlg.Controls.Add(grid)
            TemaVisual.AplicarTema(dlg)
            dlg.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Validates in a fixed order and reports only the first problem found. Focus returns only for
    ''' the two text fields.
    ''' </summary>
    Private Sub Guardar(sender As Object, e As EventArgs)
        Dim desc = txtDescripcion.Text.Trim
        Dim msg As String = Nothing
        Dim precio As Decimal
        If desc.Length < 3 Then
            msg = "Escribe la descripcion." : txtDescripcion.Focus()
        ElseIf Not Decimal.TryParse(txtPrecio.Text.Trim.Replace(",", ""), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, precio) OrElse precio <= 0 Then
            msg = "Captura el precio de venta (con impuestos)." : txtPrecio.Focus()
        ElseIf Not lineaId.HasValue Then
            msg = "Elige la familia."
        ElseIf Not unidadId.HasValue Then
            msg = "Elige la unidad base."
        ElseIf Not impuestoId.HasValue Then
            msg = "Elige el IVA."
        End If
        If msg IsNot Nothing Then lblError.Text = msg : Return
        lblError.Text = ""
        ' Disabled during the call, so a second click cannot start another save. Finally
        ' re-enables it even after success, while the form is closing.
        btnGuardar.Enabled = False
        Try
            ' A new article gets Id 0, a conversion factor of 1 for the base unit and Precio1
            ' equal to the tax-inclusive price as typed. An empty barcode is sent as Nothing.
            Dim dto As New ArticuloGuardarDTO With {
                .Id = 0, .EmpresaId = Sesion.EmpresaActivaId, .Codigo = txtCodigo.Text.Trim,
                .Descripcion = desc,
                .CodigoBarras = If(txtBarras.Text.Trim = "", Nothing, txtBarras.Text.Trim),
                .LineaId = lineaId, .ProveedorId = proveedorId,
                .UnidadBaseId = unidadId, .FactorConversion = 1,
                .ImpuestoId = impuestoId, .Impuesto2Id = impuesto2Id,
                .Precio1 = precio, .TipoProducto = "COMPRA",
                .PermiteFraccion = unidadFraccion,
                .Activo = True}
            Dim id = ClienteApi.GuardarArticulo(dto)
            ' The log entry is written only after GuardarArticulo returns. If logging throws, the
            ' article already exists but the form stays open and shows the error.
            ClienteApi.RegistrarBitacora("CREAR", "articulos", id.ToString, desc & " (alta rapida en compra de caja)")
            ' The caller reads IdGuardado once the dialog returns OK.
            campoIdGuardado = id
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            ' Line breaks are flattened so the message fits the one-line label, and the full text
            ' also appears in a message box.
            lblError.Text = "No se guardo: " & ex.Message.Replace(vbCrLf, " ")
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            btnGuardar.Enabled = True
        End Try
    End Sub
End Class
