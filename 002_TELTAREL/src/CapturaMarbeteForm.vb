''' <summary>
''' Runs blind counting for one physical inventory, one tag number at a time, without ever showing
''' the system's stock. The user picks a counter and types a tag number. BuscarMarbete loads that
''' tag, or adds it by article if it does not exist, and enables the location and quantity boxes.
''' GuardarCaptura sends each count to ClienteApi.RegistrarConteo and then either keeps the tag open
''' for another location or resets the form for the next tag. The two fields marbeteActualId and
''' partidasCapturadas carry the state of the open tag between these steps.
''' </summary>
Public Class CapturaMarbeteForm
    Inherits Form

    ' El sistema esconde sus resultados: el contador cuenta a ciegas.
    Private ReadOnly inventarioFisicoId As Long

    Private ReadOnly cboContador As New ComboBox
    Private ReadOnly txtNumero As New TextBox
    Private ReadOnly lblArticulo As New Label With {.AutoSize = True, .Font = New Font("Segoe UI", 12, FontStyle.Bold)}
    Private ReadOnly lblEstado As New Label With {.AutoSize = True, .ForeColor = Color.Gray}
    Private ReadOnly txtUbicacion As New TextBox
    Private ReadOnly txtCantidad As New TextBox
    Private ReadOnly lblResultado As New Label With {.AutoSize = True, .Font = New Font("Segoe UI", 11, FontStyle.Bold)}
    Private ReadOnly gridConteos As New DataGridView

    ''' <summary>
    ''' Id of the tag being captured, or 0 when none is open. GuardarCaptura does nothing while it
    ''' is 0, which is how reconciled tags and finished captures are locked.
    ''' </summary>
    Private marbeteActualId As Long
    ''' <summary>
    ''' Number of partial counts already saved for the open tag. Once it is above 0, a location
    ''' becomes mandatory and RegistrarConteo receives True in its seventh argument.
    ''' </summary>
    Private partidasCapturadas As Integer

    Public Sub New(inventarioFisicoId As Long)
        Me.inventarioFisicoId = inventarioFisicoId
        Text = "Captura de conteos - inventario fisico #" & CStr(inventarioFisicoId)
        Width = 1100
        Height = 700
        StartPosition = FormStartPosition.CenterScreen
        MinimumSize = New Size(900, 600)
        ' The controls are built before the counter list is bound, and the theme is applied last,
        ' after every control has been added to the form.
        Construir()
        CargarContadores()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim grupo As New GroupBox With {.Text = "Conteo", .Left = 14, .Top = 10, .Width = 1060, .Height = 312, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(grupo)

        UiHelpers.AgregarCampo(grupo, "Contador", 20, 34, cboContador, 320, 24, 140, Nothing)
        cboContador.DropDownStyle = ComboBoxStyle.DropDownList
        Dim botonAlta = modAltaRapidaCombo.CrearBotonAltaRapida("Dar de alta un contador")
        botonAlta.Location = New Point(cboContador.Right + 4, cboContador.Top)
        botonAlta.Size = New Size(26, cboContador.Height)
        grupo.Controls.Add(botonAlta)
        ' CargarContadores is passed as the reload delegate, so the combo can be refilled through
        ' the same routine that fills it at startup.
        modAltaRapidaCombo.VincularAltaRapida(botonAlta, cboContador, "invContadores", Function() New ContadoresInventarioForm(), AddressOf CargarContadores)
        grupo.Controls.Add(New Label With {.Text = "El segundo conteo de un marbete lo tiene que hacer otra persona.", .Left = 540, .Top = 36, .AutoSize = True, .ForeColor = SystemColors.GrayText})

        UiHelpers.AgregarCampo(grupo, "Numero de marbete", 20, 80, txtNumero, 180, 32, 140, Nothing)
        txtNumero.Font = New Font("Segoe UI", 13)
        AddHandler txtNumero.KeyDown, AddressOf NumeroKeyDown

        lblArticulo.SetBounds(20, 126, 1000, 30)
        grupo.Controls.Add(lblArticulo)
        lblEstado.SetBounds(20, 158, 1000, 22)
        grupo.Controls.Add(lblEstado)

        UiHelpers.AgregarCampo(grupo, "Ubicacion", 20, 196, txtUbicacion, 180, 28, 140, Nothing)
        ' Location and quantity stay disabled until BuscarMarbete finds a tag that is not
        ' reconciled.
        txtUbicacion.Enabled = False
        grupo.Controls.Add(New Label With {.Text = "pasillo / rack / tarima", .Left = 350, .Top = 198, .AutoSize = True, .ForeColor = SystemColors.GrayText})

        UiHelpers.AgregarCampo(grupo, "Cantidad contada", 20, 232, txtCantidad, 180, 32, 140, Nothing)
        txtCantidad.Font = New Font("Segoe UI", 13)
        txtCantidad.Enabled = False
        AddHandler txtCantidad.KeyDown, AddressOf CantidadKeyDown

        Dim btnGuardarSiguiente As New Button With {.Text = "Guardar y siguiente", .Left = 400, .Top = 228, .Width = 190, .Height = 36}
        ' The button and Enter in the quantity box both save with hayMas False, which finishes the
        ' tag after the save.
        AddHandler btnGuardarSiguiente.Click, Sub(a, e) GuardarCaptura(a, e)
        grupo.Controls.Add(btnGuardarSiguiente)
        Dim btnOtroLugar As New Button With {.Text = "Tambien esta en otro lugar", .Left = 600, .Top = 228, .Width = 220, .Height = 36}
        ' Passing hayMas True saves this part but keeps the same tag open, so the next location
        ' can be counted.
        AddHandler btnOtroLugar.Click, Sub()
                                           GuardarCaptura(Nothing, EventArgs.Empty, True)
                                       End Sub
        grupo.Controls.Add(btnOtroLugar)

        lblResultado.SetBounds(20, 276, 1020, 24)
        grupo.Controls.Add(lblResultado)

        Controls.Add(New Label With {.Text = "Conteos de este marbete", .Left = 14, .Top = 334, .AutoSize = True, .Font = New Font(Font.FontFamily, 9, FontStyle.Bold)})
        gridConteos.SetBounds(14, 358, 1060, 190)
        gridConteos.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        gridConteos.ReadOnly = True
        gridConteos.AllowUserToAddRows = False
        gridConteos.RowHeadersVisible = False
        gridConteos.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.ColumnHeader
        Controls.Add(gridConteos)

        Controls.Add(New Label With {.Text = "Enter en el numero busca el marbete; Enter en la cantidad guarda. No se muestra la existencia del sistema: el conteo es a ciegas.", .Left = 14, .Top = 556, .AutoSize = True, .ForeColor = SystemColors.GrayText, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left})

        ' Focus goes to the tag number once the form is visible, so typing can start immediately.
        AddHandler Shown, Sub() txtNumero.Focus()
    End Sub

    Private Sub CargarContadores()
        Dim dt = ClienteApi.ObtenerContadores(True, Nothing)
        Dim t As New DataTable
        t.Columns.Add("id", GetType(Integer))
        t.Columns.Add("etiqueta", GetType(String))
        ' Row 0 comes first and is selected by default; ContadorSeleccionado turns it into
        ' Nothing, meaning no separate counter.
        t.Rows.Add(0, "(lo capturo yo)")
        For Each r As DataRow In dt.Rows
            t.Rows.Add(CInt(r("id")), r("codigo").ToString & " - " & r("nombre").ToString)
        Next
        cboContador.DisplayMember = "etiqueta"
        cboContador.ValueMember = "id"
        ' DataSource is assigned after DisplayMember and ValueMember, so SelectedValue yields the
        ' id column rather than a DataRowView.
        cboContador.DataSource = t
    End Sub

    Private Function ContadorSeleccionado() As Integer?
        ' While binding is still settling, SelectedValue can be a DataRowView; that case is
        ' treated as no counter chosen.
        If cboContador.SelectedValue Is Nothing OrElse TypeOf cboContador.SelectedValue Is DataRowView Then Return Nothing
        Dim id = CInt(cboContador.SelectedValue)
        ' For example, id 7 returns 7, while the placeholder id 0 returns Nothing.
        Return If(id > 0, CType(id, Integer?), Nothing)
    End Function

    Private Sub NumeroKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            ' SuppressKeyPress keeps the Enter key from also reaching the text box.
            e.SuppressKeyPress = True
            BuscarMarbete()
        End If
    End Sub

    Private Sub CantidadKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            GuardarCaptura(Nothing, EventArgs.Empty)
        End If
    End Sub

    Private Sub BuscarMarbete()
        lblResultado.Text = ""
        Dim numero As Integer
        ' Rejects text that is not an integer, and also zero and negative numbers.
        If Not Integer.TryParse(txtNumero.Text, numero) OrElse numero <= 0 Then
            MessageBox.Show(Me, "Captura un numero de marbete valido.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Un marbete que pudo perderse se agrega aqui en el momento; todo lo que
        ' llega a recontarse o reconciliarse debe ser un marbete del sistema auditado.
        Dim dt = ClienteApi.ObtenerMarbeteParaConteo(inventarioFisicoId, numero)
        ' An unknown number is not an error here; the user may turn it into a new tag for an
        ' unexpected article.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            If MessageBox.Show(Me, "El marbete " & numero & " no existe. ¿Es un articulo inesperado y quieres agregarlo?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                txtNumero.SelectAll()
                Return
            End If
            Using f As New BuscarArticuloForm("", Nothing, False, False, False)
                If f.ShowDialog(Me) <> DialogResult.OK Then Return
                ' The manual tag is created for the chosen article, and its id is then read back
                ' to learn the tag number it was given.
                Dim m = ClienteApi.ObtenerMarbetePorId(
                    ClienteApi.AgregarMarbeteManual(inventarioFisicoId, f.SelectedArticuloId))
                txtNumero.Text = m.NumeroMarbete.ToString
                ' The new tag is reloaded through the same lookup used for typed numbers, so the
                ' rest of the method handles both cases the same way.
                dt = ClienteApi.ObtenerMarbeteParaConteo(inventarioFisicoId, m.NumeroMarbete)
                MessageBox.Show(Me, "Se agrego como marbete numero " & m.NumeroMarbete & ".",
                    Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Using
        End If
        ' Covers the case where the manual add path still produced no row.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return

        Dim r = dt.Rows(0)
        marbeteActualId = CLng(r("id"))
        ' A newly loaded tag starts with no partial counts, even if the previous tag was left half
        ' done.
        partidasCapturadas = 0

        lblArticulo.Text = r("codigo").ToString & "  -  " & r("descripcion").ToString
        ' El que esta parado enfrente del marbete tiene que enterarse de donde mas
        ' se encontro antes, para que lo busque en todos esos lugares.
        Dim previas As String = If(r.Table.Columns.Contains("ubicaciones_previas") AndAlso Not IsDBNull(r("ubicaciones_previas")), r("ubicaciones_previas").ToString, "")
        ' With conteos_hechos 1 and conteos_requeridos 2, this shows "conteos hechos: 1 de 2".
        lblEstado.Text = "Estatus: " & r("estatus").ToString &
            "   |   conteos hechos: " & r("conteos_hechos").ToString & " de " & r("conteos_requeridos").ToString &
            If(previas <> "", "   |   antes se encontro en: " & previas & " (revisa todos esos lugares)", "")

        ' The grid is loaded while marbeteActualId is still set, so a reconciled tag still shows
        ' its counts before its id is cleared below.
        CargarConteos()

        If r("estatus").ToString = "RECONCILIADO" Then
            ' Clearing the id locks saving for a reconciled tag, even though its details remain on
            ' screen.
            marbeteActualId = 0
            txtUbicacion.Enabled = False
            txtUbicacion.Text = ""
            txtCantidad.Enabled = False
            txtCantidad.Text = ""
            lblResultado.ForeColor = Color.SeaGreen
            lblResultado.Text = "Ya reconciliado: sigue con el siguiente."
            txtNumero.SelectAll()
            txtNumero.Focus()
        Else
            txtUbicacion.Enabled = True
            txtUbicacion.Text = ""
            txtCantidad.Enabled = True
            txtCantidad.Text = ""
            txtCantidad.Focus()
        End If
    End Sub

    Private Sub CargarConteos()
        ' With no open tag the grid is emptied rather than queried.
        If marbeteActualId = 0 Then
            gridConteos.DataSource = Nothing
            Return
        End If
        gridConteos.DataSource = ClienteApi.ObtenerConteosMarbete(marbeteActualId)
        ' Configurar skips any column the server did not return, so a missing column never throws.
        Configurar("numero_conteo", "Conteo", 70)
        Configurar("partida", "#", 40)
        Configurar("ubicacion", "Ubicacion", 150)
        Configurar("cantidad", "Cantidad", 110)
        Configurar("contador", "Contador", 260)
        Configurar("capturo", "Capturo", 200)
        Configurar("fecha", "Fecha", 150)
        Configurar("observaciones", "Observaciones", 240)
        If gridConteos.Columns.Contains("cantidad") Then gridConteos.Columns("cantidad").DefaultCellStyle.Format = FormatoPos.FormatoGrid()
    End Sub

    Private Sub Configurar(nombre As String, encabezado As String, ancho As Integer)
        ' Guards against names absent from the returned table.
        If gridConteos.Columns.Contains(nombre) Then
            gridConteos.Columns(nombre).HeaderText = encabezado
            gridConteos.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub GuardarCaptura(sender As Object, e As EventArgs, Optional hayMas As Boolean = False)
        ' No open tag, because none was searched, it was reconciled, or it was just saved, so
        ' Enter in the quantity box does nothing.
        If marbeteActualId = 0 Then Return

        Dim cantidad As Decimal
        ' Zero is accepted as a valid count; negative numbers and non-numeric text are refused.
        If Not Decimal.TryParse(txtCantidad.Text, cantidad) OrElse cantidad < 0 Then
            MessageBox.Show(Me, "Captura una cantidad valida.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Cuando el total se reparte en varios lugares, cada partida necesita
        ' su ubicacion para poder auditarse despues.
        Dim ubicacion As String = txtUbicacion.Text.Trim
        ' A first, single count may leave the location blank. For example, if the first part is
        ' saved with the other-location button (hayMas True), a location is required; a later
        ' Enter also requires one, because partidasCapturadas is then 1.
        If hayMas OrElse partidasCapturadas > 0 Then
            If ubicacion = "" Then
                MessageBox.Show(Me, "Escribe la ubicacion de lo que acabas de contar: sin eso, un total repartido en varios lugares no se puede auditar despues.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtUbicacion.Focus()
                Return
            End If
        End If

        Try
            ' True in the seventh argument marks this count as a further part of a count already
            ' started for the tag.
            Dim estatus = ClienteApi.RegistrarConteo(marbeteActualId, cantidad, Sesion.UsuarioActualID,
                ContadorSeleccionado(), "", ubicacion, partidasCapturadas > 0, False)
            ' The counter is incremented only after the server accepts the count; an exception
            ' skips it and goes to Catch.
            partidasCapturadas += 1

            ' Returns before the reset below, so marbeteActualId stays set and the grid shows the
            ' part just saved.
            If hayMas Then
                ' Tambien hay mas de lo mismo en otro lugar: guarda esta ubicacion
                ' y deja listo el siguiente renglon para capturar su cantidad.
                CargarConteos()
                lblResultado.ForeColor = Color.DarkOrange
                lblResultado.Text = "Guardado. Ve al siguiente lugar y captura lo de alla."
                txtUbicacion.Clear()
                txtCantidad.Clear()
                txtUbicacion.Focus()
                Return
            End If

            ' The status the server returns picks the message; anything other than the two named
            ' values is shown as waiting for another person's count.
            Select Case estatus
                Case "RECONCILIADO"
                    lblResultado.ForeColor = Color.SeaGreen
                    lblResultado.Text = "Reconciliado: los conteos coinciden."
                Case "DISCREPANCIA"
                    lblResultado.ForeColor = Color.Firebrick
                    lblResultado.Text = "DISCREPANCIA: hay que recontarlo o resolverlo."
                Case Else
                    lblResultado.ForeColor = Color.DarkOrange
                    lblResultado.Text = "Contado: falta el siguiente conteo (otra persona)."
            End Select
        Catch ex As Exception
            ' On failure the tag, inputs and partial count are kept as they were, so the user can
            ' correct the entry and try again.
            MessageBox.Show(Me, ex.Message, "No se pudo guardar el conteo", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try

        ' After a finishing save, the tag state and screen are reset, so the next tag number
        ' starts clean.
        marbeteActualId = 0
        partidasCapturadas = 0
        lblArticulo.Text = ""
        lblEstado.Text = ""
        gridConteos.DataSource = Nothing
        txtUbicacion.Enabled = False
        txtUbicacion.Clear()
        txtCantidad.Enabled = False
        txtNumero.Clear()
        txtNumero.Focus()
    End Sub

End Class
