''' <summary>El tablero de replica. Pinta lo que da la API, en dos modos: como ESTA
''' instalacion y que esta haciendo a las demas (central), o como ESTA instalacion y su
''' estado hacia el central (sucursal).</summary>
Partial Public Class TableroReplicaForm
    Inherits Form

    Private _datos As TableroReplicaDTO
    ' Quien es el sitio (empresa + sucursal): vacio si nadie la declaro.
    Private _identidad As String = ""

    Public Sub New()
        Text = "Tablero de replica"
        Width = 1500
        Height = 880
        MinimumSize = New Size(1150, 640)
        StartPosition = FormStartPosition.CenterScreen

        ' Columnas visibles y ocultables por su boton: las de relleno que rara vez
        ' valen la pena (la direccion, los intervalos) nacen ocultas.
        ' La rejilla de sitios. La combinacion "EN LINEA / VERIFICACION" es la que de
        ' verdad dice si las tiendas estan seguras; el error se deja a la vista porque es
        ' el dato mas accionable (puerto cerrado, minuto silencioso).
        SelectorColumnasGrid.Declarar(gridSitios,
            SelectorColumnasGrid.ColumnaVisible("estado", "Estado", 105),
            SelectorColumnasGrid.ColumnaVisible("codigo", "Sitio", 90),
            SelectorColumnasGrid.ColumnaVisible("nombre", "Nombre", 170),
            SelectorColumnasGrid.ColumnaVisible("sucursales", "Sucursales que escribe", 170),
            SelectorColumnasGrid.ColumnaVisible("ultima_conexion", "Ultima conexion", 125),
            SelectorColumnasGrid.ColumnaVisible("hace", "Hace", 105),
            SelectorColumnasGrid.ColumnaVisible("push", "Push en cola", 85),
            SelectorColumnasGrid.ColumnaVisible("push_error", "Push con error", 90),
            SelectorColumnasGrid.ColumnaVisible("cuarentena", "Cuarentena", 80),
            SelectorColumnasGrid.ColumnaVisible("verificacion", "Verificacion", 230),
            SelectorColumnasGrid.ColumnaOpcional("ultima_subida", "Ultima subida", 125),
            SelectorColumnasGrid.ColumnaOpcional("ultima_bajada", "Ultima bajada", 125),
            SelectorColumnasGrid.ColumnaOpcional("bloque", "Bloque de ids", 80),
            SelectorColumnasGrid.ColumnaOpcional("direccion", "Direccion", 150),
            SelectorColumnasGrid.ColumnaOpcional("intervalo", "Cada (seg)", 75),
            SelectorColumnasGrid.ColumnaVisible("error", "Ultimo error", 220))

        ' Construir must run before Cargar: txtBuscar stays Nothing until AgregarBusqueda assigns
        ' it, and Cargar reads txtBuscar.Visible and txtBuscar.Parent.
        Construir()
        PanelModulo.MostrarResumen(gridSitios, "estado", "")

        Cargar()

        ' The designer sets the interval to 30000 ms, so the board reloads every 30 seconds.
        ' Stopping the timer on FormClosed keeps ticks from reloading a closed form.
        AddHandler temporizador.Tick, Sub() Cargar()
        temporizador.Start()
        AddHandler FormClosed, Sub() temporizador.Stop()
        ' El tablero es el centro de control de replica: si lo deja otra caja lo refleja solo.
        CambiosEnVivo.Vincular(Me, AddressOf Cargar, Nothing)
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        ' Franja de este sitio.
        Dim pnlLocal As New GroupBox() With {.Text = "Esta instalacion", .Left = 16, .Top = 12, .Width = 1450, .Height = 150, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(pnlLocal)

        lblPapel.SetBounds(16, 24, 1410, 26)
        lblLinea1.SetBounds(16, 54, 1410, 22)
        lblLinea2.SetBounds(16, 80, 1410, 30)
        lblVerificacion.SetBounds(16, 114, 1410, 26)
        For Each etiqueta As Label In {lblPapel, lblLinea1, lblLinea2, lblVerificacion}
            etiqueta.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            pnlLocal.Controls.Add(etiqueta)
        Next

        txtBuscar = PanelModulo.AgregarBusqueda(Me, 16, 176, gridSitios, AddressOf Pintar, 320, "Buscar")

        For Each grid In {gridSitios, gridPendientes}
            ' Both grids share the same bounds on purpose. At most one is visible, central shows
            ' gridSitios and branch shows gridPendientes, and when the installation is switched
            ' off both are hidden.
            grid.SetBounds(16, 212, 1130, 600)
            grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
            grid.ReadOnly = True
            grid.AllowUserToAddRows = False
            grid.RowHeadersVisible = False
            grid.MultiSelect = False
            grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            Controls.Add(grid)
        Next
        gridSitios.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        gridPendientes.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        ' RowIndex >= 0 ignores double-clicks on the column header.
        AddHandler gridSitios.CellDoubleClick, Sub(s, e) If e.RowIndex >= 0 Then AbrirBitacora(SitioElegido())
        AddHandler gridSitios.SelectionChanged, Sub() RefrescarBotonesSitio()

        ' El panel de acciones va en un solo GroupBox y no en una barra de herramientas.
        grpAcciones.SetBounds(1160, 176, 306, 636)
        grpAcciones.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right
        Controls.Add(grpAcciones)
        acciones.SetBounds(10, 24, 286, 600)
        acciones.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grpAcciones.Controls.Add(acciones)
        For Each b In {btnNuevo, btnRetomar, btnEmpujarPrecios, btnOrdenes, btnCuarentena, btnBitacora,
                btnReiniciar, btnEliminar, btnAhora, btnVerificar, btnProbar, btnConectar,
                btnOrdenesMias, btnBitacoraMia, btnInmediatos, btnActualizar}
            ' 270 px leaves room inside the 286 px flow panel for its vertical scroll bar.
            b.Width = 270
            b.Height = 34
            b.Margin = New Padding(0, 0, 0, 8)
            acciones.Controls.Add(b)
        Next

        ' An empty code starts a new site; btnRetomar passes the selected site's code instead.
        AddHandler btnNuevo.Click, Sub() ReplicaUI.AbrirDesde(Me, New NuevoSitioForm(""))
        AddHandler btnRetomar.Click, Sub()
                                         Dim s = SitioElegido()
                                         If s IsNot Nothing Then ReplicaUI.AbrirDesde(Me, New NuevoSitioForm(s.Codigo))
                                     End Sub
        AddHandler btnEmpujarPrecios.Click, Sub() EmpujarPrecios()
        ' The ?. passes Nothing when no row is selected; these buttons are disabled in that case
        ' by RefrescarBotonesSitio.
        AddHandler btnOrdenes.Click, Sub() ReplicaUI.AbrirDesde(Me, New OrdenesSitiosForm(SitioElegido()?.Codigo))
        AddHandler btnCuarentena.Click, Sub() ReplicaUI.AbrirDesde(Me, New CuarentenaReplicaForm(SitioElegido()?.Codigo))
        AddHandler btnBitacora.Click, Sub() AbrirBitacora(SitioElegido())
        AddHandler btnReiniciar.Click, Sub() Reiniciar()
        AddHandler btnEliminar.Click, Sub() Eliminar()
        AddHandler btnAhora.Click, Sub() SincronizarAhora()
        AddHandler btnVerificar.Click, Sub() VerificarAhora()
        AddHandler btnProbar.Click, Sub() Probar()
        AddHandler btnConectar.Click, Sub() ReplicaUI.AbrirDesde(Me, New ConectarCentralForm())
        AddHandler btnOrdenesMias.Click, Sub() ReplicaUI.AbrirDesde(Me, New OrdenesSitiosForm(""))
        AddHandler btnBitacoraMia.Click, Sub() ReplicaUI.AbrirDesde(Me, New BitacoraReplicaForm(""))
        ' Opens under the MDI parent when there is one, otherwise under this form, and only with
        ' the named permission.
        AddHandler btnInmediatos.Click, Sub() SesionUI.AbrirFormularioConPermiso("sisSitiosSincronizacion", New MovimientosInmediatosForm(), If(Me.MdiParent, Me))
        AddHandler btnActualizar.Click, Sub() Cargar()
    End Sub

    Private Sub Cargar()
        Try
            ' On failure the assignment never happens, so _datos keeps the previous snapshot. The
            ' grid, the button visibility and SitioElegido keep working on that older data while
            ' lblPapel shows the error.
            _datos = ClienteApi.ObtenerTableroReplica()
        Catch ex As Exception
            lblPapel.Text = "No se pudo leer el tablero de replica."
            lblPapel.ForeColor = Color.Firebrick
            lblLinea1.Text = ex.Message
            Return
        End Try
        ' A Nothing result leaves the board exactly as it was.
        If _datos Is Nothing Then Return

        ' Quien es este sitio: uno aparte porque no hace falta para pintar y no debe
        ' botar al tablero si la API de la identidad se cae o no esta.
        _identidad = ""
        If _datos.Papel <> "APAGADO" Then
            Try
                Dim ident = ClienteApi.ObtenerIdentidadSitio()
                ' Blank parts are dropped before joining so no separator dangles: Empresa "A" with
                ' Sucursal "B" gives "A - B", and Empresa "A" with a blank Sucursal gives "A".
                If ident IsNot Nothing Then _identidad = String.Join(" - ", {ident.Empresa, ident.Sucursal}.Where(Function(x) Not String.IsNullOrWhiteSpace(x)))
            Catch
            End Try
        End If

        ' Una instalacion sin sincronizar no administra su replica: en vez de eso el
        ' tablero se vuelve la puerta de activacion. Se calcula primero porque manda
        ' sobre los demas botones.
        Dim puedeConfigurar = ReplicaUI.PuedeConfigurar()
        ' A Papel other than these three leaves all flags False: both grids and every role button
        ' are hidden, and the Else below still paints it through PintarSatelite.
        Dim central = _datos.Papel = "CENTRAL"
        Dim satelite = _datos.Papel = "SATELITE"
        Dim apagado = _datos.Papel = "APAGADO"

        ' Las dos vidas de este tablero se reparten en partes disjuntas: la rejilla de
        ' sitios y su busqueda son la vida del central, y el panel de pendientes la de
        ' la sucursal.
        gridSitios.Visible = central
        txtBuscar.Visible = central
        ' La etiqueta de busqueda al lado del campo la controla la misma visibilidad: no
        ' se oculta solo el cuadro y se deja la palabra flotando.
        If txtBuscar.Parent IsNot Nothing Then
            For Each ctrl As Control In txtBuscar.Parent.Controls
                ' The label beside the search box is found by position: a Label whose top is
                ' within 6 px of the box's top and whose right edge ends no more than 2 px past
                ' the box's left edge. With the box at Top 176, a label at Top 180 matches and one
                ' at Top 184 does not.
                If TypeOf ctrl Is Label AndAlso Math.Abs(ctrl.Top - txtBuscar.Top) <= 6 AndAlso ctrl.Right <= txtBuscar.Left + 2 Then ctrl.Visible = central
            Next
        End If
        gridPendientes.Visible = satelite
        ' La activacion manda sobre todo: una instalacion apagada no configura y arranca
        ' por el boton facil.
        btnNuevo.Visible = If(central OrElse apagado, puedeConfigurar, False)
        btnNuevo.Text = If(apagado, "Soy el principal: Nuevo sitio...", "+ Nuevo sitio...")
        For Each b In {btnRetomar, btnEmpujarPrecios, btnReiniciar, btnEliminar}
            b.Visible = If(Not central, False, puedeConfigurar)
        Next
        ' Las vistas por sitio son de la central.
        For Each b In {btnOrdenes, btnCuarentena, btnBitacora}
            b.Visible = central
        Next
        For Each b In {btnAhora, btnVerificar, btnProbar, btnOrdenesMias, btnBitacoraMia}
            b.Visible = satelite
        Next
        ' Conectar no aplica en una central: nadie se le cuelga.
        btnConectar.Visible = If(satelite OrElse apagado, puedeConfigurar, False)
        btnConectar.Text = If(apagado, "Soy una sucursal: Conectar a un central...", "Conectar / reconfigurar...")
        ' En una instalacion todavia no activada no aplica la lista de lo que sube al momento.
        btnInmediatos.Visible = If(apagado, False, puedeConfigurar)

        ' Esta instalacion no se esta sincronizando, asi que el motor no corre y todo el
        ' resto del tablero esta mudo. Se dice una sola vez.
        If apagado Then
            lblPapel.Text = "Esta instalacion todavia NO replica."
            lblPapel.ForeColor = Color.DimGray
            lblLinea1.Text = _datos.Motivo
            lblLinea1.ForeColor = Color.DimGray
            lblLinea2.Text = ""
            lblVerificacion.Text = ""
            ' Returns before RefrescarBotonesSitio; button visibility is already set above and the
            ' site grid is hidden.
            Return
        End If

        If central Then
            lblPapel.Text = "PRINCIPAL " & _datos.LocalCodigo & " - " & _datos.LocalNombre _
                & If(_identidad = "", "", "   ·  " & _identidad)
            lblPapel.ForeColor = Color.DarkSlateGray
            ' The count covers all sites regardless of the search filter.
            lblLinea1.Text = _datos.Sitios.Count & " sitio(s):  EN LINEA " & _datos.EnLinea _
                & "   ·   ATRASADO " & _datos.Atrasados & "   ·   SIN CONTACTO " & _datos.SinContacto _
                & If(_datos.Inactivos > 0, "   ·   INACTIVO " & _datos.Inactivos, "")
            ' Only late or uncontacted sites turn the line orange; inactive sites do not.
            lblLinea1.ForeColor = If(_datos.Atrasados > 0 OrElse _datos.SinContacto > 0, Color.DarkOrange, Color.DarkGreen)
            ' Los totales de push y cuarentena se suman sobre todos los sitios.
            lblLinea2.Text = If(_datos.Motivo = "", "Push en cola: " & _datos.Sitios.Sum(Function(s) s.PushPendientes) & "   ·   push con error: " & _datos.Sitios.Sum(Function(s) s.PushError) & "   ·   paquetes en cuarentena: " & _datos.Sitios.Sum(Function(s) s.Cuarentena) & "   ·   doble clic en un sitio abre su bitacora", _datos.Motivo)
            lblLinea2.ForeColor = Color.DimGray
            lblVerificacion.Text = "La verificacion de cada sitio (que todo lo suyo exista aqui) la corre el propio sitio al final de cada ciclo."
            lblVerificacion.ForeColor = Color.DimGray
            Pintar()
        Else
            PintarSatelite()
        End If
        ' Runs after the grid is rebound, because replacing the DataSource changes the current row
        ' the per-site buttons depend on.
        RefrescarBotonesSitio()
    End Sub

    Private Sub Pintar()
        ' Pintar is also the search box callback, so it can fire on a branch or before any data
        ' has loaded; it only draws the central grid.
        If _datos Is Nothing OrElse _datos.Papel <> "CENTRAL" Then Return
        Dim aguja = If(txtBuscar?.Text, "").Trim().ToLowerInvariant()
        ' Las columnas de la rejilla del central: de texto, fechas y numericas.
        Dim tablaSitios As New DataTable()
        For Each nombre In {"estado", "codigo", "nombre", "sucursales", "hace", "verificacion", "direccion", "error"}
            tablaSitios.Columns.Add(nombre, GetType(String))
        Next
        For Each nombre In {"ultima_conexion", "ultima_subida", "ultima_bajada"}
            tablaSitios.Columns.Add(nombre, GetType(DateTime))
        Next
        For Each nombre In {"push", "push_error", "cuarentena", "bloque", "intervalo"}
            tablaSitios.Columns.Add(nombre, GetType(Integer))
        Next
        ' Buscador libre: un sitio entra si la palabra toca su codigo, su nombre, sus
        ' sucursales o su estado.
        For Each s In _datos.Sitios
            ' An empty term matches every site. Because the fields are joined with spaces, a term
            ' that contains a space can match across the end of one field and the start of the
            ' next.
            If aguja = "" OrElse (s.Codigo & " " & s.Nombre & " " & s.Sucursales & " " & s.Estado).ToLowerInvariant().Contains(aguja) Then
                Dim fila = tablaSitios.NewRow()
                fila("estado") = s.Estado
                fila("codigo") = s.Codigo
                fila("nombre") = s.Nombre
                fila("sucursales") = s.Sucursales
                fila("hace") = ReplicaUI.Hace(s.UltimaConexion)
                fila("verificacion") = If(s.VerificacionOk.HasValue, If(s.VerificacionOk.Value, "OK ", "NO CUADRA ") & If(s.VerificadoEn.HasValue, ReplicaUI.Fecha(s.VerificadoEn) & " - ", "") & s.Verificacion, "SIN VERIFICAR")
                fila("direccion") = s.Direccion
                fila("error") = s.UltimoError
                fila("ultima_conexion") = ReplicaUI.FechaCelda(s.UltimaConexion)
                fila("ultima_subida") = ReplicaUI.FechaCelda(s.UltimaSubida)
                fila("ultima_bajada") = ReplicaUI.FechaCelda(s.UltimaBajada)
                fila("push") = s.PushPendientes
                fila("push_error") = s.PushError
                fila("cuarentena") = s.Cuarentena
                fila("bloque") = s.BloqueId
                fila("intervalo") = s.IntervaloSegundos
                tablaSitios.Rows.Add(fila)
            End If
        Next
        gridSitios.DataSource = tablaSitios
        For Each nombre In {"push", "push_error", "cuarentena", "bloque", "intervalo"}
            ' Clears whatever format the grid setup applied, so counts and ids show as plain
            ' integers.
            If gridSitios.Columns.Contains(nombre) Then gridSitios.Columns(nombre).DefaultCellStyle.Format = ""
        Next
        ConteoGrid.FijarSustantivo(gridSitios, "sitios")
        ' The total is every site, not only the rows that passed the search, so the counter can
        ' show filtered against total.
        ConteoGrid.FijarTotal(gridSitios, _datos.Sitios.Count)
        For Each fila As DataGridViewRow In gridSitios.Rows
            Dim estado = CStr(fila.Cells("estado").Value)
            ' Any state other than EN LINEA or INACTIVO, such as ATRASADO or SIN CONTACTO, is
            ' painted red.
            fila.Cells("estado").Style.ForeColor = If(estado = "EN LINEA", Color.DarkGreen,
                                                      If(estado = "INACTIVO", Color.DimGray, Color.Firebrick))
            If CInt(fila.Cells("push_error").Value) > 0 Then fila.Cells("push_error").Style.ForeColor = Color.Firebrick
            If CInt(fila.Cells("cuarentena").Value) > 0 Then fila.Cells("cuarentena").Style.ForeColor = Color.Firebrick
        Next
    End Sub

    Private Sub PintarSatelite()
        ' The branch status may be Nothing; every use below is guarded for that.
        Dim estado = _datos.Estado
        ' Con quien conecta la sucursal y bajo que nombre se ha declarado. Sin nombre
        ' se avisa en rojo y no silenciosamente.
        lblPapel.Text = "SUCURSAL " & _datos.LocalCodigo & " - " & _datos.LocalNombre _
            & If(estado IsNot Nothing AndAlso estado.UrlCentral <> "", "   ->   " & estado.UrlCentral, "   ->   (sin central configurado)") _
            & If(_identidad = "", "   --  SIN DECLARAR de quien es (Punto de venta > Gestion > Sistema > Servidor y base de datos)", "   ·  " & _identidad)
        lblPapel.ForeColor = If(_identidad = "", Color.Firebrick, Color.DarkSlateGray)
        ' A branch is expected to see only its own entry. With no entry, the line below is red
        ' even when a connection time exists.
        Dim sitio = _datos.Sitios.FirstOrDefault()
        If estado IsNot Nothing AndAlso estado.UltimaConexion.HasValue Then
            lblLinea1.Text = "Ultima conexion: " & ReplicaUI.Fecha(estado.UltimaConexion) & "   (" & ReplicaUI.Hace(estado.UltimaConexion) & ")" _
                & If(estado.UltimaSubida.HasValue, "   |   Ultima subida: " & ReplicaUI.Fecha(estado.UltimaSubida), "") _
                & If(estado.UltimaBajada.HasValue, "   |   Ultima bajada: " & ReplicaUI.Fecha(estado.UltimaBajada), "")
            lblLinea1.ForeColor = If(sitio IsNot Nothing AndAlso sitio.Estado = "EN LINEA", Color.DarkGreen, Color.Firebrick)
        Else
            lblLinea1.Text = "Todavia no ha conectado nunca con el central."
            lblLinea1.ForeColor = Color.Firebrick
        End If
        ' The table count is the number of entries in Detalle, and the error is appended to either
        ' message.
        lblLinea2.Text = If(estado Is Nothing, "", If(estado.PendientesDeSubir = 0, "No hay nada pendiente de subir.", "Pendientes de subir: " & estado.PendientesDeSubir & " registros en " & estado.Detalle.Count & " tablas.") _
            & If(estado.UltimoError <> "", "   Ultimo error: " & estado.UltimoError, ""))
        lblLinea2.ForeColor = If(estado IsNot Nothing AndAlso estado.UltimoError <> "", Color.Firebrick, Color.DimGray)

        ' La verificacion: la linea que dice si lo que el tablero da por subido de
        ' verdad existe en la central.
        If estado Is Nothing OrElse Not estado.VerificacionOk.HasValue Then
            lblVerificacion.Text = "SIN VERIFICAR: todavia no se ha cuadrado este sitio contra la central."
            lblVerificacion.ForeColor = Color.DarkOrange
        Else
            lblVerificacion.Text = If(estado.VerificacionOk.Value, "OK: ", "NO CUADRA: ") & estado.Verificacion _
                & If(estado.VerificadoEn.HasValue, "   (" & ReplicaUI.Fecha(estado.VerificadoEn) & ")", "")
            lblVerificacion.ForeColor = If(estado.VerificacionOk.Value, Color.DarkGreen, Color.Firebrick)
        End If

        Dim tablaPendientes As New DataTable()
        tablaPendientes.Columns.Add("tabla", GetType(String))
        tablaPendientes.Columns.Add("pendientes", GetType(Integer))
        ' Ids use Long while the pending count stays Integer.
        tablaPendientes.Columns.Add("enviado", GetType(Long))
        tablaPendientes.Columns.Add("local", GetType(Long))
        If estado IsNot Nothing Then
            For Each p In estado.Detalle
                tablaPendientes.Rows.Add(p.Tabla, p.Pendientes, p.UltimoIdEnviado, p.UltimoIdLocal)
            Next
        End If
        gridPendientes.DataSource = tablaPendientes
        gridPendientes.Columns("tabla").HeaderText = "Tabla"
        gridPendientes.Columns("pendientes").HeaderText = "Registros por subir"
        gridPendientes.Columns("enviado").HeaderText = "Ultimo confirmado por el central"
        gridPendientes.Columns("local").HeaderText = "Ultimo que hay aqui"
        For Each n In {"pendientes", "enviado", "local"}
            gridPendientes.Columns(n).DefaultCellStyle.Format = ""
        Next
        ConteoGrid.FijarSustantivo(gridPendientes, "tablas con pendientes")
        ConteoGrid.Mostrar(gridPendientes, False)
    End Sub

    Private Function SitioElegido() As SitioTableroDTO
        ' Looks the site up again by code in the current snapshot, so a site missing after a
        ' reload yields Nothing and the per-site actions are skipped.
        If _datos Is Nothing OrElse gridSitios.CurrentRow Is Nothing OrElse gridSitios.CurrentRow.IsNewRow Then Return Nothing
        Dim codigo = CStr(gridSitios.CurrentRow.Cells("codigo").Value)
        Return _datos.Sitios.FirstOrDefault(Function(s) s.Codigo = codigo)
    End Function

    ' Las acciones por sitio no aplican si no hay sitio elegido: se atenuan, asi nadie
    ' pulsa al aire a esperar que pase algo.
    Private Sub RefrescarBotonesSitio()
        Dim s = SitioElegido()
        Dim hay = (s IsNot Nothing)
        For Each b In {btnEmpujarPrecios, btnOrdenes, btnCuarentena, btnBitacora, btnReiniciar, btnEliminar}
            b.Enabled = hay
        Next
        ' Retomar el alta es proponer el archivo o esperar de nuevo: solo cuando el
        ' sitio todavia no ha saludado. Una vez trabajando, la accion es reiniciar.
        btnRetomar.Enabled = hay AndAlso Not s.UltimaConexion.HasValue
    End Sub

    Private Sub AbrirBitacora(s As SitioTableroDTO)
        ReplicaUI.AbrirDesde(Me, New BitacoraReplicaForm(If(s Is Nothing, "", s.Codigo)))
    End Sub

    Private Sub EmpujarPrecios()
        Dim s = SitioElegido()
        If s Is Nothing Then Return
        Try
            Dim r = ClienteApi.EmpujarPreciosASitio(s.Codigo)
            ' A Nothing reply is reported as queued.
            MessageBox.Show(If(r Is Nothing, "Encolado.", r.Mensaje), Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Cargar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Reiniciar()
        Dim s = SitioElegido()
        If s Is Nothing Then Return
        ' Button2 makes No the default, so pressing Enter does not confirm the reset.
        If MessageBox.Show("Se van a poner en cero las marcas de '" & s.Codigo & " - " & s.Nombre & "', o sea que se va a volver a mandar" & Environment.NewLine _
                & "TODO el historial en los siguientes ciclos." & Environment.NewLine & Environment.NewLine _
                & "No duplica nada --aplicar es idempotente-- pero puede tardar y consumir enlace." & Environment.NewLine & Environment.NewLine _
                & "¿Continuar?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Try
            ' Unlike Eliminar, this does not reload the board afterwards.
            ClienteApi.ReiniciarMarcasSincronizacion(s.Codigo, "")
            MessageBox.Show("Marcas reiniciadas.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Eliminar()
        Dim s = SitioElegido()
        If s Is Nothing Then Return
        If MessageBox.Show("Se va a eliminar el sitio '" & s.Codigo & " - " & s.Nombre & "'." & Environment.NewLine _
                & "Deja de poder sincronizar: su token queda invalido." & Environment.NewLine & Environment.NewLine _
                & "Los documentos que ya subio NO se borran." & Environment.NewLine & Environment.NewLine _
                & "¿Continuar?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Try
            ClienteApi.EliminarSitioSincronizacion(s.Codigo)
            ' Reloads so the deleted site leaves the grid.
            Cargar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' Sincronizar ahora ejecuta el ciclo en el acto. Puede tardar; por eso el boton
    ' queda apagado y el cursor de espera hasta que vuelve.
    Private Sub SincronizarAhora()
        Cursor = Cursors.WaitCursor
        ' The Finally block re-enables the button and restores the cursor even when the call
        ' throws.
        btnAhora.Enabled = False
        Try
            Dim r = ClienteApi.SincronizarAhora()
            ' Reloads before the message box so the board already shows the new state while the
            ' result is read.
            Cargar()
            MessageBox.Show(If(r.Ok, "Ciclo terminado. " & r.Mensaje, "No se pudo: " & r.Mensaje), Text, MessageBoxButtons.OK, If(r.Ok, MessageBoxIcon.Information, MessageBoxIcon.Warning))
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            btnAhora.Enabled = True
            Cursor = Cursors.Default
        End Try
    End Sub

    ' Verificar ahora rehace la revision a peticion y reporta el resultado.
    Private Sub VerificarAhora()
        Cursor = Cursors.WaitCursor
        btnVerificar.Enabled = False
        Try
            Dim r = ClienteApi.VerificarSincronizacion()
            Cargar()
            MessageBox.Show(If(r.Ok, "Todo lo de este sitio existe en la central." & vbCrLf & vbCrLf, "No cuadra." & vbCrLf & vbCrLf) & r.Texto,
                            Text, MessageBoxButtons.OK, If(r.Ok, MessageBoxIcon.Information, MessageBoxIcon.Warning))
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            btnVerificar.Enabled = True
            Cursor = Cursors.Default
        End Try
    End Sub

    ' Probar conexion saluda al central y reporta lo que contesta.
    Private Sub Probar()
        ' Unlike the sync and verify actions, this does not disable its button while waiting.
        Cursor = Cursors.WaitCursor
        Try
            Dim r = ClienteApi.ProbarConexionCentral()
            If r.Ok Then
                MessageBox.Show("Conecta bien con el central." & Environment.NewLine & "Sitio: " & r.SitioNombre & Environment.NewLine & "Version del central: " & r.VersionCentral & Environment.NewLine & "Intervalo: cada " & r.IntervaloSegundos & " segundos.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show("No conecto: " & r.Mensaje, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub
End Class
