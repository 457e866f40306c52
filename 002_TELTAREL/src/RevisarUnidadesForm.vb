''' <summary>
''' Revisión §15bis: artículos y presentaciones cuya unidad guardada ya no coincide con lo
''' documentado (expediente §15.3). Cuando el factor del artículo y el de su presentación no
''' coinciden se elige cuál de los dos es el bueno; los productos que dicen otra unidad que su
''' artículo base se corrigen todos con un único botón (§15.12). Las unidades mezcladas solo
''' se avisan: se deciden en Catálogos > Artículos.
''' </summary>
Public Class RevisarUnidadesForm
    Inherits Form

    Private ReadOnly grid As New DataGridView
    Private ReadOnly lblResumen As New Label With {.AutoSize = False, .Font = New Drawing.Font("Segoe UI", 10)}
    Private ReadOnly btnPresentacion As New Button With {.Dock = DockStyle.Fill, .Height = 36}
    Private ReadOnly btnAlterna As New Button With {.Dock = DockStyle.Fill, .Height = 36}
    Private ReadOnly btnProducto As New Button With {.Dock = DockStyle.Fill, .Height = 36}
    ''' <summary>
    ''' The rows table and the summary below are replaced together on each successful Cargar. The
    ''' summary is also read by CorregirProducto for its guard and its count.
    ''' </summary>
    Private datos As DataTable
    Private resumen As RevisionUnidadesResumenDTO

    ''' <summary>
    ''' The order is build the controls, apply the theme, load the data, then hook Cargar into live
    ''' change notifications so other screens can trigger a reload.
    ''' </summary>
    Public Sub New()
        Text = "Revisar unidades"
        Width = 1500 : Height = 880
        MinimumSize = New Size(960, 600)
        StartPosition = FormStartPosition.CenterScreen
        Construir()
        TemaVisual.AplicarTema(Me)
        Cargar()
        CambiosEnVivo.Vincular(Me, AddressOf Cargar, Nothing)
    End Sub

    Private Sub Construir()
        Padding = New Padding(15)
        Dim grupo As New GroupBox With {.Text = "Unidades que se contradicen", .Dock = DockStyle.Fill, .Padding = New Padding(10)}

        lblResumen.Dock = DockStyle.Top
        lblResumen.Height = 48

        grid.Dock = DockStyle.Fill
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.MultiSelect = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        AddHandler grid.CellFormatting, AddressOf PintarTipo
        AddHandler grid.SelectionChanged, Sub() AlElegir()

        ' Barra fina de filtros por encima de la rejilla (como en los inventarios, §7).
        Dim filtros As New Panel With {.Dock = DockStyle.Top, .Height = 36}
        ' Docked controls are laid out in reverse order of addition. Adding the Fill grid first
        ' therefore puts the summary label at the very top, the filter bar below it, and lets the
        ' grid take the rest.
        grupo.Controls.Add(grid)
        grupo.Controls.Add(filtros)
        grupo.Controls.Add(lblResumen)
        Controls.Add(grupo)
        ' The column filters act on the "problema" and "unidad" columns of the grid.
        FiltrosColumna.Agregar(filtros, grid, 0, 4,
            ("problema", "Problema"), ("unidad", "Unidad"))

        ' Los tres botones de corrección quedan repartidos en una misma hilerita, con el
        ' mismo alto, para que el ojo los lea como "acciones" del aviso y no como tres
        ' elementos sueltos.
        Dim hilera As New TableLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 50,
            .ColumnCount = 3, .RowCount = 1,
            .Padding = New Padding(0, 6, 0, 0)}
        ' Three equal percentage columns give one slot per button, so the buttons stretch evenly
        ' with the window.
        For i = 1 To 3
            hilera.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.33F))
        Next
        hilera.Controls.Add(btnPresentacion, 0, 0)
        hilera.Controls.Add(btnAlterna, 1, 0)
        hilera.Controls.Add(btnProducto, 2, 0)
        ' The row of buttons is added after the Fill group. By the same docking rule, it takes the
        ' bottom strip and the group fills what remains.
        Controls.Add(hilera)

        ' Both factor buttons go through CorregirFactor. The option string is sent to the server
        ' and also chooses which button's text is quoted in the confirmation.
        AddHandler btnPresentacion.Click, Sub() CorregirFactor("PRESENTACION")
        AddHandler btnAlterna.Click, Sub() CorregirFactor("ALTERNA")
        AddHandler btnProducto.Click, AddressOf CorregirProducto
    End Sub

    ''' <summary>
    ''' The rows and the summary come from two separate calls. If either one throws, Cargar returns
    ''' early and the grid and summary keep their previous values; on the first load that means an
    ''' empty grid and a Nothing summary.
    ''' </summary>
    Private Sub Cargar()
        ' Se recuerda el renglón que se estaba corrigiendo para reseleccionarlo al recargar
        ' (también cuando la recarga la dispara «cambiosEnVivo» desde otra pantalla).
        Dim recordar = IdDe(Renglon(), "presentacion_id")
        Try
            datos = ClienteApi.ObtenerRevisionUnidades()
            resumen = ClienteApi.ObtenerResumenRevisionUnidades()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "No se pudo consultar", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        grid.DataSource = datos
        ' Las columnas que solo sirven para pintar o identificar, fuera: el usuario lee
        ' palabras, no números. ("tipo" rige el color; los IDs bastan para elegir el botón).
        For Each c In {"tipo", "producto_base_id", "articulo_id", "presentacion_id", "unidad_alterna", "factor_articulo", "factor_presentacion"}
            If grid.Columns.Contains(c) Then grid.Columns(c).Visible = False
        Next
        ' Encabezados en lenguaje del negocio. Qué tan ancha «cuenta» cada columna:
        ' el problema y el detalle mandan; las claves caben angostas.
        Encabezado("problema", "Problema", 170)
        Encabezado("producto", "Producto", 190)
        Encabezado("codigo", "Artículo base", 80)
        Encabezado("articulo", "Descripción", 170)
        Encabezado("unidad", "Unidad", 50)
        Encabezado("codigo_presentacion", "Presentación", 70)
        Encabezado("presentacion", "Descripción presentación", 170)
        Encabezado("detalle", "Qué dice cada uno", 300)
        lblResumen.Text =
            $"{resumen.FactorDistinto:N0} artículo(s) cuyo factor no coincide con el de su presentación (en ámbar): elija cuál de los dos es el bueno.   " &
            $"{resumen.UnidadDelProducto:N0} producto(s) que dicen otra unidad que su artículo base: se corrigen todos con un botón.   " &
            $"{resumen.UnidadesMezcladas:N0} con artículos base en dos unidades (en gris): se deciden en Catálogos > Artículos."
        ' The bulk button's caption shows the count from the summary, and a count of 0 disables
        ' it.
        btnProducto.Text = $"Corregir la unidad de los {resumen.UnidadDelProducto:N0} productos"
        btnProducto.Enabled = resumen.UnidadDelProducto > 0

        ' The row with the remembered presentation id is selected again, stopping at the first
        ' match. If that row disappeared after a correction, nothing is reselected.
        If recordar > 0 Then
            For Each r As DataGridViewRow In grid.Rows
                If IdDe(r, "presentacion_id") = recordar Then
                    r.Selected = True
                    grid.CurrentCell = r.Cells(grid.Columns("problema").Index)
                    Exit For
                End If
            Next
        End If
        ' The call is made explicitly so the buttons match the reloaded rows even when
        ' SelectionChanged does not fire.
        AlElegir()
    End Sub

    ''' <summary>
    ''' Columns not returned by the server are skipped, so a missing column causes no error.
    ''' </summary>
    Private Sub Encabezado(nombre As String, texto As String, peso As Integer)
        If Not grid.Columns.Contains(nombre) Then Return
        grid.Columns(nombre).HeaderText = texto
        grid.Columns(nombre).FillWeight = peso
    End Sub

    Private Function Renglon() As DataGridViewRow
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.Index < 0 Then Return Nothing
        Return grid.CurrentRow
    End Function

    ''' <summary>
    ''' Returns 0 when the row is Nothing, the column does not exist, or the cell holds Nothing or
    ''' DBNull. Cargar relies on 0 meaning "nothing to reselect".
    ''' </summary>
    Private Shared Function IdDe(r As DataGridViewRow, columna As String) As Integer
        If r Is Nothing OrElse Not r.DataGridView.Columns.Contains(columna) Then Return 0
        Dim v = r.Cells(columna).Value
        If v Is Nothing OrElse IsDBNull(v) Then Return 0
        Return Convert.ToInt32(v)
    End Function

    ''' <summary>
    ''' Unlike IdDe, this does not check whether the column exists; it turns Nothing or DBNull into
    ''' an empty string.
    ''' </summary>
    Private Shared Function Texto(r As DataGridViewRow, columna As String) As String
        Dim v = r.Cells(columna).Value
        Return If(v Is Nothing OrElse IsDBNull(v), "", Convert.ToString(v))
    End Function

    ''' <summary>
    ''' The "0.######" format keeps up to six decimals and drops trailing zeros: 12.500 becomes
    ''' "12.5" and 1000 becomes "1000".
    ''' </summary>
    Private Shared Function Numero(r As DataGridViewRow, columna As String) As String
        Dim v = r.Cells(columna).Value
        Return If(v Is Nothing OrElse IsDBNull(v), "", Convert.ToDecimal(v).ToString("0.######"))
    End Function

    ''' <summary>
    ''' Only FACTOR_DISTINTO rows enable the two factor buttons, whose texts then spell out the
    ''' proposed change. For example, presentation "P1", alternate unit "Caja", article factor 12
    ''' and unit "Pz" give "P1 pasa a 1 Caja = 12 Pz (como el artículo)".
    ''' </summary>
    Private Sub AlElegir()
        Dim r = Renglon()
        Dim elegible = r IsNot Nothing AndAlso Texto(r, "tipo") = "FACTOR_DISTINTO"
        btnPresentacion.Enabled = elegible
        btnAlterna.Enabled = elegible
        If elegible Then
            Dim alterna = Texto(r, "unidad_alterna")
            Dim unidad = Texto(r, "unidad")
            btnPresentacion.Text =
                $"{Texto(r, "codigo_presentacion")} pasa a 1 {alterna} = {Numero(r, "factor_articulo")} {unidad} (como el artículo)"
            btnAlterna.Text =
                $"{Texto(r, "codigo")} pasa a 1 {alterna} = {Numero(r, "factor_presentacion")} {unidad} (como la presentación)"
        Else
            btnPresentacion.Text = "Elija un renglón en ámbar: la presentación toma el factor del artículo"
            btnAlterna.Text = "Elija un renglón en ámbar: el artículo toma el factor de la presentación"
        End If
    End Sub

    ''' <summary>
    ''' Every cell in a row gets the same style from its "tipo" value, so the whole row is colored.
    ''' Only FACTOR_DISTINTO (amber) and UNIDADES_MEZCLADAS (gray text) are restyled; any other type
    ''' keeps the grid's normal colors.
    ''' </summary>
    Private Sub PintarTipo(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If e.RowIndex < 0 OrElse Not grid.Columns.Contains("tipo") Then Return
        Dim tipo = Texto(grid.Rows(e.RowIndex), "tipo")
        If tipo = "FACTOR_DISTINTO" Then
            e.CellStyle.BackColor = Drawing.Color.FromArgb(255, 248, 225)
            e.CellStyle.ForeColor = Drawing.Color.FromArgb(146, 64, 14)
        ElseIf tipo = "UNIDADES_MEZCLADAS" Then
            e.CellStyle.ForeColor = Drawing.Color.FromArgb(100, 116, 139)
        End If
    End Sub

    ''' <summary>
    ''' The row type is checked again before acting. The confirmation quotes the button's current
    ''' text and defaults to No. The server's reply is shown, then Cargar reloads and reselects the
    ''' same presentation row if it is still listed.
    ''' </summary>
    Private Sub CorregirFactor(opcion As String)
        Dim r = Renglon()
        If r Is Nothing OrElse Texto(r, "tipo") <> "FACTOR_DISTINTO" Then Return
        Dim boton = If(opcion = "PRESENTACION", btnPresentacion, btnAlterna)
        If MessageBox.Show(Me, boton.Text & "?" & vbCrLf & vbCrLf &
            "Desde ahora las conversiones, existencias en peso y reportes usan ese número. " &
            "Lo ya vendido no cambia: cada renglón guardó su factor.",
            Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Dim mensaje As String
        Try
            mensaje = ClienteApi.CorregirFactorUnidad(IdDe(r, "articulo_id"), IdDe(r, "presentacion_id"), opcion)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        MessageBox.Show(Me, mensaje, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Cargar()
    End Sub

    ''' <summary>
    ''' This needs no selected row because it corrects every listed product in one call. The guard
    ''' covers a summary that never loaded and a count of zero, and the server returns how many
    ''' products it changed.
    ''' </summary>
    Private Sub CorregirProducto(sender As Object, e As EventArgs)
        If resumen Is Nothing OrElse resumen.UnidadDelProducto = 0 Then Return
        If MessageBox.Show(Me, $"¿Poner a los {resumen.UnidadDelProducto:N0} productos la unidad de su artículo base?" & vbCrLf & vbCrLf &
            "Manda el artículo de factor 1: si está en Pz, el producto queda en Pz. Los reportes que " &
            "suman por producto dejan de mezclar piezas con kilos.",
            Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Dim corregidos As Integer
        Try
            corregidos = ClienteApi.CorregirUnidadDelProducto()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        MessageBox.Show(Me, $"{corregidos:N0} producto(s) corregidos.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Cargar()
    End Sub
End Class
