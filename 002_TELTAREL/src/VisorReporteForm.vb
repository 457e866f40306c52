Imports ReportesPos
Imports TELTAREL.Core

''' <summary>
''' Ventana reutilizable para CONSULTAR un reporte: arma los controles de los
''' parámetros desde la definición, llena el grid con <see cref="ClienteApi.EjecutarReporte"/>
''' y reusa <see cref="ModImpresionGrid"/> para imprimir.
'''
''' Lleva un buscador integrado debajo de los parámetros y, a los lados de los parámetros
''' con búsqueda (clientes, proveedores, artículos, usuarios), un botoncito con lupa para buscar
''' en pantallas con filtros.
''' </summary>
Public Class VisorReporteForm
    Inherits Form

    Private ReadOnly definicion As ReporteDTO
    ' Cuando el visor se abre desde la pantalla de Reportes se le pasa el SQL (puede
    ' estar sin guardar) y se hace la vista previa con ClienteApi.ProbarReporte en vez de
    ' ejecutar el reporte persistido por id.
    Private ReadOnly sqlVistaPrevia As String
    Private ReadOnly grpFiltros As New GroupBox
    Private ReadOnly grid As New DataGridView
    ' Controles de los parámetros (clave = Nombre del parámetro)
    Private ReadOnly controles As New Dictionary(Of String, Control)(StringComparer.OrdinalIgnoreCase)
    ' Aviso en el pie (la descripción del reporte)
    Private ReadOnly lblAviso As New Label
    ' Buscador global que filtra el grid de los datos ya traídos (sin reconsultar).
    Private ReadOnly txtBuscar As New TextBox
    ''' <summary>
    ''' Raw result of the last successful query; the totals row is never added to it.
    ''' </summary>
    Private tablaBase As DataTable  ' resultado crudo de la última consulta
    Private listo As Boolean        ' True ya terminó el constructor
    ' Franja que muestra arriba el resumen de los excedentes (ampliaciones) del
    ' proyecto activo.
    Private ReadOnly lblResumen As New Label
    ' Texto plano del resumen (se agrega al encabezado de la impresión).
    Private textoResumen As String = ""
    ' Campos para reacomodar los filtros al redimensionar.
    Private ReadOnly campos As New List(Of CampoFiltro)
    Private campoBuscar As CampoFiltro
    Private columnasFiltros As Integer = 3
    Private limpiandoOpuesto As Boolean

    ' Conceptos de gasto ya en memoria, para no ir al backend en cada cambio
    ' de familia. Nothing = aún sin pedir.
    Private conceptosFiltro As DataTable

    Public Sub New(definicion As ReporteDTO)
        Me.New(definicion, Nothing)
    End Sub

    ''' <param name="sqlVistaPrevia">SQL a "vista previa"; Nothing para ejecutar el reporte persistido.</param>
    Public Sub New(definicion As ReporteDTO, sqlVistaPrevia As String)
        Me.definicion = definicion
        Me.sqlVistaPrevia = sqlVistaPrevia
        Text = If(String.IsNullOrWhiteSpace(sqlVistaPrevia),
                  definicion.Nombre,
                  "Vista previa: " & definicion.Nombre)
        Width = 1500 : Height = 880 : MinimumSize = New Size(760, 460)
        StartPosition = FormStartPosition.CenterScreen
        Construir()
        TemaVisual.AplicarTema(Me)
        If definicion.Tope > 0 Then ConteoGrid.FijarTope(grid, definicion.Tope)
        If Not String.IsNullOrWhiteSpace(definicion.Sustantivo) Then
            ConteoGrid.FijarSustantivo(grid, definicion.Sustantivo)
        End If

        ' De entrada se recolectan los filtros por defecto y se consulta, para no
        ' obligar al usuario a picar "Consultar" para ver algo (vale también en
        ' modo de vista previa, donde el SQL va armado en la memoria).
        ' Si hay parámetros obligatorios, dejamos que el usuario los llene
        ' antes de la primera consulta.
        If Not definicion.Parametros.Any(Function(p) p.Obligatorio) Then Consultar(Nothing, EventArgs.Empty)
        ' Set only after the first query. Combo events raised while the form is built reach
        ' AutoConsultar and LimpiarOpuesto while listo is False, and they are ignored.
        listo = True
    End Sub

    ''' <summary>
    ''' Abierto desde otra pantalla (Estadisticas): el reporte con los filtros ya puestos en
    ''' <paramref name="valores"/> (nombre del parametro -> valor; "buscar" va al buscador) y un
    ''' boton para regresar a ella.
    ''' </summary>
    Public Sub New(definicion As ReporteDTO, valores As Dictionary(Of String, String), origen As Form, nombreOrigen As String)
        Me.New(definicion, Nothing)
        listo = False
        For Each v In valores
            Dim c As Control = If(String.Equals(v.Key, "buscar", StringComparison.OrdinalIgnoreCase), txtBuscar, Nothing)
            If c Is Nothing AndAlso Not controles.TryGetValue(v.Key, c) Then Continue For
            If TypeOf c Is DateTimePicker Then
                CType(c, DateTimePicker).Value = FechaDefault(v.Value)
            ElseIf TypeOf c Is CheckBox Then
                CType(c, CheckBox).Checked = String.Equals(v.Value, "true", StringComparison.OrdinalIgnoreCase)
            ElseIf TypeOf c Is ComboBox Then
                Dim cbo = CType(c, ComboBox)
                cbo.SelectedItem = cbo.Items.OfType(Of OpcionLista)().FirstOrDefault(Function(o) o.Clave = v.Value)
            Else
                c.Text = v.Value
            End If
        Next
        listo = True
        Navegacion.Registrar(Me, origen)
        Dim btnRegresar As New Button With {.Name = "btnRegresarOrigen", .Text = "← Regresar a " & nombreOrigen, .Width = 200, .Height = 28,
                                            .Location = New Point(grpFiltros.Width - 350, 24), .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        AddHandler btnRegresar.Click, Sub() Close()
        grpFiltros.Controls.Add(btnRegresar)
        Consultar(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>Re-consulta sola cuando cambia un filtro (lo dispara DibujarFiltros).</summary>
    Private Sub AutoConsultar()
        If Not listo OrElse limpiandoOpuesto Then Return
        Try
            ' Used only as validation. A missing mandatory filter throws InvalidOperationException
            ' and the automatic query is skipped silently, while the Consultar button shows the
            ' message.
            RecolectarValores() ' si falta un obligatorio, no se consulta
        Catch ex As InvalidOperationException
            Return
        End Try
        Consultar(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Llena el grid con la <see cref="tablaBase"/>, filtrada por el texto del
    ''' buscador.
    ''' </summary>
    Private Sub MostrarTabla()
        If tablaBase Is Nothing Then Return
        Dim texto As String = txtBuscar.Text.Trim
        Dim vista As DataView = tablaBase.DefaultView
        vista.RowFilter = FiltroDeTexto(texto)
        ' ToTable copies the filtered rows, so the totals row added below goes into this copy and
        ' tablaBase keeps only the raw result. Refiltering never sums an earlier totals row.
        Dim tabla As DataTable = vista.ToTable
        grid.DataSource = tabla
        AplicarColumnas()
        ' El renglón de los totales se agrega al fondo de la tabla filtrada. El
        ' renglón extra se pone a 0 aquí y AgregarRenglonDeTotales lo sube a 1 de
        ' nuevo (si la consulta trajo filas para totalizar).
        ConteoGrid.FijarRenglonesExtra(grid, 0)
        AgregarRenglonDeTotales(tabla)

        ' Ampliaciones (excedentes): se localiza la columna por su nombre canónico
        ' "ampliacion" y se resaltan los renglones que la traen.
        PintarAmpliaciones()

        ' El conteo refleja el buscador: si el texto está vacío se pasa -1; si hay
        ' búsqueda se pasa el total de la tabla base y el label mostrará
        ' "X de [total] ...".
        ConteoGrid.FijarTotal(grid, If(texto = "", -1, tablaBase.Rows.Count))
        ConteoGrid.Refrescar(grid)
    End Sub

    ''' <summary>
    ''' Donde hayan excedentes pinta el renglón del reporte en azul (marcándolos).
    ''' </summary>
    Private Sub PintarAmpliaciones()
        If Not grid.Columns.Contains("ampliacion") Then Return
        For Each r As DataGridViewRow In grid.Rows
            ' Any non-empty value, including text, marks the row.
            If Not Convert.ToString(r.Cells("ampliacion").Value) = "" Then
                r.DefaultCellStyle.ForeColor = Color.FromArgb(0, 70, 190)
                r.DefaultCellStyle.BackColor = Color.FromArgb(222, 235, 255)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Expresión de filtro por Texto que se usara para poder llenar el grid de los datos ya traidos.
    ''' </summary>
    Private Function FiltroDeTexto(texto As String) As String
        If texto = "" Then Return ""
        ' Escapes the text for a DataView LIKE: quotes are doubled, and [, % and * are wrapped in
        ' brackets so they match literally. Example: 50% on column nombre becomes [nombre] LIKE
        ' '%50[%]%'.
        Dim t As String = texto.Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
        Dim cond As List(Of String) = (
            From columna In tablaBase.Columns.Cast(Of DataColumn)()
            Where columna.DataType Is GetType(String)
            Select "[" & columna.ColumnName.Replace("]", "\]") & "] LIKE '%" & t & "%'").ToList
        ' With no text columns the filter is empty and every row stays visible.
        Return If(cond.Count = 0, "", String.Join(" OR ", cond))
    End Function

    ''' <summary>
    ''' Construye la UI del panel principal, con el buscador, la barra de conteo, las descripciones, etc.
    ''' </summary>
    Private Sub Construir()
        Padding = New Padding(16, 12, 16, 4) ' deja aire arriba/abajo/izq/der

        ' --- Área de filtros ---
        Dim anchoUtil As Integer = ClientSize.Width - 32
        ' Altura pre-calculada para los filtros (3 por renglón, cada renglón 34 px).
        Dim altoGroup As Integer = AltoNecesarioFiltros()

        grpFiltros.Text = "Filtros"
        grpFiltros.SetBounds(16, 12, anchoUtil, altoGroup)
        DibujarFiltros()
        Dim btn As New Button With {.Text = "Consultar", .Width = 120, .Height = 28}
        ' Placed using the group box width before it is docked; the right anchor keeps it at the
        ' right edge when the width changes.
        btn.Location = New Point(grpFiltros.Width - 140, 24)
        btn.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler btn.Click, AddressOf Consultar
        grpFiltros.Controls.Add(btn)

        ' --- Grid ---
        ' El contenedor lleva padding arriba para separar el buscador de la tabla.
        Dim contGrid As New Panel With {.Dock = DockStyle.Fill,
                                        .Padding = New Padding(0, 10, 0, 0)}
        grid.Dock = DockStyle.Fill
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        contGrid.Controls.Add(grid)
        lblResumen.Visible = False ' oculto, reaparece solo al consultar
        lblResumen.Font = New Font(Font, FontStyle.Bold)
        lblResumen.BackColor = Color.FromArgb(222, 235, 255)
        lblResumen.ForeColor = Color.FromArgb(0, 70, 190)
        lblResumen.TextAlign = ContentAlignment.MiddleLeft
        lblResumen.AutoEllipsis = True
        lblResumen.Dock = DockStyle.Top ' queda arriba del grid
        lblResumen.Height = 30
        ' Same rule: the strip docks at the top and the grid fills the space below it.
        contGrid.Controls.Add(lblResumen)

        ' --- Pie: Imprimir y aviso ---
        Dim pnlPie As New Panel With {.Dock = DockStyle.Bottom, .Height = 42, .Width = anchoUtil}
        Dim btnImprimir As New Button With {.Text = "Imprimir", .Width = 120, .Height = 30}
        btnImprimir.Location = New Point(0, 6)
        AddHandler btnImprimir.Click, AddressOf Imprimir
        pnlPie.Controls.Add(btnImprimir)

        ' Docked controls are laid out from the last added to the first. The filters take the top
        ' and the footer the bottom before the grid fills what is left, so keep this order.
        Controls.Add(contGrid) ' primero el grid, que va lleno
        Controls.Add(pnlPie)
        grpFiltros.Dock = DockStyle.Top ' después los filtros arriba
        Controls.Add(grpFiltros)

        lblAviso.SetBounds(134, 10, anchoUtil - 134, 22)
        lblAviso.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblAviso.ForeColor = Color.DimGray
        lblAviso.AutoEllipsis = True
        lblAviso.Text = If(String.IsNullOrWhiteSpace(definicion.Descripcion), "", definicion.Descripcion)
        pnlPie.Controls.Add(lblAviso)
        Dim tip As New ToolTip
        tip.SetToolTip(lblAviso, lblAviso.Text)
    End Sub

    ''' <summary>
    ''' Actualiza el texto con los excedentes (ampliaciones) del proyecto activo.
    ''' </summary>
    Private Sub ActualizarResumen(valores As Dictionary(Of String, String))
        textoResumen = ""
        Dim pCat = definicion.Parametros.FirstOrDefault(Function(x) x.Tipo = "PROYECTO")
        Dim pid As Integer
        If pCat IsNot Nothing AndAlso valores.ContainsKey(pCat.Nombre) _
           AndAlso Integer.TryParse(valores(pCat.Nombre), pid) AndAlso pid > 0 Then
            Try
                Dim resumen = ClienteApi.ObtenerResumenProyecto(pid)
                If resumen IsNot Nothing Then
                    textoResumen = "Presupuesto original " & FormatoPos.Moneda(resumen.PresupuestoInicial) &
                                   "   |   Ejercido " & FormatoPos.Moneda(resumen.Ejercido) &
                                   "   |   Por ejercer " & FormatoPos.Moneda(resumen.Presupuesto - resumen.Ejercido) &
                                   "   |   Excedentes (ampliaciones) " & FormatoPos.Moneda(resumen.Ampliado) &
                                   "   |   Presupuesto final " & FormatoPos.Moneda(resumen.Presupuesto)
                End If
            Catch
                ' Any error hides the strip instead of stopping the query.
                textoResumen = ""
            End Try
        End If
        ' La franja solo se muestra si hay resumen.
        lblResumen.Text = textoResumen
        lblResumen.Visible = (textoResumen <> "")
    End Sub

    ''' <summary>
    ''' Calcula el alto necesario para dibujar los filtros con su layout en columnas.
    ''' </summary>
    Private Function AltoNecesarioFiltros() As Integer
        Const ALTO_LINEA As Integer = 34
        Dim columnasExtra As Integer
        ' "/" is floating-point division, so a partial row rounds up; the added row is for the
        ' search box. Example: 7 parameters give 3 rows plus 1, so 30 + 4 * 34 + 12 = 178 px.
        Dim renglones As Integer = Math.Ceiling(definicion.Parametros.Count / 3)
        columnasExtra = renglones + 1
        Return 30 + (columnasExtra * ALTO_LINEA) + 12
    End Function


    ''' <summary>
    ''' Dibuja los filtros en un layout en columnas (de 3 por renglon, de izquierda a derecha).
    ''' </summary>
    Private Sub DibujarFiltros()
        Const COLUMNAS As Integer = 3
        Const ALTO_LINEA As Integer = 34


        Dim x As Integer = 16
        Dim y As Integer = 26
        Dim contConcepto As Integer = 0
        For Each p In definicion.Parametros
            Dim ctlFiltro As Control = CrearControl(p)
            controles(p.Nombre) = ctlFiltro

            ' Se cuentan los controles de antes para ubicar los nuevos y poderlos mover.
            Dim antes As Integer = grpFiltros.Controls.Count
            UiHelpers.AgregarCampo(grpFiltros, p.Etiqueta, x, y, ctlFiltro,
                                    AnchoDe(p), 24, UiHelpers.AnchoLabelCompacto, Nothing)
            CablearBusqueda(p, ctlFiltro)
            ' The list is taken after CablearBusqueda. Every control added to the group box since
            ' antes, including anything CablearBusqueda added, moves together in Mover.
            campos.Add(New CampoFiltro With {
                    .Controles = grpFiltros.Controls.Cast(Of Control)().Skip(antes).ToList,
                    .X = x, .Y = y})

            ' Si el tipo del filtro es PROYECTO, CONCEPTO_GASTO O FAMILIA_GASTO
            ' se limpian los opuestos para que no queden conceptos no validos.
            Dim combo = TryCast(ctlFiltro, ComboBox)
            If combo IsNot Nothing Then
                If p.Tipo = "PROYECTO" OrElse p.Tipo = "FAMILIA_GASTO" OrElse p.Tipo = "CONCEPTO_GASTO" Then
                    Dim ptipo = p.Tipo
                    ' Each handler captures its own combo and type, so it clears relative to the
                    ' field that changed.
                    AddHandler combo.SelectedIndexChanged, Sub() LimpiarOpuesto(combo, ptipo)
                End If
                ' Handlers run in the order they were added. For project and expense combos,
                ' LimpiarOpuesto clears the opposite filters first, so this single query already
                ' sees them cleared.
                AddHandler combo.SelectedIndexChanged, Sub() AutoConsultar()
            End If

            ' Maneja la disposición en el layout para ponerlos a lo ancho.
            contConcepto += 1
            If contConcepto >= COLUMNAS Then
                contConcepto = 0
                x = 16
                y += ALTO_LINEA
            Else
                x += 330
            End If
        Next

        ' Empareja las familias de gasto (los conceptos se filtran por familia)
        EnlazarFamiliaConConcepto()

        ' Buscador global: va al final, después del último parámetro (avanza un
        ' renglón si el último renglón de parámetros quedó incompleto).
        If contConcepto > 0 Then y += ALTO_LINEA
        Dim hayArticulo As Boolean = definicion.Columnas.Any(
                Function(c) String.Equals(c.Nombre, "articulo",
                                          StringComparison.OrdinalIgnoreCase))
        ' MostrarTabla does nothing until a query has filled tablaBase, so the box stays disabled
        ' until then.
        txtBuscar.Enabled = False ' se activa al traer datos
        Dim antesBuscar As Integer = grpFiltros.Controls.Count
        UiHelpers.AgregarCampo(grpFiltros, If(hayArticulo, "Buscar artículo", "Buscar"),
                               16, y, txtBuscar, 320, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        campoBuscar = New CampoFiltro With {
             .Controles = grpFiltros.Controls.Cast(Of Control)().Skip(antesBuscar).ToList,
             .X = 16, .Y = y}
        ' Searching only refilters the rows already fetched; it never calls the backend.
        AddHandler txtBuscar.TextChanged, AddressOf MostrarTabla
        ' Reacomoda los campos al cambiar el ancho del marco.
        AddHandler grpFiltros.Resize, AddressOf ReacomodarFiltros
    End Sub

    ''' <summary>
    ''' Reacomoda los filtros según el ancho del frame.
    ''' </summary>
    Private Sub ReacomodarFiltros()
        If campos.Count = 0 OrElse grpFiltros.Width < 200 Then Return
        Const ANCHO_CELDA As Integer = 330
        Const ALTO_LINEA As Integer = 34
        Const X_INI As Integer = 16
        ' Fits as many 330 px cells as the width allows, between 1 and 3, after a 16 px margin and
        ' 150 px kept on the right. Example: a client width of 1100 gives (1100 - 166) \ 330 = 2
        ' columns.
        Dim columnas = Math.Max(1, Math.Min(3, (grpFiltros.ClientSize.Width - X_INI - 150) \ ANCHO_CELDA))
        ' columnasFiltros starts at 3 to match the layout DibujarFiltros draws, so nothing moves
        ' until the column count really changes. This also stops the Height change below, which
        ' raises Resize again, from reflowing a second time.
        If columnas = columnasFiltros Then Return
        columnasFiltros = columnas
        grpFiltros.SuspendLayout()
        Dim y = 26
        For j = 0 To campos.Count - 1
            Dim col = j Mod columnas
            If j > 0 AndAlso col = 0 Then y = y + ALTO_LINEA
            Mover(campos(j), X_INI + col * ANCHO_CELDA, y)
        Next
        y = y + ALTO_LINEA
        If campoBuscar IsNot Nothing Then Mover(campoBuscar, X_INI, y)
        grpFiltros.ResumeLayout()
        ' One row below the search box plus a 12 px bottom margin. Example: 5 filters in 2 columns
        ' sit at y 26, 60 and 94, the search box goes to 128, and the height becomes 174.
        grpFiltros.Height = y + ALTO_LINEA + 12
    End Sub

    ''' <summary>
    ''' Mueve los filtros.
    ''' </summary>
    Private Shared Sub Mover(c As CampoFiltro, x As Integer, y As Integer)
        ' Shifts by the difference from the stored origin, so the label, the field and any button
        ' keep their relative positions.
        Dim difX = x - c.X, difY = y - c.Y
        If difX = 0 AndAlso difY = 0 Then Return
        For Each ctl In c.Controles
            ctl.Location = New Point(ctl.Left + difX, ctl.Top + difY)
        Next
        c.X = x : c.Y = y
    End Sub

    ''' <summary>
    ''' Limpia los filtros opuestos al que se acaba de escoger; la bandera limpiandoOpuesto
    ''' evita que la propia limpieza vuelva a disparar este método o la consulta.
    ''' Si se escoge un proyecto se vacían la familia y el concepto; si se escoge una
    ''' familia o un concepto se vacía el proyecto.
    ''' </summary>
    Private Sub LimpiarOpuesto(origen As ComboBox, tipo As String)
        If limpiandoOpuesto OrElse Not listo Then Return
        Dim opcion = TryCast(origen.SelectedItem, OpcionLista)
        ' Se limpian los opuestos solo si se escogio una opción real.
        If opcion Is Nothing OrElse opcion.Clave = "" Then Return
        limpiandoOpuesto = True
        Try
            For Each p In definicion.Parametros
                ' A project clears family and concept; a family or a concept clears only the
                ' project.
                Dim limpiar As Boolean = (If(tipo = "PROYECTO",
                               p.Tipo = "FAMILIA_GASTO" OrElse p.Tipo = "CONCEPTO_GASTO",
                               p.Tipo = "PROYECTO"))
                If tipo = "CONCEPTO_GASTO" AndAlso p.Tipo = "FAMILIA_GASTO" Then limpiar = False
                If Not limpiar OrElse Not controles.ContainsKey(p.Nombre) Then Continue For
                Dim cb = TryCast(controles(p.Nombre), ComboBox)
                If cb IsNot Nothing AndAlso cb.Items.Count > 0 Then cb.SelectedIndex = 0
            Next
        Finally
            ' Reset in Finally so that a failure while clearing does not block every later query.
            limpiandoOpuesto = False
        End Try
    End Sub

    ''' <summary>
    ''' Traduce el tipo del filtro a un ancho de control acorde al tamaño.
    ''' </summary>
    Private Function AnchoDe(p As ReporteParametroDTO) As Integer
        Select Case p.Tipo
            Case "FECHA" : Return 130
            Case "BOOL" : Return 24
            Case "SUCURSAL", "ALMACEN", "LISTA" : Return 200
            Case "CLIENTE", "PROVEEDOR", "ARTICULO", "USUARIO" : Return 170
            Case Else : Return 200
        End Select
    End Function

    ''' <summary>
    ''' Determina el control con el que se capturará cada filtro.
    ''' </summary>
    Private Function CrearControl(p As ReporteParametroDTO) As Control
        Select Case p.Tipo
            Case "FECHA"
                Return New DateTimePicker With {.Format = DateTimePickerFormat.Short,
                                                .Value = FechaDefault(p.ValorDefault)}
            Case "BOOL"
                Return New CheckBox With {.Text = "", ' el texto lo pone la etiqueta
                                          .Checked = String.Equals(p.ValorDefault, "true", StringComparison.OrdinalIgnoreCase)}
            Case "LISTA"
                Dim cboLista As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
                cboLista.Items.Add(New OpcionLista("", "(Todos)"))
                ' Opciones = renglones "valor" o "valor=Etiqueta" (las arma el diseñador)
                Dim opciones = If(p.Opciones, "").Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                For Each o In opciones
                    Dim partes = o.Split({"="c}, 2)
                    Dim valor = partes(0).Trim
                    Dim texto = If(partes.Length > 1, partes(1).Trim, valor)
                    cboLista.Items.Add(New OpcionLista(valor, texto))
                Next
                cboLista.SelectedIndex = 0
                Return cboLista
            Case "SUCURSAL", "ALMACEN"
                ' Se ofrecen los catálogos; el valor que se envía como parámetro
                ' es el id, la etiqueta es el nombre.
                Dim cbo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
                LlenarCatalogo(cbo, p.Tipo)
                Return cbo
            Case "FAMILIA_GASTO", "CONCEPTO_GASTO"
                ' Misma grilla de conceptos, en dos niveles, tal cual la ve la pantalla de
                ' solicitudes. El valor enviado como parámetro es el id.
                Dim cbo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
                ' The concept combo starts with the concepts of every family.
                ' EnlazarFamiliaConConcepto narrows it when a family is picked.
                If p.Tipo = "FAMILIA_GASTO" Then LlenarFamiliasGasto(cbo) Else LlenarConceptosGasto(cbo, "")
                Return cbo
            Case "PROYECTO"
                ' Los proyectos para filtro; el valor enviado como parámetro es el id.
                Dim cbo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
                LlenarProyectos(cbo)
                Return cbo
            Case "CLIENTE", "PROVEEDOR", "ARTICULO", "USUARIO"
                ' Para CLIENTE, PROVEEDOR, ARTICULO y USUARIO el usuario NO teclea un id:
                ' solo selecciona el registro desde la ventana de búsqueda y el id
                ' elegido queda en el Text del control. El texto se completa solo
                ' con el botón de lupa definida por AgregarBotonBusqueda.
                Return New TextBox With {.ReadOnly = True, .BackColor = SystemColors.Window}
            Case Else
                Return New TextBox With {.Text = If(p.ValorDefault, "")}
        End Select
    End Function

    ''' <summary>
    ''' Le agrega a los controles de búsqueda el botón de lupa que abre la
    ''' ventana de búsqueda correspondiente.
    ''' </summary>
    Private Sub CablearBusqueda(p As ReporteParametroDTO, ctlFiltro As Control)
        Dim caja = TryCast(ctlFiltro, TextBox)
        If caja Is Nothing Then Return
        Select Case p.Tipo
            Case "CLIENTE"
                modBusquedaRapida.AgregarBotonBusqueda(Me, caja, "Buscar cliente (F9)",
                    Function() New BuscarClienteForm(caja.Text, 0, False),
                    Sub(id) ElegirYConsultar(caja, id), Nothing)
            Case "PROVEEDOR"
                modBusquedaRapida.AgregarBotonBusqueda(Me, caja, "Buscar proveedor (F9)",
                    Function() New BuscarProveedorForm(caja.Text, 0, False, Nothing, False, False),
                    Sub(id) ElegirYConsultar(caja, id), Nothing)
            Case "ARTICULO"
                modBusquedaRapida.AgregarBotonBusqueda(Me, caja, "Buscar articulo (F9)",
                    Function() New BuscarArticuloForm(caja.Text, Nothing, False, False, False, False),
                    Sub(id) ElegirYConsultar(caja, id), Nothing)
            Case "USUARIO"
                modBusquedaRapida.AgregarBotonBusqueda(Me, caja, "Buscar usuario (F9)",
                    Function() New BuscarUsuarioForm(caja.Text),
                    Sub(id) ElegirYConsultar(caja, id), Nothing)
        End Select
    End Sub

    ''' <summary>
    ''' Guarda el id elegido en la caja y dispara la consulta automática.
    ''' </summary>
    Private Sub ElegirYConsultar(caja As TextBox, id As Object)
        caja.Text = Convert.ToString(id)
        AutoConsultar()
    End Sub

    ''' <summary>
    ''' Llena el control con catálogos: cada renglón muestra el nombre y guarda
    ''' el id.
    ''' </summary>
    Private Sub LlenarCatalogo(cbo As ComboBox, tipo As String)
        cbo.Items.Add(New OpcionLista("", "(Todas)"))
        Try
            Dim datos As DataTable =
                If(tipo = "SUCURSAL",
                   ClienteApi.ObtenerSucursalesCatalogo(),
                   ClienteApi.ObtenerAlmacenesCatalogo(0, ""))
            If datos IsNot Nothing Then
                For Each r As DataRow In datos.Rows
                    ' Each catalog row needs an "id" column. When "nombre" is missing, the id is
                    ' shown as the label.
                    Dim clave = Convert.ToString(r("id"))
                    Dim texto As String = If(datos.Columns.Contains("nombre"),
                                             Convert.ToString(r("nombre")),
                                             clave)
                    cbo.Items.Add(New OpcionLista(clave, texto))
                Next
            End If
        Catch
            ' Si no hubiera conexión, el control queda vacío: el usuario no podrá
            ' mandar un valor pero al menos no truena la ventana.
        End Try
        ' Set before DibujarFiltros attaches any SelectedIndexChanged handler, so it triggers no
        ' query.
        cbo.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Llena el control con familias de gasto activas para usar como filtro.
    ''' </summary>
    Private Sub LlenarFamiliasGasto(cbo As ComboBox)
        cbo.Items.Add(New OpcionLista("", "(Todas)"))
        Try
            For Each r As DataRow In ClienteApi.ObtenerFamiliasGasto(True).Rows
                cbo.Items.Add(New OpcionLista(Convert.ToString(r("id")),
                                              Convert.ToString(r("nombre"))))
            Next
        Catch
            ' Sin conexión el combo queda solo con el renglón de "(Todas)".
        End Try
        cbo.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Llena el control con los proyectos.
    ''' </summary>
    Private Sub LlenarProyectos(cbo As ComboBox)
        cbo.Items.Add(New OpcionLista("", "(Todos)"))
        Try
            For Each r As DataRow In ClienteApi.ObtenerProyectosParaFiltro().Rows
                cbo.Items.Add(New OpcionLista(Convert.ToString(r("id")),
                                              Convert.ToString(r("nombre"))))
            Next
        Catch
            ' Sin conexión el combo queda solo con el renglón de "(Todos)".
        End Try
        cbo.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Llena el segundo nivel de la grilla de gastos con los conceptos de UNA
    ''' familia (o todos, si familiaId viene vacía), de los renglones que ya
    ''' trajimos.
    ''' </summary>
    Private Sub LlenarConceptosGasto(cbo As ComboBox, familiaId As String)
        ' Called again on every family change, so the previous list is discarded first.
        cbo.Items.Clear()
        cbo.Items.Add(New OpcionLista("", "(Todos)"))
        Try
            ' Fetched once and reused for every family change. If the call fails it stays Nothing
            ' and is tried again on the next change.
            If conceptosFiltro Is Nothing Then conceptosFiltro = ClienteApi.ObtenerConceptosGastoParaFiltro()
            For Each r As DataRow In conceptosFiltro.Rows
                ' Ids are compared as strings; an empty familiaId lists every concept.
                If familiaId = "" OrElse Convert.ToString(r("familia_id")) = familiaId Then
                    cbo.Items.Add(New OpcionLista(Convert.ToString(r("id")),
                                                  Convert.ToString(r("nombre"))))
                End If
            Next
        Catch
            ' Sin conexión el combo queda solo con el renglón de "(Todos)".
        End Try
        cbo.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Si el reporte trae, además de la familia de gasto, el concepto de gasto,
    ''' ata el segundo nivel (conceptos) al cambio de familia.
    ''' </summary>
    Private Sub EnlazarFamiliaConConcepto()
        ' Only the first parameter of each type is linked.
        Dim pFamilia = definicion.Parametros.FirstOrDefault(Function(x) x.Tipo = "FAMILIA_GASTO")
        Dim pConcepto = definicion.Parametros.FirstOrDefault(Function(x) x.Tipo = "CONCEPTO_GASTO")
        If pFamilia Is Nothing OrElse pConcepto Is Nothing Then Return
        Dim comboFamilia = TryCast(controles(pFamilia.Nombre), ComboBox)
        Dim comboConcepto = TryCast(controles(pConcepto.Nombre), ComboBox)
        If comboFamilia Is Nothing OrElse comboConcepto Is Nothing Then Return
        AddHandler comboFamilia.SelectedIndexChanged,
            Sub()
                Dim op = TryCast(comboFamilia.SelectedItem, OpcionLista)
                ' "(Todas)" has an empty key, so picking it lists all concepts again.
                LlenarConceptosGasto(comboConcepto, If(op Is Nothing, "", op.Clave))
            End Sub
    End Sub

    ''' <summary>
    ''' The controls of one filter field and the origin they were last placed at, so Mover can shift
    ''' them together.
    ''' </summary>
    Private Class CampoFiltro
        Public Controles As List(Of Control)
        Public X As Integer
        Public Y As Integer
    End Class

    ''' <summary>
    ''' Combo item: the combo shows the label through ToString, and Clave is what gets sent as the
    ''' parameter value.
    ''' </summary>
    Private Class OpcionLista
        Public ReadOnly Clave As String
        Private ReadOnly etiqueta As String
        Public Sub New(clave As String, etiqueta As String)
            Me.Clave = clave : Me.etiqueta = etiqueta
        End Sub
        Public Overrides Function ToString() As String
            Return etiqueta
        End Function
    End Class

    ''' <summary>
    ''' Resuelve el valor default de una fecha (vacío o inválido => hoy).
    ''' </summary>
    Private Function FechaDefault(valor As String) As Date
        Return If(ResolverFecha(valor), Date.Today)
    End Function

    ''' <summary>
    ''' Lee los controles de filtros y arma el diccionario de valores
    ''' Si falta un parámetro obligatorio, manda un error para que el usuario lo llene.
    ''' </summary>
    Private Function RecolectarValores() As Dictionary(Of String, String)
        Dim valores As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each p In definicion.Parametros
            If Not controles.ContainsKey(p.Nombre) Then Continue For
            Dim c As Control = controles(p.Nombre)
            Dim valor As String = ""
            Dim dtp = TryCast(c, DateTimePicker)
            If dtp IsNot Nothing Then
                ' Sent in the fixed yyyy-MM-dd form, independent of the picker's display format.
                valor = dtp.Value.ToString("yyyy-MM-dd")
            Else
                Dim chk = TryCast(c, CheckBox)
                If chk IsNot Nothing Then
                    ' Lowercase "true"/"false", the same spelling CrearControl accepts as a
                    ' default.
                    valor = If(chk.Checked, "true", "false")
                Else
                    Dim comboFiltro = TryCast(c, ComboBox)
                    If comboFiltro IsNot Nothing Then
                        Dim op = TryCast(comboFiltro.SelectedItem, OpcionLista)
                        valor = If(op Is Nothing, "", op.Clave)
                    Else
                        valor = c.Text.Trim
                    End If
                End If
            End If
            If p.Obligatorio AndAlso String.IsNullOrWhiteSpace(valor) Then
                Throw New InvalidOperationException("Falta capturar el filtro """ & p.Etiqueta & """.")
            End If
            valores(p.Nombre) = valor
        Next
        Return valores
    End Function

    Private Sub Consultar(remitente As Object, e As EventArgs)
        Try
            Dim valores As Dictionary(Of String, String) = RecolectarValores()
            ' Set after validation, so a missing-filter error never leaves the wait cursor on.
            ' Finally restores it on every path.
            Cursor = Cursors.WaitCursor
            Dim resultado As DataTable
            If String.IsNullOrWhiteSpace(sqlVistaPrevia) Then
                resultado = ClienteApi.EjecutarReporte(definicion.Id, valores)
            Else
                ' The preview sends the SQL itself with the limit and the parameter definitions,
                ' since there is no stored report to run by id.
                resultado = ClienteApi.ProbarReporte(sqlVistaPrevia, definicion.Tope, valores,
                                                     definicion.Parametros)
            End If
            ' Replaced only after a successful call. When the query throws, the previous rows and
            ' grid stay as they were.
            tablaBase = resultado
            ActualizarResumen(valores)

            ' Ya hay datos: habilita el buscador de datos que ya se trajeron.
            txtBuscar.Enabled = True : MostrarTabla()
        Catch ex As Exception
            ' Every failure, including a missing mandatory filter, ends here as a warning.
            MessageBox.Show(ex.Message, "Reporte", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Aplica al grid la definición de las columnas (encabezado, orden, ancho, formato, alineación).
    ''' Si el reporte no trajo columnas, deja las que trae la consulta.
    ''' </summary>
    Private Sub AplicarColumnas()
        ' Without column definitions there is also no totals row, since totals come from these
        ' definitions.
        If definicion.Columnas.Count = 0 Then Return
        Dim nueva As Integer = 0
        For Each col In definicion.Columnas
            If Not grid.Columns.Contains(col.Nombre) Then Continue For
            Dim c = grid.Columns(col.Nombre)
            c.HeaderText = col.Etiqueta
            c.Visible = col.Visible
            If col.Ancho > 0 Then c.Width = col.Ancho
            ' El orden va corrido según la definición; las columnas que no vienen en
            ' ella quedan atrás con su DisplayIndex por defecto.
            c.DisplayIndex = Math.Min(nueva, grid.Columns.Count - 1)
            nueva += 1

            ' Formato y alineación de cada columna.
            Select Case col.Formato
                Case "MONEDA"
                    c.DefaultCellStyle.Format = FormatoPos.FormatoGrid()
                    c.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                Case "CANTIDAD"
                    c.DefaultCellStyle.Format = FormatoPos.FormatoGrid()
                    c.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                Case "ENTERO"
                    c.DefaultCellStyle.Format = "0"
                    c.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                Case "PORCENTAJE"
                    c.DefaultCellStyle.Format = "N2"
                    c.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                Case "FECHA"
                    c.DefaultCellStyle.Format = FormatoPos.FormatoFecha
                Case "FECHA_HORA"
                    c.DefaultCellStyle.Format = FormatoPos.FormatoFechaHora
                Case "TEXTO"
                    c.DefaultCellStyle.Format = ""
            End Select

            ' Si la definición trae alineación, se le da.
            Select Case col.Alineacion
                Case "IZQUIERDA" : c.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                Case "CENTRO" : c.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                Case "DERECHA" : c.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Si el reporte trajo columnas totalizables, las suma al final y agrega
    ''' un renglón resaltado que las totalice.
    ''' </summary>
    Private Sub AgregarRenglonDeTotales(tabla As DataTable)
        Dim totalizables = definicion.Columnas _
            .Where(Function(c) c.Totalizar AndAlso tabla.Columns.Contains(c.Nombre)).ToList
        ' An empty result gets no totals, so a lone TOTAL row never appears; the extra-row count
        ' then stays at 0.
        If totalizables.Count = 0 OrElse tabla.Rows.Count = 0 Then Return

        Dim renglon = tabla.NewRow
        Dim puesto As Boolean = False
        For Each col As DataColumn In tabla.Columns
            Dim esTotal = totalizables.FirstOrDefault(
                Function(c) String.Equals(c.Nombre, col.ColumnName, StringComparison.OrdinalIgnoreCase))
            If esTotal IsNot Nothing AndAlso EsNumerica(col.DataType) Then
                Dim suma As Decimal = 0
                For Each r As DataRow In tabla.Rows
                    ' Null cells are skipped and the sum is kept in Decimal. Example: 10.5, null
                    ' and 4 add up to 14.5.
                    If Not IsDBNull(r(col)) Then suma += Convert.ToDecimal(r(col))
                Next
                Try
                    ' Converted back to the column type so the DataTable accepts it. If the
                    ' conversion fails, for instance on overflow, the cell stays empty.
                    renglon(col) = Convert.ChangeType(suma, col.DataType)
                Catch
                End Try
            ElseIf Not puesto AndAlso col.DataType Is GetType(String) Then
                ' Primera columna de texto => leyenda del rótulo "TOTAL".
                renglon(col) = "TOTAL"
                puesto = True
            End If
        Next
        tabla.Rows.Add(renglon)

        ' El renglón de los totales lo contemplamos como extra para que el conteo
        ' dinámico lo excluya.
        ConteoGrid.FijarRenglonesExtra(grid, 1)

        ' Lo resalta (negritas).
        If grid.Rows.Count > 0 Then
            ' With AllowUserToAddRows off, the last grid row is the totals row just added.
            grid.Rows(grid.Rows.Count - 1).DefaultCellStyle.Font =
                New Font(grid.Font, FontStyle.Bold)
        End If
    End Sub

    Private Function EsNumerica(tipo As Type) As Boolean
        ' Other numeric types, such as Byte or unsigned integers, are not totaled.
        Return tipo Is GetType(Decimal) OrElse tipo Is GetType(Double) OrElse
               tipo Is GetType(Single) OrElse tipo Is GetType(Integer) OrElse
               tipo Is GetType(Long) OrElse tipo Is GetType(Short)
    End Function

    Private Sub Imprimir(remitente As Object, e As EventArgs)
        ' Zero rows both before the first query and when the search matches nothing.
        If grid.Rows.Count = 0 Then
            MessageBox.Show("No hay nada que imprimir: consulta primero.",
                            "Imprimir", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        modImpresionGrid.ImprimirGrid(grid, definicion.Nombre,
                                      DescripcionDeFiltros(), If(definicion.Firmas, "").Split(","c).ToList, Nothing)
    End Sub

    ''' <summary>
    ''' Texto con los filtros ya capturados, para el encabezado de la impresión.
    ''' </summary>
    Private Function DescripcionDeFiltros() As String
        Dim partes As New List(Of String)
        For Each p In definicion.Parametros
            If Not controles.ContainsKey(p.Nombre) Then Continue For
            Dim c As Control = controles(p.Nombre)
            Dim texto As String
            Dim dtp = TryCast(c, DateTimePicker)
            If dtp IsNot Nothing Then
                texto = dtp.Value.ToString(FormatoPos.FormatoFecha)
            Else
                Dim cbo = TryCast(c, ComboBox)
                ' Combos print their label, not the id, while search fields print the id they
                ' hold. A checkbox has no text, so BOOL filters are never printed.
                texto = If(cbo IsNot Nothing, Convert.ToString(cbo.SelectedItem), c.Text)
            End If
            If Not String.IsNullOrWhiteSpace(texto) Then partes.Add(p.Etiqueta & ": " & texto)
        Next

        ' El resumen del proyecto se agrega al final como una "línea" propia.
        If textoResumen <> "" Then partes.Add(vbLf & textoResumen)
        Return String.Join("   ", partes)
    End Function

End Class
