Imports System.Reflection

Partial Public Module QaRecorrido

    ' Pruebas de recorrido: levantan ventanas reales (igual que el
    ' vendedor o el cajero usan el programa), revisan los botones y los
    ' campos en pantalla, y capturan la pantalla de cada paso para verla
    ' despues sin tener que abrir nada. Sirve para cazar lo que se
    ' despinta sin que ningun calculo de fondo falle.

    ' El recorrido del pedido a proveedor: la cotizacion y luego el pedido
    ' que se abren igual que se manejan, y despues la compra de la caja
    ' jalando el pedido. Revisa que las pantallas aparecen vivas, con
    ' los renglones completos y ligados, y que los botones respetan su
    ' grupo.
    Private Function ProbarModificarYJalar(args As String()) As Integer
        Dim fallas = 0
        Dim revisar As Action(Of Boolean, String) =
            Sub(bueno, que)
                If bueno Then
                    Escribir("OK   " & que)
                Else
                    Escribir("FALLO " & que)
                    fallas += 1
                End If
            End Sub

        ' Val gives 0 for a missing or non-numeric argument, and 0 means the argument is absent.
        Dim cotizacion = CLng(Val(Argumento(args, "--cotizacion", "0")))
        Dim pedido = CLng(Val(Argumento(args, "--pedido", "0")))
        Dim almacen = CInt(Val(Argumento(args, "--almacen", "0")))
        Dim proveedor = CInt(Val(Argumento(args, "--proveedor", "0")))

        ' A failure here does not stop the run. The later steps still go ahead with the zero
        ' values.
        revisar(cotizacion > 0 AndAlso pedido > 0,
                $"llegan la cotizacion {cotizacion} y el pedido {pedido}")

        ' No imprime tickets mientras abre los documentos del recorrido.
        TicketPos.SinImprimir = True

        Dim renglonesDe As Func(Of Form, Integer) =
            Function(f)
                Dim grid = TodosLosControles(f).OfType(Of DataGridView)().FirstOrDefault()
                If grid IsNot Nothing Then
                    ' The new-row placeholder is left out so the count matches the document's
                    ' lines.
                    Return grid.Rows.Cast(Of DataGridViewRow)().Count(Function(r) Not r.IsNewRow)
                End If
                ' -1 means no grid was found, and it never equals a line count.
                Return -1
            End Function

        Dim capturar As Action(Of Form, String) =
            Sub(f, nombre)
                ' In Visual Basic, Nothing = "" is True, so an unset folder also turns screenshots
                ' off.
                If Not carpetaImagenes = "" Then
                    Try
                        IO.Directory.CreateDirectory(carpetaImagenes)
                        ' The size is at least 1×1 because Bitmap rejects a zero width or height,
                        ' as with a form of no size.
                        Using imagen As New Bitmap(Math.Max(f.Width, 1), Math.Max(f.Height, 1))
                            f.DrawToBitmap(imagen, New Rectangle(0, 0, f.Width, f.Height))
                            imagen.Save(IO.Path.Combine(carpetaImagenes,
                                                        nombre & ".png"),
                                        Imaging.ImageFormat.Png)
                        End Using
                    Catch ex As Exception
                        Escribir("   (no se pudo guardar la imagen " & nombre &
                                 ": " & ex.Message & ")")
                    End Try
                End If
            End Sub

        Dim cerrar As Action(Of Form) =
            Sub(f)
                ' The form leaves the known set before it is disposed, so the set never keeps a
                ' disposed form.
                conocidas.Remove(f)
                f.Hide()
                f.Dispose()
                ' Pumping after disposing lets pending messages finish before the next screen
                ' opens.
                Bombear(300)
            End Sub

        ' 1. LA CONSULTA DE COTIZACIONES: se abre como vendedor.
        Dim cotizaciones As New ConsultaVentasForm("VN0101")
        conocidas.Add(cotizaciones)
        cotizaciones.Show()
        Bombear(2500)
        revisar(BotonesDentro(cotizaciones).Any(Function(b) b.Text = "Modificar" AndAlso b.Visible),
                "Consulta de cotizaciones: boton Modificar")
        capturar(cotizaciones, "01_consulta_cotizaciones")
        cerrar(cotizaciones)

        ' 2. EL PEDIDO: la consulta se abre como el comprador.
        Dim compras As New ConsultaComprasForm("CN0101")
        conocidas.Add(compras)
        compras.Show()
        Bombear(2500)
        revisar(BotonesDentro(compras).Any(Function(b) b.Text = "Modificar pedido" AndAlso b.Visible),
                "Consulta de pedidos a proveedor: boton Modificar pedido")
        capturar(compras, "02_consulta_pedidos_proveedor")
        cerrar(compras)

        ' 3. MODIFICAR LA COTIZACION: la captura carga lo que ya trae.
        Dim doc = ClienteApi.ObtenerDocumentoParaConsulta(cotizacion)
        revisar(doc.Modificable, "la cotizacion es modificable")
        Dim captura As New DocumentoVentaForm(doc.TipoCodigo)
        conocidas.Add(captura)
        revisar(captura.CargarParaModificar(cotizacion), "la captura de venta carga la cotizacion")
        captura.Show()
        Bombear(2000)
        revisar(renglonesDe(captura) = doc.Renglones.Count,
                $"la captura de venta trae sus {doc.Renglones.Count} renglon(es) ({renglonesDe(captura)})")
        revisar(captura.Text.StartsWith("Modificar") AndAlso captura.Text.Contains(doc.FolioTexto),
                $"el titulo dice que se modifica ({captura.Text})")
        capturar(captura, "03_modificar_cotizacion")
        cerrar(captura)

        ' 4. MODIFICAR EL PEDIDO: lo mismo con el pedido a proveedor.
        Dim pconsulta = ClienteApi.ObtenerDocumentoParaConsulta(pedido)
        Dim pedidoForm As New DocumentoCompraForm(pconsulta.TipoCodigo)
        conocidas.Add(pedidoForm)
        revisar(pedidoForm.CargarParaModificar(pedido), "la captura de compra carga el pedido")
        pedidoForm.Show()
        Bombear(2000)
        revisar(renglonesDe(pedidoForm) = pconsulta.Renglones.Count,
                $"la captura de compra trae sus {pconsulta.Renglones.Count} renglon(es) ({renglonesDe(pedidoForm)})")
        revisar(pedidoForm.Text.StartsWith("Modificar") AndAlso pedidoForm.Text.Contains(pconsulta.FolioTexto),
                $"el titulo dice que se modifica ({pedidoForm.Text})")
        capturar(pedidoForm, "04_modificar_pedido_proveedor")
        cerrar(pedidoForm)

        ' 5. LA COMPRA SIN PEDIDO: la caja abre la llegada al almacen nueva.
        Dim compra As New CompraTactilForm(Nothing, "CE0104",
                                           If(almacen > 0, CType(almacen, Integer?), Nothing),
                                           False)
        conocidas.Add(compra)
        compra.Show()
        Bombear(2500)

        ' El boton que jala el pedido: no debe quedar encimado y debe caber
        ' dentro de su grupo.
        Dim jalar = BotonesDentro(compra).FirstOrDefault(
            Function(b) b.Text.StartsWith("Jalar pedido") AndAlso b.Visible)
        revisar(jalar IsNot Nothing, "Compra de la caja: boton Jalar pedido")
        If jalar IsNot Nothing Then
            ' Only siblings in the same parent are compared, since Bounds are in the parent's
            ' coordinates.
            Dim pisados = jalar.Parent.Controls.Cast(Of Control)().
                Where(Function(c) c IsNot jalar AndAlso c.Visible AndAlso
                                   c.Bounds.IntersectsWith(jalar.Bounds)).
                Select(Function(c) If(c.Text = "", c.Name, c.Text)).ToList()
            revisar(pisados.Count = 0,
                    "el boton Jalar pedido no queda encimado" &
                    If(pisados.Count = 0, "", " (lo pisa: " & String.Join(", ", pisados) & ")"))
            ' Only the right edge is checked against the group's width.
            revisar(jalar.Right <= jalar.Parent.ClientSize.Width,
                    "el boton Jalar pedido cabe dentro de su grupo")
        End If
        capturar(compra, "05_compra_caja_sin_pedido")

        ' Jala el pedido: el proveedor se elige antes por reflexion, y la
        ' compra toma los renglones del pedido, ligados.
        Dim elegir = GetType(CompraTactilForm).GetMethod("ElegirProveedor",
            BindingFlags.Instance Or BindingFlags.NonPublic)
        ' ElegirProveedor is private, so it is reached by reflection. It has to run before
        ' TraerPedido so the order is pulled with a supplier already chosen. If the method is
        ' renamed, GetMethod returns Nothing and this line throws instead of counting a failure.
        elegir.Invoke(compra, New Object() {proveedor})
        compra.TraerPedido(pedido)
        Bombear(1200)

        Dim renglones = compra.RenglonesParaPrueba
        revisar(compra.PedidoLigado.HasValue AndAlso compra.PedidoLigado.Value = pedido,
                "la compra queda ligada al pedido")
        ' Every row must have Item4 set, and the first row's Item1 must equal the first order
        ' line's quantity.
        revisar(renglones.Count = pconsulta.Renglones.Count AndAlso
                renglones.All(Function(x) x.Item4) AndAlso
                renglones(0).Item1 = pconsulta.Renglones(0).Cantidad,
                "llegan los renglones del pedido, ligados, con su cantidad (" &
                String.Join(", ", renglones.Select(
                    Function(x) x.Item1.ToString("0.##") & " " & x.Item2)) & ")")
        revisar(BotonesDentro(compra).Any(Function(b) b.Text.StartsWith("Pedido jalado")),
                "el boton dice que el pedido ya se jalo")
        capturar(compra, "06_compra_caja_pedido_jalado")
        cerrar(compra)

        Return fallas
    End Function

    ' La nomina pagada al momento en caja: se busca el turno abierto, se
    ' abre la pantalla de Depositos y retiros como la caja, desde la
    ' seccion de nominas por pagar se elige la que va, y se aplica un
    ' abono. Revisa el boton "Nomina", los campos (el importe que nace
    ' con lo que falta, y el boton verde "Pagar nomina"), y que el abono
    ' baje de verdad lo que falta.
    Private Function ProbarPagarNominaCaja(args As String()) As Integer
        Dim fallas = 0
        Dim revisar As Action(Of Boolean, String) =
            Sub(bueno, que)
                If bueno Then
                    Escribir("OK   " & que)
                Else
                    Escribir("FALLO " & que)
                    fallas += 1
                End If
            End Sub

        Dim turno = CLng(Val(Argumento(args, "--sesion", "0")))
        Dim prenomina = CInt(Val(Argumento(args, "--prenomina", "0")))
        Dim abono = CDec(Val(Argumento(args, "--abono", "100")))

        ' No imprime tickets mientras abre las pantallas del recorrido.
        TicketPos.SinImprimir = True

        Dim capturar As Action(Of Form, String) =
            Sub(f, nombre)
                If Not carpetaImagenes = "" Then
                    Try
                        IO.Directory.CreateDirectory(carpetaImagenes)
                        Using imagen As New Bitmap(Math.Max(f.Width, 1), Math.Max(f.Height, 1))
                            f.DrawToBitmap(imagen, New Rectangle(0, 0, f.Width, f.Height))
                            imagen.Save(IO.Path.Combine(carpetaImagenes,
                                                        nombre & ".png"),
                                        Imaging.ImageFormat.Png)
                        End Using
                    Catch ex As Exception
                        Escribir("   (no se pudo guardar la imagen " & nombre &
                                 ": " & ex.Message & ")")
                    End Try
                End If
            End Sub

        ' Los campos que viven adentro de la pantalla de Depositos y
        ' retiros se leen por reflexion.
        Dim campo As Func(Of Form, String, Object) =
            Function(f, nombre)
                ' The names passed here must match private fields of CajaMovimientoForm. A renamed
                ' field makes GetField return Nothing, and the whole check stops with an
                ' exception.
                Return GetType(CajaMovimientoForm).GetField(nombre,
                    BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f)
            End Function

        ' 1. EL TURNO ABIERTO.
        Dim sesion = ClienteApi.ObtenerSesionesAbiertas(0).
            Concat(ClienteApi.ObtenerSesionesAbiertas(1)).
            FirstOrDefault(Function(s) s.Id = turno)
        revisar(sesion IsNot Nothing, $"el turno {turno} esta abierto")
        ' The steps below need the session, so the run ends here with the failures counted so far.
        If sesion Is Nothing Then Return fallas

        ' 2. LA NOMINA ABIERTA: se aparta la que va a pagar.
        Dim prenominas = ClienteApi.ObtenerNominasPorPagarDeSesion(turno)
        Dim nomina = prenominas.FirstOrDefault(Function(n) n.PrenominaId = prenomina)
        revisar(nomina IsNot Nothing, $"la nomina {prenomina} esta por pagar en ese turno")
        If nomina Is Nothing Then Return fallas

        ' 3. LAS PANTALLAS: se abre "Depositos y retiros" del turno como la
        '    caja, y luego la lista de nominas por pagar.
        Dim movimientos As New CajaMovimientoForm(sesion, "RETIRO")
        conocidas.Add(movimientos)
        movimientos.Show()
        Bombear(2000)

        Dim botonNomina As Button = DirectCast(campo(movimientos, "btnNomina"), Button)
        revisar(botonNomina.Visible AndAlso botonNomina.Text.StartsWith("Nomina"),
                $"Depositos y retiros ofrece la nomina ({botonNomina.Text})")
        ' Only controls placed directly on the form are checked for overlap.
        Dim pisados = movimientos.Controls.Cast(Of Control)().
            Where(Function(c) c IsNot botonNomina AndAlso c.Visible AndAlso
                               c.Bounds.IntersectsWith(botonNomina.Bounds)).
            Select(Function(c) If(c.Text = "", c.Name, c.Text)).ToList()
        revisar(pisados.Count = 0,
                "el boton de la nomina no queda encimado" &
                If(pisados.Count = 0, "", " (lo pisa: " & String.Join(", ", pisados) & ")"))
        capturar(movimientos, "01_depositos_retiros_con_nomina")

        botonNomina.PerformClick()
        Bombear(800)

        Dim listaNominas = System.Windows.Forms.Application.OpenForms.Cast(Of Form).
            FirstOrDefault(Function(x) x.Text = "Nominas por pagar" AndAlso x.Visible)
        If listaNominas IsNot Nothing Then
            capturar(listaNominas, "02_lista_nominas")
            ' First throws if the list screen has no ListBox.
            Dim cajaLista = listaNominas.Controls.OfType(Of ListBox)().First()
            For i = 0 To cajaLista.Items.Count - 1
                ' The first item whose text starts with the payroll period is taken. If none
                ' matches, the selection stays as it was and the click still fires.
                If cajaLista.Items(i).ToString().StartsWith(nomina.Periodo) Then
                    cajaLista.SelectedIndex = i
                    Exit For
                End If
            Next
            ' OnClick is protected and ListBox has no PerformClick, so the click is raised by
            ' reflection. Setting SelectedIndex alone does not raise Click.
            cajaLista.GetType().GetMethod("OnClick",
                BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(
                cajaLista, New Object() {EventArgs.Empty})
            Bombear(800)
        End If

        ' 4. EL IMPORTE QUE NACE CON LO QUE FALTA, Y EL BOTON VERDE.
        Dim importe As TextBox = DirectCast(campo(movimientos, "txtImporte"), TextBox)
        Dim registrar As Button = DirectCast(campo(movimientos, "btnRegistrar"), Button)
        ' Decimal.Parse throws on empty or unreadable text, which stops the run rather than
        ' counting a failure.
        revisar(Decimal.Parse(importe.Text) = nomina.PorPagar,
                $"el importe nace con lo que falta ({importe.Text})")
        revisar(registrar.Text.StartsWith("Pagar nomina") AndAlso
                registrar.Text.Contains(nomina.Periodo),
                $"el boton verde dice que paga la nomina ({registrar.Text.Replace(Environment.NewLine, " / ")})")
        capturar(movimientos, "03_nomina_elegida")

        ' 5. EL ABONO: se captura y se registra.
        importe.Text = abono.ToString("0.00")
        Bombear(300)
        ' This is read after pumping, so the button text has caught up with the new amount.
        revisar(registrar.Text.Contains(FormatoPos.MonedaConSigno(abono)),
                "el boton dice el abono capturado")

        ' The list is reset before the click so the notices printed below are only the ones caught
        ' during this payment.
        pagosPruebaGlobales = New List(Of String)
        ' The timer runs only across the click and the wait after it, so it checks every 300 ms
        ' while the payment is registered.
        Dim vigilante As New Timer With {.Interval = 300}
        AddHandler vigilante.Tick, AddressOf AtraparPagos
        vigilante.Start()
        registrar.PerformClick()
        Bombear(2500)
        vigilante.Stop()
        vigilante.Dispose()
        For Each aviso As String In pagosPruebaGlobales
            Escribir("   aviso: " & aviso)
        Next

        ' Y el saldo de la nomina bajo de verdad.
        Dim regreso = ClienteApi.ObtenerNominasPorPagarDeSesion(turno).
            FirstOrDefault(Function(n) n.PrenominaId = prenomina)
        ' The saved balance must drop by exactly the payment. For example, 1500.00 owed and a
        ' payment of 100 must leave 1400.00. A payroll missing from the list afterwards also
        ' counts as a failure.
        revisar(regreso IsNot Nothing AndAlso regreso.PorPagar = nomina.PorPagar - abono,
                $"el abono se registro: faltaban {nomina.PorPagar:N2}, faltan {If(regreso Is Nothing, 0D, regreso.PorPagar):N2}")
        ' Registering may close the screen itself, so it is only hidden and disposed if it is
        ' still alive.
        If Not movimientos.IsDisposed Then
            conocidas.Remove(movimientos)
            movimientos.Hide()
            movimientos.Dispose()
        End If
        Return fallas
    End Function

End Module
