''' <summary>
''' Captura del efectivo contado de un corte ya cerrado. Sin corte reabierto corrige el conteo
''' (POST /api/caja/cortes/{id}/corregir, con motivo); con el corte reabierto lo cierra de nuevo
''' (POST .../cerrar-de-nuevo). La fila trae sucursal, caja, cajeros, cierre, esperado, contado y diferencia.
''' </summary>
Public Class CorregirCorteForm
    Inherits Form

    ''' <summary>
    ''' Taken from the row's "id" column. It is used in the title and as the target of both server
    ''' calls.
    ''' </summary>
    Private ReadOnly cajaSesionId As Long
    ''' <summary>
    ''' Selects the mode. Nothing means correcting the count of a closed cut; a value means closing
    ''' the reopened cut again and showing its reopening data.
    ''' </summary>
    Private ReadOnly reabierto As CorteReabiertoDTO
    Private ReadOnly numContado As New NumericUpDown With {.DecimalPlaces = 2, .Maximum = 100000000D, .ThousandsSeparator = True, .TextAlign = HorizontalAlignment.Right}
    Private ReadOnly txtMotivo As New TextBox With {.Multiline = True}

    Public Sub New(fila As DataRow, corte As CorteReabiertoDTO)
        reabierto = corte
        ' The label reads the text columns directly, so the row must carry them. The money columns
        ' go through Valor, which accepts their absence.
        cajaSesionId = Convert.ToInt64(fila("id"))
        Dim titulo = If(corte Is Nothing, "Corregir el conteo del corte", "Cerrar de nuevo el corte")
        Text = titulo & " #" & cajaSesionId
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(560, 420)

        Dim datos As New Label With {.Left = 16, .Top = 12, .Width = 528, .Height = 130}
        datos.Text = String.Join(Environment.NewLine, {
            $"Sucursal: {fila("sucursal")}     Caja: {fila("caja")}",
            $"Abrio: {fila("cajero_apertura")}     Cerro: {fila("cajero_cierre")}",
            $"Cierre: {If(IsDBNull(fila("fecha_cierre")), "", Convert.ToDateTime(fila("fecha_cierre")).ToString(FormatoPos.FormatoFechaHora))}",
            $"Esperado: {FormatoPos.MonedaConSigno(Valor(fila, "efectivo_esperado"))}     Contado: {FormatoPos.MonedaConSigno(Valor(fila, "efectivo_contado"))}     Diferencia: {FormatoPos.MonedaConSigno(Valor(fila, "diferencia"))}",
            If(corte Is Nothing, "", $"Reabierto por {corte.ReabiertoPor}: {corte.Motivo}. Esperado ahora: {FormatoPos.MonedaConSigno(corte.EsperadoNuevo)}")})
        Dim gb As New GroupBox With {.Text = titulo, .Left = 16, .Top = 150, .Width = 528, .Height = 254}
        UiHelpers.AgregarCampo(gb, "Efectivo contado", 16, 30, numContado, 180, 24, 120, Nothing)
        ' A negative stored count is shown as 0, because the control keeps its default minimum of
        ' 0 and a lower Value would throw.
        numContado.Value = Math.Max(0D, Valor(fila, "efectivo_contado"))
        gb.Controls.Add(New Label With {.Text = If(corte Is Nothing, "Motivo de la correccion", "Motivo / observaciones"), .Left = 16, .Top = 68, .AutoSize = True})
        txtMotivo.SetBounds(16, 90, 494, 100)
        Dim btnAceptar As New Button With {.Text = titulo, .Left = 16, .Top = 204, .Width = 250, .Height = 34}
        Dim btnCancelar As New Button With {.Text = "Cancelar", .Left = 390, .Top = 204, .Width = 120, .Height = 34, .DialogResult = DialogResult.Cancel}
        AddHandler btnAceptar.Click, AddressOf Aceptar
        gb.Controls.AddRange({txtMotivo, btnAceptar, btnCancelar})
        Controls.AddRange({datos, gb})
        CancelButton = btnCancelar
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>
    ''' A missing column or a null value yields 0, so the label and the count box show zero instead
    ''' of failing.
    ''' </summary>
    Private Shared Function Valor(fila As DataRow, columna As String) As Decimal
        If Not fila.Table.Columns.Contains(columna) OrElse IsDBNull(fila(columna)) Then Return 0D
        Return Convert.ToDecimal(fila(columna))
    End Function

    Private Sub Aceptar(sender As Object, e As EventArgs)
        ' La correccion queda con su motivo en la bitacora del corte: sin motivo no se manda.
        If reabierto Is Nothing AndAlso String.IsNullOrWhiteSpace(txtMotivo.Text) Then
            MessageBox.Show("Escribe el motivo de la correccion.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtMotivo.Focus()
            Return
        End If
        Try
            Dim mensaje As String
            If reabierto Is Nothing Then
                ' The correction response carries the previous and the new difference, both shown
                ' to the user. The result of the reclose call is not used.
                Dim r = ClienteApi.CorregirCorte(cajaSesionId, numContado.Value, txtMotivo.Text.Trim())
                mensaje = $"Corte corregido. Diferencia: {FormatoPos.MonedaConSigno(r.DiferenciaAnterior)} -> {FormatoPos.MonedaConSigno(r.DiferenciaNueva)}"
            Else
                ClienteApi.CerrarDeNuevoCorte(cajaSesionId, numContado.Value, txtMotivo.Text.Trim())
                mensaje = "El corte quedo cerrado de nuevo."
            End If
            MessageBox.Show(mensaje, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
