''' <summary>
''' Los precios de un articulo desde la caja: cada lista con su rango de cantidades y su precio,
''' como la caja los cobra en la sucursal. Aceptar guarda las escalas (POST /api/precios/caja/guardar).
''' </summary>
Public Class PreciosArticuloCajaForm
    Inherits Form

    Private ReadOnly articuloId As Integer
    Private ReadOnly sucursalId As Integer
    ''' <summary>
    ''' This is Nothing when the current user has no open session at this branch. It is passed to
    ''' both the read and the save.
    ''' </summary>
    Private ReadOnly cajaSesionId As Long?
    ' Un renglon por escala: la escala, su etiqueta y la caja del precio.
    Private ReadOnly filas As New List(Of (Linea As LineaPrecioCajaDTO, Etiqueta As Label, Precio As TextBox))
    Private ReadOnly lblArticulo As New Label With {.Left = 16, .Top = 12, .Width = 500, .Height = 44, .Font = New Font("Segoe UI", 11.0F, FontStyle.Bold)}
    Private ReadOnly lblCostos As New Label With {.Left = 16, .Top = 58, .Width = 500, .Height = 22}
    ''' <summary>
    ''' `AutoScroll` lets the panel scroll when there are more lines than fit in its height.
    ''' </summary>
    Private ReadOnly panel As New Panel With {.Left = 16, .Top = 86, .Width = 500, .Height = 300, .AutoScroll = True}

    Public Sub New(articuloId As Integer, sucursalId As Integer)
        Me.articuloId = articuloId
        Me.sucursalId = sucursalId
        Text = "Precios del articulo"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(532, 450)
        Dim btnAceptar As New Button With {.Text = "Guardar", .Left = 288, .Top = 400, .Width = 110, .Height = 36}
        Dim btnCancelar As New Button With {.Text = "Cancelar", .Left = 406, .Top = 400, .Width = 110, .Height = 36, .DialogResult = DialogResult.Cancel}
        AddHandler btnAceptar.Click, Sub() Aceptar()
        Controls.AddRange({lblArticulo, lblCostos, panel, btnAceptar, btnCancelar})
        AcceptButton = btnAceptar
        CancelButton = btnCancelar
        Try
            ' `?.Id` leaves the session id as Nothing instead of failing when no open session is
            ' returned.
            cajaSesionId = ClienteApi.ObtenerSesionAbiertaDelUsuario(sucursalId, Sesion.UsuarioActualID)?.Id
            Cargar(ClienteApi.ObtenerPreciosCaja(articuloId, sucursalId, cajaSesionId))
        Catch ex As Exception
            lblArticulo.Text = "No se pudieron leer los precios: " & ex.Message
            ' If the prices could not be read, there are no lines to save, so Guardar is disabled.
            btnAceptar.Enabled = False
        End Try
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Cargar(dto As PreciosCajaDTO)
        lblArticulo.Text = dto.Codigo & " - " & dto.Descripcion & Environment.NewLine &
            If(dto.SucursalId = 0, "Precios generales", "Sucursal " & dto.Sucursal & If(dto.HeredaGeneral, " (hereda los generales)", ""))
        If dto.Costos IsNot Nothing Then lblCostos.Text = "Costo promedio " & FormatoPos.MonedaConSigno(dto.Costos.CostoPromedio) & "   Ultimo costo " & FormatoPos.MonedaConSigno(dto.Costos.CostoUltimo)
        panel.Controls.Clear()
        filas.Clear()
        Dim y = 4
        For Each l In dto.Lineas
            ' A range from 0 up to 99999 or more is shown without limits. Otherwise Desde 10 and
            ' Hasta 99999 show as " (10 a en adelante)", and Desde 1 and Hasta 9.5 show as " (1 a
            ' 9.5)".
            Dim rango = If(l.Desde <= 0D AndAlso l.Hasta >= 99999D, "", $" ({l.Desde:0.###} a {If(l.Hasta >= 99999D, "en adelante", l.Hasta.ToString("0.###"))})")
            Dim etiqueta As New Label With {.Text = l.Lista & rango, .Left = 0, .Top = y + 3, .Width = 300}
            ' The price is written with the invariant culture and "0.00", matching the invariant
            ' parse in `Aceptar`.
            Dim caja As New TextBox With {.Text = l.Precio.ToString("0.00", CultureInfo.InvariantCulture), .Left = 310, .Top = y, .Width = 150, .TextAlign = HorizontalAlignment.Right}
            panel.Controls.Add(etiqueta)
            panel.Controls.Add(caja)
            filas.Add((l, etiqueta, caja))
            ' Each line is placed 32 pixels below the previous one.
            y += 32
        Next
        ' When there are no lines, Guardar still saves an empty list.
        If filas.Count = 0 Then panel.Controls.Add(New Label With {.Text = "El articulo no tiene listas de precio.", .AutoSize = True})
    End Sub

    ''' <summary>Lee los precios capturados y guarda las escalas de la sucursal.</summary>
    Private Sub Aceptar()
        Dim lineas As New List(Of LineaPrecioCajaDTO)
        For Each f In filas
            Dim precio As Decimal
            ' The "$" and "," characters are removed before an invariant parse, so "1,250.50"
            ' reads as 1250.50. Negative values are rejected, but zero is accepted.
            If Not Decimal.TryParse(f.Precio.Text.Replace("$", "").Replace(",", ""), NumberStyles.Number, CultureInfo.InvariantCulture, precio) OrElse precio < 0D Then
                MessageBox.Show("El precio de " & f.Etiqueta.Text & " no es valido.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                f.Precio.Focus()
                ' The first invalid price stops the save before anything is sent, and focus moves
                ' to its box.
                Return
            End If
            ' Each line keeps its original list, id and range; only the price comes from what was
            ' typed.
            lineas.Add(New LineaPrecioCajaDTO With {.ListaPrecioId = f.Linea.ListaPrecioId, .Lista = f.Linea.Lista, .Desde = f.Linea.Desde, .Hasta = f.Linea.Hasta, .Precio = precio})
        Next
        Try
            ClienteApi.GuardarPreciosCaja(articuloId, sucursalId, cajaSesionId, lineas)
            ' The dialog closes with OK only after the save call returns without an error.
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
