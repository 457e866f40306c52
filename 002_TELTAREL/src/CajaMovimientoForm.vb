Public Class CajaMovimientoForm
    Inherits Form

    ' Modos de movimiento de caja. DEPOSITO entra efectivo; RETIRO, GASTO,
    ' ACREEDOR y FONDO lo sacan.
    Private Const ModoRetiro As String = "RETIRO"
    Private Const ModoGasto As String = "GASTO"
    Private Const ModoDeposito As String = "DEPOSITO"
    Private Const ModoAcreedor As String = "ACREEDOR"
    Private Const ModoFondo As String = "FONDO"

    ' Proveedor al que se le puede entregar efectivo desde esta caja ("" = ninguno).
    Private acreedorNombre As String = ""
    Private ReadOnly sesionCaja As CajaSesionDTO
    Private ReadOnly cajaAceptaGastos As Boolean
    Private modo As String = ModoRetiro

    Private ReadOnly lblInfo As New Label()
    Private ReadOnly btnModoRetiro As New Button()
    Private ReadOnly btnModoGasto As New Button()
    ' Proyectos abiertos: si los hay, aparecen como tiles antes de las familias.
    Private proyectosAbiertos As List(Of ProyectoDTO)
    ' Proyecto elegido en la tira (Nothing = gasto a familia/concepto normal).
    Private proyectoElegido As ProyectoDTO
    ''' <summary>
    ''' Meaningful only while proyectoElegido is set; it is cleared together with it.
    ''' </summary>
    Private ampliacion As Boolean
    Private ReadOnly btnModoDeposito As New Button()
    Private ReadOnly btnModoAcreedor As New Button()
    Private ReadOnly btnModoFondo As New Button()
    Private ReadOnly txtImporte As New TextBox()
    Private ReadOnly tecladoImporte As New TecladoTactil(ModoTeclado.Numeros)
    Private ReadOnly txtConcepto As New TextBox()
    Private ReadOnly lblNota As New Label() With {.Text = "Observaciones"}
    Private ReadOnly lblRecibe As New Label() With {.Text = "Recibe"}
    Private ReadOnly txtRecibe As New TextBox()
    Private ReadOnly tecladoConcepto As New TecladoTactil(ModoTeclado.Letras)
    ' Modo GASTO: el concepto se elige tocando tiles de familias y conceptos.
    ' txtConcepto sigue siendo la nota que se manda.
    Private ReadOnly pnlGasto As New Panel()
    Private ReadOnly lblRuta As New Label()
    Private ReadOnly btnAtras As New Button()
    Private ReadOnly flow As New FlowLayoutPanel()
    Private ReadOnly lblExplica As New Label()
    Private ReadOnly btnNuevoConcepto As New Button()
    Private conceptoLicenciado As Boolean = True
    Private familias As DataTable
    Private conceptos As DataTable
    Private familiaId As Integer?
    Private familiaNombre As String = ""
    Private conceptoId As Integer?
    Private conceptoNombre As String = ""
    ' Es un PRESTAMO a empleado: se le descuenta en nomina en varios descuentos.
    Private conceptoEsPrestamo As Boolean
    ' Es un ANTICIPO de sueldo: se descuenta esta semana, sin lista de descuentos.
    Private conceptoEsAnticipo As Boolean
    ' El concepto pide a quien se le paga (prestamos y anticipos lo exigen).
    Private conceptoPideEmpleado As Boolean
    ''' <summary>
    ''' "Pide" shows the employee panel; "exige" also blocks Registrar without an employee.
    ''' </summary>
    Private conceptoExigeEmpleado As Boolean
    ' Repositorios de efectivo a los que puede ir el retiro.
    Private repositorios As List(Of RepositorioEfectivoDTO)
    Private repositorioDestinoId As Integer?
    Private repositorioDestinoNombre As String = ""
    Private conceptoAutoActivo As Boolean = True
    ' Lo auto-generado en el concepto: cambiar el importe lo actualiza solo.
    Private prefijoAuto As String = ""
    ' Hora del prefijo automatico del concepto.
    Private horaPrefijo As String = String.Empty
    Private ReadOnly btnRegistrar As New Button()
    Private ReadOnly btnAnular As New Button()
    Private ReadOnly pnlEmpleado As New Panel()
    Private ReadOnly lblEmpleado As New Label()
    Private ReadOnly btnEmpleado As New Button()
    Private ReadOnly lblTituloDescuentos As New Label()
    Private ReadOnly lblDescuentos As New Label()
    Private ReadOnly btnMenos As New Button()
    Private ReadOnly btnMas As New Button()
    Private empleadoId As Integer?
    Private empleadoNombre As String = ""
    Private descuentos As Integer = 1
    ' Vales de prestamo por pagar: el dinero prestado a un empleado sale de la
    ' caja como retiro y se le descuenta en nomina.
    Private ReadOnly btnVales As New Button()
    ''' <summary>
    ''' Set only while PagarVale is registering a vale.
    ''' </summary>
    Private valeId As Integer?
    Private hayVales As Boolean

    ' Nominas por pagar desde esta caja. Se registran como GASTO: salen del
    ' efectivo y aparecen en el corte. Si no alcanza, se paga menos y el resto
    ' despues.
    Private Const ModoNomina As String = "NOMINA"
    Private ReadOnly btnNomina As New Button()
    Private nominaElegida As NominaPorPagarDTO
    Private hayNominas As Boolean

    ' Se pone cuando el recibe lleva el nombre del empleado puesto de forma
    ' automatica; asi se puede limpiar sin borrar lo que se tecleo a mano.
    Private recibeAutomatico As Boolean
    Private Shared ReadOnly ColorElegido As Color = Color.FromArgb(44, 123, 229)
    Private Shared ReadOnly ColorRegistrar As Color = Color.FromArgb(39, 174, 96)
    Private Shared ReadOnly ColorAnular As Color = Color.FromArgb(230, 126, 34)

    ' Fuente de los tiles de proyecto.
    Private Shared ReadOnly FuenteProyecto As New Font("Segoe UI", 9.5F, FontStyle.Bold)
    Private Shared Function NombreEnBoton(nombre As String) As String
        nombre = If(nombre, "").Trim()
        If nombre.Length <= 20 Then Return nombre
        Dim corte As Integer = nombre.LastIndexOf(" "c, 20)
        Return (If(corte > 5, nombre.Substring(0, corte), nombre.Substring(0, 20))).TrimEnd() & "…"
    End Function

    Public Sub New(sesionCaja As CajaSesionDTO, Optional modoInicial As String = ModoRetiro)
        Me.sesionCaja = sesionCaja
        ' Without a CajaId, gastos are off and the API is not asked.
        cajaAceptaGastos = sesionCaja.CajaId.HasValue AndAlso ClienteApi.ObtenerCajaAceptaGastos(sesionCaja.CajaId.Value)
        ' El acreedor de la sesion, si lo hay: se le puede entregar efectivo desde aqui.
        Try
            ' Any failure here leaves no acreedor, so the "Entrega a" button is never built.
            acreedorNombre = If(ClienteApi.ObtenerAcreedorDeSesion(sesionCaja.Id)?.Nombre, "")
        Catch
            acreedorNombre = ""
        End Try

        Text = "Depositos, retiros y gastos de caja"
        StartPosition = FormStartPosition.CenterScreen
        KeyPreview = True
        ' KeyPreview lets Escape reach the form even while a text box has focus. Closing this way
        ' returns Cancel.
        AddHandler KeyDown, Sub(s, e)
                                If e.KeyCode = Keys.Escape Then
                                    DialogResult = DialogResult.Cancel
                                    Close()
                                End If
                            End Sub

        ' Construir reads acreedorNombre and cajaAceptaGastos (mode buttons, Gasto visibility,
        ' pending nominas), so both must be set before this call.
        Construir()
        CargarInfo()
        TemaVisual.AplicarTema(Me)
        ' Los botones propios conservan su color sin importar el tema.
        btnRegistrar.BackColor = ColorRegistrar
        btnRegistrar.ForeColor = Color.White
        btnAnular.BackColor = ColorAnular
        btnAnular.ForeColor = Color.White
        ' Se abre en el retiro del fondo si asi se pidio; si no, en retiro a tesoreria.
        ElegirModo(If(modoInicial = ModoFondo, ModoFondo, ModoRetiro))
    End Sub

    Private Sub Construir()
        lblInfo.SetBounds(20, 12, 700, 28)
        lblInfo.Font = New Font("Segoe UI", 11.0F, FontStyle.Bold)
        Controls.Add(lblInfo)

        ' Un boton por modo; la entrega al acreedor aparece solo si la sesion
        ' tiene uno.
        Dim botonesModo As New List(Of (Button, String, String)) From {
            (btnModoRetiro, ModoRetiro, "Retiro a tesoreria"),
            (btnModoFondo, ModoFondo, "Retiro del fondo"),
            (btnModoGasto, ModoGasto, "Gasto"),
            (btnModoDeposito, ModoDeposito, "Deposito")}
        ' The acreedor button is inserted second, right after the treasury withdrawal.
        If acreedorNombre <> "" Then botonesModo.Insert(1, (btnModoAcreedor, ModoAcreedor, "Entrega a " & NombreEnBoton(acreedorNombre)))
        Dim xModos As Integer = 20
        ' The row's 700 px are split evenly with 11 px gaps. Four buttons give (700 - 33) \ 4 =
        ' 166 px each; five give (700 - 44) \ 5 = 131 px. The smaller font below fits the
        ' five-button case.
        Dim anchoModo As Integer = (700 - 11 * (botonesModo.Count - 1)) \ botonesModo.Count
        For Each botonModo In botonesModo
            Dim modoBoton = botonModo.Item1
            Dim modoDeVerdad As String = botonModo.Item2
            modoBoton.Text = botonModo.Item3
            modoBoton.SetBounds(xModos, 48, anchoModo, 60)
            modoBoton.Font = New Font("Segoe UI", If(botonesModo.Count >= 5, 10.5F, 11.5F), FontStyle.Bold)
            modoBoton.FlatStyle = FlatStyle.Flat
            modoBoton.TabStop = False
            modoBoton.BackColor = TemaVisual.Superficie
            ' The loop-local mode is captured so each button keeps its own mode.
            AddHandler modoBoton.Click, Sub(s, e) ElegirModo(modoDeVerdad)
            Controls.Add(modoBoton)
            xModos += anchoModo + 11
        Next
        ' The Gasto button is hidden after the layout, so it still keeps its slot in the row.
        btnModoGasto.Visible = cajaAceptaGastos

        txtImporte.SetBounds(740, 52, 250, 56)
        txtImporte.Font = New Font("Segoe UI", 24.0F, FontStyle.Bold)
        txtImporte.TextAlign = HorizontalAlignment.Right
        txtImporte.Text = "0.00"
        txtImporte.AccessibleName = "Importe"
        Controls.Add(txtImporte)
        ' Handler order matters. While conceptoAutoActivo is on, this handler rebuilds the whole
        ' concept. Once the user has typed in it, SincronizarImporteDelConcepto only patches the
        ' prefix. Each handler returns early in the other's case, so only one of them changes the
        ' text.
        AddHandler txtImporte.TextChanged, AddressOf ActualizarConceptoAutomatico
        ' Si el concepto conserva el prefijo automatico, el importe se actualiza en el.
        AddHandler txtImporte.TextChanged, AddressOf SincronizarImporteDelConcepto
        ' El boton Registrar muestra el importe capturado.
        AddHandler txtImporte.TextChanged, Sub(s, e) PintarRegistrar()

        tecladoImporte.TextoAsociado = txtImporte
        tecladoImporte.SetBounds(740, 118, tecladoImporte.Width, tecladoImporte.Height)
        Controls.Add(tecladoImporte)

        ' Panel de gasto y retiro: ruta, boton de regreso y tira de tiles.
        pnlGasto.SetBounds(20, 120, 700, 196)
        Controls.Add(pnlGasto)
        lblRuta.SetBounds(0, 0, 560, 40)
        lblRuta.Font = New Font("Segoe UI", 13.0F, FontStyle.Bold)
        lblRuta.TextAlign = ContentAlignment.MiddleLeft
        btnAtras.Text = "‹ Familias"
        btnAtras.SetBounds(570, 0, 130, 40)
        btnAtras.Font = New Font("Segoe UI", 11.0F, FontStyle.Bold)
        btnAtras.FlatStyle = FlatStyle.Flat
        btnAtras.TabStop = False
        btnAtras.BackColor = TemaVisual.Superficie
        AddHandler btnAtras.Click, Sub(s, e)
                                       If proyectoElegido IsNot Nothing Then
                                           proyectoElegido = Nothing
                                           ampliacion = False
                                           AcomodarGasto()
                                       End If
                                       PintarFamilias()
                                   End Sub
        flow.SetBounds(0, 46, 700, 150)
        flow.AutoScroll = True
        flow.WrapContents = True
        pnlGasto.Controls.AddRange(New Control() {lblRuta, btnAtras, flow})
        ' Al dar de alta un concepto, queda elegido en la tira.
        btnNuevoConcepto.Text = "+ Nuevo concepto"
        EstilarTile(btnNuevoConcepto, False)
        btnNuevoConcepto.ForeColor = ColorElegido
        conceptoLicenciado = MenuCatalogo.PermisoLicenciado("gtoConceptos", "")
        modAltaRapidaCombo.VincularAltaRapida(btnNuevoConcepto, "gtoConceptos", AddressOf CrearAltaConcepto, AddressOf RecargarConceptos, Sub(id) ElegirConceptoPorId(id))
        ' lblExplica has the same bounds as pnlGasto. ElegirModo shows exactly one of the two.
        lblExplica.SetBounds(20, 120, 700, 196)
        lblExplica.Font = New Font("Segoe UI", 13.0F)
        lblExplica.ForeColor = TemaVisual.TextoSuave
        Controls.Add(lblExplica)

        ' Leyendas a la izquierda de cada cuadro; el teclado va debajo.
        lblNota.SetBounds(20, 322, 128, 48)
        lblNota.TextAlign = ContentAlignment.MiddleLeft
        lblNota.Font = New Font("Segoe UI", 12.0F, FontStyle.Bold)
        Controls.Add(lblNota)
        txtConcepto.AutoSize = False
        txtConcepto.SetBounds(150, 322, 264, 48)
        txtConcepto.Font = New Font("Segoe UI", 13.0F)
        txtConcepto.AccessibleName = "Observaciones"
        Controls.Add(txtConcepto)
        ' Al entrar al concepto se activa el teclado y el texto deja de ser
        ' automatico; al entrar al importe el teclado se apaga.
        AddHandler txtConcepto.Enter, Sub(s, e)
                                          tecladoConcepto.Enabled = True
                                          conceptoAutoActivo = False
                                      End Sub
        AddHandler txtImporte.Enter, Sub(s, e) tecladoConcepto.Enabled = False
        lblRecibe.SetBounds(424, 322, 70, 48)
        lblRecibe.TextAlign = ContentAlignment.MiddleLeft
        lblRecibe.Font = New Font("Segoe UI", 12.0F, FontStyle.Bold)
        Controls.Add(lblRecibe)
        txtRecibe.AutoSize = False
        txtRecibe.SetBounds(498, 322, 222, 48)
        txtRecibe.Font = New Font("Segoe UI", 13.0F)
        txtRecibe.AccessibleName = "Recibe"
        txtRecibe.MaxLength = 120
        Controls.Add(txtRecibe)
        ' Concepto y recibe comparten un teclado: escribe en el campo con el foco.
        AddHandler txtConcepto.Enter, Sub(s, e) tecladoConcepto.TextoAsociado = txtConcepto
        AddHandler txtRecibe.Enter, Sub(s, e)
                                        tecladoConcepto.TextoAsociado = txtRecibe
                                        tecladoConcepto.Enabled = True
                                    End Sub
        tecladoConcepto.TextoAsociado = txtConcepto
        tecladoConcepto.SetBounds(20, 378, tecladoConcepto.Width, tecladoConcepto.Height)
        tecladoConcepto.Enabled = False
        Controls.Add(tecladoConcepto)

        ConstruirEmpleado()

        ' Vales de prestamo por pagar: arriba a la derecha, solo si hay alguno
        ' (ver PagarVale).
        btnVales.SetBounds(740, 0, 250, 48)
        btnVales.Font = New Font("Segoe UI", 11.0F, FontStyle.Bold)
        btnVales.TabStop = False
        btnVales.Visible = False
        AddHandler btnVales.Click, AddressOf PagarVale
        Controls.Add(btnVales)
        ' Nominas por pagar: junto a los vales.
        btnNomina.SetBounds(740, 0, 250, 48)
        btnNomina.Font = New Font("Segoe UI", 11.0F, FontStyle.Bold)
        btnNomina.TabStop = False
        btnNomina.Visible = False
        AddHandler btnNomina.Click, AddressOf ElegirNomina
        Controls.Add(btnNomina)
        ContarVales()
        ContarNominas()

        btnAnular.Text = "Anular un movimiento"
        btnAnular.SetBounds(740, tecladoConcepto.Bottom - 64, 250, 64)
        btnAnular.TabStop = False
        btnAnular.FlatStyle = FlatStyle.Flat
        btnAnular.BackColor = ColorAnular
        btnAnular.ForeColor = Color.White
        btnAnular.Font = New Font("Segoe UI", 13.0F, FontStyle.Bold)
        ' Either of the two permissions shows the cancel button.
        btnAnular.Visible = Sesion.TienePermiso("posCajaMovimiento") OrElse
            Sesion.TienePermiso("posCajaMovimientoCancelar")
        AddHandler btnAnular.Click, Sub(s, e)
                                        Using funcion As New CancelarMovimientoCajaForm(sesionCaja)
                                            funcion.ShowDialog(Me)
                                        End Using
                                    End Sub
        Controls.Add(btnAnular)

        ' btnAnular must already be placed: btnRegistrar fills the space from 12 px below the
        ' amount keyboard to 12 px above btnAnular.
        Dim yRegistrar As Integer = tecladoImporte.Bottom + 12
        btnRegistrar.SetBounds(740, yRegistrar, 250, btnAnular.Top - 12 - yRegistrar)
        btnRegistrar.TabStop = False
        btnRegistrar.FlatStyle = FlatStyle.Flat
        btnRegistrar.BackColor = ColorRegistrar
        btnRegistrar.ForeColor = Color.White
        btnRegistrar.Font = New Font("Segoe UI", 15.0F, FontStyle.Bold)
        AddHandler btnRegistrar.Click, AddressOf Registrar
        Controls.Add(btnRegistrar)
        ' Enter anywhere in the form triggers Registrar.
        AcceptButton = btnRegistrar
        ClientSize = New Size(1010, tecladoConcepto.Bottom + 16)
    End Sub

    Private Sub ElegirModo(nuevo As String)
        modo = nuevo
        ' ModoNomina has no button, so in that mode none of these is highlighted.
        For Each par In ({(btnModoRetiro, ModoRetiro), (btnModoFondo, ModoFondo), (btnModoGasto, ModoGasto), (btnModoDeposito, ModoDeposito), (btnModoAcreedor, ModoAcreedor)})
            Dim elegido As Boolean = par.Item2 = modo
            par.Item1.BackColor = If(elegido, TemaVisual.Primario, TemaVisual.Superficie)
            par.Item1.ForeColor = If(elegido, Color.White, TemaVisual.TextoPrincipal)
        Next
        ' Only GASTO and RETIRO use the tile strip. NOMINA, DEPOSITO, FONDO and ACREEDOR show the
        ' explanation text instead.
        Dim classic As Boolean = (modo = ModoGasto OrElse modo = ModoRetiro)
        pnlGasto.Visible = classic
        lblExplica.Visible = Not classic
        ' El recibe no aplica a depositos, entregas al acreedor ni al fondo.
        lblRecibe.Visible = modo <> ModoDeposito AndAlso modo <> ModoAcreedor AndAlso modo <> ModoFondo
        ' AcomodarGasto recomputes these two from the same rule, also hiding them on the gasto
        ' start screen.
        txtRecibe.Visible = lblRecibe.Visible
        ' En el retiro del fondo se propone el fondo inicial del turno.
        If modo = ModoFondo AndAlso sesionCaja.FondoInicial > 0D Then
            txtImporte.Text = sesionCaja.FondoInicial.ToString("0.00")
        End If
        ' For NOMINA, nominaElegida must be set before ElegirModo is called, as ElegirNomina does.
        ' Without it, the treasury text is shown.
        lblExplica.Text =
            If(modo = ModoNomina AndAlso nominaElegida IsNot Nothing,
                "PAGO DE NOMINA " & nominaElegida.Periodo & " (" & CStr(nominaElegida.Empleados) & " empleados)" & Environment.NewLine &
                "Neto " & FormatoPos.MonedaConSigno(nominaElegida.Neto) & ", pagado " & FormatoPos.MonedaConSigno(nominaElegida.Pagado) & ", faltan " & FormatoPos.MonedaConSigno(nominaElegida.PorPagar) & "." & Environment.NewLine & Environment.NewLine &
                "Sale del efectivo de esta caja como gasto 'Pago de nomina' y aparece en tu corte. Si no alcanza, baja el importe: lo que quede se paga despues, desde aqui o desde la oficina.",
            If(modo = ModoDeposito,
            "Entra efectivo a la caja. Captura el importe y, si quieres, una nota.",
            If(modo = ModoFondo,
            "El fondo con el que abrio el turno regresa a tu repositorio de efectivo: es el mismo con el que abres manana. No es venta: no se va con el corte. Si no tienes repositorio a tu cargo, entra a donde entra el corte.",
            If(modo = ModoAcreedor,
            "El efectivo sale de la caja y se entrega a " & acreedorNombre & ": se registra como PAGO a ese proveedor, a lo mas viejo que se le debe; lo que sobre queda como saldo a favor. Sale en el corte como pago a proveedor.",
            "El efectivo sale de la caja hacia tesoreria (caja general o boveda). No es un gasto: no lleva concepto." &
            If(cajaAceptaGastos, Environment.NewLine & Environment.NewLine & "Si el dinero se gasto, usa Gasto.", "")))))

        ' Projects, like families and concepts below, are read only once per form. An empty list
        ' or table counts as loaded.
        If modo = ModoGasto AndAlso proyectosAbiertos Is Nothing Then proyectosAbiertos = SelectorProyecto.Abiertos()
        If modo = ModoGasto Then
            If familias Is Nothing Then RecargarConceptos()
            ' Precedence is: a chosen project, then a chosen concept, then the default family,
            ' then the family list.
            If proyectoElegido IsNot Nothing Then
                PintarProyectoElegido()
            ElseIf conceptoId.HasValue Then
                PintarConceptos()
            Else
                ' Si hay una familia por omision, se abre sola.
                Dim favorita As DataRow = FamiliaMasUsada()
                If favorita IsNot Nothing Then
                    ElegirFamilia(Convert.ToInt32(favorita("id")), Convert.ToString(favorita("nombre")))
                Else
                    PintarFamilias()
                End If
            End If
        ElseIf modo = ModoRetiro Then
            ' En el retiro se elige el repositorio de destino.
            PintarRepositorios()
        End If
        ' Every mode change turns the automatic concept back on, replacing whatever was typed in
        ' it.
        conceptoAutoActivo = True
        ActualizarConceptoAutomatico(Nothing, EventArgs.Empty)
        PintarEmpleado()
        PintarRegistrar()
    End Sub

    ' Elige un proyecto abierto como destino del gasto (del presupuesto o
    ' ampliacion) y deja la familia y el concepto sin elegir.
    Private Sub ElegirProyecto(p As ProyectoDTO, esAmpliacion As Boolean)
        proyectoElegido = p
        ampliacion = esAmpliacion
        familiaId = Nothing
        familiaNombre = ""
        conceptoId = Nothing
        conceptoNombre = ""
        conceptoEsPrestamo = False
        conceptoEsAnticipo = False
        conceptoPideEmpleado = False
        conceptoExigeEmpleado = False
        ' A project with no concept is not the start screen, so the strip shrinks back to 196 px
        ' here.
        AcomodarGasto()
        PintarProyectoElegido()
    End Sub

    ' Muestra el proyecto elegido como tile; se sale con el boton de regreso.
    Private Sub PintarProyectoElegido()
        ' The project tile has no click handler. The only way out is btnAtras.
        flow.SuspendLayout()
        VaciarTira()
        Dim bProy As New Button() With {
            .Text = "Proyecto" & Environment.NewLine & NombreEnBoton(proyectoElegido.Nombre) &
                Environment.NewLine & If(ampliacion, "AMPLIACIÓN", "del presupuesto")}
        EstilarTile(bProy, True)
        bProy.Font = FuenteProyecto
        flow.Controls.Add(bProy)
        flow.ResumeLayout()
        lblRuta.Text = SelectorProyecto.EtiquetaProyecto(proyectoElegido, ampliacion)
        btnAtras.Visible = True
        PintarEmpleado()
        PintarRegistrar()
        ActualizarConceptoAutomatico(Nothing, EventArgs.Empty)
    End Sub

    Private Sub RecargarConceptos()
        Try
            ' Familias de gasto y conceptos activos.
            familias = ClienteApi.ObtenerFamiliasGasto(False)
            ' On failure, both tables are left empty rather than Nothing, so the read is not
            ' retried on every mode change.
            conceptos = ClienteApi.ObtenerConceptosGastoActivosParaCombo(True)
        Catch ex As Exception
            familias = New DataTable()
            conceptos = New DataTable()
            MessageBox.Show("No se pudieron leer los conceptos de gasto: " & ex.Message, Text,
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' La familia de gasto por omision; Nothing cuando no hay ninguna.
    Private Function FamiliaMasUsada() As DataRow
        Dim idFav As Integer = GastoDefinicion.FamiliaPorOmision(familias)
        ' 0 from FamiliaPorOmision means no default. An id missing from the table also gives
        ' Nothing.
        If idFav = 0 Then Return Nothing
        Return familias.Rows.Cast(Of DataRow)().FirstOrDefault(
            Function(f) Convert.ToInt32(f("id")) = idFav)
    End Function

    ' Vacia la tira de tiles, conservando el boton de alta de conceptos.
    Private Sub VaciarTira()
        ' The list is copied first because Remove changes flow.Controls while it is being walked.
        For Each c As Control In flow.Controls.Cast(Of Control)().ToList()
            flow.Controls.Remove(c)
            ' btnNuevoConcepto is reused across repaints and must not be disposed. Every other
            ' tile is rebuilt on each repaint.
            If c IsNot btnNuevoConcepto Then c.Dispose()
        Next
    End Sub

    Private Sub EstilarTile(b As Button, elegido As Boolean)
        b.Size = New Size(166, 70)
        b.Margin = New Padding(3)
        b.Font = New Font("Segoe UI", 11.5F, FontStyle.Bold)
        b.FlatStyle = FlatStyle.Flat
        b.TabStop = False
        b.FlatAppearance.BorderColor = TemaVisual.Borde
        b.BackColor = If(elegido, ColorElegido, TemaVisual.Superficie)
        b.ForeColor = If(elegido, Color.White, TemaVisual.TextoPrincipal)
    End Sub

    ' Pantalla de inicio: las familias de gasto y los proyectos abiertos.
    Private Sub PintarFamilias()
        ' Sin familia ni concepto elegidos.
        familiaId = Nothing : familiaNombre = ""
        conceptoId = Nothing : conceptoNombre = ""
        conceptoEsPrestamo = False : conceptoEsAnticipo = False
        conceptoPideEmpleado = False : conceptoExigeEmpleado = False
        flow.SuspendLayout()
        VaciarTira()
        AgregarTilesProyectos()
        If familias IsNot Nothing Then
            For Each fila As DataRow In familias.Rows
                ' The id and name are copied per row so each tile's click keeps its own family.
                Dim fId As Integer = Convert.ToInt32(fila("id"))
                Dim fNombre As String = Convert.ToString(fila("nombre"))
                Dim bFam As New Button With {.Text = fNombre, .Tag = fId}
                EstilarTile(bFam, False)
                AddHandler bFam.Click, Sub() ElegirFamilia(fId, fNombre)
                flow.Controls.Add(bFam)
            Next
        End If
        flow.ResumeLayout()
        lblRuta.Text =
            If(familias Is Nothing OrElse familias.Rows.Count = 0,
                "No hay familias de gasto: la oficina las da de alta.",
                "Toca la familia o el proyecto del gasto")
        btnAtras.Visible = False
        PintarEmpleado()
        PintarRegistrar()
        ActualizarConceptoAutomatico(Nothing, EventArgs.Empty)
    End Sub

    ' Repositorios de efectivo a los que puede ir el retiro a tesoreria.
    Private Sub PintarRepositorios()
        ' Repositories are read once. The default, the one marked as the cut destination, is
        ' applied only on this first load so a later tap is not undone. If none is marked, the
        ' destination stays Nothing until one is tapped.
        If repositorios Is Nothing Then
            Try
                repositorios = ClienteApi.ObtenerRepositoriosEfectivoDeSesion(sesionCaja.Id)
            Catch
                repositorios = New List(Of RepositorioEfectivoDTO)()
            End Try
            ' Por omision, el repositorio destino del corte.
            Dim cortable = repositorios.FirstOrDefault(Function(r) r.EsDestinoDelCorte)
            If cortable IsNot Nothing Then
                repositorioDestinoId = cortable.Id
                repositorioDestinoNombre = cortable.Nombre
            End If
        End If
        flow.SuspendLayout()
        VaciarTira()
        For Each rep In repositorios
            Dim r = rep
            Dim b As New Button With {
                .Text = r.Nombre & If(r.Responsable <> "", Environment.NewLine & r.Responsable, "") &
                    If(r.EsDestinoDelCorte, Environment.NewLine & "(el del corte)", ""),
                .Tag = r.Id}
            ' The tapped repository is highlighted by repainting the whole strip.
            EstilarTile(b, repositorioDestinoId.HasValue AndAlso repositorioDestinoId.Value = r.Id)
            b.Font = New Font("Segoe UI", 9.5F, FontStyle.Bold)
            AddHandler b.Click, Sub()
                                    repositorioDestinoId = r.Id
                                    repositorioDestinoNombre = r.Nombre
                                    PintarRepositorios()
                                End Sub
            flow.Controls.Add(b)
        Next
        flow.ResumeLayout()
        lblRuta.Text = If(repositorios.Count = 0, "El efectivo sale hacia el escalon del corte.", "A donde va el efectivo: " & repositorioDestinoNombre)
        btnAtras.Visible = False
        PintarEmpleado()
        PintarRegistrar()
        ActualizarConceptoAutomatico(Nothing, EventArgs.Empty)
    End Sub

    Private Sub ElegirFamilia(id As Integer, nombre As String)
        ' Elegir una familia deja el proyecto y el concepto sin elegir.
        proyectoElegido = Nothing
        ampliacion = False
        familiaId = id
        familiaNombre = nombre
        conceptoId = Nothing
        conceptoNombre = ""
        conceptoEsPrestamo = False
        conceptoEsAnticipo = False
        conceptoPideEmpleado = False
        conceptoExigeEmpleado = False
        PintarConceptos()
    End Sub

    ' Dos tiles por proyecto abierto: del presupuesto y ampliacion. Sin
    ' proyectos no se pinta nada.
    Private Sub AgregarTilesProyectos()
        If proyectosAbiertos Is Nothing Then Return
        For Each p In proyectosAbiertos
            Dim pp = p
            For Each esAmpliacion In {False, True}
                ' Two tiles per project: one charging the budget (False) and one the extension
                ' (True).
                Dim amp As Boolean = esAmpliacion
                Dim bProy As New Button()
                bProy.Text = "Proyecto" & Environment.NewLine & NombreEnBoton(pp.Nombre) & _
                    Environment.NewLine & If(amp, "AMPLIACIÓN", "del presupuesto")
                EstilarTile(bProy, False)
                bProy.Font = FuenteProyecto
                bProy.BackColor = TemaVisual.Primario
                bProy.ForeColor = Color.White
                AddHandler bProy.Click, Sub() ElegirProyecto(pp, amp)
                flow.Controls.Add(bProy)
            Next
        Next
    End Sub

    Private Sub PintarConceptos()
        If familiaId Is Nothing Then
            PintarFamilias()
            Return
        End If
        flow.SuspendLayout()
        VaciarTira()
        AgregarTilesProyectos()
        Dim n As Integer = 0
        If conceptos IsNot Nothing Then
            For Each fila As DataRow In conceptos.Rows
                ' Only concepts of the chosen family are shown. n counts them for the "sin
                ' conceptos" text.
                If Convert.ToInt32(fila("familia_id")) <> familiaId.Value Then Continue For
                Dim cId As Integer = Convert.ToInt32(fila("id"))
                ' A nom_concepto_id above zero marks a payroll loan. Modality ADELANTO marks it as
                ' an anticipo.
                Dim esPrest As Boolean = Convert.ToInt32(fila("nom_concepto_id")) > 0
                Dim cNombre As String = Convert.ToString(fila("nombre")) &
                    If(esPrest, If(Convert.ToString(fila("nom_modalidad")) = "ADELANTO", " (anticipo)", " (se descuenta)"), "")
                Dim b As New Button With {.Text = cNombre, .Tag = cId}
                EstilarTile(b, conceptoId.HasValue AndAlso conceptoId.Value = cId)
                Dim filaConcepto As DataRow = fila
                AddHandler b.Click, Sub() ElegirConcepto(filaConcepto)
                flow.Controls.Add(b)
                n += 1
            Next
        End If
        ' The add-concept tile always goes last, and only when licensed.
        If conceptoLicenciado Then flow.Controls.Add(btnNuevoConcepto)
        flow.ResumeLayout()
        lblRuta.Text = familiaNombre & "  ▸  " &
            If(conceptoId.HasValue, conceptoNombre, If(n = 0, "sin conceptos todavia", "toca el concepto"))
        btnAtras.Visible = True
        PintarEmpleado()
        PintarRegistrar()
        ActualizarConceptoAutomatico(Nothing, EventArgs.Empty)
    End Sub

    Private Sub ElegirConcepto(fila As DataRow)
        conceptoId = Convert.ToInt32(fila("id"))
        conceptoNombre = Convert.ToString(fila("nombre"))
        ' An anticipo is always also a loan (conceptoEsPrestamo True). Checks for "loan but not
        ' anticipo" rely on this.
        conceptoEsPrestamo = Convert.ToInt32(fila("nom_concepto_id")) > 0
        ' El anticipo no lleva lista de descuentos.
        conceptoEsAnticipo = conceptoEsPrestamo AndAlso fila.Table.Columns.Contains("nom_modalidad") AndAlso _
            Convert.ToString(fila("nom_modalidad")) = "ADELANTO"
        ' A loan always asks for, and requires, an employee. Other concepts use the optional
        ' columns, which count as False when absent.
        conceptoPideEmpleado = conceptoEsPrestamo OrElse (fila.Table.Columns.Contains("requiere_empleado") AndAlso Convert.ToBoolean(fila("requiere_empleado")))
        conceptoExigeEmpleado = conceptoEsPrestamo OrElse (fila.Table.Columns.Contains("empleado_obligatorio") AndAlso Convert.ToBoolean(fila("empleado_obligatorio")))
        ' El concepto vuelve a ser automatico.
        conceptoAutoActivo = True
        PintarConceptos()
    End Sub

    ' Se acaba de dar de alta un concepto: se elige junto con su familia.
    Private Sub ElegirConceptoPorId(id As Integer)
        ' A new concept is selected only if the current table already contains its id. Otherwise
        ' nothing changes.
        If conceptos IsNot Nothing Then
            Dim fila As DataRow = conceptos.Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) Convert.ToInt32(r("id")) = id)
            If fila IsNot Nothing Then
                familiaId = Convert.ToInt32(fila("familia_id"))
                familiaNombre = Convert.ToString(fila("familia"))
                ElegirConcepto(fila)
            End If
        End If
    End Sub

    ' Alta de un concepto nuevo, ya anclado a la familia en la que esta el gasto.
    Private Function CrearAltaConcepto() As Form
        ' With no family chosen, FamiliaFijaId goes as Nothing.
        Dim f As New ConceptosGastoForm() With {.FamiliaFijaId = familiaId, .FamiliaFijaNombre = familiaNombre,
            .CajaSesionId = sesionCaja.Id}
        f.ActivarModoAlta()
        Return f
    End Function

    Private Sub ConstruirEmpleado()
        ' Panel del empleado: va en lugar de la tira cuando el concepto pide a
        ' quien se le paga; a la derecha, los descuentos en nomina del prestamo.
        pnlEmpleado.SetBounds(0, 46, 700, 144)
        pnlEmpleado.Visible = False
        pnlGasto.Controls.Add(pnlEmpleado)
        lblEmpleado.SetBounds(0, 0, 400, 24)
        lblEmpleado.Font = New Font("Segoe UI", 12.0F, FontStyle.Bold)
        btnEmpleado.SetBounds(0, 28, 400, 64)
        btnEmpleado.Font = New Font("Segoe UI", 15.0F, FontStyle.Bold)
        btnEmpleado.TextAlign = ContentAlignment.MiddleLeft
        btnEmpleado.TabStop = False
        AddHandler btnEmpleado.Click, AddressOf ElegirEmpleado
        lblTituloDescuentos.Text = "Descuentos en nomina"
        lblTituloDescuentos.SetBounds(420, 0, 280, 24)
        lblTituloDescuentos.Font = New Font("Segoe UI", 12.0F, FontStyle.Bold)
        btnMenos.Text = "-"
        btnMenos.Font = New Font("Segoe UI", 20.0F, FontStyle.Bold)
        btnMenos.TabStop = False
        btnMenos.SetBounds(420, 28, 64, 64)
        lblDescuentos.SetBounds(490, 28, 126, 64)
        lblDescuentos.Font = New Font("Segoe UI", 20.0F, FontStyle.Bold)
        lblDescuentos.TextAlign = ContentAlignment.MiddleCenter
        lblDescuentos.BorderStyle = BorderStyle.FixedSingle
        btnMas.Text = "+"
        btnMas.Font = New Font("Segoe UI", 20.0F, FontStyle.Bold)
        btnMas.TabStop = False
        btnMas.SetBounds(622, 28, 64, 64)
        ' De uno en uno, entre 1 y 52 descuentos.
        AddHandler btnMenos.Click, Sub(s, e)
                                        ' descuentos stays in 1..52. It is not reset when the
                                        ' employee or concept changes, and it is sent only for
                                        ' loans that are not anticipos.
                                        If descuentos > 1 Then descuentos -= 1
                                        PintarEmpleado()
                                    End Sub
        AddHandler btnMas.Click, Sub(s, e)
                                     If descuentos < 52 Then descuentos += 1
                                     PintarEmpleado()
                                 End Sub
        pnlEmpleado.Controls.AddRange(New Control() {lblEmpleado, btnEmpleado, lblTituloDescuentos, btnMenos, lblDescuentos, btnMas})
    End Sub

    ' En modo gasto sin concepto ni proyecto, la tira ocupa todo el alto y se
    ' ocultan la nota, el recibe y el teclado. Llamado desde PintarEmpleado.
    Private Sub AcomodarGasto()
        ' The start screen is GASTO with neither a concept nor a project chosen.
        Dim inicio As Boolean = modo = ModoGasto AndAlso Not conceptoId.HasValue AndAlso proyectoElegido Is Nothing
        ' On the start screen the panel reaches down to the bottom of the concept keyboard: alto =
        ' tecladoConcepto.Bottom - 120, and the strip gets alto - 46.
        Dim alto As Integer = If(inicio, tecladoConcepto.Bottom - pnlGasto.Top, 196)
        If pnlGasto.Height <> alto Then
            pnlGasto.Height = alto
            flow.Height = alto - flow.Top
        End If
        lblNota.Visible = Not inicio
        txtConcepto.Visible = Not inicio
        Dim conRecibe As Boolean = Not inicio AndAlso modo <> ModoDeposito AndAlso modo <> ModoAcreedor AndAlso modo <> ModoFondo
        lblRecibe.Visible = conRecibe
        txtRecibe.Visible = conRecibe
        ' BringToFront keeps the enlarged panel over the note, recibe and keyboard area it now
        ' covers.
        If inicio Then
            tecladoConcepto.Visible = False
            pnlEmpleado.Visible = False
            pnlGasto.BringToFront()
        End If
    End Sub

    ' El empleado se pide en un gasto cuyo concepto lo requiere, salvo al
    ' pagar un vale.
    Private Function PideEmpleado() As Boolean
        ' While a vale is being paid, no employee is asked for. The vale already names who
        ' receives the money.
        Return modo = ModoGasto AndAlso conceptoId.HasValue AndAlso conceptoPideEmpleado AndAlso Not valeId.HasValue
    End Function

    Private Sub PintarEmpleado()
        ' Nada que pintar si el panel aun no esta en el formulario.
        If pnlEmpleado.Parent Is Nothing Then
            Return
        End If
        Dim visible As Boolean = PideEmpleado()
        pnlEmpleado.Visible = visible
        flow.Visible = Not visible
        ' The keyboard is shown on every repaint, and AcomodarGasto at the end hides it when
        ' needed.
        tecladoConcepto.Visible = True
        lblEmpleado.Text =
            If(conceptoEsAnticipo, "Se le anticipa a (se descuenta esta semana)",
            If(conceptoEsPrestamo, "Se le presta a",
            If(conceptoExigeEmpleado, "Se le paga a", "Se le paga a (opcional)")))
        btnEmpleado.Text = If(empleadoId.HasValue, empleadoNombre & "   (tocar para cambiar)", "Elegir empleado")
        ' Solo el prestamo lleva el numero de descuentos.
        Dim prestamo As Boolean = conceptoEsPrestamo AndAlso Not conceptoEsAnticipo
        lblTituloDescuentos.Visible = prestamo
        btnMenos.Visible = prestamo
        btnMas.Visible = prestamo
        lblDescuentos.Visible = prestamo
        lblDescuentos.Text = descuentos.ToString()
        SincronizarRecibe()
        ' This must run after tecladoConcepto is made visible above. On the start screen of a
        ' gasto (no concept and no project), AcomodarGasto hides the keyboard and the employee
        ' panel again.
        AcomodarGasto()
    End Sub

    ' En un prestamo a un empleado, el recibe es el empleado y no se edita; al
    ' dejar de serlo, el texto puesto de forma automatica se limpia. Lo escrito
    ' a mano no se toca.
    Private Sub SincronizarRecibe()
        ' Applies to anticipos too, since they are loans. The recibe becomes read-only with the
        ' employee's name.
        If modo = ModoGasto AndAlso conceptoId.HasValue AndAlso
                conceptoEsPrestamo AndAlso
                empleadoId.HasValue AndAlso
                Not valeId.HasValue Then
            txtRecibe.Text = empleadoNombre
            txtRecibe.ReadOnly = True
            recibeAutomatico = True
        ElseIf recibeAutomatico AndAlso Not valeId.HasValue Then
            ' Only text this method filled in is cleared, never typed text, and not while a vale
            ' is being paid.
            txtRecibe.Text = ""
            txtRecibe.ReadOnly = False
            recibeAutomatico = False
        End If
    End Sub

    Private Sub ElegirEmpleado(sender As Object, e As EventArgs)
        Using selector As New BuscarEmpleadoTactilForm()
            ' Cancelling, or closing without an employee, keeps the previous employee. Nothing in
            ' this form clears empleadoId.
            If selector.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If
            If selector.EmpleadoId.HasValue Then
                empleadoId = selector.EmpleadoId
                empleadoNombre = selector.EmpleadoNombre
                PintarEmpleado()
                ' El concepto automatico lleva el nombre del empleado.
                ActualizarConceptoAutomatico(Nothing, EventArgs.Empty)
            End If
        End Using
    End Sub

    ' Vales de prestamo por pagar de la sucursal.
    Private Function ValesPendientes() As List(Of ValePrestamoDTO)
        ' Any failure counts as no pending vales, which hides the button.
        Try
            Return ClienteApi.ObtenerValesPrestamo(sesionCaja.SucursalId)
        Catch
            Return New List(Of ValePrestamoDTO)()
        End Try
    End Function

    Private Sub ContarVales()
        Dim n As Integer = ValesPendientes().Count
        btnVales.Text = "Vales por pagar (" & n & ")"
        btnVales.Visible = n > 0
        hayVales = n > 0
        AcomodarBotonesArriba()
    End Sub

    ' Los botones fijos de arriba a la derecha (vales, nominas) se acomodan de
    ' derecha a izquierda y solo ocupan lugar cuando hay algo pendiente.
    Private Sub AcomodarBotonesArriba()
        ' Both buttons start at x = 740, and each visible one takes the next slot 260 px further
        ' left. The info label stops 30 px short of the leftmost slot, capped at 700. With none or
        ' one pending, the width is min(700, 970) or min(700, 710), so 700. With both pending, the
        ' width is 480 - 30 = 450.
        Dim x As Integer = 740
        For Each par In {(btnVales, hayVales), (btnNomina, hayNominas)}
            If par.Item2 Then
                par.Item1.Left = x
                x -= 260
            End If
        Next
        ' La leyenda de la caja no se encima con los botones.
        lblInfo.Width = Math.Min(700, (x + 260) - 30)
        lblInfo.AutoEllipsis = True
    End Sub

    Private Class NominaItem
        Public ReadOnly Nomina As NominaPorPagarDTO
        Public Sub New(n As NominaPorPagarDTO)
            Nomina = n
        End Sub

        Public Overrides Function ToString() As String
            Return Nomina.Periodo & "   " & Nomina.Empleados & " empl.   faltan " &
                FormatoPos.MonedaConSigno(Nomina.PorPagar)
        End Function
    End Class

    ' Nominas por pagar de la sesion; solo en cajas que aceptan gastos.
    Private Function NominasPendientes() As List(Of NominaPorPagarDTO)
        ' Cajas that do not accept gastos never show pending nominas.
        If Not cajaAceptaGastos Then Return New List(Of NominaPorPagarDTO)()
        Try
            Return ClienteApi.ObtenerNominasPorPagarDeSesion(sesionCaja.Id)
        Catch
            Return New List(Of NominaPorPagarDTO)()
        End Try
    End Function

    Private Sub ContarNominas()
        Dim nominas As List(Of NominaPorPagarDTO) = NominasPendientes()
        hayNominas = (nominas.Count > 0)
        ' With exactly one nomina, its amount due is shown on the button.
        btnNomina.Text = If(nominas.Count = 1, "Nomina por pagar " & FormatoPos.MonedaConSigno(nominas(0).PorPagar), "Nominas por pagar (" & nominas.Count & ")")
        btnNomina.Visible = hayNominas
        AcomodarBotonesArriba()
    End Sub

    ' Con una sola nomina pendiente se toma directo; con varias se elige de
    ' una lista.
    Private Sub ElegirNomina(sender As Object, e As EventArgs)
        Dim nominas As List(Of NominaPorPagarDTO) = NominasPendientes()
        ' The list is read again on tap. If it has emptied since, the button is refreshed instead.
        If nominas.Count = 0 Then
            ContarNominas()
            Return
        End If
        ' With a single nomina the picker is skipped.
        Dim nomina As NominaPorPagarDTO = If(nominas.Count = 1, nominas(0), Nothing)
        If nomina Is Nothing Then
            Using de As New Form() With {.Text = "Nominas por pagar", .StartPosition = FormStartPosition.CenterScreen, .FormBorderStyle = FormBorderStyle.FixedDialog, .MaximizeBox = False, .MinimizeBox = False, .ClientSize = New Size(760, 440), .KeyPreview = True}
                de.Controls.Add(New Label() With {.Text = "Toca la nomina que vas a pagar: sale del efectivo de esta caja.", .Left = 12, .Top = 10, .Width = 736, .Font = New Font("Segoe UI", 11.0F)})
                Dim lista As New ListBox() With {.Left = 12, .Top = 40, .Width = 736, .Height = 388, .Font = New Font("Segoe UI", 15.0F), .IntegralHeight = False}
                For Each n In nominas
                    lista.Items.Add(New NominaItem(n))
                Next
                de.Controls.Add(lista)
                AddHandler lista.Click, Sub(s, ev)
                                            Dim it As NominaItem = TryCast(lista.SelectedItem, NominaItem)
                                            If it IsNot Nothing Then
                                                nomina = it.Nomina
                                                de.DialogResult = DialogResult.OK
                                            End If
                                        End Sub
                AddHandler de.KeyDown, Sub(s, ev) If ev.KeyCode = Keys.Escape Then de.Close()
                TemaVisual.AplicarTema(de)
                ' Escape or closing the picker without a tap leaves the form unchanged.
                If de.ShowDialog(Me) <> DialogResult.OK OrElse nomina Is Nothing Then Return
            End Using
        End If
        nominaElegida = nomina
        ElegirModo(ModoNomina)
        ' Se propone lo que falta por pagar.
        txtImporte.Text = nomina.PorPagar.ToString("0.00")
        PintarRegistrar()
    End Sub

    Private Class ValeItem
        Public ReadOnly Vale As ValePrestamoDTO
        Public Sub New(v As ValePrestamoDTO)
            Vale = v
        End Sub

        Public Overrides Function ToString() As String
            Return "#" & Vale.Id & "  " & Vale.Empleado & "   " &
                FormatoPos.MonedaConSigno(Vale.Monto) & "  (" & Vale.Descuentos & " desc.)"
        End Function
    End Class

    ' Paga un vale de prestamo: se elige de la lista y se registra como retiro
    ' con el concepto y el recibe del vale.
    Private Sub PagarVale(sender As Object, e As EventArgs)
        Dim vales As List(Of ValePrestamoDTO) = ValesPendientes()
        If vales.Count = 0 Then
            ContarVales()
            Return
        End If
        Dim vale As ValePrestamoDTO = Nothing
        Using de As New Form() With {.Text = "Vales de prestamo por pagar", .StartPosition = FormStartPosition.CenterScreen, .FormBorderStyle = FormBorderStyle.FixedDialog, .MaximizeBox = False, .MinimizeBox = False, .ClientSize = New Size(760, 440), .KeyPreview = True}
            de.Controls.Add(New Label() With {.Text = "Toca el vale que vas a pagar: sale de la caja y se le descuenta en nomina.", .Left = 12, .Top = 10, .Width = 736, .Font = New Font("Segoe UI", 11.0F)})
            Dim lista As New ListBox() With {.Left = 12, .Top = 40, .Width = 736, .Height = 388, .Font = New Font("Segoe UI", 15.0F), .IntegralHeight = False}
            For Each v In vales
                lista.Items.Add(New ValeItem(v))
            Next
            de.Controls.Add(lista)
            AddHandler lista.Click, Sub(s, ev)
                                        Dim it As ValeItem = TryCast(lista.SelectedItem, ValeItem)
                                        If it IsNot Nothing Then
                                            vale = it.Vale
                                            de.DialogResult = DialogResult.OK
                                        End If
                                    End Sub
            AddHandler de.KeyDown, Sub(s, ev) If ev.KeyCode = Keys.Escape Then de.Close()
            TemaVisual.AplicarTema(de)
            If de.ShowDialog(Me) <> DialogResult.OK OrElse vale Is Nothing Then Return
            ' valeId is set before ElegirModo so the mode change already treats the form as paying
            ' a vale. PideEmpleado returns False, and SincronizarRecibe leaves txtRecibe alone.
            valeId = vale.Id
            ElegirModo(ModoRetiro)
            ' Lo que sale de la caja es el monto del vale.
            txtImporte.Text = vale.Monto.ToString("0.00")
            ' Concepto y recibe fijos con los datos del vale.
            conceptoAutoActivo = False
            ' This text must be written after the amount. Setting txtImporte a few lines up fires
            ' TextChanged while ElegirModo still has the automatic concept on, so the automatic
            ' text overwrites the concept at that point. Turning conceptoAutoActivo off first
            ' keeps this concept from being replaced again.
            txtConcepto.Text = "Vale de prestamo #" & vale.Id & " a " & vale.Empleado
            txtRecibe.Text = vale.Empleado
            txtRecibe.ReadOnly = True
            recibeAutomatico = True
            ' Registrar may return early, for example on a zero amount, a denied authorization or
            ' an API error. In that case the form stays open and the lines below still detach the
            ' vale and free the recibe. Only a successful Registrar closes the form.
            Registrar(Nothing, EventArgs.Empty)
            ' Tras registrar se deja de pagar el vale y se libera el recibe.
            valeId = Nothing
            ' Only recibe text put here automatically is cleared; text typed by hand stays.
            If recibeAutomatico Then
                txtRecibe.Text = ""
                txtRecibe.ReadOnly = False
                recibeAutomatico = False
            End If
            ContarVales()
        End Using
    End Sub

    ' Importe capturado; 0 si no es valido.
    Private Function ImporteCapturado() As Decimal
        Dim importe As Decimal
        ' Parsed with the current culture. Any text that does not parse counts as 0.
        Decimal.TryParse(txtImporte.Text, importe)
        Return importe
    End Function

    ' Mientras el usuario no lo edite, el concepto se arma solo.
    Private Sub ActualizarConceptoAutomatico(sender As Object, e As EventArgs)
        If Not conceptoAutoActivo Then Return
        ' El deposito no lleva concepto automatico.
        If modo = ModoDeposito Then
            txtConcepto.Text = ""
            prefijoAuto = ""
            Return
        End If
        Dim importe As Decimal = ImporteCapturado()
        ' El concepto de un gasto con empleado lleva su nombre y el importe.
        If PideEmpleado() AndAlso empleadoId.HasValue Then
            ' This takes precedence over the GASTO rule below. A gasto with an employee gets
            ' "Anticipo a", "Prestamo a" or "<concepto> a", then the name and the amount.
            txtConcepto.Text = If(conceptoEsAnticipo, "Anticipo a ", If(conceptoEsPrestamo, "Prestamo a ", conceptoNombre & " a ")) & empleadoNombre & " " & FormatoPos.MonedaConSigno(importe)
            prefijoAuto = ""
            Return
        End If
        ' Gasto y pago de nomina no llevan concepto automatico.
        If modo = ModoGasto OrElse modo = ModoNomina Then
            ' This text is blank; there is no prefix to track.
            txtConcepto.Text = ""
            prefijoAuto = ""
            Return
        End If
        ' The hour is taken only while the concept is automatic. SincronizarImporteDelConcepto
        ' reuses this stored hour, so the rebuilt prefix still matches the start of the edited
        ' text.
        horaPrefijo = Date.Now.ToString("HH:mm")
        ' RETIRO, FONDO and ACREEDOR get the user, the hour and the amount.
        prefijoAuto = PrefijoBase(importe)
        txtConcepto.Text = prefijoAuto
    End Sub

    ' Prefijo automatico del concepto: usuario, hora e importe ("Fondo " en
    ' el retiro del fondo).
    Private Function PrefijoBase(importe As Decimal) As String
        ' The amount uses "N2" in the current culture. For example, 1500 gives "$1,500.00" where
        ' the group separator is a comma.
        Return (If(modo = ModoFondo, "Fondo ", "")) & Sesion.NombreUsuarioActual & " " & horaPrefijo & " $" & importe.ToString("N2")
    End Function

    ' Si el concepto editado conserva el prefijo automatico, al cambiar el
    ' importe se actualiza el prefijo y se respeta lo escrito despues.
    Private Sub SincronizarImporteDelConcepto(sender As Object, e As EventArgs)
        ' The update runs only after the user has taken over the concept and the text still starts
        ' with the last automatic prefix. For example, "Fondo usuario 10:15 $200.00 para cambio"
        ' with the amount changed to 250 becomes "Fondo usuario 10:15 $250.00 para cambio". If the
        ' prefix was edited, the text is left as typed.
        If conceptoAutoActivo OrElse prefijoAuto = "" OrElse modo = ModoDeposito OrElse PideEmpleado() Then Return
        If Not txtConcepto.Text.StartsWith(prefijoAuto, StringComparison.Ordinal) Then Return
        Dim nuevo As String = PrefijoBase(ImporteCapturado())
        If nuevo <> prefijoAuto Then
            ' The text after the old prefix is kept exactly as it was.
            txtConcepto.Text = nuevo & txtConcepto.Text.Substring(prefijoAuto.Length)
            prefijoAuto = nuevo
        End If
    End Sub

    Private Sub PintarRegistrar()
        Dim importeTexto As String = FormatoPos.MonedaConSigno(ImporteCapturado())
        Select Case modo
            Case ModoDeposito
                btnRegistrar.Text = "Registrar deposito" & Environment.NewLine & importeTexto
            Case ModoGasto
                btnRegistrar.Text =
                    If(proyectoElegido IsNot Nothing,
                        "Registrar gasto" & Environment.NewLine & NombreEnBoton(proyectoElegido.Nombre) & If(ampliacion, " (ampliacion)", "") & Environment.NewLine & importeTexto,
                        If(conceptoId.HasValue,
                            "Registrar gasto" & Environment.NewLine & conceptoNombre & Environment.NewLine & importeTexto,
                            "Gasto de " & importeTexto & Environment.NewLine & "(elige el concepto)"))
            Case ModoAcreedor
                btnRegistrar.Text = "Entregar a" & Environment.NewLine & NombreEnBoton(acreedorNombre) & Environment.NewLine & importeTexto
            Case ModoFondo
                btnRegistrar.Text = "Retirar el fondo" & Environment.NewLine & importeTexto
            Case ModoNomina
                btnRegistrar.Text = "Pagar nomina" & Environment.NewLine & If(nominaElegida IsNot Nothing, nominaElegida.Periodo & Environment.NewLine, "") & importeTexto
            Case Else
                btnRegistrar.Text = "Retirar a tesoreria" & Environment.NewLine & If(repositorioDestinoNombre <> "", NombreEnBoton(repositorioDestinoNombre) & Environment.NewLine, "") & importeTexto
        End Select
    End Sub

    Private Sub CargarInfo()
        Dim nombre As String
        If Not sesionCaja.CajaId.HasValue Then
            nombre = "Sesion #" & sesionCaja.Id
        Else
            ' If the caja is not in the branch list, "Caja <id>" is shown.
            nombre = ClienteApi.ObtenerCajasSucursal(sesionCaja.SucursalId) _
                .Where(Function(c) c.Id = sesionCaja.CajaId.Value) _
                .Select(Function(c) c.Codigo & " - " & c.Descripcion) _
                .DefaultIfEmpty("Caja " & sesionCaja.CajaId.Value) _
                .First()
        End If
        lblInfo.Text = nombre & " -- abierta " & sesionCaja.FechaApertura.ToString(FormatoPos.FormatoFechaHora) &
            " -- fondo inicial " & FormatoPos.MonedaConSigno(sesionCaja.FondoInicial)
    End Sub

    Private Sub Registrar(sender As Object, e As EventArgs)
        Dim importe As Decimal
        ' Zero, negative or unparseable amounts stop here, before any authorization is asked.
        If Not Decimal.TryParse(txtImporte.Text, importe) OrElse importe <= 0D Then
            MessageBox.Show("Captura un importe valido, mayor a cero.", Text,
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim conceptoGasto As Integer? = Nothing
        Dim tipo As String
        Dim flujo As String
        Select Case modo
            Case ModoDeposito
                tipo = ModoDeposito : flujo = "INGRESO"
            Case ModoAcreedor
                tipo = "ENTREGA A " & acreedorNombre : flujo = "EGRESO"
            Case ModoFondo
                tipo = ModoFondo : flujo = "EGRESO"
            Case ModoNomina
                ' No se paga mas de lo que falta de la nomina.
                If nominaElegida Is Nothing Then Return
                ' Partial payment is allowed but overpayment is not. With 8,000.00 due, 5,000.00
                ' passes and 9,000.00 is refused. If nominaElegida is missing, the method returns
                ' without a message.
                If importe > nominaElegida.PorPagar Then
                    MessageBox.Show("A esa nomina le faltan " & FormatoPos.MonedaConSigno(nominaElegida.PorPagar) & ": no se paga de mas.",
                        Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                ' A nomina payment goes as tipo GASTO with no concept. It is tied to the nomina
                ' through PrenominaId below.
                tipo = ModoGasto : flujo = "EGRESO"
            Case ModoGasto
                ' Un gasto exige concepto o proyecto.
                If Not conceptoId.HasValue AndAlso proyectoElegido Is Nothing Then
                    MessageBox.Show("Elige el concepto del gasto. Si la familia no tiene ninguno, da de alta uno con el +." &
                        Environment.NewLine & "Si el efectivo solo se lleva a tesoreria, usa Retiro a tesoreria.",
                        Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                ' With a project and no concept, conceptoGasto stays Nothing.
                tipo = ModoGasto : flujo = "EGRESO" : conceptoGasto = conceptoId
            Case Else
                tipo = ModoRetiro : flujo = "EGRESO"
        End Select

        ' Pagar un vale es un retiro, sin concepto de gasto.
        If valeId.HasValue Then conceptoGasto = Nothing : tipo = ModoRetiro

        ' Si el concepto lo exige, debe haber empleado elegido.
        Dim conEmpleado As Boolean = PideEmpleado()
        ' A concept that asks for an employee but does not require one lets the movement through
        ' without one.
        If conEmpleado AndAlso conceptoExigeEmpleado AndAlso Not empleadoId.HasValue Then
            MessageBox.Show(If(conceptoEsAnticipo, "Elige al empleado al que se le anticipa.",
                If(conceptoEsPrestamo, "Elige al empleado al que se le presta.", "Elige al empleado al que se le paga.")),
                Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Quien no es administrador ni supervisor de caja de la sucursal
        ' necesita autorizacion para el movimiento.
        Dim fichaAuth As String = Nothing
        ' Administrators and branch cash supervisors skip authorization, and fichaAuth stays
        ' Nothing for them.
        If Not (Sesion.EsAdministradorPerfil OrElse ClienteApi.EsSupervisorCaja(Sesion.UsuarioActualID, sesionCaja.SucursalId)) Then
            ' Detalle que ve el autorizador: la caja, el tipo de movimiento y el importe.
            Dim detalleSolicitud As String = lblInfo.Text & Environment.NewLine &
                If(modo = ModoNomina, "PAGO DE NOMINA " & nominaElegida.Periodo,
                    If(tipo = ModoGasto, "GASTO (" & conceptoNombre & ")", tipo)) &
                " de " & FormatoPos.MonedaConSigno(importe)
            ' Si el gasto rebasa las reglas de su concepto, se agrega la razon.
            If tipo = ModoGasto AndAlso conceptoGasto.HasValue Then
                ' If the rules cannot be read, the request still goes out, just without the reason
                ' line.
                Try
                    Dim reglas = ClienteApi.ObtenerReglasAutorizacionConcepto(conceptoGasto.Value)
                    ' This only adds text for the authorizer. Whether authorization is needed is
                    ' decided by the role check above.
                    If GastoDefinicion.RequiereAutorizacion(reglas.Item1, reglas.Item2, importe) Then
                        detalleSolicitud &= Environment.NewLine & GastoDefinicion.RazonAutorizacion(reglas.Item1, reglas.Item2, importe, conceptoNombre) & "."
                    End If
                Catch
                End Try
            End If
            Dim res = MotorAutorizacionesPos.SolicitarAutorizacion(True, "Deposito/retiro de caja",
                detalleSolicitud, Nothing, Nothing, "ven_caja_sesiones", sesionCaja.Id.ToString(),
                Nothing, Nothing, "MOVIMIENTO_CAJA", sesionCaja.SucursalId, False)
            ' A denied or cancelled authorization records nothing and leaves the form open.
            If Not res.Autorizado Then Return
            fichaAuth = res.Ficha
        End If

        ' Entregar a un proveedor se registra como pago a ese proveedor.
        If modo = ModoAcreedor Then
            ' The acreedor has its own API and receipt and never reaches
            ' RegistrarMovimientoManual.
            Dim reciboEA As Long
            Try
                reciboEA = ClienteApi.RegistrarRetiroAlAcreedor(sesionCaja.Id, importe,
                    Sesion.UsuarioActualID, fichaAuth)
            Catch exEA As Exception
                MessageBox.Show("No se pudo registrar la entrega: " & exEA.Message, Text,
                    MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try
            ' The entry already exists, so a printing failure only warns and the form still closes
            ' with OK.
            Try
                TicketPos.ImprimirTicket(ClienteApi.ConstruirTextoReciboCobranza(reciboEA), Nothing, Nothing)
            Catch exImpEA As Exception
                MessageBox.Show("La entrega se registro, pero no se pudo imprimir el comprobante: " & exImpEA.Message, Text,
                    MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
            DialogResult = DialogResult.OK
            Close()
            Return
        End If

        Dim movId As Long
        Try
            ' Each optional value is sent only for its own mode. The employee goes only when the
            ' concept asks for one, and the discount count only for loans that are not anticipos.
            ' The recibe is blank for deposits, and the repository is sent only for RETIRO without
            ' a vale. Project and extension go only for GASTO, and PrenominaId only for NOMINA.
            movId = AutorizacionDinero.ConFicha(
                Function(fc) ClienteApi.RegistrarMovimientoManual(sesionCaja.Id, tipo, flujo, importe, txtConcepto.Text.Trim(),
                    Sesion.UsuarioActualID, conceptoGasto, fichaAuth,
                    If(conEmpleado, empleadoId, CType(Nothing, Integer?)),
                    If(conEmpleado AndAlso conceptoEsPrestamo AndAlso Not conceptoEsAnticipo, CType(descuentos, Integer?), CType(Nothing, Integer?)),
                    valeId,
                    If(modo = ModoDeposito, "", txtRecibe.Text.Trim()),
                    If(modo = ModoRetiro AndAlso Not valeId.HasValue, repositorioDestinoId, CType(Nothing, Integer?)),
                    fc, If(modo = ModoGasto AndAlso proyectoElegido IsNot Nothing, proyectoElegido.Id, CType(Nothing, Integer?)),
                    fc, modo = ModoGasto AndAlso proyectoElegido IsNot Nothing AndAlso ampliacion,
                    If(modo = ModoNomina, nominaElegida.PrenominaId, CType(Nothing, Integer?))))
        Catch ex As Exception
            ' On an error nothing is printed and the form stays open with the same data.
            MessageBox.Show("No se pudo registrar el movimiento: " & ex.Message, Text,
                MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' The movement is already recorded at this point, so a printing failure must not block
        ' closing with OK.
        Try
            TicketPos.ImprimirTicketMovimientoCaja(movId)
        Catch exImp As Exception
            MessageBox.Show("El movimiento se registro correctamente, pero no se pudo imprimir el ticket: " & exImp.Message, Text,
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
