' Builds a supplier analysis window that asks an HTTP API for figures on one supplier or supplier
' group and draws them as indicator boxes, tables and notes. OnLoad loads the suppliers, groups
' and branches, then picks a starting choice. After that, every filter change funnels into
' Consultar, which dispatches on vistaClave to one Vista* method that fetches through Ruta and
' redraws the scrolling panel with a fresh Lienzo. Drill-downs go through Abrir, which pushes the
' current state onto a stack that Regresar pops. The pintando flag must wrap programmatic control
' changes so their handlers don't start extra queries.
Imports System.Text.Json

Public Class JuntaProveedorForm
    Inherits Form

    ''' <summary>
    ''' Base path of every endpoint; Ruta, Arranque, RecargarLista and the group save and delete
    ''' calls append their sub-paths to it.
    ''' </summary>
    Private Const RutaApi As String = "/api/compras/junta-proveedor"
    ''' <summary>
    ''' Used for all number and date text so figures keep comma thousands separators and a dot
    ''' decimal whatever the machine's regional settings are.
    ''' </summary>
    Private Shared ReadOnly Inv As Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture

    ''' <summary>
    ''' Short month names indexed by month number minus one, as MesLargo and the cut-off title of
    ''' the summary view do.
    ''' </summary>
    Private Shared ReadOnly Meses() As String = {"Ene", "Feb", "Mar", "Abr", "May", "Jun",
                                                 "Jul", "Ago", "Sep", "Oct", "Nov", "Dic"}

    ''' <summary>
    ''' Document types offered by the documents view filter; docFamilia must be empty or equal one
    ''' of these, because the combo position is found with Array.IndexOf.
    ''' </summary>
    Private Shared ReadOnly Familias() As String = {"Compras", "Devoluciones de compra", "Ordenes", "Pagos",
                                                    "Ventas al proveedor", "Cobros al proveedor", "Ajustes y otros"}

    ''' <summary>
    ''' Parallel to TitulosVista: index i gives a tab key and its title, and the key is stored in
    ''' each tab's Tag and matched by Consultar and SeleccionarPestana. The drill-down key
    ''' "articulo" has no entry here, so opening an article card leaves the tab strip where it was.
    ''' </summary>
    Private Shared ReadOnly ClavesVista() As String = {"resumen", "pagos", "ventas", "inventario",
                                                       "articulos", "documentos", "grupos"}

    Private Shared ReadOnly TitulosVista() As String = {"Resumen", "Pagos y plazos", "Ventas de sus productos",
                                                        "Inventario", "Artículos y precios", "Documentos", "Grupos"}

    ''' <summary>
    ''' Colors for good and warning values in indicator boxes and in PintarCelda; bad values use the
    ''' theme's danger color.
    ''' </summary>
    Private Shared ReadOnly Verde As Color = Color.FromArgb(21, 128, 61)
    Private Shared ReadOnly Naranja As Color = Color.FromArgb(180, 83, 9)

    ''' <summary>
    ''' Shows only the readable text of the current choice; the key itself lives in provValor and
    ''' changes through the search button or RecargarLista.
    ''' </summary>
    Private ReadOnly txtProv As New TextBox() With {.ReadOnly = True, .TabStop = True}
    Private ReadOnly dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly cboUnidad As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    ''' <summary>
    ''' Holds one checkbox per branch, rebuilt by LlenarSucursales; the checked boxes feed both the
    ''' query string and the subtitle.
    ''' </summary>
    Private ReadOnly pnlSucursales As New FlowLayoutPanel() With {.Dock = DockStyle.Top,
                                                                  .AutoSize = True,
                                                                  .WrapContents = True,
                                                                  .Padding = New Padding(8, 0, 8, 2)}
    ''' <summary>
    ''' Visible only while the drill-down stack has entries, which Consultar sets on every redraw;
    ''' lblRegresar shows the title of the opened sub-view.
    ''' </summary>
    Private ReadOnly pnlRegresar As New Panel() With {.Dock = DockStyle.Top, .Height = 36, .Visible = False}
    Private ReadOnly lblRegresar As New Label() With {.AutoSize = False, .AutoEllipsis = True,
                                                      .TextAlign = ContentAlignment.MiddleLeft}
    Private ReadOnly tabs As New TabControl() With {.Dock = DockStyle.Top, .Height = 26}
    ''' <summary>
    ''' Every view redraws this panel through a new Lienzo, which disposes whatever the previous
    ''' view left in it.
    ''' </summary>
    Private ReadOnly contenido As New Panel() With {.Dock = DockStyle.Fill, .AutoScroll = True}

    ''' <summary>
    ''' Suppliers, groups and branches from the API; Nothing until Arranque succeeds, and Consultar
    ''' returns at once while it is Nothing.
    ''' </summary>
    Private lista As ListaJunta
    ''' <summary>
    ''' Either a supplier key or "g:" followed by a group id; empty when the lists hold nothing to
    ''' choose.
    ''' </summary>
    Private provValor As String = ""
    ''' <summary>
    ''' Supplier key and upper-cased name asked for by the caller; used only once, by Arranque, to
    ''' pick the starting choice.
    ''' </summary>
    Private ReadOnly provPedido As String
    Private ReadOnly nombrePedido As String
    ''' <summary>
    ''' Key of the view being drawn; besides the tab keys it can be "articulo", which only Abrir
    ''' sets.
    ''' </summary>
    Private vistaClave As String = "resumen"
    ''' <summary>
    ''' Parameters of a drilled-in view (channel, type, article); Nothing when a tab is shown at its
    ''' top level.
    ''' </summary>
    Private vista As VistaAbierta
    ''' <summary>
    ''' Snapshots pushed by Abrir and popped by Regresar; cleared whenever the supplier, branches or
    ''' tab change, since saved views would no longer match the filters.
    ''' </summary>
    Private ReadOnly pila As New Stack(Of Paso)()
    ''' <summary>
    ''' True while code changes controls itself; the unit, tab and branch handlers check it so those
    ''' changes don't trigger queries or reset the history.
    ''' </summary>
    Private pintando As Boolean
    ''' <summary>
    ''' Context returned with the last summary query; only its article count is read, for the
    ''' "Artículos comprados" box.
    ''' </summary>
    Private ctx As JuntaProveedorPos.ContextoJuntaDTO
    ''' <summary>
    ''' Type and search filters of the documents view; cleared by IrVista, set by Abrir for
    ''' drill-downs and by the view's own filter bar.
    ''' </summary>
    Private docFamilia As String = ""
    Private docTexto As String = ""
    ''' <summary>
    ''' Id of the group being edited in the groups view; 0 means the editor will create a new group.
    ''' </summary>
    Private grupoId As Integer
    ''' <summary>
    ''' Editor controls recreated by each VistaGrupos draw; once another view is drawn they refer to
    ''' disposed controls, which EditarGrupo checks before use.
    ''' </summary>
    Private txtGNombre, txtGProv, txtGCli, txtGSuc As TextBox
    Private chkGDef As CheckBox
    Private btnGBorrar As Button

    ''' <summary>
    ''' The optional key and name let a caller open the window on a given supplier; the name is
    ''' upper-cased here so Arranque can compare it with upper-cased supplier names.
    ''' </summary>
    Public Sub New(Optional prov As String = "", Optional nombre As String = "")
        provPedido = If(prov, "").Trim()
        nombrePedido = If(nombre, "").Trim().ToUpperInvariant()
        Text = "Análisis de proveedor"
        Width = 1280
        Height = 860
        StartPosition = FormStartPosition.CenterParent
        KeyPreview = True
        Construir()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        ' The fill panel is added first and the filter bar last: docking is applied in reverse
        ' order of addition, so the filter bar ends up topmost, followed by branches, the back bar
        ' and the tabs, with the content filling the rest.
        Controls.Add(contenido)
        Controls.Add(tabs)
        Controls.Add(pnlRegresar)
        Controls.Add(pnlSucursales)

        Dim pnlFiltros As New Panel() With {.Dock = DockStyle.Top, .Height = 44}
        Controls.Add(pnlFiltros)

        pnlFiltros.Controls.Add(New Label() With {.Text = "Proveedor", .Left = 10, .Top = 13, .Width = 62})
        txtProv.SetBounds(74, 9, 300, 26)
        pnlFiltros.Controls.Add(txtProv)
        ' The lambda builds the picker over whatever lista holds at click time, groups included,
        ' so it sees lists reloaded after group edits; the chosen key goes through
        ' ElegirProveedor.
        modBusquedaRapida.AgregarBotonBusquedaClave(Me, txtProv, "Buscar proveedor o grupo (F9)",
            Function() New BuscarProveedorJuntaForm(lista, False),
            Sub(clave, descripcion) ElegirProveedor(clave), Nothing)

        pnlFiltros.Controls.Add(New Label() With {.Text = "Desde", .Left = 414, .Top = 13, .Width = 42})
        dtpDesde.SetBounds(458, 9, 112, 26)
        pnlFiltros.Controls.Add(dtpDesde)

        pnlFiltros.Controls.Add(New Label() With {.Text = "Hasta", .Left = 578, .Top = 13, .Width = 40})
        dtpHasta.SetBounds(620, 9, 112, 26)
        pnlFiltros.Controls.Add(dtpHasta)

        pnlFiltros.Controls.Add(New Label() With {.Text = "Unidad", .Left = 740, .Top = 13, .Width = 48})
        ' Item order must match the indexes read by UnidadClave and Uni and the saved codes kg, bu
        ' and ton.
        cboUnidad.Items.AddRange(New Object() {"Kilos", "Bultos", "Toneladas"})
        cboUnidad.SelectedIndex = 0
        cboUnidad.SetBounds(790, 9, 100, 26)
        pnlFiltros.Controls.Add(cboUnidad)
        ' Changing unit re-queries so every table is converted; the guard skips the change
        ' Arranque makes while restoring the saved unit. The initial selection above runs before
        ' the handler exists.
        AddHandler cboUnidad.SelectedIndexChanged, Sub() If Not pintando Then Consultar()

        Dim btnConsultar As New Button() With {.Text = "Consultar"}
        btnConsultar.SetBounds(900, 6, 92, 31)
        pnlFiltros.Controls.Add(btnConsultar)
        AddHandler btnConsultar.Click, Sub() Consultar()

        Dim btnAnio As New Button() With {.Text = "Este año"}
        btnAnio.SetBounds(998, 6, 80, 31)
        pnlFiltros.Controls.Add(btnAnio)
        AddHandler btnAnio.Click, Sub() Periodo("anio")

        Dim btn12 As New Button() With {.Text = "12 meses"}
        btn12.SetBounds(1082, 6, 80, 31)
        pnlFiltros.Controls.Add(btn12)
        AddHandler btn12.Click, Sub() Periodo("12")

        Dim btnTodo As New Button() With {.Text = "Todo"}
        btnTodo.SetBounds(1166, 6, 60, 31)
        pnlFiltros.Controls.Add(btnTodo)
        AddHandler btnTodo.Click, Sub() Periodo("todo")

        Dim btnRegresar As New Button() With {.Text = "← Regresar"}
        btnRegresar.SetBounds(10, 3, 110, 30)
        AddHandler btnRegresar.Click, Sub() Regresar()
        pnlRegresar.Controls.Add(btnRegresar)
        lblRegresar.SetBounds(130, 3, 1000, 30)
        lblRegresar.Font = TemaVisual.FuenteNegrita
        lblRegresar.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        pnlRegresar.Controls.Add(lblRegresar)

        ' One tab per view key, with the key kept in Tag for the selection handler.
        For i = 0 To ClavesVista.Length - 1
            tabs.TabPages.Add(New TabPage(TitulosVista(i)) With {.Tag = ClavesVista(i)})
        Next
        ' A tab click resets to that view's top level through IrVista; selections made by
        ' SeleccionarPestana are skipped through pintando, otherwise they would wipe the
        ' drill-down that was just opened.
        AddHandler tabs.SelectedIndexChanged, Sub() If Not pintando AndAlso tabs.SelectedTab IsNot Nothing Then _
            IrVista(CStr(tabs.SelectedTab.Tag))

        ' Hands Consultar to the CambiosEnVivo helper as this form's refresh action.
        CambiosEnVivo.Vincular(Me, Sub() Consultar(), Nothing)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        Arranque()
    End Sub

    Private Sub Arranque()
        ' If the lists cannot be loaded, a warning is shown and the method stops with lista still
        ' Nothing, so every later Consultar returns without drawing.
        Try
            lista = ClienteApi.ApiGet(Of ListaJunta)($"{RutaApi}/proveedores")
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        If lista Is Nothing Then lista = New ListaJunta()

        ' Starting choice, in order: the requested key if it is a known supplier; a group listing
        ' that key; a supplier matching the requested name; then the fallbacks below.
        Dim pref = LeerPreferencia()
        Dim elegido As String = ""
        If provPedido <> "" AndAlso lista.Proveedores.Any(Function(p) p.Clave = provPedido) Then
            elegido = provPedido
        ElseIf provPedido <> "" OrElse nombrePedido <> "" Then
            ' When only a name was requested, provPedido is empty, and ClavesDe drops empty
            ' entries, so no group can match on it and the search moves on to names.
            Dim grupo = lista.Grupos.FirstOrDefault(Function(g) ClavesDe(g.Proveedores).Contains(provPedido))
            If grupo IsNot Nothing Then
                elegido = "g:" & CStr(grupo.Id)
            Else
                ' Name match: the exact upper-cased name, or any name starting with the first word
                ' of the request; a request for "NORTE SUR" also accepts a supplier whose name
                ' begins with "NORTE".
                Dim pal1 = If(nombrePedido = "", "", nombrePedido.Split(" "c)(0))
                Dim p = lista.Proveedores.FirstOrDefault(
                    Function(x) If(x.Nombre, "").ToUpperInvariant() = nombrePedido OrElse
                                (pal1 <> "" AndAlso If(x.Nombre, "").ToUpperInvariant().StartsWith(pal1)))
                If p IsNot Nothing Then elegido = p.Clave
            End If
        End If

        ' With nothing matched: the saved choice, only when no key was requested and it still
        ' exists; then the group flagged as default; then the first supplier. An empty list leaves
        ' elegido empty.
        If elegido = "" Then
            Dim grupoPorOmision = lista.Grupos.FirstOrDefault(Function(g) g.PorOmision)
            If provPedido = "" AndAlso pref.Prov <> "" AndAlso ExisteValor(pref.Prov) Then
                elegido = pref.Prov
            ElseIf grupoPorOmision IsNot Nothing Then
                elegido = "g:" & CStr(grupoPorOmision.Id)
            ElseIf lista.Proveedores.Count > 0 Then
                elegido = lista.Proveedores(0).Clave
            End If
        End If
        provValor = elegido
        txtProv.Text = TextoProveedor(elegido)

        ' Restores the saved unit while pintando blocks the combo handler, so only the Consultar
        ' at the end runs; an empty or unknown code keeps Kilos.
        pintando = True
        Dim pos = Array.IndexOf({"kg", "bu", "ton"}, pref.Unidad)
        If pos >= 0 Then cboUnidad.SelectedIndex = pos
        pintando = False

        ' The starting period is the current year up to today.
        dtpHasta.Value = Date.Today
        dtpDesde.Value = New Date(Date.Today.Year, 1, 1)
        ' A group's own branch list wins; otherwise saved branches are reused only when they were
        ' saved for this same choice; Nothing checks every branch.
        LlenarSucursales(If(SucursalesDelGrupo(), If(pref.Prov = elegido, pref.Sucursales, Nothing)))
        Consultar()
    End Sub

    ''' <summary>
    ''' Tells whether a value still names a loaded group ("g:" plus id) or supplier key; requires
    ''' lista to be loaded.
    ''' </summary>
    Private Function ExisteValor(v As String) As Boolean
        If v.StartsWith("g:") Then Return lista.Grupos.Any(Function(g) "g:" & CStr(g.Id) = v)
        Return lista.Proveedores.Any(Function(p) p.Clave = v)
    End Function

    ''' <summary>
    ''' Groups read as their name plus "(grupo)", suppliers as name and key (the key twice when
    ''' there is no name); a value not found in the lists is shown as it is.
    ''' </summary>
    Private Function TextoProveedor(v As String) As String
        If String.IsNullOrEmpty(v) Then Return ""
        If v.StartsWith("g:") Then
            Dim g = lista.Grupos.FirstOrDefault(Function(x) "g:" & CStr(x.Id) = v)
            Return If(g Is Nothing, v, g.Nombre & "  (grupo)")
        End If
        Dim p2 = lista.Proveedores.FirstOrDefault(Function(x) x.Clave = v)
        Return If(p2 Is Nothing, v, If(String.IsNullOrEmpty(p2.Nombre), p2.Clave, p2.Nombre) & " · " & p2.Clave)
    End Function

    ''' <summary>
    ''' Empty values from a cancelled search are ignored. The drill-down history is dropped, and if
    ''' a sub-view was open the redraw falls back to the selected tab's key, because sub-views such
    ''' as an article card belong to the previous supplier. Branches go back to the group's defaults
    ''' or to all.
    ''' </summary>
    Private Sub ElegirProveedor(nuevoValor As String)
        If String.IsNullOrEmpty(nuevoValor) Then Return
        provValor = nuevoValor
        txtProv.Text = TextoProveedor(nuevoValor)
        pila.Clear()
        If vista IsNot Nothing Then
            vista = Nothing
            vistaClave = If(tabs.SelectedTab IsNot Nothing, CStr(tabs.SelectedTab.Tag), "resumen")
        End If
        LlenarSucursales(SucursalesDelGrupo())
        Consultar()
    End Sub

    ''' <summary>
    ''' Returns Nothing for a single supplier, an unknown group or a group without branches;
    ''' LlenarSucursales then checks every box.
    ''' </summary>
    Private Function SucursalesDelGrupo() As List(Of String)
        If Not provValor.StartsWith("g:") Then Return Nothing
        Dim gr = lista.Grupos.FirstOrDefault(Function(x) "g:" & CStr(x.Id) = provValor)
        If gr Is Nothing OrElse String.IsNullOrWhiteSpace(gr.Sucursales) Then Return Nothing
        Return ClavesDe(gr.Sucursales)
    End Function

    ''' <summary>
    ''' Rebuilds the branch boxes under pintando so setting Checked doesn't query, with Finally
    ''' clearing the flag even on failure. Nothing and an empty list both mean every box checked.
    ''' The controls are copied to a list before removal because removing while enumerating the live
    ''' collection would skip items.
    ''' </summary>
    Private Sub LlenarSucursales(marcadas As List(Of String))
        pintando = True
        Try
            For Each c In pnlSucursales.Controls.Cast(Of Control)().ToList()
                pnlSucursales.Controls.Remove(c)
                c.Dispose()
            Next
            pnlSucursales.Controls.Add(New Label() With {.Text = "Sucursales:", .AutoSize = True,
                                                         .ForeColor = TemaVisual.TextoSuave,
                                                         .Margin = New Padding(3, 6, 6, 3)})
            For Each suc In lista.Sucursales
                Dim chk As New CheckBox() With {.Text = suc.Nombre, .Tag = suc.Clave, .AutoSize = True,
                                                .Checked = (marcadas Is Nothing OrElse marcadas.Count = 0 OrElse
                                                            marcadas.Contains(suc.Clave))}
                TemaVisual.EstilarCheckBox(chk)
                ' A user toggle clears the history, since saved views were drawn for another set
                ' of branches, then re-queries.
                AddHandler chk.CheckedChanged, Sub()
                                                   If Not pintando Then
                                                       pila.Clear()
                                                       Consultar()
                                                   End If
                                               End Sub
                pnlSucursales.Controls.Add(chk)
            Next
        Finally
            pintando = False
        End Try
    End Sub

    ''' <summary>
    ''' Branch keys come from each box's Tag, in panel order.
    ''' </summary>
    Private Function SucursalesMarcadas() As List(Of String)
        Return pnlSucursales.Controls.OfType(Of CheckBox)().Where(Function(c) c.Checked).Select(Function(c) CStr(c.Tag)).ToList()
    End Function

    Private Sub Periodo(p As String)
        Dim hoy = Date.Today
        dtpHasta.Value = hoy
        dtpDesde.Value = If(p = "anio", New Date(hoy.Year, 1, 1),
                            If(p = "12", hoy.AddMonths(-12), New Date(hoy.Year - 2, 1, 1)))
        Consultar()
    End Sub

    ''' <summary>
    ''' Builds "&lt;base&gt;/&lt;nombre&gt;?query" with supplier, checked branches and dates, then
    ''' adds the extra name/value pairs in order, each replacing a same-named default. Parameters
    ''' with empty values are left out, so an empty docFamilia sends no familia and no checked
    ''' branch sends no sucursales.
    ''' </summary>
    Private Function Ruta(nombre As String, ParamArray extra As String()) As String
        Dim qs As New List(Of KeyValuePair(Of String, String)) From {
            New KeyValuePair(Of String, String)("prov", provValor),
            New KeyValuePair(Of String, String)("sucursales", String.Join(",", SucursalesMarcadas())),
            New KeyValuePair(Of String, String)("desde", dtpDesde.Value.ToString("yyyy-MM-dd", Inv)),
            New KeyValuePair(Of String, String)("hasta", dtpHasta.Value.ToString("yyyy-MM-dd", Inv))}
        ' Only complete pairs count: with three extra strings the loop runs once and the third is
        ' ignored.
        For i = 0 To extra.Length - 2 Step 2
            Dim k = extra(i), v = extra(i + 1)
            qs.RemoveAll(Function(x) x.Key = k)
            qs.Add(New KeyValuePair(Of String, String)(k, v))
        Next
        ' Values are URL-escaped, so search text with spaces, commas or ampersands reaches the API
        ' intact.
        Dim query = String.Join("&", qs.Where(Function(x) Not String.IsNullOrEmpty(x.Value)) _
            .Select(Function(x) x.Key & "=" & Uri.EscapeDataString(x.Value)))
        Return $"{RutaApi}/{nombre}?{query}"
    End Function

    ''' <summary>
    ''' Builds the subtitle used by printed and exported grids and by the document dialog. Branch
    ''' keys appear only when at least one box is unchecked; the documents view also shows its type
    ''' and search filters.
    ''' </summary>
    Private Function Subtitulo() As String
        Dim txt = TextoProveedor(provValor) & " · del " & FormatoPos.Fecha(dtpDesde.Value.Date) & " al " &
                  FormatoPos.Fecha(dtpHasta.Value.Date)
        Dim marcadas = SucursalesMarcadas()
        If marcadas.Count < pnlSucursales.Controls.OfType(Of CheckBox)().Count() Then
            txt &= " · sucursales " & String.Join(", ", marcadas)
        End If
        txt &= " · unidad " & Uni()
        If Not vista Is Nothing AndAlso Not String.IsNullOrEmpty(vista.Titulo) Then txt &= " · " & vista.Titulo
        If vistaClave = "documentos" Then
            If docFamilia <> "" Then txt &= " · tipo " & docFamilia
            If docTexto <> "" Then txt &= " · busca """ & docTexto & """"
        End If
        Return txt
    End Function

    ''' <summary>
    ''' Per-user file under the local application data folder with three lines: supplier value, unit
    ''' code, and comma-separated branch keys.
    ''' </summary>
    Private Shared ReadOnly Property ArchivoPreferencia As String
        Get
            Return IO.Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                "TELTAREL", "junta-proveedor.txt")
        End Get
    End Property

    ''' <summary>
    ''' Contents of that file; every field stays empty when the file is missing or short.
    ''' </summary>
    Friend Class Preferencia
        Public Prov As String = ""
        Public Unidad As String = ""
        Public Sucursales As New List(Of String)()
    End Class

    ''' <summary>
    ''' Parameters of a drilled-in view: Clave picks the drawing method; Desde and Hasta, when set,
    ''' replace the date filters on opening; Canal, Familia and Articulo narrow the query of the
    ''' ventas, documentos and articulo views.
    ''' </summary>
    Friend Class VistaAbierta
        Public Clave As String = ""
        Public Titulo As String = ""
        Public Canal As String = ""
        Public Familia As String = ""
        Public Articulo As String = ""
        Public Desde As Date?
        Public Hasta As Date?
    End Class

    ''' <summary>
    ''' Snapshot of everything Abrir replaces, so Regresar can restore the view, dates, back title
    ''' and document filters together.
    ''' </summary>
    Friend Class Paso
        Public Clave As String
        Public Vista As VistaAbierta
        Public Desde As Date
        Public Hasta As Date
        Public Titulo As String
        Public DocFamilia As String
        Public DocTexto As String
    End Class

    ''' <summary>
    ''' Missing lines keep their defaults, and any read error is swallowed, returning what was read
    ''' up to that point.
    ''' </summary>
    Private Shared Function LeerPreferencia() As Preferencia
        Dim p As New Preferencia()
        Try
            If Not IO.File.Exists(ArchivoPreferencia) Then Return p
            Dim l = IO.File.ReadAllLines(ArchivoPreferencia)
            If l.Length > 0 Then p.Prov = l(0).Trim()
            If l.Length > 1 Then p.Unidad = l(1).Trim()
            If l.Length > 2 Then p.Sucursales = ClavesDe(l(2))
        Catch
        End Try
        Return p
    End Function

    ''' <summary>
    ''' Runs at the start of each Consultar so the file mirrors the last query; the folder is
    ''' created first, and failures are ignored so a write problem never blocks a query.
    ''' </summary>
    Private Sub GuardarPreferencia()
        Try
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(ArchivoPreferencia))
            IO.File.WriteAllLines(ArchivoPreferencia,
                                  {provValor, UnidadClave(), String.Join(",", SucursalesMarcadas())})
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Top-level entry for a tab: clears the sub-view, history, document filters and back title
    ''' before drawing.
    ''' </summary>
    Private Sub IrVista(clave As String)
        vistaClave = clave
        vista = Nothing
        pila.Clear()
        docFamilia = ""
        docTexto = ""
        lblRegresar.Text = ""
        Consultar()
    End Sub

    ''' <summary>
    ''' Moves the tab strip to match a view without firing IrVista; a key with no tab, such as
    ''' "articulo", leaves the strip unchanged.
    ''' </summary>
    Private Sub SeleccionarPestana(clave As String)
        Dim i = Array.IndexOf(ClavesVista, clave)
        If i >= 0 AndAlso tabs.SelectedIndex <> i Then
            pintando = True
            Try
                tabs.SelectedIndex = i
            Finally
                pintando = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Pushes the whole current state before applying the sub-view, so a single Regresar restores
    ''' it. Dates are replaced only when the sub-view carries Desde; a documents sub-view presets
    ''' the type and clears the search text.
    ''' </summary>
    Private Sub Abrir(v As VistaAbierta)
        pila.Push(New Paso() With {.Clave = vistaClave, .Vista = vista, .Desde = dtpDesde.Value,
                                   .Hasta = dtpHasta.Value, .Titulo = lblRegresar.Text,
                                   .DocFamilia = docFamilia, .DocTexto = docTexto})
        vistaClave = v.Clave
        vista = v
        lblRegresar.Text = v.Titulo
        If v.Desde.HasValue Then
            dtpDesde.Value = v.Desde.Value
            dtpHasta.Value = v.Hasta.Value
        End If
        If v.Clave = "documentos" Then
            docFamilia = v.Familia
            docTexto = ""
        End If
        SeleccionarPestana(v.Clave)
        Consultar()
    End Sub

    ''' <summary>
    ''' Restores everything Abrir saved, dates included; does nothing on an empty stack.
    ''' </summary>
    Private Sub Regresar()
        If pila.Count = 0 Then Return
        Dim p = pila.Pop()
        vistaClave = p.Clave
        vista = p.Vista
        dtpDesde.Value = p.Desde
        dtpHasta.Value = p.Hasta
        lblRegresar.Text = p.Titulo
        docFamilia = p.DocFamilia
        docTexto = p.DocTexto
        SeleccionarPestana(p.Clave)
        Consultar()
    End Sub

    ''' <summary>
    ''' Expects a "yyyy-MM" period: the first four characters give the year and characters 6–7 the
    ''' month. The documents sub-view covers the whole month, from its first day to the day before
    ''' the next month starts, so a February ends on its 28th or 29th.
    ''' </summary>
    Private Sub VerMes(mes As String, familia As String)
        If String.IsNullOrEmpty(mes) OrElse mes.Length < 7 Then Return
        Dim d As New Date(CInt(mes.Substring(0, 4)), CInt(mes.Substring(5, 2)), 1)
        Abrir(New VistaAbierta() With {.Clave = "documentos", .Titulo = familia & " · " & MesLargo(mes),
                                       .Familia = familia, .Desde = d, .Hasta = d.AddMonths(1).AddDays(-1)})
    End Sub

    ''' <summary>
    ''' Opens the article card as a sub-view; the title falls back to the key when there is no name.
    ''' </summary>
    Private Sub VerArticulo(clave As String, nombre As String)
        If String.IsNullOrEmpty(clave) Then Return
        Abrir(New VistaAbierta() With {.Clave = "articulo",
                                       .Titulo = If(String.IsNullOrEmpty(nombre), clave, nombre),
                                       .Articulo = clave})
    End Sub

    ''' <summary>
    ''' Modal detail dialog; Using disposes it once it closes.
    ''' </summary>
    Private Sub VerDocumento(llave As String)
        If String.IsNullOrEmpty(llave) Then Return
        Using dlg As New DocumentoJuntaDialog(Me, llave)
            dlg.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Single redraw entry point for every filter and view change.
    ''' </summary>
    Private Sub Consultar()
        If lista Is Nothing Then Return
        GuardarPreferencia()
        pnlRegresar.Visible = pila.Count > 0
        Cursor = Cursors.WaitCursor
        Try
            ' A key not listed here draws nothing and leaves the panel as it was.
            Select Case vistaClave
                Case "resumen" : VistaResumen()
                Case "pagos" : VistaPagos()
                Case "ventas" : VistaVentas()
                Case "inventario" : VistaInventario()
                Case "articulos" : VistaArticulos()
                Case "articulo" : VistaArticulo()
                Case "documentos" : VistaDocumentos()
                Case "grupos" : VistaGrupos()
            End Select
        Catch ex As Exception
            ' On any error, a fresh Lienzo clears the panel and shows the message in the danger
            ' color, and a message box repeats it; Finally always restores the cursor.
            Dim lz0 As New Lienzo(contenido, Me, AddressOf Subtitulo)
            lz0.Nota("No se pudo consultar: " & ex.Message, TemaVisual.Peligro)
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Missing values show a dash; 1234.5 with dec 1 gives "1,234.5", and the default of 0 decimals
    ''' rounds to a whole number.
    ''' </summary>
    Private Shared Function Num(v As Decimal?, Optional dec As Integer = 0) As String
        If Not v.HasValue Then Return "—"
        Return v.Value.ToString("N" & dec, Inv)
    End Function

    Private Shared Function NumEnt(v As Integer?) As String
        If Not v.HasValue Then Return "—"
        Return Num(v.Value, 0)
    End Function

    ''' <summary>
    ''' Puts the sign before the dollar sign: -1234.5 gives "-$1,234.50".
    ''' </summary>
    Private Shared Function Dinero(v As Decimal?) As String
        If Not v.HasValue Then Return "—"
        Return If(v.Value < 0, "-", "") & "$" & Math.Abs(v.Value).ToString("N2", Inv)
    End Function

    ''' <summary>
    ''' Code stored in the preference file and used to choose conversions; index 0, or anything
    ''' unexpected, means kilos.
    ''' </summary>
    Private Function UnidadClave() As String
        Select Case cboUnidad.SelectedIndex
            Case 1 : Return "bu"
            Case 2 : Return "ton"
            Case Else : Return "kg"
        End Select
    End Function

    ''' <summary>
    ''' Label used in column titles and box text; FormatoDe matches on these spellings in lower
    ''' case, "(kg)", "(bultos)" and "(ton)".
    ''' </summary>
    Private Function Uni() As String
        Select Case cboUnidad.SelectedIndex
            Case 1 : Return "Bultos"
            Case 2 : Return "Ton"
            Case Else : Return "Kg"
        End Select
    End Function

    ''' <summary>
    ''' Kilos and bundles pass through as given; tons come from kilos, rounded to two decimals:
    ''' 1,250 kg gives 1.25. Missing kilos give Nothing in tons.
    ''' </summary>
    Private Function Cant(kg As Decimal?, bu As Decimal?) As Decimal?
        Select Case UnidadClave()
            Case "kg" : Return kg
            Case "bu" : Return bu
        End Select
        If Not kg.HasValue Then Return Nothing
        Return Math.Round(kg.Value / 1000D, 2)
    End Function

    ''' <summary>
    ''' Two decimals for tons, whole numbers for kilos and bundles.
    ''' </summary>
    Private Function CantTxt(v As Decimal?) As String
        Return Num(v, If(UnidadClave() = "ton", 2, 0))
    End Function

    ''' <summary>
    ''' Percent change against the previous year: 120 against 100 gives " · ▲ 20.0% vs año ant.", 80
    ''' against 100 gives "▼ 20.0%", and a zero previous value gives an empty string.
    ''' </summary>
    Private Shared Function VsAnterior(a As Decimal, b As Decimal) As String
        If b = 0D Then Return ""
        Dim p = (a - b) / b * 100D
        Return " · " & If(p >= 0D, "▲ ", "▼ ") & Math.Abs(p).ToString("N1", Inv) & "% vs año ant."
    End Function

    ''' <summary>
    ''' Turns "yyyy-MM" into the short month name and the year, so month 03 becomes "Mar" followed
    ''' by its year; shorter text is returned unchanged and Nothing as "".
    ''' </summary>
    Private Shared Function MesLargo(p As String) As String
        If p Is Nothing OrElse p.Length < 7 Then Return If(p, "")
        Return Meses(CInt(p.Substring(5, 2)) - 1) & " " & p.Substring(0, 4)
    End Function

    ''' <summary>
    ''' Splits on commas, trims, drops blanks and repeats while keeping first order: " 7, 9,,7 "
    ''' gives 7 and 9.
    ''' </summary>
    Private Shared Function ClavesDe(s As String) As List(Of String)
        If String.IsNullOrWhiteSpace(s) Then Return New List(Of String)()
        Return s.Split(","c).Select(Function(x) x.Trim()).Where(Function(x) x <> "").Distinct().ToList()
    End Function

    ''' <summary>
    ''' A missing payload becomes an empty table, so Tarjeta shows its "nothing to show" note.
    ''' </summary>
    Private Shared Function Tabla(dto As DataTableJsonDTO) As DataTable
        If dto Is Nothing Then Return New DataTable()
        Return DataTableJson.DeJson(dto)
    End Function

    ''' <summary>
    ''' Returns a copy sorted newest first on the column; brackets let names with spaces sort, and a
    ''' missing column or table returns the input untouched.
    ''' </summary>
    Private Shared Function Recientes(dt As DataTable, columna As String) As DataTable
        If dt Is Nothing OrElse Not dt.Columns.Contains(columna) Then Return dt
        Return New DataView(dt) With {.Sort = "[" & columna & "] DESC"}.ToTable()
    End Function

    ''' <summary>
    ''' Reads a cell as invariant text, giving "" for a missing row, a missing column or a database
    ''' null, so row actions can test with "".
    ''' </summary>
    Private Shared Function Valor(f As DataRow, columna As String) As String
        If f Is Nothing OrElse Not f.Table.Columns.Contains(columna) OrElse IsDBNull(f(columna)) Then Return ""
        Return Convert.ToString(f(columna), Inv)
    End Function

    ''' <summary>
    ''' Replaces the kilos and bundles columns, plus any names in otras, with one decimal column
    ''' titled like "cantidad (Kg)" that holds Cant for the chosen unit. It goes just before
    ''' antesDe, or last if that column is absent. With columns articulo, kg, bultos, venta and unit
    ''' Ton, the result is articulo, "cantidad (Ton)", venta, and 1,250 kg shows 1.25.
    ''' </summary>
    Private Function ConUnidad(dt As DataTable, kg As String, bu As String, titulo As String,
                               antesDe As String, ParamArray otras As String()) As DataTable
        Dim ocultar As New HashSet(Of String)(otras)
        ocultar.Add(kg)
        ocultar.Add(bu)
        Dim visibles = dt.Columns.Cast(Of DataColumn)().Where(Function(c) Not ocultar.Contains(c.ColumnName)).ToList()
        Dim posUnidad = visibles.FindIndex(Function(c) c.ColumnName = antesDe)
        If posUnidad < 0 Then posUnidad = visibles.Count

        Dim r As New DataTable()
        ' Runs one step past the last visible column so the unit column can still be added when
        ' its position equals the column count.
        For i = 0 To visibles.Count
            If i = posUnidad Then r.Columns.Add(titulo & " (" & Uni() & ")", GetType(Decimal))
            If i < visibles.Count Then r.Columns.Add(visibles(i).ColumnName, visibles(i).DataType)
        Next

        Dim tieneKg = dt.Columns.Contains(kg)
        Dim tieneBu = dt.Columns.Contains(bu)
        For Each f As DataRow In dt.Rows
            Dim vals As New List(Of Object)()
            For Each c In visibles
                vals.Add(f(c))
            Next
            ' A missing column or null cell gives Nothing, which Cant passes on as an empty cell.
            Dim k = If(tieneKg AndAlso Not IsDBNull(f(kg)), CType(Convert.ToDecimal(f(kg)), Decimal?), Nothing)
            Dim b = If(tieneBu AndAlso Not IsDBNull(f(bu)), CType(Convert.ToDecimal(f(bu)), Decimal?), Nothing)
            Dim c2 = Cant(k, b)
            ' Inserted at the same position as its header so each value lines up with its column.
            vals.Insert(posUnidad, If(c2.HasValue, CType(c2.Value, Object), DBNull.Value))
            r.Rows.Add(vals.ToArray())
        Next
        Return r
    End Function

    ''' <summary>
    ''' Sales tables show one quantity column, in the chosen unit, before "venta".
    ''' </summary>
    Private Function TablaVentas(dto As DataTableJsonDTO) As DataTable
        Return ConUnidad(Tabla(dto), "kg", "bultos", "cantidad", "venta")
    End Function

    ''' <summary>
    ''' Two passes: stock goes before "valor", then daily sales before "cobertura_dias"; the second
    ''' pass works on the output of the first.
    ''' </summary>
    Private Function UnidadInv(dt As DataTable) As DataTable
        Dim r = ConUnidad(dt, "kg", "bultos", "existencia", "valor")
        Return ConUnidad(r, "venta_diaria_kg", "venta_diaria_bultos", "venta diaria", "cobertura_dias")
    End Function

    ''' <summary>
    ''' Also hides any original "cantidad" and "unidad" columns, then keeps only the price matching
    ''' the unit; "bu" maps to precio_bulto, so with Bultos that column survives, renamed "precio
    ''' por Bultos".
    ''' </summary>
    Private Function UnidadArt(dt As DataTable) As DataTable
        Dim r = ConUnidad(dt, "kg", "bultos", "cantidad", "importe", "cantidad", "unidad")
        Dim de = "precio_" & If(UnidadClave() = "bu", "bulto", UnidadClave())
        For Each c In {"precio_kg", "precio_bulto", "precio_ton"}
            If c <> de AndAlso r.Columns.Contains(c) Then r.Columns.Remove(c)
        Next
        If r.Columns.Contains(de) Then r.Columns(de).ColumnName = "precio por " & Uni()
        Return r
    End Function

    ''' <summary>
    ''' Adds a share column right after the source column. Only positive values count toward the
    ''' total, and negative rows get 0: 300, 100 and −50 give a total of 400 and shares 75.0, 25.0
    ''' and 0.0. A zero total gives 0 everywhere. The same table is changed and returned.
    ''' </summary>
    Private Shared Function ConParticipacion(dt As DataTable, columna As String) As DataTable
        If Not dt.Columns.Contains(columna) Then Return dt
        Dim total = dt.Rows.Cast(Of DataRow)().Sum(Function(f) If(IsDBNull(f(columna)), 0D, Math.Max(0D, Convert.ToDecimal(f(columna)))))
        Dim c As DataColumn = dt.Columns.Add("participación %", GetType(Decimal))
        c.SetOrdinal(dt.Columns(columna).Ordinal + 1)
        For Each f As DataRow In dt.Rows
            Dim val As Decimal = If(IsDBNull(f(columna)), 0D, Convert.ToDecimal(f(columna)))
            f(c) = If(total = 0D, 0D, Math.Round(Math.Max(0D, val) / total * 100D, 1))
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Headers get friendly text, but column Names stay raw, so hidden lists and PintarCelda still
    ''' match them. Numeric columns are right-aligned with a format from FormatoDe. Each call adds
    ''' another CellFormatting handler, so a grid should pass through once.
    ''' </summary>
    Private Shared Sub Formatear(grid As DataGridView, ocultas As IEnumerable(Of String))
        Dim ocu As New HashSet(Of String)(If(ocultas, Enumerable.Empty(Of String)()))
        For Each c As DataGridViewColumn In grid.Columns
            Dim nombre = c.Name
            c.HeaderText = Encabezado(nombre)
            c.SortMode = DataGridViewColumnSortMode.Automatic
            If ocu.Contains(nombre) Then c.Visible = False
            Dim tipo = c.ValueType
            If tipo IsNot Nothing Then
                Dim esEntero = tipo Is GetType(Integer) OrElse tipo Is GetType(Long) OrElse tipo Is GetType(Short)
                Dim esDecimal = tipo Is GetType(Decimal) OrElse tipo Is GetType(Double) OrElse tipo Is GetType(Single)
                If esEntero OrElse esDecimal Then
                    c.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    c.DefaultCellStyle.FormatProvider = Inv
                    c.DefaultCellStyle.Format = FormatoDe(nombre, esEntero)
                End If
            End If
        Next
        AddHandler grid.CellFormatting, AddressOf PintarCelda
    End Sub

    ''' <summary>
    ''' Checks run in order: integer types always N0; then percent names N1, coverage N0, days N1,
    ''' daily sales (three decimals in tons), quantities ("(ton)" N2, "(kg)" or "(bultos)" N0, raw
    ''' kg or bultos up to two decimals), and N2 for everything else.
    ''' </summary>
    Private Shared Function FormatoDe(nombre As String, esEntero As Boolean) As String
        Dim n = nombre.ToLowerInvariant()
        If esEntero Then Return "N0"
        If n.Contains("pct") OrElse n.Contains("%") Then Return "N1"
        If n.StartsWith("cobertura") Then Return "N0"
        If n.StartsWith("dias") Then Return "N1"
        If n.StartsWith("venta diaria") OrElse n.StartsWith("venta_diaria") Then Return If(n.EndsWith("(ton)"), "N3", "#,##0.##")
        If n.StartsWith("cantidad") OrElse n.StartsWith("existencia") OrElse n = "kg" OrElse n = "bultos" Then
            If n.EndsWith("(ton)") Then Return "N2"
            If n.EndsWith("(kg)") OrElse n.EndsWith("(bultos)") Then Return "N0"
            Return "#,##0.##"
        End If
        Return "N2"
    End Function

    ''' <summary>
    ''' Underscores become spaces, a trailing " pct" becomes " %", and the first letter is
    ''' capitalized: "margen_pct" gives "Margen %".
    ''' </summary>
    Private Shared Function Encabezado(nombre As String) As String
        Dim s = nombre.Replace("_", " ")
        If s.EndsWith(" pct") Then s = s.Substring(0, s.Length - 4) & " %"
        If s.Length > 0 Then s = Char.ToUpper(s(0)) & s.Substring(1)
        Return s
    End Function

    ''' <summary>
    ''' Styles four columns by Name. Margin below 10 is red, otherwise green. Coverage below 15 days
    ''' is red, above 120 orange, otherwise green, with " días" appended. Variations get ▲ or ▼ with
    ''' the sign color. Values are parsed from invariant text, so any numeric type works.
    ''' </summary>
    Private Shared Sub PintarCelda(sender As Object, e As DataGridViewCellFormattingEventArgs)
        Dim grid = DirectCast(sender, DataGridView)
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 OrElse e.Value Is Nothing OrElse IsDBNull(e.Value) Then Return
        Dim col = grid.Columns(e.ColumnIndex).Name
        If col <> "variacion_pct" AndAlso col <> "Variación %" AndAlso col <> "margen_pct" AndAlso
           col <> "cobertura_dias" Then Return
        Dim v As Decimal
        If Not Decimal.TryParse(Convert.ToString(e.Value, Inv), Globalization.NumberStyles.Any, Inv, v) Then Return
        If col = "margen_pct" Then
            e.Value = v.ToString("N1", Inv) & "%"
            e.CellStyle.ForeColor = If(v < 10D, TemaVisual.Peligro, Verde)
        ElseIf col = "cobertura_dias" Then
            e.Value = v.ToString("N0", Inv) & " días"
            e.CellStyle.ForeColor = If(v < 15D, TemaVisual.Peligro, If(v > 120D, Naranja, Verde))
        Else
            e.Value = (If(v >= 0D, "▲ ", "▼ ")) & Math.Abs(v).ToString("N1", Inv) & "%"
            e.CellStyle.ForeColor = If(v >= 0D, Verde, TemaVisual.Peligro)
        End If
        e.CellStyle.Font = TemaVisual.FuenteNegrita
        ' Marks the value as final so the grid doesn't apply the column's format string to this
        ' text.
        e.FormattingApplied = True
    End Sub

    ''' <summary>
    ''' Clase "danger", "warn" or "ok" picks the value color in Lienzo.Kpis; any other text keeps
    ''' the normal color.
    ''' </summary>
    Friend Class Kpi
        Public Titulo As String
        Public Valor As String
        Public Nota As String
        Public Clase As String
    End Class

    ''' <summary>
    ''' Shape of the API's supplier list; groups are matched by id and suppliers by key throughout
    ''' the form.
    ''' </summary>
    Friend Class ListaJunta
        Public Property Proveedores As New List(Of ProveedorJuntaDTO)()
        Public Property Grupos As New List(Of JuntaProveedorPos.GrupoJuntaDTO)()
        Public Property Sucursales As New List(Of SucursalJuntaDTO)()
    End Class

    ''' <summary>
    ''' Nothing in note or class is turned into "", so Lienzo.Kpis can compare them directly.
    ''' </summary>
    Private Shared Function Indicador(titulo As String, valorTxt As String, Optional nota As String = "",
                                      Optional clase As String = "") As Kpi
        Return New Kpi With {.Titulo = titulo, .Valor = valorTxt, .Nota = If(nota, ""), .Clase = If(clase, "")}
    End Function

    ''' <summary>
    ''' Each call clears the content panel for a new view.
    ''' </summary>
    Private Function NuevoLienzo() As Lienzo
        Return New Lienzo(contenido, Me, AddressOf Subtitulo)
    End Function

    Private Sub VistaResumen()
        ' Keeps the context for later reads; comparisons against the previous year appear only
        ' when Anterior is returned.
        Dim r = ClienteApi.ApiGet(Of JuntaProveedorPos.ResumenJuntaDTO)(Ruta("resumen"))
        ctx = r.Contexto
        Dim act = r.Actual
        Dim ant = r.Anterior
        Dim lz = NuevoLienzo()
        ' The volume box shows the chosen unit as its figure and always tons and bundles in its
        ' note; a balance above one unit is colored as a warning.
        lz.Kpis(New Kpi() {
            Indicador("Compras", Dinero(act.Compras.Importe),
                      Num(act.Compras.Documentos) & " documentos" &
                      If(ant Is Nothing, "", VsAnterior(act.Compras.Importe, ant.Compras.Importe))),
            Indicador("Volumen comprado", CantTxt(Cant(act.Kg, act.Bultos)) & " " & Uni(),
                      Num(act.Kg / 1000D, 1) & " t · " & Num(act.Bultos) & " bultos" &
                      If(ant Is Nothing, "", VsAnterior(act.Kg, ant.Kg))),
            Indicador("Pagos al proveedor", Dinero(act.Pagos.Importe),
                      Num(act.Pagos.Documentos) & " pagos" &
                      If(ant Is Nothing, "", VsAnterior(act.Pagos.Importe, ant.Pagos.Importe))),
            Indicador("Saldo calculado", Dinero(act.SaldoCalculado),
                      "compras − devoluciones − pagos · positivo = se le debe",
                      If(act.SaldoCalculado > 1D, "warn", "")),
            Indicador("Ventas al proveedor", Dinero(act.VentasAlProveedor.Importe),
                      Num(act.VentasAlProveedor.Documentos) & " remisiones · cobros " &
                      Dinero(act.CobrosAlProveedor.Importe)),
            Indicador("Artículos comprados", Num(act.Articulos),
                      "de " & Num(If(ctx Is Nothing, 0, ctx.Articulos)) & " del proveedor"),
            Indicador("Órdenes (compra y entrada)", Num(act.Ordenes.Documentos),
                      Dinero(act.Ordenes.Importe) & " en proceso")})

        ' The month table appears only when the API returns it; otherwise a note asks for dates. A
        ' cut-off day adds a title suffix saying both years stop at the same day of that month.
        If r.ComprasPorMes IsNot Nothing Then
            Dim titulo = "Compras mes a mes: " & CStr(r.AnoActual) & " contra " & CStr(r.AnoAnterior) &
                         If(r.CorteDia > 0, " (" & Meses(r.CorteMes - 1) & " cortado al día " & CStr(r.CorteDia) &
                                            " en los dos años)", "")
            Dim dtMeses = Tabla(r.ComprasPorMes)
            Dim gridMeses = lz.Tarjeta(titulo, dtMeses, "doble clic en un mes para ver sus compras",
                                       Sub(f As DataRow)
                                           ' Only rows with a period and current purchases open a
                                           ' month; other rows ignore double clicks.
                                           If Valor(f, "periodo") <> "" AndAlso Valor(f, "compras_actual") <> "" Then
                                               VerMes(Valor(f, "periodo"), "Compras")
                                           End If
                                       End Sub, Nothing, 520, "gridComprasMes")
            ' Rows without a period are counted and passed to ConteoGrid.FijarRenglonesExtra with
            ' the grid.
            ConteoGrid.FijarRenglonesExtra(gridMeses, dtMeses.Rows.Cast(Of DataRow)().Count(Function(x) Valor(x, "periodo") = ""))
        Else
            lz.Nota("Pon Desde y Hasta para comparar contra el año anterior.")
        End If

        ' Concept-by-concept comparison: 150 against 120 gives a difference of 30 and 25.0%, and a
        ' zero previous value leaves the percent empty. The column name "Variación %" is one of
        ' those PintarCelda colors.
        If ant IsNot Nothing Then
            Dim comp As New DataTable()
            comp.Columns.Add("Concepto", GetType(String))
            comp.Columns.Add("Este periodo", GetType(Decimal))
            comp.Columns.Add("Año anterior", GetType(Decimal))
            comp.Columns.Add("Diferencia", GetType(Decimal))
            comp.Columns.Add("Variación %", GetType(Decimal))
            Dim agregar = Sub(c As String, x As Decimal, y As Decimal)
                              comp.Rows.Add(c, x, y, x - y,
                                            If(y = 0D, DBNull.Value, CObj(Math.Round((x - y) / y * 100D, 1))))
                          End Sub
            agregar("Compras", act.Compras.Importe, ant.Compras.Importe)
            agregar("Volumen comprado (Kg)", act.Kg, ant.Kg)
            agregar("Pagos", act.Pagos.Importe, ant.Pagos.Importe)
            agregar("Ventas al proveedor", act.VentasAlProveedor.Importe, ant.VentasAlProveedor.Importe)
            agregar("Cobros al proveedor", act.CobrosAlProveedor.Importe, ant.CobrosAlProveedor.Importe)
            ' The previous range appears in the title only when both ends are known.
            Dim rango = If(Not ant.Desde.HasValue OrElse Not ant.Hasta.HasValue, "",
                           " (" & FormatoPos.Fecha(ant.Desde.Value) & " a " & FormatoPos.Fecha(ant.Hasta.Value) & ")")
            lz.Tarjeta("Comparativo contra el mismo periodo del año anterior" & rango, comp, "", Nothing, Nothing,
                       380, "gridComparativo")
        End If
        lz.Nota("Compras = documentos de compra a crédito y aplicaciones de orden de entrada; las órdenes van aparte para no duplicar. Cancelados excluidos. Volumen en kilos y bultos según la unidad de cada artículo.")
    End Sub

    Private Sub VistaPagos()
        Dim r = ClienteApi.ApiGet(Of JuntaProveedorPos.PagosJuntaDTO)(Ruta("pagos"))
        Dim kp = r.Kpi
        Dim lz = NuevoLienzo()
        ' Weighted days above 30 are shown as danger; with no value GetValueOrDefault returns 0,
        ' so the box gets "ok" while showing a dash. A pending amount above one unit is a warning.
        lz.Kpis(New Kpi() {
            Indicador("Plazo promedio de pago",
                      If(kp.DiasPonderado.HasValue, Num(kp.DiasPonderado, 1) & " días", "—"),
                      "desde la compra, ponderado por monto",
                      If(kp.DiasPonderado.GetValueOrDefault() > 30D, "danger", "ok")),
            Indicador("Pagado en 15 días o menos", If(kp.Pct15.HasValue, Num(kp.Pct15) & "%", "—"),
                      "en 7 días: " & Num(kp.Pct7) & "% · en 30 días: " & Num(kp.Pct30) & "%"),
            Indicador("Pago más tardado", If(kp.DiasMax.HasValue, NumEnt(kp.DiasMax) & " días", "—"),
                      "más rápido: " & If(kp.DiasMin.HasValue, NumEnt(kp.DiasMin) & " días", "—")),
            Indicador("Compras pagadas", Num(kp.ComprasPagadas) & " de " & Num(kp.ComprasDelPeriodo),
                      If(kp.PendienteDePago > 1D, "pendiente " & Dinero(kp.PendienteDePago), "sin saldo pendiente"),
                      If(kp.PendienteDePago > 1D, "warn", "ok"))})
        lz.Tarjeta("Días promedio en que se pagó, por mes del pago", Recientes(Tabla(r.PorMes), "periodo"), "",
                   Nothing, Nothing, 260, "gridDiasMes")
        lz.Tarjeta("¿En cuántos días se pagó? Monto por rango", Tabla(r.Bandas), "", Nothing, Nothing, 260, "gridBandas")
        ' Double-clicking a month opens that month's payment documents through VerMes.
        lz.Tarjeta("Saldo acumulado con el proveedor (compras − devoluciones − pagos) y pagos por mes",
                   Tabla(r.SaldoPorMes), "doble clic en un mes para ver sus pagos",
                   Sub(f As DataRow) VerMes(Valor(f, "periodo"), "Pagos"), Nothing, 300, "gridSaldoMes")
        ' Purchase and payment grids hide the "llave" column but use it to open the document
        ' dialog; the payments grid also hides estatus and familia.
        lz.Tarjeta("Compras y cuándo se pagaron", Recientes(Tabla(r.Cartera), "fecha"),
                   "doble clic en una para ver sus pagos", Sub(f As DataRow) VerDocumento(Valor(f, "llave")),
                   {"llave"}, 380, "gridCartera")
        lz.Tarjeta("Pagos del periodo", Recientes(Tabla(r.Pagos), "fecha"),
                   "doble clic en uno para ver qué compras cubrió", Sub(f As DataRow) VerDocumento(Valor(f, "llave")),
                   {"llave", "estatus", "familia"}, 380, "gridPagos")
        lz.Nota("Plazo = días entre la fecha de la compra y la fecha del pago que la cubrió (tabla de aplicaciones). Un anticipo es un pago anterior a la compra.")
    End Sub

    Private Sub VistaVentas()
        ' Only a channel drill-down sets Canal; the top-level view sends no canal parameter.
        Dim canal = If(vista IsNot Nothing, vista.Canal, "")
        Dim r = ClienteApi.ApiGet(Of JuntaProveedorPos.VentasJuntaDTO)(
            If(String.IsNullOrEmpty(canal), Ruta("ventas"), Ruta("ventas", "canal", canal)))
        Dim tot = r.Total
        Dim ant = r.Anterior
        Dim lz = NuevoLienzo()
        ' Returns are shown with their sign flipped, in money and kilos.
        lz.Kpis(New Kpi() {
            Indicador("Venta de sus productos", Dinero(tot.Venta),
                      Num(tot.Renglones) & " renglones" & If(ant Is Nothing, "", VsAnterior(tot.Venta, ant.Venta)), "ok"),
            Indicador("Utilidad bruta", Dinero(tot.Utilidad),
                      "venta − costo" & If(ant Is Nothing, "", VsAnterior(tot.Utilidad, ant.Utilidad))),
            Indicador("Margen", If(tot.MargenPct.HasValue, Num(tot.MargenPct, 1) & "%", "—"),
                      If(ant Is Nothing OrElse Not ant.MargenPct.HasValue, "", "año anterior: " & Num(ant.MargenPct, 1) & "%"),
                      If(tot.MargenPct.HasValue AndAlso tot.MargenPct.Value >= 10D, "ok", "danger")),
            Indicador("Volumen vendido", CantTxt(Cant(tot.Kg, tot.Bultos)) & " " & Uni(),
                      Num(tot.Kg / 1000D, 1) & " t" & If(ant Is Nothing, "", VsAnterior(tot.Kg, ant.Kg))),
            Indicador("Devoluciones", Dinero(-r.Devoluciones.Venta), Num(-r.Devoluciones.Kg) & " kg")})
        ' Channel shares of sales; double-clicking one stacks a copy of this view limited to that
        ' channel.
        lz.Tarjeta("¿Dónde está la fuerza? Venta, volumen y margen por canal",
                   ConParticipacion(TablaVentas(r.PorCanal), "venta"), "doble clic en uno para ver solo ese canal",
                   Sub(f As DataRow)
                       Dim c = Valor(f, "canal")
                       If c <> "" Then
                           Abrir(New VistaAbierta() With {.Clave = "ventas", .Titulo = "Ventas · " & c, .Canal = c})
                       End If
                   End Sub, Nothing, 240, "gridCanal")
        lz.Tarjeta("Por presentación: a granel contra bulto completo",
                   ConParticipacion(TablaVentas(r.PorPresentacion), "venta"), "", Nothing, Nothing, 220, "gridPresentacion")
        ' Uses ConUnidad directly because the period sort must run after conversion.
        lz.Tarjeta("Venta por mes y canal",
                   Recientes(ConUnidad(Tabla(r.PorMesYCanal), "kg", "bultos", "cantidad", "venta"), "periodo"), "",
                   Nothing, Nothing, 300, "gridMesCanal")
        lz.Tarjeta("Por sucursal", TablaVentas(r.PorSucursal), "", Nothing, Nothing, 260, "gridVentaSucursal")
        lz.Tarjeta("Productos", TablaVentas(r.PorProducto), "doble clic en uno para ver su ficha",
                   Sub(f As DataRow) VerArticulo(Valor(f, "articulo"), Valor(f, "descripcion")), Nothing, 380, "gridProductos")
        lz.Tarjeta("Principales clientes", TablaVentas(r.PorCliente), "", Nothing, Nothing, 380, "gridClientes")
        lz.Nota("Ventas de los artículos de este proveedor a nuestros clientes: mostrador (punto de venta, contado y crédito) y remisión (mayoreo). Importe sin impuestos; costo = costo de venta grabado en cada renglón. Las devoluciones restan.")
    End Sub

    Private Sub VistaInventario()
        Dim r = ClienteApi.ApiGet(Of JuntaProveedorPos.InventarioJuntaDTO)(Ruta("inventario"))
        Dim res = r.Resumen
        ' Missing name lists become empty so counts and joins work; the boxes show at most three
        ' names and the closing note lists them all.
        Dim agotarse = If(res.PorAgotarse, New List(Of String)())
        Dim sobre = If(res.SobreInventario, New List(Of String)())
        Dim lz = NuevoLienzo()
        lz.Kpis(New Kpi() {
            Indicador("Existencia actual", CantTxt(Cant(res.Kg, res.Bultos)) & " " & Uni(),
                      Num(res.Kg / 1000D, 1) & " t · " & Num(res.Bultos) & " bultos"),
            Indicador("Valor a último costo de compra", Dinero(res.Valor)),
            Indicador("Artículos con existencia", Num(res.ArticulosConExistencia),
                      "de " & Num(res.ArticulosDelProveedor) & " del proveedor"),
            Indicador("Por agotarse (menos de 15 días)", Num(agotarse.Count), String.Join(", ", agotarse.Take(3)),
                      If(agotarse.Count > 0, "danger", "ok")),
            Indicador("Sobre-inventario (más de 120 días)", Num(sobre.Count), String.Join(", ", sobre.Take(3)),
                      If(sobre.Count > 0, "warn", ""))})
        ' The title quotes the rotation window returned by the API.
        lz.Tarjeta("Existencia y cobertura: existencia contra la venta de los últimos " & CStr(res.DiasRotacion) & " días",
                   UnidadInv(Tabla(r.PorArticulo)), "doble clic en un artículo",
                   Sub(f As DataRow) VerArticulo(Valor(f, "articulo"), Valor(f, "descripcion")), Nothing, 380, "gridCobertura")
        lz.Tarjeta("Existencia por artículo y sucursal", Tabla(r.PorSucursal), "", Nothing, Nothing, 380,
                   "gridExistenciaSucursal")
        lz.Nota("Existencia = la que lleva el sistema de origen hoy (entradas − salidas acumuladas). Cobertura = existencia ÷ venta diaria promedio de los últimos " &
                CStr(res.DiasRotacion) & " días. Valor = kilos × último precio de compra por kilo. Por agotarse: " &
                If(agotarse.Count = 0, "ninguno", String.Join(", ", agotarse)) & ". Sobre-inventario: " &
                If(sobre.Count = 0, "ninguno", String.Join(", ", sobre)) & ".")
    End Sub

    Private Sub VistaArticulos()
        ' This endpoint returns the table directly; UnidadArt reshapes its quantity and price
        ' columns.
        Dim dt = ClienteApi.ApiTabla(Ruta("articulos"))
        NuevoLienzo().Tarjeta("Artículos comprados en el periodo", UnidadArt(dt), "doble clic en uno para ver su ficha",
                              Sub(f As DataRow) VerArticulo(Valor(f, "articulo"), Valor(f, "descripcion")),
                              Nothing, 640, "gridArticulos")
    End Sub

    Private Sub VistaArticulo()
        ' Relies on vista, set by VerArticulo through Abrir, for the article key.
        Dim r = ClienteApi.ApiGet(Of JuntaProveedorPos.ArticuloJuntaDTO)(Ruta("articulo", "articulo", vista.Articulo))
        Dim comp = r.Compras
        Dim ven = r.Ventas
        Dim exi = r.Existencia
        Dim precio = "—"
        ' Average price over the period: with 5,000 in purchases, 2,000 kg and 80 bundles, Kilos
        ' gives 2.50, Bultos 62.50 and Ton 2,500.00. Zero bundles divide by 1, showing the whole
        ' amount; zero kilos leave a dash for every unit.
        If comp.Kg <> 0D Then
            precio = Num(If(UnidadClave() = "kg", comp.Importe / comp.Kg,
                         If(UnidadClave() = "bu", comp.Importe / If(comp.Bultos = 0D, 1D, comp.Bultos),
                            comp.Importe / (comp.Kg / 1000D))), 2)
        End If
        Dim cobertura = r.CoberturaDias
        Dim lz = NuevoLienzo()
        lz.Kpis(New Kpi() {
            Indicador("Comprado", Dinero(comp.Importe),
                      CantTxt(Cant(comp.Kg, comp.Bultos)) & " " & Uni() & " · " & Num(comp.Renglones) & " renglones"),
            Indicador("Precio promedio de compra / " & Uni(), precio,
                      "rango " & Num(comp.PrecioMin, 2) & " – " & Num(comp.PrecioMax, 2) & " por " & comp.Unidad),
            Indicador("Vendido", Dinero(ven.Venta), CantTxt(Cant(ven.Kg, ven.Bultos)) & " " & Uni(), "ok"),
            Indicador("Margen", If(ven.MargenPct.HasValue, Num(ven.MargenPct, 1) & "%", "—"),
                      "utilidad " & Dinero(ven.Utilidad),
                      If(ven.MargenPct.HasValue AndAlso ven.MargenPct.Value >= 10D, "ok", "danger")),
            Indicador("Existencia hoy", CantTxt(Cant(exi.Kg, exi.Bultos)) & " " & Uni(),
                      Dinero(exi.Valor) & " a último costo"),
            Indicador("Cobertura",
                      If(cobertura.HasValue, Num(cobertura, 0) & " días", If(r.VentaDiariaKg > 0D, "Agotado", "—")),
                      "venta diaria " & CantTxt(Cant(r.VentaDiariaKg, r.VentaDiariaBultos)) & " " & Uni(),
                      If((cobertura.HasValue AndAlso cobertura.Value < 15D) OrElse
                         (exi.Kg = 0D AndAlso r.VentaDiariaKg <> 0D), "danger", ""))})
        lz.Tarjeta("Precio de compra por mes (por " & Uni() & ")", Recientes(Tabla(r.PreciosPorMes), "periodo"), "",
                   Nothing, Nothing, 300, "gridPrecioMes")
        lz.Tarjeta("Ventas por canal", TablaVentas(r.VentasPorCanal), "", Nothing, Nothing, 220, "gridArtCanal")
        lz.Tarjeta("Existencia por sucursal", Tabla(r.ExistenciaPorSucursal), "", Nothing, Nothing, 260, "gridArtExistencia")
        lz.Tarjeta("Compras de este artículo", Recientes(Tabla(r.ComprasDelArticulo), "fecha"),
                   "doble clic en una para ver el documento", Sub(f As DataRow) VerDocumento(Valor(f, "llave")),
                   {"llave"}, 380, "gridArtCompras")
    End Sub

    Private Sub VistaDocumentos()
        Dim lz = NuevoLienzo()
        ' The filter bar is rebuilt on every draw as part of the canvas, starting from the stored
        ' filters.
        Dim barra As New Panel() With {.Height = 36}
        barra.Controls.Add(New Label() With {.Text = "Tipo", .Left = 0, .Top = 9, .Width = 34})
        Dim cboTipo As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
        cboTipo.Items.Add("(todos)")
        cboTipo.Items.AddRange(Familias)
        cboTipo.SelectedIndex = Math.Max(0, Array.IndexOf(Familias, docFamilia) + 1)
        cboTipo.SetBounds(36, 5, 190, 26)
        barra.Controls.Add(cboTipo)
        barra.Controls.Add(New Label() With {.Text = "Buscar", .Left = 240, .Top = 9, .Width = 48})
        Dim txtTexto As TextBox = TextoGuia.Con(New TextBox() With {.Text = docTexto}, "folio, concepto, nombre")
        txtTexto.SetBounds(290, 5, 360, 26)
        barra.Controls.Add(txtTexto)
        Dim btnVer As New Button() With {.Text = "Ver"}
        btnVer.SetBounds(658, 3, 70, 30)
        barra.Controls.Add(btnVer)
        ' Stores the filters, then defers Consultar with BeginInvoke because redrawing disposes
        ' the button or text box whose event is still running.
        Dim aplicar = Sub()
                          docFamilia = If(cboTipo.SelectedIndex <= 0, "", CStr(cboTipo.SelectedItem))
                          docTexto = txtTexto.Text.Trim()
                          BeginInvoke(New MethodInvoker(AddressOf Consultar))
                      End Sub
        AddHandler btnVer.Click, Sub() aplicar()
        AddHandler txtTexto.KeyDown, Sub(s As Object, e As KeyEventArgs)
                                         If e.KeyCode = Keys.Enter Then
                                             e.SuppressKeyPress = True
                                             aplicar()
                                         End If
                                     End Sub
        TemaVisual.EstilarControles(barra.Controls)
        lz.Agregar(barra, 36)
        ' At most 1,000 documents are asked for and shown newest first; the hint warns when the
        ' limit may have cut the list.
        Dim dt = Recientes(ClienteApi.ApiTabla(Ruta("documentos", "familia", docFamilia, "texto", docTexto,
                                                    "limite", "1000")), "fecha")
        Dim pista = "doble clic en uno para ver sus partidas y sus pagos" &
                    If(dt.Rows.Count >= 1000, " · tope: los 1,000 más recientes", "")
        lz.Tarjeta("Documentos", dt, pista, Sub(f As DataRow) VerDocumento(Valor(f, "llave")), {"llave"}, 620,
                   "gridDocumentos")
    End Sub

    ''' <summary>
    ''' Drawn from the loaded lists without an API call; the hidden id column lets a double click
    ''' open the group in the editor below.
    ''' </summary>
    Private Sub VistaGrupos()
        Dim lz = NuevoLienzo()
        Dim dtGrupos As New DataTable()
        dtGrupos.Columns.Add("id", GetType(Integer))
        dtGrupos.Columns.Add("Nombre", GetType(String))
        dtGrupos.Columns.Add("Proveedores", GetType(String))
        dtGrupos.Columns.Add("Clientes", GetType(String))
        dtGrupos.Columns.Add("Sucursales", GetType(String))
        dtGrupos.Columns.Add("Por omisión", GetType(String))
        For Each g In lista.Grupos
            dtGrupos.Rows.Add(g.Id, g.Nombre, g.Proveedores, g.Clientes, g.Sucursales, If(g.PorOmision, "Sí", ""))
        Next
        lz.Tarjeta("Grupos de proveedores", dtGrupos,
                   "un proveedor con dos claves, los clientes con que nos compra y sus sucursales de siempre · doble clic para editar",
                   Sub(f As DataRow) EditarGrupo(CInt(f("id"))), {"id"}, 260, "gridGrupos",
                   "Todavía no hay grupos. Hacen falta solo cuando un proveedor tiene dos claves o nos compra con otra clave de cliente.")

        ' Editor below the table; its controls are kept in fields so EditarGrupo, LimpiarGrupo and
        ' GuardarGrupo can reach them.
        Dim pnl As New Panel() With {.Height = 160}
        pnl.Controls.Add(New Label() With {.Text = "Nombre", .Left = 0, .Top = 4, .Width = 300})
        txtGNombre = New TextBox()
        txtGNombre.SetBounds(0, 24, 300, 26)
        pnl.Controls.Add(txtGNombre)
        pnl.Controls.Add(New Label() With {.Text = "Claves de proveedor (separadas por coma) · lupa o F9 para agregar de la lista",
                                           .Left = 330, .Top = 4, .Width = 520})
        txtGProv = TextoGuia.Con(New TextBox(), "0000004,0000082")
        txtGProv.SetBounds(330, 24, 330, 26)
        pnl.Controls.Add(txtGProv)
        ' The picker opens without groups, and a chosen key is appended to the comma list rather
        ' than replacing it.
        modBusquedaRapida.AgregarBotonBusquedaClave(Me, txtGProv, "Agregar proveedor de la lista (F9)",
            Function() New BuscarProveedorJuntaForm(lista, True),
            Sub(clave, descripcion) AgregarClaveProveedor(clave), Nothing)
        pnl.Controls.Add(New Label() With {.Text = "Claves de cliente con que nos compra (opcional)",
                                           .Left = 0, .Top = 58, .Width = 320})
        txtGCli = TextoGuia.Con(New TextBox(), "vacío = se deducen por RFC o nombre")
        txtGCli.SetBounds(0, 78, 300, 26)
        pnl.Controls.Add(txtGCli)
        pnl.Controls.Add(New Label() With {.Text = "Sucursales por omisión (claves, opcional)",
                                           .Left = 330, .Top = 58, .Width = 330})
        txtGSuc = TextoGuia.Con(New TextBox(), "vacío = todas")
        txtGSuc.SetBounds(330, 78, 330, 26)
        pnl.Controls.Add(txtGSuc)
        chkGDef = New CheckBox() With {.Text = "Abrir el análisis con este grupo", .AutoSize = True, .Left = 0, .Top = 120}
        pnl.Controls.Add(chkGDef)
        Dim btnGuardar As New Button() With {.Text = "Guardar"}
        btnGuardar.SetBounds(330, 114, 100, 32)
        pnl.Controls.Add(btnGuardar)
        Dim btnNuevo As New Button() With {.Text = "Nuevo"}
        btnNuevo.SetBounds(436, 114, 90, 32)
        pnl.Controls.Add(btnNuevo)
        btnGBorrar = New Button() With {.Text = "Borrar", .Visible = False, .BackColor = TemaVisual.Peligro,
                                        .ForeColor = Color.White}
        btnGBorrar.SetBounds(532, 114, 90, 32)
        pnl.Controls.Add(btnGBorrar)
        ' Saving is deferred because GuardarGrupo ends by redrawing this view, which disposes the
        ' clicked button.
        AddHandler btnGuardar.Click, Sub() BeginInvoke(New MethodInvoker(AddressOf GuardarGrupo))
        AddHandler btnNuevo.Click, Sub() LimpiarGrupo()
        AddHandler btnGBorrar.Click, Sub() BorrarGrupo()
        TemaVisual.EstilarControles(pnl.Controls)
        lz.Agregar(pnl, 160)
        ' Each draw starts the editor in new-group mode.
        grupoId = 0
    End Sub

    ''' <summary>
    ''' Does nothing when the group is gone or the editor was disposed by another view; otherwise
    ''' loads the group and shows the delete button.
    ''' </summary>
    Private Sub EditarGrupo(id As Integer)
        Dim g = lista.Grupos.FirstOrDefault(Function(x) x.Id = id)
        If g Is Nothing OrElse txtGNombre Is Nothing OrElse txtGNombre.IsDisposed Then Return
        grupoId = g.Id
        txtGNombre.Text = g.Nombre
        txtGProv.Text = g.Proveedores
        txtGCli.Text = g.Clientes
        txtGSuc.Text = g.Sucursales
        chkGDef.Checked = g.PorOmision
        btnGBorrar.Visible = True
        txtGNombre.Focus()
    End Sub

    ''' <summary>
    ''' Back to new-group mode with empty fields and no delete button.
    ''' </summary>
    Private Sub LimpiarGrupo()
        grupoId = 0
        For Each t In {txtGNombre, txtGProv, txtGCli, txtGSuc}
            t.Text = ""
        Next
        chkGDef.Checked = False
        btnGBorrar.Visible = False
        txtGNombre.Focus()
    End Sub

    ''' <summary>
    ''' Group values are ignored and repeats are not added; the text is also tidied, so " 4, 82"
    ''' plus 4 becomes "4,82".
    ''' </summary>
    Private Sub AgregarClaveProveedor(clave As String)
        If String.IsNullOrEmpty(clave) OrElse clave.StartsWith("g:") Then Return
        Dim claves = ClavesDe(txtGProv.Text)
        If Not claves.Contains(clave) Then claves.Add(clave)
        txtGProv.Text = String.Join(",", claves)
    End Sub

    ''' <summary>
    ''' Id 0 sends a new group, any other id the edited one. The returned document is disposed
    ''' without being read. After the lists reload, the groups view is redrawn; on failure the
    ''' method returns and keeps what was typed.
    ''' </summary>
    Private Sub GuardarGrupo()
        Dim g As New JuntaProveedorPos.GrupoJuntaDTO() With {.Id = grupoId, .Nombre = txtGNombre.Text,
                                                             .Proveedores = txtGProv.Text, .Clientes = txtGCli.Text,
                                                             .Sucursales = txtGSuc.Text, .PorOmision = chkGDef.Checked}
        Try
            Using ClienteApi.ApiPost(Of JsonDocument)($"{RutaApi}/grupos", g)
            End Using
            RecargarLista()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        IrVista("grupos")
    End Sub

    ''' <summary>
    ''' Needs a loaded group and a Yes answer; after deleting, the editor goes back to new-group
    ''' mode and the lists reload.
    ''' </summary>
    Private Sub BorrarGrupo()
        If grupoId <= 0 OrElse MessageBox.Show(Me, "¿Borrar el grupo? Los proveedores siguen existiendo; solo se quita la agrupación.",
                                               Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Try
            Using ClienteApi.ApiPost(Of JsonDocument)(RutaApi & "/grupos/" & CStr(grupoId) & "/eliminar", Nothing)
            End Using
            grupoId = 0
            RecargarLista()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        IrVista("grupos")
    End Sub

    ''' <summary>
    ''' If the current choice vanished, such as a deleted group, it falls back to the first supplier
    ''' or to empty; the branch boxes are not rebuilt here.
    ''' </summary>
    Private Sub RecargarLista()
        lista = ClienteApi.ApiGet(Of ListaJunta)($"{RutaApi}/proveedores")
        If lista Is Nothing Then lista = New ListaJunta()
        If Not ExisteValor(provValor) Then
            provValor = If(lista.Proveedores.Count > 0, lista.Proveedores(0).Clave, "")
        End If
        txtProv.Text = TextoProveedor(provValor)
    End Sub

    ''' <summary>
    ''' Stacks controls down a panel from y = 8, each spanning the panel width, and advances y past
    ''' each one.
    ''' </summary>
    Friend Class Lienzo
        Private ReadOnly hoja As Panel
        Private ReadOnly frm As Form
        Private ReadOnly fnSubtitulo As Func(Of String)
        Private y As Integer = 8

        Public Sub New(hoja As Panel, frm As Form, subtitulo As Func(Of String))
            Me.hoja = hoja
            Me.frm = frm
            Me.fnSubtitulo = subtitulo
            ' Scrolling back to the top first makes the y positions below count from the top of
            ' the content, and the old controls are disposed.
            hoja.AutoScrollPosition = New Point(0, 0)
            For Each c In hoja.Controls.Cast(Of Control)().ToList()
                hoja.Controls.Remove(c)
                c.Dispose()
            Next
        End Sub

        Public ReadOnly Property Ancho As Integer
            Get
                ' Never narrower than 420, leaving 30 for margins and the scroll bar.
                Return Math.Max(420, hoja.ClientSize.Width - 30)
            End Get
        End Property

        Public Sub Agregar(c As Control, alto As Integer)
            c.SetBounds(10, y, Ancho, alto)
            c.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            hoja.Controls.Add(c)
            y += alto + 8
        End Sub

        ''' <summary>
        ''' Boxes are 236 wide plus a 10 margin (246), and 86 high plus 10 (96). With Ancho 1200,
        ''' four fit per row, so seven boxes take two rows and 192 px; the height is computed
        ''' because the flow panel doesn't size itself.
        ''' </summary>
        Public Sub Kpis(lista As IList(Of Kpi))
            Dim flujo As New FlowLayoutPanel() With {.WrapContents = True,
                                                     .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
            Dim ayuda As New ToolTip()
            ' The tooltip goes with the panel, which the next Lienzo disposes.
            AddHandler flujo.Disposed, Sub() ayuda.Dispose()
            For Each ind In lista
                Dim caja As New Panel() With {.Width = 236, .Height = 86, .BackColor = TemaVisual.Superficie,
                                              .BorderStyle = BorderStyle.FixedSingle,
                                              .Margin = New Padding(0, 0, 10, 10)}
                caja.Controls.Add(New Label() With {.Text = ind.Titulo, .Left = 8, .Top = 6, .Width = 218, .Height = 18,
                                                    .AutoEllipsis = True, .ForeColor = TemaVisual.TextoSuave,
                                                    .BackColor = Color.Transparent})
                caja.Controls.Add(New Label() With {.Text = ind.Valor, .Left = 8, .Top = 24, .Width = 218, .Height = 30,
                                                    .AutoEllipsis = True, .Font = New Font("Segoe UI", 14, FontStyle.Bold),
                                                    .BackColor = Color.Transparent,
                                                    .ForeColor = If(ind.Clase = "danger", TemaVisual.Peligro,
                                                                If(ind.Clase = "warn", Naranja,
                                                                If(ind.Clase = "ok", Verde, TemaVisual.TextoPrincipal)))})
                Dim lblNota As New Label() With {.Text = ind.Nota, .Left = 8, .Top = 54, .Width = 218, .Height = 28,
                                                 .AutoEllipsis = True, .Font = New Font("Segoe UI", 8),
                                                 .ForeColor = TemaVisual.TextoSuave, .BackColor = Color.Transparent}
                If Not String.IsNullOrEmpty(ind.Nota) Then ayuda.SetToolTip(lblNota, ind.Nota)
                caja.Controls.Add(lblNota)
                flujo.Controls.Add(caja)
            Next
            Dim cols = Math.Max(1, Ancho \ 246)
            Dim filas = CInt(Math.Ceiling(lista.Count / cols))
            Agregar(flujo, filas * 96)
        End Sub

        ''' <summary>
        ''' Omitting the color gives Color.Empty, which selects the soft text color; the height is
        ''' measured with word wrap at full width plus 6.
        ''' </summary>
        Public Sub Nota(texto As String, Optional colorTexto As Color = Nothing)
            Dim lbl As New Label() With {.Text = texto, .AutoSize = False, .BackColor = Color.Transparent,
                                         .ForeColor = If(colorTexto.IsEmpty, TemaVisual.TextoSuave, colorTexto)}
            Dim alto = TextRenderer.MeasureText(texto, TemaVisual.FuenteBase, New Size(Ancho, 0),
                                                TextFormatFlags.WordBreak).Height + 6
            lbl.Font = TemaVisual.FuenteBase
            Agregar(lbl, alto)
        End Sub

        ''' <summary>
        ''' Draws a title line with Imprimir and Excel buttons, then the grid, and returns the grid.
        ''' An empty or missing table gets the title and a note only, and returns Nothing.
        ''' </summary>
        Public Function Tarjeta(titulo As String, dt As DataTable, Optional pista As String = "",
                                Optional alFila As Action(Of DataRow) = Nothing,
                                Optional ocultas As String() = Nothing, Optional maxAlto As Integer = 380,
                                Optional nombreGrid As String = "", Optional vacio As String = "") As DataGridView
            Dim lblTit As New Label() With {.Text = titulo & If(String.IsNullOrEmpty(pista), "", "   · " & pista),
                                            .AutoSize = False, .AutoEllipsis = True, .Font = TemaVisual.FuenteNegrita,
                                            .ForeColor = TemaVisual.Primario, .BackColor = Color.Transparent,
                                            .TextAlign = ContentAlignment.MiddleLeft,
                                            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
            ' Leaves 170 px on the right for the two buttons.
            lblTit.SetBounds(10, y, Ancho - 170, 30)
            hoja.Controls.Add(lblTit)

            If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                y += 32
                Nota(If(String.IsNullOrEmpty(vacio), "No hay nada que mostrar con estos filtros.", vacio))
                Return Nothing
            End If

            ' Without a given name, the grid is named after the panel's current control count.
            Dim grid As New DataGridView() With {.Name = If(String.IsNullOrEmpty(nombreGrid),
                                                            "grid" & CStr(hoja.Controls.Count), nombreGrid),
                                                 .ReadOnly = True, .AllowUserToAddRows = False,
                                                 .AllowUserToDeleteRows = False,
                                                 .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                                                 .MultiSelect = False, .RowHeadersVisible = False,
                                                 .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
                                                 .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
            TemaVisual.EstilarGrid(grid)

            Dim btnImp As New Button() With {.Text = "Imprimir", .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
            btnImp.SetBounds(10 + Ancho - 162, y, 82, 30)
            Dim btnXls As New Button() With {.Text = "Excel", .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
            btnXls.SetBounds(10 + Ancho - 76, y, 76, 30)
            TemaVisual.EstilarBoton(btnImp)
            TemaVisual.EstilarBoton(btnXls)
            ' The subtitle is read at click time, so prints and exports show the filters in force
            ' then.
            Dim encabezadoDoc = frm.Text & " - " & titulo
            AddHandler btnImp.Click, Sub() If grid.Rows.Count > 0 Then _
                modImpresionGrid.ImprimirGrid(grid, encabezadoDoc, fnSubtitulo.Invoke(), Nothing, Nothing)
            AddHandler btnXls.Click, Sub() If grid.Rows.Count > 0 Then _
                modImpresionGrid.ExportarGridExcel(grid, encabezadoDoc, fnSubtitulo.Invoke(), Nothing)
            hoja.Controls.Add(btnImp)
            hoja.Controls.Add(btnXls)
            y += 34

            ' Header plus 30 per row (at least two rows) plus 26, capped at maxAlto: five rows
            ' with a 380 cap take header height plus 176.
            Dim alto = Math.Min(maxAlto, grid.ColumnHeadersHeight + 30 * Math.Max(2, dt.Rows.Count) + 26)
            grid.SetBounds(10, y, Ancho, alto)
            hoja.Controls.Add(grid)
            ' Formatting runs after binding because the columns exist only then.
            grid.DataSource = dt
            JuntaProveedorForm.Formatear(grid, ocultas)
            If alFila IsNot Nothing Then
                ' The row is read first, and the action deferred with BeginInvoke, because it
                ' usually redraws the canvas and disposes this grid while its event is still
                ' running.
                Dim abrirFila = Sub(indice As Integer)
                                    If indice < 0 OrElse indice >= grid.Rows.Count Then Return
                                    Dim rv = TryCast(grid.Rows(indice).DataBoundItem, DataRowView)
                                    If rv Is Nothing Then Return
                                    Dim f = rv.Row
                                    frm.BeginInvoke(New MethodInvoker(Sub() alFila(f)))
                                End Sub
                AddHandler grid.CellDoubleClick,
                    Sub(s As Object, e As DataGridViewCellEventArgs) abrirFila(e.RowIndex)
                ' Enter on the current row acts like a double click.
                AddHandler grid.KeyDown, Sub(s As Object, e As KeyEventArgs)
                                             If e.KeyCode <> Keys.Enter OrElse grid.CurrentRow Is Nothing Then Return
                                             e.SuppressKeyPress = True
                                             abrirFila(grid.CurrentRow.Index)
                                         End Sub
                grid.Cursor = Cursors.Hand
            End If
            ConteoGrid.Mostrar(grid, False)
            y += alto + 12
            Return grid
        End Function
    End Class

    ''' <summary>
    ''' Modal document detail that uses its owner's Ruta, so the query carries the owner's supplier,
    ''' branches and dates, and the owner's ConUnidad for the chosen unit. Double-clicking a related
    ''' document reloads this same dialog with it.
    ''' </summary>
    Friend Class DocumentoJuntaDialog
        Inherits Form

        Private ReadOnly dueno As JuntaProveedorForm
        Private ReadOnly hoja As New Panel() With {.Dock = DockStyle.Fill, .AutoScroll = True}
        Private llaveActual As String
        Private tituloDoc As String = ""

        Public Sub New(dueno As JuntaProveedorForm, llave As String)
            Me.dueno = dueno
            llaveActual = llave
            Text = "Documento"
            Width = 1120
            Height = 760
            StartPosition = FormStartPosition.CenterParent
            KeyPreview = True
            Controls.Add(hoja)
            ' Escape closes the dialog.
            AddHandler KeyDown, Sub(s As Object, e As KeyEventArgs)
                                    If e.KeyCode = Keys.Escape Then Close()
                                End Sub
            TemaVisual.AplicarTema(Me)
        End Sub

        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            Mostrar(llaveActual)
        End Sub

        Private Function SubtituloDocumento() As String
            ' Printed grids show the owner's filters followed by this document's title.
            Return dueno.Subtitulo() & " · " & tituloDoc
        End Function

        Private Sub Mostrar(llave As String)
            ' A missing or cancelled document only shows a warning and keeps what is on screen.
            If String.IsNullOrEmpty(llave) Then Return
            llaveActual = llave
            Cursor = Cursors.WaitCursor
            Try
                Dim d = ClienteApi.ApiGet(Of JuntaProveedorPos.DocumentoJuntaDetalleDTO)(
                    dueno.Ruta("documento", "llave", llave))
                If d Is Nothing OrElse d.Documento Is Nothing Then
                    MessageBox.Show(Me, "No existe el documento (o está cancelado).", Text,
                                    MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                Dim doc = d.Documento
                ' A payment's table lists the documents it covered, while any other document lists
                ' the payments applied to it, so titles and the applied box change with this flag.
                Dim pago = (doc.Familia = "Pagos")
                tituloDoc = doc.Documento & " " & doc.Folio & " · " & doc.Familia
                Text = tituloDoc

                ' The dialog draws on its own panel, which this Lienzo clears.
                Dim lz As New Lienzo(hoja, Me, AddressOf SubtituloDocumento)
                Dim titulo As New Label() With {.Text = tituloDoc, .Font = New Font("Segoe UI", 13, FontStyle.Bold),
                                                .ForeColor = TemaVisual.Primario, .BackColor = Color.Transparent,
                                                .AutoEllipsis = True}
                lz.Agregar(titulo, 30)
                lz.Kpis(New Kpi() {
                    Indicador("Fecha", FormatoPos.Fecha(doc.Fecha)),
                    Indicador("Sucursal", doc.Sucursal),
                    Indicador("Nombre", doc.Nombre, doc.Nombre),
                    Indicador("Importe", Dinero(doc.Importe)),
                    Indicador("Saldo", Dinero(doc.Saldo)),
                    Indicador(If(pago, "Aplicado", "Pagado"), Dinero(d.Aplicado),
                              If(d.DiasPonderado.HasValue, Num(d.DiasPonderado, 1) & " días", ""))})
                If Not String.IsNullOrWhiteSpace(doc.Concepto) Then _
                    lz.Nota("Concepto: " & doc.Concepto, TemaVisual.TextoPrincipal)
                ' Calls Mostrar directly, since Tarjeta already defers row actions until the
                ' grid's event ends.
                lz.Tarjeta(If(pago, "Qué documentos cubrió este pago", "Cómo se pagó este documento"),
                           Recientes(Tabla(d.Aplicaciones), "fecha"),
                           "doble clic en uno para abrirlo", Sub(f As DataRow) Mostrar(Valor(f, "llave")),
                           {"llave"}, 240, "gridAplicaciones", If(pago, "Este pago no tiene documentos aplicados.", "Sin pagos aplicados."))
                ' Items get one quantity column in the chosen unit before "precio", and the
                ' original "cantidad" and "llave" columns are hidden.
                lz.Tarjeta("Partidas", dueno.ConUnidad(Tabla(d.Partidas), "kg", "bultos", "cantidad", "precio", "cantidad", "llave"),
                           "", Nothing, Nothing, 360, "gridPartidas", "Este documento no tiene partidas de artículos.")
            Catch ex As Exception
                MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Finally
                Cursor = Cursors.Default
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Search dialog returning a key and name through SelectedClave and SelectedDescripcion after
    ''' it closes with OK.
    ''' </summary>
    Friend Class BuscarProveedorJuntaForm
        Inherits Form
        Implements IFormBusquedaClave

        Private ReadOnly txtBuscar As TextBox = TextoGuia.Con(New TextBox() With {.Dock = DockStyle.Top}, "nombre o clave")
        Private ReadOnly grid As New DataGridView() With {.Dock = DockStyle.Fill, .ReadOnly = True,
                                                          .AllowUserToAddRows = False,
                                                          .AllowUserToDeleteRows = False,
                                                          .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                                                          .MultiSelect = False, .RowHeadersVisible = False,
                                                          .Name = "gridBuscarProveedorJunta"}
        Private ReadOnly dt As New DataTable()
        Private _clave As String = ""
        Private _descripcion As String = ""

        Public ReadOnly Property SelectedClave As String Implements IFormBusquedaClave.SelectedClave
            Get
                Return _clave
            End Get
        End Property

        Public ReadOnly Property SelectedDescripcion As String Implements IFormBusquedaClave.SelectedDescripcion
            Get
                Return _descripcion
            End Get
        End Property

        Public Sub New(lista As ListaJunta, soloProveedores As Boolean)
            Text = If(soloProveedores, "Agregar proveedor al grupo", "Proveedor o grupo")
            Width = 820
            Height = 560
            StartPosition = FormStartPosition.CenterParent
            KeyPreview = True

            ' The hidden "valor" column holds what is returned: "g:" plus id for groups, the key
            ' for suppliers.
            dt.Columns.Add("valor", GetType(String))
            dt.Columns.Add("tipo", GetType(String))
            dt.Columns.Add("nombre", GetType(String))
            dt.Columns.Add("clave", GetType(String))
            dt.Columns.Add("comprado_2_años", GetType(Decimal))
            dt.Columns.Add("documentos", GetType(Integer))
            dt.Columns.Add("ultima_compra", GetType(Date))
            If lista IsNot Nothing Then
                If Not soloProveedores Then
                    ' Groups come first unless only suppliers are wanted; their clave column shows
                    ' their member keys, so searching a member key also finds the group.
                    For Each g In lista.Grupos
                        dt.Rows.Add("g:" & CStr(g.Id), "Grupo", g.Nombre, g.Proveedores, DBNull.Value, DBNull.Value, DBNull.Value)
                    Next
                End If
                For Each p In lista.Proveedores
                    dt.Rows.Add(p.Clave, "Proveedor", If(String.IsNullOrEmpty(p.Nombre), p.Clave, p.Nombre),
                                p.Clave, p.Comprado, p.Documentos, If(p.UltimaCompra.HasValue, CObj(p.UltimaCompra.Value), DBNull.Value))
                Next
            End If

            Controls.Add(grid)
            Controls.Add(txtBuscar)
            AddHandler txtBuscar.TextChanged, Sub() Filtrar()
            AddHandler txtBuscar.KeyDown, Sub(s As Object, e As KeyEventArgs)
                                              If e.KeyCode = Keys.Enter Then
                                                  e.SuppressKeyPress = True
                                                  Elegir()
                                              ElseIf e.KeyCode = Keys.Down Then
                                                  e.SuppressKeyPress = True
                                                  grid.Focus()
                                              End If
                                          End Sub
            AddHandler grid.CellDoubleClick, Sub(s As Object, e As DataGridViewCellEventArgs)
                                                 If e.RowIndex >= 0 Then Elegir()
                                             End Sub
            AddHandler grid.KeyDown, Sub(s As Object, e As KeyEventArgs)
                                         If e.KeyCode = Keys.Enter Then
                                             e.SuppressKeyPress = True
                                             Elegir()
                                         End If
                                     End Sub
            AddHandler KeyDown, Sub(s As Object, e As KeyEventArgs)
                                    If e.KeyCode = Keys.Escape Then
                                        DialogResult = DialogResult.Cancel
                                        Close()
                                    End If
                                End Sub
            TemaVisual.AplicarTema(Me)
        End Sub

        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            ' Binding the default view lets RowFilter in Filtrar narrow the grid.
            grid.DataSource = dt.DefaultView
            Formatear(grid, {"valor"})
            If grid.Columns.Contains("comprado_2_años") Then grid.Columns("comprado_2_años").HeaderText = "Comprado (2 años)"
            ConteoGrid.Mostrar(grid, False)
            txtBuscar.Focus()
        End Sub

        Private Sub Filtrar()
            ' Escapes text for the DataView LIKE: a single quote is doubled, and [, * and % are
            ' wrapped in brackets so they match literally, so "50%" becomes "50[%]".
            Dim t = txtBuscar.Text.Trim().Replace("'", "''").Replace("[", "[[]").Replace("*", "[*]").Replace("%", "[%]")
            ' Matches the text anywhere in the name or key; empty text shows every row.
            dt.DefaultView.RowFilter = If(t = "", "", "nombre LIKE '%" & t & "%' OR clave LIKE '%" & t & "%'")
            ConteoGrid.Mostrar(grid, False)
        End Sub

        Private Sub Elegir()
            ' Reads the hidden value of the current row and closes with OK; without a current row
            ' nothing happens.
            If grid.CurrentRow Is Nothing Then Return
            Dim rv = TryCast(grid.CurrentRow.DataBoundItem, DataRowView)
            If rv Is Nothing Then Return
            _clave = CStr(rv("valor"))
            _descripcion = CStr(rv("nombre"))
            DialogResult = DialogResult.OK
            Close()
        End Sub
    End Class

End Class
