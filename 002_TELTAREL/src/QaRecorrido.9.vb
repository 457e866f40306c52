' Drives the app's notice and dialog screens as automated GUI checks, writing OK/FALLA lines
' through Escribir, saving screenshots with GuardarPantalla and returning a failure count. The run
' functions open a test window and arm a one-second timer when it is shown; the Tick handler stops
' the timer, inspects the forms then open, and closes the window, adding to a failure counter it
' shares with the enclosing function. The helpers either find controls or build deferred actions,
' so the caller decides when they run. The timer-based helpers start a timer, run a blocking
' action, and act on each tick while that action runs.
Partial Public Module QaRecorrido

    ' El aviso de prestamos por ajustar: sale al entrar, cada prestamo trae sus botones y dice en
    ' palabras como queda; luego se pulsan los botones y queda la foto de antes y de despues.
    Private Function CorrerAvisosPorAjustar() As Integer
        ' The window title is matched with an accent ("Préstamos"), while the log text here has
        ' none.
        Escribir("== Prestamos que dio la caja: espera que salga el aviso y recorre sus opciones ==")
        ' Shared with the Shown and Tick lambdas below, which add to it; the function returns its
        ' value after CorridaConResumen.
        Dim fallas = 0
        Dim reloj As New Timer() With {.Interval = 1000}
        Dim ventana As Form = NuevoFormularioPruebas("Prestamos que dio la caja (GUI)", UsuarioDeProbar("Lucia"))
        ' The timer is started before Revisar is called, so the tick comes one second later and
        ' looks for the notice among the open forms.
        AddHandler ventana.Shown, Sub()
                                      reloj.Start()
                                      AvisoPrestamosPorAjustar.Revisar(ventana)
                                  End Sub
        AddHandler reloj.Tick, Sub()
                                   ' Stopped first so the check runs once, even if the body
                                   ' throws.
                                   reloj.Stop()
                                   Try
                                       Dim aviso As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Text.Contains("Préstamos que dio la caja"))
                                       If aviso Is Nothing Then
                                           Escribir("  FALLA no se abrio el aviso (no hay prestamos por ajustar en la copia?)")
                                           fallas += 1
                                           ventana.Close()
                                           Return
                                       End If
                                       Dim tabla As DataGridView = aviso.Controls.OfType(Of DataGridView)().First()
                                       ' All three named columns must exist and be button columns;
                                       ' one missing or of another type makes this False.
                                       Dim conBotones As Boolean = New String() {"bien", "cambiar", "adelanto"}.All(Function(n) tabla.Columns.Contains(n) AndAlso TypeOf tabla.Columns(n) Is DataGridViewButtonColumn)
                                       ' An empty grid fails this check on purpose, because the
                                       ' Rows.Count > 0 guard keeps All from passing vacuously.
                                       Dim enPalabras As Boolean = tabla.Rows.Count > 0 AndAlso tabla.Rows.Cast(Of DataGridViewRow)() _
                                           .All(Function(rw) Convert.ToString(rw.Cells("Así queda").Value).StartsWith("Se le descuentan"))
                                       ' A visible header containing an underscore is treated as a
                                       ' raw field name shown to the user.
                                       Dim crudos = tabla.Columns.Cast(Of DataGridViewColumn)().Where(Function(c) c.Visible AndAlso c.HeaderText.Contains("_")).Count()
                                       Escribir($"  {If(conBotones, "OK   ", "FALLA")} cada prestamo trae sus botones (Asi esta bien / Cambiar descuento / Era un adelanto); {tabla.Rows.Count} prestamos")
                                       Escribir($"  {If(enPalabras, "OK   ", "FALLA")} cada uno dice como queda en palabras: {If(tabla.Rows.Count > 0, Convert.ToString(tabla.Rows(0).Cells("Así queda").Value), "")}")
                                       Escribir($"  {If(crudos = 0, "OK   ", "FALLA")} sin encabezados crudos")
                                       ' Counts at most one failure for these three checks,
                                       ' however many of them fail.
                                       If Not (conBotones AndAlso enPalabras) OrElse crudos > 0 Then fallas += 1
                                       GuardarPantalla(aviso, "prestamos-ajustar")

                                       ' Primero se cambia el descuento de un prestamo (de preferencia el de Lucia)
                                       ' y luego, si el aviso sigue abierto, el primero que quede se deja como esta bien.
                                       Dim pulsar = Sub(fila As DataGridViewRow, boton As String)
                                                        ' OnCellContentClick is protected, so it is called
                                                        ' through reflection to raise the same event a real
                                                        ' click on the button cell raises; Bombear then lets
                                                        ' the handler and any dialog it opens finish.
                                                        Call GetType(DataGridView).GetMethod("OnCellContentClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(tabla,
                                                            New Object() {New DataGridViewCellEventArgs(tabla.Columns(boton).Index, fila.Index)})
                                                        Bombear(1500)
                                                    End Sub
                                       ' Confirmation prompts are answered yes and the amount is
                                       ' set to 250, so the "cambiar" action needs no typing.
                                       AvisoPrestamosPorAjustar.QaConfirmar = Function(texto) True
                                       AvisoPrestamosPorAjustar.QaImporte = 250D
                                       Dim prestamo As DataGridViewRow = tabla.Rows.Cast(Of DataGridViewRow)() _
                                           .FirstOrDefault(Function(rw) Convert.ToString(rw.Cells("Empleado").Value).StartsWith("Lucia"))
                                       ' With no row for Lucia the first row is used; with an
                                       ' empty grid nothing is clicked.
                                       If prestamo Is Nothing AndAlso tabla.Rows.Count > 0 Then prestamo = tabla.Rows(0)
                                       If prestamo IsNot Nothing Then
                                           Escribir($"  PRESTAMO_CAMBIADO {prestamo.Cells("id").Value}")
                                           pulsar(prestamo, "cambiar")
                                       End If
                                       Dim hecho As String
                                       ' The "cambiar" click may have closed the notice or removed
                                       ' rows, so both are checked again before "bien" is clicked
                                       ' on whatever row is now first.
                                       If Not aviso.IsDisposed AndAlso tabla.Rows.Count > 0 Then
                                           Dim otro As DataGridViewRow = tabla.Rows(0)
                                           Escribir($"  PRESTAMO_BIEN {otro.Cells("id").Value}")
                                           pulsar(otro, "bien")
                                       End If
                                       ' A closed notice counts as success (it hides at once and is
                                       ' disposed only when its dialog returns); an open one needs a
                                       ' visible label starting with "Listo:", or hecho stays
                                       ' Nothing and counts as a failure.
                                       hecho = If(aviso.IsDisposed OrElse Not aviso.Visible, "(se cerro: ya no quedaban)",
                                           aviso.Controls.OfType(Of Label)().Where(Function(lb) lb.Visible AndAlso lb.Text.StartsWith("Listo:")) _
                                               .Select(Function(lb) lb.Text).FirstOrDefault())
                                       ' If(hecho, "(nada)") prints the placeholder only when
                                       ' hecho is Nothing.
                                       Escribir($"  {If(hecho IsNot Nothing, "OK   ", "FALLA")} arriba dice lo que se hizo: {If(hecho, "(nada)")}")
                                       If hecho Is Nothing Then fallas += 1
                                       ' The after screenshot is taken only when the notice still
                                       ' exists; a disposed form cannot be captured or closed
                                       ' again.
                                       If Not aviso.IsDisposed Then
                                           GuardarPantalla(aviso, "prestamos-ajustar-despues")
                                           aviso.Close()
                                       End If
                                   Catch ex As Exception
                                       ' Any exception, including a missing column name in the
                                       ' Cells lookups, ends the check and counts as one failure.
                                       Escribir("   *** LA PRUEBA SE INTERRUMPIO: " & Resumir(ex))
                                       fallas += 1
                                   End Try
                                   ' Reached on every path except the early Return above, which
                                   ' closes the window itself.
                                   ventana.Close()
                               End Sub
        CorridaConResumen(fallas)
        Return fallas
    End Function

    ''' <summary>
    ''' Checks that a cut reopened by the supervisor shows up as a strip naming the cut and the
    ''' cashier, and that the screen for closing it again labels its button with what it does.
    ''' </summary>
    Private Function CorrerAvisoCorteReabierto() As Integer
        Escribir("== El supervisor reabrio el corte de la cajera: la sesion aparece ofreciendo corregirlo ==")
        Dim fallas = 0
        Dim reloj As New Timer() With {.Interval = 1000}
        Dim ventana As Form = NuevoFormularioPruebas("Corte reabierto (GUI)", UsuarioDeProbar("Lucia"))
        ' La franja del corte reabierto se engancha a la ventana, como en la pantalla principal.
        AvisoCorteReabierto.Iniciar(ventana)
        AddHandler ventana.Shown, Sub()
                                      reloj.Start()
                                  End Sub
        AddHandler reloj.Tick, Sub()
                                   reloj.Stop()
                                   Try
                                       ' The server is asked for the current user's reopened cut;
                                       ' without one there is nothing to check, so it is a single
                                       ' failure.
                                       Dim corte As CorteReabiertoDTO = ClienteApi.ObtenerMiCorteReabierto()
                                       If corte Is Nothing Then
                                           Escribir("  FALLA el usuario no tiene un corte reabierto (reabrelo antes con la API)")
                                           fallas += 1
                                           ventana.Close()
                                           Return
                                       End If
                                       Dim franja As Form = AvisoCorteReabierto.FranjaVisible()
                                       ' With no visible strip the text is empty and the check
                                       ' below fails without throwing.
                                       Dim textoFranja = If(franja IsNot Nothing,
                                           franja.Controls.OfType(Of Button)().Select(Function(b) b.Text).FirstOrDefault(), "")
                                       ' Both parts are needed: for a cut with id 42 the text must
                                       ' contain "corte #42" and the cashier's name.
                                       Dim dice As Boolean = textoFranja.Contains("corte #" & corte.CajaSesionId) AndAlso textoFranja.Contains(corte.Cajero)
                                       Escribir($"  {If(dice, "OK   ", "FALLA")} la franja dice el corte y la cajera: {textoFranja}")
                                       If Not dice Then fallas += 1
                                       GuardarPantalla(ventana, "corte-reabierto-franja")

                                       ' La ventana para corregir el corte debe decir en su boton lo que hace.
                                       Dim pantalla As CorregirCorteForm = AvisoCorteReabierto.PantallaCerrarDeNuevo(corte.CajaSesionId)
                                       ' The theme is applied before Show, so the screenshot shows
                                       ' the themed screen.
                                       TemaVisual.AplicarTema(pantalla)
                                       pantalla.Show(ventana)
                                       ' Pumping messages for 1.2 seconds lets the form lay out
                                       ' and paint before its controls and picture are read.
                                       Bombear(1200)
                                       ' Only buttons placed directly inside a GroupBox are
                                       ' searched, and the text must match exactly.
                                       Dim letrero As Boolean = pantalla.Controls.OfType(Of GroupBox)() _
                                           .SelectMany(Function(g) g.Controls.OfType(Of Button)()).Any(Function(b) b.Text = "Cerrar de nuevo el corte")
                                       Escribir($"  {If(letrero, "OK   ", "FALLA")} la pantalla dice lo que hace: 'Cerrar de nuevo el corte' ({pantalla.Text})")
                                       If Not letrero Then fallas += 1
                                       GuardarPantalla(pantalla, "corte-reabierto-cerrar")
                                       pantalla.Close()
                                   Catch ex As Exception
                                       Escribir("   *** LA PRUEBA SE INTERRUMPIO: " & Resumir(ex))
                                       fallas += 1
                                   End Try
                                   ventana.Close()
                               End Sub
        CorridaConResumen(fallas)
        Return fallas
    End Function

    ' En cada pantalla de aviso: que se alcanza a ver lo que contiene y que dice en texto al
    ' lado lo que uno va a hacer. "avisos" son los comienzos de los textos que se esperan.
    Private Function CorrerPantallasDeAviso() As Integer
        ' Runs the reopened-cut check and then two cut-summary notices, adding all their failures
        ' into one total.
        Escribir("== En cada pantalla de aviso: se ve bien y el texto de al lado dice que va a hacer ==")
        Dim fallas = 0
        ' Shows a form, waits for it to paint, then requires at least one grid row and a visible
        ' label starting with one of the given prefixes; each form adds at most one failure.
        Dim avisoCorte = Sub(f As Form, foto As String, avisos As String())
                             f.Show()
                             Bombear(2500)
                             ' Only the form's top-level controls are searched; a grid inside a
                             ' panel would count as zero rows.
                             Dim tabla = f.Controls.OfType(Of DataGridView)().FirstOrDefault()
                             Dim renglones As Integer = If(tabla Is Nothing, 0, tabla.Rows.Count)
                             Dim aviso As String = f.Controls.OfType(Of Label)() _
                                 .Where(Function(l) l.Visible AndAlso avisos.Any(Function(a) l.Text.StartsWith(a))) _
                                 .Select(Function(l) l.Text).FirstOrDefault()
                             Escribir($"  {If(renglones > 0, "OK   ", "FALLA")} {f.Text}: {renglones} renglones a la vista")
                             Escribir($"  {If(aviso IsNot Nothing, "OK   ", "FALLA")} aviso: {If(aviso, "(no hay)")}")
                             If renglones = 0 OrElse aviso Is Nothing Then fallas += 1
                             ' The picture is taken after the checks and before Close, so it
                             ' matches what was checked.
                             GuardarPantalla(f, foto)
                             f.Close()
                         End Sub

        ' LA CAJA: el corte que reabrio el supervisor lleva a la cajera a cerrarlo de nuevo.
        fallas += CorrerAvisoCorteReabierto()

        ' A negative MontoCorte of -500 should produce a label starting "Este corte CORTA".
        avisoCorte(New ResumenDeCorteForm() With {.MontoCorte = -500}, "aviso-corta-billetes",
                   New String() {"Este corte CORTA"})
        ' With no amount set, either wording is accepted.
        avisoCorte(New ResumenDeCorteForm(), "aviso-vuelto-en-caja",
                   New String() {"El corte DEJA", "El corte CORTA"})
        CorridaConResumen(fallas)
        Return fallas
    End Function

    ' Busca en la ventana la caja de texto con ese nombre.
    Private Function CampoDeTexto(d As Form, nombre As String) As TextBox
        Return TodosLosControles(d).OfType(Of TextBox)().FirstOrDefault(Function(t) t.Name = nombre)
    End Function

    ' Captura en la ventana de clientes los datos que traen los argumentos y los valida.
    Private Function CapturaDeCliente(forma As ClientesForm, args As String()) As Action
        ' Nothing is typed until the returned action runs, and the arguments are read from args at
        ' that moment; a missing flag becomes an empty string.
        Return Sub()
                   forma.QaCapturarYValidar(Argumento(args, "--rfc", ""), Argumento(args, "--razon", ""),
                       Argumento(args, "--direccion", ""), Argumento(args, "--colonia", ""),
                       Argumento(args, "--cp", ""))
               End Sub
    End Function

    ' Lee en la ventana de clientes la constancia que se pasa con --pdf.
    Private Function LecturaDeConstancia(forma As ClientesForm, args As String()) As Action
        ' The path is read when the action runs; without --pdf an empty path is passed.
        Return Sub()
                   forma.QaLeerConstancia(Argumento(args, "--pdf", ""))
               End Sub
    End Function

    ' Dice si un id trae los mismos montos en las dos listas (id, monto, saldo).
    Private Function MismoRenglon(antes As List(Of (Integer, Decimal, Decimal)), despues As List(Of (Integer, Decimal, Decimal)), id As Integer) As Boolean
        ' An id missing from the later list means the row is gone, so the result is False.
        If Not despues.Any(Function(x) x.Item1 = id) Then Return False
        ' The id must be present in antes, or First throws; with duplicate ids only the first of
        ' each list is compared.
        Dim previo = antes.First(Function(x) x.Item1 = id)
        Dim nuevo = despues.First(Function(x) x.Item1 = id)
        ' Both amounts must match exactly: (7, 100, 40) against (7, 100, 40) gives True, and
        ' against (7, 100, 30) gives False.
        Return previo.Item2 = nuevo.Item2 AndAlso previo.Item3 = nuevo.Item3
    End Function

    ' Los controles visibles que se enciman con el boton en su mismo contenedor (los marcos no cuentan).
    Private Function EncimadosCon(boton As Button) As List(Of Control)
        ' Bounds are in the parent's coordinates, and IntersectsWith needs a real overlap: a
        ' button at x 10 with width 100 ends at 110, so a label starting at x 110 only touches it
        ' and is not counted.
        Return boton.Parent.Controls.Cast(Of Control)() _
            .Where(Function(c) c IsNot boton AndAlso c.Visible AndAlso Not TypeOf c Is GroupBox AndAlso c.Parent Is boton.Parent AndAlso c.Bounds.IntersectsWith(boton.Bounds)) _
            .ToList()
    End Function

    ' Mientras se imprime, revisa que salga la vista previa: le toma foto y la cierra. Si no sale,
    ' queda la foto de toda la pantalla y se acepta el dialogo que este abierto.
    Private Function ImprimeConVistaPrevia(imprimir As Action) As Boolean
        ' Stays False unless a tick finds a visible print preview.
        Dim huboVista As Boolean
        ' The timer ticks while imprimir is running, once per second, and each tick acts on the
        ' screen as it is then.
        Dim reloj As New Timer() With {.Interval = 1000}
        AddHandler reloj.Tick, Sub()
                                   Dim vista As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Visible AndAlso TypeOf x Is PrintPreviewDialog)
                                   ' With no preview the whole primary screen is saved,
                                   ' overwriting the same file on each such tick, and Enter is
                                   ' sent to the focused window to accept its default button.
                                   If vista Is Nothing Then
                                       Dim area As Rectangle = Screen.PrimaryScreen.Bounds
                                       Using imagen As New Bitmap(area.Width, area.Height)
                                           Using g As Graphics = Graphics.FromImage(imagen)
                                               g.CopyFromScreen(area.Location, Point.Empty, area.Size)
                                           End Using
                                           IO.Directory.CreateDirectory(carpetaImagenes)
                                           imagen.Save(IO.Path.Combine(carpetaImagenes, "imprimir-sin-vista.png"), Imaging.ImageFormat.Png)
                                       End Using
                                       SendKeys.SendWait("{ENTER}")
                                       Return
                                   End If
                                   huboVista = True
                                   GuardarPantalla(vista, "imprimir-vista")
                                   ' Closing the preview lets the print call go on toward
                                   ' returning.
                                   vista.Close()
                               End Sub
        reloj.Start()
        imprimir()
        ' Stopped only after imprimir returns, so no tick acts after this function has read the
        ' flag.
        reloj.Stop()
        Return huboVista
    End Function

    ' Recorre la ventana de salida de dinero que abre el libro: foto al inicio, se escoge la
    ' segunda opcion, se llenan monto y concepto, foto ya llena y al final se cancela.
    Private Function RecorrerSalida(libro As LibroRepositorioForm, abrir As Action) As Boolean
        ' Set on the first tick that finds the outflow form, regardless of how far the steps get.
        Dim salio As Boolean
        Dim paso As Integer
        Dim reloj As New Timer() With {.Interval = 1000}
        AddHandler reloj.Tick, Sub()
                                   ' The book form itself is excluded so only the outflow window
                                   ' opened from it is matched.
                                   Dim salida As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Visible AndAlso x IsNot libro AndAlso x.Text.StartsWith("Salida de"))
                                   If salida IsNot Nothing Then
                                       salio = True
                                       ' One step per tick: step 1 only waits for the window to
                                       ' paint, steps 2 to 5 act, and later ticks do nothing.
                                       paso += 1
                                       If paso = 2 Then
                                           GuardarPantalla(salida, "salida-inicio")
                                       End If
                                       If paso = 3 Then
                                           Dim opciones As ComboBox = TodosLosControles(salida).OfType(Of ComboBox)().FirstOrDefault()
                                           If opciones IsNot Nothing Then
                                               ' Opening the list and then pumping messages and
                                               ' sleeping half a second gives it time to draw
                                               ' before the capture.
                                               opciones.DroppedDown = True
                                               Application.DoEvents()
                                               Threading.Thread.Sleep(500)
                                               Dim area As Rectangle = salida.RectangleToScreen(salida.ClientRectangle)
                                               ' The capture goes 220 pixels below the client area
                                               ' so the opened list, drawn below the window, is in
                                               ' the picture.
                                               Dim alto As Integer = area.Height + 220
                                               Using imagen As New Bitmap(area.Width, alto)
                                                   Using g As Graphics = Graphics.FromImage(imagen)
                                                       g.CopyFromScreen(area.Location, Point.Empty, New Size(area.Width, alto))
                                                   End Using
                                                   IO.Directory.CreateDirectory(carpetaImagenes)
                                                   imagen.Save(IO.Path.Combine(carpetaImagenes, "salida-opciones.png"), Imaging.ImageFormat.Png)
                                               End Using
                                               opciones.DroppedDown = False
                                               ' The second option is chosen only if there are at
                                               ' least two items.
                                               If opciones.Items.Count > 1 Then
                                                   opciones.SelectedIndex = 1
                                               End If
                                           End If
                                           Dim cajas As List(Of TextBox) = TodosLosControles(salida).OfType(Of TextBox)().ToList()
                                           If cajas.Count >= 2 Then
                                               cajas(0).Text = "536,000.00"
                                               cajas(1).Text = "Traspaso de Banamex a BBVA"
                                           End If
                                       End If
                                       If paso = 4 Then
                                           GuardarPantalla(salida, "salida-llena")
                                       End If
                                       If paso = 5 Then
                                           ' Setting DialogResult on a form shown modally closes
                                           ' it, which lets abrir return.
                                           salida.DialogResult = DialogResult.Cancel
                                       End If
                                   End If
                               End Sub
        reloj.Start()
        abrir()
        reloj.Stop()
        Return salio
    End Function

    ' La sesion de caja con ese id.
    Private Function SesionConId(sesiones As IEnumerable(Of CajaSesionDTO), id As Long) As CajaSesionDTO
        ' Returns Nothing when no session has that id.
        Return sesiones.FirstOrDefault(Function(x) x.Id = id)
    End Function

    ' Llena la ventana de alta de un destino con los datos de prueba, deja la foto y la guarda.
    Private Function LlenadoDeDestino(campo As Func(Of Form, String, TextBox), guardar As Action(Of Form), rfc As String, cp As String) As Action(Of Form)
        ' Fields are found by control name through the campo function, so a renamed field makes
        ' its lookup fail at this point.
        Return Sub(d As Form)
                   campo(d, "tRfc").Text = rfc
                   campo(d, "tNom").Text = "DESTINO DE PRUEBA GUI"
                   campo(d, "tCp").Text = cp
                   campo(d, "tCalle").Text = "CALLE GUI"
                   campo(d, "tNum").Text = "5"
                   ' The picture is taken before saving, so it shows the filled form and not
                   ' whatever the save leaves behind.
                   GuardarPantalla(d, "destino-nuevo")
                   guardar(d)
               End Sub
    End Function

End Module
