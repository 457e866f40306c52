' Automates QA passes inside the application's own UI thread: it answers dialogs that pop up,
' saves screenshots of them, prints a two-page test job and logs pass/fail checks. EnumAuto is
' meant to be called repeatedly, and yaCapturadas and cuantasAutoDespues carry its progress
' between calls, so a window is raised on one call and captured on a later one. Each verification
' helper writes an OK or FALLA line through Escribir and increments its own failure counter.
Imports System.Drawing.Imaging
Imports System.Drawing.Printing

Partial Public Module QaRecorrido

#Region "  EnumAuto"

    ''' <summary>
    ''' Stage of the run: 0 until the shift-fund notice is accepted, 1 after that, 2 once the
    ''' CajaMovimientoForm has been captured. It is part of every window key.
    ''' </summary>
    Private cuantasAutoDespues As Integer
    ''' <summary>
    ''' Handled window keys: key &amp; "*" marks a window already raised, the bare key marks it
    ''' already captured. It must be created before EnumAuto runs.
    ''' </summary>
    Private yaCapturadas As HashSet(Of String)

    Private Sub EnumAuto()
        ' The callback only gathers handles, so all the work runs after enumeration ends.
        Dim listaVentanas As New List(Of IntPtr)()
        EnumThreadWindows(
            GetCurrentThreadId(),
            Function(hWnd, lParam)
                listaVentanas.Add(hWnd)
                Return True
            End Function,
            IntPtr.Zero)
        For Each ventana In listaVentanas
            Dim titulo = TextoDe(ventana)

            Dim etiquetas = HijosDe(ventana).
                        Where(Function(x) ClaseDe(x) = "Static").
                        Select(Function(x) TextoDe(x).Trim()).
                        Where(Function(t) t <> "").ToList()

            Dim todosbotones = HijosDe(ventana).
                                Where(Function(x) ClaseDe(x) = "Button").
                                Select(Function(x) Tuple.Create(x, TextoDe(x).Replace("&", "").Trim())).ToList()


            ' For example "Fondo del turno#0", so the same title is handled again once the stage
            ' changes.
            Dim clave = titulo & "#" & cuantasAutoDespues

            ' On first sighting the window is only raised: -1 is HWND_TOPMOST and &H3 keeps its
            ' size and position. The capture waits for a later call, when the window is on top and
            ' drawn.
            If Not yaCapturadas.Contains(clave & "*") Then
                yaCapturadas.Add(clave & "*")
                SetForegroundWindow(ventana)
                SetWindowPos(ventana, New IntPtr(-1), 0, 0, 0, 0, &H3)

            ElseIf Not yaCapturadas.Contains(clave) Then
                yaCapturadas.Add(clave)
                Dim nombre = If(titulo = "Fondo del turno", "1-aviso-fondo", "3-bloqueo")

                Dim rect As Rectangle
                GetWindowRect(ventana, rect)
                ' GetWindowRect writes left, top, right and bottom into X, Y, Width and Height,
                ' and FromLTRB converts them, so (100, 50, 500, 350) becomes a 400x300 area at
                ' (100, 50).
                rect = Rectangle.FromLTRB(rect.X, rect.Y, rect.Width, rect.Height)

                ' Math.Max keeps the bitmap at least 1x1 when the window has no area.
                Using bmp As New Bitmap(Math.Max(rect.Width, 1), Math.Max(rect.Height, 1))
                    Using g = Graphics.FromImage(bmp)
                        g.CopyFromScreen(rect.Location, Point.Empty, rect.Size)
                    End Using
                    IO.Directory.CreateDirectory(carpetaImagenes)
                    bmp.Save(IO.Path.Combine(carpetaImagenes, nombre & ".png"), ImageFormat.Png)
                End Using


                Escribir($"  OK    [{titulo}] {String.Join(" | ", etiquetas)}")

                ' Captions have "&" removed, so "&Aceptar" matches. PostMessage queues the click
                ' instead of waiting for the dialog to close.
                Dim aceptar = todosbotones.
                        FirstOrDefault(Function(x) {"Sí", "Si", "Yes", "Aceptar", "OK"}.Contains(x.Item2))
                If aceptar IsNot Nothing Then

                    PostMessage(aceptar.Item1, BM_CLICK, IntPtr.Zero, IntPtr.Zero)
                End If
                If titulo = "Fondo del turno" Then
                    cuantasAutoDespues = 1
                End If
            End If
        Next

        ' Setting DialogResult closes the modal cash-movement form after its screenshot is saved.
        If cuantasAutoDespues = 1 Then
            Dim cajaDespues = Application.OpenForms.Cast(Of Form)().
                 FirstOrDefault(Function(x) TypeOf x Is CajaMovimientoForm AndAlso x.Visible)

            If cajaDespues IsNot Nothing Then
                GuardarPantalla(cajaDespues, "2-retiro-del-fondo")
                cuantasAutoDespues = 2
                cajaDespues.DialogResult = DialogResult.Cancel

            End If

        End If
    End Sub

