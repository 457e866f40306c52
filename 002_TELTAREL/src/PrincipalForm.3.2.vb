' Holds the main form's handlers for catalog windows, database administration and the cash
' register. The catalog factories each return a ready form for one fixed catalog. The database
' commands each follow the same sequence: ask the user to confirm, switch to the wait cursor, make
' one or more `ClienteApi` calls, report the outcome in a message box, and restore the cursor in
' `Finally`. The cash register entry points first check a permission. They then load the open
' sessions of `Sesion.SucursalPrincipalID` and act on how many there are: none, exactly one, or
' several, in which case a selector form picks one. `MostrarReporteBD` is the shared report
' window, and its return value tells `EjecutarVerificarEstadoBD` whether the user asked for a
' repair.
Imports System.Text
Imports System.Text.Json
Imports TELTAREL.Core

Partial Public Class PrincipalForm
    Inherits Form

    ''' <summary>
    ''' The simple catalogs below differ only in the table name given to `CatalogoSimpleForm.Para`,
    ''' always with `False` as the second argument; a new catalog of this kind follows the same
    ''' one-line pattern.
    ''' </summary>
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
    ''' <summary>
    ''' Unlike the catalogs above, modules get their own dedicated form rather than a
    ''' `CatalogoSimpleForm`.
    ''' </summary>
    Private Function NuevoCatalogoModulos() As Form
        Return New ModulosLicenciaForm()
    End Function
    ''' <summary>
    ''' Wraps a database action behind the "bdConfig" permission. When the session lacks it, a
    ''' warning is shown and the delegate is never invoked. Database actions should be passed
    ''' through here rather than called directly, or they skip this check.
    ''' </summary>
    Private Sub EjecutarAccionBD(accion As Action)
        If Not Sesion.TienePermiso("bdConfig") Then
            MessageBox.Show("No tienes permisos para acceder a: bdConfig", "Permisos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        accion.Invoke()
    End Sub
    ''' <summary>
    ''' `Item1` of the server result becomes the report text and `Item2` decides whether the repair
    ''' button is offered. A repair runs the structure update and then calls this method again, so
    ''' the loop repeats for as long as the user keeps choosing repair. The re-check runs even if
    ''' the update's own confirmation was declined. Errors from the nested calls are caught by their
    ''' own handlers.
    ''' </summary>
    Private Sub EjecutarVerificarEstadoBD()
        Try
            Dim resultado = ClienteApi.VerificarEstadoBD()
            If MostrarReporteBD("Estado de la base de datos", resultado.Item1, resultado.Item2) Then
                EjecutarActualizarEstructura()
                EjecutarVerificarEstadoBD() 'verificar de nuevo después de reparar
            End If
        Catch ex As Exception
            MessageBox.Show("Error al verificar el estado de la base de datos: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Only proceeds on an explicit Yes. `Item1` of the result lists the modules that were applied
    ''' and `Item2` the ones that were omitted.
    ''' </summary>
    Private Sub EjecutarActualizarEstructura()
        Dim resp = MessageBox.Show("Esto creara/actualizara la estructura de los modulos licenciados" &
                                    Environment.NewLine & "(ver Sistema -> Modulos y licencias)." &
                                    Environment.NewLine & "No se eliminan ni modifican datos existentes." &
                                    Environment.NewLine & Environment.NewLine & "¿Continuar?",
                                    "Actualizar estructura", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If resp <> DialogResult.Yes Then Return
        Try
            ' The wait cursor is set inside the `Try` block so that `Finally` resets it whether
            ' the call succeeds or throws; the same arrangement is used by the other admin
            ' commands.
            Cursor.Current = Cursors.WaitCursor
            Dim r = ClienteApi.ActualizarEstructuraBD()
            Dim sb As New System.Text.StringBuilder()
            sb.AppendLine("Estructura actualizada correctamente.")
            sb.AppendLine()
            ' An empty applied list is shown as "(ninguno -- solo Sistema)". For example,
            ' `{"A","B"}` renders as "Modulos aplicados: A, B".
            sb.AppendLine("Modulos aplicados: " & If(r.Item1.Count > 0, String.Join(", ", r.Item1), "(ninguno -- solo Sistema)"))
            ' The omitted-modules line appears only when something was skipped, so a clean run
            ' shows just the applied list.
            If r.Item2.Count > 0 Then
                sb.AppendLine("Modulos omitidos: " & String.Join(", ", r.Item2))
            End If
            MessageBox.Show(sb.ToString(), "Actualizar estructura", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("Error al actualizar la estructura: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    'cargar el catalogo contable basico generico on-demand (un boton, pide confirmacion, no pisa lo existente)
    Private Sub EjecutarCargarCatalogoContableBasico()
        Dim resp = MessageBox.Show("¿Deseas cargar un catalogo contable BASICO GENERICO (Caja, Bancos," & Environment.NewLine &
                                    "Clientes, Proveedores, Ventas, Costo de ventas, IVA, Gastos, etc.)?" & Environment.NewLine &
                                    Environment.NewLine &
                                    "Es solo para poder probar la plantilla de poliza de inmediato -- se" & Environment.NewLine &
                                    "puede editar o reemplazar despues desde Tesoreria -> Cuentas contables." & Environment.NewLine &
                                    "No borra ni pisa cuentas que ya hayas capturado.",
                                    "Catalogo contable de arranque", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If resp <> DialogResult.Yes Then Return
        Try
            Cursor.Current = Cursors.WaitCursor
            ' A non-Nothing return is treated as a warning text to display instead of the success
            ' message; only Nothing counts as a plain success.
            Dim aviso = ClienteApi.CargarCatalogoContableBasicoAdmin(True)
            If aviso IsNot Nothing Then
                MessageBox.Show(aviso, "Catalogo contable de arranque", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Else
                MessageBox.Show("Catalogo contable basico cargado.", "Listo", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            MessageBox.Show("Error al cargar el catalogo contable: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub
    ''' <summary>
    ''' Runs in this order: pick the backup file, ask for the target database, confirm, then call
    ''' the server. Cancelling at any step before the call returns without contacting the server.
    ''' </summary>
    Private Sub EjecutarRestaurarBD()

        Using dlg As New OpenFileDialog()
            dlg.Title = "Seleccionar archivo de respaldo"
            dlg.Filter = "Respaldos (*.sql;*.dump;*.backup)|*.sql;*.dump;*.backup|Archivo SQL (*.sql)|*.sql|Todos los archivos (*.*)|*.*"
            ' The chosen path is sent as-is to `ClienteApi.RestaurarBD`; the filter only narrows
            ' what the dialog shows.
            If dlg.ShowDialog() <> DialogResult.OK Then Return
            Dim rutaBak As String = dlg.FileName

            Dim dbDestino As String = InputBox(
            "¿En que base de datos restaurar?" & Environment.NewLine &
            "Deja en blanco para usar la BD activa del servidor." & Environment.NewLine &
            "O escribe el nombre de otra BD (se crea si no existe).",
            "Restaurar base de datos", "")
            If dbDestino Is Nothing Then Return
            ' After trimming, an empty name is sent as "" and, as the prompt and confirmation text
            ' state, means the server's active database. Any other text names the target database.
            dbDestino = dbDestino.Trim()

            ' Confirmacion obligatoria
            Dim confirm As DialogResult = MessageBox.Show(
            "Se restaurara el respaldo" &
            If(dbDestino = "", " en la BD activa del servidor",
               " en: " & dbDestino) &
            Environment.NewLine & Environment.NewLine &
            "ADVERTENCIA: Las tablas existentes seran eliminadas y reemplazadas." &
            Environment.NewLine & "¿Continuar?",
            "Confirmar restauracion",
            MessageBoxButtons.YesNo, MessageBoxIcon.Warning
        )
            If confirm <> DialogResult.Yes Then Return

            ' The cursor is set before the `Try` block, and its `Finally` restores it, so errors
            ' from the restore call leave the UI usable.
            Cursor.Current = Cursors.WaitCursor

            Try
                ' `Item1` counts executed statements and `Item2` counts statements skipped with an
                ' error. For example, (120, 3) adds an "Omitidas con error: 3" line and uses the
                ' warning icon. (120, 0) shows only the executed count with the information icon.
                Dim resultado = ClienteApi.RestaurarBD(rutaBak, dbDestino)
                Dim msg As String = "Restauracion completada." & Environment.NewLine &
                                      Environment.NewLine &
                                      "Sentencias ejecutadas: " & resultado.Item1
                If resultado.Item2 > 0 Then
                    msg &= Environment.NewLine & "Omitidas con error: " & resultado.Item2
                End If
                MessageBox.Show(msg, "Restauracion completada",
                                  MessageBoxButtons.OK,
                                  If(resultado.Item2 > 0, MessageBoxIcon.Warning, MessageBoxIcon.Information))
            Catch ex As Exception
                MessageBox.Show("Error al restaurar: " & ex.Message,
                                  "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                Cursor.Current = Cursors.Default
            End Try
        End Using

    End Sub
    ''' <summary>
    ''' Empty or whitespace-only input stops before any confirmation. Otherwise the name goes to the
    ''' server exactly as typed, and the success text tells the user the server must be restarted to
    ''' use it.
    ''' </summary>
    Private Sub EjecutarCrearBaseDatos()
        Dim nombre As String = InputBox("Nombre de la base de datos a crear:" & Environment.NewLine &
                                         "(Solo letras, numeros y guion bajo. Ej: teltarel_sucursal2)",
                                         "Crear base de datos", "teltarel_nueva")
        If String.IsNullOrWhiteSpace(nombre) Then Return
        Dim confirm = MessageBox.Show(String.Format("Se creara la base de datos: {0}", nombre) & Environment.NewLine &
                                                     "Se creara toda la estructura del sistema POS con datos minimos." & Environment.NewLine &
                                                     Environment.NewLine & "¿Continuar?",
                                                    "Crear base de datos", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If confirm <> DialogResult.Yes Then Return
        Try
            Cursor.Current = Cursors.WaitCursor
            ClienteApi.CrearBaseDatosAdmin(nombre)
            MessageBox.Show(String.Format("Base de datos '{0}' creada exitosamente.", nombre) & Environment.NewLine &
                                            Environment.NewLine & "Ahora es la base de datos activa DEL SERVIDOR." & Environment.NewLine &
                                            "Reinicia el SERVIDOR (TELTAREL.Server) para que el cambio surta efecto." & Environment.NewLine &
                                            Environment.NewLine & "Usuario inicial: admin" & Environment.NewLine &
                                            "Contraseña: admin",
                            "Base de datos creada", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception
            MessageBox.Show("Error al crear la base de datos: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Cursor.Current = Cursors.Default
        End Try

    End Sub
    ''' <summary>
    ''' Reads the server's current database name only so it can be displayed. An empty answer is
    ''' replaced by a placeholder, and that placeholder also appears in the success message when no
    ''' new database is created.
    ''' </summary>
    Private Sub EjecutarInicializarSistema()
        'opcionalmente crear una BD nueva y ponerla activa
        Dim nombresBase = ClienteApi.BaseDatosDelServidor()
        If nombresBase = "" Then nombresBase = "(no se pudo consultar el nombre)"
        Dim baseNueva As String
        Dim clave As String
        Using frm As New InicializarSistemaForm(nombresBase)
            TemaVisual.AplicarTema(frm)
            ' The new database name and master key are copied out before the `Using` block
            ' disposes the dialog. Cancelling returns before any server call.
            If frm.ShowDialog(Me) <> DialogResult.OK Then Return
            baseNueva = frm.BaseNueva
            clave = frm.ClaveMaestra
        End Using
        Try
            Cursor.Current = Cursors.WaitCursor
            ' Creation comes before initialization, and both share one `Try` block. If creating
            ' the new database throws, `InicializarSistemaAdmin` is never reached.
            If baseNueva <> "" Then
                ClienteApi.CrearBaseDatosAdmin(baseNueva)
            End If
            ClienteApi.InicializarSistemaAdmin(clave)
            MessageBox.Show("Sistema inicializado correctamente." & Environment.NewLine & Environment.NewLine &
                            "Base de datos: " & If(baseNueva <> "", baseNueva & " (nueva)", nombresBase) & Environment.NewLine &
                            "Empresa/sucursal/almacen: 1 generico (SUC1 / ALMACEN1)." & Environment.NewLine &
                            "Usuarios: admin (sin cambios), caja / caja, supervisor / super." & Environment.NewLine &
                            "Caja principal creada: mostrador con bascula, cobra y vende a credito, modo rapido, recordatorio de retiro a $10,000." &
                            Environment.NewLine & Environment.NewLine &
                            "Sigue: Herramientas > Importar RP PgAdmin.", "Listo", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("Error al inicializar el sistema: " & ex.Message, "Error",
                      MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub
    ''' <summary>
    ''' Builds a modal report window in code. It returns True only when the repair button's handler
    ''' set `corregir`. Closing through "Cerrar", the window's close box or Escape all leave it
    ''' False.
    ''' </summary>
    Private Function MostrarReporteBD(titulo As String, contenido As String, Optional mostrarBotonCorregir As Boolean = False) As Boolean
        Dim corregir = False
        Using frm As New Form()
            frm.Text = titulo
            frm.StartPosition = FormStartPosition.CenterParent
            frm.Size = New Size(700, 500)
            frm.MinimumSize = New Size(420, 300)

            Dim txt As New TextBox()
            txt.Multiline = True
            txt.ReadOnly = True
            txt.ScrollBars = ScrollBars.Vertical
            txt.Font = New Font("Consolas", 9.75F)
            txt.Dock = DockStyle.Fill
            txt.Text = contenido
            ' Keeps the caret at the top so a long report opens at its first line.
            txt.SelectionStart = 0

            Dim panelBotones As New FlowLayoutPanel()
            panelBotones.Dock = DockStyle.Bottom
            ' With right-to-left flow, the first control added ends up at the right edge. The
            ' repair button is added before "Cerrar", so it sits rightmost with "Cerrar" to its
            ' left.
            panelBotones.FlowDirection = FlowDirection.RightToLeft
            panelBotones.AutoSize = True
            panelBotones.Padding = New Padding(10)

            Dim btnCerrar As New Button()
            btnCerrar.Text = "Cerrar"
            btnCerrar.AutoSize = True
            btnCerrar.Padding = New Padding(12, 4, 12, 4)
            btnCerrar.DialogResult = DialogResult.Cancel

            If mostrarBotonCorregir Then
                Dim btnCorregir As New Button()
                btnCorregir.Text = "Corregir automaticamente (Actualizar estructura BD)..."
                btnCorregir.AutoSize = True
                btnCorregir.Padding = New Padding(12, 4, 12, 4)
                ' The lambda captures `corregir` and `frm`; setting the flag before closing is
                ' what makes the function return True after `ShowDialog`.
                AddHandler btnCorregir.Click, Sub()
                                                  corregir = True
                                                  frm.DialogResult = DialogResult.OK
                                                  frm.Close()
                                              End Sub
                panelBotones.Controls.Add(btnCorregir)
            End If
            panelBotones.Controls.Add(btnCerrar)

            ' The fill-docked text box is added before the bottom-docked panel so the panel keeps
            ' its strip and the text fills the rest. Reversing the order would let the text box
            ' cover the buttons.
            frm.Controls.Add(txt)
            frm.Controls.Add(panelBotones)
            ' Enter maps to "Cerrar", so pressing it never triggers the repair path by accident.
            frm.AcceptButton = btnCerrar

            frm.ShowDialog()
        End Using
        Return corregir
    End Function
    ''' <summary>
    ''' Opening the point of sale is delegated entirely to `SesionUI`, with this form passed as the
    ''' MDI parent.
    ''' </summary>
    Private Sub AbrirPuntoDeVenta(sender As Object, e As EventArgs)
        SesionUI.AbrirPuntoDeVentaEnMdi(Me)
    End Sub

    ''' <summary>
    ''' The same command either opens or closes a register, depending on the open sessions of the
    ''' main branch. With none, the branch must first pass `ValidarSucursalListaParaOperar` (any
    ''' non-Nothing text blocks it) before the opening form appears. With one, that session's
    ''' closing form opens directly. With several, the user picks which one to close.
    ''' </summary>
    Public Sub AbrirCaja(sender As Object, e As EventArgs)
        If Not Sesion.TienePermiso("posCaja") Then
            MessageBox.Show("No tienes permisos para acceder a: posCaja", "Permisos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim sesiones = ClienteApi.ObtenerSesionesAbiertas(Sesion.SucursalPrincipalID)
        If sesiones.Count = 0 Then
            Dim errSuc = ClienteApi.ValidarSucursalListaParaOperar(Sesion.SucursalPrincipalID)
            If errSuc IsNot Nothing Then
                MessageBox.Show(errSuc, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            Using frm As New CajaAperturaForm("")
                frm.ShowDialog(Me)
            End Using
        ElseIf sesiones.Count = 1 Then
            Using frm As New CajaCierreForm(sesiones(0), False)
                frm.ShowDialog(Me)
            End Using
        Else
            Using selector As New CajaSeleccionarSesionForm(sesiones, "Selecciona la caja a cerrar", "Cerrar esta caja")
                If selector.ShowDialog(Me) = DialogResult.OK Then
                    Using frm As New CajaCierreForm(selector.SesionSeleccionada, False)
                        frm.ShowDialog(Me)
                    End Using
                End If
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Needs an open session. With none, only a notice is shown and no form opens. With one or
    ''' several, the movement form receives the chosen session together with "RETIRO".
    ''' </summary>
    Public Sub AbrirMovimientoCaja(sender As Object, e As EventArgs)
        If Not Sesion.TienePermiso("posCajaMovimiento") Then
            MessageBox.Show("No tienes permisos para acceder a: posCajaMovimiento", "Permisos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim sesiones = ClienteApi.ObtenerSesionesAbiertas(Sesion.SucursalPrincipalID)
        If sesiones.Count = 0 Then
            MessageBox.Show("No hay ninguna caja abierta en esta sucursal. Abre una caja antes de registrar un deposito o retiro.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        ElseIf sesiones.Count = 1 Then
            Using frm As New CajaMovimientoForm(sesiones(0), "RETIRO")
                frm.ShowDialog(Me)
            End Using
        Else
            Using selector As New CajaSeleccionarSesionForm(sesiones, "Selecciona la caja", "Registrar movimiento aqui")
                If selector.ShowDialog(Me) = DialogResult.OK Then
                    Using frm As New CajaMovimientoForm(selector.SesionSeleccionada, "RETIRO")
                        frm.ShowDialog(Me)
                    End Using
                End If
            End Using
        End If
    End Sub

    ''' <summary>
    ''' An arqueo applies only to a session still open. With none, the user is pointed to Cortes de
    ''' caja, and the one-or-many selection works as in the other register commands.
    ''' </summary>
    Public Sub AbrirArqueoCaja(sender As Object, e As EventArgs)
        If Not Sesion.TienePermiso("posArqueoCaja") Then
            MessageBox.Show("No tienes permisos para acceder a: posArqueoCaja", "Permisos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim sesiones = ClienteApi.ObtenerSesionesAbiertas(Sesion.SucursalPrincipalID)
        If sesiones.Count = 0 Then
            MessageBox.Show("No hay ninguna caja abierta en esta sucursal. Un arqueo cuenta el efectivo de un turno en curso; para revisar un turno ya cerrado usa Cortes de caja.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        ElseIf sesiones.Count = 1 Then
            Using frm As New ArqueoCajaForm(sesiones(0))
                frm.ShowDialog(Me)
            End Using
        Else
            Using selector As New CajaSeleccionarSesionForm(sesiones, "Selecciona la caja", "Arquear esta caja")
                If selector.ShowDialog(Me) = DialogResult.OK Then
                    Using frm As New ArqueoCajaForm(selector.SesionSeleccionada)
                        frm.ShowDialog(Me)
                    End Using
                End If
            End Using
        End If
    End Sub

End Class
