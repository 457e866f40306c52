' Drives a scripted check of a supplier purchase's cost correction. It opens the correction form
' for `--compra`, writes `--precio` into the row whose code is `--codigo`, and closes the form so
' the program's preview and confirmation dialogs appear. A 250 ms timer handles those dialogs
' while the main code pumps messages in wait loops. The timer and the main code share
' `compraFicha` (the form being driven, which the timer skips), `logCola` (dialog texts seen) and
' the module's `conocidas` set. The walk then shows the supplier's account statement and advances
' form, and returns how many checks failed.
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports Docnet.Core
Imports QRCoder
Imports TELTAREL.Core
Imports TELTAREL.Nucleo
Imports System.Runtime.InteropServices

Partial Public Module QaRecorrido

    ''' <summary>
    ''' Module-wide flag that this walk sets to True before its timer starts; the code shown here
    ''' only writes it.
    ''' </summary>
    Private contestarSi As Boolean

    ''' <summary>
    ''' Forms the timer must leave alone: those this walk opened itself and previews it has already
    ''' applied. Being a set, adding the same form twice is harmless.
    ''' </summary>
    Private ReadOnly conocidas As HashSet(Of Form)

    ' Carpeta de imagenes: vacio = no se sacan fotos.
    Private carpetaImagenes As String

    ''' <summary>
    ''' The result counts failed checks, so 0 means every check passed; if the row is missing the
    ''' function returns 1 from that single failed check.
    ''' </summary>
    Private Function ProbarBonificacionCompra(args As String()) As Integer
        Dim saldo As Integer = 0
        ' Passes are only logged; each failure is logged and adds one to `saldo`, which becomes
        ' the return value.
        Dim v = Sub(ok As Boolean, texto As String)
                    Escribir(If(ok, "  OK    ", "  FALLA ") & texto)
                    If Not ok Then saldo += 1
                End Sub
        TicketPos.SinImprimir = True
        contestarSi = True
        ' `Val` reads leading numeric text with '.' as separator whatever the culture, so
        ' "--precio 120" gives 120 while a missing or non-numeric argument gives 0.
        Dim compra As Long = CLng(Val(Argumento(args, "--compra", "0")))
        Dim codigo As String = Argumento(args, "--codigo", "")
        Dim precio As Decimal = CDec(Val(Argumento(args, "--precio", "0")))
        Dim proveedorId As Integer = CInt(Val(Argumento(args, "--proveedor-id", "0")))
        ' Waits by pumping messages every 15 ms so shown forms keep painting and the timer keeps
        ' ticking; a plain Sleep would freeze both.
        Dim pausaMs = Sub(ms As Integer)
                          Dim reloj As Stopwatch = Stopwatch.StartNew()
                          While reloj.ElapsedMilliseconds < ms
                              Application.DoEvents()
                              Threading.Thread.Sleep(15)
                          End While
                      End Sub
        ' Calls a non-public instance method chosen by name and argument count; `First` throws
        ' when none matches, and that exception leaves through the Finally block.
        Dim buscadores = Function(o As Object, metodo As String, parametros As Object()) As Object
                             Return o.GetType().GetMethods(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic) _
                                 .First(Function(m) m.Name = metodo AndAlso m.GetParameters().Length = parametros.Length) _
                                 .Invoke(o, parametros)
                         End Function
        Dim guardarFoto = Sub(f As Form, nombre As String)
                              ' An empty folder turns photos off, and disposed forms are skipped
                              ' because the walk may close a form before photographing it.
                              If carpetaImagenes <> "" AndAlso f IsNot Nothing AndAlso Not f.IsDisposed Then
                                  Try
                                      IO.Directory.CreateDirectory(carpetaImagenes)
                                      f.TopMost = True
                                      f.Activate()
                                      ' Pumping after activation lets the form repaint on top
                                      ' before it is captured.
                                      Bombear(500)
                                      Dim limites As Rectangle = f.Bounds
                                      ' Sizes are kept at least 1×1 because `Bitmap` rejects a
                                      ' zero width or height.
                                      Using imagen As New Bitmap(Math.Max(limites.Width, 1), Math.Max(limites.Height, 1))
                                          ' Names ending in "-listo" are copied from the screen,
                                          ' so anything drawn over the form is included; other
                                          ' names use `DrawToBitmap`, which renders the form
                                          ' alone.
                                          If nombre.EndsWith("-listo") Then
                                              Using g As Graphics = Graphics.FromImage(imagen)
                                                  g.CopyFromScreen(limites.Location, Point.Empty, limites.Size)
                                              End Using
                                          Else
                                              f.DrawToBitmap(imagen, New Rectangle(0, 0, imagen.Width, imagen.Height))
                                          End If
                                          imagen.Save(IO.Path.Combine(carpetaImagenes, nombre & ".png"), Imaging.ImageFormat.Png)
                                      End Using
                                      Escribir("    foto " & nombre)
                                  Catch ex As Exception
                                      ' A failed photo is only logged and never counts as a failed
                                      ' check.
                                      Escribir("    (sin foto " & nombre & ": " & ex.Message & ")")
                                  End Try
                              End If
                          End Sub
        Dim compraFicha As Form = Nothing
        ' Holds the last logged text, so a dialog still open on the next tick is logged and
        ' photographed once.
        Dim ultimoTitulo As String = ""
        Dim logCola As New List(Of String)()
        Dim ticket As Integer = 0
        Dim foliosEmitidos As Integer = 0
        Dim enEspera As Boolean = False
        ' With a price of 120 this reads "Precio final $120: …", and it is the text typed into
        ' empty dialog boxes.
        Dim aviso As String = "Precio final $" & precio.ToString("0.##") & ": el proveedor bonifico la diferencia y queda a cuenta"
        ' Every 250 ms, finds dialogs this test did not open itself, logs their titles and text and
        ' photographs them; then answers them as the other walks do (VigilarVentanas, "Si").
        Dim espia As New Timer With {.Interval = 250}
        AddHandler espia.Tick,
            Sub(sender As Object, ea As EventArgs)
                ' Stopped while it works: the photo pumps messages and would run this tick again.
                espia.Stop()
                ticket += 1
                ' The list is copied first because clicking or closing dialogs can change
                ' `OpenForms` during the loop.
                For Each dialogo As Form In Application.OpenForms.OfType(Of Form)().ToList()
                    If dialogo Is compraFicha OrElse dialogo.IsDisposed OrElse conocidas.Contains(dialogo) Then Continue For
                    ' A box keeps its owner's title, so its message is logged with it ("Listo...").
                    Dim dice As String = dialogo.Text & " " & TextoDelAviso(dialogo)
                    If dice <> ultimoTitulo Then
                        ultimoTitulo = dice
                        logCola.Add(dice)
                        foliosEmitidos += 1
                        ' Dialog photos continue after steps 01 and 02, so the first new dialog
                        ' gives paso-03 and the second paso-04.
                        guardarFoto(dialogo, "paso-" & (2 + foliosEmitidos).ToString("00") & "-" & dialogo.Name)
                    End If
                    For Each caja As TextBox In TodosLosControles(dialogo).OfType(Of TextBox)()
                        ' Fills only empty editable boxes with the notice, so a dialog asking for
                        ' text (the preview's motive) gets an answer and typed text is kept.
                        If Not caja.ReadOnly AndAlso caja.Text = "" Then caja.Text = aviso
                    Next
                    ' The preview, its motive written, is applied with its own button.
                    If TypeOf dialogo Is RecalculoVistaPreviaForm Then
                        conocidas.Add(dialogo)
                        Dim aplicar As Button = BotonesDentro(dialogo).FirstOrDefault(Function(b) b.Text = "Aplicar la correccion")
                        ' The click is queued rather than run here, so it happens after this tick
                        ' returns and the timer restarts.
                        If aplicar IsNot Nothing Then dialogo.BeginInvoke(New Action(AddressOf aplicar.PerformClick))
                    End If
                Next
                VigilarVentanas(sender, ea)
                espia.Start()
            End Sub
        espia.Start()
        Dim corregir As CorregirCostosCompraForm = Nothing
        Try
            corregir = New CorregirCostosCompraForm(compra)
            ' Registered so the timer never treats the correction form as a dialog, even while
            ' `compraFicha` is still Nothing during the first pause.
            conocidas.Add(corregir)
            corregir.StartPosition = FormStartPosition.CenterScreen
            corregir.Show()
            pausaMs(3500)
            ' From here the timer also skips this form by identity; `compraFicha` is switched to
            ' each form the walk drives next.
            compraFicha = corregir
            guardarFoto(corregir, "paso-01-compra")
            Dim grid As DataGridView = CampoQa(Of DataGridView)(corregir, "grid")
            Dim renglon As DataGridViewRow = grid.Rows.Cast(Of DataGridViewRow)().FirstOrDefault(
                Function(rw) CStr(rw.Cells("codigo").Value) = codigo)
            v(renglon IsNot Nothing, "la compra trae el renglon " & codigo)
            If renglon Is Nothing Then Return saldo
            renglon.Cells("nuevo").Value = precio
            grid.CurrentCell = renglon.Cells("nuevo")
            ' Commits the value set in code so the form sees the new price.
            grid.EndEdit()
            pausaMs(1500)
            guardarFoto(corregir, "paso-02-costo-correcto")
            ' Close is queued so it runs inside the wait loop's pumping; `enEspera` turns True
            ' only once Close returns, after the timer has answered whatever dialogs it raised.
            corregir.BeginInvoke(New Action(
                Sub()
                    corregir.Close()
                    enEspera = True
                End Sub))
            Dim sw As Stopwatch = Stopwatch.StartNew()
            ' Loops until Close has returned and no preview remains, capped at 60 s; reaching the
            ' cap makes the next check fail.
            While sw.ElapsedMilliseconds < 60000 AndAlso
                  (Not enEspera OrElse
                   Application.OpenForms.OfType(Of RecalculoVistaPreviaForm)().Any())
                Application.DoEvents()
                Threading.Thread.Sleep(15)
            End While
            v(enEspera AndAlso
              Not Application.OpenForms.OfType(Of RecalculoVistaPreviaForm)().Any(),
              "vista previa revisada, motivo escrito y correccion aplicada")
            ' Passes if any logged dialog text contains "Listo", the confirmation the timer
            ' captured.
            v(logCola.Any(Function(a) a.Contains("Listo")),
              "el programa confirmo: " & logCola.LastOrDefault())
            pausaMs(2500)
            compraFicha = corregir
            guardarFoto(corregir, "paso-06-compra-corregida")
            Dim detalle As String = CampoQa(Of Label)(corregir, "lblDetalle").Text
            Escribir("    " & detalle)
            corregir.Close()
            pausaMs(800)

            Dim cuenta As New EstadoCuentaTerceroForm(True, proveedorId)
            conocidas.Add(cuenta)
            cuenta.Show()
            pausaMs(4500)
            compraFicha = cuenta
            Dim tabs As TabControl = CampoQa(Of TabControl)(cuenta, "tabs")
            guardarFoto(cuenta, "paso-07-estado-cuenta")
            Dim anticipoBuscador As AnticipoForm
            Dim gridA As DataGridView
            Dim filaPago As DataGridViewRow
            ' Selects the first tab whose title starts with "Documentos"; if none does, the
            ' current tab stays and is photographed as it is.
            For i As Integer = 0 To tabs.TabPages.Count - 1
                If tabs.TabPages(i).Text.StartsWith("Documentos") Then
                    tabs.SelectedIndex = i
                    Exit For
                End If
            Next
            pausaMs(2500)
            guardarFoto(cuenta, "paso-08-a-favor")
            cuenta.Close()
            pausaMs(800)

            anticipoBuscador = New AnticipoForm(FamiliaCobranza.Proveedor)
            conocidas.Add(anticipoBuscador)
            anticipoBuscador.StartPosition = FormStartPosition.CenterScreen
            anticipoBuscador.Show()
            pausaMs(2000)
            ' Loads the supplier into the advances form through its own non-public selection
            ' method.
            buscadores(anticipoBuscador, "SeleccionarEntidadBuscada", New Object() {proveedorId})
            pausaMs(3000)
            compraFicha = anticipoBuscador
            gridA = CampoQa(Of DataGridView)(anticipoBuscador, "gridAnticipos")
            filaPago = gridA.Rows.Cast(Of DataGridViewRow)() _
                .FirstOrDefault(Function(rw) Convert.ToString(rw.Cells("tipo").Value).StartsWith("Pago"))
            v(filaPago IsNot Nothing,
              "Anticipos a proveedor ofrece el pago con saldo a favor: " &
              If(filaPago Is Nothing, "(no)",
                 Convert.ToString(filaPago.Cells("folio").Value) & " disponible " & Convert.ToString(filaPago.Cells("disponible").Value)))
            ' Making the payment row current brings it into view for the next photo.
            If filaPago IsNot Nothing Then gridA.CurrentCell = filaPago.Cells("folio")
            pausaMs(2500)
            guardarFoto(anticipoBuscador, "paso-09-anticipos")
            anticipoBuscador.Close()
        Finally
            ' Closed while the timer still answers its question; then the timer is stopped so an
            ' early return or exception does not leave it firing.
            If corregir IsNot Nothing AndAlso Not corregir.IsDisposed Then corregir.Close()
            espia.Stop()
        End Try
        Return saldo

    End Function

End Module
