''' <summary>
''' Desglose de control auxiliar de un renglon (serie, lote, pedimento, ubicacion, talla, modelo,
''' color y cantidad) para los articulos que lo piden. Las piezas deben sumar la cantidad del
''' renglon en unidades base; el servidor (ControlAuxiliarPos) lo vuelve a validar al guardar.
''' </summary>
Public Class ControlAuxiliarForm
    Inherits Form

    ''' <summary>
    ''' Column names for the capture table. The constructor fills rows by position as Serie, Lote,
    ''' Pedimento, Ubicacion, Talla, Modelo, Color and then Cantidad, so this order must match that
    ''' Add call and the names must match the ones Piezas reads.
    ''' </summary>
    Private Shared ReadOnly Campos As String() = {"Serie", "Lote", "Pedimento", "Ubicacion", "Talla", "Modelo", "Color"}
    ''' <summary>
    ''' The quantity, in base units, that the pieces must add up to. It is set once and compared in
    ''' Aceptar with a small tolerance.
    ''' </summary>
    Private ReadOnly objetivo As Decimal
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly tabla As New DataTable()
    Private ReadOnly lblSuma As New Label With {.AutoSize = False}

    ''' <summary>
    ''' Set only when Aceptar passes every check, just before DialogResult becomes OK. It stays
    ''' Nothing after Cancel or any other way of closing.
    ''' </summary>
    Public ReadOnly Property Resultado As List(Of DesgloseAuxiliarDTO)

    ''' <summary>Cantidad en unidades base: la capturada en la unidad alterna se multiplica por su factor.</summary>
    Public Shared Function ObjetivoEnBase(cantidad As Decimal, unidad As String, unidadAlterna As String, factor As Decimal) As Decimal
        ' The case is ignored when comparing units. Example: cantidad 2 in "CAJA" with
        ' unidadAlterna "caja" and factor 12 gives 24. A zero or negative factor, an empty
        ' alternate unit or a different unit returns cantidad unchanged.
        If factor > 0D AndAlso Not String.IsNullOrEmpty(unidadAlterna) AndAlso String.Equals(unidad, unidadAlterna, StringComparison.OrdinalIgnoreCase) Then Return cantidad * factor
        Return cantidad
    End Function

    Public Sub New(descripcion As String, objetivo As Decimal, existente As List(Of DesgloseAuxiliarDTO))
        Me.objetivo = objetivo
        Text = "Control auxiliar: " & descripcion
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(820, 420)
        MinimizeBox = False
        Controls.Add(New Label With {.Text = "Captura las piezas del renglon. Deben sumar " & FormatoPos.Cantidad(objetivo) & " (unidades base); una serie va con cantidad 1.",
                                     .Left = 12, .Top = 10, .Width = 796, .Height = 22, .UseMnemonic = False})
        For Each c In Campos
            tabla.Columns.Add(c, GetType(String))
        Next
        tabla.Columns.Add("Cantidad", GetType(Decimal))
        ' With existente Nothing the grid opens empty. Otherwise each given piece becomes one
        ' editable row.
        If existente IsNot Nothing Then
            For Each d In existente
                tabla.Rows.Add(d.Serie, d.Lote, d.Pedimento, d.Ubicacion, d.Talla, d.Modelo, d.Color, d.Cantidad)
            Next
        End If
        grid.SetBounds(12, 38, 796, 300)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grid.DataSource = tabla
        ' RowChanged and RowDeleted keep the running sum in the label current. A value still being
        ' typed in a cell does not count until its row is committed.
        AddHandler tabla.RowChanged, Sub() PintarSuma()
        AddHandler tabla.RowDeleted, Sub() PintarSuma()
        lblSuma.SetBounds(12, 348, 400, 24)
        lblSuma.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom
        Dim btnAceptar As New Button With {.Text = "Aceptar", .Left = 580, .Top = 374, .Width = 110, .Height = 34, .Anchor = AnchorStyles.Right Or AnchorStyles.Bottom}
        Dim btnCancelar As New Button With {.Text = "Cancelar", .Left = 698, .Top = 374, .Width = 110, .Height = 34, .Anchor = AnchorStyles.Right Or AnchorStyles.Bottom, .DialogResult = DialogResult.Cancel}
        AddHandler btnAceptar.Click, AddressOf Aceptar
        Controls.AddRange({grid, lblSuma, btnAceptar, btnCancelar})
        CancelButton = btnCancelar
        ' Called once so the label shows the starting sum, from the existing pieces or zero,
        ' before any row changes.
        PintarSuma()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Function Piezas() As List(Of DesgloseAuxiliarDTO)
        ' Null cells read as "" and text is trimmed, so a serie of only spaces counts as no serie
        ' in Aceptar's checks.
        Dim texto = Function(r As DataRow, c As String) If(IsDBNull(r(c)), "", Convert.ToString(r(c)).Trim())
        ' Rows marked Deleted are skipped because their fields cannot be read. A blank Cantidad
        ' counts as 0, which Aceptar then rejects.
        Return tabla.Rows.Cast(Of DataRow)().Where(Function(r) r.RowState <> DataRowState.Deleted).Select(Function(r) New DesgloseAuxiliarDTO With {
            .Serie = texto(r, "Serie"), .Lote = texto(r, "Lote"), .Pedimento = texto(r, "Pedimento"), .Ubicacion = texto(r, "Ubicacion"),
            .Talla = texto(r, "Talla"), .Modelo = texto(r, "Modelo"), .Color = texto(r, "Color"),
            .Cantidad = If(IsDBNull(r("Cantidad")), 0D, CDec(r("Cantidad")))}).ToList()
    End Function

    Private Sub PintarSuma()
        lblSuma.Text = "Capturado: " & FormatoPos.Cantidad(Piezas().Sum(Function(p) p.Cantidad)) & " de " & FormatoPos.Cantidad(objetivo)
    End Sub

    Private Sub Aceptar(sender As Object, e As EventArgs)
        ' Commits the cell being typed so Piezas sees its value.
        grid.EndEdit()
        Dim lista = Piezas()
        Dim aviso As String = Nothing
        ' The checks run in this order and only the first failure is shown: no rows, a quantity of
        ' zero or less, a serie whose quantity is not 1, a repeated serie, then a wrong sum.
        If lista.Count = 0 Then
            aviso = "Captura al menos una pieza."
        ElseIf lista.Any(Function(p) p.Cantidad <= 0D) Then
            aviso = "Cada pieza debe tener cantidad mayor a cero."
        ElseIf lista.Any(Function(p) p.Serie <> "" AndAlso p.Cantidad <> 1D) Then
            aviso = "Un numero de serie se captura con cantidad 1."
        ElseIf lista.Where(Function(p) p.Serie <> "").GroupBy(Function(p) p.Serie.ToUpperInvariant()).Any(Function(g) g.Count() > 1) Then
            aviso = "Hay una serie capturada mas de una vez."
        ElseIf Math.Abs(lista.Sum(Function(p) p.Cantidad) - objetivo) > 0.0005D Then
            aviso = "Las piezas suman " & FormatoPos.Cantidad(lista.Sum(Function(p) p.Cantidad)) & " y el renglon pide " & FormatoPos.Cantidad(objetivo) & "."
        End If
        If aviso IsNot Nothing Then
            MessageBox.Show(aviso, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' _Resultado is the backing field of the read-only Resultado property.
        _Resultado = lista
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
