' A report-definition editor: the left list holds every definition fetched from ClienteApi, and
' picking one copies it into the identity fields, the SQL box and the parameter and column grids.
' MostrarEnPantalla moves a DTO into the controls while the cargando flag mutes the
' code-to-permission sync, and ArmarDto does the reverse, rebuilding a DTO from whatever is on
' screen. Previewing, printing, reading columns, saving and exporting all start from that rebuilt
' DTO, so unsaved edits are what gets tested. List items are added in the same order as
' definiciones, so an index in one is the same index in the other. After a save, delete, import or
' factory adoption, CargarLista reloads everything and SeleccionarPorId reselects by Id where one
' is known.
Imports System.IO
Imports System.Text

Partial Public Class DisenadorReportesForm
    Inherits Form

    ''' <summary>
    ''' Evaluated once, when the type is first used, from the working area of the screen under the
    ''' mouse. A width of 1100 or less switches every layout choice below to the compact variant.
    ''' </summary>
    Private Shared ReadOnly Chico As Boolean =
        Screen.FromPoint(System.Windows.Forms.Cursor.Position).WorkingArea.Width <= 1100
    Private Shared ReadOnly Izq As Integer = If(Chico, 210, 300)         'ancho de la columna izquierda con la lista
    ''' <summary>
    ''' With the wide layout Izq is 300, so the detail starts at 324. With the compact layout it is
    ''' 210, so the detail starts at 234.
    ''' </summary>
    Private Shared ReadOnly X0 As Integer = Izq + 24                  'donde empieza el detalle a la derecha
    ''' <summary>
    ''' Subtracted from ClientSize.Width so the right-hand boxes stop 12 pixels short of the right
    ''' edge. For example, 324 + 12 = 336 in the wide layout.
    ''' </summary>
    Private Shared ReadOnly Resta As Integer = X0 + 12
    'Disenador de reportes del superadmin: define las consultas que llenan los reportes.

    Private definiciones As New List(Of ReportesPos.ReporteDTO)
    ''' <summary>
    ''' The DTO last passed to MostrarEnPantalla. ArmarDto copies its Id, and EliminarReporte and
    ''' ExportarReporte treat Id 0 as not yet saved.
    ''' </summary>
    Private actual As ReportesPos.ReporteDTO = Nothing
    ''' <summary>
    ''' True only while MostrarEnPantalla fills the controls, so the TextChanged handler on
    ''' txtCodigo does not treat programmatic text as user typing.
    ''' </summary>
    Private cargando As Boolean = False
    ''' <summary>
    ''' The code from which the current suggested permission was derived. The TextChanged handler
    ''' compares against it to tell whether the permission is still the untouched suggestion.
    ''' </summary>
    Private UltimoCodigo As String = ""

    ''' <summary>
    ''' Construir must run before CargarEntorno and CargarLista, because those two write into the
    ''' label, list, combo and grids it places. CargarLista ends by selecting the first report or
    ''' starting a new one, so the form never opens with an empty detail.
    ''' </summary>
    Public Sub New()
        Text = "Disenador de reportes (superadmin)"
        ' Compact screens get a 1000x740 window; others get 1500x900. The layout maths in
        ' Construir reads ClientSize right after these sizes are set.
        Width = If(Chico, 1000, 1500) : Height = If(Chico, 740, 900)
        MinimumSize = If(Chico, New Size(980, 700), New Size(1200, 700))
        StartPosition = FormStartPosition.CenterScreen

        Construir()
        TemaVisual.AplicarTema(Me)
        ConteoGrid.NoAplica(Me)
        ' el reporteador va y viene con el rol de solo lectura, ese que no puede escribir
        ' nada. Esa proteccion la pone el propio servidor, con un rol y un BEGIN READ ONLY
        ' de verdad, asi que aqui nada mas se le hace saber al superadmin que sus consultas
        ' corren limitadas, igual que las de un cliente.
        CargarEntorno()
        CargarLista()
    End Sub

    'Construccion a mano: barra izquierda con la lista de reportes y el detalle a la derecha,
    'anclado para que aguante el cambio de tamaño.
    Private Sub Construir()
        Dim caja As New GroupBox With {.Text = "Reportes"}
        ' The list box is sized from ClientSize at construction time and anchored top and bottom,
        ' so it only grows vertically when the window is resized.
        caja.SetBounds(12, 12, Izq, ClientSize.Height - 70)
        caja.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
        Controls.Add(caja)

        With lstReportes
            ' The list height leaves the bottom 72 pixels of the box for the button row, which
            ' sits at caja.Height - 40.
            .SetBounds(10, 24, Izq - 20, caja.Height - 72)
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
            AddHandler .SelectedIndexChanged, AddressOf SeleccionarReporte
            caja.Controls.Add(lstReportes)
        End With

        ' The three buttons sit side by side inside the left box. Compact: 62 wide at x 10, 76 and
        ' 142, ending at 204 within a 210 box. Wide: 90 wide at 10, 106 and 202, ending at 292
        ' within 300.
        Dim btnNuevo As New Button With {.Text = "Nuevo", .Width = 90, .Height = 28}
        btnNuevo.Location = New Point(10, caja.Height - 40)
        btnNuevo.Width = If(Chico, 62, 90)
        btnNuevo.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        AddHandler btnNuevo.Click, Sub() NuevoReporte()
        caja.Controls.Add(btnNuevo)

        Dim btnEliminar As New Button With {.Text = "Eliminar", .Width = 90, .Height = 28}
        btnEliminar.Location = New Point(If(Chico, 76, 106), caja.Height - 40)
        btnEliminar.Width = If(Chico, 62, 90)
        btnEliminar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        AddHandler btnEliminar.Click, Sub() EliminarReporte()
        caja.Controls.Add(btnEliminar)

        Dim btnImportar As New Button With {.Text = "Importar...", .Width = 90, .Height = 28}
        btnImportar.Location = New Point(If(Chico, 142, 202), caja.Height - 40)
        btnImportar.Width = If(Chico, 62, 90)
        btnImportar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        AddHandler btnImportar.Click, Sub() ImportarReporte()
        caja.Controls.Add(btnImportar)

        ' ===== Identidad (tres lineas) =====
        Dim ident As New GroupBox With {.Text = "Identidad del reporte"}
        ' The compact layout needs 184 pixels instead of 158, because its fields take three rows
        ' and it adds a row for the checkbox and status label before the environment line.
        ident.SetBounds(X0, 12, ClientSize.Width - Resta, If(Chico, 184, 158))
        ident.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(ident)

        ' Both branches place the same controls; only positions, field widths and label widths
        ' differ. Any field added to one layout needs a place in the other as well.
        If Chico Then
            UiHelpers.AgregarCampo(ident, "Codigo", 16, 26, txtCodigo, 130, 24, UiHelpers.AnchoLabelCompacto, Nothing)
            UiHelpers.AgregarCampo(ident, "Nombre", 236, 26, txtNombre, 240, 24, UiHelpers.AnchoLabelCompacto, Nothing)
            UiHelpers.AgregarCampo(ident, "Tope", 556, 26, numTope, 70, 24, 40, Nothing)
            UiHelpers.AgregarCampo(ident, "Descripcion", 16, 60, txtDescripcion, 330, 24, UiHelpers.AnchoLabelCompacto, Nothing)
            UiHelpers.AgregarCampo(ident, "Grupo", 440, 60, txtGrupo, 150, 24, 50, Nothing)
            UiHelpers.AgregarCampo(ident, "Permiso", 16, 94, txtPermiso, 140, 24, UiHelpers.AnchoLabelCompacto, Nothing)
            UiHelpers.AgregarCampo(ident, "Ambito", 236, 94, cboAmbito, 130, 24, 60, Nothing)
            UiHelpers.AgregarCampo(ident, "Sustantivo", 440, 94, txtSustantivo, 110, 24, UiHelpers.AnchoLabelCompacto, Nothing)
            ' The same one-million cap is set in both layouts, and MostrarEnPantalla clamps a
            ' stored Tope to it before assigning.
            numTope.Maximum = 1000000
            chkActivo.SetBounds(16, 126, 80, 22)
        Else
            UiHelpers.AgregarCampo(ident, "Codigo", 16, 26, txtCodigo, 180, 24, UiHelpers.AnchoLabelCompacto, Nothing)
            UiHelpers.AgregarCampo(ident, "Nombre", 290, 26, txtNombre, 300, 24, UiHelpers.AnchoLabelCompacto, Nothing)
            UiHelpers.AgregarCampo(ident, "Grupo", 690, 26, txtGrupo, 180, 24, UiHelpers.AnchoLabelCompacto, Nothing)
            UiHelpers.AgregarCampo(ident, "Descripcion", 16, 60, txtDescripcion, 454, 24, UiHelpers.AnchoLabelCompacto, Nothing)
            UiHelpers.AgregarCampo(ident, "Permiso", 620, 60, txtPermiso, 180, 24, UiHelpers.AnchoLabelCompacto, Nothing)
            UiHelpers.AgregarCampo(ident, "Tope", 880, 60, numTope, 70, 24, UiHelpers.AnchoLabelCompacto, Nothing)
            numTope.Maximum = 1000000
            UiHelpers.AgregarCampo(ident, "Ambito", 16, 94, cboAmbito, 300, 24, UiHelpers.AnchoLabelCompacto, Nothing)
            UiHelpers.AgregarCampo(ident, "Sustantivo", 400, 94, txtSustantivo, 130, 24, UiHelpers.AnchoLabelCompacto, Nothing)
            chkActivo.SetBounds(620, 96, 80, 22)
        End If
        ident.Controls.Add(chkActivo)

        ' The environment notice spans the box minus 16-pixel margins on each side and stretches
        ' with it, since CargarEntorno may write a long sentence here.
        lblEntorno.SetBounds(16, If(Chico, 154, 128), ident.Width - 32, 22)
        lblEntorno.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        ident.Controls.Add(lblEntorno)

        ' El estado de fabrica con su accion.
        lblEstadoFabrica.SetBounds(If(Chico, 100, 730), If(Chico, 126, 96), If(Chico, 330, 250), 22)
        lblEstadoFabrica.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        lblEstadoFabrica.AutoEllipsis = True
        lblEstadoFabrica.AutoSize = False
        ident.Controls.Add(lblEstadoFabrica)
        ' Anchored right, 186 pixels in from the box edge. It stays hidden until
        ' ActualizarAvisoDeFabrica finds a newer factory version.
        btnAdoptarFabrica.Location = New Point(ident.Width - 186, If(Chico, 124, 94))
        btnAdoptarFabrica.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler btnAdoptarFabrica.Click, Sub() AdoptarDeFabrica()
        ident.Controls.Add(btnAdoptarFabrica)

        ' La clave va pegada al codigo mientras el usuario no la haya movido a mano.
        AddHandler txtCodigo.TextChanged,
            Sub()
                ' MostrarEnPantalla sets the permission and UltimoCodigo itself, so reacting here
                ' while loading would overwrite the stored permission with a suggestion.
                If cargando Then Exit Sub
                ' UltimoCodigo lleva cuenta del codigo del que salio la clave sugerida, asi
                ' nada mas se mueve si el usuario no la toco.
                If txtPermiso.Text = "" OrElse txtPermiso.Text = ReportesPos.PermisoSugerido(UltimoCodigo) Then
                    txtPermiso.Text = ReportesPos.PermisoSugerido(txtCodigo.Text)
                End If
                ' Updated on every change, even when the permission is left alone. A hand-typed
                ' permission therefore stays put as long as it differs from the suggestion for the
                ' code just before the edit.
                UltimoCodigo = txtCodigo.Text
            End Sub

        ' ===== Consulta =====
        Dim caSql As New GroupBox With {.Text = "Consulta (PostgreSQL, solo lectura)"}
        ' The top is the identity box's top plus its height plus an 8-pixel gap. Compact: 12 + 184
        ' + 8 = 204. Wide: 12 + 158 + 8 = 178.
        caSql.SetBounds(X0, If(Chico, 204, 178), ClientSize.Width - Resta, If(Chico, 190, 250))
        caSql.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(caSql)
        ' The SQL box ends at 152 or 212, and the hint label starts 4 pixels lower, at 156 or 216.
        ' The 30-pixel hint then fits inside the 190 or 250 pixel group.
        txtSql.SetBounds(12, 22, caSql.Width - 24, If(Chico, 130, 190))
        txtSql.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        txtSql.Multiline = True
        txtSql.ScrollBars = ScrollBars.Both
        txtSql.WordWrap = False
        txtSql.AcceptsTab = True
        txtSql.Font = New Font("Consolas", 10)
        caSql.Controls.Add(txtSql)
        Dim pista As New Label With {
            .Text = "Parametros implicitos siempre disponibles: @empresa_id, @sucursal_id, @usuario_id. " &
                    "Los tuyos se declaran abajo y se usan como @nombre. Un filtro opcional se escribe " &
                    "(@x IS NULL OR col = @x).",
            .ForeColor = Color.DimGray}
        pista.SetBounds(12, If(Chico, 156, 216), caSql.Width - 24, 30)
        pista.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        caSql.Controls.Add(pista)

        ' ===== Parametros y columnas, lado a lado debajo =====
        Dim arriba As Integer = If(Chico, 402, 436)
        Dim altoGrids As Integer = ClientSize.Height - arriba - 68
        ' Splits the remaining width into two equal boxes with a 12-pixel gap. For a client width
        ' of 1484 in the wide layout: (1484 - 336 - 12) \ 2 = 568.
        Dim anchoCada As Integer = (ClientSize.Width - Resta - 12) \ 2

        Dim caPar As New GroupBox With {.Text = "Filtros de la pantalla"}
        caPar.SetBounds(X0, arriba, anchoCada, altoGrids)
        ' Neither box is anchored to both sides, so widening the window moves the right box and
        ' widens the gap instead of stretching either grid.
        caPar.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
        Controls.Add(caPar)
        ConfigurarGridParametros(caPar)

        Dim caCol As New GroupBox With {.Text = "Columnas del resultado"}
        caCol.SetBounds(X0 + anchoCada + 12, arriba, anchoCada, altoGrids)
        caCol.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right
        Controls.Add(caCol)
        ConfigurarGridColumnas(caCol)

        ' Footer buttons sit 46 pixels above the bottom, each 8 pixels after the previous one. In
        ' the wide layout they start at x 324, 472, 620, 828 and 956.
        Dim yPie As Integer = ClientSize.Height - 46
        Dim anchoBtn As Integer = If(Chico, 120, 140)
        Dim xPie As Integer = X0
        Controls.Add(BotonPie("Ver la pantalla", xPie, yPie, anchoBtn, AddressOf VerPantalla))
        xPie += anchoBtn + 8
        Controls.Add(BotonPie("Ver el impreso", xPie, yPie, anchoBtn, AddressOf VerImpreso))
        xPie += anchoBtn + 8
        Controls.Add(BotonPie("Leer columnas de la consulta", xPie, yPie, If(Chico, 190, 200), AddressOf LeerColumnas))
        xPie += If(Chico, 190, 200) + 8
        Controls.Add(BotonPie("Guardar", xPie, yPie, If(Chico, 90, 120), AddressOf GuardarReporte))
        xPie += If(Chico, 90, 120) + 8
        Controls.Add(BotonPie("Exportar...", xPie, yPie, If(Chico, 100, 120), AddressOf ExportarReporte))
    End Sub

    ''' <summary>
    ''' Wraps an Action in a Click handler so each footer button is one call with its text,
    ''' position, width and target method.
    ''' </summary>
    Private Function BotonPie(texto As String, x As Integer, y As Integer,
                              ancho As Integer, manejador As Action) As Button
        Dim b As New Button With {.Text = texto, .Width = ancho, .Height = 30, .Location = New Point(x, y),
                                  .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        AddHandler b.Click, Sub() manejador()
        Return b
    End Function

    ''' <summary>
    ''' Columns are added by name with AutoGenerateColumns off, because ArmarDto reads cells by
    ''' these names and MostrarEnPantalla adds rows positionally in this same column order.
    ''' </summary>
    Private Sub ConfigurarGridParametros(contenedor As GroupBox)
        gridParametros.SetBounds(10, 22, contenedor.Width - 20, contenedor.Height - 32)
        gridParametros.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        gridParametros.AutoGenerateColumns = False
        gridParametros.AllowUserToAddRows = True
        gridParametros.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        gridParametros.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "nombre", .HeaderText = "Nombre (@)", .Width = 120})
        gridParametros.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "etiqueta", .HeaderText = "Etiqueta", .Width = 160})
        Dim cbTipo As New DataGridViewComboBoxColumn With {.Name = "tipo", .HeaderText = "Tipo", .Width = 110}
        ' ArmarDto stores an empty type cell as TEXTO. Of these values, ValoresDeVistaPrevia
        ' treats only FECHA specially.
        cbTipo.Items.AddRange(New Object() {"TEXTO", "ENTERO", "DECIMAL", "FECHA", "BOOL", "LISTA",
                               "SUCURSAL", "ALMACEN", "CLIENTE", "PROVEEDOR", "ARTICULO", "USUARIO",
                               "FAMILIA_GASTO", "CONCEPTO_GASTO", "PROYECTO"})
        gridParametros.Columns.Add(cbTipo)
        gridParametros.Columns.Add(New DataGridViewCheckBoxColumn With {.Name = "obligatorio", .HeaderText = "Oblig.", .Width = 50})
        gridParametros.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "valorDefault", .HeaderText = "Default", .Width = 110})
        gridParametros.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "opciones", .HeaderText = "Opciones (LISTA)", .Width = 160})
        contenedor.Controls.Add(gridParametros)
    End Sub

    ''' <summary>
    ''' Mirrors ReporteColumnaDTO field by field. Of these settings, AplicarColumnasA applies only
    ''' the header, visibility, width and format; alignment and sum travel in the DTO.
    ''' </summary>
    Private Sub ConfigurarGridColumnas(contenedor As GroupBox)
        gridColumnas.SetBounds(10, 22, contenedor.Width - 20, contenedor.Height - 32)
        gridColumnas.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        gridColumnas.AutoGenerateColumns = False
        gridColumnas.AllowUserToAddRows = True
        gridColumnas.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        gridColumnas.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "nombre", .HeaderText = "Columna", .Width = 140})
        gridColumnas.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "etiqueta", .HeaderText = "Encabezado", .Width = 170})
        Dim cbFormato As New DataGridViewComboBoxColumn With {.Name = "formato", .HeaderText = "Formato", .Width = 110}
        ' Each value except AUTO and TEXTO has its own case in AplicarColumnasA. AUTO, TEXTO and
        ' an empty cell leave the grid's default format.
        cbFormato.Items.AddRange(New Object() {"AUTO", "TEXTO", "ENTERO", "MONEDA", "CANTIDAD", "PORCENTAJE", "FECHA", "FECHA_HORA"})
        gridColumnas.Columns.Add(cbFormato)
        gridColumnas.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "ancho", .HeaderText = "Ancho", .Width = 60})
        Dim cbAlin As New DataGridViewComboBoxColumn With {.Name = "alineacion", .HeaderText = "Alineacion", .Width = 100}
        cbAlin.Items.AddRange(New Object() {"AUTO", "IZQUIERDA", "CENTRO", "DERECHA"})
        gridColumnas.Columns.Add(cbAlin)
        gridColumnas.Columns.Add(New DataGridViewCheckBoxColumn With {.Name = "visible", .HeaderText = "Ver", .Width = 45})
        gridColumnas.Columns.Add(New DataGridViewCheckBoxColumn With {.Name = "totalizar", .HeaderText = "Suma", .Width = 50})
        contenedor.Controls.Add(gridColumnas)
    End Sub

    ' El reporteador va y viene con el rol de solo lectura: no puede escribir NADA por
    ' abajo, y eso lo impone el propio rol y el BEGIN READ ONLY en el servidor, no esta
    ' pantalla. Por eso a quien lo usa solo se le hace saber que sus consultas corren
    ' limitadas y con corte a tiempo, no se le promete una proteccion que no le esta poniendo.
    Private Sub CargarEntorno()
        Try
            Dim entorno As ReportesPos.ReporteEntornoDTO = ClienteApi.ObtenerEntornoReportes()
            ' A green note names the read-only role and the timeout in seconds. Otherwise a red
            ' warning says only the READ ONLY transaction limits the queries.
            If entorno.RolDeSoloLectura Then
                lblEntorno.ForeColor = Color.SeaGreen
                lblEntorno.Text = "Las consultas corren con el rol de solo lectura " & entorno.NombreRol & " y en " &
                    "transaccion READ ONLY, con corte a los " & entorno.TimeoutSegundos & " segundos."
            Else
                lblEntorno.ForeColor = Color.Firebrick
                lblEntorno.Text = "AVISO: el rol de solo lectura no esta disponible. Las consultas corren con " &
                    "el usuario de la aplicacion, protegidas solo por la transaccion READ ONLY. Revisa el " &
                    "arranque del servidor."
            End If
        Catch ex As Exception
            ' A failure only lands in the label, so the designer still opens when the environment
            ' call fails.
            lblEntorno.ForeColor = Color.Firebrick
            lblEntorno.Text = "No se pudo consultar el entorno del reporteador: " & ex.Message
        End Try
    End Sub

    Private Sub CargarLista()
        Try
            ' On failure the list falls back to empty, so the form stays usable and ends up on a
            ' new report.
            definiciones = ClienteApi.ObtenerReportesTodos()
        Catch ex As Exception
            MessageBox.Show("No se pudo leer la lista de reportes: " & ex.Message, "Disenador",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            definiciones = New List(Of ReportesPos.ReporteDTO)
        End Try
        lstReportes.Items.Clear()
        For Each d In definiciones
            ' Each line reads "group / name", then the company tag if scoped, then the state tag,
            ' for example "Ventas / Diario  [empresa 3]   (modificado aqui)".
            lstReportes.Items.Add(d.Grupo & " / " & d.Nombre &
                If(d.EmpresaId.HasValue, "  [empresa " & d.EmpresaId.Value & "]", "") &
                EtiquetaDeEstado(d))
        Next
        ' Runs after definiciones is filled because its fallback builds company options from the
        ' loaded definitions.
        CargarAmbitos()
        If lstReportes.Items.Count > 0 Then
            ' Items.Clear left no selection, so setting index 0 raises SelectedIndexChanged, and
            ' SeleccionarReporte shows the first definition.
            lstReportes.SelectedIndex = 0
        Else
            NuevoReporte()
        End If
    End Sub
    'Lo que el superadmin edito en esta instalacion manda sobre la actualizacion de fabrica:
    'sin esto, una mejora del catalogo sobrescribiria su trabajo sin que lo supiera. El indicador
    'distingue 'de fabrica puro' de 'modificado aqui', para que el diseñador cuide lo que vale.
    Private Function EtiquetaDeEstado(d As ReportesPos.ReporteDTO) As String
        ' A pending factory version takes precedence over the plain modified flag. For example,
        ' ActualizacionDisponible 4 appends "** modificado aqui - hay v4 de fabrica **".
        If d.ActualizacionDisponible > 0 Then _
            Return "   ** modificado aqui - hay v" & d.ActualizacionDisponible & " de fabrica **"
        If d.ModificadoLocalmente Then Return "   (modificado aqui)"
        Return ""
    End Function

    'Los entornos en que se corre el reporte: la compañia entera, o una sola de las que
    'comparten esta instalacion. Una definicion de la empresa gana sobre la de fabrica al resolver.
    Private Sub CargarAmbitos()
        ' The factory option (EmpresaId Nothing) is always added first, so index 0 always means
        ' all companies.
        cboAmbito.Items.Clear()
        cboAmbito.Items.Add(New OpcionAmbito(Nothing, "De fabrica (todas las empresas)"))
        Try
            Dim tabla = ClienteApi.ObtenerEmpresasParaGrid()
            If tabla IsNot Nothing Then
                For Each fila As DataRow In tabla.Rows
                    ' Each row of the company table becomes "Solo <name>", keyed by its id column
                    ' converted to Integer.
                    cboAmbito.Items.Add(New OpcionAmbito(Convert.ToInt32(fila("id")),
                                                         "Solo " & Convert.ToString(fila("nombre"))))
                Next
            End If
        Catch
            ' sin la lista se queda el de fabrica, mas las empresas que ya tienen reportes
            For Each d In definiciones
                ' Nullable.Equals avoids duplicates. Definitions scoped to companies 3, 3 and 5
                ' yield the factory option plus "Solo empresa 3" and "Solo empresa 5".
                If d.EmpresaId.HasValue AndAlso Not cboAmbito.Items.Cast(Of OpcionAmbito)().Any(
                        Function(o) Nullable.Equals(o.EmpresaId, d.EmpresaId)) Then
                    cboAmbito.Items.Add(New OpcionAmbito(d.EmpresaId, "Solo empresa " & d.EmpresaId.Value))
                End If
            Next
        End Try
        ' Resets to the factory option on every reload. MostrarEnPantalla then moves the selection
        ' to the shown report's scope.
        cboAmbito.SelectedIndex = 0
    End Sub

    Private Sub SeleccionarReporte(remitente As Object, e As EventArgs)
        ' Index -1, which NuevoReporte sets on purpose, or an index beyond definiciones leaves the
        ' detail as it is.
        If lstReportes.SelectedIndex < 0 OrElse lstReportes.SelectedIndex >= definiciones.Count Then Exit Sub
        MostrarEnPantalla(definiciones(lstReportes.SelectedIndex))
    End Sub

    Private Sub ActualizarAvisoDeFabrica(dto As ReportesPos.ReporteDTO)
        ' Three states: newer factory version pending (orange, button shown), edited locally with
        ' nothing pending (grey), or neither (empty text).
        Dim hayVersionNueva As Boolean = dto IsNot Nothing AndAlso dto.ActualizacionDisponible > 0
        btnAdoptarFabrica.Visible = hayVersionNueva
        If hayVersionNueva Then
            lblEstadoFabrica.ForeColor = Color.DarkOrange
            lblEstadoFabrica.Text =
                "Este reporte se edito en esta instalacion, asi que la actualizacion NO lo piso. " &
                "Hay una version " & dto.ActualizacionDisponible & " de fabrica esperando."
        ElseIf dto IsNot Nothing AndAlso dto.ModificadoLocalmente Then
            lblEstadoFabrica.ForeColor = Color.DimGray
            lblEstadoFabrica.Text =
                "Modificado en esta instalacion. Las actualizaciones de fabrica ya no lo van a pisar."
        Else
            lblEstadoFabrica.Text = ""
        End If
        ' Kept in step with the label so the ellipsis-cut text stays readable on hover; empty text
        ' clears the tooltip.
        tipEstadoFabrica.SetToolTip(lblEstadoFabrica, lblEstadoFabrica.Text)
    End Sub

    'Deja el reporte como viene en el paquete, para que la siguiente actualizacion vuelva a
    'moverlo sola. Es perder trabajo a proposito, asi que pregunta.
    Private Sub AdoptarDeFabrica()
        ' Only acts when a factory version is pending for the shown report.
        If actual Is Nothing OrElse actual.ActualizacionDisponible <= 0 Then Exit Sub
        If MessageBox.Show(
            "Adoptar la version " & actual.ActualizacionDisponible & " de fabrica de """ & actual.Nombre & """?" &
            Environment.NewLine & Environment.NewLine &
            "SE PIERDE lo que se haya editado aqui: la consulta, los filtros y las columnas " &
            "vuelven a como vienen de fabrica." & Environment.NewLine & Environment.NewLine &
            "Si quieres conservar tu version, guardala antes con el Ambito de tu empresa: " &
            "esa nunca la toca una actualizacion.",
            "Adoptar la de fabrica", MessageBoxButtons.YesNo, MessageBoxIcon.Warning,
            MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Exit Sub
        Try
            ' The Id is read from actual again after this call, before CargarLista runs. Reloading
            ' shows the first report and replaces actual.
            ClienteApi.AdoptarVersionDeFabrica(actual.Id)
            Dim idSeleccionado As Integer = actual.Id
            CargarLista()
            SeleccionarPorId(idSeleccionado)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Adoptar la de fabrica", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub MostrarEnPantalla(dto As ReportesPos.ReporteDTO)
        ' Set inside Try/Finally so the flag is cleared even if a control rejects a value;
        ' otherwise the permission sync would stay muted.
        cargando = True
        Try
            actual = dto
            txtCodigo.Text = dto.Codigo
            txtNombre.Text = dto.Nombre
            txtGrupo.Text = dto.Grupo
            txtDescripcion.Text = dto.Descripcion
            txtPermiso.Text = dto.Permiso
            ' A stored Tope of 2,500,000 shows as 1,000,000. Saving without touching it then
            ' stores 1,000,000.
            numTope.Value = Math.Min(CDec(dto.Tope), numTope.Maximum)
            txtSustantivo.Text = dto.Sustantivo
            chkActivo.Checked = dto.Activo
            txtSql.Text = dto.Sql
            UltimoCodigo = dto.Codigo

            ' Nullable.Equals makes a Nothing EmpresaId match the factory option. If no option
            ' matches, the combo keeps its previous selection.
            For i As Integer = 0 To cboAmbito.Items.Count - 1
                If Nullable.Equals(CType(cboAmbito.Items(i), OpcionAmbito).EmpresaId, dto.EmpresaId) Then
                    cboAmbito.SelectedIndex = i
                    Exit For
                End If
            Next

            ' Rows.Add fills cells positionally, so the argument order must match the column order
            ' set in ConfigurarGridParametros and ConfigurarGridColumnas.
            gridParametros.Rows.Clear()
            For Each prm In dto.Parametros
                gridParametros.Rows.Add(prm.Nombre, prm.Etiqueta, prm.Tipo, prm.Obligatorio,
                                        prm.ValorDefault, prm.Opciones)
            Next
            gridColumnas.Rows.Clear()
            For Each col In dto.Columnas
                gridColumnas.Rows.Add(col.Nombre, col.Etiqueta, col.Formato, col.Ancho,
                                      col.Alineacion, col.Visible, col.Totalizar)
            Next
            ActualizarAvisoDeFabrica(dto)
        Finally
            cargando = False
        End Try
    End Sub

    Private Sub NuevoReporte()
        ' Clearing the selection first makes SeleccionarReporte exit. Then a blank DTO with its Id
        ' left at default is shown, and ArmarDto carries that Id into save.
        lstReportes.SelectedIndex = -1
        MostrarEnPantalla(New ReportesPos.ReporteDTO With {.Grupo = "General", .Sustantivo = "registros",
            .Sql = "SELECT 1 AS ejemplo"})
    End Sub

    Private Function ArmarDto() As ReportesPos.ReporteDTO
        ' Every text field is trimmed except the SQL, which keeps its exact layout. The scope
        ' comes from the combo, and no selection gives Nothing, the factory scope.
        Dim dto As New ReportesPos.ReporteDTO With {
            .Id = If(actual Is Nothing, 0, actual.Id),
            .Codigo = txtCodigo.Text.Trim(), .Nombre = txtNombre.Text.Trim(),
            .Descripcion = txtDescripcion.Text.Trim(), .Grupo = txtGrupo.Text.Trim(),
            .Permiso = txtPermiso.Text.Trim(), .Sql = txtSql.Text,
            .Tope = Convert.ToInt32(numTope.Value), .Sustantivo = txtSustantivo.Text.Trim(),
            .Activo = chkActivo.Checked,
            .EmpresaId = CType(cboAmbito.SelectedItem, OpcionAmbito)?.EmpresaId}

        ' The grid's placeholder new row and rows with a blank name are skipped, so half-filled
        ' rows are dropped silently instead of failing.
        For Each row As DataGridViewRow In gridParametros.Rows
            If row.IsNewRow Then Continue For
            Dim nombre As String = Convert.ToString(row.Cells("nombre").Value)
            If String.IsNullOrWhiteSpace(nombre) Then Continue For
            dto.Parametros.Add(New ReportesPos.ReporteParametroDTO With {
                .Nombre = ReportesPos.LimpiarNombreParametro(nombre),
                .Etiqueta = Convert.ToString(row.Cells("etiqueta").Value),
                .Tipo = TextoODefault(row.Cells("tipo").Value, "TEXTO"),
                .Obligatorio = Convert.ToBoolean(If(row.Cells("obligatorio").Value, False)),
                .ValorDefault = Convert.ToString(row.Cells("valorDefault").Value),
                .Opciones = Convert.ToString(row.Cells("opciones").Value)})
        Next
        For Each row As DataGridViewRow In gridColumnas.Rows
            If row.IsNewRow Then Continue For
            Dim nombre As String = Convert.ToString(row.Cells("nombre").Value)
            If String.IsNullOrWhiteSpace(nombre) Then Continue For
            Dim ancho As Integer
            ' A width that does not parse, such as "abc" or empty, leaves 0. AplicarColumnasA
            ' reads 0 as keep the default width.
            Integer.TryParse(Convert.ToString(row.Cells("ancho").Value), ancho)
            dto.Columnas.Add(New ReportesPos.ReporteColumnaDTO With {
                .Nombre = nombre.Trim(), .Etiqueta = Convert.ToString(row.Cells("etiqueta").Value),
                .Formato = TextoODefault(row.Cells("formato").Value, "AUTO"),
                .Ancho = ancho, .Alineacion = TextoODefault(row.Cells("alineacion").Value, "AUTO"),
                .Visible = Convert.ToBoolean(If(row.Cells("visible").Value, True)),
                .Totalizar = Convert.ToBoolean(If(row.Cells("totalizar").Value, False))})
        Next
        ' The defaults are filled last so they apply to whatever the user left empty. A blank
        ' permission gets the suggestion for the trimmed code.
        If String.IsNullOrWhiteSpace(dto.Permiso) Then dto.Permiso = ReportesPos.PermisoSugerido(dto.Codigo)
        If String.IsNullOrWhiteSpace(dto.Grupo) Then dto.Grupo = "General"
        If String.IsNullOrWhiteSpace(dto.Sustantivo) Then dto.Sustantivo = "registros"
        Return dto
    End Function

    ''' <summary>
    ''' Convert.ToString turns Nothing and DBNull into an empty string, so an untouched combo cell
    ''' falls back to the given default.
    ''' </summary>
    Private Function TextoODefault(valor As Object, porDefecto As String) As String
        Dim s As String = Convert.ToString(valor)
        Return If(String.IsNullOrEmpty(s), porDefecto, s)
    End Function

    'La consulta sin @empresa_id devuelve renglones de TODAS las empresas. A veces es a
    'proposito (reportes de direccion que resumen toda la instalacion, tablas que no son por
    'empresa como proveedores o marcas): por eso avisa y deja que confirme, no bloquea.
    Private Function ConfirmarSinFiltroDeEmpresa(dto As ReportesPos.ReporteDTO) As Boolean
        ' When the SQL mentions @empresa_id, no question is asked. Otherwise No is the default
        ' button, and only an explicit Yes lets the save go on.
        If ReportesPos.MencionaParametro(dto.Sql, "empresa_id") Then Return True
        Return MessageBox.Show(
            "Esta consulta no usa @empresa_id, asi que va a devolver datos de TODAS las empresas " &
            "de la instalacion." & Environment.NewLine & Environment.NewLine &
            "Si es a proposito (un reporte de direccion, o una tabla que no es por empresa), " &
            "continua." & Environment.NewLine &
            "Si no, agrega el filtro antes de guardarlo." & Environment.NewLine & Environment.NewLine &
            "Continuar de todos modos?",
            "Sin filtro de empresa", MessageBoxButtons.YesNo, MessageBoxIcon.Warning,
            MessageBoxDefaultButton.Button2) = DialogResult.Yes
    End Function

    Private Sub VerPantalla()
        Try
            ' Built from the screen, not from definiciones, so the preview shows unsaved edits. A
            ' blank name gets a placeholder title.
            Dim dto = ArmarDto()
            If String.IsNullOrWhiteSpace(dto.Nombre) Then dto.Nombre = "(sin nombre)"
            Using visor As New VisorReporteForm(dto, dto.Sql)
                visor.ShowDialog(Me)
            End Using
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Ver la pantalla", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub VerImpreso()
        Try
            Dim dto = ArmarDto()
            ' Parameters take their declared defaults, since no filter form is shown for the
            ' printed preview.
            Dim vars = ValoresDeVistaPrevia(dto)

            Cursor = Cursors.WaitCursor
            ' The report's own Tope is passed as the row cap, unlike LeerColumnas, which asks for
            ' a single row.
            Dim tabla = ClienteApi.ProbarReporte(dto.Sql, dto.Tope, vars, dto.Parametros)
            Cursor = Cursors.Default

            ' An empty result stops here instead of printing a page with only headers.
            If tabla.Rows.Count = 0 Then
                MessageBox.Show("La consulta no devolvio renglones: el impreso saldria vacio.",
                                "Ver el impreso", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            Using grid As New DataGridView()
                grid.AutoGenerateColumns = True
                ' The grid is never placed on a form, so it gets its own binding context. That
                ' lets the binding generate its columns, which AplicarColumnasA then looks up by name.
                grid.BindingContext = New BindingContext()
                grid.DataSource = tabla
                grid.CreateControl()
                AplicarColumnasA(grid, dto)
                modImpresionGrid.ImprimirGrid(grid, If(dto.Nombre, "Reporte"), "Vista previa del disenador", Nothing, Nothing)
            End Using
        Catch ex As Exception
            ' Restores the cursor when ProbarReporte throws after the wait cursor was set.
            Cursor = Cursors.Default
            MessageBox.Show(ex.Message, "Ver el impreso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Function ValoresDeVistaPrevia(dto As ReportesPos.ReporteDTO) As Dictionary(Of String, String)
        ' Keys ignore case, so @Desde and @desde share one value; a later parameter with the same
        ' name overwrites an earlier one.
        Dim vars As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each prm In dto.Parametros
            If String.Equals(prm.Tipo, "FECHA", StringComparison.OrdinalIgnoreCase) Then
                ' FECHA defaults are resolved by ReportesPos.ResolverFecha and sent as yyyy-MM-dd.
                ' A default it cannot resolve is sent as an empty string.
                Dim f = ReportesPos.ResolverFecha(prm.ValorDefault)
                vars(prm.Nombre) = If(f.HasValue, f.Value.ToString("yyyy-MM-dd"), "")
            Else
                vars(prm.Nombre) = If(prm.ValorDefault, "")
            End If
        Next
        Return vars
    End Function

    Private Sub AplicarColumnasA(destino As DataGridView, dto As ReportesPos.ReporteDTO)
        For Each colDto In dto.Columnas
            ' Configured columns that the query did not return are skipped, so a stale
            ' configuration never makes the preview fail.
            If Not destino.Columns.Contains(colDto.Nombre) Then Continue For
            Dim c As DataGridViewColumn = destino.Columns(colDto.Nombre)
            c.HeaderText = If(String.IsNullOrWhiteSpace(colDto.Etiqueta), colDto.Nombre, colDto.Etiqueta)
            c.Visible = colDto.Visible
            ' A width of 0 keeps the generated width. The format strings are standard .NET ones:
            ' N4 gives four decimals, N2 two, and 0 a plain integer.
            If colDto.Ancho > 0 Then c.Width = colDto.Ancho
            Select Case colDto.Formato
                Case "MONEDA" : c.DefaultCellStyle.Format = FormatoPos.FormatoGrid()
                Case "CANTIDAD" : c.DefaultCellStyle.Format = "N4"
                Case "ENTERO" : c.DefaultCellStyle.Format = "0"
                Case "PORCENTAJE" : c.DefaultCellStyle.Format = "N2"
                Case "FECHA" : c.DefaultCellStyle.Format = FormatoPos.FormatoFecha
                Case "FECHA_HORA" : c.DefaultCellStyle.Format = FormatoPos.FormatoFechaHora
            End Select
        Next
    End Sub

    Private Sub LeerColumnas()
        Try
            Dim dto = ArmarDto()
            Dim vars = ValoresDeVistaPrevia(dto)

            ' Tope de 1 a proposito: para sacar el nombre y el tipo de cada columna basta con
            ' una fila, y no se gasta el servidor trayendose miles de renglones por nada.
            Cursor = Cursors.WaitCursor
            Dim tabla = ClienteApi.ProbarReporte(dto.Sql, 1, vars, dto.Parametros)
            Cursor = Cursors.Default

            ' Keyed case-insensitively, so a column returned as TOTAL keeps the settings
            ' configured for total. Two configured names differing only in case make ToDictionary
            ' throw, and the catch shows that.
            Dim configuradas = dto.Columnas.ToDictionary(Function(col) col.Nombre, Function(col) col,
                                                         StringComparer.OrdinalIgnoreCase)
            ' The grid is rebuilt in result order: settings are kept for columns still returned,
            ' defaults go to new ones, and columns no longer returned disappear.
            gridColumnas.Rows.Clear()
            For Each columna As DataColumn In tabla.Columns
                If configuradas.ContainsKey(columna.ColumnName) Then
                    Dim col = configuradas(columna.ColumnName)
                    gridColumnas.Rows.Add(col.Nombre, col.Etiqueta, col.Formato, col.Ancho,
                                          col.Alineacion, col.Visible, col.Totalizar)
                Else
                    ' A Decimal column named total_venta becomes "Total venta", MONEDA, width 0,
                    ' AUTO alignment, visible and not summed.
                    gridColumnas.Rows.Add(columna.ColumnName, EtiquetaLegible(columna.ColumnName),
                                          FormatoAdivinado(columna.DataType), 0, "AUTO", True, False)
                End If
            Next
        Catch ex As Exception
            Cursor = Cursors.Default
            MessageBox.Show(ex.Message, "Leer columnas", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Underscores become spaces and only the first letter is uppercased: fecha_alta gives "Fecha
    ''' alta". A name that trims to empty, such as "___", is returned unchanged.
    ''' </summary>
    Private Function EtiquetaLegible(nombre As String) As String
        Dim s = nombre.Replace("_"c, " "c).Trim()
        If s = "" Then Return nombre
        Return Char.ToUpperInvariant(s(0)) & s.Substring(1)
    End Function

    ''' <summary>
    ''' DateTime always maps to FECHA, never FECHA_HORA. Decimal and Double map to MONEDA; Integer,
    ''' Long and Short map to ENTERO; any other type stays AUTO.
    ''' </summary>
    Private Function FormatoAdivinado(tipo As Type) As String
        If tipo Is GetType(DateTime) Then Return "FECHA"
        If tipo Is GetType(Decimal) OrElse tipo Is GetType(Double) Then Return "MONEDA"
        If tipo Is GetType(Integer) OrElse tipo Is GetType(Long) OrElse tipo Is GetType(Short) Then _
            Return "ENTERO"
        Return "AUTO"
    End Function

    Private Sub GuardarReporte()
        Try
            Dim dto = ArmarDto()
            If Not ConfirmarSinFiltroDeEmpresa(dto) Then Exit Sub
            ' The returned Id is written back so SeleccionarPorId can find the saved report after
            ' the reload; this matters most for a new report that had Id 0.
            dto.Id = ClienteApi.GuardarReporte(dto)
            MessageBox.Show("Reporte guardado. Su permiso """ & dto.Permiso & """ ya aparece en Sistema > Perfiles;" &
                Environment.NewLine &
                "hay que marcarlo en los perfiles que deban verlo, o solo el administrador lo va a encontrar.",
                "Guardar", MessageBoxButtons.OK, MessageBoxIcon.Information)
            CargarLista()
            SeleccionarPorId(dto.Id)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Guardar", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub SeleccionarPorId(id As Integer)
        ' Linear search over the reloaded definiciones. If the Id is not found, the selection
        ' stays where CargarLista left it.
        For i As Integer = 0 To definiciones.Count - 1
            If definiciones(i).Id = id Then
                lstReportes.SelectedIndex = i
                Exit For
            End If
        Next
    End Sub

    Private Sub EliminarReporte()
        ' A report that was never saved (Id 0) has nothing on the server to delete, so the button
        ' does nothing.
        If actual Is Nothing OrElse actual.Id = 0 Then Exit Sub
        If MessageBox.Show("Eliminar el reporte """ & actual.Nombre & """?" & Environment.NewLine &
                           "Su permiso se queda en Perfiles, por si se vuelve a importar.",
                           "Eliminar", MessageBoxButtons.YesNo, MessageBoxIcon.Warning,
                           MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Exit Sub
        Try
            ClienteApi.EliminarReporte(actual.Id)
            ' After the reload the first remaining report is shown, or a new one if none are left.
            CargarLista()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Eliminar", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub ExportarReporte()
        Try
            Dim dto = ArmarDto()
            ' The file content comes from the server by Id, so a report that exists only on screen
            ' cannot be exported.
            If dto.Id = 0 Then
                MessageBox.Show("Guarda el reporte antes de exportarlo: lo que se exporta es lo " &
                                "guardado, no lo que esta en la pantalla.",
                                "Exportar", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            Using dlg As New SaveFileDialog()
                dlg.Filter = "Reporte de TELTAREL (*.teltarel-reporte.json)|*.teltarel-reporte.json|JSON (*.json)|*.json"
                ' The suggested file name is the report code plus the double extension that the
                ' first filter matches.
                dlg.FileName = dto.Codigo & ".teltarel-reporte.json"
                If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
                ' The text written is exactly what ClienteApi.ExportarReporte returns, saved as
                ' UTF-8.
                File.WriteAllText(dlg.FileName, ClienteApi.ExportarReporte(dto.Id), Encoding.UTF8)
            End Using
            MessageBox.Show("Exportado. Ese archivo se importa tal cual en la instalacion de " &
                            "otro cliente.", "Exportar", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Exportar", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub ImportarReporte()
        Try
            Using dlg As New OpenFileDialog()
                dlg.Filter = "Reporte de TELTAREL (*.json)|*.json|Todos|*.*"
                If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
                Dim json = File.ReadAllText(dlg.FileName, Encoding.UTF8)
                ' The imported report takes the scope currently chosen in the combo, which is
                ' usually the scope of the report on screen. No selection sends Nothing, the
                ' factory scope.
                Dim ambito As Integer? = CType(cboAmbito.SelectedItem, OpcionAmbito)?.EmpresaId
                Dim idImportado = ClienteApi.ImportarReporte(json, ambito)
                CargarLista()
                ' Reloads and selects the new report by the Id the server returned.
                SeleccionarPorId(idImportado)
            End Using
            ' Cancelling the dialog leaves the method through Exit Sub, so this message only
            ' appears after a completed import.
            MessageBox.Show("Reporte importado. Revisa su permiso en Sistema > Perfiles antes de " &
                            "dar por hecho que lo ven.", "Importar", MessageBoxButtons.OK,
                            MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Importar", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' One combo entry: a nullable company id, where Nothing means the factory scope, plus its
    ''' display text. The combo shows that text because ToString returns it.
    ''' </summary>
    Private Class OpcionAmbito
        Public ReadOnly EmpresaId As Integer?
        Private ReadOnly etiqueta As String

        Public Sub New(empresaId As Integer?, etiqueta As String)
            Me.EmpresaId = empresaId
            Me.etiqueta = etiqueta
        End Sub

        Public Overrides Function ToString() As String
            Return Me.etiqueta
        End Function
    End Class

End Class
