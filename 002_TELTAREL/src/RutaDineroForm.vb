''' <summary>
''' La ruta del dinero: las cajas (abajo) conectadas a la caja general, el
''' acreedor y los bancos. Arriba el esquema visual (arrastrable); debajo, una
''' tabla con quien mueve dinero y que le pasa a cada persona.
''' </summary>
Public Class RutaDineroForm
    Inherits Form

    ''' <summary>
    ''' The selected value is a branch id; SucursalElegida turns an empty or not-yet-bound selection
    ''' into 0.
    ''' </summary>
    Private ReadOnly cboSucursal As New ComboBox
    Private ReadOnly diagrama As New DiagramaRutaDinero
    Private ReadOnly lblTotales As New Label
    ''' <summary>
    ''' Reloads every 30 seconds. The Tick handler skips the reload while the form is hidden,
    ''' minimized or a box is being dragged, and the next tick tries again.
    ''' </summary>
    Private ReadOnly reloj As New Timer With {.Interval = 30000}
    Private ReadOnly grid As New DataGridView
    Private ReadOnly lblAvisos As New Label
    ''' <summary>
    ''' Rows of the last route loaded, replaced on each PintarArbol and read by the warning checks.
    ''' </summary>
    Private filas As List(Of DataRow)

    ''' <summary>
    ''' Construir must run before CargarSucursales so the combo exists and is bound. Only then can
    ''' the first Cargar read its selection.
    ''' </summary>
    Public Sub New()
        Text = "Ruta del dinero"
        Width = 1500
        Height = 880
        MinimumSize = New Size(1100, 640)
        StartPosition = FormStartPosition.CenterScreen
        Construir()
        CargarSucursales()
        Cargar()
        ConteoGrid.NoAplica(Me)
        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.Vincular(Me, AddressOf Cargar, Nothing)
        AddHandler reloj.Tick, Sub()
                                   If Not Visible OrElse WindowState = FormWindowState.Minimized OrElse diagrama.Arrastrando Then Return
                                   Try
                                       ' Errors from a timed reload are swallowed so the timer
                                       ' keeps running; the diagram, totals and grid keep their
                                       ' previous contents.
                                       Cargar()
                                   Catch
                                   End Try
                               End Sub
        reloj.Start()
        ' The timer is disposed when the form closes so it stops firing.
        AddHandler FormClosed, Sub()
                                   reloj.Dispose()
                               End Sub
        AddHandler diagrama.NodoTocado, AddressOf ConfigurarNodo
    End Sub


    ''' <summary>
    ''' Tocar un nodo abre su detalle: las cajas se consultan, los libros se
    ''' abren para ver su historia; el resto no se abre aquí.
    ''' </summary>
    Private Sub ConfigurarNodo(sender As Object, e As NodoTocadoEventArgs)
        ' Keys are a letter prefix followed by a number, so "C12" opens cash register 12. A
        ' non-numeric rest makes CInt throw, and the Catch reports it in a message box.
        If e.Llave.StartsWith("C") AndAlso e.Clase = "caja" Then
            Try
                Using f As New RutaCajaDetalleForm(CInt(e.Llave.Substring(1)), e.Titulo)
                    f.ShowDialog(Me)
                End Using
            Catch ex As Exception
                MessageBox.Show("No se pudo consultar la caja: " & ex.Message, Text,
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        ElseIf e.Llave.StartsWith("R") AndAlso (e.Clase = "efectivo" OrElse e.Clase = "banco") Then
            Try
                ' Only "R" keys of class efectivo or banco reach here; any other key or class does
                ' nothing.
                Using f As New LibroRepositorioForm(CInt(e.Llave.Substring(1)), e.Titulo)
                    f.ShowDialog(Me)
                End Using
            Catch ex As Exception
                MessageBox.Show("No se pudo abrir el libro: " & ex.Message, Text,
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
            ' Reloads after the ledger dialog closes, even after an error, so the diagram and grid
            ' show current data. The cash-register branch does not reload.
            Cargar()
        End If
    End Sub

    Private Sub Construir()
        UiHelpers.AgregarCampo(Me, "Sucursal", 15, 15, cboSucursal, 240, 24, UiHelpers.AnchoLabelCompacto)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList
        ' SelectionChangeCommitted fires only on a user choice, not when CargarSucursales sets the
        ' DataSource, so binding does not trigger extra loads.
        AddHandler cboSucursal.SelectionChangeCommitted, Sub()
                                                             Cargar()
                                                         End Sub

        Dim btnDisponibles As New Button With {.Text = "Acomodar solo", .Left = 400, .Top = 11, .Width = 150, .Height = 32}
        ' Limpia el acomodo guardado y vuelve a colocar todo ordenado (por si algun
        ' cuadro de cobro quedo encimado en un punto raro).
        AddHandler btnDisponibles.Click, Sub()
                                             ' Resets the saved layout first; Cargar then redraws
                                             ' the diagram with the fresh arrangement.
                                             diagrama.AcomodarSolo()
                                             Cargar()
                                         End Sub
        Controls.Add(btnDisponibles)

        lblTotales.SetBounds(15, 46, 1450, 24)
        lblTotales.Font = New Font("Segoe UI", 10.5F, FontStyle.Bold)
        lblTotales.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(lblTotales)

        lblAvisos.SetBounds(15, 72, 1450, 38)
        lblAvisos.ForeColor = Color.Firebrick
        lblAvisos.Font = New Font("Segoe UI", 10.0F, FontStyle.Bold)
        lblAvisos.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(lblAvisos)

        Dim grupoRuta As New GroupBox With {
            .Text = "La ruta del dinero: de las cajas (abajo) a la caja general, el acreedor y el banco   " &
                    "(naranja: caja · azul: efectivo · verde: banco · rojo: cobro de la caja al banco / sin responsable)   " &
                    "— arrastra los cuadros para acomodarlos",
            .Left = 15, .Top = 112, .Width = 1450, .Height = 540,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(grupoRuta)
        diagrama.SetBounds(12, 24, 1425, 504)
        diagrama.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grupoRuta.Controls.Add(diagrama)

        Dim grupoUsuarios As New GroupBox With {
            .Text = "Quien mueve dinero (su efectivo sin turno entra a lo que tiene a su cargo; si no tiene, a la caja general)",
            .Left = 15, .Top = 660, .Width = 1450, .Height = 170,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(grupoUsuarios)
        grid.SetBounds(12, 24, 1425, 134)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.RowHeadersVisible = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grupoUsuarios.Controls.Add(grid)
        TemaVisual.EstilarGrid(grid)
    End Sub

    Private Sub CargarSucursales()
        Dim dt = ClienteApi.ObtenerSucursalesConAcceso()
        cboSucursal.DataSource = dt
        cboSucursal.DisplayMember = "nombre"
        cboSucursal.ValueMember = "id"
    End Sub

    Private Function SucursalElegida() As Integer
        Dim v = cboSucursal.SelectedValue
        ' While binding is incomplete SelectedValue can be a DataRowView instead of an id, so it
        ' is treated like no selection and gives 0.
        If v Is Nothing OrElse TypeOf v Is DataRowView Then Return 0
        Return CInt(v)
    End Function

    Private Shared Function Texto(f As DataRow, col As String) As String
        ' A missing column and a DBNull both become "", so every check below treats absent data
        ' the same as an empty value.
        If Not f.Table.Columns.Contains(col) OrElse IsDBNull(f(col)) Then Return ""
        Return Convert.ToString(f(col))
    End Function

    Private Sub Cargar()
        Dim s = SucursalElegida()
        ' A selection of 3 sends 3 to the route query, while 0 sends Nothing. The user list still
        ' receives the raw 0.
        Dim suc As Integer? = If(s > 0, CType(s, Integer?), Nothing)
        Dim arbol = ClienteApi.ObtenerRutaDelDinero(suc)
        Dim usuarios = ClienteApi.ObtenerRutaUsuarios(s)
        PintarArbol(arbol)
        PintarUsuarios(usuarios)
    End Sub

    Private Sub PintarArbol(ruta As DataTable)
        filas = ruta.Rows.Cast(Of DataRow).ToList()
        Dim s = SucursalElegida()
        ' Cada sucursal guarda su propio acomodo de cuadros.
        diagrama.ClaveVista = "suc" & s
        diagrama.Mostrar(ruta, ClienteApi.ObtenerRutaCajas(s), ClienteApi.ObtenerRutaTerminales(s))
        ' The totals are read from the diagram after Mostrar has computed them. The creditor part
        ' appears only when its total is non-zero.
        lblTotales.Text = "Efectivo en escalones " & FormatoPos.MonedaConSigno(diagrama.TotalEfectivo) &
            "     ·     En cajas abiertas " & FormatoPos.MonedaConSigno(diagrama.TotalCajas) &
            "     ·     En bancos " & FormatoPos.MonedaConSigno(diagrama.TotalBancos) &
            If(diagrama.TotalAcreedores <> 0, "     ·     Se le debe al acreedor " & FormatoPos.MonedaConSigno(diagrama.TotalAcreedores), "") &
            "     ·     " & DateTime.Now.ToString("HH:mm:ss") & " (se actualiza sola cada 30 s)"

        ' Avisos de que algo quedo mal conectado.
        Dim avisos As New List(Of String)
        ' Holds every node id in the route. The cycle walk stops at any target outside this set,
        ' so filas.First below always finds a row.
        Dim conDestino = New HashSet(Of String)(filas.Select(Function(f) Texto(f, "id")))
        For Each f In filas
            Dim esBanco = (Texto(f, "tipo") = "BANCO")
            ' Banks are exempt from both checks because they end the route; every other node needs
            ' a responsible user and a delivery target.
            If Not esBanco AndAlso Texto(f, "responsable_usuario_id") = "" Then
                avisos.Add(Texto(f, "nombre") & " no tiene responsable")
            End If
            ' Lo que no es banco debe entregar a otro escalon o a un acreedor.
            If Not esBanco AndAlso Texto(f, "entrega_a_repositorio_id") = "" AndAlso Texto(f, "entrega_a_proveedor_id") = "" Then
                avisos.Add("La ruta no termina en banco ni en un acreedor: " & Texto(f, "nombre") &
                           " no entrega a nadie")
            End If
        Next
        ' Detecta entregas que forman un circulo.
        For Each inicio In filas
            Dim visto As New HashSet(Of String)()
            Dim v = Texto(inicio, "id")
            ' Follows entrega_a_repositorio_id until the id is empty, unknown, or already seen, in
            ' which case visto.Add returns False. For A→B→A the walk visits A and B, then stops on
            ' A.
            Do While v <> "" AndAlso conDestino.Contains(v) AndAlso visto.Add(v)
                v = Texto(filas.First(Function(x) Texto(x, "id") = v), "entrega_a_repositorio_id")
            Loop
            ' Stopping on a seen id means a cycle. A node that only leads into one, such as
            ' D→A→B→A, is flagged as well.
            If v <> "" AndAlso visto.Contains(v) Then
                avisos.Add(Texto(inicio, "nombre") & " se entrega en circulo")
            End If
        Next
        ' Duplicates are removed, and at most three warnings are shown. For example, 5 warnings
        ' give 3 lines plus "... y 2 aviso(s) mas".
        avisos = avisos.Distinct().ToList()
        lblAvisos.Text = String.Join(vbCrLf, avisos.Take(3)) & If(avisos.Count > 3, vbCrLf & "... y " & (avisos.Count - 3) & " aviso(s) mas", "")
    End Sub

    Private Sub PintarUsuarios(usuarios As DataTable)
        ' Columns are generated from the table; only those named in rotulos stay visible with a
        ' readable header.
        grid.DataSource = usuarios
        Dim rotulos = New Dictionary(Of String, String) From {
            {"nombre", "Usuario"}, {"perfil", "Perfil"}, {"mueve", "Que mueve"},
            {"cajas_usadas", "Cajas donde cobra"}, {"a_cargo", "Escalon a su cargo"},
            {"destino", "Su efectivo sin turno entra a"}, {"destino_tipo", "Como"},
            {"problema", "Problema"}}
        For Each col As DataGridViewColumn In grid.Columns
            If rotulos.ContainsKey(col.Name) Then
                col.HeaderText = rotulos(col.Name)
            Else
                col.Visible = False
            End If
        Next
        For Each fila As DataGridViewRow In grid.Rows
            ' Rows not backed by a DataRowView are skipped.
            Dim d = TryCast(fila.DataBoundItem, DataRowView)?.Row
            If d Is Nothing Then Continue For
            ' Users whose cash has no destination, or whose row reports a problem, are shown in
            ' red.
            If Texto(d, "destino_tipo") = "NINGUNO" OrElse Texto(d, "problema") <> "" Then
                fila.DefaultCellStyle.ForeColor = Color.Firebrick
            End If
        Next
    End Sub

End Class
