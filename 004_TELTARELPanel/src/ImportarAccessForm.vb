''' <summary>Importa el catalogo de ABA (base Access) encima de la empresa que elijas. Antes de
''' escribir muestra las advertencias y pide las decisiones (almacen principal, fusion de listas de
''' precio); el trabajo corre en segundo plano sin congelar la interfaz.</summary>
Partial Public Class ImportarAccessForm
    Inherits Form

    ''' <summary>
    ''' Combo item for one company: Esquema is passed to the lookups and the API, and Nombre is what
    ''' the user reads; the fallback entry built in CargarEmpresas leaves Esquema empty.
    ''' </summary>
    Private Class Empresa
        Public Property Esquema As String
        Public Property Nombre As String
        Public Overrides Function ToString() As String
            ' The combo shows this text. For example, Nombre "Central" and Esquema "emp2" display
            ' as "Central   (emp2)". An empty Esquema shows only the name, and so does a Nothing
            ' Esquema, because VB compares Nothing as equal to "".
            If Esquema <> "" Then Return $"{Nombre}   ({Esquema})"
            Return Nombre
        End Function
    End Class
    ''' <summary>
    ''' Read once in the constructor and never replaced. It supplies the base name and host for the
    ''' info label, the company list, and the empresa id lookup in every action.
    ''' </summary>
    Private ReadOnly _conexion As ServicioRp.DatosConexion

    ''' <summary>
    ''' The whole layout is built in code. Only the "..." button, the info label and the four action
    ''' buttons are created here; the other controls are already instances when this runs.
    ''' </summary>
    Public Sub New()
        Text = "Importar desde Access (ABA)"
        StartPosition = FormStartPosition.CenterParent
        Width = 1200 : Height = 820
        MinimumSize = New Size(900, 600)

        ' Must run before the info label below, which concatenates BaseDatos and Host, and before
        ' CargarEmpresas, which queries with it.
        _conexion = ServicioRp.LeerConexion()

        Dim gpo As New GroupBox With {.Text = "Origen y destino", .Left = 20, .Top = 12, .Width = 1144, .Height = 142,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(gpo)

        UiHelpers.AgregarCampo(gpo, "Archivo .mdb", 15, 26, txtArchivo, 690, 24, 100, Nothing)
        Dim btnElegir As New Button With {.Text = "...", .Left = 822, .Top = 25, .Width = 34, .Height = 25}
        AddHandler btnElegir.Click, AddressOf ElegirArchivo
        gpo.Controls.Add(btnElegir)
        gpo.Controls.Add(New Label With {.Left = 866, .Top = 29, .Width = 270, .Height = 20, .ForeColor = Color.DimGray,
            .Text = "Las fotos: carpeta Imagen junto al .mdb"})

        UiHelpers.AgregarCampo(gpo, "Empresa", 15, 58, cboEmpresa, 420, 24, 100, Nothing)
        UiHelpers.AgregarCampo(gpo, "Tirar si vale menos de $", 560, 58, txtValorMinimo, 70, 24, 150, Nothing)
        UiHelpers.AgregarCampo(gpo, "y sin moverse (meses)", 800, 58, txtMeses, 50, 24, 140, Nothing)

        ' The checkbox value is passed as the last constructor argument of ImportacionAba in the
        ' full import and in both balancing actions, but not in photos-only, which passes False.
        chkUnirEtiquetas.Location = New Point(18, 90)
        gpo.Controls.Add(chkUnirEtiquetas)
        gpo.Controls.Add(New Label With {.Left = 15, .Top = 114, .Width = 1100, .Height = 20, .ForeColor = Color.DimGray,
            .Text = "Base: " & _conexion.BaseDatos & " en " & _conexion.Host & ".  Un articulo dormido se tira solo si cumple LAS DOS condiciones: dormido pero con dinero parado no se tira."})

        ' The four action buttons share this button's Top and Height, and each one is placed from
        ' the previous one's Right, so moving or resizing this button moves the whole row.
        btnImportar.Text = "Importar todo" : btnImportar.Font = New Font(Font, FontStyle.Bold)
        btnImportar.SetBounds(20, 164, 220, 42)
        AddHandler btnImportar.Click, AddressOf Importar
        Controls.Add(btnImportar)

        Dim btnFotos As New Button With {.Text = "Solo fotos..."}
        ' The gaps are 12 px. With btnImportar at 20 and width 220, its Right is 240, so this
        ' button spans 252 to 412, "Cuadrar existencias" spans 424 to 624, and "Cuadrar CxC y CxP"
        ' spans 636 to 836.
        btnFotos.SetBounds(btnImportar.Right + 12, btnImportar.Top, 160, btnImportar.Height)
        AddHandler btnFotos.Click, AddressOf SoloFotos
        Controls.Add(btnFotos)

        Dim btnCuadrar As New Button With {.Text = "Cuadrar existencias..."}
        btnCuadrar.SetBounds(btnFotos.Right + 12, btnImportar.Top, 200, btnImportar.Height)
        AddHandler btnCuadrar.Click, AddressOf CuadrarExistencias
        Controls.Add(btnCuadrar)

        Dim btnCartera As New Button With {.Text = "Cuadrar CxC y CxP..."}
        btnCartera.SetBounds(btnCuadrar.Right + 12, btnImportar.Top, 200, btnImportar.Height)
        AddHandler btnCartera.Click, AddressOf CuadrarCartera
        Controls.Add(btnCartera)

        ' Hidden until an action starts. Each action shows it in marquee mode, Avance switches it
        ' to continuous, and each action's Finally hides it again.
        barra.SetBounds(254, 176, 910, 20) : barra.Visible = False
        barra.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(barra)
        lblEstado.SetBounds(20, 214, 1144, 22)
        lblEstado.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(lblEstado)

        ' Anchored on all four sides, so it grows with the form. WordWrap off with both scrollbars
        ' keeps each report line on one row, and the fixed-width font keeps characters in columns.
        txtReporte.SetBounds(20, 242, 1144, 526) : txtReporte.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        txtReporte.Multiline = True : txtReporte.ReadOnly = True : txtReporte.ScrollBars = ScrollBars.Both
        txtReporte.WordWrap = False : txtReporte.BackColor = Color.White
        txtReporte.Font = New Font("Consolas", 9.5!)
        Controls.Add(txtReporte)

        ' Runs last, after cboEmpresa has been placed in the group box, and it leaves a selection
        ' made.
        CargarEmpresas()
    End Sub

    ''' <summary>
    ''' Rebuilds the company list from the database in _conexion. The entry whose Esquema matches
    ''' the connection's own esquema is preselected.
    ''' </summary>
    Private Sub CargarEmpresas()
        cboEmpresa.Items.Clear()
        Dim emps = Implementacion.EmpresasDeLaBase(_conexion, _conexion.BaseDatos)
        ' With no companies found, a single entry with an empty Esquema stands in, so the actions
        ' below then look up the empresa id for "".
        If emps.Count = 0 Then
            cboEmpresa.Items.Add(New Empresa With {.Esquema = "", .Nombre = "(la empresa del servicio)"})
        Else
            For Each x In emps
                cboEmpresa.Items.Add(New Empresa With {.Esquema = x.Item1, .Nombre = x.Item2})
            Next
        End If
        ' idx stays 0 when nothing matches. The comparison ignores case, so a connection esquema
        ' "EMP2" selects the item "emp2"; if several items match, the last one wins.
        Dim idx As Integer = 0
        For i = 0 To cboEmpresa.Items.Count - 1
            If String.Equals(DirectCast(cboEmpresa.Items(i), Empresa).Esquema, _conexion.Esquema, StringComparison.OrdinalIgnoreCase) Then idx = i
        Next
        ' The list holds at least one entry in either branch, so this always selects something.
        ' That is why the action handlers can DirectCast SelectedItem without a null check.
        cboEmpresa.SelectedIndex = idx
    End Sub

    Private Sub ElegirArchivo(sender As Object, e As EventArgs)
        Using d As New OpenFileDialog With {.Filter = "Access (*.mdb;*.accdb)|*.mdb;*.accdb", .Title = "La base de ABA"}
            ' Only an OK result overwrites the path; cancelling leaves whatever was typed.
            If d.ShowDialog(Me) = DialogResult.OK Then txtArchivo.Text = d.FileName
        End Using
    End Sub

    ''' <summary>
    ''' Only buttons placed directly on the form are toggled, which means the four action buttons.
    ''' The "..." button lives inside the group box and stays enabled, as do the text boxes, the
    ''' combo and the checkbox.
    ''' </summary>
    Private Sub Bloquear(ocupado As Boolean)
        For Each b In Controls.OfType(Of Button)()
            b.Enabled = Not ocupado
        Next
    End Sub

    ''' <summary>
    ''' ImportacionAba calls this through AlEscribir from Task.Run threads. BeginInvoke posts the
    ''' call to the UI thread and returns without waiting, so the worker is never blocked by the
    ''' text box.
    ''' </summary>
    Private Sub Escribir(linea As String)
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() Escribir(linea)))
            Return
        End If
        txtReporte.AppendText(linea & Environment.NewLine)
    End Sub

    ''' <summary>
    ''' Same marshaling as Escribir, for the status label, used through AlEstado.
    ''' </summary>
    Private Sub Estado(texto As String)
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() Estado(texto)))
            Return
        End If
        lblEstado.Text = texto
    End Sub

    ''' <summary>
    ''' Used through AlAvanzar from worker threads. Maximum is at least 1 and Value is clamped to
    ''' it, because ProgressBar throws when Value exceeds Maximum. For example, total 0 and hechos 0
    ''' give Maximum 1 and Value 0, and hechos 150 with total 100 gives Value 100.
    ''' </summary>
    Private Sub Avance(hechos As Integer, total As Integer)
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() Avance(hechos, total)))
            Return
        End If
        barra.Style = ProgressBarStyle.Continuous
        barra.Maximum = Math.Max(total, 1)
        barra.Value = Math.Min(hechos, barra.Maximum)
    End Sub

    ''' <summary>Dialogo grande con el texto desplazable. Si va sin "No" es aviso puro (un boton);
    ''' si va con "No", una pregunta sobre la operacion (Si/No).</summary>
    Private Function DialogoLargo(texto As String, titulo As String, conNo As Boolean) As DialogResult
        ' Returns Yes or No from the buttons. Closing with the window's X returns Cancel instead,
        ' which callers comparing against Yes treat as a refusal.
        Using dlg As New Form With {.Text = titulo, .StartPosition = FormStartPosition.CenterParent,
            .Width = 820, .Height = 600, .MinimumSize = New Size(500, 300)}
            Dim txt As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical,
                .Text = texto, .Dock = DockStyle.Fill, .BackColor = SystemColors.Window}
            Dim panelBotones As New System.Windows.Forms.Panel With {.Dock = DockStyle.Bottom, .Height = 56}
            ' This button returns Yes even when it reads "Aceptar", so the notice-only mode also
            ' yields Yes.
            Dim btnSi As New Button With {.Text = If(conNo, "Si, importar", "Aceptar"), .Width = 140, .Height = 36,
                .Top = 10, .DialogResult = DialogResult.Yes, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
            Dim btnNo As New Button With {.Text = "No", .Width = 100, .Height = 36, .Top = 10,
                .DialogResult = DialogResult.No, .Anchor = AnchorStyles.Top Or AnchorStyles.Right, .Visible = conNo}
            ' Keeps the buttons at the right edge. With a panel width of 804 and conNo set, No
            ' sits at 688 to 788 and "Si, importar" at 538 to 678; without No, "Aceptar" sits at
            ' 648 to 788.
            AddHandler panelBotones.Resize, Sub()
                                                btnNo.Left = panelBotones.Width - 116
                                                btnSi.Left = panelBotones.Width - If(conNo, 266, 156)
                                            End Sub
            panelBotones.Controls.AddRange({btnSi, btnNo})
            dlg.Controls.Add(txt) : dlg.Controls.Add(panelBotones)
            dlg.AcceptButton = btnSi
            ' Escape answers No in question mode. In notice mode there is only one button, so
            ' Escape also returns Yes.
            dlg.CancelButton = If(conNo, CType(btnNo, IButtonControl), btnSi)
            Return dlg.ShowDialog(Me)
        End Using
    End Function

    ''' <summary>La base trae un almacen; ABA trae varios y ninguno se llama como la principal: uno de
    ''' los suyos hereda su id y su sucursal. Devuelve el codigo de ABA que hace la fila principal;
    ''' Nothing si se cancela.</summary>
    Private Function ElegirAlmacenPrincipal(filas As List(Of ImportacionAba.FilaAlmacen), existente As AlmacenExistente) As String
        ' Stays Nothing unless a button is clicked, so closing the window returns Nothing and the
        ' caller cancels the import.
        Dim elegido As String = Nothing
        Using dlg As New Form With {.Text = "Almacen principal", .StartPosition = FormStartPosition.CenterParent,
            .FormBorderStyle = FormBorderStyle.FixedDialog, .MaximizeBox = False, .MinimizeBox = False, .Width = 600}
            dlg.Controls.Add(New Label With {.Left = 15, .Top = 15, .Width = 560, .Height = 60,
                .Text = $"La base trae un almacen ({existente.Codigo} - {existente.Nombre}) y ABA trae {filas.Count}. Toca el que lo sustituye: hereda su id y su sucursal; los demas se crean en la misma sucursal."})
            Dim y As Integer = 82
            ' Rows are listed with the largest Existencias first, one button per row, 40 px apart.
            ' With three rows, y goes 82, 122, 162 and ends at 202, so the dialog height becomes
            ' 262.
            For Each f In filas.OrderByDescending(Function(x) x.Existencias)
                ' A local copy per pass, so each button's handler remembers its own code rather
                ' than a shared loop variable.
                Dim c = f.Codigo
                Dim b As New Button With {.Left = 15, .Top = y, .Width = 555, .Height = 34, .TextAlign = ContentAlignment.MiddleLeft,
                    .Text = $"{f.Codigo} - {f.Nombre}   ({f.Existencias:N0} existencias aprox.)"}
                AddHandler b.Click, Sub()
                                        elegido = c
                                        ' Setting DialogResult on a modal form closes it, and
                                        ' ShowDialog then returns.
                                        dlg.DialogResult = DialogResult.OK
                                    End Sub
                dlg.Controls.Add(b)
                y += 40
            Next
            dlg.Height = y + 60
            dlg.ShowDialog(Me)
        End Using
        Return elegido
    End Function

    ''' <summary>Las listas de precio huerfanas de ABA (con datos, fuera de los slots oficiales) se
    ''' asignan cada una a un slot vacio. Devuelve las fusiones (id de la huerfana, id del slot), o
    ''' Nothing si se cancela.</summary>
    Private Function ElegirFusion(huerfanas As List(Of ListaPrecioExistente), vacias As List(Of ListaPrecioExistente)) As List(Of (Integer, Integer))
        ' In each combo, index 0 is "(no fusionar)" and index k stands for vacias(k - 1). That
        ' offset of one is used again when the choices are read back.
        Dim resultado As List(Of (Integer, Integer)) = Nothing
        Using dlg As New Form With {.Text = "Fusionar listas de precio", .StartPosition = FormStartPosition.CenterParent,
            .FormBorderStyle = FormBorderStyle.FixedDialog, .MaximizeBox = False, .MinimizeBox = False, .Width = 700}
            dlg.Controls.Add(New Label With {.Left = 15, .Top = 15, .Width = 650, .Height = 44,
                .Text = $"{huerfanas.Count} lista(s) no coinciden con los slots oficiales y ya tienen datos. Elige a que slot vacio va cada una."})
            Dim combos As New List(Of (ListaPrecioExistente, ComboBox))
            Dim y As Integer = 66
            For Each huerfana In huerfanas
                dlg.Controls.Add(New Label With {.Left = 15, .Top = y + 4, .Width = 360,
                    .Text = $"{huerfana.Codigo} - {huerfana.Nombre} ({huerfana.FilasPrecios} precios, {huerfana.FilasClientes} clientes)"})
                Dim cb As New ComboBox With {.Left = 380, .Top = y, .Width = 290, .DropDownStyle = ComboBoxStyle.DropDownList}
                cb.Items.Add("(no fusionar)")
                For Each v In vacias : cb.Items.Add(v.Codigo & " - " & v.Nombre) : Next
                ' Casa la del mismo codigo de slot, si existe.
                Dim sug = ImportacionAba.SlotSugerido(huerfana.Codigo)
                ' With no suggestion, or one not among the empty slots, the combo starts at "(no
                ' fusionar)". If the suggestion matches vacias(2), the combo starts at index 3.
                ' Two orphan lists may get the same suggestion; the check below catches that.
                Dim pos = If(sug IsNot Nothing, vacias.FindIndex(Function(v) v.Codigo = sug), -1)
                cb.SelectedIndex = If(pos >= 0, pos + 1, 0)
                dlg.Controls.Add(cb)
                combos.Add((huerfana, cb))
                y += 34
            Next
            Dim btn As New Button With {.Text = "Continuar", .Left = 540, .Top = y + 10, .Width = 130, .Height = 32,
                .DialogResult = DialogResult.OK}
            dlg.Controls.Add(btn)
            dlg.AcceptButton = btn
            dlg.Height = y + 100
            ' The same dialog is shown again after a rejected choice. A form shown modally is only
            ' hidden on close, not disposed, until the Using ends, so the user's selections
            ' survive the retry.
            Do
                ' Any result other than OK, such as closing with the X, cancels the whole merge.
                If dlg.ShowDialog(Me) <> DialogResult.OK Then Return Nothing
                Dim elegidos = combos.Where(Function(c) c.Item2.SelectedIndex > 0).Select(Function(c) vacias(c.Item2.SelectedIndex - 1).Id).ToList()
                ' Rejects two orphan lists sent to one slot. For example, two combos both pointing
                ' at a slot with Id 7 give [7, 7], whose distinct count is 1, not 2, so the
                ' warning shows and the dialog reopens.
                If elegidos.Count = elegidos.Distinct().Count() Then Exit Do
                MessageBox.Show("Dos listas no pueden ir al mismo slot.", dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Loop
            ' Pairs are (orphan Id, slot Id) for non-zero selections only. If every combo is left
            ' at "(no fusionar)", an empty list is returned, not Nothing, so the import goes on
            ' with no merges.
            resultado = combos.Where(Function(c) c.Item2.SelectedIndex > 0).Select(Function(c) (c.Item1.Id, vacias(c.Item2.SelectedIndex - 1).Id)).ToList()
        End Using
        Return resultado
    End Function

    ''' <summary>Lleva las existencias a lo que dice ABA, articulo por articulo y almacen por almacen:
    ''' primero una vista previa y, si se acepta, los ajustes de inventario.</summary>
    Private Async Sub CuadrarExistencias(sender As Object, e As EventArgs)
        ' Every check here returns before Bloquear, so nothing has to be restored on these early
        ' exits.
        Dim archivo = txtArchivo.Text.Trim()
        If Not IO.File.Exists(archivo) Then
            MessageBox.Show("Elige el archivo .mdb de ABA: es la foto contra la que se cuadran las existencias.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        ' Same range rule as the full import: the amount must parse and be 0 or more, and the
        ' months must parse and be at least 1.
        Dim valor As Decimal, meses As Integer
        If Not Decimal.TryParse(txtValorMinimo.Text.Trim(), valor) OrElse valor < 0 _
            OrElse Not Integer.TryParse(txtMeses.Text.Trim(), meses) OrElse meses < 1 Then
            MessageBox.Show("Revisa la regla de basura (la misma de la importacion): pesos >= 0 y meses >= 1.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        Dim emp = DirectCast(cboEmpresa.SelectedItem, Empresa)
        ' The action buttons are disabled before the first Await, so a second click cannot start
        ' another run while this one is waiting.
        Bloquear(True) : barra.Visible = True : barra.Style = ProgressBarStyle.Marquee
        txtReporte.Clear()
        Try
            ' The lookup runs off the UI thread. A result of 0 means the chosen esquema has no
            ' company row, and the work stops through the Catch.
            Dim empresaId = Await Task.Run(Function() Implementacion.EmpresaIdDelEsquema(_conexion, _conexion.BaseDatos, emp.Esquema))
            If empresaId = 0 Then Throw New InvalidOperationException("La empresa elegida no tiene renglon en tes_empresas.")
            Dim api As New PanelApi(ServicioRp.PuertoHttp(), emp.Esquema, empresaId)
            ' The three callbacks point to the marshaling helpers because ImportacionAba calls
            ' them from the Task.Run threads below.
            Dim importacion As New ImportacionAba(api, empresaId, archivo, IO.Path.GetFileName(archivo), "", valor, meses, chkUnirEtiquetas.Checked) With {
                .AlEscribir = AddressOf Escribir, .AlEstado = AddressOf Estado, .AlAvanzar = AddressOf Avance}
            ' Computed once and passed to both the preview and the apply call, so both runs carry
            ' the same stamp.
            Dim sello = DateTime.Now.ToString("yyyyMMdd-HHmmss")
            Escribir($"Cuadre de existencias de {emp} contra {IO.Path.GetFileName(archivo)} (ABA manda: TELTAREL se lleva a su existencia).")

            ' Vista previa: nada se escribe.
            Dim reporteCorrida = Await Task.Run(Function() importacion.CuadrarExistencias(False, True, sello))
            Escribir(reporteCorrida)
            ' A report that begins with "ERROR", in any case, is treated as a failed comparison.
            If reporteCorrida.StartsWith("ERROR", StringComparison.OrdinalIgnoreCase) Then
                Estado("El cuadre no se pudo comparar: ver el reporte.") : Return
            End If
            ' DiferenciasUltimoCuadre is read from the same instance that ran the preview, so the
            ' apply step below must reuse this object.
            If importacion.DiferenciasUltimoCuadre = 0 Then
                Estado("Las existencias ya coinciden con ABA: no hay nada que ajustar.") : Return
            End If

            ' The default button is No (Button2), so pressing Enter does not apply the
            ' adjustments. The full preview report is repeated inside the question.
            If MessageBox.Show($"{emp}: {importacion.DiferenciasUltimoCuadre:N0} renglon(es) de existencia difieren de ABA." & vbCrLf & vbCrLf & reporteCorrida & vbCrLf & vbCrLf &
                    "Se asentaran ajustes de inventario para llevarlos a la existencia de ABA. ¿Aplicar?",
                    Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                Estado("Solo vista previa: no se escribio nada.") : Return
            End If

            Escribir("")
            ' The same call with True writes the inventory adjustments, using the same sello as
            ' the preview.
            Dim reporte = Await Task.Run(Function() importacion.CuadrarExistencias(True, True, sello))
            Escribir(reporte)
            Estado(If(reporte.StartsWith("ERROR", StringComparison.OrdinalIgnoreCase), "El cuadre fallo: ver el reporte.", "Existencias cuadradas con ABA."))
        Catch ex As Exception
            Escribir("SE DETUVO: " & ex.GetBaseException().Message)
            Estado("Se detuvo con error.")
        Finally
            ' This also runs after every Return inside the Try, so the buttons and the bar
            ' are always restored.
            Bloquear(False) : barra.Visible = False
        End Try
    End Sub

    ''' <summary>Lleva la cartera (CxC y CxP) a la que trae ABA: primero una vista previa y, si se
    ''' acepta, se cancelan las cargas iniciales que no coinciden y se asientan las de ABA.</summary>
    Private Async Sub CuadrarCartera(sender As Object, e As EventArgs)
        ' Follows the same steps as CuadrarExistencias: validate, lock, preview, confirm, then
        ' apply. Here the preview and apply go through CuadrarSaldos and its
        ' DiferenciasUltimaCartera count.
        Dim archivo = txtArchivo.Text.Trim()
        If Not IO.File.Exists(archivo) Then
            MessageBox.Show("Elige el archivo .mdb de ABA: es la foto contra la que se cuadra la cartera.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        Dim valor As Decimal, meses As Integer
        If Not Decimal.TryParse(txtValorMinimo.Text.Trim(), valor) OrElse valor < 0 _
            OrElse Not Integer.TryParse(txtMeses.Text.Trim(), meses) OrElse meses < 1 Then
            MessageBox.Show("Revisa la regla de basura (la misma de la importacion): pesos >= 0 y meses >= 1.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        Dim emp = DirectCast(cboEmpresa.SelectedItem, Empresa)
        Bloquear(True) : barra.Visible = True : barra.Style = ProgressBarStyle.Marquee
        txtReporte.Clear()
        Try
            Dim empresaId = Await Task.Run(Function() Implementacion.EmpresaIdDelEsquema(_conexion, _conexion.BaseDatos, emp.Esquema))
            If empresaId = 0 Then Throw New InvalidOperationException("La empresa elegida no tiene renglon en tes_empresas.")
            Dim api As New PanelApi(ServicioRp.PuertoHttp(), emp.Esquema, empresaId)
            Dim importacion As New ImportacionAba(api, empresaId, archivo, IO.Path.GetFileName(archivo), "", valor, meses, chkUnirEtiquetas.Checked) With {
                .AlEscribir = AddressOf Escribir, .AlEstado = AddressOf Estado, .AlAvanzar = AddressOf Avance}
            Dim sello = DateTime.Now.ToString("yyyyMMdd-HHmmss")
            Escribir($"Cartera de {emp} contra {IO.Path.GetFileName(archivo)} (ABA manda: CxC y CxP entran completas).")

            ' Preview run: the False argument writes nothing, per the summary.
            Dim reporteCorrida = Await Task.Run(Function() importacion.CuadrarSaldos(False, sello)) : Escribir(reporteCorrida)
            If reporteCorrida.StartsWith("ERROR", StringComparison.OrdinalIgnoreCase) Then
                Estado("La cartera no se pudo comparar: ver el reporte.") : Return
            End If
            ' Zero differences ends the action here; the Finally still unlocks the buttons.
            If importacion.DiferenciasUltimaCartera = 0 Then
                Estado("La cartera ya coincide con ABA: no hay nada que reemplazar.") : Return
            End If

            ' Defaults to No, so Enter does not apply, as in the stock balance above.
            If MessageBox.Show($"{emp}: {importacion.DiferenciasUltimaCartera:N0} carga(s) de cartera difieren de ABA." & vbCrLf & vbCrLf & reporteCorrida & vbCrLf & vbCrLf &
                    "Se cancelaran las cargas iniciales que no coinciden y se asentaran las de ABA. ¿Aplicar?",
                    Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                Estado("Solo vista previa: no se escribio nada.") : Return
            End If

            Escribir("")
            Dim reporte = Await Task.Run(Function() importacion.CuadrarSaldos(True, sello)) : Escribir(reporte)
            Estado(If(reporte.StartsWith("ERROR", StringComparison.OrdinalIgnoreCase), "El reemplazo de cartera fallo: ver el reporte.", "Cartera cuadrada con ABA."))
        Catch ex As Exception
            Escribir("SE DETUVO: " & ex.GetBaseException().Message)
            Estado("Se detuvo con error.")
        Finally
            Bloquear(False) : barra.Visible = False
        End Try
    End Sub

    ''' <summary>Las fotos solo necesitan el archivo y la empresa; la regla de basura de los articulos
    ''' no se toca, se usan los topes libres.</summary>
    Private Async Sub SoloFotos(sender As Object, e As EventArgs)
        Dim archivo = txtArchivo.Text.Trim()
        If Not IO.File.Exists(archivo) Then
            MessageBox.Show("Elige el archivo .mdb de ABA: de ahi sale que imagen va con cada articulo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        ' An empty result means no folder was resolved next to the file, so the user is asked for
        ' one. Cancelling that dialog returns before anything is locked.
        Dim carpetaFotos = ImportacionAba.ResolverCarpetaFotos(archivo, "")
        If carpetaFotos = "" Then
            Using d As New FolderBrowserDialog With {.Description = "Carpeta de las imagenes de ABA (se buscan tambien en sus subcarpetas)"}
                If d.ShowDialog(Me) <> DialogResult.OK Then Return
                carpetaFotos = d.SelectedPath
            End Using
        End If
        Dim emp = DirectCast(cboEmpresa.SelectedItem, Empresa)
        Bloquear(True) : barra.Visible = True : barra.Style = ProgressBarStyle.Marquee
        txtReporte.Clear()
        Try
            Dim empresaId = Await Task.Run(Function() Implementacion.EmpresaIdDelEsquema(_conexion, _conexion.BaseDatos, emp.Esquema))
            If empresaId = 0 Then Throw New InvalidOperationException("La empresa elegida no tiene renglon en tes_empresas.")
            Dim api As New PanelApi(ServicioRp.PuertoHttp(), emp.Esquema, empresaId)
            ' The fixed values 0D, 1 and False replace the form fields, so the amount and months
            ' boxes are neither read nor validated for photos.
            Dim importacion As New ImportacionAba(api, empresaId, archivo, IO.Path.GetFileName(archivo), carpetaFotos, 0D, 1, False) With {
                .AlEscribir = AddressOf Escribir, .AlEstado = AddressOf Estado, .AlAvanzar = AddressOf Avance}
            Escribir($"Solo fotos de {IO.Path.GetFileName(archivo)} a {emp}, desde {carpetaFotos}")
            ' Measures only the photo load, not the empresa id lookup.
            Dim cronofotos = Stopwatch.StartNew()
            Dim mensajeFotos = Await Task.Run(Function() importacion.CargarSoloFotos())
            Escribir($"21 Fotos: {mensajeFotos} ({ImportacionAba.Tiempo(cronofotos.Elapsed)})")
            Estado(If(mensajeFotos.StartsWith("ERROR", StringComparison.OrdinalIgnoreCase), "Las fotos no se cargaron: ver el reporte.", "Fotos cargadas."))
        Catch ex As Exception
            Escribir("SE DETUVO: " & ex.GetBaseException().Message)
            Estado("Se detuvo con error.")
        Finally
            Bloquear(False) : barra.Visible = False
        End Try
    End Sub

    ''' <summary>
    ''' Validates, locks the buttons, and awaits Correr. Any exception from Correr, including ones
    ''' raised while its dialogs are open, ends up in this Catch, and the Finally unlocks the form.
    ''' </summary>
    Private Async Sub Importar(sender As Object, e As EventArgs)
        Dim archivo = txtArchivo.Text.Trim()
        If Not IO.File.Exists(archivo) Then
            MessageBox.Show("Elige el archivo .mdb de ABA.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        Dim valor As Decimal, meses As Integer
        If Not Decimal.TryParse(txtValorMinimo.Text.Trim(), valor) OrElse valor < 0 _
            OrElse Not Integer.TryParse(txtMeses.Text.Trim(), meses) OrElse meses < 1 Then
            MessageBox.Show("Revisa la regla de basura: pesos >= 0 y meses >= 1.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        Dim emp = DirectCast(cboEmpresa.SelectedItem, Empresa)

        Bloquear(True) : barra.Visible = True : barra.Style = ProgressBarStyle.Marquee
        txtReporte.Clear()
        Try
            ' A Return inside Correr, for example a cancelled dialog, just completes the task, so
            ' no error is written and the Finally still runs.
            Await Correr(archivo, emp, valor, meses)
        Catch ex As Exception
            ' El reporte dice en que paso se detuvo.
            Escribir("") : Escribir("SE DETUVO: " & ex.GetBaseException().Message)
            Estado("Se detuvo con error. El reporte dice en que paso.")
        Finally
            Bloquear(False) : barra.Visible = False
        End Try
    End Sub

    ''' <summary>
    ''' Runs the full import in this order: empresa id, analysis, the user's decisions, writing,
    ''' then the record of the run. Every step that touches the data runs in Task.Run, while the
    ''' dialogs run on the UI thread between them.
    ''' </summary>
    Private Async Function Correr(archivo As String, emp As Empresa, valor As Decimal, meses As Integer) As Task
        Dim cronometro = Stopwatch.StartNew()   ' mide el trabajo de la importacion; la espera de las decisiones del usuario se descuenta
        Dim empresaId = Await Task.Run(Function() Implementacion.EmpresaIdDelEsquema(_conexion, _conexion.BaseDatos, emp.Esquema))
        If empresaId = 0 Then Throw New InvalidOperationException("La empresa elegida no tiene renglon en tes_empresas.")
        Dim api As New PanelApi(ServicioRp.PuertoHttp(), emp.Esquema, empresaId)
        ' Unlike photos-only, a photo folder that cannot be resolved here is passed on as
        ' returned, with no folder prompt.
        Dim importacion As New ImportacionAba(api, empresaId, archivo, IO.Path.GetFileName(archivo),
            ImportacionAba.ResolverCarpetaFotos(archivo, ""), valor, meses, chkUnirEtiquetas.Checked) With {
            .AlEscribir = AddressOf Escribir, .AlEstado = AddressOf Estado, .AlAvanzar = AddressOf Avance}

        Escribir($"Importacion de {IO.Path.GetFileName(archivo)} a {emp} -- base {_conexion.BaseDatos}, empresa id {empresaId}")
        Escribir($"Iniciada {DateTime.Now:dd/MM/yyyy HH:mm}") : Escribir("")

        ' Antes de escribir: las advertencias y lo que decide el usuario (almacen, listas).
        Dim analisis = Await Task.Run(Function() importacion.Analizar())
        ' Starts after Analizar and is read just before Aplicar, so it covers only the three
        ' dialogs. For example, 10 minutes in total with 2 minutes spent in dialogs is reported as
        ' 8 minutes of work.
        Dim relojDecisiones = Stopwatch.StartNew()   ' el tiempo parado en los dialogos no es trabajo de la importacion
        ' An empty warnings text skips the dialog and goes straight to the decisions.
        Dim advertencias = ImportacionAba.TextoAdvertencias(analisis)
        If advertencias <> "" AndAlso DialogoLargo(advertencias & Environment.NewLine & "¿Continuar con la importacion?", "Advertencias de la importacion", True) <> DialogResult.Yes Then
            Escribir("Cancelada por el usuario antes de escribir nada.") : Return
        End If
        ' Defaults come from the analysis, and only the parts the analysis asks about are replaced
        ' by the user's choices.
        Dim decisiones = ImportacionAba.DecisionesSugeridas(analisis)
        If analisis.PideAlmacen Then
            decisiones.AlmacenPrincipal = ElegirAlmacenPrincipal(analisis.FilasAlmacen, analisis.AlmacenExistente)
            ' Nothing means the window was closed without choosing; nothing has been written yet.
            If decisiones.AlmacenPrincipal Is Nothing Then Escribir("Cancelada por el usuario (almacen principal).") : Return
        End If
        If analisis.PideFusion Then
            Dim fusiones = ElegirFusion(analisis.ListasHuerfanas, analisis.ListasVacias)
            If fusiones Is Nothing Then Escribir("Cancelada por el usuario (fusion de listas).") : Return
            ' May be an empty list when no orphan list was merged, and that still lets the import
            ' continue.
            decisiones.Fusiones = fusiones
        End If

        ' La escritura: cada renglon entra pasando por el API.
        Dim esperaDecisiones = relojDecisiones.Elapsed
        ' The result is a collection of step names that failed; it is empty on success and is
        ' joined into the report below.
        Dim errores = Await Task.Run(Function() importacion.Aplicar(analisis, decisiones))
        ' Avance left the bar in continuous mode, so it goes back to marquee while the run record
        ' is saved; the caller's Finally hides it.
        barra.Style = ProgressBarStyle.Marquee

        Escribir("") : Escribir(
            $"TIEMPO TOTAL de trabajo: {ImportacionAba.Tiempo(cronometro.Elapsed - esperaDecisiones)}" &
            If(esperaDecisiones.TotalSeconds >= 1, $"   (sin contar {ImportacionAba.Tiempo(esperaDecisiones)} esperando respuestas)", ""))
        Escribir(If(errores.Count = 0, "Sin errores.", $"CON ERRORES en: {String.Join(", ", errores)}"))
        Estado(If(errores.Count = 0, "Importacion completa.", "Importacion completa, con errores: revisa el reporte."))

        ' Queda un acuse de la carga.
        Dim guardado = Await Task.Run(Function() importacion.GuardarEjecucion(analisis, errores))
        Escribir(guardado)

        ' Se ofrece el Acta de arranque con las cifras de esta corrida.
        If guardado.StartsWith("Ejecucion guardada") AndAlso
           MessageBox.Show(Me, "¿Abrir el Acta de arranque con las cifras de esta importacion?", Text,
                MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            ' A failure to open the Acta is written to the report and not rethrown, so the import
            ' is not reported as stopped.
            Try
                ActaArranquePanel.Abrir(emp.Esquema, empresaId)
            Catch ex As Exception
                Escribir("No se pudo abrir el Acta de arranque: " & ex.GetBaseException().Message)
            End Try
        End If
    End Function

End Class
