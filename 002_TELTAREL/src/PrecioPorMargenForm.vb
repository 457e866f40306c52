''' <summary>
''' Precio de un renglon por porcentaje de utilidad: sobre el precio de venta o sobre el costo
''' (AutorizacionCambiosPrecioPos). Se teclea el porcentaje o el precio y el otro se calcula.
''' Devuelve el precio y el modo elegido, que el documento recuerda para el siguiente renglon.
''' </summary>
Public Class PrecioPorMargenForm
    Inherits Form

    ''' <summary>
    ''' The cost, already converted to the unit the price is in, is the base for both margin
    ''' calculations.
    ''' </summary>
    Private ReadOnly costo As Decimal
    ''' <summary>
    ''' This is 1 unless the price is per alternate unit and a positive factor was given.
    ''' </summary>
    Private ReadOnly factor As Decimal
    Private ReadOnly rdoVenta As New RadioButton With {.Text = "Margen sobre venta", .AutoSize = True}
    Private ReadOnly rdoCosto As New RadioButton With {.Text = "Margen sobre costo", .AutoSize = True}
    Private ReadOnly numMargen As New NumericUpDown With {.DecimalPlaces = 2, .Minimum = -100D, .Maximum = 10000D, .TextAlign = HorizontalAlignment.Right}
    Private ReadOnly numPrecio As New NumericUpDown With {.DecimalPlaces = 4, .Maximum = 100000000D, .ThousandsSeparator = True, .TextAlign = HorizontalAlignment.Right}
    Private ReadOnly lblAlterna As New Label With {.AutoSize = False, .ForeColor = Color.DimGray}
    ''' <summary>
    ''' Set while one box is rewritten from the other, so its `ValueChanged` does not recalculate
    ''' back.
    ''' </summary>
    Private pintando As Boolean

    ''' <summary>
    ''' Until Aceptar, this is the price passed in, so a cancelled dialog still returns the original
    ''' price.
    ''' </summary>
    Public ReadOnly Property PrecioResultante As Decimal
    Public ReadOnly Property ModoElegido As String

    ''' <param name="listas">Precios de lista del articulo, solo a la vista.</param>
    ''' <param name="enAlterna">El precio del renglon va en la unidad alterna (factor unidades base).</param>
    Public Sub New(codigo As String, descripcion As String, costo As Decimal, precio As Decimal, precioLista As Decimal,
                   modo As String, listas As List(Of ListaEscalaVentaDTO), unidadBase As String, unidadAlterna As String,
                   factor As Decimal, enAlterna As Boolean)
        Me.factor = If(enAlterna AndAlso factor > 0D, factor, 1D)
        ' For example, a base-unit cost of 10 with an alternate unit of 12 gives a cost of 120 per
        ' alternate unit.
        Me.costo = costo * Me.factor
        PrecioResultante = precio
        ' The incoming mode is reduced to "COSTO" or "VENTA"; anything that `EsModoSobreCosto`
        ' rejects becomes "VENTA".
        ModoElegido = If(AutorizacionCambiosPrecioPos.EsModoSobreCosto(modo), "COSTO", "VENTA")
        Text = "Precio por utilidad"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False : MinimizeBox = False
        ClientSize = New Size(440, 330)
        ' Only lists with a price are shown, formatted as "name: amount" and separated by three
        ' spaces.
        Dim listasTexto = If(listas Is Nothing, "", String.Join("   ", listas.Where(Function(l) l.Precio.HasValue).Select(Function(l) l.Nombre & ": " & FormatoPos.Moneda(l.Precio.Value))))
        ' `UseMnemonic = False` makes an "&" in the code or description display literally.
        Controls.Add(New Label With {.Text = codigo & "  " & descripcion & Environment.NewLine &
                                     "Costo: " & FormatoPos.Moneda(Me.costo) & "    Precio de lista: " & FormatoPos.Moneda(precioLista) &
                                     If(listasTexto = "", "", Environment.NewLine & listasTexto),
                                     .Left = 16, .Top = 12, .Width = 408, .Height = 62, .UseMnemonic = False})
        rdoVenta.Location = New Point(16, 84) : rdoCosto.Location = New Point(200, 84)
        Controls.AddRange({rdoVenta, rdoCosto})
        UiHelpers.AgregarCampo(Me, "Utilidad %", 16, 120, numMargen, 120, 24, 130, Nothing)
        UiHelpers.AgregarCampo(Me, "Precio", 16, 158, numPrecio, 160, 24, 130, Nothing)
        lblAlterna.SetBounds(16, 194, 408, 40)
        If Me.factor <> 1D Then lblAlterna.Text = "Por " & unidadAlterna & " (" & FormatoPos.Cantidad(Me.factor) & " " & unidadBase & ")"
        Controls.Add(lblAlterna)
        Dim btnAceptar As New Button With {.Text = "Aceptar", .Left = 196, .Top = 276, .Width = 110, .Height = 34}
        Dim btnCancelar As New Button With {.Text = "Cancelar", .Left = 314, .Top = 276, .Width = 110, .Height = 34, .DialogResult = DialogResult.Cancel}
        AddHandler btnAceptar.Click, AddressOf Aceptar
        Controls.AddRange({btnAceptar, btnCancelar})
        AcceptButton = btnAceptar : CancelButton = btnCancelar
        ' The mode and price are set before the handlers are attached, and the first margin is
        ' computed once by hand.
        If ModoElegido = "COSTO" Then rdoCosto.Checked = True Else rdoVenta.Checked = True
        ' The incoming price is clamped to 0 through the box's maximum so setting `Value` cannot
        ' throw.
        numPrecio.Value = Math.Min(numPrecio.Maximum, Math.Max(0D, precio))
        PintarMargen()
        ' Checking `rdoCosto` unchecks `rdoVenta`, so this one handler sees both mode changes. The
        ' price is kept and the margin is recalculated.
        AddHandler rdoVenta.CheckedChanged, Sub() PintarMargen()
        AddHandler numMargen.ValueChanged, Sub() If Not pintando Then PintarPrecio()
        AddHandler numPrecio.ValueChanged, Sub() If Not pintando Then PintarMargen()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Function ModoActual() As String
        Return If(rdoCosto.Checked, "COSTO", "VENTA")
    End Function

    Private Sub PintarMargen()
        pintando = True
        ' The margin is held within -100 to 10000 so that setting `Value` cannot throw.
        numMargen.Value = Math.Max(numMargen.Minimum, Math.Min(numMargen.Maximum, AutorizacionCambiosPrecioPos.MargenDesdePrecio(costo, numPrecio.Value, ModoActual())))
        pintando = False
    End Sub

    Private Sub PintarPrecio()
        pintando = True
        ' Typing a margin recalculates the price, clamped to the box's maximum.
        numPrecio.Value = Math.Min(numPrecio.Maximum, AutorizacionCambiosPrecioPos.PrecioDesdeMargen(costo, numMargen.Value, ModoActual()))
        pintando = False
    End Sub

    Private Sub Aceptar(sender As Object, e As EventArgs)
        ' A zero price is rejected, and the dialog stays open.
        If numPrecio.Value <= 0D Then
            MessageBox.Show("El precio debe ser mayor a cero.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' The read-only properties are set through their backing fields.
        _PrecioResultante = numPrecio.Value
        _ModoElegido = ModoActual()
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
