' Lets the user switch WhatsApp notices on or off and adjust them per event, and tracks which
' events were edited so that only those are sent back. Cargar fetches the template catalog and the
' event list, rebuilds the module filter, and calls Llenar. Llenar shows the events that match the
' chosen module in the grid and tags each row with its index in eventos. Grid edits add that index
' to cambiados. Guardar checks each changed row, copies it into its EventoDTO, posts it, and then
' reloads everything through Cargar.
Imports WhatsAppEventosPos

''' <summary>
''' Los avisos automaticos de WhatsApp por modulo (ventas, compras, cobranza...): cada evento del
''' catalogo con su plantilla, si esta encendido, los dias de anticipo, la hora de envio y si adjunta
''' el PDF o el XML, y lo que va del mes. Lee GET /api/whatsapp/eventos; "Guardar cambios" manda cada
''' renglon cambiado a POST /api/whatsapp/eventos y los botones del modulo lo prenden o apagan entero.
''' </summary>
Public Class WhatsAppEventosForm
    Inherits Form

    Private ReadOnly cboModulo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly grid As New DataGridView With {.AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .AutoGenerateColumns = False}
    Private ReadOnly colPlantilla As New DataGridViewComboBoxColumn With {.Name = "Plantilla", .HeaderText = "Plantilla", .Width = 220,
        .FlatStyle = FlatStyle.Flat}
    Private ReadOnly lblEstado As New Label With {.AutoSize = False}

    ''' <summary>
    ''' Events as the server returned them; each grid row's Tag is an index into this list, so the
    ''' list must not be reordered while the grid is shown.
    ''' </summary>
    Private eventos As New List(Of EventoDTO)
    ' La celda de plantilla lleva el texto de la opcion; el id sale de aqui al guardar.
    Private ReadOnly plantillaPorEtiqueta As New Dictionary(Of String, Integer)
    Private Const SinPlantilla As String = "(sin plantilla)"
    ''' <summary>
    ''' Indices into eventos, not grid row numbers, of rows edited since the last fill.
    ''' </summary>
    Private ReadOnly cambiados As New HashSet(Of Integer)

    Public Sub New()
        Text = "TELTAREL - Avisos de WhatsApp"
        StartPosition = FormStartPosition.CenterScreen
        Size = New Size(1280, 700)

        UiHelpers.AgregarCampo(Me, "Modulo", 20, 18, cboModulo, 220)
        Dim btnEncender As New Button With {.Text = "Encender el modulo", .Left = 340, .Top = 12, .Width = 170, .Height = 32}
        Dim btnApagar As New Button With {.Text = "Apagar el modulo", .Left = 520, .Top = 12, .Width = 170, .Height = 32}
        Dim btnGuardar As New Button With {.Text = "Guardar cambios", .Left = 1080, .Top = 12, .Width = 160, .Height = 32}
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Evento", .HeaderText = "Aviso", .Width = 260, .ReadOnly = True})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Destinatario", .HeaderText = "A quien", .Width = 100, .ReadOnly = True})
        grid.Columns.Add(New DataGridViewCheckBoxColumn With {.Name = "Activo", .HeaderText = "Encendido", .Width = 80})
        grid.Columns.Add(colPlantilla)
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Dias", .HeaderText = "Dias", .Width = 60})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Hora", .HeaderText = "Hora", .Width = 60})
        grid.Columns.Add(New DataGridViewCheckBoxColumn With {.Name = "Pdf", .HeaderText = "PDF", .Width = 50})
        grid.Columns.Add(New DataGridViewCheckBoxColumn With {.Name = "Xml", .HeaderText = "XML", .Width = 50})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Mes", .HeaderText = "Enviados / costo del mes", .Width = 180, .ReadOnly = True})
        grid.SetBounds(20, 56, 1220, 540)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        lblEstado.SetBounds(20, 604, 1220, 44)
        lblEstado.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.AddRange({btnEncender, btnApagar, btnGuardar, grid, lblEstado})
        AddHandler cboModulo.SelectedIndexChanged, Sub() Llenar()
        AddHandler btnEncender.Click, Sub() ActivarModulo(True)
        AddHandler btnApagar.Click, Sub() ActivarModulo(False)
        AddHandler btnGuardar.Click, AddressOf Guardar
        ' With a module filter, grid row 0 may be eventos(5); the Tag makes sure 5 is what gets
        ' marked as changed.
        AddHandler grid.CellValueChanged, Sub(s, e) If e.RowIndex >= 0 Then cambiados.Add(CInt(grid.Rows(e.RowIndex).Tag))
        ' Checkbox and combo cells only raise CellValueChanged once the edit is committed, so
        ' committing as soon as the cell is dirty marks the row on the click itself.
        AddHandler grid.CurrentCellDirtyStateChanged, Sub() If grid.IsCurrentCellDirty Then grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
        ' Bad cell values, such as a template label that is not among the combo items, are
        ' swallowed here instead of raising an exception dialog.
        AddHandler grid.DataError, Sub(s, e) e.ThrowException = False

        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Cargar()
        Try
            Dim plantillas = If(ClienteApi.ObtenerPlantillasWhatsApp(), New List(Of WhatsAppPlantillasPos.PlantillaDTO)())
            plantillaPorEtiqueta.Clear()
            ' 0 means "no template", and Guardar relies on that when it refuses to switch an event
            ' on without one.
            plantillaPorEtiqueta(SinPlantilla) = 0
            For Each p In plantillas
                ' The id is appended so that two templates with the same name still get different
                ' keys; "Recordatorio" with id 7 becomes "Recordatorio [7]" → 7.
                plantillaPorEtiqueta(p.Nombre & " [" & p.Id & "]") = p.Id
            Next
            colPlantilla.Items.Clear()
            colPlantilla.Items.AddRange(plantillaPorEtiqueta.Keys.ToArray())
            eventos = If(ClienteApi.ObtenerEventosWhatsApp(), New List(Of EventoDTO)())
            ' The current module is read before the items are cleared, so that a reload keeps the
            ' same filter when that module still exists.
            Dim elegido = CStr(cboModulo.SelectedItem)
            cboModulo.Items.Clear()
            cboModulo.Items.Add("(todos)")
            For Each m In eventos.Select(Function(ev) ev.Modulo).Distinct()
                cboModulo.Items.Add(m)
            Next
            ' Changing SelectedItem fires SelectedIndexChanged, which already calls Llenar; the
            ' explicit call below covers the case where the selection stays the same.
            cboModulo.SelectedItem = If(elegido IsNot Nothing AndAlso cboModulo.Items.Contains(elegido), elegido, "(todos)")
            Llenar()
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub Llenar()
        grid.Rows.Clear()
        cambiados.Clear()
        Dim modulo = CStr(cboModulo.SelectedItem)
        For i = 0 To eventos.Count - 1
            Dim ev = eventos(i)
            If modulo <> "(todos)" AndAlso ev.Modulo <> modulo Then Continue For
            ' This is a reverse lookup by id; an id that is not in the catalog gives a default
            ' pair whose Key is Nothing, and the cell then shows SinPlantilla.
            Dim etiqueta = plantillaPorEtiqueta.FirstOrDefault(Function(kv) kv.Value = ev.PlantillaId).Key
            Dim n = grid.Rows.Add(ev.Nombre & If(ev.ModuloLicenciado, "", " (modulo sin licencia)"), ev.DestinatarioTipo, ev.Activo,
                                  If(etiqueta, SinPlantilla), ev.DiasOffset, ev.HoraEnvio, ev.AdjuntarPdf, ev.AdjuntarXml, $"{ev.EnviadosMes} / {FormatoPos.Moneda(ev.CostoMes)}")
            grid.Rows(n).Tag = i
        Next
        ' The set is cleared again after filling, so no row starts out marked whatever cell events
        ' the adds raised.
        cambiados.Clear()
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        ' This commits a cell still being typed in, so its value and its CellValueChanged are
        ' counted before cambiados is checked.
        grid.EndEdit()
        If cambiados.Count = 0 Then
            Avisar("No hay cambios que guardar.", False)
            Return
        End If
        Dim guardados = 0
        ' Only rows in the current filter are visited; switching modules refills the grid and
        ' drops pending marks anyway.
        For Each fila As DataGridViewRow In grid.Rows
            Dim i = CInt(fila.Tag)
            If Not cambiados.Contains(i) Then Continue For
            Dim ev = eventos(i)
            Dim dias As Integer, hora As Integer
            ' Days may be any integer, including negative ones; the hour must be between 0 and 23.
            ' A value of "24" stops the whole save at this row.
            If Not Integer.TryParse(Convert.ToString(fila.Cells("Dias").Value), dias) OrElse
               Not Integer.TryParse(Convert.ToString(fila.Cells("Hora").Value), hora) OrElse hora < 0 OrElse hora > 23 Then
                Avisar($"'{ev.Nombre}': los dias deben ser un numero y la hora de 0 a 23.", False)
                Return
            End If
            Dim plantillaId As Integer
            ' A label that is not found leaves plantillaId at 0, the same as "no template".
            plantillaPorEtiqueta.TryGetValue(Convert.ToString(fila.Cells("Plantilla").Value), plantillaId)
            If CBool(fila.Cells("Activo").Value) AndAlso plantillaId = 0 Then
                Avisar($"'{ev.Nombre}': para encender el aviso elige su plantilla.", False)
                Return
            End If
            ev.Activo = CBool(fila.Cells("Activo").Value)
            ev.PlantillaId = plantillaId
            ev.DiasOffset = dias
            ev.HoraEnvio = hora
            ev.AdjuntarPdf = CBool(fila.Cells("Pdf").Value)
            ev.AdjuntarXml = CBool(fila.Cells("Xml").Value)
            Try
                ' Each row is posted on its own, so rows sent before a failing one stay saved, and
                ' the loop stops at the first failure.
                ClienteApi.GuardarEventoWhatsApp(ev)
                guardados += 1
            Catch ex As Exception
                Avisar($"No se pudo guardar '{ev.Nombre}': {ex.Message}", False)
                Return
            End Try
        Next
        ' Reloading replaces eventos with the server's data, refills the grid, and clears
        ' cambiados.
        Cargar()
        Avisar($"{guardados} aviso(s) guardado(s).", True)
    End Sub

    Private Sub ActivarModulo(activo As Boolean)
        Dim modulo = CStr(cboModulo.SelectedItem)
        If modulo Is Nothing OrElse modulo = "(todos)" Then
            Avisar("Elige el modulo que quieres encender o apagar.", False)
            Return
        End If
        Try
            ' The server's reply decides the label's text, and its Exito flag decides the colour;
            ' a Nothing reply shows an empty red message.
            Dim r = ClienteApi.ActivarModuloWhatsApp(modulo, activo)
            Cargar()
            Avisar(If(r?.Mensaje, ""), r IsNot Nothing AndAlso r.Exito)
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub Avisar(texto As String, bien As Boolean)
        ' Green marks success and red marks an error or a required choice.
        lblEstado.ForeColor = If(bien, Color.SeaGreen, Color.Firebrick)
        lblEstado.Text = texto
    End Sub
End Class
