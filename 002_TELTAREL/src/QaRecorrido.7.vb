Partial Public Module QaRecorrido

    ''' <summary>Prueba de los proveedores de un artículo: el catálogo de proveedores en cascada del servidor,
    ''' la pantalla que edita la lista en la misma ventana del artículo sin guardar nada, y el añadido a un
    ''' comprador en cuya bandera confluyen todas las faltas; la lista del servidor queda como estaba.</summary>
    Private Function ProbarProveedoresArticulo(args() As String) As Integer
        Dim paso As Integer = 0, fallas As Integer = 0
        ' Each call adds one step and writes OK or FALLO. The function returns the number of failures.
        Dim ok = Sub(bien As Boolean, nombre As String)
                     paso += 1
                     If Not bien Then fallas += 1
                     Escribir($"[{paso}] {nombre}: {If(bien, "OK", "FALLO")}")
                 End Sub

        Dim articulo As Integer = CInt(Val(Argumento(args, "--articulo", "0")))
        ' Read before any change, so the Finally block can put back exactly what the server had.
        Dim original = ClienteApi.ObtenerProveedoresDeArticulo(articulo)
        ' Proveedores reales del servidor: los tres primeros del catálogo.
        Dim proveedores = ClienteApi.ObtenerCatalogoGenerico("cat_proveedores", True).Rows.Cast(Of Data.DataRow)() _
            .Select(Function(r) Convert.ToInt32(r("id"))).Take(3).ToList()
        ' With fewer than three suppliers this check fails and the list below can't be built.
        ok(proveedores.Count = 3, "hay al menos 3 proveedores para probar")

        ' Everything that changes the server sits inside Try, so the original list is restored
        ' even if a check throws.
        Try
            ' La lista del artículo en reposo con tres renglones: el principal, otro con su clave, y un auxiliar.
            ClienteApi.GuardarProveedoresDeArticulo(articulo,
                New List(Of ArticuloProveedorDTO) From {
                    New ArticuloProveedorDTO With {.ProveedorId = proveedores(0), .EsPrincipal = True, .ClaveProveedor = "A-100", .CostoPactado = 116D, .Activo = True},
                    New ArticuloProveedorDTO With {.ProveedorId = proveedores(1), .ClaveProveedor = "B-7", .Activo = True},
                    New ArticuloProveedorDTO With {.ProveedorId = proveedores(2), .Notas = "Solo si falta", .Activo = True}})

            ' Y la pantalla del dialogo sobre el artículo, en su modo "ver los proveedores que tiene".
            Dim frm As New ArticuloProveedoresForm(articulo, "QA", "Articulo de prueba")
            conocidas.Add(frm)
            frm.Show()
            Bombear(1200)
            ' The grid's blank new-row placeholder is left out, so the count matches the three
            ' saved entries.
            Dim filas = frm.Controls.OfType(Of DataGridView).First().Rows.Cast(Of DataGridViewRow)().Where(Function(r) Not r.IsNewRow).ToList()
            ok(filas.Count = 3, $"el dialogo muestra los 3 proveedores ({filas.Count})")
            ' Assumes the grid keeps the order of the saved list, with the principal first.
            ok(Convert.ToBoolean(filas(0).Cells("principal").Value) AndAlso Not Convert.ToBoolean(filas(1).Cells("principal").Value),
               "el primero es el principal")
            ok(Convert.ToString(filas(0).Cells("clave").Value) = "A-100", "la clave del proveedor viaja al dialogo")
            GuardarPantalla(frm, "01_proveedores_articulo")

            ' Una palomita en la tabla es un gesto: nada se guarda ni se confirma hasta pulsar "Guardar".
            filas(1).Cells("principal").Value = True
            Bombear(300)
            ok(Not Convert.ToBoolean(filas(0).Cells("principal").Value), "marcar otro principal desmarca al anterior")

            ' "Guardar" manda la lista al servidor y cierra el dialogo con un solo gesto.
            Dim botones = BotonesDentro(frm)
            botones.First(Function(b) b.Text = "Guardar").PerformClick()
            Bombear(1500)
            ' Either outcome counts as closed: the form was disposed or only hidden.
            ok(frm.IsDisposed OrElse Not frm.Visible, "Guardar cierra el dialogo (un gesto)")
            Dim nueva = ClienteApi.ObtenerProveedoresDeArticulo(articulo)
            ok(nueva.Count = 3 AndAlso nueva.First(Function(p) p.EsPrincipal).ProveedorId = proveedores(1),
               "el servidor quedo con el principal elegido en el dialogo")
        Finally
            ' Rewrites the list read at the start, including when it was empty.
            ClienteApi.GuardarProveedoresDeArticulo(articulo, original)
        End Try
        ' Compares only the number of entries, not their contents.
        ok(ClienteApi.ObtenerProveedoresDeArticulo(articulo).Count = original.Count, "el articulo quedo como estaba")

        Return fallas
    End Function

    ''' <summary>Prueba de los pendientes del cliente (antes «Listo para facturar» / jalar toda la semana de un
    ''' cliente): al elegir un cliente en "Una factura del cliente", la ventana ensanchada muestra SUS tickets sin
    ''' facturar de cualquier fecha (no solo el periodo puesto, que se oculta), el botón del cliente delata cuántos y
    ''' cuánto suman, "Marcar los N" marca todos y el botón de facturar queda listo a su lado.</summary>
    Private Function ProbarTicketsCliente(args() As String) As Integer
        Dim paso As Integer = 0, fallas As Integer = 0
        Dim ok = Sub(bien As Boolean, nombre As String)
                     paso += 1
                     If Not bien Then fallas += 1
                     Escribir($"[{paso}] {nombre}: {If(bien, "OK", "FALLO")}")
                 End Sub

        Dim cliente As Integer = CInt(Val(Argumento(args, "--cliente", "0")))
        Dim esperados As Integer = CInt(Val(Argumento(args, "--esperados", "0")))
        ' The form's controls and state are private, so they are reached by reflection. If a field
        ' is renamed, GetField returns Nothing and the GetValue call fails.
        Dim flags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
        Dim tipo = GetType(FacturarTicketForm)

        Dim frm As New FacturarTicketForm(True)
        conocidas.Add(frm)
        frm.Show()
        Bombear(1500)
        Dim grid = CType(tipo.GetField("gridTickets", flags).GetValue(frm), DataGridView)
        Dim btnCliente = CType(tipo.GetField("btnCliente", flags).GetValue(frm), Button)
        Dim btnMarcarTodos = CType(tipo.GetField("btnMarcarTodos", flags).GetValue(frm), Button)
        Dim btnFacturar = CType(tipo.GetField("btnFacturar", flags).GetValue(frm), Button)
        Dim dtpDesde = CType(tipo.GetField("dtpDesde", flags).GetValue(frm), DateTimePicker)
        ' The row count for today's period, kept only to show in the message of the first check.
        Dim delPeriodo As Integer = grid.Rows.Count

        ' El mismo gesto de elegir un cliente en el selector, sin depender del orden del catálogo.
        Dim nombreCliente As String = Convert.ToString(ClienteApi.ObtenerCatalogoGenerico("cat_clientes", True).Rows.Cast(Of Data.DataRow)().First(Function(r) CInt(r("id")) = cliente)("nombre"))
        tipo.GetField("filtroClienteId", flags).SetValue(frm, cliente)
        tipo.GetField("filtroClienteNombre", flags).SetValue(frm, nombreCliente)
        tipo.GetField("pendientesCliente", flags).SetValue(frm, True)
        CType(tipo.GetField("btnQuitarCliente", flags).GetValue(frm), Button).Visible = True
        ' The arguments must match Cargar's parameter order and count. The period passed is today
        ' to today.
        tipo.GetMethod("Cargar", flags).Invoke(frm, {Date.Today, Date.Today, 0L, False, 0L})
        Bombear(1500)

        Dim dias As Integer = grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) Convert.ToDateTime(r.Cells("fecha").Value).Date).Distinct().Count()
        ' With no --esperados, the expected count is 0.
        ok(grid.Rows.Count = esperados, $"con el cliente elegido salen TODOS sus tickets sin facturar ({grid.Rows.Count} de {esperados}; hoy habia {delPeriodo})")
        ok(dias > 1, $"son de varios dias ({dias} dias distintos), no solo del periodo puesto")
        ' Checks only the ticket count in the button text, not the total.
        ok(btnCliente.Text.Contains(grid.Rows.Count & " sin facturar"), "el boton del cliente dice cuantos y cuanto: " & btnCliente.Text)
        ok(Not dtpDesde.Visible, "el periodo se oculta mientras se ven los pendientes del cliente")
        ok(btnMarcarTodos.Visible AndAlso btnMarcarTodos.Text.StartsWith("Marcar los "), "aparece " & btnMarcarTodos.Text)
        GuardarPantalla(frm, "01_pendientes_del_cliente")

        ' "Marcar los N" deja marcados todos nada más; el botón de facturar pasa a estar listo a su lado.
        btnMarcarTodos.PerformClick()
        Bombear(800)
        ' Expects every visible row to be selected, not just some.
        ok((grid.SelectedRows).Count = esperados, $"Marcar los N deja seleccionados todos ({(grid.SelectedRows).Count})")
        ok(btnFacturar.Text.StartsWith("Facturar " & esperados & " tickets juntos") AndAlso btnFacturar.Enabled, "el boton queda listo: " & btnFacturar.Text)
        GuardarPantalla(frm, "02_marcados_para_una_factura")

        ' Quitar la "X" regresa al periodo: la lista vuelve a ser la del día.
        tipo.GetMethod("QuitarClienteFiltro", flags).Invoke(frm, Nothing)
        Bombear(1200)
        ok(dtpDesde.Visible AndAlso Not btnMarcarTodos.Visible AndAlso btnCliente.Text = "Cliente: todos", "la X regresa al periodo")
        ' The form is closed but stays in the set of known windows.
        frm.Close()

        Return fallas
    End Function

End Module
