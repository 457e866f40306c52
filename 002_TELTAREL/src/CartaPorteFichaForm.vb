Imports System.ComponentModel

Public Class CartaPorteFichaForm

    ''' <summary>
    ''' If the fetch fails, a warning is shown and the form never opens. Using disposes the form
    ''' once the modal dialog closes.
    ''' </summary>
    Public Shared Sub Abrir(dueno As IWin32Window, id As Long)
        Try
            Dim c = ClienteApi.CartaPorteDetalle(id)
            Using f As New CartaPorteFichaForm(c)
                f.ShowDialog(dueno)
            End Using
        Catch ex As Exception
            MessageBox.Show(dueno, ex.Message, "Carta porte", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>Arma la ficha sobre una carta porte ya traída (pruebas y accesos directos).</summary>
    Friend Shared Function CrearParaQa(c As CartaPorteDTO) As CartaPorteFichaForm
        Return New CartaPorteFichaForm(c)
    End Function

    Private cp As CartaPorteDTO

    ' Cajas de captura de la ficha en borrador, por nombre de la propiedad.
    Private ReadOnly cajas As New Dictionary(Of String, TextBox)

    Private Sub New(c As CartaPorteDTO)
        Width = 1240
        Height = 860
        MinimumSize = New Size(780, 560)
        StartPosition = FormStartPosition.CenterParent

        For i = 0 To 3
            ' Columns 0 and 2 hold labels at a fixed 150 px. Columns 1 and 3 split the remaining
            ' width 50/50.
            panelDatos.ColumnStyles.Add(New ColumnStyle(If(i Mod 2 = 0, SizeType.Absolute, SizeType.Percent), If(i Mod 2 = 0, 150, 50)))
        Next
        panelCabecera.Controls.AddRange({lblTitulo, lblUuid, lblFaltantes, lblAvisos})
        ' WinForms docks controls from the back of the z-order forward, so the order of these Adds
        ' matters. barra takes the bottom, panelCabecera the top, panelDatos sits under the header
        ' and tabs fills the rest. Swapping the two top panels would put the data above the title.
        Controls.Add(tabs)
        Controls.Add(panelDatos)
        Controls.Add(panelCabecera)
        Controls.Add(barra)
        ' No propagar los errores de datos de las grillas.
        AddHandler gUbic.DataError, Sub(s, e) e.ThrowException = False
        AddHandler gMerc.DataError, Sub(s, e) e.ThrowException = False
        AddHandler gRem.DataError, Sub(s, e) e.ThrowException = False
        ' Tras cargar cada origen de datos se acomodan sus columnas.
        For Each g In {gUbic, gMerc, gRem}
            ' Resetting a grid's DataSource regenerates its columns and drops their headers, order
            ' and read-only flags. This handler reruns the layout that Columnas stored in Tag
            ' after every binding, so each reload gets it back.
            AddHandler g.DataBindingComplete, Sub(s, e)
                                                  Dim alCargar As Action = TryCast(DirectCast(s, DataGridView).Tag, Action)
                                                  alCargar?.Invoke()
                                              End Sub
        Next

        Mostrar(c)
        TemaVisual.AplicarTema(Me)
    End Sub

    Private ReadOnly Property Editable As Boolean
        Get
            ' Only the BORRADOR status allows editing.
            Return cp IsNot Nothing AndAlso cp.Estatus = "BORRADOR"
        End Get
    End Property

    Private Sub Mostrar(c As CartaPorteDTO)
        ' The tab index is read before TabPages is cleared, so a redisplay after saving or
        ' printing stays on the same tab. It is restored at the end only if that many tabs still
        ' exist, since the trail tab can come or go.
        Dim pestana = If(tabs.SelectedIndex >= 0, tabs.SelectedIndex, 0)
        cp = c
        Dim folio As String = (c.Serie & c.Folio).Trim
        Text = "Carta porte " & If(folio = "", "(sin folio)", folio)
        lblTitulo.Text = "Complemento carta porte · " & If(folio = "", "(sin folio)", folio) &
            " · " & If(c.Tipo = "T", "Traslado", "Ingreso") & " · " & c.Clase & " · " & c.Estatus &
            If(c.EmbarqueOrigen <> "", " · embarque " & c.EmbarqueOrigen, "")
        ' El UUID y el rastro (sustituciones e impresiones/envíos) en una misma línea.
        lblUuid.Text = String.Join("   ·   ",
                                   {If(c.Uuid <> "", "UUID " & c.Uuid, ""), ResumenRastro(c)}.Where(Function(x) x <> ""))
        lblUuid.Visible = lblUuid.Text <> ""
        ' Lo que todavía le falta a una borrador: se lista, y las pestañas que lo
        ' guardan salen marcadas.
        Dim faltan = If(Editable, c.Faltantes, New List(Of String))
        lblFaltantes.Text = If(c.Falla IsNot Nothing AndAlso c.Falla <> "", "Facturama: " & c.Falla & vbCrLf, "") &
            If(faltan.Count > 0, "Falta para timbrar:" & vbCrLf & String.Join(vbCrLf, faltan.Select(Function(x) "• " & x & "  (" & PestanaDe(x) & ")")), "")
        lblFaltantes.Visible = lblFaltantes.Text <> ""
        lblAvisos.Text = If(Editable AndAlso c.Avisos.Count > 0, String.Join(vbCrLf, c.Avisos.Select(Function(x) "• " & x)),
                            If(Editable AndAlso faltan.Count = 0, "Lista para timbrar.", ""))
        ' Green is used only for a draft with no missing items and no warnings, the case that
        ' reads "Lista para timbrar."
        lblAvisos.ForeColor = If(Editable AndAlso faltan.Count = 0 AndAlso c.Avisos.Count = 0, Color.DarkGreen, Color.FromArgb(138, 90, 0))
        lblAvisos.Visible = lblAvisos.Text <> ""

        cajas.Clear()
        panelDatos.SuspendLayout()
        For Each viejo In panelDatos.Controls.Cast(Of Control).ToList() : viejo.Dispose() : Next
        panelDatos.Controls.Clear()
        panelDatos.RowStyles.Clear()
        panelDatos.RowCount = 0
        Dim ed = Editable
        ' Receiver fields are editable only on an income document that is still a draft.
        Dim tieneIva = ed AndAlso c.Tipo = "I"
        Dato("RFC emisor", c.EmisorRfc)
        Dato("Nombre emisor", c.EmisorNombre)
        Dato("Folio", folio)
        Dato("Fecha y hora de emisión", c.Fecha.ToString("dd/MM/yyyy HH:mm:ss"))
        Campo("RFC receptor", "ReceptorRfc", c.ReceptorRfc, tieneIva)
        Campo("Nombre receptor", "ReceptorNombre", c.ReceptorNombre, tieneIva)
        Campo("Régimen", "ReceptorRegimen", c.ReceptorRegimen, tieneIva)
        Campo("CP fiscal", "ReceptorCp", c.ReceptorCp, tieneIva)
        Campo("Uso CFDI", "ReceptorUsoCfdi", c.ReceptorUsoCfdi, tieneIva)
        ' Artículo del flete de un ingreso: el artículo por defecto sale del
        ' receptor, pero aquí se puede cambiar para esta carta porte.
        cboArticulo = Nothing
        If c.Tipo = "I" Then
            If confCp Is Nothing Then
                Try
                    ' The configuration is fetched once per form and kept in confCp. If the fetch
                    ' fails, an empty configuration is used, and the article labels show only
                    ' their suffixes.
                    confCp = ClienteApi.CartaPorteConfiguracion()
                Catch
                    ' Sin la configuración se sigue con una vacía.
                    confCp = New ConfiguracionCartaPorteDTO()
                End Try
            End If
            Dim etqRet As String = confCp.ArticuloRetClave & " · IVA − retención"
            Dim etqIva As String = confCp.ArticuloIvaClave & " · solo IVA"
            ' A throwaway DTO holding only the receiver RFC yields the article the receiver alone
            ' implies, ignoring this document's ArticuloFlete override. That value labels the "by
            ' receiver" option.
            Dim porDefecto = CartaPortePos.ArticuloEfectivo(New CartaPorteDTO() With {.ReceptorRfc = c.ReceptorRfc}, confCp)
            cboArticulo = CartaPorteForm.ComboFijo({("", "Según el receptor (" & If(porDefecto = "RET", etqRet, etqIva) & ")"),
                                     ("RET", etqRet),
                                     ("IVA", etqIva)},
                                    If(c.ArticuloFlete, ""))
            cboArticulo.Name = "cArticulo"
            cboArticulo.Dock = DockStyle.Fill
            cboArticulo.Enabled = ed
            ' The save is deferred with BeginInvoke because Guardar calls Mostrar, which clears
            ' panelDatos and rebuilds this combo. Running it inside the combo's own
            ' SelectionChangeCommitted would tear the control down while its event is still
            ' running.
            If ed Then AddHandler cboArticulo.SelectionChangeCommitted, Sub() BeginInvoke(New Action(Sub() Guardar(False)))
            Agregar("Artículo del flete", cboArticulo)
            Dato("IVA 16%", FormatoPos.MonedaConSigno(c.Iva))
            ' TasaRetencion is a fraction. Example: 0.04 shows "4%" and 0.0125 shows "1.25%". A
            ' zero rate shows no percentage.
            Dato("Retención IVA" & If(c.TasaRetencion > 0, " " & (c.TasaRetencion * 100).ToString("0.##") & "%", ""), FormatoPos.MonedaConSigno(c.IvaRetenido))
        End If
        Dato("Total", FormatoPos.MonedaConSigno(c.Total))
        panelDatos.ResumeLayout()

        ' Pestañas: la principal lleva la configuración de la unidad y las
        ' entradas generales; los regímenes aduaneros solo aplican con transporte
        ' internacional, así que no llevan nada que capturar.
        Dim viejas = tabs.TabPages.Cast(Of TabPage).ToList()
        tabs.TabPages.Clear()
        ' Las grillas se reusan: se sacan de las pestañas viejas antes de liberarlas.
        For Each g In {gUbic, gMerc, gRem}
            g.Parent?.Controls.Remove(g)
        Next
        For Each p In viejas
            p.Dispose()
        Next
        ' This holds the titles of the tabs with something missing. Pestana compares exact titles,
        ' so the trail tab, whose title carries counts, is never marked.
        Dim conFalta = New HashSet(Of String)(faltan.Select(AddressOf PestanaDe))
        Me.Pestana("Principal", PanelPrincipal(c, ed), conFalta)
        Me.Pestana("Regímenes aduaneros", New Label() With {.Text = "Sin regímenes: solo aplica con transporte internacional (esta carta es nacional).", .Dock = DockStyle.Fill, .Padding = New Padding(12)}, conFalta)
        Me.Pestana("Ubicación", PanelUbicacion(c, ed), conFalta)
        Me.Pestana("Mercancía", PanelMercancia(c, ed), conFalta)
        Me.Pestana("Remolques", PanelRemolques(c, ed), conFalta)
        Me.Pestana("Tipos Figura", PanelFiguras(c, ed), conFalta)
        ' The trail tab appears only for a stamped document or one that already has trail entries.
        If c.Uuid <> "" OrElse c.Rastro.Count > 0 Then
            Me.Pestana("Impresiones y envíos (" & c.Impresiones & " / " & c.Correos & ")", PanelRastro(c), conFalta)
        End If
        If pestana < tabs.TabCount Then tabs.SelectedIndex = pestana

        ' Barra de acciones según el estatus.
        For Each viejo In barra.Controls.Cast(Of Control).ToList() : viejo.Dispose() : Next
        barra.Controls.Clear()
        If ed Then
            barra.Controls.Add(Btn("Guardar", Sub() Guardar(False)))
            ' Un embarque ya generado lleva el prefijo RPN-; uno armado a mano, MAN-.
            Dim embarqueActual = If(c.EmbarqueOrigen, "")
            Dim esManual = embarqueActual.StartsWith("MAN-")
            ' Generating a shipment needs delivery notes or a MAN- shipment, no RPN- shipment yet,
            ' and the permission.
            If (c.Remisiones.Count > 0 OrElse esManual) AndAlso Not embarqueActual.StartsWith("RPN-") AndAlso Sesion.TienePermiso("logEmbarqueAlta") Then
                barra.Controls.Add(Btn("Generar embarque", Sub() GenerarEmbarque()))
            End If
            ' Ligar/desligar remisiones: con el embarque armado a mano o ya
            ' generado, o si ya lleva remisiones.
            If esManual OrElse embarqueActual.StartsWith("RPN-") OrElse c.Remisiones.Count > 0 Then
                barra.Controls.Add(Btn("Ligar remisiones…", Sub() LigarRemisiones()))
            End If
            If Sesion.TienePermiso("logCartaPorteTimbrar") Then
                Dim btnTimbrar = Btn(If(c.Tipo = "T", "Timbrar traslado", "Timbrar por " & FormatoPos.MonedaConSigno(c.Total)), Sub() Guardar(True))
                ' Stamping stays disabled while the loaded document has missing items. Guardar
                ' still re-checks them after saving.
                btnTimbrar.Enabled = (c.Faltantes.Count = 0)
                btnTimbrar.Font = New Font(btnTimbrar.Font, FontStyle.Bold)
                barra.Controls.Add(btnTimbrar)
            End If
        End If
        If c.Uuid <> "" Then
            barra.Controls.Add(Btn("Imprimir", Sub() Descargar("pdf", True)))
            barra.Controls.Add(Btn("PDF", Sub() Descargar("pdf")))
            barra.Controls.Add(Btn("XML", Sub() Descargar("xml")))
            barra.Controls.Add(Btn("Reenviar por correo…", Sub() Correo()))
        End If
        ' Sustitución: la sustituible pide armar la corregida; ya sustituida, el
        ' botón lleva a la que quedó en su lugar.
        If c.Sustituible AndAlso Sesion.TienePermiso("logCartaPorteTimbrar") Then
            ' When the document is already replaced, Sustituir skips its confirmation and calls
            ' the service directly.
            barra.Controls.Add(Btn(If(c.SustituidaPorId > 0, "Abrir la que la sustituye (" & c.SustituidaPorFolio & ")", "Sustituir (corregir y volver a timbrar)…"), Sub() Sustituir()))
        ElseIf c.SustituidaPorId > 0 Then
            barra.Controls.Add(Btn("Abrir la que la sustituye (" & c.SustituidaPorFolio & ")", Sub() AbrirOtra(c.SustituidaPorId)))
        End If
        ' En sentido inverso: la corregida enseña la original sustituida.
        If c.SustituyeId > 0 Then
            barra.Controls.Add(Btn("Abrir la sustituida (" & c.SustituyeFolio & ")", Sub() AbrirOtra(c.SustituyeId)))
        End If
        ' Cancelar ante el SAT, o revisar la cancelación cuando está pendiente.
        If c.CancelableSat AndAlso Sesion.TienePermiso("logCartaPorteTimbrar") Then
            barra.Controls.Add(Btn(If(c.Estatus = "CANCELACION_PENDIENTE", "Revisar cancelación ante el SAT", "Cancelar ante el SAT…"), Sub() CancelarSat()))
        End If
    End Sub

    ' ----- Sustitución de la carta porte -------------------------------------
    Private Sub AbrirOtra(id As Long)
        Try
            Mostrar(ClienteApi.CartaPorteDetalle(id))
        Catch ex As Exception
            Aviso(ex)
        End Try
    End Sub

    Private Sub CancelarSat()
        Dim nueva = PedirCancelacionSat(Me, cp)
        If nueva IsNot Nothing Then Mostrar(nueva)
    End Sub

    Private Sub Sustituir()
        Try
            ' Se arma una copia corregible; al timbrar la nueva, la original se
            ' cancela ante el SAT con motivo 01.
            If cp.SustituidaPorId <= 0 AndAlso MessageBox.Show(Me, "Se arma una carta porte nueva, copia de la " & cp.Serie & cp.Folio &
                                   " (" & cp.ReceptorNombre & "), para corregirla." &
                                   Environment.NewLine & Environment.NewLine &
                                   "Al timbrar la nueva, la " & cp.Serie & cp.Folio & " se cancela ante el SAT con motivo 01 (sustituida) y su embarque pasa a la nueva." &
                                   Environment.NewLine & Environment.NewLine & "¿Armar la sustituta?",
                                   "Sustituir carta porte", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
            Cursor = Cursors.WaitCursor
            Dim nueva = ClienteApi.CartaPorteSustituir(cp.Id)
            Mostrar(nueva)
        Catch ex As Exception
            Aviso(ex)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>Las sustituciones y las impresiones y envíos de la carta porte en
    ''' una línea corta, para el encabezado.</summary>
    Private Shared Function ResumenRastro(c As CartaPorteDTO) As String
        Dim partes As New List(Of String)
        If c.SustituyeFolio <> "" Then partes.Add("Sustituye a " & c.SustituyeFolio)
        If c.SustituidaPorFolio <> "" Then partes.Add("Sustituida por " & c.SustituidaPorFolio)
        If c.Uuid <> "" Then
            partes.Add(If(c.Impresiones = 0, "No impresa", "Impresa " & c.Impresiones & If(c.Impresiones = 1, " vez", " veces")))
            ' The first successful e-mail entry is taken as the latest, so this relies on Rastro
            ' being ordered newest first.
            Dim ult = c.Rastro.FirstOrDefault(Function(x) x.Que = "CORREO" AndAlso x.Exito)
            partes.Add(If(c.Correos = 0, "No enviada por correo", "Enviada " & c.Correos & If(c.Correos = 1, " vez", " veces") & If(ult IsNot Nothing, ", la última a " & ult.Para & " el " & ult.Fecha.ToString("dd/MM HH:mm"), "")))
        End If
        Return String.Join("   ·   ", partes)
    End Function

    ''' <summary>La pestaña con todos los renglones (fecha, quién, qué, a quién y
    ''' resultado) de impresiones y envíos por correo.</summary>
    Private Function PanelRastro(c As CartaPorteDTO) As Control
        Dim dt As New DataTable()
        For Each col In {"Fecha", "Quién", "Qué", "A quién", "Resultado"}
            dt.Columns.Add(col, If(col = "Fecha", GetType(DateTime), GetType(String)))
        Next
        ' Los códigos del rastro, en español y acentuados.
        Dim etq As Func(Of String, String) =
            Function(q) If(q = "IMPRESA", "Impresa", If(q = "PDF", "PDF abierto", If(q = "CORREO", "Correo", If(q = "TIMBRADA", "Timbrada", If(q = "SUSTITUCION", "Sustitución", If(q = "CANCELACION", "Cancelación SAT", q))))))
        For Each x In c.Rastro
            ' For e-mails, Resultado shows "enviada" on success and the failure Detalle otherwise.
            dt.Rows.Add(x.Fecha, x.Usuario, etq(x.Que), x.Para, If(x.Que = "CORREO", If(x.Exito, "enviada", x.Detalle), x.Detalle))
        Next
        Dim g As New DataGridView() With {.Name = "gRastro", .ReadOnly = True, .AllowUserToAddRows = False,
                                          .AllowUserToDeleteRows = False, .RowHeadersVisible = False,
                                          .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .DataSource = dt}
        ' Las columnas se acomodan por nombre al terminar de enlazar.
        AddHandler g.DataBindingComplete, Sub()
                                              If g.Columns.Contains("Fecha") Then
                                                  g.Columns("Fecha").DefaultCellStyle.Format = "dd/MM/yyyy HH:mm"
                                                  g.Columns("Fecha").FillWeight = 40
                                              End If
                                              If g.Columns.Contains("Quién") Then g.Columns("Quién").FillWeight = 30
                                              If g.Columns.Contains("Qué") Then g.Columns("Qué").FillWeight = 30
                                          End Sub
        Dim resumen As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .AutoSize = True}
        ' This counts distinct non-empty addresses over all e-mail entries, failed ones included.
        ' Example: sends to a, a and b give 2.
        resumen.Controls.Add(New Label() With {.Text = "Impresa " & c.Impresiones & " · enviada por correo " & c.Correos & " · " & c.Rastro.Where(Function(x) x.Que = "CORREO").Select(Function(x) x.Para).Where(Function(x) x <> "").Distinct().Count() & " correo(s) distinto(s)",
                                               .AutoSize = True, .Padding = New Padding(4, 8, 12, 0)})
        ' Printing and export do nothing when the grid has no rows.
        resumen.Controls.Add(Btn("Imprimir lista", Sub() If g.Rows.Count > 0 Then modImpresionGrid.ImprimirGrid(g, "Carta porte " & c.Serie & c.Folio & " · impresiones y envíos", "", Nothing, Nothing)))
        resumen.Controls.Add(Btn("Excel", Sub() If g.Rows.Count > 0 Then modImpresionGrid.ExportarGridExcel(g, "Carta porte " & c.Serie & c.Folio & " · impresiones y envíos", "", Nothing)))
        ' La grilla llena el resto y el resumen va abajo.
        Dim panel As New Panel()
        ' The grid is added before the summary, so it stays in front and fills the space above the
        ' bottom-docked summary.
        panel.Controls.Add(g)
        g.Dock = DockStyle.Fill
        panel.Controls.Add(resumen)
        Return panel
    End Function

    ''' <summary>Cancela ante el SAT una carta porte ya timbrada: pide el motivo y
    ''' sus datos, y devuelve la ficha al día (cancelada, o pendiente de que la
    ''' acepte el receptor), o Nothing si no procedió.</summary>
    Friend Shared Function PedirCancelacionSat(owner As Form, c As CartaPorteDTO) As CartaPorteDTO
        If c Is Nothing Then Return Nothing
        If Not c.CancelableSat Then
            MessageBox.Show(owner, If(c.Estatus = "CANCELADA", "Esta carta porte ya está cancelada.",
                If(c.Uuid = "", "Esta carta porte no está timbrada: se descarta, no se cancela ante el SAT.",
                    "Esta carta porte se timbró fuera de TELTAREL (" & c.OrigenDato & "): cancélala donde se timbró y vuelve a importar su XML.")),
                "Cancelar carta porte ante el SAT", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return Nothing
        End If
        ' A cancellation that is already pending skips the confirmation and goes straight to the
        ' fiscal cancellation dialog for review.
        If c.Estatus <> "CANCELACION_PENDIENTE" AndAlso MessageBox.Show(owner,
               "¿Cancelar ante el SAT la carta porte " & c.Serie & c.Folio & "?" & Environment.NewLine & Environment.NewLine &
               "Receptor: " & c.ReceptorNombre & Environment.NewLine &
               "Total: " & FormatoPos.MonedaConSigno(c.Total) & Environment.NewLine &
               "UUID: " & c.Uuid & Environment.NewLine & Environment.NewLine &
               "Cancelar ante el SAT no se deshace. El embarque no se toca.",
               "Cancelar carta porte ante el SAT", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Return Nothing
        End If
        ' Nothing from the dialog means nothing was done. After a cancellation the document is
        ' read again; if that read fails, Nothing lets the caller keep its current view.
        If CancelacionFiscalForm.Pedir(owner, "CARTA_PORTE", c.Id, "") Is Nothing Then Return Nothing
        Try
            Return ClienteApi.CartaPorteDetalle(c.Id)
        Catch
            Return Nothing
        End Try
    End Function

    ' ----- Secciones del expediente -------------------------------------------
    Private Sub Dato(etq As String, valor As String)
        Dim t As New TextBox() With {.Text = If(valor, ""), .ReadOnly = True, .Dock = DockStyle.Fill}
        Agregar(etq, t)
    End Sub

    Private Sub Campo(etq As String, prop As String, valor As String, editable As Boolean)
        Dim t As New TextBox() With {.Text = If(valor, ""), .ReadOnly = Not editable, .Dock = DockStyle.Fill}
        ' Only editable boxes are registered, so read-only values are never written back.
        If editable Then cajas(prop) = t
        Agregar(etq, t)
    End Sub

    Private Sub Agregar(etq As String, c As Control)
        ' Each entry adds two controls, a label and a value, across four columns, so two entries
        ' share a row. A new AutoSize row starts whenever the count is a multiple of 4. Example:
        ' after two entries (4 controls), the third starts row 2.
        If panelDatos.Controls.Count Mod 4 = 0 Then
            panelDatos.RowCount += 1
            panelDatos.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        End If
        panelDatos.Controls.Add(New Label() With {.Text = etq, .AutoSize = True, .Anchor = AnchorStyles.Left, .Padding = New Padding(0, 4, 0, 0)})
        panelDatos.Controls.Add(c)
    End Sub

    Private Sub Pestana(titulo As String, contenido As Control, conFalta As HashSet(Of String))
        ' Una pestaña con algo que le falta sale marcada con un punto.
        Dim p As New TabPage((If(conFalta.Contains(titulo), "• ", "")) & titulo)
        contenido.Dock = DockStyle.Fill
        p.Controls.Add(contenido)
        tabs.TabPages.Add(p)
    End Sub

    ''' <summary>Traduce un faltante a la pestaña donde se corrige. La información
    ''' general (placas, permiso, unidad, receptor) sale de la pestaña Principal.</summary>
    Private Shared Function PestanaDe(faltante As String) As String
        ' General-data words are tested before Marcas, so a mixed text goes to Principal. For
        ' example, a missing "placa del remolque" matches "placa" and never reaches the Remolques
        ' pattern. Anything that matches nothing also falls back to Principal.
        If System.Text.RegularExpressions.Regex.IsMatch(faltante, "placa|unidad|permiso|aseguradora|p[oó]liza|configuraci|veh[ií]c|receptor", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then Return "Principal"
        For Each m In Marcas
            If System.Text.RegularExpressions.Regex.IsMatch(faltante, m.Item2, System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then Return m.Item1
        Next
        Return "Principal"
    End Function

    ' Dónde cae cada obligatorio (patrones sobre el faltante).
    Private Shared ReadOnly Marcas As (Pestana As String, Patron As String)() = {
        ("Ubicación", "origen|destino|ubicaci|\bcp\b|domicilio|fecha|distancia|km"),
        ("Mercancía", "mercanc|peso|clave sat|descripci"),
        ("Remolques", "remolque"),
        ("Tipos Figura", "chofer|operador|licencia|figura")}

    Private Const TransporteInternacional = "No"
    ' Catálogos de captura (se cargan al usarse) y las listas editables de las grillas.
    Private confCp As ConfiguracionCartaPorteDTO
    Private ubicCat, mercCat As DataTable
    Private bsUbic As BindingList(Of UbicacionCartaPorteDTO)
    Private bsMerc As BindingList(Of MercanciaCartaPorteDTO)
    Private bsRem As BindingList(Of RemolqueCartaPorteDTO)

    ''' <summary>Principal: configuración de la unidad y entradas generales de la
    ''' carta porte. En borrador los datos con propiedad son editables.</summary>
    Private Function PanelPrincipal(c As CartaPorteDTO, ed As Boolean) As Control
        Dim cont As New TableLayoutPanel() With {.ColumnCount = 2, .AutoScroll = True, .Padding = New Padding(12)}
        cont.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 280))
        cont.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 420))
        ' Lo que la captura muestra ya calculado: la distancia (suma de las
        ' ubicaciones que no son el origen), el peso total (suma del peso por
        ' mercancía) y el número de renglones.
        Dim distanciaEmbarque = c.Ubicaciones.Where(Function(u) u.Tipo <> "Origen").Sum(Function(u) u.Km)
        Dim pesoTotal = c.Mercancias.Sum(Function(m) m.PesoKg)
        Dim Add = Sub(etq As String, prop As String, valor As String)
                      ' Computed rows pass an empty prop, so they stay read-only and are never
                      ' added to cajas. LeerCampos therefore never writes them back.
                      Dim t As New TextBox() With {.Text = valor, .ReadOnly = Not ed OrElse prop = "", .Width = 400}
                      If ed AndAlso prop <> "" Then cajas(prop) = t
                      cont.Controls.Add(New Label() With {.Text = etq, .AutoSize = True, .Padding = New Padding(0, 5, 0, 0)})
                      cont.Controls.Add(t)
                  End Sub
        Add("UUID CCP", "", c.IdCcp)
        Add("Transporte internacional", "", TransporteInternacional)
        Add("Total distancia recorrida", "", FormatoPos.CantidadPrecisa(distanciaEmbarque))
        Add("Peso bruto total", "", FormatoPos.CantidadPrecisa(pesoTotal))
        Add("Unidad del peso", "", "KGM")
        Add("Número total mercancías", "", c.Mercancias.Count.ToString)
        Add("Permiso S.C.T", "PermSct", c.PermSct)
        Add("Número permiso S.C.T", "NumPermisoSct", c.NumPermisoSct)
        Add("Configuración vehicular", "ConfigVehicular", c.ConfigVehicular)
        Add("Peso bruto vehicular", "PesoBrutoVehicular", c.PesoBrutoVehicular.ToString)
        Add("Placa vehicular", "Placa", c.Placa)
        Add("Año modelo", "AnioModelo", c.AnioModelo.ToString)
        Add("Aseguradora RC", "Aseguradora", c.Aseguradora)
        Add("Póliza RC", "Poliza", c.Poliza)
        Return cont
    End Function

    Private Function PanelUbicacion(c As CartaPorteDTO, ed As Boolean) As Control
        Dim panel As New Panel()
        bsUbic = New BindingList(Of UbicacionCartaPorteDTO)(c.Ubicaciones)
        ' Clearing the source first drops the previous list's columns before the new BindingList
        ' binds. The layout is then reapplied through Tag.
        gUbic.DataSource = Nothing
        gUbic.DataSource = bsUbic
        Columnas(gUbic, {("Tipo", "Tipo", True), ("UbicacionId", "Id", True),
                         ("Rfc", "RFC", False), ("Nombre", "Nombre", False),
                         ("CodigoPostal", "CP", False), ("FechaHora", "Fecha y hora", False),
                         ("Km", "Distancia (km)", False)}, ed)
        If gUbic.Columns.Contains("FechaHora") Then gUbic.Columns("FechaHora").DefaultCellStyle.Format = "dd/MM/yyyy HH:mm"
        panel.Controls.Add(gUbic)
        If ed Then
            Dim btns As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .AutoSize = True, .Padding = New Padding(4)}
            btns.Controls.Add(Btn("+ Agregar ubicación del catálogo…", Sub() AgregarUbicacion()))
            ' The origin row can never be removed; only other stops can.
            btns.Controls.Add(Btn("Quitar ubicación", Sub() If TypeOf gUbic.CurrentRow?.DataBoundItem Is UbicacionCartaPorteDTO AndAlso DirectCast(gUbic.CurrentRow.DataBoundItem, UbicacionCartaPorteDTO).Tipo <> "Origen" Then bsUbic.Remove(DirectCast(gUbic.CurrentRow.DataBoundItem, UbicacionCartaPorteDTO))))
            btns.Controls.Add(New Label() With {.Text = "La llegada se sugiere (500 km por día) y se puede cambiar; la distancia sale de la ruta ya usada.",
                                                .AutoSize = True, .Padding = New Padding(8, 8, 0, 0), .ForeColor = Color.DimGray})
            panel.Controls.Add(btns)
        End If
        ' El domicilio del origen, solo como referencia, abajo de la grilla.
        Dim origen = c.Ubicaciones.FirstOrDefault(Function(u) u.Tipo = "Origen")
        If origen IsNot Nothing Then
            panel.Controls.Add(New Label() With {.Text = "Domicilio del origen: " & String.Join(", ", {origen.Calle, origen.NumeroExterior, origen.Colonia, origen.Municipio, origen.Estado, origen.CodigoPostal}.Where(Function(x) Not String.IsNullOrWhiteSpace(x))),
                                                 .Dock = DockStyle.Bottom, .Height = 24, .ForeColor = Color.DimGray})
        End If
        ' The grid is brought to the front so it is docked last and fills only what the bottom
        ' buttons and origin label leave. Without this it would be laid out under them.
        gUbic.BringToFront()
        Return panel
    End Function

    ''' <summary>Escoge una ubicación del catálogo y agrega el renglón, con la hora
    ''' de llegada que sugiere el servicio a partir del origen.</summary>
    Private Sub AgregarUbicacion()
        Try
            If ubicCat Is Nothing Then ubicCat = ClienteApi.CartaPorteCatalogo("ubicaciones")
            Dim ubicId = Elegir("Ubicación del catálogo", ubicCat, "id", {"nombre", "cp", "municipio", "rfc"})
            If ubicId Is Nothing Then Return
            ' A pending cell edit is committed before the new row is added.
            gUbic.EndEdit()
            ' La base de la propuesta de llegada: la fecha del origen, si la tiene.
            Dim origen = bsUbic.FirstOrDefault(Function(u) u.Tipo = "Origen")
            ' With no origin row, or an origin whose FechaHora is the default Date, the service
            ' gets origin id 0 and no date to base the arrival on.
            Dim ubic = ClienteApi.CartaPorteUbicacionDe(CInt(ubicId), If(origen Is Nothing, 0, origen.UbicacionId),
                                                        If(origen Is Nothing OrElse origen.FechaHora = Nothing, CType(Nothing, Date?), origen.FechaHora))
            If ubic IsNot Nothing Then bsUbic.Add(ubic)
        Catch ex As Exception
            Aviso(ex)
        End Try
    End Sub

    Private Function PanelMercancia(c As CartaPorteDTO, ed As Boolean) As Control
        Dim panel As New Panel()
        bsMerc = New BindingList(Of MercanciaCartaPorteDTO)(c.Mercancias)
        gMerc.DataSource = Nothing
        gMerc.DataSource = bsMerc
        Columnas(gMerc, {("ClaveSat", "Clave SAT", False), ("Descripcion", "Descripción", False),
                         ("ClaveUnidad", "Unidad", False), ("Cantidad", "Cantidad", False),
                         ("PesoKg", "Peso (kg)", False), ("Embalaje", "Embalaje", False),
                         ("Articulos", "Artículos", True)}, ed)
        panel.Controls.Add(gMerc)
        If ed Then
            Dim btns As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .AutoSize = True, .Padding = New Padding(4)}
            btns.Controls.Add(Btn("+ Agregar mercancía del catálogo…", Sub() AgregarMercancia()))
            btns.Controls.Add(Btn("Quitar mercancía", Sub() If TypeOf gMerc.CurrentRow?.DataBoundItem Is MercanciaCartaPorteDTO Then bsMerc.Remove(DirectCast(gMerc.CurrentRow.DataBoundItem, MercanciaCartaPorteDTO))))
            panel.Controls.Add(btns)
        End If
        gMerc.BringToFront()
        Return panel
    End Function

    ''' <summary>Escoge una mercancía del catálogo y agrega el renglón, con la
    ''' unidad de medida y si es peligrosa; lo demás se captura sobre el renglón.</summary>
    Private Sub AgregarMercancia()
        Try
            If mercCat Is Nothing Then mercCat = ClienteApi.CartaPorteCatalogo("mercancias")
            Dim mercId = Elegir("Mercancía del catálogo", mercCat, "id", {"descripcion", "clave_sat"})
            If mercId Is Nothing Then Return
            ' CInt turns the chosen key into a number, so the row filter compares numerically. A
            ' key that is not numeric throws and ends up in Aviso.
            Dim fila = mercCat.Select("id = " & CInt(mercId)).FirstOrDefault
            If fila Is Nothing Then Return
            gMerc.EndEdit()
            bsMerc.Add(New MercanciaCartaPorteDTO() With {
                .MercanciaId = CInt(mercId),
                .ClaveSat = Convert.ToString(fila("clave_sat")),
                .Descripcion = Convert.ToString(fila("descripcion")),
                .ClaveUnidad = If(Convert.ToString(fila("unidad")) = "", "KGM", Convert.ToString(fila("unidad"))),
                .MaterialPeligroso = mercCat.Columns.Contains("peligroso") AndAlso Not IsDBNull(fila("peligroso")) AndAlso CBool(fila("peligroso"))})
        Catch ex As Exception
            Aviso(ex)
        End Try
    End Sub

    Private Function PanelRemolques(c As CartaPorteDTO, ed As Boolean) As Control
        Dim panel As New Panel()
        bsRem = New BindingList(Of RemolqueCartaPorteDTO)(c.Remolques)
        gRem.DataSource = Nothing
        gRem.DataSource = bsRem
        Columnas(gRem, {("Subtipo", "Subtipo remolque", False), ("Placa", "Placa", False)}, ed)
        panel.Controls.Add(gRem)
        If ed Then
            Dim btns As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .AutoSize = True, .Padding = New Padding(4)}
            btns.Controls.Add(Btn("+ Remolque del catálogo…", Sub() AgregarRemolque()))
            btns.Controls.Add(Btn("Quitar remolque", Sub() If TypeOf gRem.CurrentRow?.DataBoundItem Is RemolqueCartaPorteDTO Then bsRem.Remove(DirectCast(gRem.CurrentRow.DataBoundItem, RemolqueCartaPorteDTO))))
            panel.Controls.Add(btns)
        End If
        gRem.BringToFront()
        Return panel
    End Function

    ''' <summary>Escoge un remolque del catálogo y agrega el renglón con su subtipo
    ''' y su placa.</summary>
    Private Sub AgregarRemolque()
        Try
            ' The trailers catalog is fetched on every use, unlike the cached locations and goods
            ' catalogs.
            Dim rems = ClienteApi.CartaPorteCatalogo("remolques")
            Dim remId = Elegir("Remolque del catálogo", rems, "id", {"placa", "subtipo", "tipo"})
            If remId Is Nothing Then Return
            Dim fila = rems.Select("id = " & CInt(remId)).FirstOrDefault
            If fila Is Nothing Then Return
            gRem.EndEdit()
            bsRem.Add(New RemolqueCartaPorteDTO() With {
                .Placa = Convert.ToString(fila("placa")),
                .Subtipo = Convert.ToString(fila("subtipo"))})
        Catch ex As Exception
            Aviso(ex)
        End Try
    End Sub

    Private Function PanelFiguras(c As CartaPorteDTO, ed As Boolean) As Control
        Dim cont As New TableLayoutPanel() With {.ColumnCount = 2, .AutoScroll = True, .Padding = New Padding(12)}
        cont.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 200))
        cont.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 420))
        Dim Add = Sub(etq As String, prop As String, valor As String)
                      Dim t As New TextBox() With {.Text = valor, .ReadOnly = Not ed, .Width = 400}
                      If ed Then cajas(prop) = t
                      cont.Controls.Add(New Label() With {.Text = etq, .AutoSize = True, .Padding = New Padding(0, 5, 0, 0)})
                      cont.Controls.Add(t)
                  End Sub
        ' El tipo de figura queda fijo en operador.
        cont.Controls.Add(New Label() With {.Text = "Figura", .AutoSize = True, .Padding = New Padding(0, 5, 0, 0)})
        cont.Controls.Add(New TextBox() With {.Text = "01 · Operador", .ReadOnly = True, .Width = 400})
        Add("RFC", "ChoferRfc", c.ChoferRfc)
        Add("Nombre", "ChoferNombre", c.ChoferNombre)
        Add("Licencia", "ChoferLicencia", c.ChoferLicencia)
        If ed Then
            cont.Controls.Add(New Label())
            cont.Controls.Add(Btn("Escoger chofer del catálogo…", Sub()
                                                                      Try
                                                                          Dim choferes = ClienteApi.CartaPorteCatalogo("choferes")
                                                                          Dim choferId = Elegir("Chofer", choferes, "id", {"nombre", "rfc", "licencia"})
                                                                          If choferId Is Nothing Then Return
                                                                          Dim fila = choferes.Select("id = " & CInt(choferId)).FirstOrDefault
                                                                          If fila Is Nothing Then Return
                                                                          ' The driver id goes straight onto cp, because no
                                                                          ' box holds it. Only the three text boxes are
                                                                          ' refreshed here, and LeerCampos later copies them
                                                                          ' over the DTO.
                                                                          cp.ChoferId = CInt(choferId)
                                                                          cajas("ChoferRfc").Text = Convert.ToString(fila("rfc"))
                                                                          cajas("ChoferNombre").Text = Convert.ToString(fila("nombre"))
                                                                          cajas("ChoferLicencia").Text = Convert.ToString(fila("licencia"))
                                                                      Catch ex As Exception
                                                                          Aviso(ex)
                                                                      End Try
                                                                  End Sub))
        End If
        Return cont
    End Function

    ' ----- Lectura de la captura y acciones -----------------------------------
    ''' <summary>Vuelca la captura a la ficha en memoria.</summary>
    Private Sub LeerCampos()
        ' Lo escrito en las celdas que no terminaron de cerrarse se toma antes de
        ' enviarlo.
        gUbic.EndEdit()
        gMerc.EndEdit()
        gRem.EndEdit()
        For Each par In cajas
            ' Boxes are written back by reflection, so every key in cajas must match a
            ' CartaPorteDTO property name exactly. Keys with no such property are skipped.
            Dim prop = GetType(CartaPorteDTO).GetProperty(par.Key)
            If prop Is Nothing Then Continue For
            Dim s = par.Value.Text.Trim
            If prop.PropertyType Is GetType(Decimal) Then
                ' Empty or unparsable text saves as 0, because TryParse leaves v at 0. Parsing
                ' uses the current culture, the same one ToString used when the box was filled.
                Dim v As Decimal : Decimal.TryParse(s, v) : prop.SetValue(cp, v)
            ElseIf prop.PropertyType Is GetType(Integer) Then
                Dim v As Integer : Integer.TryParse(s, v) : prop.SetValue(cp, v)
            Else
                prop.SetValue(cp, s)
            End If
        Next
        ' El artículo del flete ("" = el del receptor, "RET" o "IVA").
        If cboArticulo IsNot Nothing AndAlso Editable Then
            ' An empty SelectedValue means the receiver's default article.
            cp.ArticuloFlete = Convert.ToString(cboArticulo.SelectedValue)
        End If
        ' Las grillas llevan las ubicaciones, las mercancías y los remolques.
        If bsUbic IsNot Nothing Then cp.Ubicaciones = bsUbic.ToList
        If bsMerc IsNot Nothing Then cp.Mercancias = bsMerc.ToList
        If bsRem IsNot Nothing Then cp.Remolques = bsRem.ToList
    End Sub

    ''' <summary>Guarda los datos. Con yTimbrar la timbra: si el servicio sigue
    ''' marcando faltantes, no la timbra, la deja guardada y avisa.</summary>
    Private Sub Guardar(yTimbrar As Boolean)
        Try
            Cursor = Cursors.WaitCursor
            LeerCampos()
            ' The draft is always saved first. Stamping goes ahead only if the service reports no
            ' missing items for what was just saved. Otherwise the saved draft is shown and
            ' nothing is stamped.
            Dim guardada = ClienteApi.CartaPorteGuardar(cp)
            If Not yTimbrar Then
                Mostrar(guardada)
                Return
            End If
            If guardada.Faltantes.Count > 0 Then
                Mostrar(guardada)
                MessageBox.Show(Me, "Todavía falta algo para timbrar.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            Try
                ' If stamping fails, the saved draft is read again so the form shows the service's
                ' current state, including any failure text, before the warning. If the save
                ' itself fails, the outer handler leaves the unsaved capture on screen.
                Dim timbrada = ClienteApi.CartaPorteTimbrar(guardada.Id)
                ' Los avisos posteriores al timbre solo informan; la carta ya timbró.
                Mostrar(timbrada)
                MessageBox.Show(Me, "Timbrada: " & timbrada.Uuid & If(timbrada.Avisos.Count > 0, Environment.NewLine & Environment.NewLine & String.Join(Environment.NewLine, timbrada.Avisos), ""), Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' Una corregida se ofrece mandar al correo de la que reemplazó.
                If timbrada.SustituyeId > 0 AndAlso timbrada.CorreoSugerido <> "" AndAlso
                   MessageBox.Show(Me, "¿Mandar la " & timbrada.Serie & timbrada.Folio & " corregida a " & timbrada.CorreoSugerido & "? (ahí se mandó la " & timbrada.SustituyeFolio & ")", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    MessageBox.Show(Me, ClienteApi.CartaPorteEnviarCorreo(timbrada.Id, timbrada.CorreoSugerido), Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    ' The document is read again so the new e-mail appears in the trail and
                    ' counters.
                    Mostrar(ClienteApi.CartaPorteDetalle(timbrada.Id))
                End If
            Catch ex As Exception
                Mostrar(ClienteApi.CartaPorteDetalle(guardada.Id))
                Aviso(ex)
            End Try
        Catch ex As Exception
            Aviso(ex)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>Liga remisiones a la carta porte desde la ficha (se pueden agregar
    ''' o sacar las mal colgadas).</summary>
    Private Sub LigarRemisiones()
        ' The notes are chosen before anything is saved, so cancelling the picker leaves the
        ' server untouched.
        Dim ids = CartaPorteForm.SeleccionarRemisiones(Me, "Ligar remisiones a la carta porte " & cp.EmbarqueOrigen, "Ligar", Nothing)
        If ids Is Nothing Then Return
        Try
            ' Primero se guardan los datos capturados y se liga sobre lo que
            ' quedó guardado.
            LeerCampos()
            ' The notes are linked to the id the save returned, so the link applies to what was
            ' just stored.
            Dim guardada = ClienteApi.CartaPorteGuardar(cp)
            Mostrar(ClienteApi.CartaPorteLigarRemisiones(guardada.Id, ids))
        Catch ex As Exception
            Aviso(ex)
        End Try
    End Sub

    Private Sub GenerarEmbarque()
        Try
            LeerCampos()
            ' Primero los datos guardados, luego el embarque.
            Dim guardada = ClienteApi.CartaPorteGuardar(cp)
            Dim embId = ClienteApi.CartaPorteGenerarEmbarque(guardada.Id)
            MessageBox.Show(Me, "Embarque " & embId & " generado.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Mostrar(ClienteApi.CartaPorteDetalle(guardada.Id))
        Catch ex As Exception
            Aviso(ex)
        End Try
    End Sub

    ''' <summary>Baja el XML o el PDF timbrado y lo abre con la aplicación de Windows.
    ''' Con imprimir, lo manda a imprimir y vuelve a leer la ficha.</summary>
    Private Sub Descargar(tipo As String, Optional imprimir As Boolean = False)
        Try
            Dim bytes = ClienteApi.CartaPorteArchivo(cp.Id, tipo, imprimir)
            ' A null result means the document has no stamped file.
            If bytes Is Nothing Then
                MessageBox.Show(Me, "La carta porte no tiene " & tipo.ToUpper & " (no está timbrada).", Text) : Return
            End If
            ' The temp name is fixed per document and type, so each download overwrites the
            ' previous file. Example: Serie "A", Folio "15", Id 42, pdf gives
            ' carta-porte-A15-42.pdf.
            Dim ruta = IO.Path.Combine(IO.Path.GetTempPath(), "carta-porte-" & (cp.Serie & cp.Folio).Trim & "-" & cp.Id & "." & tipo)
            IO.File.WriteAllBytes(ruta, bytes)
            If imprimir Then
                Try
                    ' The "print" verb needs a shell print association for the file type. When
                    ' that call throws, the file is only opened.
                    Process.Start(New ProcessStartInfo(ruta) With {.UseShellExecute = True, .Verb = "print"})
                Catch
                    ' Sin asociación para imprimir: se abre para imprimir desde ahí.
                    Process.Start(New ProcessStartInfo(ruta) With {.UseShellExecute = True})
                End Try
                ' The print flag was sent to the service with the download, so the document is
                ' read again to refresh the print count and the trail.
                Mostrar(ClienteApi.CartaPorteDetalle(cp.Id))
            Else
                Process.Start(New ProcessStartInfo(ruta) With {.UseShellExecute = True})
            End If
        Catch ex As Exception
            Aviso(ex)
        End Try
    End Sub

    ''' <summary>Reenvía el PDF y el XML timbrados a un correo (se propone el
    ''' sugerido); queda en el rastro.</summary>
    Private Sub Correo()
        Dim dest = InputBox("Correo al que se reenvía la carta porte:", Text, If(cp.CorreoSugerido, ""))
        If String.IsNullOrWhiteSpace(dest) Then Return
        Try
            MessageBox.Show(Me, ClienteApi.CartaPorteEnviarCorreo(cp.Id, dest.Trim), Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Mostrar(ClienteApi.CartaPorteDetalle(cp.Id))
        Catch ex As Exception
            Aviso(ex)
        End Try
    End Sub

    ''' <summary>Lista con buscador de un catálogo: regresa el valor de la columna
    ''' elegida o Nothing.</summary>
    Private Function Elegir(titulo As String, dt As DataTable, valor As String, textos As String()) As Object
        ' The description joins only the listed columns that exist in the table, skipping empty
        ' values.
        Dim ops = dt.Rows.Cast(Of DataRow).Select(Function(r) New ArchivoCfdiPos.OpcionDTO() With {.Clave = Convert.ToString(r(valor)),
            .Descripcion = String.Join(" · ", textos.Where(Function(c) dt.Columns.Contains(c)).Select(Function(c) Convert.ToString(r(c))).Where(Function(x) x <> ""))}).ToList
        Using dlg As New BuscarOpcionForm(titulo, ops, False, "", False, "")
            ' A cancelled dialog or an empty key both return Nothing.
            If dlg.ShowDialog(Me) <> DialogResult.OK OrElse dlg.SelectedClave = "" Then Return Nothing
            Return dlg.SelectedClave
        End Using
    End Function


    ' ----- Grillas editables de la ficha (ubicaciones, mercancías, remolques) --
    ''' <summary>Acomoda una grilla editable: muestra solo las columnas dadas, en su
    ''' orden, con su encabezado y si son de solo lectura. Lo deja en Tag para
    ''' repetirlo cada vez que la grilla termina de enlazarse.</summary>
    ''' <param name="visibles">Columnas que se muestran y en qué orden: dato del
    ''' DTO, encabezado y si es solo lectura.</param>
    Private Shared Sub Columnas(g As DataGridView, visibles As (Campo As String, Titulo As String, SoloLectura As Boolean)(), ed As Boolean)
        g.Tag = New Action(Sub() AcomodarColumnas(g, visibles, ed))
        AcomodarColumnas(g, visibles, ed)
    End Sub

    Private Shared Sub AcomodarColumnas(g As DataGridView, visibles As (Campo As String, Titulo As String, SoloLectura As Boolean)(), ed As Boolean)
        g.ReadOnly = Not ed
        For Each c As DataGridViewColumn In g.Columns
            ' A field not in visibles returns the default tuple, whose Campo is Nothing, so that
            ' column is hidden.
            Dim en = visibles.FirstOrDefault(Function(x) x.Campo = c.DataPropertyName)
            c.Visible = (en.Campo IsNot Nothing)
            If en.Campo IsNot Nothing Then
                c.HeaderText = en.Titulo
                ' A column is read-only if it is flagged so, or if the whole document is not
                ' editable.
                c.ReadOnly = en.SoloLectura OrElse Not ed
                ' The display order follows the column's position in visibles.
                c.DisplayIndex = Array.IndexOf(visibles, en)
                If c.ValueType Is GetType(Decimal) Then c.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                If c.ValueType Is GetType(DateTime) Then c.DefaultCellStyle.Format = "dd/MM/yyyy HH:mm"
            End If
        Next
    End Sub

    Private Shared Function GridEditable() As DataGridView
        ' Users cannot add or delete rows themselves; rows come only from the catalog buttons and
        ' are removed by the Quitar buttons.
        Return New DataGridView() With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
                                        .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.CellSelect, .MultiSelect = False,
                                        .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
                                        .EditMode = DataGridViewEditMode.EditOnEnter}
    End Function

    Private Shared Function Btn(texto As String, accion As Action) As Button
        Dim b As New Button() With {.Text = texto, .AutoSize = True, .Height = 32}
        AddHandler b.Click, Sub() accion()
        Return b
    End Function

    Private Sub Aviso(ex As Exception)
        MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

End Class
