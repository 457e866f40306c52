''' <summary>
''' The form registers one manual cash movement for an open till session and closes with OK once it
''' is stored. Escape closes it with Cancel. The creditor mode stores through its own call; every
''' other mode goes through RegistrarMovimientoManual and prints a movement ticket.
''' </summary>
Public Class CajaMovimientoForm
    Inherits Form

    ' Registra un INGRESO o un EGRESO manual en el turno abierto de una caja: un retiro a
    ' tesoreria, el retiro del fondo, un gasto con concepto o proyecto, una entrega al acreedor
    ' de la sesion o un deposito. Asi no se mezcla con la venta. El ticket sale al registrar.

    ' Modos del formulario. Un GASTO pide el concepto y aparece SOLO si la caja lo acepta;
    ' un RETIRO no lleva concepto: a tesoreria no es un gasto y no tiene categoria.
    Private Const ModoRetiro As String = "RETIRO"
    Private Const ModoGasto As String = "GASTO"
    Private Const ModoDeposito As String = "DEPOSITO"
    Private Const ModoAcreedor As String = "ACREEDOR"
    Private Const ModoFondo As String = "FONDO"

    ' Acreedor de la sesion; vacio si no hay. Sin el no aparece el modo de entrega.
    Private acreedorNombre As String = ""

    ' Estado elegido en pantalla.
    Private ReadOnly sesionCaja As CajaSesionDTO
    Private ReadOnly cajaAceptaGastos As Boolean
    Private modo As String = ModoRetiro

    ' Panel de info (sesion, caja).
    Private ReadOnly lblInfo As New Label
    ' Los modos son botones tactiles.
    Private ReadOnly btnModoRetiro As New Button
    Private ReadOnly btnModoGasto As New Button
    ' Proyectos abiertos (se cargan al elegir GASTO) y el elegido, normal o ampliacion.
    Private proyectosAbiertos As List(Of ProyectoDTO)
    Private proyectoElegido As ProyectoDTO
    Private ampliacion As Boolean
    Private ReadOnly btnModoDeposito As New Button
    Private ReadOnly btnModoAcreedor As New Button
    Private ReadOnly btnModoFondo As New Button
    Private ReadOnly txtImporte As New TextBox
    Private ReadOnly tecladoImporte As New TecladoTactil(ModoTeclado.Numeros)
    Private ReadOnly txtConcepto As New TextBox
    Private ReadOnly lblNota As New Label With {.Text = "Observaciones"}
    Private ReadOnly lblRecibe As New Label With {.Text = "Recibe"}
    Private ReadOnly txtRecibe As New TextBox
    Private ReadOnly tecladoConcepto As New TecladoTactil(ModoTeclado.Letras)
    ' Panel de la tira: ruta arriba y debajo la tira de familias, conceptos, proyectos o
    ' repositorios. Un concepto que pide empleado muestra en su lugar el panel del empleado.
    Private ReadOnly pnlGasto As New Panel
    Private ReadOnly lblRuta As New Label
    Private ReadOnly btnAtras As New Button
    Private ReadOnly flow As New FlowLayoutPanel
    Private ReadOnly lblExplica As New Label
    ' "+ Nuevo concepto": da de alta un concepto de gasto a la mitad de la transaccion, y regresa
    ' sin perder lo ya capturado.
    Private ReadOnly btnNuevoConcepto As New Button
    ''' <summary>
    ''' Starts as True and is replaced by the permission check in Construir. It decides whether "+
    ''' Nuevo concepto" is appended to the concept strip.
    ''' </summary>
    Private conceptoLicenciado As Boolean = True
    Private familias As DataTable
    Private conceptos As DataTable
    Private familiaId As Integer?
    Private familiaNombre As String = ""
    Private conceptoId As Integer?
    Private conceptoNombre As String = ""
    Private conceptoEsPrestamo As Boolean
    ' Anticipo: el concepto-prestamo de modalidad ADELANTO; se descuenta entero, sin cuotas.
    Private conceptoEsAnticipo As Boolean
    Private conceptoPideEmpleado As Boolean
    Private conceptoExigeEmpleado As Boolean
    ' A donde va el efectivo de un RETIRO a tesoreria: por omision el repositorio marcado como
    ' destino del corte.
    Private repositorios As List(Of RepositorioEfectivoDTO)
    Private repositorioDestinoId As Integer?
    Private repositorioDestinoNombre As String = ""
    ' Mientras este activo, el concepto se arma solo con el usuario, la hora y el importe; en
    ' FONDO empieza con la palabra "Fondo".
    Private conceptoAutoActivo As Boolean = True
    ' Ultimo prefijo automatico; lo que el cajero teclea despues se conserva.
    Private prefijoAuto As String = ""
    Private horaPrefijo As String = String.Empty
    Private ReadOnly btnRegistrar As New Button
    Private ReadOnly btnAnular As New Button
    ' Empleado del prestamo o gasto, y los descuentos del prestamo.
    Private ReadOnly pnlEmpleado As New Panel
    Private ReadOnly lblEmpleado As New Label
    Private ReadOnly btnEmpleado As New Button
    Private ReadOnly lblTituloDescuentos As New Label
    Private ReadOnly lblDescuentos As New Label
    Private ReadOnly btnMenos As New Button
    Private ReadOnly btnMas As New Button
    Private empleadoId As Integer?
    Private empleadoNombre As String = ""
    ''' <summary>
    ''' Number of payroll deductions for a common loan, kept between 1 and 52 by the minus and plus
    ''' buttons. It is only sent when the concept is a loan that is not an advance.
    ''' </summary>
    Private descuentos As Integer = 1
    ' Vales de prestamo abiertos, por pagar: salen de la caja como RETIRO.
    Private ReadOnly btnVales As New Button
    ''' <summary>
    ''' Set only while PagarVale registers a voucher. While it has a value, the employee panel is
    ''' hidden and the movement is stored as a RETIRO with no catalog concept and no repository.
    ''' </summary>
    Private valeId As Integer?
    ' El nombre en el Recibe lo pone el sistema al elegir al empleado del prestamo.
    Private recibeAutomatico As Boolean

    ' Tonos: azul para lo elegido; verde para el registro; ambar para lo que deshace.
    Private Shared ReadOnly ColorElegido As Color = Color.FromArgb(44, 123, 229)
    Private Shared ReadOnly ColorRegistrar As Color = Color.FromArgb(39, 174, 96)
    Private Shared ReadOnly ColorAnular As Color = Color.FromArgb(230, 126, 34)
    ' Proyectos: una letra mas chica para meter el nombre de la obra aun recortado.
    Private Shared ReadOnly FuenteProyecto As New Font("Segoe UI", 9.5F, FontStyle.Bold)

    ''' <summary>Recorta el nombre a 20 caracteres, de preferencia en un espacio, para que quepa
    ''' en el boton.</summary>
    Private Shared Function NombreEnBoton(nombre As String) As String
        nombre = If(nombre, "").Trim
        If nombre.Length <= 20 Then Return nombre
        ' LastIndexOf searches backwards from index 20, so the cut falls on the last space at or
        ' before that position. Example: "Remodelacion de la bodega norte" finds the space at 18
        ' and becomes "Remodelacion de la…".
        Dim corte As Integer = nombre.LastIndexOf(" "c, 20)
        ' A space at position 5 or earlier would leave too short a word, so the name is cut hard
        ' at 20 characters instead. The ellipsis is added in both cases.
        Return (If(corte > 5, nombre.Substring(0, corte), nombre.Substring(0, 20))).TrimEnd & "…"
    End Function


    Public Sub New(sesionCaja As CajaSesionDTO, Optional modoInicial As String = ModoRetiro)
        Me.sesionCaja = sesionCaja
        ' A session with no CajaId never accepts expenses, so the Gasto button stays hidden.
        cajaAceptaGastos = sesionCaja.CajaId.HasValue AndAlso ClienteApi.ObtenerCajaAceptaGastos(sesionCaja.CajaId.Value)
        Try
            ' If the creditor can't be read, the name stays empty. That hides the creditor mode
            ' instead of stopping the form from opening.
            acreedorNombre = If(ClienteApi.ObtenerAcreedorDeSesion(sesionCaja.Id)?.Nombre, "")
        Catch
            acreedorNombre = ""
        End Try
        Text = "Depositos, retiros y gastos de caja"
        StartPosition = FormStartPosition.CenterScreen
        KeyPreview = True
        AddHandler KeyDown, Sub(s, e)
                                If e.KeyCode = Keys.Escape Then
                                    DialogResult = DialogResult.Cancel : Close()
                                End If
                            End Sub
        ' Order matters: the controls are built first, then the header text, the theme and the
        ' mode. ElegirModo repaints the buttons, the strip and the concept built from the controls
        ' created here.
        Construir()
        CargarInfo()
        TemaVisual.AplicarTema(Me)
        ' These are set again after AplicarTema, so the green register button and the amber void
        ' button are the colours left in effect.
        btnRegistrar.BackColor = ColorRegistrar : btnRegistrar.ForeColor = Color.White
        btnAnular.BackColor = ColorAnular : btnAnular.ForeColor = Color.White
        ' Se abre en FONDO si asi lo piden; en cualquier otro caso, en RETIRO.
        ElegirModo(If(modoInicial = ModoFondo, ModoFondo, ModoRetiro))
    End Sub

    Private Sub Construir()
        ' Info de la caja/sesion.
        lblInfo.SetBounds(20, 12, 700, 28) : lblInfo.Font = New Font("Segoe UI", 11, FontStyle.Bold)
        Controls.Add(lblInfo)
        ' Los modos, con los retiros primero.
        Dim modos As New List(Of (boton As Button, clave As String, texto As String)) From {
            (btnModoRetiro, ModoRetiro, "Retiro a tesoreria"),
            (btnModoFondo, ModoFondo, "Retiro del fondo"),
            (btnModoGasto, ModoGasto, "Gasto"),
            (btnModoDeposito, ModoDeposito, "Deposito")}
        ' Con acreedor en la sesion, su boton aparece en segundo lugar.
        If acreedorNombre <> "" Then
            modos.Insert(1, (btnModoAcreedor, ModoAcreedor, "Entrega a " & NombreEnBoton(acreedorNombre)))
        End If
        Dim x As Integer = 20
        ' Splits 700 px among the modes, leaving an 11 px gap between buttons. Four modes give
        ' (700 - 33) \ 4 = 166 px each; five give (700 - 44) \ 5 = 131 px.
        Dim ancho As Integer = (700 - 11 * (modos.Count - 1)) \ modos.Count
        For Each m In modos
            ' A copy of the key for this iteration, so each button's handler picks its own mode.
            Dim clave As String = m.clave
            Dim b As Button = m.boton
            b.Text = m.texto : b.SetBounds(x, 48, ancho, 60)
            b.Font = New Font("Segoe UI", If(modos.Count >= 5, 10.5F, 11.5F), FontStyle.Bold)
            b.FlatStyle = FlatStyle.Flat : b.TabStop = False : b.BackColor = TemaVisual.Superficie
            AddHandler b.Click, Sub() ElegirModo(clave)
            Controls.Add(b) : x += ancho + 11
        Next
        ' A hidden Gasto button keeps its slot, because the widths were worked out for every mode
        ' in the list.
        btnModoGasto.Visible = cajaAceptaGastos
        ' Panel derecho: el importe arriba y su teclado numerico debajo.
        txtImporte.SetBounds(740, 52, 250, 56) : txtImporte.Font = New Font("Segoe UI", 24, FontStyle.Bold)
        txtImporte.TextAlign = HorizontalAlignment.Right : txtImporte.Text = "0.00"
        txtImporte.AccessibleName = "Importe"
        Controls.Add(txtImporte)
        ' The handlers run in the order they were added. The automatic concept is rebuilt first;
        ' the prefix sync only acts once the automatic concept is off, so the two never both
        ' rewrite the text.
        AddHandler txtImporte.TextChanged, AddressOf ActualizarConceptoAutomatico
        AddHandler txtImporte.TextChanged, AddressOf SincronizarImporteDelConcepto
        AddHandler txtImporte.TextChanged, Sub() PintarRegistrar()
        tecladoImporte.TextoAsociado = txtImporte
        tecladoImporte.SetBounds(740, 118, tecladoImporte.Width, tecladoImporte.Height)
        Controls.Add(tecladoImporte)
        ' Panel de la tira, en el mismo lugar que la explicacion de los demas modos.
        pnlGasto.SetBounds(20, 120, 700, 196) : Controls.Add(pnlGasto)
        lblRuta.SetBounds(0, 0, 560, 40) : lblRuta.Font = New Font("Segoe UI", 13, FontStyle.Bold)
        lblRuta.TextAlign = ContentAlignment.MiddleLeft
        btnAtras.Text = "‹ Familias" : btnAtras.SetBounds(570, 0, 130, 40)
        btnAtras.Font = New Font("Segoe UI", 11, FontStyle.Bold) : btnAtras.FlatStyle = FlatStyle.Flat
        btnAtras.TabStop = False : btnAtras.BackColor = TemaVisual.Superficie
        ' Going back from a chosen project first clears it and restores the layout, then shows the
        ' families again.
        AddHandler btnAtras.Click, Sub()
                                       If proyectoElegido IsNot Nothing Then
                                           proyectoElegido = Nothing : ampliacion = False : AcomodarGasto()
                                       End If
                                       PintarFamilias()
                                   End Sub
        flow.SetBounds(0, 46, 700, 150) : flow.AutoScroll = True : flow.WrapContents = True
        pnlGasto.Controls.AddRange({lblRuta, btnAtras, flow})
        ' Nuevo concepto de gasto sin perder la captura: se da de alta y queda elegido.
        btnNuevoConcepto.Text = "+ Nuevo concepto" : EstilarTile(btnNuevoConcepto, False)
        ' Kept in a field because PintarConceptos checks it every time the strip is painted.
        btnNuevoConcepto.ForeColor = ColorElegido : conceptoLicenciado = MenuCatalogo.PermisoLicenciado("gtoConceptos", "")
        modAltaRapidaCombo.VincularAltaRapida(btnNuevoConcepto, "gtoConceptos",
                                              AddressOf CrearAltaConcepto, AddressOf RecargarConceptos,
                                              AddressOf ElegirConceptoPorId)
        lblExplica.SetBounds(20, 120, 700, 196) : lblExplica.Font = New Font("Segoe UI", 13)
        lblExplica.ForeColor = TemaVisual.TextoSuave : Controls.Add(lblExplica)
        lblNota.SetBounds(20, 322, 128, 48) : lblNota.TextAlign = ContentAlignment.MiddleLeft
        lblNota.Font = New Font("Segoe UI", 12, FontStyle.Bold) : Controls.Add(lblNota)
        txtConcepto.AutoSize = False : txtConcepto.SetBounds(150, 322, 264, 48)
        txtConcepto.Font = New Font("Segoe UI", 13) : txtConcepto.AccessibleName = "Observaciones" : Controls.Add(txtConcepto)
        ' Al escribir en el concepto se activa su teclado y se apaga el concepto automatico; al
        ' volver al importe, el teclado de texto se desactiva.
        AddHandler txtConcepto.Enter, Sub()
                                          tecladoConcepto.Enabled = True : conceptoAutoActivo = False
                                      End Sub
        AddHandler txtImporte.Enter, Sub() tecladoConcepto.Enabled = False
        lblRecibe.SetBounds(424, 322, 70, 48) : lblRecibe.TextAlign = ContentAlignment.MiddleLeft
        lblRecibe.Font = New Font("Segoe UI", 12, FontStyle.Bold) : Controls.Add(lblRecibe)
        txtRecibe.AutoSize = False : txtRecibe.SetBounds(498, 322, 222, 48)
        txtRecibe.Font = New Font("Segoe UI", 13) : txtRecibe.AccessibleName = "Recibe"
        txtRecibe.MaxLength = 120 : Controls.Add(txtRecibe)
        ' Al entrar el cursor a un campo de texto, el teclado de abajo le habla a ese.
        AddHandler txtConcepto.Enter, Sub() tecladoConcepto.TextoAsociado = txtConcepto
        AddHandler txtRecibe.Enter, Sub()
                                        tecladoConcepto.TextoAsociado = txtRecibe : tecladoConcepto.Enabled = True
                                    End Sub
        tecladoConcepto.TextoAsociado = txtConcepto
        tecladoConcepto.SetBounds(20, 378, tecladoConcepto.Width, tecladoConcepto.Height) : tecladoConcepto.Enabled = False
        Controls.Add(tecladoConcepto)
        ConstruirEmpleado()
        btnVales.SetBounds(740, 0, 250, 48) : btnVales.Font = New Font("Segoe UI", 11, FontStyle.Bold)
        btnVales.TabStop = False : btnVales.Visible = False
        AddHandler btnVales.Click, AddressOf PagarVale : Controls.Add(btnVales)
        ContarVales()
        ' Acciones: el registro grande; anular un movimiento, un boton chico debajo. Los dos
        ' con fondo de color y letra blanca.
        btnAnular.Text = "Anular un movimiento"
        ' Placed from the bottom of tecladoConcepto, so the keyboard must already be positioned.
        ' btnRegistrar then fills the space between the numeric keypad and this button.
        btnAnular.SetBounds(740, tecladoConcepto.Bottom - 64, 250, 64)
        btnAnular.TabStop = False : btnAnular.FlatStyle = FlatStyle.Flat
        btnAnular.BackColor = ColorAnular : btnAnular.ForeColor = Color.White
        btnAnular.Font = New Font("Segoe UI", 13, FontStyle.Bold)
        ' Solo se anula un movimiento si tu perfil lo permite; sin permiso, ni se ve el boton.
        btnAnular.Visible = Sesion.TienePermiso("posCajaMovimiento") OrElse
                            Sesion.TienePermiso("posCajaMovimientoCancelar")
        AddHandler btnAnular.Click, Sub()
                                        Using f As New CancelarMovimientoCajaForm(sesionCaja)
                                            f.ShowDialog(Me)
                                        End Using
                                    End Sub
        Controls.Add(btnAnular)
        Dim yRegistrar As Integer = tecladoImporte.Bottom + 12
        btnRegistrar.SetBounds(740, yRegistrar, 250, btnAnular.Top - 12 - yRegistrar)
        btnRegistrar.TabStop = False : btnRegistrar.FlatStyle = FlatStyle.Flat
        btnRegistrar.BackColor = ColorRegistrar : btnRegistrar.ForeColor = Color.White
        btnRegistrar.Font = New Font("Segoe UI", 15, FontStyle.Bold)
        AddHandler btnRegistrar.Click, AddressOf Registrar
        Controls.Add(btnRegistrar) : AcceptButton = btnRegistrar
        ' La ventana calza justa con el teclado de conceptos.
        ClientSize = New Size(1010, tecladoConcepto.Bottom + 16)
    End Sub

    Private Sub ElegirModo(nuevo As String)
        modo = nuevo
        ' The creditor button is repainted even when it was never added to the form, which does no
        ' harm.
        For Each par In {(btnModoRetiro, ModoRetiro), (btnModoFondo, ModoFondo),
                         (btnModoGasto, ModoGasto), (btnModoDeposito, ModoDeposito),
                         (btnModoAcreedor, ModoAcreedor)}
            Dim activo As Boolean = (par.Item2 = modo)
            par.Item1.BackColor = If(activo, TemaVisual.Primario, TemaVisual.Superficie)
            par.Item1.ForeColor = If(activo, Color.White, TemaVisual.TextoPrincipal)
        Next
        ' GASTO y RETIRO muestran la tira (conceptos o repositorios); los demas, la explicacion.
        Dim llevaConcepto As Boolean = (modo = ModoGasto OrElse modo = ModoRetiro)
        pnlGasto.Visible = llevaConcepto
        lblExplica.Visible = Not llevaConcepto
        ' El deposito, la entrega al acreedor y el fondo no piden recibe.
        lblRecibe.Visible = (modo <> ModoDeposito AndAlso modo <> ModoAcreedor AndAlso modo <> ModoFondo)
        txtRecibe.Visible = lblRecibe.Visible
        ' El fondo vuelve entero al repositorio: por omision el importe con el que abrio el turno.
        If modo = ModoFondo AndAlso sesionCaja.FondoInicial > 0 Then
            txtImporte.Text = sesionCaja.FondoInicial.ToString("0.00")
        End If
        lblExplica.Text = If(modo = ModoDeposito,
            "Entra efectivo a la caja. Captura el importe y, si quieres, una nota.",
            If(modo = ModoFondo,
               "El fondo con el que abrio el turno regresa a tu repositorio de efectivo: es el mismo con el que abres manana. No es venta: no se va con el corte. Si no tienes repositorio a tu cargo, entra a donde entra el corte.",
               If(modo = ModoAcreedor,
                  "El efectivo sale de la caja y se entrega a " & acreedorNombre &
                  ": se registra como PAGO a ese proveedor, a lo mas viejo que se le debe; lo que sobre queda como saldo a favor. Sale en el corte como pago a proveedor.",
                  "El efectivo sale de la caja hacia tesoreria (caja general o boveda). No es un gasto: no lleva concepto." &
                  If(cajaAceptaGastos, Environment.NewLine & Environment.NewLine & "Si el dinero se gasto, usa Gasto.", ""))))
        ' Al elegir GASTO se cargan una sola vez los proyectos abiertos.
        If modo = ModoGasto AndAlso proyectosAbiertos Is Nothing Then proyectosAbiertos = SelectorProyecto.Abiertos()
        ' GASTO: sin proyecto ni concepto elegido, la familia que mas se usa queda elegida sola.
        If modo = ModoGasto Then
            ' familias is Nothing only before the first read. When the read fails it holds an
            ' empty table, so it is not read again on a later switch to GASTO.
            If familias Is Nothing Then RecargarConceptos()
            ' The previous choice wins, in this order: a project, then a concept, then the default
            ' family, and finally the plain family list.
            If proyectoElegido IsNot Nothing Then
                PintarProyectoElegido()
            ElseIf conceptoId.HasValue Then
                PintarConceptos()
            Else
                Dim fila As DataRow = FamiliaMasUsada()
                If fila IsNot Nothing Then
                    ElegirFamilia(Convert.ToInt32(fila("id")), Convert.ToString(fila("nombre")))
                Else
                    PintarFamilias()
                End If
            End If
        ElseIf modo = ModoRetiro Then
            PintarRepositorios()
        End If
        ' Cada cambio de modo vuelve el concepto al piloto automatico.
        conceptoAutoActivo = True : ActualizarConceptoAutomatico(Nothing, EventArgs.Empty)
        ' El panel del empleado y sus descuentos siguen al modo y al concepto elegido.
        PintarEmpleado()
        PintarRegistrar()
    End Sub

    Private Sub ElegirProyecto(p As ProyectoDTO, esAmpliacion As Boolean)
        ' Proyecto elegido: reemplaza a la familia y al concepto.
        proyectoElegido = p : ampliacion = esAmpliacion
        ' The concept flags are cleared as well, so a loan or employee requirement from an earlier
        ' concept does not carry over to a project expense.
        familiaId = Nothing : familiaNombre = "" : conceptoId = Nothing : conceptoNombre = ""
        conceptoEsPrestamo = False : conceptoEsAnticipo = False : conceptoPideEmpleado = False : conceptoExigeEmpleado = False
        AcomodarGasto()
        PintarProyectoElegido()
    End Sub

    ''' <summary>Pinta el proyecto elegido en la misma tira de las familias, con el mismo estilo
    ''' de boton, marcado como elegido.</summary>
    Private Sub PintarProyectoElegido()
        flow.SuspendLayout() : VaciarTira()
        Dim b As New Button With {.Text = "Proyecto" & Environment.NewLine & NombreEnBoton(proyectoElegido.Nombre) & Environment.NewLine & If(ampliacion, "AMPLIACIÓN", "del presupuesto")}
        EstilarTile(b, True) : b.Font = FuenteProyecto
        flow.Controls.Add(b)
        flow.ResumeLayout()
        lblRuta.Text = SelectorProyecto.EtiquetaProyecto(proyectoElegido, ampliacion)
        btnAtras.Visible = True
        ' The layout is recalculated because with a project chosen the notes and the keyboard are
        ' shown again.
        PintarEmpleado() : PintarRegistrar() : ActualizarConceptoAutomatico(Nothing, EventArgs.Empty)
    End Sub

    Private Sub RecargarConceptos()
        ' Conceptos y familias desde el motor.
        Try
            familias = ClienteApi.ObtenerFamiliasGasto(False)
            conceptos = ClienteApi.ObtenerConceptosGastoActivosParaCombo(True)
        Catch ex As Exception
            ' On failure the tables are left empty rather than Nothing, so the painting code can
            ' go through their rows without a null check.
            familias = New DataTable : conceptos = New DataTable
            MessageBox.Show("No se pudieron leer los conceptos de gasto: " & ex.Message, Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Function FamiliaMasUsada() As DataRow
        ' La familia por omision de los gastos.
        Dim porOmision As Integer = GastoDefinicion.FamiliaPorOmision(familias)
        ' FamiliaPorOmision returning 0 means there is no default family.
        If porOmision = 0 Then Return Nothing
        Return (From f As DataRow In familias.Rows Where Convert.ToInt32(f("id")) = porOmision).FirstOrDefault
    End Function

    Private Sub VaciarTira()
        ' ToList copies the collection first, because controls are removed while looping over it.
        For Each c In flow.Controls.Cast(Of Control).ToList
            flow.Controls.Remove(c)
            ' El boton de alta rapida es permanente: no se desecha al repintar la tira.
            If c IsNot btnNuevoConcepto Then c.Dispose()
        Next
    End Sub

    Private Sub EstilarTile(b As Button, elegido As Boolean)
        b.Size = New Size(166, 70) : b.Margin = New Padding(3)
        b.Font = New Font("Segoe UI", 11.5F, FontStyle.Bold)
        b.FlatStyle = FlatStyle.Flat : b.TabStop = False
        b.FlatAppearance.BorderColor = TemaVisual.Borde
        b.BackColor = If(elegido, ColorElegido, TemaVisual.Superficie)
        b.ForeColor = If(elegido, Color.White, TemaVisual.TextoPrincipal)
    End Sub

    Private Sub PintarFamilias()
        ' No hay familia: la tira trae los proyectos abiertos y las familias de gasto.
        familiaId = Nothing : familiaNombre = "" : conceptoId = Nothing : conceptoNombre = ""
        conceptoEsPrestamo = False : conceptoEsAnticipo = False : conceptoPideEmpleado = False : conceptoExigeEmpleado = False
        flow.SuspendLayout() : VaciarTira() : AgregarTilesProyectos()
        If familias IsNot Nothing Then
            For Each f As DataRow In familias.Rows
                Dim fid As Integer = Convert.ToInt32(f("id")) : Dim fnom As String = Convert.ToString(f("nombre"))
                Dim b As New Button With {.Text = fnom, .Tag = fid}
                EstilarTile(b, False) : AddHandler b.Click, Sub() ElegirFamilia(fid, fnom)
                flow.Controls.Add(b)
            Next
        End If
        flow.ResumeLayout()
        lblRuta.Text = If(familias Is Nothing OrElse familias.Rows.Count = 0,
                          "No hay familias de gasto: la oficina las da de alta.",
                          "Toca la familia o el proyecto del gasto")
        btnAtras.Visible = False : PintarEmpleado() : PintarRegistrar() : ActualizarConceptoAutomatico(Nothing, EventArgs.Empty)
    End Sub

    Private Sub PintarRepositorios()
        ' A donde va el efectivo del RETIRO a tesoreria: el repositorio marcado como destino del
        ' corte queda elegido solo; se puede tocar otro.
        If repositorios Is Nothing Then
            Try
                repositorios = ClienteApi.ObtenerRepositoriosEfectivoDeSesion(sesionCaja.Id)
            Catch
                ' If the read fails, the list is empty, no destination is chosen, and the label
                ' says the cash goes to the cut.
                repositorios = New List(Of RepositorioEfectivoDTO)
            End Try
            Dim porDefecto As RepositorioEfectivoDTO =
                repositorios.FirstOrDefault(Function(r) r.EsDestinoDelCorte)
            If porDefecto IsNot Nothing Then
                repositorioDestinoId = porDefecto.Id : repositorioDestinoNombre = porDefecto.Nombre
            End If
        End If
        flow.SuspendLayout() : VaciarTira()
        For Each r As RepositorioEfectivoDTO In repositorios
            Dim b As New Button With {.Text = r.Nombre & If(r.Responsable <> "", Environment.NewLine & r.Responsable, "") & If(r.EsDestinoDelCorte, Environment.NewLine & "(el del corte)", ""), .Tag = r.Id}
            EstilarTile(b, repositorioDestinoId.HasValue AndAlso repositorioDestinoId.Value = r.Id)
            b.Font = New Font("Segoe UI", 9.5F, FontStyle.Bold)
            ' The whole strip is repainted so the highlight moves to the repository that was
            ' tapped.
            AddHandler b.Click, Sub()
                                    repositorioDestinoId = r.Id : repositorioDestinoNombre = r.Nombre : PintarRepositorios()
                                End Sub
            flow.Controls.Add(b)
        Next
        flow.ResumeLayout()
        lblRuta.Text = If(repositorios.Count = 0, "El efectivo sale hacia el escalon del corte.",
                          "A donde va el efectivo: " & repositorioDestinoNombre)
        btnAtras.Visible = False : PintarEmpleado() : PintarRegistrar() : ActualizarConceptoAutomatico(Nothing, EventArgs.Empty)
    End Sub

    Private Sub ElegirFamilia(id As Integer, nombre As String)
        proyectoElegido = Nothing : ampliacion = False
        familiaId = id : familiaNombre = nombre : conceptoId = Nothing : conceptoNombre = ""
        conceptoEsPrestamo = False : conceptoEsAnticipo = False : conceptoPideEmpleado = False : conceptoExigeEmpleado = False
        PintarConceptos()
    End Sub

    ''' <summary>Pinta en la tira los proyectos abiertos (normal y ampliacion), en el mismo
    ''' estilo de boton que las familias: un click y queda elegido.</summary>
    Private Sub AgregarTilesProyectos()
        If proyectosAbiertos Is Nothing Then Exit Sub
        For Each p In proyectosAbiertos
            ' Each open project gets two tiles: one charged to its budget and one as an extension
            ' (ampliacion).
            For Each esAmp In {False, True}
                Dim b As New Button With {.Text = "Proyecto" & Environment.NewLine & NombreEnBoton(p.Nombre) & Environment.NewLine & If(esAmp, "AMPLIACIÓN", "del presupuesto")}
                EstilarTile(b, False) : b.Font = FuenteProyecto : b.BackColor = TemaVisual.Primario : b.ForeColor = Color.White
                AddHandler b.Click, Sub() ElegirProyecto(p, esAmp)
                flow.Controls.Add(b)
            Next
        Next
    End Sub

    Private Sub PintarConceptos()
        ' With no family chosen there are no concepts to show, so the family list is painted
        ' instead.
        If familiaId Is Nothing Then PintarFamilias() : Exit Sub
        flow.SuspendLayout() : VaciarTira() : AgregarTilesProyectos()
        Dim n As Integer = 0
        If conceptos IsNot Nothing Then
            For Each c As DataRow In conceptos.Rows
                If Convert.ToInt32(c("familia_id")) <> familiaId.Value Then Continue For
                Dim cid As Integer = Convert.ToInt32(c("id")) : n += 1
                ' A concept is a loan when nom_concepto_id is above zero; an ADELANTO modality
                ' marks it as an advance.
                Dim esPrest As Boolean = Convert.ToInt32(c("nom_concepto_id")) > 0
                Dim b As New Button With {.Text = Convert.ToString(c("nombre")) &
                    If(esPrest, If(Convert.ToString(c("nom_modalidad")) = "ADELANTO", " (anticipo)", " (se descuenta)"), ""),
                    .Tag = cid}
                EstilarTile(b, conceptoId.HasValue AndAlso conceptoId.Value = cid)
                AddHandler b.Click, Sub() ElegirConcepto(c)
                flow.Controls.Add(b)
            Next
        End If
        ' Alta rapida de concepto, al terminar la tira de conceptos de la familia.
        If conceptoLicenciado Then flow.Controls.Add(btnNuevoConcepto)
        flow.ResumeLayout()
        lblRuta.Text = familiaNombre & "  ▸  " &
            If(conceptoId.HasValue, conceptoNombre, If(n = 0, "sin conceptos todavia", "toca el concepto"))
        btnAtras.Visible = True : PintarEmpleado() : PintarRegistrar() : ActualizarConceptoAutomatico(Nothing, EventArgs.Empty)
    End Sub

    Private Sub ElegirConcepto(fila As DataRow)
        conceptoId = Convert.ToInt32(fila("id")) : conceptoNombre = Convert.ToString(fila("nombre"))
        conceptoEsPrestamo = Convert.ToInt32(fila("nom_concepto_id")) > 0
        ' The optional columns are checked with Contains before reading them, so a table without
        ' them is read as "no requirement". A loan always asks for an employee and requires one.
        conceptoEsAnticipo = conceptoEsPrestamo AndAlso fila.Table.Columns.Contains("nom_modalidad") AndAlso Convert.ToString(fila("nom_modalidad")) = "ADELANTO"
        conceptoPideEmpleado = conceptoEsPrestamo OrElse (fila.Table.Columns.Contains("requiere_empleado") AndAlso Convert.ToBoolean(fila("requiere_empleado")))
        conceptoExigeEmpleado = conceptoEsPrestamo OrElse (fila.Table.Columns.Contains("empleado_obligatorio") AndAlso Convert.ToBoolean(fila("empleado_obligatorio")))
        ' Choosing a concept turns the automatic concept back on so it can use the new concept
        ' name.
        conceptoAutoActivo = True : PintarConceptos()
    End Sub

    ' Despues de crear un concepto desde el alta rapida se elige solo, junto con su familia.
    Private Sub ElegirConceptoPorId(id As Integer)
        If conceptos Is Nothing Then Exit Sub
        Dim fila As DataRow = (From c As DataRow In conceptos.Rows Where Convert.ToInt32(c("id")) = id).FirstOrDefault
        If fila Is Nothing Then Exit Sub
        ' The family is taken from the concept row itself, so a concept created in another family
        ' is still shown under the right one.
        familiaId = Convert.ToInt32(fila("familia_id")) : familiaNombre = Convert.ToString(fila("familia"))
        ElegirConcepto(fila)
    End Sub

    Private Function CrearAltaConcepto() As Form
        ' Pantalla de alta de un concepto de gasto, con la familia donde se esta y la sesion
        ' de caja en marcha.
        Dim f = New ConceptosGastoForm With {.FamiliaFijaId = familiaId, .FamiliaFijaNombre = familiaNombre, .CajaSesionId = sesionCaja.Id}
        f.ActivarModoAlta() : Return f
    End Function

    Private Sub ConstruirEmpleado()
        ' The employee panel sits in the same place as the tile strip inside pnlGasto;
        ' PintarEmpleado shows one or the other.
        pnlEmpleado.SetBounds(0, 46, 700, 144) : pnlEmpleado.Visible = False : pnlGasto.Controls.Add(pnlEmpleado)
        lblEmpleado.SetBounds(0, 0, 400, 24) : lblEmpleado.Font = New Font("Segoe UI", 12, FontStyle.Bold)
        btnEmpleado.SetBounds(0, 28, 400, 64) : btnEmpleado.Font = New Font("Segoe UI", 15, FontStyle.Bold)
        btnEmpleado.TextAlign = ContentAlignment.MiddleLeft : btnEmpleado.TabStop = False
        AddHandler btnEmpleado.Click, AddressOf ElegirEmpleado
        lblTituloDescuentos.Text = "Descuentos en nomina" : lblTituloDescuentos.SetBounds(420, 0, 280, 24) : lblTituloDescuentos.Font = New Font("Segoe UI", 12, FontStyle.Bold)
        btnMenos.Text = "-" : btnMenos.Font = New Font("Segoe UI", 20, FontStyle.Bold) : btnMenos.TabStop = False : btnMenos.SetBounds(420, 28, 64, 64)
        lblDescuentos.SetBounds(490, 28, 126, 64) : lblDescuentos.Font = New Font("Segoe UI", 20, FontStyle.Bold)
        lblDescuentos.TextAlign = ContentAlignment.MiddleCenter : lblDescuentos.BorderStyle = BorderStyle.FixedSingle
        btnMas.Text = "+" : btnMas.Font = New Font("Segoe UI", 20, FontStyle.Bold) : btnMas.TabStop = False : btnMas.SetBounds(622, 28, 64, 64)
        AddHandler btnMenos.Click, Sub()
                                       If descuentos > 1 Then descuentos -= 1
                                       PintarEmpleado()
                                   End Sub
        AddHandler btnMas.Click, Sub()
                                     If descuentos < 52 Then descuentos += 1
                                     PintarEmpleado()
                                 End Sub
        pnlEmpleado.Controls.AddRange({lblEmpleado, btnEmpleado, lblTituloDescuentos, btnMenos, lblDescuentos, btnMas})
    End Sub

    Private Sub AcomodarGasto()
        ' Un GASTO sin concepto ni proyecto estira la tira hasta el fondo del teclado (muestra
        ' mas conceptos) y esconde las notas, el recibe y el teclado de texto.
        Dim notas As Boolean = modo = ModoGasto AndAlso conceptoId Is Nothing AndAlso proyectoElegido Is Nothing
        ' Without a concept or project the strip stretches down to the bottom of the text
        ' keyboard. Otherwise it is 196 px tall, and the tiles area is always the panel height
        ' minus its top offset of 46.
        Dim altura As Integer = If(notas, tecladoConcepto.Bottom - pnlGasto.Top, 196)
        If pnlGasto.Height <> altura Then pnlGasto.Height = altura : flow.Height = altura - flow.Top
        lblNota.Visible = Not notas : txtConcepto.Visible = Not notas
        Dim llevaRecibe As Boolean = Not notas AndAlso modo <> ModoDeposito AndAlso modo <> ModoAcreedor AndAlso modo <> ModoFondo
        lblRecibe.Visible = llevaRecibe : txtRecibe.Visible = llevaRecibe
        ' This hides the keyboard after PintarEmpleado has just made it visible. That is why
        ' PintarEmpleado must call AcomodarGasto last.
        If notas Then tecladoConcepto.Visible = False : pnlEmpleado.Visible = False : pnlGasto.BringToFront()
    End Sub

    Private Function PideEmpleado() As Boolean
        ' Paying a voucher never asks for an employee, even if a concept that asks for one is
        ' still selected.
        Return modo = ModoGasto AndAlso conceptoId.HasValue AndAlso conceptoPideEmpleado AndAlso Not valeId.HasValue
    End Function

    Private Sub PintarEmpleado()
        ' Guards against calls made before ConstruirEmpleado has placed the panel in pnlGasto.
        If pnlEmpleado.Parent Is Nothing Then Exit Sub
        Dim usaEmpleado As Boolean = PideEmpleado()
        pnlEmpleado.Visible = usaEmpleado : flow.Visible = Not usaEmpleado : tecladoConcepto.Visible = True
        lblEmpleado.Text = If(conceptoEsAnticipo, "Se le anticipa a (se descuenta esta semana)",
                              If(conceptoEsPrestamo, "Se le presta a",
                                 If(conceptoExigeEmpleado, "Se le paga a", "Se le paga a (opcional)")))
        btnEmpleado.Text = If(empleadoId.HasValue, empleadoNombre & "   (tocar para cambiar)", "Elegir empleado")
        ' Un anticipo no tiene cuotas que elegir; estas solo le tocan al prestamo comun.
        Dim conCuotas As Boolean = conceptoEsPrestamo AndAlso Not conceptoEsAnticipo
        lblTituloDescuentos.Visible = conCuotas : btnMenos.Visible = conCuotas
        btnMas.Visible = conCuotas : lblDescuentos.Visible = conCuotas
        lblDescuentos.Text = descuentos.ToString()
        SincronizarRecibe() : AcomodarGasto()
    End Sub

    Private Sub SincronizarRecibe()
        ' El que se lleva el dinero de un prestamo es su empleado: se pone solo.
        If modo = ModoGasto AndAlso conceptoId.HasValue AndAlso conceptoEsPrestamo AndAlso empleadoId.HasValue AndAlso Not valeId.HasValue Then
            txtRecibe.Text = empleadoNombre : txtRecibe.ReadOnly = True : recibeAutomatico = True
        ElseIf recibeAutomatico AndAlso Not valeId.HasValue Then
            txtRecibe.Text = "" : txtRecibe.ReadOnly = False : recibeAutomatico = False
        End If
    End Sub

    Private Sub ElegirEmpleado(sender As Object, e As EventArgs)
        ' La misma busqueda que en todo el sistema: captura el codigo o elige de la lista.
        Using f As New BuscarEmpleadoTactilForm
            If f.ShowDialog(Me) = DialogResult.OK AndAlso f.EmpleadoId.HasValue Then
                empleadoId = f.EmpleadoId : empleadoNombre = f.EmpleadoNombre : PintarEmpleado()
                ActualizarConceptoAutomatico(Nothing, EventArgs.Empty)
            End If
        End Using
    End Sub

    ''' <summary>Los vales de prestamo abiertos de la sucursal, por pagar.</summary>
    Private Function ValesPendientes() As List(Of ValePrestamoDTO)
        Try
            Return ClienteApi.ObtenerValesPrestamo(sesionCaja.SucursalId)
        Catch
            Return New List(Of ValePrestamoDTO)
        End Try
    End Function

    ''' <summary>Cuantos vales hay por pagar: el boton solo aparece cuando hay alguno.</summary>
    Private Sub ContarVales()
        Dim n As Integer = ValesPendientes().Count
        ' The button also stays hidden when the vouchers can't be read, because ValesPendientes
        ' then returns an empty list.
        btnVales.Text = "Vales por pagar (" & n & ")" : btnVales.Visible = n > 0
    End Sub

    Private Sub PagarVale(sender As Object, e As EventArgs)
        Dim vales As List(Of ValePrestamoDTO) = ValesPendientes()
        ' The voucher was paid elsewhere in the meantime; recounting hides the button.
        If vales.Count = 0 Then ContarVales() : Exit Sub
        ' Se escoge el vale y se registra como retiro con su importe y a quien se entrega.
        Using choose As New Form With {
            .Text = "Vales de prestamo por pagar", .StartPosition = FormStartPosition.CenterScreen,
            .FormBorderStyle = FormBorderStyle.FixedDialog, .MaximizeBox = False, .MinimizeBox = False,
            .ClientSize = New Size(760, 440), .KeyPreview = True}
            choose.Controls.Add(New Label With {.Text = "Toca el vale que vas a pagar: sale de la caja y se le descuenta en nomina.", .Left = 12, .Top = 10, .Width = 736, .Font = New Font("Segoe UI", 11)})
            Dim lst As New ListBox With {.Left = 12, .Top = 40, .Width = 736, .Height = 388, .Font = New Font("Segoe UI", 15), .IntegralHeight = False}
            For Each v In vales : lst.Items.Add(New ValeItem(v)) : Next
            choose.Controls.Add(lst)
            Dim elegido As ValePrestamoDTO = Nothing
            ' A single tap picks the voucher and closes the list with OK.
            AddHandler lst.Click, Sub()
                                      Dim vv As ValeItem = TryCast(lst.SelectedItem, ValeItem)
                                      If vv IsNot Nothing Then elegido = vv.Vale : choose.DialogResult = DialogResult.OK
                                  End Sub
            AddHandler choose.KeyDown, Sub(s, ev) If ev.KeyCode = Keys.Escape Then choose.Close()
            TemaVisual.AplicarTema(choose)
            If choose.ShowDialog(Me) <> DialogResult.OK OrElse elegido Is Nothing Then Exit Sub
            ' valeId is set before ElegirModo, so PideEmpleado is already false while the mode
            ' repaints.
            valeId = elegido.Id : ElegirModo(ModoRetiro)
            ' Setting the amount still rebuilds the automatic concept, because ElegirModo turned
            ' it on. It is switched off just after, and the voucher text replaces it.
            txtImporte.Text = elegido.Monto.ToString("0.00") : conceptoAutoActivo = False
            txtConcepto.Text = "Vale de prestamo #" & elegido.Id & " a " & elegido.Empleado
            txtRecibe.Text = elegido.Empleado : txtRecibe.ReadOnly = True : recibeAutomatico = True
            ' Registrar closes the form when it succeeds. If it stops (authorization refused, bad
            ' data, failed call), the lines below clear the voucher and the locked recibe so the
            ' form is usable again.
            Registrar(Nothing, EventArgs.Empty)
            valeId = Nothing
            If recibeAutomatico Then txtRecibe.Text = "" : txtRecibe.ReadOnly = False : recibeAutomatico = False
            ContarVales()
        End Using
    End Sub

    Private Function ImporteCapturado() As Decimal
        ' Text that can't be parsed counts as 0, which Registrar then rejects.
        Dim monto As Decimal : Decimal.TryParse(txtImporte.Text, monto) : Return monto
    End Function

    Private Sub ActualizarConceptoAutomatico(sender As Object, e As EventArgs)
        ' En piloto automatico el concepto se arma solo: con el empleado si el concepto lo pide,
        ' o con el usuario, la hora y el importe.
        If Not conceptoAutoActivo Then Exit Sub
        ' A deposit carries no automatic note.
        If modo = ModoDeposito Then txtConcepto.Text = "" : prefijoAuto = "" : Exit Sub
        Dim x As Decimal = ImporteCapturado()
        ' When the concept asks for an employee and one is chosen, the note names them and shows
        ' the amount. prefijoAuto is cleared, so there is no prefix to keep in sync.
        If PideEmpleado() AndAlso empleadoId.HasValue Then
            txtConcepto.Text = (If(conceptoEsAnticipo, "Anticipo a ", If(conceptoEsPrestamo, "Prestamo a ", conceptoNombre & " a "))) & empleadoNombre & " " & FormatoPos.MonedaConSigno(x) : prefijoAuto = ""
            Exit Sub
        End If
        '-un gasto del catalogo no se identifica con el usuario y la hora
        If modo = ModoGasto Then txtConcepto.Text = "" : prefijoAuto = "" : Exit Sub
        ' The time is taken only here. Later amount changes keep this time in the prefix.
        horaPrefijo = DateTime.Now.ToString("HH:mm")

        prefijoAuto = PrefijoBase(x)
        txtConcepto.Text = prefijoAuto
    End Sub

    Private Function PrefijoBase(importe As Decimal) As String
        ' Example: in FONDO with 1500 at 14:05 this gives "Fondo " plus the user name, then "
        ' 14:05 $1,500.00". The group separator follows the current culture.
        Return (If(modo = ModoFondo, "Fondo ", "")) & Sesion.NombreUsuarioActual & " " & horaPrefijo & " $" & importe.ToString("N2")
    End Function

    Private Sub SincronizarImporteDelConcepto(sender As Object, e As EventArgs)
        ' Si el cajero conserva el prefijo automatico y cambia el importe, el prefijo se
        ' actualiza solo; lo que escribio despues se conserva intacto.
        If conceptoAutoActivo OrElse prefijoAuto = "" OrElse modo = ModoDeposito OrElse
           PideEmpleado() OrElse Not txtConcepto.Text.StartsWith(prefijoAuto, StringComparison.Ordinal) Then Exit Sub
        Dim nuevoPrefijo As String = PrefijoBase(ImporteCapturado())
        If nuevoPrefijo <> prefijoAuto Then
            ' Only the prefix is replaced; what follows it is kept. Example: "<user> 10:15 $200.00
            ' cambio" with the amount changed to 250 becomes "<user> 10:15 $250.00 cambio".
            txtConcepto.Text = nuevoPrefijo & txtConcepto.Text.Substring(prefijoAuto.Length)
            prefijoAuto = nuevoPrefijo
        End If
    End Sub

    Private Sub PintarRegistrar()
        ' El boton cuenta que se va a hacer y de cuanto: proyecto, concepto, a quien se le
        ' entrega o a donde ira el efectivo.
        Dim imp As String = FormatoPos.MonedaConSigno(ImporteCapturado())
        Select Case modo
            Case ModoDeposito
                btnRegistrar.Text = "Registrar deposito" & Environment.NewLine & imp
            Case ModoGasto
                btnRegistrar.Text = If(proyectoElegido IsNot Nothing,
                    "Registrar gasto" & Environment.NewLine & NombreEnBoton(proyectoElegido.Nombre) & If(ampliacion, " (ampliacion)", "") & Environment.NewLine & imp,
                    If(conceptoId.HasValue, "Registrar gasto" & Environment.NewLine & conceptoNombre & Environment.NewLine & imp,
                        "Gasto de " & imp & Environment.NewLine & "(elige el concepto)"))
            Case ModoAcreedor
                btnRegistrar.Text = "Entregar a" & Environment.NewLine & NombreEnBoton(acreedorNombre) & Environment.NewLine & imp
            Case ModoFondo
                btnRegistrar.Text = "Retirar el fondo" & Environment.NewLine & imp
            Case Else
                btnRegistrar.Text = "Retirar a tesoreria" & Environment.NewLine & If(repositorioDestinoNombre <> "", NombreEnBoton(repositorioDestinoNombre) & Environment.NewLine, "") & imp
        End Select
    End Sub

    Private Sub CargarInfo()
        ' Encabezado: caja, fecha/hora de apertura y el fondo con que abrio el turno.
        Dim caja As String
        If Not sesionCaja.CajaId.HasValue Then
            caja = "Sesion #" & sesionCaja.Id
        Else
            ' A till missing from the branch list falls back to the label "Caja " plus its id.
            caja = ClienteApi.ObtenerCajasSucursal(sesionCaja.SucursalId).
                Where(Function(c) c.Id = sesionCaja.CajaId.Value).
                Select(Function(c) c.Codigo & " - " & c.Descripcion).
                DefaultIfEmpty("Caja " & sesionCaja.CajaId.Value).First()
        End If
        Dim sesion = caja
        lblInfo.Text = sesion & " -- abierta " & sesionCaja.FechaApertura.ToString(FormatoPos.FormatoFechaHora) & " -- fondo inicial " & FormatoPos.MonedaConSigno(sesionCaja.FondoInicial)
    End Sub

    Private Sub Registrar(sender As Object, e As EventArgs)
        ' Se valida aqui el importe.
        Dim importe As Decimal
        ' Zero, negative and unparsable amounts are all rejected here, before any authorization is
        ' asked for.
        If Not Decimal.TryParse(txtImporte.Text, importe) OrElse importe <= 0 Then
            MessageBox.Show("Captura un importe valido, mayor a cero.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Exit Sub
        End If
        '-tipo y signo del movimiento, y el concepto del catalogo (NULL fuera de gasto)
        Dim conceptoRegistro As Integer? = Nothing
        Dim elTipo As String, elSigno As String
        If modo = ModoDeposito Then
            elTipo = ModoDeposito : elSigno = "INGRESO"
        ElseIf modo = ModoAcreedor Then
            ' The creditor's name is part of the type text. This path is stored by
            ' RegistrarRetiroAlAcreedor further down, not as a manual movement.
            elTipo = "ENTREGA A " & acreedorNombre : elSigno = "EGRESO"
        ElseIf modo = ModoFondo Then
            elTipo = ModoFondo : elSigno = "EGRESO"
        ElseIf modo = ModoGasto Then
            '-un gasto se clasifica: tiene que haber un concepto o un proyecto
            If conceptoId Is Nothing AndAlso proyectoElegido Is Nothing Then
                MessageBox.Show("Elige el concepto del gasto. Si la familia no tiene ninguno, da de alta uno con el +." & Environment.NewLine &
                                "Si el efectivo solo se lleva a tesoreria, usa Retiro a tesoreria.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Exit Sub
            End If
            elTipo = ModoGasto : elSigno = "EGRESO" : conceptoRegistro = conceptoId
        Else
            elTipo = ModoRetiro : elSigno = "EGRESO"
        End If
        '-un vale de prestamo pagado sale como retiro, sin concepto del catalogo
        If valeId.HasValue Then
            ' A voucher payment overrides whatever the mode decided: it is stored as a RETIRO with
            ' no catalog concept.
            conceptoRegistro = Nothing : elTipo = ModoRetiro
        End If
        Dim conEmpleado As Boolean = PideEmpleado()
        ' An employee is only demanded when the panel is shown and the concept requires one. A
        ' concept that merely asks for one can be registered without it.
        If conEmpleado AndAlso conceptoExigeEmpleado AndAlso Not empleadoId.HasValue Then
            MessageBox.Show(If(conceptoEsAnticipo, "Elige al empleado al que se le anticipa.",
                               If(conceptoEsPrestamo, "Elige al empleado al que se le presta.", "Elige al empleado al que se le paga.")),
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        '-quien no es administrador ni supervisor de la caja pide autorizacion; la ficha va con
        ' el registro
        Dim ficha As String = Nothing
        ' Administrators and till supervisors skip authorization, so ficha stays Nothing and is
        ' sent that way.
        If Not (Sesion.EsAdministradorPerfil OrElse ClienteApi.EsSupervisorCaja(Sesion.UsuarioActualID, sesionCaja.SucursalId)) Then
            Dim detalle As String = lblInfo.Text & Environment.NewLine & If(elTipo = ModoGasto, "GASTO (" & conceptoNombre & ")", elTipo) & " de " & FormatoPos.MonedaConSigno(importe)
            Dim resultado As ResultadoAutorizacion
            ' The concept's rules only add a reason line to the request. If they can't be read,
            ' authorization is still requested without that line.
            If elTipo = ModoGasto AndAlso conceptoRegistro.HasValue Then
                Try
                    Dim reglas = ClienteApi.ObtenerReglasAutorizacionConcepto(conceptoRegistro.Value)
                    If GastoDefinicion.RequiereAutorizacion(reglas.Item1, reglas.Item2, importe) Then
                        detalle = detalle & Environment.NewLine & GastoDefinicion.RazonAutorizacion(reglas.Item1, reglas.Item2, importe, conceptoNombre) & "."
                    End If
                Catch
                End Try
            End If
            resultado = MotorAutorizacionesPos.SolicitarAutorizacion(True, "Deposito/retiro de caja", detalle, Nothing, Nothing,
                                                                     "ven_caja_sesiones", sesionCaja.Id.ToString(), Nothing, Nothing,
                                                                     "MOVIMIENTO_CAJA", sesionCaja.SucursalId, False)
            ' A refused authorization leaves the form open with nothing registered.
            If Not resultado.Autorizado Then Exit Sub
            ficha = resultado.Ficha
        End If

        ' The creditor delivery is recorded as a payment to that supplier and never reaches
        ' RegistrarMovimientoManual. It closes with OK even if printing fails.
        If modo = ModoAcreedor Then
            Dim reciboId As Long
            Try
                reciboId = ClienteApi.RegistrarRetiroAlAcreedor(sesionCaja.Id, importe, Sesion.UsuarioActualID, ficha)
            Catch ex As Exception
                MessageBox.Show("No se pudo registrar la entrega: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End Try
            ' El efectivo se fue a su proveedor: se imprime el recibo.
            Try
                TicketPos.ImprimirTicket(ClienteApi.ConstruirTextoReciboCobranza(reciboId), Nothing, Nothing)
            Catch ex As Exception
                MessageBox.Show("La entrega se registro, pero no se pudo imprimir el comprobante: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
            DialogResult = DialogResult.OK : Close() : Exit Sub
        End If

        '-el movimiento se registra en el turno abierto de la caja
        Dim idMov As Long
        Try
            ' The ficha supplied by ConFicha is passed in two argument positions; keep both in
            ' step if the call changes. Employee and deductions go only when the employee panel
            ' applies (deductions only for a common loan). Recibe is empty for a deposit, and a
            ' destination repository only for a plain RETIRO that is not a voucher.
            idMov = AutorizacionDinero.ConFicha(Function(fc) ClienteApi.RegistrarMovimientoManual(
                sesionCaja.Id, elTipo, elSigno, importe, txtConcepto.Text.Trim(), Sesion.UsuarioActualID,
                conceptoRegistro, ficha,
                If(conEmpleado, empleadoId, Nothing),
                If(conEmpleado AndAlso conceptoEsPrestamo AndAlso Not conceptoEsAnticipo, CType(descuentos, Integer?), Nothing),
                valeId,
                If(modo = ModoDeposito, "", txtRecibe.Text.Trim()),
                If(modo <> ModoRetiro OrElse valeId.HasValue, Nothing, repositorioDestinoId),
                fc,
                If(modo = ModoGasto AndAlso proyectoElegido IsNot Nothing, CType(proyectoElegido.Id, Integer?), Nothing),
                fc,
                modo = ModoGasto AndAlso proyectoElegido IsNot Nothing AndAlso ampliacion))
        Catch ex As Exception
            MessageBox.Show("No se pudo registrar el movimiento: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try
        Try
            ' The movement is already stored at this point. A printing failure only warns and does
            ' not undo it.
            TicketPos.ImprimirTicketMovimientoCaja(idMov)
        Catch ex As Exception
            MessageBox.Show("El movimiento se registro correctamente, pero no se pudo imprimir el ticket: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Class ValeItem
        ''' <summary>
        ''' Wraps a voucher for the ListBox, which shows each entry through ToString.
        ''' </summary>
        Public ReadOnly Vale As ValePrestamoDTO

        Public Sub New(v As ValePrestamoDTO)
            Vale = v
        End Sub

        Public Overrides Function ToString() As String
            Return "#" & Vale.Id & "  " & Vale.Empleado & "   " & FormatoPos.MonedaConSigno(Vale.Monto) & "  (" & Vale.Descuentos & " desc.)"
        End Function
    End Class
End Class
