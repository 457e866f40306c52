' Builds a modal touch dialog that captures one purchase line: a quantity, a cost, and the unit
' the goods arrived in. The unit is chosen by tapping one of up to two unit buttons. The
' constructor lays out the two text boxes and the numeric keyboard, adds buttons for the alternate
' and base units, and calls Pintar so each button shows the quantity in base units and the cost.
' Every edit repaints through Pintar. Tapping a button runs Aceptar, which validates, may offer a
' unit switch when the cost per base unit exceeds the sale price, and then fills the public
' properties and closes with OK.
Imports System.Globalization

'''
''' El renglon de una COMPRA en la salida tactil: UNA pantalla, solo el
''' teclado, y la respuesta "toca la unidad en que llego" (no dos preguntas).
''' La cantidad que teclees sera en la unidad que toques. El costo que se
''' compara contra la venta es el costo por unidad base: costo / factor.
'''
''' Reglas anti-error:
'''  - La pantalla YA SABE el precio de venta del articulo. El costo
'''    sugerido es el ultimo costo que tuvo, en su unidad base; si llego
'''    en otra unidad, el costo de esa unidad = ultimo costo x factor.
'''  - Si el costo por unidad base quedaria por ARRIBA del precio de venta,
'''    se pregunta explicito (y la pregunta dice la cuenta completa, sin
'''    jerigonza).
'''
Public Class RenglonCompraTactilForm
    Inherits Form

    Private ReadOnly info As ArticuloParaVentaDTO
    ''' <summary>
    ''' Both values are per base unit, and every unit's suggested cost and the price check in
    ''' Aceptar derive from them. A sale price of zero turns the check off.
    ''' </summary>
    Private ReadOnly costoBase As Decimal
    Private ReadOnly precioVentaBase As Decimal

    Private ReadOnly txtCantidad As New TextBox
    Private ReadOnly txtCosto As New TextBox
    Private ReadOnly teclado As New TecladoTactil(ModoTeclado.Numeros)
    Private ReadOnly panelUnidades As New FlowLayoutPanel
    Private ReadOnly lblError As New Label
    ''' <summary>
    ''' The box the keyboard types into. Each box's Enter event sets it, and it starts as the
    ''' quantity box so keys land there before anything is clicked.
    ''' </summary>
    Private cajaActiva As TextBox

    Private ReadOnly unidades As New List(Of UnidadBoton)

    ''' <summary>
    ''' One tappable unit. Sugerido is the last base cost times Factor: a base cost of 10 with
    ''' factor 12 gives 120 for the alternate unit and 10 for the base unit.
    ''' </summary>
    Private NotInheritable Class UnidadBoton
        Public Boton As Button
        Public UnidadId As Integer
        Public Codigo As String
        Public Factor As Decimal
        Public Sugerido As Decimal
    End Class

    ''' <summary>
    ''' Results for the caller, set only when Aceptar succeeds. Cantidad and Costo are in the chosen
    ''' unit, not per base unit.
    ''' </summary>
    Public Property Cantidad As Decimal
    Public Property Costo As Decimal
    Public Property UnidadId As Integer?
    Public Property UnidadCodigo As String = ""

    ''' <summary>
    ''' Parsing and initial formatting use invariant culture, so "." is the decimal separator
    ''' whatever the machine's settings.
    ''' </summary>
    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    '''
    ''' soloUnidadId: el renglon SELECCIONADO arrastra una unidad fija (la que
    ''' se aviso en su momento). Sin ella se muestran las dos unidades.
    '''
    Public Sub New(info As ArticuloParaVentaDTO,
                   costoBase As Decimal,
                   existencia As Decimal?,
                   Optional cantidadInicial As Decimal = 0,
                   Optional costoInicial As Decimal? = Nothing,
                   Optional soloUnidadId As Integer? = Nothing,
                   Optional precioVentaBase As Decimal = 0)
        Me.info = info
        Me.costoBase = costoBase
        Me.precioVentaBase = precioVentaBase

        Text = "Compra: " & info.Codigo
        Width = 760
        Height = 580
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ' Lets the form's KeyDown handler see Escape and Enter even while a text box has focus.
        KeyPreview = True

        Dim lblNombre As New Label With {
            .Text = info.Descripcion,
            .Left = 20, .Top = 14, .Width = 700, .Height = 30,
            .AutoEllipsis = True, .Font = New Font("Segoe UI", 14, FontStyle.Bold)}
        Dim lblUltimo As New Label With {
            .Left = 20, .Top = 46, .Width = 700, .Height = 22,
            .ForeColor = SystemColors.GrayText,
            .Text = "Ultimo costo: " &
                    If(costoBase > 0,
                       FormatoPos.MonedaConSigno(costoBase) & " / " & info.UnidadBaseCodigo,
                       "sin costo anterior") &
                    If(precioVentaBase > 0,
                       "   ·   Venta: " & FormatoPos.MonedaConSigno(precioVentaBase) &
                       " / " & info.UnidadBaseCodigo,
                       "") &
                    If(existencia.HasValue,
                       "   ·   Existencia: " & FormatoPos.CantidadPrecisa(existencia.Value) &
                       " " & info.UnidadBaseCodigo,
                       "")}

        Dim lblCantidad As New Label With {.Text = "Cantidad (de la unidad que toques abajo)",
                                           .Left = 20, .Top = 84, .Width = 420}
        txtCantidad.SetBounds(20, 106, 200, 40)
        txtCantidad.Font = New Font("Segoe UI", 20)
        txtCantidad.TextAlign = HorizontalAlignment.Right
        ' A zero initial quantity leaves the box empty rather than showing 0.
        txtCantidad.Text = If(cantidadInicial > 0,
                              cantidadInicial.ToString("0.####", Inv), "")
        AddHandler txtCantidad.Enter, Sub() cajaActiva = txtCantidad
        AddHandler txtCantidad.TextChanged, Sub() Pintar()

        Dim lblCosto As New Label With {.Text = "Costo (de esa unidad; vacio = el sugerido)",
                                        .Left = 20, .Top = 160, .Width = 420}
        txtCosto.SetBounds(20, 182, 200, 40)
        txtCosto.Font = New Font("Segoe UI", 20)
        txtCosto.TextAlign = HorizontalAlignment.Right
        txtCosto.Text = If(costoInicial.HasValue,
                           costoInicial.Value.ToString("0.00##", Inv), "")
        AddHandler txtCosto.Enter, Sub() cajaActiva = txtCosto
        AddHandler txtCosto.TextChanged, Sub() Pintar()

        teclado.SetBounds(470, 84, teclado.Width, teclado.Height)
        teclado.TabStop = False
        ' The keyboard receives a function rather than a box, so it always targets whichever box
        ' was entered last.
        teclado.ObtenerDestino = Function() cajaActiva

        panelUnidades.SetBounds(20, 250, 440, 160)

        Controls.Add(lblNombre)
        Controls.Add(lblUltimo)
        Controls.Add(lblCantidad)
        Controls.Add(txtCantidad)
        Controls.Add(lblCosto)
        Controls.Add(txtCosto)
        Controls.Add(teclado)
        Controls.Add(panelUnidades)

        ' The alternate unit needs a real id and a positive factor, which keeps the division by
        ' Factor in Aceptar away from zero. It is added first, so its button comes first and is
        ' the first candidate in the unit-switch search.
        If info.UnidadAltId > 0 AndAlso info.FactorConversion > 0 Then
            AgregarUnidad(info.UnidadAltId, info.UnidadAltCodigo,
                          info.FactorConversion, soloUnidadId)
        End If
        AgregarUnidad(info.UnidadBaseId, info.UnidadBaseCodigo, 1D, soloUnidadId)
        ' Paints the initial button texts from any initial quantity and cost.
        Pintar()

        lblError.SetBounds(20, 420, 700, 90)
        lblError.ForeColor = Color.Firebrick
        Controls.Add(lblError)

        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.NoAplica(Me)

        cajaActiva = txtCantidad
        AddHandler Shown, Sub() txtCantidad.Focus()

        ' Escape closes without setting DialogResult, so the caller sees Cancel. Enter never
        ' chooses between two units: with one button it accepts through it, otherwise it lists the
        ' button captions on one line and waits for a tap.
        AddHandler KeyDown, Sub(s, e)
                                If e.KeyCode = Keys.Escape Then
                                    Close()
                                End If
                                If e.KeyCode = Keys.Enter Then
                                    e.SuppressKeyPress = True
                                    If unidades.Count = 1 Then
                                        unidades(0).Boton.PerformClick()
                                    Else
                                        lblError.Text = "Toca en que unidad llego: " &
                                                        String.Join("  o  ", unidades.Select(
                                                            Function(u) u.Boton.Text.Replace(
                                                                Environment.NewLine, " ")))
                                    End If
                                End If
                            End Sub
    End Sub

    Private Sub AgregarUnidad(unidadId As Integer, codigo As String,
                              factor As Decimal, soloUnidadId As Integer?)
        ' When a fixed unit is passed, only the matching unit gets a button. If it matches neither
        ' id, the list stays empty.
        If soloUnidadId.HasValue AndAlso soloUnidadId.Value <> unidadId Then Return
        Dim u As New UnidadBoton With {
            .UnidadId = unidadId, .Codigo = codigo, .Factor = factor,
            .Sugerido = Math.Round(costoBase * factor, 4)}
        u.Boton = New Button With {
            .Width = 420, .Height = 64, .Margin = New Padding(0, 0, 10, 10),
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Segoe UI", 12, FontStyle.Bold)}
        AddHandler u.Boton.Click, Sub() Aceptar(u)
        unidades.Add(u)
        panelUnidades.Controls.Add(u.Boton)
    End Sub

    Private Sub Pintar()
        Dim cant = Leer(txtCantidad)
        Dim cos = Leer(txtCosto)
        Dim baseLbl = info.UnidadBaseCodigo
        For Each u In unidades
            ' An empty or unparseable cost box falls back to each unit's own suggestion, so the
            ' two buttons can show different costs at the same time.
            Dim costoUnidad = If(cos.HasValue, cos.Value, u.Sugerido)
            Dim costoTxt = If(costoUnidad > 0,
                              FormatoPos.MonedaConSigno(costoUnidad) &
                                  If(u.Factor = 1D, " / " & baseLbl, " c/u"),
                              "sin costo")
            ' With a quantity, the alternate button shows its base equivalent: 2 with factor 12
            ' reads "= 24" base units. Without a quantity it shows the factor instead.
            If cant.HasValue AndAlso cant.Value > 0 Then
                u.Boton.Text = u.Codigo & " · " &
                    FormatoPos.CantidadPrecisa(cant.Value) &
                    If(u.Factor = 1D, " " & baseLbl,
                       " = " & FormatoPos.CantidadPrecisa(cant.Value * u.Factor) &
                       " " & baseLbl) & " · " & costoTxt
            Else
                u.Boton.Text = u.Codigo &
                    If(u.Factor = 1D, "", " (" &
                       FormatoPos.CantidadPrecisa(u.Factor) & " " & baseLbl & ")") &
                    " · " & costoTxt
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing for blank or non-numeric text. NumberStyles.Number also accepts a sign,
    ''' thousands separators and surrounding spaces.
    ''' </summary>
    Private Shared Function Leer(t As TextBox) As Decimal?
        If String.IsNullOrWhiteSpace(t.Text) Then Return Nothing
        Dim v As Decimal
        If Not Decimal.TryParse(t.Text.Trim(), NumberStyles.Number, Inv, v) Then
            Return Nothing
        End If
        Return v
    End Function

    Private Sub Aceptar(u As UnidadBoton)
        Dim cant = Leer(txtCantidad)
        ' Zero or negative quantities are rejected the same as a missing one.
        If Not cant.HasValue OrElse cant.Value <= 0 Then
            lblError.Text = "Teclea la cantidad que llego."
            Return
        End If
        Dim cos = Leer(txtCosto)
        ' A blank cost means use the suggestion, but text that does not parse is an error instead
        ' of a silent fallback.
        If Not String.IsNullOrWhiteSpace(txtCosto.Text) AndAlso Not cos.HasValue Then
            lblError.Text = "El costo no es un numero."
            Return
        End If
        Dim costoLinea = If(cos.HasValue, cos.Value, u.Sugerido)
        ' With no typed cost this is reached only when the last cost was zero, because the
        ' suggestion is then zero too.
        If costoLinea <= 0 Then
            lblError.Text = "Este articulo no tiene costo anterior: teclea el costo."
            Return
        End If

        Dim baseLbl = info.UnidadBaseCodigo
        ' Worked case: 120 typed with the base unit (factor 1) and a sale price of 15 gives 120
        ' per base unit, which is above 15.
        Dim costoBaseCalc = costoLinea / u.Factor
        ' El costo por unidad base no deberia rebasar el precio de venta. Si lo
        ' haria, o se captura en otra unidad (la de mayor factor) o se confirma
        ' a mano con la cuenta completa.
        If precioVentaBase > 0 AndAlso costoBaseCalc > precioVentaBase Then
            ' Searches, in button order, for another unit with a larger factor under which the
            ' same typed cost would be at or below the sale price. In the case above, the
            ' factor-12 unit gives 120 / 12 = 10, so it is offered.
            Dim masAbajo = unidades.FirstOrDefault(
                Function(x) x IsNot u AndAlso
                            x.Factor > u.Factor AndAlso
                            costoLinea / x.Factor <= precioVentaBase)
            Dim motivo =
                "Asi cada " & baseLbl & " te cuesta " &
                FormatoPos.MonedaConSigno(costoBaseCalc) &
                " y lo vendes a " & FormatoPos.MonedaConSigno(precioVentaBase) &
                " / " & baseLbl & "." & Environment.NewLine & Environment.NewLine &
                "Vas a meter " & FormatoPos.CantidadPrecisa(cant.Value * u.Factor) &
                " " & baseLbl & " a " & FormatoPos.MonedaConSigno(costoLinea) &
                If(u.Factor = 1D, " / " & baseLbl, " cada " & u.Codigo) & "."
            If masAbajo IsNot Nothing Then
                motivo &= Environment.NewLine & Environment.NewLine &
                    "¿Eran " & FormatoPos.CantidadPrecisa(cant.Value) & " " &
                    masAbajo.Codigo & " (" &
                    FormatoPos.CantidadPrecisa(cant.Value * masAbajo.Factor) &
                    " " & baseLbl & ")?" & Environment.NewLine & Environment.NewLine &
                    "Si = capturar como " & masAbajo.Codigo &
                    "     No = dejarlo asi     Cancelar = regresar"
                Dim r = MessageBox.Show(Me, motivo, "¿La unidad es correcta?",
                                        MessageBoxButtons.YesNoCancel,
                                        MessageBoxIcon.Warning,
                                        MessageBoxDefaultButton.Button1)
                If r = DialogResult.Cancel Then Return
                ' Yes keeps the typed quantity and cost but reassigns them to the larger unit.
                ' Quantity 5 at 120 becomes 5 of the factor-12 unit at 120 each, which is 60 base
                ' units.
                If r = DialogResult.Yes Then u = masAbajo
            Else
                motivo &= Environment.NewLine & Environment.NewLine & "¿Es correcto?"
                ' No other unit fits, so the only choice is to confirm. The default button is No,
                ' so a stray Enter does not accept the higher cost.
                If MessageBox.Show(Me, motivo, "Costo arriba del precio de venta",
                                   MessageBoxButtons.YesNo,
                                   MessageBoxIcon.Warning,
                                   MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                    Return
                End If
            End If
        End If

        ' Outputs are written only after every check passes, so a cancelled dialog leaves them at
        ' 0, 0, Nothing and "".
        Cantidad = cant.Value
        Costo = costoLinea
        UnidadId = u.UnidadId
        UnidadCodigo = u.Codigo
        ' Setting DialogResult on the modal form makes ShowDialog return OK, and the caller then
        ' reads the properties.
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
