Imports TELTAREL.ReportesPos

''' <summary>
''' Visor dinámico de reportes: genera la pantalla de filtros a
''' partir de la definición guardada y muestra el resultado en una
''' cuadrícula. Reutiliza la infraestructura de impresión que ya existe
''' en el sistema para los grid.
''' </summary>
Public Class VisorReporteForm
    Inherits Form

    Private ReadOnly definicion As ReporteDTO
    Private ReadOnly sqlVistaPrevia As String   ' Cuando se prueba un borrador
    Private ReadOnly grpFiltros As New GroupBox
    Private ReadOnly grid As New DataGridView
    Private ReadOnly controles As New Dictionary(Of String, Control)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly lblAviso As New Label
    Private ReadOnly txtBuscar As New TextBox
    Private tablaBase As DataTable          ' resultado completo de la última consulta
    Private listo As Boolean                ' evita autoconsulta antes de armar la pantalla
    Private ReadOnly lblResumen As New Label     ' Bloque informativo del proyecto
    Private textoResumen As String = ""          ' se reutiliza al imprimir
    Private limpiandoOpuesto As Boolean     ' evita recursión al limpiar el otro nivel del gasto
    Private conceptosFiltro As DataTable        ' caché del catálogo para el filtro proyecto→concepto

    ''' <summary>Etiqueta y valor de cada opción de un combo: muestra el texto
    ''' y envía al servidor la clave.</summary>
    Private NotInheritable Class OpcionLista
        Public ReadOnly Clave As String
        Private ReadOnly etiqueta As String

        Public Sub New(clave As String, etiqueta As String)
            Me.Clave = clave
            Me.etiqueta = etiqueta
        End Sub

        ''' <summary>
        ''' Combos display this label, while RecolectarValores sends Clave.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return etiqueta
        End Function
    End Class

    Public Sub New(definicion As ReporteDTO)
        Me.New(definicion, Nothing)
    End Sub

    ''' <param name="sqlVistaPrevia">SQL a ejecutar; si se especifica se usa el
    ''' endpoint de vista previa (no requiere que el reporte esté guardado).</param>
    Public Sub New(definicion As ReporteDTO, sqlVistaPrevia As String)
        Me.definicion = definicion
        Me.sqlVistaPrevia = sqlVistaPrevia
        Me.Text = If(String.IsNullOrWhiteSpace(sqlVistaPrevia),
                     definicion.Nombre, "Vista previa: " & definicion.Nombre)
        Width = 1500 : Height = 880 : MinimumSize = New Size(1100, 600)
        StartPosition = FormStartPosition.CenterScreen

        Construir()
        TemaVisual.AplicarTema(Me)
        ' A cap of 0 or less leaves the grid counter without a limit.
        If definicion.Tope > 0 Then ConteoGrid.FijarTope(grid, definicion.Tope)
        If Not String.IsNullOrWhiteSpace(definicion.Sustantivo) Then ConteoGrid.FijarSustantivo(grid, definicion.Sustantivo)

        ' Si no hay filtros obligatorios se consulta de inmediato.
        If Not definicion.Parametros.Any(Function(p) p.Obligatorio) Then Consultar(Nothing, EventArgs.Empty)
        ' Set only at the end, so the SelectedIndex = 0 assignments made while the combos are
        ' filled do not query or clear anything during construction.
        listo = True
    End Sub

    ''' <summary>Auto-consulta al cambiar un filtro. Sólo actúa cuando la
    ''' pantalla ya está lista y no hay un cambio estructural (filtro cascada)
    ''' en curso; los obligatorios vacíos no se consultan.</summary>
    Private Sub AutoConsultar()
        ' While LimpiarOpuesto resets other combos, their own SelectedIndexChanged handlers land
        ' here and are skipped. The combo that started the change runs the query once the reset is
        ' over.
        If Not listo OrElse limpiandoOpuesto Then Exit Sub
        Try
            RecolectarValores()
        Catch ex As InvalidOperationException
            ' Only a missing required filter is thrown here. Auto-query stays silent, while the
            ' Consultar button shows the message.
            Exit Sub        ' falta obligatorio: no consultar
        End Try
        Consultar(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>Aplica el texto de la caja "Buscar" sobre la última tabla
    ''' consultada y la muestra en la cuadrícula: filtra por cualquier columna
    ''' de texto y pinta las ampliaciones. No vuelve a la base; el total
    ''' se reescribe con el indicador de consulta directa.</summary>
    Private Sub MostrarTabla()
        If tablaBase Is Nothing Then Exit Sub
        Dim buscar = txtBuscar.Text.Trim()
        Dim vista = tablaBase.DefaultView
        vista.RowFilter = FiltroDeTexto(buscar)
        ' ToTable copies the filtered rows, so the totals row is added to the copy only. tablaBase
        ' never holds a TOTAL row, and searching again cannot stack totals.
        Dim filtrada = vista.ToTable()
        grid.DataSource = filtrada
        AplicarColumnas()
        ' Resets the extra-row count before totals are recomputed. It becomes 1 again only if
        ' AgregarRenglonDeTotales adds a row, which it does not for an empty result.
        ConteoGrid.FijarRenglonesExtra(grid, 0)    ' quita un TOTAL agregado en la consulta anterior
        AgregarRenglonDeTotales(filtrada)
        PintarAmpliaciones()
        ' -1 shows the result as the complete query. With a search, the unfiltered row count is
        ' passed so the counter can show filtered against total.
        ConteoGrid.FijarTotal(grid, If(buscar = "", -1, tablaBase.Rows.Count))     ' -1 = consulta directa (la completa)
        ConteoGrid.Refrescar(grid)
    End Sub

    ''' <summary>Expresión DataView que filtra el texto en cualquier columna de
    ''' texto de la tabla y escapa corchetes (que DataView interpreta como rangos).</summary>
    Private Function FiltroDeTexto(texto As String) As String
        If texto = "" Then Return ""
        ' Escape order matters: "[" is wrapped first, so the brackets added later for "%" and "*"
        ' are not escaped again. For example, "50%" becomes "50[%]", and "O'Neil" becomes
        ' "O''Neil" so the quote stays inside the literal.
        Dim enSql = texto.Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
        Dim partes = tablaBase.Columns.Cast(Of DataColumn).
            Where(Function(c) c.DataType Is GetType(String)).
            Select(Function(c) "[" & c.ColumnName.Replace("]", "\]") & "] LIKE '%" & enSql & "%'").ToList()
        ' With no text columns the filter is empty and every row is shown.
        Return If(partes.Count = 0, "", String.Join(" OR ", partes))
    End Function

    'UI --------------------------------------------------------------

    Private Sub Construir()
        ' Computed before the controls are drawn, so the group box height is fixed from the
        ' parameter count alone.
        Dim altoFiltros = AltoNecesarioFiltros()
        grpFiltros.Text = "Filtros"
        grpFiltros.SetBounds(16, 12, ClientSize.Width - 32, altoFiltros)
        grpFiltros.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grpFiltros)
        DibujarFiltros()

        Dim btnConsultar As New Button With {.Text = "Consultar", .Width = 120, .Height = 28}
        btnConsultar.Location = New Point(grpFiltros.Width - 140, 24)
        btnConsultar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler btnConsultar.Click, AddressOf Consultar
        grpFiltros.Controls.Add(btnConsultar)

        grid.SetBounds(16, grpFiltros.Bottom + 10, ClientSize.Width - 32, ClientSize.Height - grpFiltros.Bottom - 64)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)

        ' Resumen del proyecto (presupuesto original, ampliaciones, ejercido,
        ' por ejercer) arriba del grid. Se actualiza tras cada consulta.
        lblResumen.Visible = False
        lblResumen.Font = New Font(Font, FontStyle.Bold)
        lblResumen.BackColor = Color.FromArgb(222, 235, 255)
        lblResumen.ForeColor = Color.FromArgb(0, 70, 190)
        lblResumen.TextAlign = ContentAlignment.MiddleLeft
        lblResumen.AutoEllipsis = True
        lblResumen.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(lblResumen)

        Dim btnImprimir As New Button With {.Text = "Imprimir", .Width = 120, .Height = 30}
        btnImprimir.Location = New Point(16, ClientSize.Height - 46)
        btnImprimir.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        AddHandler btnImprimir.Click, AddressOf Imprimir
        Controls.Add(btnImprimir)

        ' Descripción del reporte a un lado del botón Imprimir.
        lblAviso.SetBounds(150, ClientSize.Height - 42, ClientSize.Width - 180, 22)
        lblAviso.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        lblAviso.ForeColor = Color.DimGray
        lblAviso.AutoEllipsis = True
        lblAviso.Text = If(String.IsNullOrWhiteSpace(definicion.Descripcion), "", definicion.Descripcion)
        Controls.Add(lblAviso)
        Dim tip As New ToolTip
        ' The label truncates with an ellipsis, so the tooltip shows the full description.
        tip.SetToolTip(lblAviso, lblAviso.Text)
    End Sub

    Private Sub ActualizarResumen(valores As Dictionary(Of String, String))
        textoResumen = ""
        Dim param = definicion.Parametros.FirstOrDefault(Function(x) x.Tipo = "PROYECTO")
        Dim idProyecto As Integer
        If param IsNot Nothing AndAlso valores.ContainsKey(param.Nombre) _
           AndAlso Integer.TryParse(valores(param.Nombre), idProyecto) AndAlso idProyecto > 0 Then
            Try
                Dim proyecto = ClienteApi.ObtenerResumenProyecto(idProyecto)
                If proyecto IsNot Nothing Then
                    ' Remaining budget is measured against the final budget, which includes
                    ' extensions. For example, final 1,000 minus spent 250 leaves 750.
                    Dim porEjercer = proyecto.Presupuesto - proyecto.Ejercido
                    textoResumen = "Presupuesto original " & FormatoPos.Moneda(proyecto.PresupuestoInicial) &
                        "   |   Ejercido " & FormatoPos.Moneda(proyecto.Ejercido) &
                        "   |   Por ejercer " & FormatoPos.Moneda(porEjercer) &
                        "   |   Excedentes (ampliaciones) " & FormatoPos.Moneda(proyecto.Ampliado) &
                        "   |   Presupuesto final " & FormatoPos.Moneda(proyecto.Presupuesto)
                End If
            Catch
                textoResumen = ""
            End Try
        End If
        ' When the block is shown, the grid moves down 34 px to make room for the 30 px label.
        Dim h = If(textoResumen = "", 0, 34)
        lblResumen.Text = textoResumen
        lblResumen.Visible = textoResumen <> ""
        lblResumen.SetBounds(16, grpFiltros.Bottom + 6, ClientSize.Width - 32, 30)
        Dim top = grpFiltros.Bottom + 10 + h
        grid.SetBounds(16, top, ClientSize.Width - 32, ClientSize.Height - top - 54)
    End Sub

    Private Sub PintarAmpliaciones()
        If Not grid.Columns.Contains("ampliacion") Then Exit Sub
        For Each fila As DataGridViewRow In grid.Rows
            Dim amp = Convert.ToString(fila.Cells("ampliacion").Value)
            If amp = "" Then Continue For
            fila.DefaultCellStyle.ForeColor = Color.FromArgb(0, 70, 190)
            fila.DefaultCellStyle.BackColor = Color.FromArgb(222, 235, 255)
        Next
    End Sub

    Private Function AltoNecesarioFiltros() As Integer
        ' Three filters per row, plus one row always kept for the "Buscar" box. For example, 4
        ' parameters give 2 + 1 = 3 rows, so 30 + 3 × 34 + 12 = 144 px.
        Dim filas = CInt(Math.Ceiling(definicion.Parametros.Count / 3.0)) + 1   ' la caja "Buscar" ocupa su espacio siempre
        Return 30 + filas * 34 + 12
    End Function

    Private Sub DibujarFiltros()
        Dim x = 16
        Dim y = 26
        Dim enFila = 0
        For Each p In definicion.Parametros
            Dim control = CrearControl(p)
            ' Keys ignore case. If two parameters share a name, only the last control is read and
            ' printed.
            controles(p.Nombre) = control
            UiHelpers.AgregarCampo(grpFiltros, p.Etiqueta, x, y, control, AnchoDe(p), 24, 70, Nothing)
            CablearBusqueda(p, control)

            ' La limpieza del nivel del gasto que no corresponde se hace al
            ' cambiar el valor del control. También se auto-consulta.
            Dim combo = TryCast(control, ComboBox)
            If combo IsNot Nothing Then
                If p.Tipo = "PROYECTO" OrElse p.Tipo = "FAMILIA_GASTO" OrElse p.Tipo = "CONCEPTO_GASTO" Then
                    Dim tipoNivel = p.Tipo
                    AddHandler combo.SelectedIndexChanged, Sub() LimpiarOpuesto(combo, tipoNivel)
                End If
                ' This handler is attached after LimpiarOpuesto, so the other spending level is
                ' cleared before the single query runs. The query is not run for each combo that
                ' gets reset.
                AddHandler combo.SelectedIndexChanged, Sub() AutoConsultar()
            End If

            enFila += 1
            If enFila >= 3 Then
                enFila = 0 : x = 16 : y += 34
            Else
                x += 330
            End If
        Next
        ' El enlace se fija aquí, cuando ambos combos ya están creados.
        ' No requiere recargas desde el servidor.
        EnlazarFamiliaConConcepto()
        ' A partly filled last row still takes its height, so "Buscar" starts on a fresh row.
        If enFila > 0 Then y += 34

        ' La caja "Buscar" filtra la última consulta en pantalla sin volver a la
        ' base de datos. Si el reporte muestra artículo, la etiqueta lo indica.
        Dim hayArticulo = definicion.Columnas.Any(Function(c) String.Equals(c.Nombre, "articulo", StringComparison.OrdinalIgnoreCase))
        ' Disabled until the first successful query, because MostrarTabla has nothing to filter
        ' before then.
        txtBuscar.Enabled = False       ' se habilita al haber tabla de resultados
        UiHelpers.AgregarCampo(grpFiltros, If(hayArticulo, "Buscar artículo", "Buscar"), 16, y,
                               txtBuscar, 320, 24, 70, Nothing)
        AddHandler txtBuscar.TextChanged, Sub() MostrarTabla()
    End Sub

    ''' <summary>Si el reporte admite más de un nivel del gasto (PROYECTO /
    ''' FAMILIA_GASTO / CONCEPTO_GASTO), limpiar el otro al cambiar uno: evita
    ''' que conviva un valor con su padre.</summary>
    Private Sub LimpiarOpuesto(origen As ComboBox, tipo As String)
        If limpiandoOpuesto OrElse Not listo Then Exit Sub
        Dim opcion = TryCast(origen.SelectedItem, OpcionLista)
        If opcion Is Nothing OrElse opcion.Clave = "" Then Exit Sub
        limpiandoOpuesto = True
        Try
            For Each p In definicion.Parametros
                Dim limpiar As Boolean
                ' Choosing a project clears family and concept. Choosing a family or a concept
                ' clears the project. A concept never clears the family, because the concept list
                ' is already limited to that family.
                If tipo = "PROYECTO" Then
                    limpiar = (p.Tipo = "FAMILIA_GASTO" OrElse p.Tipo = "CONCEPTO_GASTO")
                Else
                    limpiar = (p.Tipo = "PROYECTO")
                End If
                ' La asignación del concepto limpia sólo el proyecto.
                If tipo = "CONCEPTO_GASTO" AndAlso p.Tipo = "FAMILIA_GASTO" Then limpiar = False

                If limpiar AndAlso controles.ContainsKey(p.Nombre) Then
                    Dim c = TryCast(controles(p.Nombre), ComboBox)
                    ' Index 0 is always the empty-key "all" entry, because every fill method adds
                    ' it before the catalog rows.
                    If c IsNot Nothing AndAlso c.Items.Count > 0 Then c.SelectedIndex = 0
                End If
            Next
        Finally
            limpiandoOpuesto = False
        End Try
    End Sub

    Private Function AnchoDe(p As ReporteParametroDTO) As Integer
        Select Case p.Tipo
            Case "FECHA" : Return 130
            Case "BOOL" : Return 24
            Case "SUCURSAL", "ALMACEN", "LISTA" : Return 200
            Case "CLIENTE", "PROVEEDOR", "ARTICULO", "USUARIO" : Return 170
            Case Else : Return 200
        End Select
    End Function

    Private Function CrearControl(p As ReporteParametroDTO) As Control
        Select Case p.Tipo
            Case "FECHA"
                Return New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Value = FechaDefault(p.ValorDefault)}
            Case "BOOL"
                ' Only "true", in any letter case, starts checked. Any other default starts
                ' unchecked.
                Return New CheckBox With {.Text = "", .Checked = String.Equals(p.ValorDefault, "true", StringComparison.OrdinalIgnoreCase)}
            Case "LISTA"
                Dim cbo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
                cbo.Items.Add(New OpcionLista("", "(Todos)"))
                ' One option per line, written as "key=label", with CRLF or LF accepted and blank
                ' lines dropped. "1=Activo" shows "Activo" and sends "1". A line without "=" uses
                ' the same text for both. Only the first "=" splits.
                For Each linea In (If(p.Opciones, "")).Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                    Dim par = linea.Split("="c, 2)
                    Dim valor = par(0).Trim()
                    Dim etiqueta = If(par.Length > 1, par(1).Trim(), valor)
                    cbo.Items.Add(New OpcionLista(valor, etiqueta))
                Next
                cbo.SelectedIndex = 0
                Return cbo
            Case "SUCURSAL", "ALMACEN"
                Dim cbo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
                LlenarCatalogo(cbo, p.Tipo)
                Return cbo
            Case "FAMILIA_GASTO", "CONCEPTO_GASTO"
                Dim cbo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
                If p.Tipo = "FAMILIA_GASTO" Then LlenarFamiliasGasto(cbo) Else LlenarConceptosGasto(cbo, "")
                Return cbo
            Case "PROYECTO"
                ' Selección directa; la descripción del proyecto se
                ' despliega en el bloque informativo que ActualizarResumen llena
                ' con la respuesta del servidor.
                Dim cbo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
                LlenarProyectos(cbo)
                Return cbo
            Case "CLIENTE", "PROVEEDOR", "ARTICULO", "USUARIO"
                ' Read-only, so the key can only come from the F9 search form.
                Return New TextBox With {.ReadOnly = True, .BackColor = SystemColors.Window}
            Case Else
                Return New TextBox With {.Text = If(p.ValorDefault, "")}
        End Select
    End Function

    ''' <summary>Botón "Buscar" que abre el buscador correspondiente; al elegir
    ''' un registro deja su clave en la caja.</summary>
    Private Sub CablearBusqueda(p As ReporteParametroDTO, control As Control)
        Dim caja = TryCast(control, TextBox)
        If caja Is Nothing Then Exit Sub
        Select Case p.Tipo
            Case "CLIENTE"
                AgregarBotonBusqueda(Me, caja, "Buscar cliente (F9)",
                                     Function() New BuscarClienteForm(caja.Text, 0, False),
                                     Sub(id) ElegirYConsultar(caja, id), Nothing)
            Case "PROVEEDOR"
                AgregarBotonBusqueda(Me, caja, "Buscar proveedor (F9)",
                                     Function() New BuscarProveedorForm(caja.Text, 0, False, Nothing, False, False),
                                     Sub(id) ElegirYConsultar(caja, id), Nothing)
            Case "ARTICULO"
                AgregarBotonBusqueda(Me, caja, "Buscar articulo (F9)",
                                     Function() New BuscarArticuloForm(caja.Text, Nothing, False, False, False),
                                     Sub(id) ElegirYConsultar(caja, id), Nothing)
            Case "USUARIO"
                AgregarBotonBusqueda(Me, caja, "Buscar usuario (F9)",
                                     Function() New BuscarUsuarioForm(caja.Text),
                                     Sub(id) ElegirYConsultar(caja, id), Nothing)
        End Select
    End Sub

    ''' <summary>Deja la clave elegida en la caja y vuelve a consultar el
    ''' reporte: el cambio de filtro lo actualiza al instante.</summary>
    Private Sub ElegirYConsultar(caja As TextBox, id As Object)
        caja.Text = Convert.ToString(id)
        AutoConsultar()
    End Sub

    Private Sub LlenarCatalogo(cbo As ComboBox, tipo As String)
        cbo.Items.Add(New OpcionLista("", "(Todas)"))
        Try
            Dim tabla = If(tipo = "SUCURSAL",
                ClienteApi.ObtenerSucursalesCatalogo(),
                ClienteApi.ObtenerAlmacenesCatalogo(0, ""))
            If tabla IsNot Nothing Then
                For Each dr As DataRow In tabla.Rows
                    Dim clave = Convert.ToString(dr("id"))
                    ' Without a "nombre" column, the id is also used as the label.
                    Dim etiqueta = If(tabla.Columns.Contains("nombre"),
                                      Convert.ToString(dr("nombre")), clave)
                    cbo.Items.Add(New OpcionLista(clave, etiqueta))
                Next
            End If
        Catch
        End Try
        ' The "all" entry is added before the Try, so index 0 exists even when the catalog call
        ' fails.
        cbo.SelectedIndex = 0
    End Sub

    Private Sub LlenarFamiliasGasto(cbo As ComboBox)
        cbo.Items.Add(New OpcionLista("", "(Todas)"))
        Try
            For Each dr As DataRow In ClienteApi.ObtenerFamiliasGasto(True).Rows
                cbo.Items.Add(New OpcionLista(Convert.ToString(dr("id")),
                                              Convert.ToString(dr("nombre"))))
            Next
        Catch
        End Try
        cbo.SelectedIndex = 0
    End Sub

    Private Sub LlenarProyectos(cbo As ComboBox)
        cbo.Items.Add(New OpcionLista("", "(Todos)"))
        Try
            For Each dr As DataRow In ClienteApi.ObtenerProyectosParaFiltro().Rows
                cbo.Items.Add(New OpcionLista(Convert.ToString(dr("id")),
                                              Convert.ToString(dr("nombre"))))
            Next
        Catch
        End Try
        cbo.SelectedIndex = 0
    End Sub

    ''' <summary>Llena el filtro de concepto restringiéndolo a los
    ''' pertenecientes a la familia indicada (vacío = todos).</summary>
    Private Sub LlenarConceptosGasto(cbo As ComboBox, familiaId As String)
        ' Cleared because this runs again on every family change. The reset to index 0 below also
        ' raises this combo's own SelectedIndexChanged handlers.
        cbo.Items.Clear()
        cbo.Items.Add(New OpcionLista("", "(Todos)"))
        Try
            ' The catalog is fetched once per form and filtered locally on each family change. If
            ' the request fails, the field stays Nothing and the next call tries again.
            If conceptosFiltro Is Nothing Then conceptosFiltro = ClienteApi.ObtenerConceptosGastoParaFiltro()
            For Each dr As DataRow In conceptosFiltro.Rows
                ' Keys are compared as text, so family "7" matches familia_id 7 whatever its
                ' numeric type.
                If familiaId = "" OrElse Convert.ToString(dr("familia_id")) = familiaId Then
                    cbo.Items.Add(New OpcionLista(Convert.ToString(dr("id")),
                                                  Convert.ToString(dr("nombre"))))
                End If
            Next
        Catch
        End Try
        cbo.SelectedIndex = 0
    End Sub

    ''' <summary>Vincula los filtros "familia de gasto" y "concepto de
    ''' gasto" del reporte: el concepto sólo ofrece los pertenecientes a la
    ''' familia elegida. El catálogo de conceptos se consulta una única vez y la
    ''' restricción ocurre en la máquina del usuario, sin volver al servidor.</summary>
    Private Sub EnlazarFamiliaConConcepto()
        Dim paramFam = definicion.Parametros.FirstOrDefault(Function(x) x.Tipo = "FAMILIA_GASTO")
        Dim paramCon = definicion.Parametros.FirstOrDefault(Function(x) x.Tipo = "CONCEPTO_GASTO")
        If paramFam Is Nothing OrElse paramCon Is Nothing Then Exit Sub
        Dim cboFam = TryCast(controles(paramFam.Nombre), ComboBox)
        Dim cboCon = TryCast(controles(paramCon.Nombre), ComboBox)
        If cboFam Is Nothing OrElse cboCon Is Nothing Then Exit Sub
        AddHandler cboFam.SelectedIndexChanged,
            Sub()
                Dim fam = TryCast(cboFam.SelectedItem, OpcionLista)
                LlenarConceptosGasto(cboCon, If(fam Is Nothing, "", fam.Clave))
            End Sub
    End Sub

    Private Function FechaDefault(valor As String) As Date
        Return If(ResolverFecha(valor), Date.Today)
    End Function

    Private Function RecolectarValores() As Dictionary(Of String, String)
        Dim valores As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each p In definicion.Parametros
            If Not controles.ContainsKey(p.Nombre) Then Continue For
            Dim control = controles(p.Nombre)
            Dim valor As String = ""
            Dim dtp = TryCast(control, DateTimePicker)
            If dtp IsNot Nothing Then
                ' A fixed yyyy-MM-dd format and lowercase "true"/"false" keep the values sent to
                ' the server independent of the display format.
                valor = dtp.Value.ToString("yyyy-MM-dd")
            Else
                Dim chk = TryCast(control, CheckBox)
                If chk IsNot Nothing Then
                    valor = If(chk.Checked, "true", "false")
                Else
                    Dim combo = TryCast(control, ComboBox)
                    If combo IsNot Nothing Then
                        Dim opcion = TryCast(combo.SelectedItem, OpcionLista)
                        valor = If(opcion Is Nothing, "", opcion.Clave)
                    Else
                        valor = control.Text.Trim()
                    End If
                End If
            End If
            ' Date and BOOL controls always produce a value, so a required flag only has an effect
            ' on combos and text boxes.
            If p.Obligatorio AndAlso String.IsNullOrWhiteSpace(valor) Then
                Throw New InvalidOperationException("Falta capturar el filtro """ & p.Etiqueta & """.")
            End If
            valores(p.Nombre) = valor
        Next
        Return valores
    End Function

    Private Sub Consultar(remitente As Object, e As EventArgs)
        Try
            Dim valores = RecolectarValores()
            ' Set after the filters are read, so a missing required filter shows its message
            ' without a wait cursor.
            Cursor = Cursors.WaitCursor
            ' Con SQL de prueba se usa el endpoint de vista previa, que
            ' no requiere que el reporte esté guardado.
            tablaBase = If(String.IsNullOrWhiteSpace(sqlVistaPrevia),
                ClienteApi.EjecutarReporte(definicion.Id, valores),
                ClienteApi.ProbarReporte(sqlVistaPrevia, definicion.Tope, valores, definicion.Parametros))
            ' Runs only after the query succeeds. If the query throws, tablaBase, the summary and
            ' the grid keep their previous content.
            ActualizarResumen(valores)      ' Resumen del proyecto sobre el grid
            txtBuscar.Enabled = True        ' Ya hay resultados para buscar
            MostrarTabla()     ' Filtro "Buscar" + totales
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Reporte", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>Aplica a las columnas de la cuadrícula el ancho, la etiqueta,
    ''' la alineación y el formato definidos en el diseñador del reporte.</summary>
    Private Sub AplicarColumnas()
        If definicion.Columnas.Count = 0 Then Exit Sub
        Dim i = 0
        For Each c In definicion.Columnas
            If Not grid.Columns.Contains(c.Nombre) Then Continue For
            Dim col = grid.Columns(c.Nombre)
            col.HeaderText = c.Etiqueta
            col.Visible = c.Visible
            If c.Ancho > 0 Then col.Width = c.Ancho
            ' Las columnas se acomodan en el orden del diseñador.
            col.DisplayIndex = Math.Min(i, grid.Columns.Count - 1) : i += 1

            Select Case c.Formato
                Case "MONEDA" : col.DefaultCellStyle.Format = FormatoPos.FormatoGrid() : col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                Case "CANTIDAD" : col.DefaultCellStyle.Format = FormatoPos.FormatoGrid() : col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                Case "ENTERO" : col.DefaultCellStyle.Format = "0" : col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                Case "PORCENTAJE" : col.DefaultCellStyle.Format = "N2" : col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                Case "FECHA" : col.DefaultCellStyle.Format = FormatoPos.FormatoFecha
                Case "FECHA_HORA" : col.DefaultCellStyle.Format = FormatoPos.FormatoFechaHora
                Case "TEXTO" : col.DefaultCellStyle.Format = ""
            End Select

            ' Runs after the format block, so an explicit alignment overrides the right alignment
            ' set for numeric formats.
            Select Case c.Alineacion
                Case "IZQUIERDA" : col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                Case "CENTRO" : col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                Case "DERECHA" : col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End Select
        Next
    End Sub

    ''' <summary>Agrega al final una fila de totales (etiqueta "TOTAL"
    ''' en negritas bajo la primera columna de texto) con la suma de las columnas
    ''' que el reporte marcó para totalizar. Se calcula sobre la tabla ya
    ''' filtrada, así refleja siempre el contenido actual.</summary>
    Private Sub AgregarRenglonDeTotales(tabla As DataTable)
        Dim cols = definicion.Columnas.Where(Function(c) c.Totalizar AndAlso tabla.Columns.Contains(c.Nombre)).ToList()
        If cols.Count = 0 OrElse tabla.Rows.Count = 0 Then Exit Sub

        Dim renglon = tabla.NewRow()
        Dim etiquetaPuesta = False
        For Each dc As DataColumn In tabla.Columns
            Dim col = cols.FirstOrDefault(Function(c) String.Equals(c.Nombre, dc.ColumnName, StringComparison.OrdinalIgnoreCase))
            ' A column marked to total that is not numeric gets no sum. Null cells are skipped,
            ' not counted as zero.
            If col IsNot Nothing AndAlso EsNumerica(dc.DataType) Then
                Dim total As Decimal = 0
                For Each r As DataRow In tabla.Rows
                    If Not IsDBNull(r(dc)) Then total += Convert.ToDecimal(r(dc))
                Next
                ' The sum goes back into the column's own type. If the conversion fails, the cell
                ' is left empty. For example, a Short column totalling 40,000 (more than 32,767)
                ' shows no total.
                Try : renglon(dc) = Convert.ChangeType(total, dc.DataType) : Catch : End Try
            ElseIf Not etiquetaPuesta AndAlso dc.DataType Is GetType(String) Then
                renglon(dc) = "TOTAL" : etiquetaPuesta = True
            End If
        Next
        tabla.Rows.Add(renglon)
        ConteoGrid.FijarRenglonesExtra(grid, 1)        ' el renglón de totales no cuenta en el "X renglones"
        If grid.Rows.Count > 0 Then
            ' The totals row was added last to the bound table, so it is the grid's last row.
            grid.Rows(grid.Rows.Count - 1).DefaultCellStyle.Font = New Font(grid.Font, FontStyle.Bold)
        End If
    End Sub

    Private Function EsNumerica(tipo As Type) As Boolean
        Return tipo Is GetType(Decimal) OrElse tipo Is GetType(Double) OrElse tipo Is GetType(Single) OrElse
               tipo Is GetType(Integer) OrElse tipo Is GetType(Long) OrElse tipo Is GetType(Short)
    End Function

    Private Sub Imprimir(remitente As Object, e As EventArgs)
        ' Zero rows means no query has run yet or the result was empty. In both cases there is no
        ' totals row.
        If grid.Rows.Count = 0 Then
            MessageBox.Show("No hay nada que imprimir: consulta primero.", "Imprimir", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        ImprimirGrid(grid, definicion.Nombre, DescripcionDeFiltros(),
                     (If(definicion.Firmas, "")).Split(","c).ToList(), Nothing)
    End Sub

    Private Function DescripcionDeFiltros() As String
        Dim partes As New List(Of String)
        For Each p In definicion.Parametros
            If Not controles.ContainsKey(p.Nombre) Then Continue For
            Dim control = controles(p.Nombre)
            Dim texto As String
            Dim dtp = TryCast(control, DateTimePicker)
            If dtp IsNot Nothing Then
                texto = dtp.Value.ToString(FormatoPos.FormatoFecha)
            Else
                Dim combo = TryCast(control, ComboBox)
                texto = If(combo IsNot Nothing, Convert.ToString(combo.SelectedItem), control.Text)
            End If
            If Not String.IsNullOrWhiteSpace(texto) Then partes.Add(p.Etiqueta & ": " & texto)
        Next
        ' vbLf puts the project summary on its own line below the filters.
        If textoResumen <> "" Then partes.Add(vbLf & textoResumen)
        Return String.Join("   ", partes)
    End Function

End Class
