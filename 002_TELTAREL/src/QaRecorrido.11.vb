' Drives scripted walkthroughs of the point-of-sale screens. Small holder classes each keep a
' target form or control together with shared state. They expose parameterless methods or
' predicates that open screens, click buttons or call form methods by name through the Invocar,
' Pulsar and Marcar delegates. Each holder's constructor copies only selected fields from another
' instance, so any field it skips, usually the link to shared state, must be set by the caller
' before use. RecorridoRecalculo and RecorridoPreciosRango expose Vigilar with the EventHandler
' shape, so each pass of a repeating event counts ticks and fires captures, text entry and clicks
' on exact counts, while RegistrarVerificacion tallies failures in Fallas.
Partial Public Module QaRecorrido

    Partial Friend NotInheritable Class EstadoVideoCaja

        ''' <summary>
        ''' Calls a method by name on a target. The arguments are the target object, the method name
        ''' and the argument array.
        ''' </summary>
        Public Invocar As Action(Of Object, String, Object())
        ''' <summary>
        ''' Owning shell form. It is passed as the target to Invocar and as the owner of the
        ''' configuration dialogs opened below.
        ''' </summary>
        Public Caja As CajeroShellForm

        Friend Sub MostrarExistencias()
            ' The arguments 0 and "" are passed unchanged to AbrirDesdeCaja. AbrirExistencias
            ' makes the identical call.
            ExistenciasGrupoForm.AbrirDesdeCaja(Caja, 0, "")
        End Sub

        Friend Sub AbrirTraspasos()
            TraspasosCajaForm.Abrir(Caja, False)
        End Sub

        Friend Sub AbrirDeposito()
            ' Passes Nothing and EventArgs.Empty so the call matches a (sender, e) event-handler
            ' signature on the shell.
            Invocar.Invoke(Caja, "DepositoRetiro", New Object() {Nothing, EventArgs.Empty})
        End Sub

        Friend Sub AbrirMerma()
            Invocar.Invoke(Caja, "RegistrarMerma", New Object() {Nothing, EventArgs.Empty})
        End Sub

        Friend Sub AbrirCierre()
            Invocar.Invoke(Caja, "CerrarCaja", New Object() {Nothing, EventArgs.Empty})
        End Sub

        Friend Sub AbrirCxc()
            ' An empty argument array is passed, so the call matches a parameterless method on the
            ' shell rather than an event handler.
            Invocar.Invoke(Caja, "AbrirCobros", Array.Empty(Of Object)())
        End Sub

        Friend Sub AbrirCxp()
            Invocar.Invoke(Caja, "AbrirPagoProveedores", Array.Empty(Of Object)())
        End Sub

        Friend Sub AbrirGasto()
            ' Goes through the same DepositoRetiro handler, with the same arguments, as
            ' AbrirDeposito.
            Invocar.Invoke(Caja, "DepositoRetiro", New Object() {Nothing, EventArgs.Empty})
        End Sub

        Friend Sub AbrirCompra()
            Invocar.Invoke(Caja, "AbrirCompras", Array.Empty(Of Object)())
        End Sub

        Friend Sub AbrirPrecios()
            Invocar.Invoke(Caja, "AbrirPrecios", Array.Empty(Of Object)())
        End Sub

        Friend Sub AbrirExistencias()
            ExistenciasGrupoForm.AbrirDesdeCaja(Caja, 0, "")
        End Sub

        Friend Sub AbrirSobrantes()
            ' Goes through the same RegistrarMerma handler as AbrirMerma.
            Invocar.Invoke(Caja, "RegistrarMerma", New Object() {Nothing, EventArgs.Empty})
        End Sub

        Friend Sub AbrirBascula()
            ' ShowDialog blocks until the dialog closes, with Caja as its owner. The Using block
            ' then disposes the form.
            Using pantalla As New BasculaConfigForm()
                pantalla.ShowDialog(Caja)
            End Using
        End Sub

        Friend Sub AbrirImpresora()
            Using pantalla As New ImpresoraConfigForm()
                pantalla.ShowDialog(Caja)
            End Using
        End Sub

        Friend Sub ActualizarBase()
            ' Hands the shell to RevisarAPeticion, which checks for an update on request.
            ActualizacionDisponibleForm.RevisarAPeticion(Caja)
        End Sub
    End Class

    ''' <summary>
    ''' Pairs a form under test with the shared EstadoVideoCaja. Each method sends one action to
    ''' Forma, either through Estado.Invocar with an explicit argument array or through
    ''' Estado.Pulsar with just a name.
    ''' </summary>
    Friend NotInheritable Class EstadoVentana

        ''' <summary>
        ''' Form that every action targets. It is the only field the copy constructor carries over.
        ''' </summary>
        Public Forma As Form
        Public Estado As EstadoVideoCaja

        ''' <summary>
        ''' Only Forma is copied. Estado must be assigned before any member that goes through it is
        ''' called.
        ''' </summary>
        Public Sub New(origen As EstadoVentana)
            If origen IsNot Nothing Then
                Forma = origen.Forma
            End If
        End Sub

        Friend Sub ClicAutorizar()
            ' CampoQa looks up the btnAutorizar control on Forma as a Button. PerformClick then
            ' raises its Click event as if the user had pressed it.
            CampoQa(Of Button)(Forma, "btnAutorizar").PerformClick()
        End Sub

        Friend Sub Aceptar()
            ' Sends (Nothing, EventArgs.Empty) to match an event-handler signature. Aceptar2
            ' through Aceptar5 make the same call.
            Estado.Invocar.Invoke(Forma, "Aceptar", New Object() {Nothing, EventArgs.Empty})
        End Sub

        Friend Sub ClicContinuar()
            CampoQa(Of Button)(Forma, "btnContinuar").PerformClick()
        End Sub

        Friend Sub Aceptar2()
            Estado.Invocar.Invoke(Forma, "Aceptar", New Object() {Nothing, EventArgs.Empty})
        End Sub

        Friend Sub Aceptar3()
            Estado.Invocar.Invoke(Forma, "Aceptar", New Object() {Nothing, EventArgs.Empty})
        End Sub

        Friend Sub Aceptar4()
            Estado.Invocar.Invoke(Forma, "Aceptar", New Object() {Nothing, EventArgs.Empty})
        End Sub

        Friend Sub Registrar()
            Estado.Invocar.Invoke(Forma, "Registrar", New Object() {Nothing, EventArgs.Empty})
        End Sub

        Friend Sub Seleccionar()
            ' Pulsar takes only the target and a name, with no argument array.
            Estado.Pulsar.Invoke(Forma, "Seleccionar")
        End Sub

        Friend Sub Seleccionar2()
            Estado.Pulsar.Invoke(Forma, "Seleccionar")
        End Sub

        Friend Sub AgregarRenglon()
            Estado.Pulsar.Invoke(Forma, "AgregarRenglon")
        End Sub

        Friend Sub Guardar()
            Estado.Pulsar.Invoke(Forma, "Guardar")
        End Sub

        Friend Sub BuscarSolicitud()
            Estado.Pulsar.Invoke(Forma, "BuscarSolicitud")
        End Sub

        Friend Sub Guardar2()
            Estado.Pulsar.Invoke(Forma, "Guardar")
        End Sub

        Friend Sub BuscarSurtido()
            Estado.Pulsar.Invoke(Forma, "BuscarSurtido")
        End Sub

        Friend Sub Guardar3()
            Estado.Pulsar.Invoke(Forma, "Guardar")
        End Sub

        Friend Sub Seleccionar3()
            Estado.Pulsar.Invoke(Forma, "Seleccionar")
        End Sub

        Friend Sub Seleccionar4()
            Estado.Pulsar.Invoke(Forma, "Seleccionar")
        End Sub

        Friend Sub Guardar4()
            ' Uses an empty argument array, unlike Guardar5, which passes event-handler arguments,
            ' so each one reaches a Guardar with a different parameter list.
            Estado.Invocar.Invoke(Forma, "Guardar", Array.Empty(Of Object)())
        End Sub

        Friend Sub TocarArticulo()
            ' Touches article Articulo with a quantity argument of 0D. The literal is Decimal, so it
            ' must not become an Integer.
            Estado.Invocar.Invoke(Forma, "TocarArticulo", New Object() {Estado.Articulo, 0D})
        End Sub

        Friend Sub Registrar2()
            ' The empty argument array selects a parameterless Registrar, whereas Registrar and
            ' Registrar3 pass (Nothing, EventArgs.Empty).
            Estado.Invocar.Invoke(Forma, "Registrar", Array.Empty(Of Object)())
        End Sub

        Friend Sub Registrar3()
            Estado.Invocar.Invoke(Forma, "Registrar", New Object() {Nothing, EventArgs.Empty})
        End Sub

        Friend Sub Guardar5()
            Estado.Invocar.Invoke(Forma, "Guardar", New Object() {Nothing, EventArgs.Empty})
        End Sub

        Friend Sub Aceptar5()
            Estado.Invocar.Invoke(Forma, "Aceptar", New Object() {Nothing, EventArgs.Empty})
        End Sub
    End Class

    ''' <summary>
    ''' Finds a button by the start of its caption and keeps the match in Boton so Clic can press it
    ''' later.
    ''' </summary>
    Friend NotInheritable Class BotonPorTexto

        Public Prefijo As String
        Public Boton As Button

        Public Sub New(origen As BotonPorTexto)
            If origen IsNot Nothing Then
                Prefijo = origen.Prefijo
                Boton = origen.Boton
            End If
        End Sub

        Friend Function Coincide(x As Button) As Boolean
            ' Prefix match ignores case. An empty Prefijo matches every visible button.
            Return x.Visible AndAlso x.Text.StartsWith(Prefijo, StringComparison.OrdinalIgnoreCase)
        End Function

        Friend Sub Clic()
            ' Boton must have been assigned, for example from a button that passed Coincide,
            ' before Clic runs.
            Boton.PerformClick()
        End Sub
    End Class

    ''' <summary>
    ''' Holds one button so that its click can be passed around as a parameterless method.
    ''' </summary>
    Friend NotInheritable Class ClicBoton

        Public Boton As Button

        Public Sub New(origen As ClicBoton)
            If origen IsNot Nothing Then
                Boton = origen.Boton
            End If
        End Sub

        Friend Sub Clic()
            Boton.PerformClick()
        End Sub
    End Class

    ''' <summary>
    ''' Holds a sale form and the shared state needed to send it Cobrar.
    ''' </summary>
    Friend NotInheritable Class EstadoKit

        Public Venta As VentaForm
        Public Estado As EstadoVideoCaja
        Public nnu As Action

        ''' <summary>
        ''' Only Venta is copied. Estado must be assigned before Cobrar is called.
        ''' </summary>
        Public Sub New(origen As EstadoKit)
            If origen IsNot Nothing Then
                Venta = origen.Venta
            End If
        End Sub

        Friend Sub Cobrar()
            ' Calls the sale form's Cobrar with event-handler arguments, as if the charge button
            ' had been pressed.
            Estado.Invocar.Invoke(Venta, "Cobrar", New Object() {Nothing, EventArgs.Empty})
        End Sub
    End Class

    Friend NotInheritable Class EstadoVenta

        ''' <summary>
        ''' Sale form under inspection. It is the only field the copy constructor carries over, so
        ''' Estado must be set before Confirmar or Cobrar is called.
        ''' </summary>
        Public Venta As VentaForm
        Public Estado As EstadoVideoCaja

        Public Sub New(origen As EstadoVenta)
            If origen IsNot Nothing Then
                Venta = origen.Venta
            End If
        End Sub

        Friend Sub Preparar()
            ' Confirmar measures against the client width at the moment it runs, so the window
            ' state at that point sets the limit it checks.
            Venta.WindowState = FormWindowState.Maximized
        End Sub

        ''' <summary>
        ''' Runs two layout checks and labels both with momento. The first counts RevisarContenedor
        ''' findings that start with EMPALME as overlaps. The second flags direct children of Venta
        ''' that extend past the right edge. Each check passes when its list is empty, and on
        ''' failure the message lists the findings joined by " | ".
        ''' </summary>
        Friend Sub Confirmar(momento As String)
            Dim limite As LimiteDerecho = Nothing
            ' Built from Nothing, so Ancho stays 0 until the client width is assigned below. That
            ' assignment must come before the query runs.
            limite = New LimiteDerecho(limite)
            Dim hallazgos As New List(Of String)
            ' RevisarContenedor fills hallazgos from Venta, starting with the prefix "". Only
            ' entries that start with EMPALME are used below.
            RevisarContenedor(Venta, "", hallazgos)
            Dim se_encima As List(Of String) = hallazgos.Where(Function(h) h.StartsWith("EMPALME")).ToList()
            Estado.Verificar.Invoke(se_encima.Count = 0, "nada se encima " & momento & If(se_encima.Count > 0, ": " & String.Join(" | ", se_encima), ""))
            limite.Ancho = Venta.ClientSize.Width
            ' Only the direct children in Venta.Controls are tested, not nested controls. The
            ' methods of limite are passed to LINQ as method groups, so they read the Ancho just
            ' assigned.
            Dim se_sale As List(Of String) = Venta.Controls.Cast(Of Control)().Where(AddressOf limite.SeSale).Select(AddressOf limite.DescribirSalida).ToList()

            Estado.Verificar.Invoke(se_sale.Count = 0, "nada se sale por la derecha " & momento & If(se_sale.Count > 0, ": " & String.Join(" | ", se_sale), ""))
        End Sub

        Friend Sub Cobrar()
            Estado.Invocar.Invoke(Venta, "Cobrar", New Object() {Nothing, EventArgs.Empty})
        End Sub
    End Class

    ''' <summary>
    ''' Predicate and formatter for controls that extend past a right-hand limit held in Ancho.
    ''' </summary>
    Friend NotInheritable Class LimiteDerecho

        Public Ancho As Integer

        Public Sub New(origen As LimiteDerecho)
            If origen IsNot Nothing Then
                Ancho = origen.Ancho
            End If
        End Sub

        Friend Function SeSale(c As Control) As Boolean
            ' Allows 2 pixels of slack. With Ancho = 800, a control whose Right is 802 passes and
            ' one at 803 fails. Hidden controls, docked controls and the TecladoTactil keyboard
            ' are all excluded.
            Return c.Visible AndAlso c.Dock = DockStyle.None AndAlso c.Right > Ancho + 2 AndAlso Not TypeOf c Is TecladoTactil
        End Function

        Friend Function DescribirSalida(c As Control) As String
            ' Formats a message giving the control's description, where its right edge ends and
            ' the visible width.
            Return $"{Describir(c)} termina en {c.Right} (la ventana ensena {Ancho})"
        End Function
    End Class

    Friend NotInheritable Class ClicBoton2

        Public Boton As Button

        Public Sub New(origen As ClicBoton2)
            If origen IsNot Nothing Then
                Boton = origen.Boton
            End If
        End Sub

        Friend Sub Clic()
            Boton.PerformClick()
        End Sub
    End Class

    ''' <summary>
    ''' Holds a sale form for the credit path. Only Venta is copied, so Estado must be set before
    ''' either method runs.
    ''' </summary>
    Friend NotInheritable Class EstadoCredito

        Public Venta As VentaForm
        Public Estado As EstadoVideoCaja

        Public Sub New(origen As EstadoCredito)
            If origen IsNot Nothing Then
                Venta = origen.Venta
            End If
        End Sub

        Friend Sub ElegirCliente()
            ' Calls BuscarClienteTactil with no arguments to bring up customer selection on the
            ' sale form.
            Estado.Invocar.Invoke(Venta, "BuscarClienteTactil", Array.Empty(Of Object)())
        End Sub

        Friend Sub Cobrar()
            Estado.Invocar.Invoke(Venta, "Cobrar", New Object() {Nothing, EventArgs.Empty})
        End Sub
    End Class

    Friend NotInheritable Class ClicBoton3

        Public Boton As Button

        Public Sub New(origen As ClicBoton3)
            If origen IsNot Nothing Then
                Boton = origen.Boton
            End If
        End Sub

        Friend Sub Clic()
            Boton.PerformClick()
        End Sub
    End Class

    Friend NotInheritable Class FormaDePagoCredito

        Public Indice As Integer
        ''' <summary>
        ''' Shared window state. The copy constructor does not carry it over.
        ''' </summary>
        Public Ventana As EstadoVentana

        ''' <summary>
        ''' Only Indice is copied. Ventana must be assigned before ElegirYMarcar runs.
        ''' </summary>
        Public Sub New(origen As FormaDePagoCredito)
            If origen IsNot Nothing Then
                Indice = origen.Indice
            End If
        End Sub

        Friend Sub ElegirYMarcar()
            ' Picks the payment method at index Indice, then captures the screen as the
            ' credit-payment step.
            Ventana.Estado.Invocar.Invoke(Ventana.Forma, "ElegirFormaDePago", New Object() {Indice})
            Ventana.Estado.Marcar.Invoke(Ventana.Forma, "cobro-credito")
        End Sub
    End Class

    ''' <summary>
    ''' Chooses a payment method by position on Ventana.Forma. Unlike FormaDePagoCredito, it takes
    ''' no capture.
    ''' </summary>
    Friend NotInheritable Class FormaDePago

        Public Indice As Integer
        Public Ventana As EstadoVentana

        Public Sub New(origen As FormaDePago)
            If origen IsNot Nothing Then
                ' Only Indice is copied, so Ventana must be set before Elegir runs.
                Indice = origen.Indice
            End If
        End Sub

        Friend Sub Elegir()
            ' Indice is boxed into the argument array and passed as the single argument to
            ' ElegirFormaDePago.
            Ventana.Estado.Invocar.Invoke(Ventana.Forma, "ElegirFormaDePago", New Object() {Indice})
        End Sub
    End Class

    Friend NotInheritable Class FilaAuth

        ''' <summary>
        ''' Column whose text marks a row as an authorization. Only its Index is used, to read the
        ''' cell.
        ''' </summary>
        Public Columna As DataGridViewTextBoxColumn

        Public Sub New(origen As FilaAuth)
            If origen IsNot Nothing Then
                Columna = origen.Columna
            End If
        End Sub

        Friend Function EsAuth(r As DataGridViewRow) As Boolean
            ' Skips the grid's placeholder new row. Convert.ToString turns an empty cell into "",
            ' which does not match. The ordinal comparison is case-sensitive, so "auth..." does
            ' not count.
            Return Not r.IsNewRow AndAlso Convert.ToString(r.Cells(Columna.Index).Value).StartsWith("Auth", StringComparison.Ordinal)
        End Function
    End Class

    Friend NotInheritable Class BusquedaCuenta

        Public EsCliente As Boolean
        Public Ventana As EstadoVentana

        ''' <summary>
        ''' Only EsCliente is copied. Ventana must be assigned before Buscar or Confirmar is called.
        ''' </summary>
        Public Sub New(origen As BusquedaCuenta)
            If origen IsNot Nothing Then
                EsCliente = origen.EsCliente
            End If
        End Sub

        Friend Sub Buscar()
            ' EsCliente selects the customer-side actions when True and the supplier-side ones when
            ' False.
            Ventana.Estado.Pulsar.Invoke(Ventana.Forma, If(EsCliente, "BuscarCliente", "BuscarProveedor"))
        End Sub

        Friend Sub Confirmar()
            Ventana.Estado.Pulsar.Invoke(Ventana.Forma, If(EsCliente, "ConfirmarCobro", "ConfirmarPago"))
        End Sub
    End Class

    Friend NotInheritable Class LecturaTotalAplicado

        ''' <summary>
        ''' Object whose public TotalAplicado property Leer reads.
        ''' </summary>
        Public Fuente As Object

        Public Sub New(origen As LecturaTotalAplicado)
            If origen IsNot Nothing Then
                Fuente = origen.Fuente
            End If
        End Sub

        Friend Function Leer() As Decimal
            ' Reads the value by reflection, so the type of Fuente can vary. GetProperty with only
            ' a name finds public properties, and CDec converts the boxed result to Decimal.
            Return CDec(Fuente.GetType().GetProperty("TotalAplicado").GetValue(Fuente))
        End Function
    End Class

    ''' <summary>
    ''' Like BotonPorTexto, but the caption prefix must match exactly, including case.
    ''' </summary>
    Friend NotInheritable Class BotonPorTextoExacto

        Public Prefijo As String
        Public Boton As Button

        Public Sub New(origen As BotonPorTextoExacto)
            If origen IsNot Nothing Then
                Prefijo = origen.Prefijo
                Boton = origen.Boton
            End If
        End Sub

        Friend Function Coincide(b As Button) As Boolean
            ' Uses an ordinal comparison, so "Cobrar" does not match a button whose caption starts
            ' with "COBRAR". Hidden buttons are skipped.
            Return b.Visible AndAlso b.Text.StartsWith(Prefijo, StringComparison.Ordinal)
        End Function

        Friend Sub Clic()
            Boton.PerformClick()
        End Sub
    End Class

    ''' <summary>
    ''' Holds one argument to pass to the form's non-public Aceptar. Only Dato is copied, so Ventana
    ''' must be set before Aceptar runs.
    ''' </summary>
    Friend NotInheritable Class AceptarConDato

        Public Dato As Object
        Public Ventana As EstadoVentana

        Public Sub New(origen As AceptarConDato)
            If origen IsNot Nothing Then
                Dato = origen.Dato
            End If
        End Sub

        Friend Sub Aceptar()
            ' The binding flags find only a non-public instance method named Aceptar, which is
            ' then called with Dato as its only argument.
            Ventana.Forma.GetType().GetMethod("Aceptar", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Ventana.Forma, New Object() {Dato})
        End Sub
    End Class

    ''' <summary>
    ''' Shared state for the cost-recalculation walkthrough. Atender advances it one step on each
    ''' tick, reading and updating these counters between calls.
    ''' </summary>
    Friend NotInheritable Class RecorridoRecalculo

        Public Fallas As Integer
        Public TicksConDialogo As Integer
        Public CapturaPendiente As String
        Public Marcar As Action(Of Form, String)
        Public FormaCaptura As Form
        ''' <summary>
        ''' Every native dialog message reported during the run is appended here.
        ''' </summary>
        Public Dialogos As List(Of String)
        Public Aplicado As Boolean
        Public TicksVistaPrevia As Integer
        Public Motivo As String
        Public Invocar As Func(Of Object, String, Object(), Object)
        Public Codigo As String

        ''' <summary>
        ''' The copy shares the same Dialogos list and the same delegates as the source instance,
        ''' because these are references.
        ''' </summary>
        Public Sub New(origen As RecorridoRecalculo)
            If origen IsNot Nothing Then
                Fallas = origen.Fallas
                TicksConDialogo = origen.TicksConDialogo
                CapturaPendiente = origen.CapturaPendiente
                Marcar = origen.Marcar
                FormaCaptura = origen.FormaCaptura
                Dialogos = origen.Dialogos
                Aplicado = origen.Aplicado
                TicksVistaPrevia = origen.TicksVistaPrevia
                Motivo = origen.Motivo
                Invocar = origen.Invocar
                Codigo = origen.Codigo
            End If
        End Sub

        ''' <summary>
        ''' Logs the check. Every failed check adds one to Fallas, the failure count.
        ''' </summary>
        Friend Sub RegistrarVerificacion(c As Boolean, m As String)
            Escribir(If(c, "  OK    ", "  FALLA ") & m)
            If Not c Then
                Fallas += 1
            End If
        End Sub

        ''' <summary>
        ''' Has the EventHandler shape, so it can be attached to a repeating event. Each call runs
        ''' one Atender step.
        ''' </summary>
        Friend Sub Vigilar(sender As Object, e As EventArgs)
            Atender()
        End Sub

        ''' <summary>
        ''' Runs one tick in three stages. It checks for a visible standard dialog on this thread,
        ''' logs native dialog messages, then advances the preview sequence. Any exception is logged
        ''' as a failure instead of being raised, so the next tick still runs.
        ''' </summary>
        Friend Sub Atender()
            Dim estado As TickRecalculo = Nothing
            Try
                ' A fresh TickRecalculo is built each tick, so HayDialogo and VistaPrevia start
                ' clear. Recorrido is not copied by that constructor, so it is assigned here.
                estado = New TickRecalculo(estado)
                estado.Recorrido = Me
                estado.HayDialogo = False
                ' EnumThreadWindows calls RevisarVentana once for each top-level window of the
                ' current thread.
                EnumThreadWindows(GetCurrentThreadId(), New EnumWindowsProc(AddressOf estado.RevisarVentana), IntPtr.Zero)
                If estado.HayDialogo Then
                    TicksConDialogo += 1
                    ' The pending capture fires once, on the fourth consecutive tick a dialog is
                    ' up. Clearing CapturaPendiente stops it from firing again.
                    If TicksConDialogo = 4 AndAlso CapturaPendiente <> "" Then
                        Marcar.Invoke(FormaCaptura, CapturaPendiente)
                        CapturaPendiente = ""
                    End If
                Else
                    ' Any tick without a dialog resets the count. A dialog visible for ticks 1, 2,
                    ' 3 and 4 fires the capture, but one that disappears on tick 3 starts the
                    ' count over.
                    TicksConDialogo = 0
                End If

                For Each d As String In AtenderDialogosNativos()
                    Dialogos.Add(d)
                    Escribir("    " & d)
                Next

                ' Each step starts on one exact tick: capture at 10, reason text at 12, capture at
                ' 16, apply at 20. Setting Aplicado at tick 20 stops the sequence from repeating on a
                ' still-visible preview.
                estado.VistaPrevia = Application.OpenForms.OfType(Of RecalculoVistaPreviaForm)().FirstOrDefault(Function(x) x.Visible)
                If estado.VistaPrevia IsNot Nothing AndAlso Not Aplicado Then
                    TicksVistaPrevia += 1
                    If TicksVistaPrevia = 10 Then Marcar.Invoke(estado.VistaPrevia, "paso-03-vista-previa")
                    If TicksVistaPrevia = 12 Then CampoQa(Of TextBox)(estado.VistaPrevia, "txtMotivo").Text = Motivo
                    If TicksVistaPrevia = 16 Then Marcar.Invoke(estado.VistaPrevia, "paso-04-motivo")
                    If TicksVistaPrevia = 20 Then
                        Aplicado = True
                        FormaCaptura = estado.VistaPrevia
                        CapturaPendiente = "paso-05-listo"
                        ' BeginInvoke queues the apply on the preview's UI thread, so Atender
                        ' returns first. If a dialog then stays up for 4 ticks, the paso-05-listo
                        ' capture fires on this preview.
                        estado.VistaPrevia.BeginInvoke(New Action(AddressOf estado.AplicarCorreccion))
                    End If
                End If
            Catch ex As Exception
                Escribir("  FALLA operando: " & Resumir(ex))
            End Try
        End Sub

        Friend Function EsFilaDelCodigo(rw As DataGridViewRow) As Boolean
            ' The cell is compared as text, and an empty cell becomes "".
            Return Convert.ToString(rw.Cells("codigo").Value) = Codigo
        End Function
    End Class

    ''' <summary>
    ''' Predicate for picking a method by name and parameter count from reflection results.
    ''' Parameter types are not compared.
    ''' </summary>
    Friend NotInheritable Class MetodoPorNombre

        Public Nombre As String
        Public Argumentos As Object()

        Public Sub New(origen As MetodoPorNombre)
            If origen IsNot Nothing Then
                Nombre = origen.Nombre
                Argumentos = origen.Argumentos
            End If
        End Sub

        Friend Function Coincide(x As Reflection.MethodInfo) As Boolean
            ' An overload matches when its parameter count equals the number of supplied
            ' arguments. For example, Guardar with two arguments matches Guardar(sender, e), not
            ' Guardar().
            Return x.Name = Nombre AndAlso x.GetParameters().Length = Argumentos.Length
        End Function
    End Class

    ''' <summary>
    ''' Per-tick state for RecorridoRecalculo. It collects the results of the window enumeration and
    ''' queues the apply step.
    ''' </summary>
    Friend NotInheritable Class TickRecalculo

        Public HayDialogo As Boolean
        Public VistaPrevia As RecalculoVistaPreviaForm
        Public Recorrido As RecorridoRecalculo

        Public Sub New(origen As TickRecalculo)
            If origen IsNot Nothing Then
                HayDialogo = origen.HayDialogo
                VistaPrevia = origen.VistaPrevia
            End If
        End Sub

        Friend Function RevisarVentana(hWnd As IntPtr, lParam As IntPtr) As Boolean
            ' Marks a dialog when a visible window has the standard Win32 dialog class.
            If IsWindowVisible(hWnd) AndAlso ClaseDe(hWnd) = "#32770" Then
                HayDialogo = True
            End If
            ' Returning True keeps EnumThreadWindows enumerating, so every window of the thread is
            ' checked.
            Return True
        End Function

        Friend Sub AplicarCorreccion()
            ' Runs on the UI thread through the BeginInvoke in Atender, using the VistaPrevia
            ' captured on that tick.
            Recorrido.Invocar.Invoke(VistaPrevia, "AplicarCorreccion", Array.Empty(Of Object)())
        End Sub
    End Class

    ''' <summary>
    ''' Only Correccion is copied, so Recorrido must be set before RevisarYAplicar runs.
    ''' </summary>
    Friend NotInheritable Class CorreccionCostos

        Public Correccion As CorregirCostosCompraForm
        Public Recorrido As RecorridoRecalculo

        Public Sub New(origen As CorreccionCostos)
            If origen IsNot Nothing Then
                Correccion = origen.Correccion
            End If
        End Sub

        Friend Sub RevisarYAplicar()
            Recorrido.Invocar.Invoke(Correccion, "RevisarYAplicar", Array.Empty(Of Object)())
        End Sub
    End Class

    ''' <summary>
    ''' Shared state for the price-range walkthrough. VueltasPorVentana counts, per open form, how
    ''' many ticks it has been seen, and the copy constructor shares the same dictionary.
    ''' </summary>
    Friend NotInheritable Class RecorridoPreciosRango

        Public Fallas As Integer
        Public Invocar As Func(Of Object, String, Object(), Object)
        Public VueltasPorVentana As Dictionary(Of Form, Integer)
        Public Marcar As Action(Of Form, String)
        Public NombreCaptura As String
        Public Pulsar As Action(Of Object, String)

        Public Sub New(origen As RecorridoPreciosRango)
            If origen IsNot Nothing Then
                Fallas = origen.Fallas
                Invocar = origen.Invocar
                VueltasPorVentana = origen.VueltasPorVentana
                Marcar = origen.Marcar
                NombreCaptura = origen.NombreCaptura
                Pulsar = origen.Pulsar
            End If
        End Sub

        ''' <summary>
        ''' Logs the check. Every failed check adds one to Fallas, the failure count.
        ''' </summary>
        Friend Sub RegistrarVerificacion(c As Boolean, m As String)
            Escribir(If(c, "  OK    ", "  FALLA ") & m)
            If Not c Then
                Fallas += 1
            End If
        End Sub

        Friend Sub InvocarManejador(o As Object, metodo As String)
            ' Passes (Nothing, EventArgs.Empty) so that o's event-handler method runs as if its
            ' control had raised the event.
            Invocar.Invoke(o, metodo, New Object() {Nothing, EventArgs.Empty})
        End Sub

        Friend Sub Vigilar(sender As Object, e As EventArgs)
            Atender()
        End Sub

        ''' <summary>
        ''' On each tick, logs native dialog messages, then visits every visible form not listed in
        ''' conocidas and increases its tick count. The price-range form is captured at 8 and closed
        ''' at 20. A fixed dialog with a visible OK button is captured at 6 and its OK is clicked at
        ''' 12.
        ''' </summary>
        Friend Sub Atender()
            For Each d As String In AtenderDialogosNativos()
                Escribir("    " & d)
            Next

            Dim aviso As ClicAviso = Nothing
            ' ToList takes a snapshot, because closing a form inside the loop changes
            ' Application.OpenForms.
            For Each ventana As Form In Application.OpenForms.Cast(Of Form)().ToList()
                If ventana.Visible AndAlso Not conocidas.Contains(ventana) Then
                    Dim vueltas As Integer = 0
                    ' TryGetValue leaves vueltas at 0 for a form seen for the first time, so its
                    ' first tick counts as 1.
                    VueltasPorVentana.TryGetValue(ventana, vueltas)
                    vueltas += 1
                    VueltasPorVentana(ventana) = vueltas
                    Try
                        If TypeOf ventana Is ArticuloPreciosRangoForm Then
                            If vueltas = 8 Then Marcar.Invoke(ventana, NombreCaptura)
                            If vueltas = 20 Then ventana.Close()
                        ElseIf ventana.FormBorderStyle = FormBorderStyle.FixedDialog Then
                            ' A new ClicAviso is made for each dialog, so each queued click stays
                            ' bound to its own button.
                            aviso = New ClicAviso(aviso)
                            aviso.Boton = BotonesDentro(ventana).FirstOrDefault(Function(b) b.Visible AndAlso b.DialogResult = DialogResult.OK)
                            If aviso.Boton IsNot Nothing Then
                                If vueltas = 6 Then Marcar.Invoke(ventana, "aviso-" & ventana.GetType().Name)
                                ' The click is queued with BeginInvoke rather than made directly,
                                ' so it runs after this tick finishes.
                                If vueltas = 12 Then ventana.BeginInvoke(New Action(AddressOf aviso.Clic))
                            End If
                        End If
                    Catch ex As Exception
                        ' Errors are caught per form, so a failure on one form does not stop the
                        ' others from being processed.
                        Escribir("  FALLA operando " & ventana.GetType().Name & ": " & Resumir(ex))
                    End Try
                End If
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Same name-and-parameter-count predicate as MetodoPorNombre.
    ''' </summary>
    Friend NotInheritable Class MetodoPorNombre2

        Public Nombre As String
        Public Argumentos As Object()

        Public Sub New(origen As MetodoPorNombre2)
            If origen IsNot Nothing Then
                Nombre = origen.Nombre
                Argumentos = origen.Argumentos
            End If
        End Sub

        Friend Function Coincide(x As Reflection.MethodInfo) As Boolean
            Return x.Name = Nombre AndAlso x.GetParameters().Length = Argumentos.Length
        End Function
    End Class

    ''' <summary>
    ''' Holds the OK button of one dialog so a queued call can press it later.
    ''' </summary>
    Friend NotInheritable Class ClicAviso

        Public Boton As Button

        Public Sub New(origen As ClicAviso)
            If origen IsNot Nothing Then
                Boton = origen.Boton
            End If
        End Sub

        Friend Sub Clic()
            Boton.PerformClick()
        End Sub
    End Class

    Friend NotInheritable Class PreciosRangoArticulos

        ''' <summary>
        ''' Form that receives the AbrirPreciosRango action.
        ''' </summary>
        Public Articulos As ArticulosForm
        Public nqy As Dictionary(Of Integer, Integer)
        Public Recorrido As RecorridoPreciosRango
        Public nra As Action
        Public nrb As Func(Of (String, Integer, Integer), Boolean)

        ''' <summary>
        ''' Copies Articulos and nqy only, and the dictionary is shared. Recorrido must be set
        ''' before either AbrirPreciosRango method runs.
        ''' </summary>
        Public Sub New(origen As PreciosRangoArticulos)
            If origen IsNot Nothing Then
                Articulos = origen.Articulos
                nqy = origen.nqy
            End If
        End Sub

        Friend Sub AbrirPreciosRango()
            Recorrido.Pulsar.Invoke(Articulos, "AbrirPreciosRango")
        End Sub

        Friend Sub AbrirPreciosRango2()
            Recorrido.Pulsar.Invoke(Articulos, "AbrirPreciosRango")
        End Sub

        Friend Function TieneClave(x As (String, Integer, Integer)) As Boolean
            ' Only the tuple's second item is checked, as a key of nqy. The other two items are
            ' ignored.
            Return nqy.ContainsKey(x.Item2)
        End Function
    End Class

    Partial Friend NotInheritable Class aju

        Public nrf As Integer
        Public nrg As Dictionary(Of Form, DateTime)
        Public nrh As Integer
        Public nri As List(Of String)
        Public nrj As Func(Of Form, Boolean)
        Public nrk As Integer
        Public nrl As String
        Public nrm As String
        Public nrn As String
        Public nro As Long
        Public nrp As Func(Of DataGridViewRow, Boolean)
    End Class

End Module