#End Region

#Region "  QA hojas por servidor"

    Private pagina As Integer

    Private Sub ImprimirPaginaPrueba(s As Object, ev As PrintPageEventArgs)
        pagina += 1
        Using fuente As New Font("Segoe UI", 20.0F)
            ev.Graphics.DrawString("QA hojas por servidor - pagina " & pagina, fuente, Brushes.Black, 60.0F, 60.0F)
        End Using
        ' Prints exactly two pages only when pagina starts at 0, so it must be reset before
        ' another print job.
        ev.HasMorePages = pagina < 2
    End Sub

#End Region

#Region "  Verificaciones"

    Private fallasTraspaso As Integer
    Private tipoTraspaso As Type
    Private banderasTraspaso As Reflection.BindingFlags
    Private formTraspaso As TraspasoAlmacenForm

    Private Sub VerificarTraspaso(ok As Boolean, texto As String)
        Escribir("   " & If(ok, "OK   ", "FALLA ") & texto)
        If Not ok Then
            fallasTraspaso += 1
        End If
    End Sub

    Private Sub AsignarCampoTraspaso(campo As String, valor As Object)
        ' GetField returns Nothing for an unknown name or wrong flags, and SetValue then throws
        ' NullReferenceException.
        tipoTraspaso.GetField(campo, banderasTraspaso).SetValue(formTraspaso, valor)
    End Sub

    Private fallasComprobacion As Integer

    Private Sub Comprobar(nombre As String, condicion As Boolean, detalle As String)
        If condicion Then
            Escribir("   OK   " & nombre)
        Else
            Escribir("   FALLA " & nombre & " -> " & detalle)
            fallasComprobacion += 1
        End If
    End Sub

    Private fallasVenta As Integer
    Private ventaAbierta As VentaForm
    Private tablaVenta As DataTable
    Private filasVenta As Func(Of List(Of DataRow))
    Private precioBuscado As Decimal

    Private Sub VerificarVenta(c As Boolean, m As String)
        Escribir(If(c, "  OK    ", "  FALLA ") & m)
        If Not c Then
            fallasVenta += 1
        End If
    End Sub

    Private Function HayVentaAbierta() As Boolean
        ventaAbierta = Application.OpenForms.OfType(Of VentaForm)().FirstOrDefault()
        Return ventaAbierta IsNot Nothing
    End Function

    Private Function FilasVigentes() As List(Of DataRow)
        ' Deleted rows are skipped because their column values can no longer be read.
        Return tablaVenta.Rows.Cast(Of DataRow)().Where(Function(r) Not r.RowState = DataRowState.Deleted).ToList()
    End Function

    Private Function PreciosVenta() As String
        ' Rows come from the filasVenta delegate, for example FilasVigentes, which must be set
        ' first.
        Return String.Join(", ", filasVenta.Invoke().Select(Function(r) FormatoPos.Moneda(Convert.ToDecimal(r("precio_unitario")))))
    End Function

    Private Function TienePrecioBuscado(r As DataRow) As Boolean
        Return Convert.ToDecimal(r("precio_unitario")) = precioBuscado
    End Function

    Private fallasCajero As Integer

    Private Sub VerificarCajero(c As Boolean, m As String)
        Escribir(If(c, "  OK    ", "  FALLA ") & m)
        If Not c Then
            fallasCajero += 1
        End If
    End Sub

#End Region

End Module
