' Part of the main form that keeps a pending-WhatsApp counter on a toolbar button and a tray icon,
' builds toolbar shortcut buttons, returns catalog windows, runs database administration actions
' and opens the cash register windows. The counter state is shared through the pendientesWhatsApp,
' botonWhatsApp and avisoWhatsApp fields, which RevisarWhatsApp reads and rewrites on each check.
' The database actions ask for confirmation, call ClienteApi, show the outcome in a message box
' and restore the wait cursor in a Finally block. EjecutarVerificarEstadoBD and MostrarReporteBD
' work as a pair: the report window returns True when the user asks for a fix, and the caller then
' updates the structure and verifies again.
Imports System.Drawing.Printing
Imports System.Text
Imports System.Text.Json
Imports TELTAREL.Core

Partial Public Class PrincipalForm
    Inherits Form

    ' Aviso de WhatsApp: icono con globo en la bandeja del sistema
    ' y boton con contador

    Private Declare Function DestroyIcon Lib "user32.dll" (ByVal hIcon As IntPtr) As Boolean

    ''' <summary>
    ''' Event-handler signature, so it can be wired to a timer or similar event. The stored count is
    ''' compared with the server count. The button is redrawn only when the count changes, and the
    ''' balloon appears only when the count grows from a non-negative stored value. Example: stored
    ''' 2, server 3 gives a balloon for 3 conversations; stored 3, server 1 only updates the button;
    ''' a negative stored value updates the button with no balloon.
    ''' </summary>
    Private Sub RevisarWhatsApp(ByVal sender As Object, ByVal e As EventArgs)
        ' Revisa el backlog de conversaciones con mensaje del cliente sin
        ' respuesta y actualiza el aviso
        Dim cantidad As Integer
        Try
            ' On any failure the method returns without touching pendientesWhatsApp, so the next
            ' call compares against the last good value and tries again.
            cantidad = ClienteApi.PendientesWhatsApp()
        Catch
            Exit Sub 'la revision vive de adorno -- si no hay red, a esperar
        End Try
        ' An unchanged count skips rebuilding the button image and tray icon.
        If cantidad = pendientesWhatsApp Then
            Exit Sub
        End If
        ' Growth must be computed before the field is overwritten on the next line, because it
        ' compares against the old value.
        Dim crecio As Boolean = pendientesWhatsApp >= 0 AndAlso cantidad > pendientesWhatsApp
        pendientesWhatsApp = cantidad
        ' The image is regenerated at 28 pixels with the count drawn in; the text shows the number
        ' only when it is above zero.
        botonWhatsApp.Image = IconosPos.IconoWhatsApp(28, cantidad)
        botonWhatsApp.Text = If(cantidad > 0, "WhatsApp (" & cantidad & ")", "WhatsApp")
        ' When the count drops to zero, the button goes back to plain "WhatsApp" and no balloon is
        ' shown.
        If crecio AndAlso cantidad > 0 Then
            Try
                ' The old icon is kept until the new one is assigned, so the tray never points at
                ' a disposed icon.
                Dim iconoPrevio As System.Drawing.Icon = avisoWhatsApp.Icon
                Using bmp As Bitmap = CType(IconosPos.IconoWhatsApp(32, cantidad), Bitmap)
                    Dim hIcon As IntPtr = bmp.GetHicon()
                    Try
                        ' Icon.FromHandle does not own the native handle, so Clone makes an
                        ' independent icon before the handle is destroyed in the Finally block.
                        avisoWhatsApp.Icon = CType(System.Drawing.Icon.FromHandle(hIcon).Clone(), System.Drawing.Icon)
                    Finally
                        ' Without user32 (Mono) this throws; the icon is still set and shown.
                        Try
                            DestroyIcon(hIcon)
                        Catch
                        End Try
                    End Try
                End Using
                ' Disposing the replaced icon stops one icon from piling up on every increase.
                If iconoPrevio IsNot Nothing Then iconoPrevio.Dispose()
                ' The tray icon must be visible before ShowBalloonTip can show anything.
                avisoWhatsApp.Visible = True
                avisoWhatsApp.BalloonTipTitle = "WhatsApp"
                avisoWhatsApp.BalloonTipText = If(cantidad = 1,
                    "Tienes 1 conversacion esperando respuesta.",
                    "Tienes " & cantidad & " conversaciones esperando respuesta.")
                ' The balloon asks for 8000 ms; the empty Catch around this block means any tray
                ' failure leaves the already updated button as the only visible change.
                avisoWhatsApp.ShowBalloonTip(8000)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Overload for parameterless actions: the Click handler drops sender and arguments and calls
    ''' the Action. Its styling is repeated in the EventHandler overload, so a visual change has to
    ''' be made in both.
    ''' </summary>
    Private Function CrearAcceso(ByVal texto As String, ByVal accion As Action) As ToolStripButton

        Dim boton As New ToolStripButton With {.Text = texto}
        boton.Image = IconosPos.CrearIconoTexto(texto, 26)
        boton.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText
        boton.TextImageRelation = TextImageRelation.ImageAboveText
        boton.ForeColor = Color.White
        boton.AutoSize = True
        AddHandler boton.Click, Sub(s, ee) accion()
        Return boton
    End Function

    ''' <summary>
    ''' Overload that attaches an existing EventHandler directly, so the handler receives the button
    ''' as sender.
    ''' </summary>
    Private Function CrearAcceso(ByVal texto As String, ByVal manejador As EventHandler) As ToolStripButton
        Dim boton As New ToolStripButton With {.Text = texto}
        boton.Image = IconosPos.CrearIconoTexto(texto, 26)
        boton.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText
        boton.TextImageRelation = TextImageRelation.ImageAboveText
        boton.ForeColor = Color.White
        boton.AutoSize = True
        AddHandler boton.Click, manejador
        Return boton
    End Function


    'Catálogo de tipos de producto
    Private Function NuevoCatalogoTiposProducto() As Form
        ' Each catalog factory like this one returns a new, unshown window from
        ' CatalogoSimpleForm.Para, keyed by a table name and the same False flag; the caller
        ' decides how to display it.
        Return CatalogoSimpleForm.Para("cat_tipos_producto", False)
    End Function


    'Catálogo de unidades
    Private Function NuevoCatalogoUnidades() As Form
        Return CatalogoSimpleForm.Para("cat_unidades_medida", False)
    End Function

    Private Function NuevoCatalogoGruposArticulos() As Form
        Return CatalogoSimpleForm.Para("cat_grupos_articulo", False)
    End Function

    'Catálogo de marcas
    Private Function NuevoCatalogoMarcas() As Form
        Return CatalogoSimpleForm.Para("cat_marcas", False)
    End Function


    Private Function NuevoCatalogoImpuestos() As Form
        Return CatalogoSimpleForm.Para("cat_impuestos", False)
    End Function

    'Catalogo de monedas
    Private Function NuevoCatalogoMonedas() As Form
        Return CatalogoSimpleForm.Para("sis_monedas", False)
    End Function

    Private Function NuevoCatalogoListasPrecios() As Form
        Return CatalogoSimpleForm.Para("cat_listas_precios", False)
    End Function

    Private Function NuevoCatalogoZonas() As Form
        Return CatalogoSimpleForm.Para("cat_zonas", False)
    End Function

    Private Function NuevoCatalogoGruposClientes() As Form
        Return CatalogoSimpleForm.Para("cat_grupos_clientes", False)
    End Function

    Private Function NuevoCatalogoGruposProveedores() As Form
        Return CatalogoSimpleForm.Para("cat_grupos_proveedores", False)
    End Function

    Private Function NuevoCatalogoConceptosCobranza() As Form
        Return CatalogoSimpleForm.Para("cat_conceptos_cobranza", False)
    End Function


    Private Function NuevoCatalogoVendedores() As Form
        Return CatalogoSimpleForm.Para("cat_vendedores", False)
    End Function

    Private Function NuevoCatalogoFormasPago() As Form
        Return CatalogoSimpleForm.Para("cat_formas_pago", False)
    End Function

    'Catálogo de módulos licenciados
    Private Function NuevoCatalogoModulos() As Form
        ' Licensed modules use their own form instead of the generic catalog window.
        Return New ModulosLicenciaForm()
    End Function

    ''' <summary>
    ''' Gate for database tools. Without the bdConfig permission a warning is shown and the action
    ''' never runs. The action is invoked with no Try, so its exceptions reach whoever called this
    ''' method.
    ''' </summary>
    Private Sub EjecutarAccionBD(ByVal accion As Action)
        If Not Sesion.TienePermiso("bdConfig") Then
            MessageBox.Show("No tienes permisos para acceder a: bdConfig", "Permisos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        accion.Invoke()
    End Sub

    Private Sub EjecutarVerificarEstadoBD()
        Try
            ' Item1 is the report text. Item2 is passed as the third argument of MostrarReporteBD,
            ' so it decides whether the automatic fix button appears.
            Dim resultado = ClienteApi.VerificarEstadoBD()
            If MostrarReporteBD("Estado de la base de datos", resultado.Item1, resultado.Item2) Then
                ' El usuario pulso "Corregir automaticamente" -> actualizar la
                ' estructura (aditivo) y re-verificar para que vea el resultado
                EjecutarActualizarEstructura()
                ' Recursive re-check so the user sees the result of the update. Each further click
                ' on the fix button repeats the cycle, and each cycle asks for confirmation again.
                ' Declining that confirmation still leads to one more verification.
                EjecutarVerificarEstadoBD()
            End If
        Catch ex As Exception
            MessageBox.Show("Error al verificar el estado de la base de datos: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' Actualizar estructura: agrega los objetos SQL faltantes SOLO de los
    ' modulos licenciados. Es aditivo, no destruye datos.
    Private Sub EjecutarActualizarEstructura()
        Dim pregunta As String = "Esto creara/actualizara la estructura de los modulos licenciados" & Environment.NewLine &
                                 "(ver Sistema -> Modulos y licencias)." & Environment.NewLine &
                                 "No se eliminan ni modifican datos existentes." & Environment.NewLine & Environment.NewLine &
                                 "¿Continuar?"
        ' Any answer other than Yes, including closing the box, cancels before the server is
        ' called.
        If MessageBox.Show(pregunta, "Actualizar estructura", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Exit Sub
        End If

        Try
            ' The wait cursor is reset in Finally, so an exception from the server call does not
            ' leave it stuck.
            Cursor.Current = Cursors.WaitCursor
            Dim resultado = ClienteApi.ActualizarEstructuraBD()
            Dim mensaje As New StringBuilder
            mensaje.AppendLine("Estructura actualizada correctamente.")
            mensaje.AppendLine()
            ' Item1 lists the applied modules and Item2 the omitted ones. Example: Item1 {Ventas,
            ' Inventario} and empty Item2 give "Modulos aplicados: Ventas, Inventario" and no
            ' omitted line; an empty Item1 shows the "solo Sistema" note.
            mensaje.AppendLine("Modulos aplicados: " & If(resultado.Item1.Count > 0, String.Join(", ", resultado.Item1), "(ninguno -- solo Sistema)"))
            If resultado.Item2.Count > 0 Then
                mensaje.AppendLine("Modulos omitidos: " & String.Join(", ", resultado.Item2))
            End If
            MessageBox.Show(mensaje.ToString(), "Actualizar estructura", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("Error al actualizar la estructura: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    ' Catalogo contable GENERICO basico: solo como arranque para poder
    ' probar la plantilla de poliza -- se puede editar o reemplazar
    ' despues desde Tesoreria -> Cuentas contables.
    Private Sub EjecutarCargarCatalogoContableBasico()
        Dim pregunta As String = "¿Deseas cargar un catalogo contable BASICO GENERICO (Caja, Bancos," & Environment.NewLine &
                                   "Clientes, Proveedores, Ventas, Costo de ventas, IVA, Gastos, etc.)?" & Environment.NewLine & Environment.NewLine &
                                   "Es solo para poder probar la plantilla de poliza de inmediato -- se" & Environment.NewLine &
                                   "puede editar o reemplazar despues desde Tesoreria -> Cuentas contables." & Environment.NewLine &
                                   "No borra ni pisa cuentas que ya hayas capturado."

        If MessageBox.Show(pregunta, "Catalogo contable de arranque", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Exit Sub
        End If

        Try
            Cursor.Current = Cursors.WaitCursor
            ' A Nothing return means the load succeeded; any text returned is shown as a warning
            ' instead of the success message.
            Dim aviso = ClienteApi.CargarCatalogoContableBasicoAdmin(True)
            If aviso Is Nothing Then
                MessageBox.Show("Catalogo contable basico cargado.", "Listo", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show(aviso, "Catalogo contable de arranque", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        Catch ex As Exception
            MessageBox.Show("Error al cargar el catalogo contable: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Restore flow: pick a file, choose the target database, confirm the destructive warning, then
    ''' send the file to the server. Cancelling at any step before the server call returns without
    ''' side effects.
    ''' </summary>
    Private Sub EjecutarRestaurarBD()
        Using dlg As New OpenFileDialog()
            dlg.Title = "Seleccionar archivo de respaldo"
            dlg.Filter = "Respaldos (*.sql;*.dump;*.backup)|*.sql;*.dump;*.backup|Archivo SQL (*.sql)|*.sql|Todos los archivos (*.*)|*.*"
            If dlg.ShowDialog() <> DialogResult.OK Then Exit Sub

            Dim archivo As String = dlg.FileName

            ' Mostrar dialogo para seleccionar la base de datos
            Dim dbNombre As String = InputBox("¿En que base de datos restaurar?" & Environment.NewLine &
                                               "Deja en blanco para usar la BD activa del servidor." & Environment.NewLine &
                                               "O escribe el nombre de otra BD (se crea si no existe).",
                                               "Restaurar base de datos", "")
            If dbNombre Is Nothing Then Exit Sub
            ' Trimming makes a name of only spaces count as blank, which targets the active
            ' database. Example: " sucursal2 " becomes "sucursal2" and the warning reads "en:
            ' sucursal2".
            dbNombre = dbNombre.Trim()

            Dim destino As String = If(dbNombre <> "", "en: " & dbNombre, "en la BD activa del servidor")

            Dim respuesta = MessageBox.Show(
                "Se restaurara el respaldo " & destino & Environment.NewLine &
                Environment.NewLine &
                "ADVERTENCIA: Las tablas existentes seran eliminadas y reemplazadas." & Environment.NewLine &
                "¿Continuar?",
                "Confirmar restauracion", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)

            If respuesta <> DialogResult.Yes Then Exit Sub

            ' The cursor is set before the Try, and the Finally resets it whether the restore
            ' succeeds or throws.
            Cursor.Current = Cursors.WaitCursor
            Try
                ' Item1 counts executed statements and Item2 counts statements skipped with
                ' errors. Any skipped statement turns the final message icon into a warning,
                ' although the title still reports completion.
                Dim resultado = ClienteApi.RestaurarBD(archivo, dbNombre)
                Dim msg As String = "Restauracion completada." & Environment.NewLine & Environment.NewLine &
                            "Sentencias ejecutadas: " & resultado.Item1
                If resultado.Item2 > 0 Then
                    msg &= Environment.NewLine & "Omitidas con error: " & resultado.Item2
                End If
                MessageBox.Show(msg, "Restauracion completada",
                                MessageBoxButtons.OK,
                                If(resultado.Item2 > 0, MessageBoxIcon.Warning, MessageBoxIcon.Information))
            Catch ex As Exception
                MessageBox.Show("Error al restaurar: " & ex.Message, "Error",
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                Cursor.Current = Cursors.Default
            End Try
        End Using
    End Sub

    Private Sub EjecutarCrearBaseDatos()
        Dim nombre As String = InputBox("Nombre de la base de datos a crear:" & Environment.NewLine &
                                         "(Solo letras, numeros y guion bajo. Ej: teltarel_sucursal2)",
                                         "Crear base de datos", "teltarel_nueva")

        ' Blank or all-space input stops here. Otherwise the text is sent as typed: the allowed
        ' characters named in the prompt are not checked in this method.
        If String.IsNullOrWhiteSpace(nombre) Then Exit Sub

        Dim confirmar As DialogResult = MessageBox.Show(
            $"Se creara la base de datos: {nombre}" & Environment.NewLine &
            "Se creara toda la estructura del sistema POS con datos minimos." & Environment.NewLine &
            Environment.NewLine &
            "¿Continuar?",
            "Crear base de datos", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

        If confirmar <> DialogResult.Yes Then Exit Sub

        Try
            Cursor.Current = Cursors.WaitCursor
            ClienteApi.CrearBaseDatosAdmin(nombre)
            ' The success text tells the user that the new database became the server's active one
            ' and that the server must be restarted before the change applies.
            MessageBox.Show($"Base de datos '{nombre}' creada exitosamente." & Environment.NewLine &
                            Environment.NewLine &
                            "Ahora es la base de datos activa DEL SERVIDOR." & Environment.NewLine &
                            "Reinicia el SERVIDOR (TELTAREL.Server) para que el cambio surta efecto." & Environment.NewLine &
                            Environment.NewLine &
                            "Usuario inicial: admin" & Environment.NewLine &
                            "Contraseña: admin",
                            "Base de datos creada", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("Error al crear la base de datos: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    ' Herramientas -> Inicializar sistema: opcionalmente crea una BD nueva
    ' y despues inicializa el sistema en el servidor con la clave maestra.
    Private Sub EjecutarInicializarSistema()
        ' The name is only for display in the dialog and the final message. An empty reply is
        ' replaced by a readable placeholder.
        Dim baseActual As String = ClienteApi.BaseDatosDelServidor()
        If baseActual = "" Then
            baseActual = "(no se pudo consultar el nombre)"
        End If
        Dim baseNueva As String
        Dim codigoAdmin As String
        Using f As New InicializarSistemaForm(baseActual)
            TemaVisual.AplicarTema(f)
            ' The new database name and master key are copied out before End Using disposes the
            ' dialog.
            If f.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            baseNueva = f.BaseNueva
            codigoAdmin = f.ClaveMaestra
        End Using

        Try
            Cursor.Current = Cursors.WaitCursor
            ' The database is created first and initialization runs second. If creation throws,
            ' the Catch is reached and initialization is skipped.
            If baseNueva <> "" Then
                ClienteApi.CrearBaseDatosAdmin(baseNueva)
            End If
            ClienteApi.InicializarSistemaAdmin(codigoAdmin)
            ' The summary names the new database when one was created, otherwise the server's
            ' current one.
            MessageBox.Show("Sistema inicializado correctamente." & Environment.NewLine &
                            Environment.NewLine &
                            "Base de datos: " & If(baseNueva <> "", baseNueva & " (nueva)", baseActual) & Environment.NewLine &
                            "Empresa/sucursal/almacen: 1 generico (SUC1 / ALMACEN1)." & Environment.NewLine &
                            "Usuarios: admin (sin cambios), caja / caja, supervisor / super." & Environment.NewLine &
                            "Caja principal creada: mostrador con bascula, cobra y vende a credito, modo rapido, recordatorio de retiro a $10,000." & Environment.NewLine &
                            Environment.NewLine &
                            "Sigue: Herramientas > Importar RP PgAdmin.",
                            "Listo", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("Error al inicializar el sistema: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    ' Muestra el contenido de la verificacion de estado de la BD en una ventana
    ' con texto seleccionable/copiable. Si mostrarBotonCorregir viene en True,
    ' agrega un boton que le deja arreglar los problemas automaticamente (crear
    ' tablas/columnas/funcion/vistas faltantes, sin tocar datos existentes).
    ' Devuelve True si el usuario pidio corregir -- quien llama
    ' (EjecutarVerificarEstadoBD) ejecuta entonces la actualizacion y vuelve a verificar.
    Private Function MostrarReporteBD(ByVal titulo As String, ByVal contenido As String, Optional ByVal mostrarBotonCorregir As Boolean = False) As Boolean
        ' The flag is captured by the click lambda below. It stays False unless the fix button is
        ' pressed, so closing with Cerrar, Esc or the window box returns False.
        Dim corregir As Boolean = False

        Using ventana As New Form
            ventana.Text = titulo
            ventana.StartPosition = FormStartPosition.CenterParent
            ventana.Size = New Size(700, 500)
            ventana.MinimumSize = New Size(420, 300)

            Dim cajaTexto As New TextBox
            cajaTexto.Multiline = True
            cajaTexto.ReadOnly = True
            cajaTexto.ScrollBars = ScrollBars.Vertical
            cajaTexto.Font = New Font("Consolas", 9.75F)
            cajaTexto.Dock = DockStyle.Fill
            cajaTexto.Text = contenido
            cajaTexto.SelectionStart = 0

            Dim panel As New FlowLayoutPanel
            panel.Dock = DockStyle.Bottom
            ' With right-to-left flow the first control added sits rightmost, so the fix button,
            ' added before Cerrar, appears to its right.
            panel.FlowDirection = FlowDirection.RightToLeft
            panel.AutoSize = True
            panel.Padding = New Padding(10)

            Dim botonCerrar As New Button
            botonCerrar.Text = "Cerrar"
            botonCerrar.AutoSize = True
            botonCerrar.Padding = New Padding(12, 4, 12, 4)
            ' A Cancel DialogResult lets this button close the modal window with no handler of its
            ' own.
            botonCerrar.DialogResult = DialogResult.Cancel

            If mostrarBotonCorregir Then
                Dim botonCorregir As New Button
                botonCorregir.Text = "Corregir automaticamente (Actualizar estructura BD)..."
                botonCorregir.AutoSize = True
                botonCorregir.Padding = New Padding(12, 4, 12, 4)

                ' The flag is set before Close, so the value returned after ShowDialog already
                ' reflects the click.
                AddHandler botonCorregir.Click, Sub()
                                                    corregir = True
                                                    ventana.Close()
                                                End Sub

                panel.Controls.Add(botonCorregir)
            End If

            panel.Controls.Add(botonCerrar)

            ' The Fill text box is added before the bottom panel. The panel therefore docks first
            ' and the text box takes the space that is left.
            ventana.Controls.Add(cajaTexto)
            ventana.Controls.Add(panel)
            ' Enter triggers Cerrar, so pressing Enter never starts the automatic fix.
            ventana.AcceptButton = botonCerrar
            ventana.ShowDialog()
        End Using

        Return corregir
    End Function

    '------------------------------------------------------------------------------------------------------------------------------
    'Se abre la ventana de punto de venta
    Private Sub AbrirPuntoDeVenta(ByVal sender As Object, ByVal e As EventArgs)
        ' The point-of-sale window is opened as an MDI child of this form by SesionUI.
        SesionUI.AbrirPuntoDeVentaEnMdi(Me)
    End Sub

    Public Sub AbrirCaja(ByVal sender As Object, ByVal e As EventArgs)
        ' Sin sesion abierta se abre la apertura; si hay una, la captura
        ' de cierre (y con varias se elige cual). Solo se consideran las
        ' cajas de la sucursal principal de la sesion.
        If Not Sesion.TienePermiso("posCaja") Then
            MessageBox.Show("No tienes permisos para acceder a: posCaja", "Permisos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' Only sessions of the session's principal branch are returned; the list count picks the
        ' opening, direct-closing or selection path below.
        Dim sesionesAbiertas As List(Of CajaSesionDTO) = ClienteApi.ObtenerSesionesAbiertas(Sesion.SucursalPrincipalID)

        ' Sin caja abierta: se valida que la sucursal este lista para operar
        If sesionesAbiertas.Count = 0 Then
            ' A Nothing result means the branch can operate; any text is the reason shown to the
            ' user, and no opening form is shown.
            Dim bloqueoOperacion As String = ClienteApi.ValidarSucursalListaParaOperar(Sesion.SucursalPrincipalID)
            If bloqueoOperacion IsNot Nothing Then
                MessageBox.Show(bloqueoOperacion, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
            ' The opening form gets an empty string argument; it is shown modally and disposed
            ' when it closes.
            Using formApertura As New CajaAperturaForm("")
                formApertura.ShowDialog(Me)
            End Using
            Exit Sub
        End If

        ' With exactly one open session, closing goes straight to it without asking which.
        If sesionesAbiertas.Count = 1 Then
            Using formCierre As New CajaCierreForm(sesionesAbiertas(0), False)
                formCierre.ShowDialog(Me)
            End Using
            Exit Sub
        End If

        ' With several open sessions the user chooses one. Cancelling the selector closes nothing.
        Using selector As New CajaSeleccionarSesionForm(sesionesAbiertas, "Selecciona la caja a cerrar", "Cerrar esta caja")
            If selector.ShowDialog(Me) = DialogResult.OK Then
                Using formCierre As New CajaCierreForm(selector.SesionSeleccionada, False)
                    formCierre.ShowDialog(Me)
                End Using
            End If
        End Using
    End Sub

    Public Sub AbrirMovimientoCaja(ByVal sender As Object, ByVal e As EventArgs)
        ' Registra un deposito o retiro de efectivo en la caja abierta
        If Not Sesion.TienePermiso("posCajaMovimiento") Then
            MessageBox.Show("No tienes permisos para acceder a: posCajaMovimiento", "Permisos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' Same branch filter as AbrirCaja, so movements can only target a register of the
        ' principal branch.
        Dim sesionesAbiertas As List(Of CajaSesionDTO) = ClienteApi.ObtenerSesionesAbiertas(Sesion.SucursalPrincipalID)

        ' Unlike AbrirCaja, no open session is an error here; no opening is offered.
        If sesionesAbiertas.Count = 0 Then
            MessageBox.Show("No hay ninguna caja abierta en esta sucursal. Abre una caja antes de registrar un deposito o retiro.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        If sesionesAbiertas.Count = 1 Then
            ' The movement form receives "RETIRO" as its initial movement type for both the
            ' single-session and selected-session paths.
            Using formMovimiento As New CajaMovimientoForm(sesionesAbiertas(0), "RETIRO")
                formMovimiento.ShowDialog(Me)
            End Using
            Exit Sub
        End If

        Using selector As New CajaSeleccionarSesionForm(sesionesAbiertas, "Selecciona la caja", "Registrar movimiento aqui")
            If selector.ShowDialog(Me) = DialogResult.OK Then
                Using formMovimiento As New CajaMovimientoForm(selector.SesionSeleccionada, "RETIRO")
                    formMovimiento.ShowDialog(Me)
                End Using
            End If
        End Using
    End Sub

    Public Sub AbrirArqueoCaja(ByVal sender As Object, ByVal e As EventArgs)
        ' The cash count window is opened by ArqueoCajaForm with this form as owner; no permission
        ' check is made in this method.
        ArqueoCajaForm.Abrir(Me)
    End Sub

End Class
