''' <summary>
''' Presentaciones de un articulo: que otros articulos (bultos) lo surten y en
''' que factor.
''' </summary>
Partial Public Class ArticuloPresentacionesForm

    ''' <summary>
    ''' The article whose presentations are edited here. Every API call is keyed on it, and
    ''' AplicarFuente rejects it as its own source.
    ''' </summary>
    Private ReadOnly articuloId As Integer
    Private ReadOnly articuloCodigo As String
    Private ReadOnly articuloDescripcion As String
    ''' <summary>
    ''' Stays empty unless CargarUnidadBase finds the base unit code. Messages fall back to
    ''' "unidades" when it is empty, but Cargar appends it as is, so Cargar must run after
    ''' CargarUnidadBase.
    ''' </summary>
    Private unidadBase As String = ""

    ''' <summary>
    ''' Nothing means no source article is chosen, and Guardar refuses to save in that state. Only
    ''' GridCellClick and AplicarFuente set it, and LimpiarCaptura clears it. Typing in txtFuente
    ''' without pressing Enter or F9 leaves the previous value in place.
    ''' </summary>
    Private fuenteArticuloIdSeleccionada As Integer?

    Public Sub New(articuloId As Integer, codigo As String, descripcion As String)
        Me.articuloId = articuloId
        Me.articuloCodigo = codigo
        Me.articuloDescripcion = descripcion
        Me.Text = "Presentaciones del articulo"
        Me.Width = 880
        Me.Height = 870
        Me.StartPosition = FormStartPosition.CenterScreen
        ' Order matters. Construir must place the controls before the loaders write into them, and
        ' CargarUnidadBase must fill unidadBase before Cargar builds the "equivale" text from it.
        Construir()
        CargarUnidadBase()
        CargarEtiqueta()
        RevisarSiEsFuente()
        Cargar()
        CargarHermanos()
        ' Theme and screen fitting run last, once every control built by Construir exists.
        TemaVisual.AplicarTema(Me)
        UiHelpers.AjustarAPantalla(Me)
    End Sub

    ''' <summary>
    ''' Positions the form's control fields, adds the static labels and wires every handler. It
    ''' writes no data; the Cargar* methods called after it fill the controls.
    ''' </summary>
    Private Sub Construir()
        lblEncabezado.SetBounds(20, 18, 800, 24)
        Me.Controls.Add(lblEncabezado)

        lblEsFuente.SetBounds(20, 44, 800, 36)
        Me.Controls.Add(lblEsFuente)

        Me.Controls.Add(New Label() With {.Text = "Nombre corto", .Left = 20, .Top = 88, .Width = 90})
        txtNombreCorto.SetBounds(114, 84, 220, 26)
        Me.Controls.Add(txtNombreCorto)
        btnGuardarEtiqueta.SetBounds(342, 83, 130, 28)
        AddHandler btnGuardarEtiqueta.Click, AddressOf GuardarEtiqueta
        Me.Controls.Add(btnGuardarEtiqueta)
        Me.Controls.Add(New Label() With {.Text = "Es la etiqueta del boton en el touch. Vacio = se usa la descripcion.",
                                          .Left = 484, .Top = 88, .Width = 340, .ForeColor = Color.DimGray})

        Me.Controls.Add(New Label() With {.Text = "Presentaciones que surten a este articulo:", .Left = 20, .Top = 122, .Width = 400})
        grid.SetBounds(20, 144, 800, 180)
        ' The list is read-only, with one whole row selectable at a time. Editing happens in the
        ' capture group below, which GridCellClick fills from the clicked row.
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        AddHandler grid.CellClick, AddressOf GridCellClick
        Me.Controls.Add(grid)

        ' Captura de una presentacion nueva o un cambio.
        Dim grpEdicion As New GroupBox() With {.Text = "Agregar o cambiar una presentacion", .Left = 20, .Top = 336, .Width = 800, .Height = 200}
        Me.Controls.Add(grpEdicion)

        Dim lblU1 As New Label() With {.Text = "1", .Left = 18, .Top = 36, .Width = 14, .Font = New Font("Segoe UI Semibold", 10, FontStyle.Bold)}
        grpEdicion.Controls.Add(lblU1)
        txtFuente.SetBounds(36, 32, 170, 26)
        grpEdicion.Controls.Add(txtFuente)
        ' The F9 button opens a BuscarArticuloForm seeded with the current text. The chosen id
        ' goes to AplicarFuente, the same path as pressing Enter in FuenteKeyDown.
        modBusquedaRapida.AgregarBotonBusqueda(Me, txtFuente,
            "Buscar la presentacion / bulto (F9)",
            Function() New BuscarArticuloForm(txtFuente.Text.Trim(), Nothing, False, False, False),
            AddressOf AplicarFuente, Nothing)
        ' Enter first tries an exact code match before falling back to the search dialog.
        AddHandler txtFuente.KeyDown, AddressOf FuenteKeyDown

        Dim lblIgual As New Label() With {.Text = "=", .Left = 248, .Top = 36, .Width = 16, .Font = New Font("Segoe UI Semibold", 11, FontStyle.Bold)}
        grpEdicion.Controls.Add(lblIgual)
        txtFactor.SetBounds(270, 32, 90, 26)
        txtFactor.TextAlign = HorizontalAlignment.Right
        grpEdicion.Controls.Add(txtFactor)
        lblUnidadDe.SetBounds(368, 36, 400, 22)
        grpEdicion.Controls.Add(lblUnidadDe)

        lblFuente.SetBounds(36, 64, 700, 20)
        grpEdicion.Controls.Add(lblFuente)

        grpEdicion.Controls.Add(New Label() With {.Text = "Se abre en lugar numero", .Left = 18, .Top = 96, .Width = 150})
        txtOrden.SetBounds(172, 92, 50, 26)
        ' Holds orden_surtido. Guardar accepts any integer of zero or more, and LimpiarCaptura
        ' resets it to "1".
        grpEdicion.Controls.Add(txtOrden)
        grpEdicion.Controls.Add(New Label() With {.Text = "(cuando hay varias, se abre primero la del numero mas bajo)",
                                                  .Left = 230, .Top = 96, .Width = 420, .ForeColor = Color.DimGray})

        chkExacto.SetBounds(20, 124, 430, 22)
        grpEdicion.Controls.Add(chkExacto)
        chkActivo.SetBounds(470, 124, 120, 22)
        grpEdicion.Controls.Add(chkActivo)

        btnGuardar.SetBounds(20, 152, 180, 32)
        AddHandler btnGuardar.Click, AddressOf Guardar
        grpEdicion.Controls.Add(btnGuardar)
        btnQuitar.SetBounds(212, 152, 110, 32)
        AddHandler btnQuitar.Click, AddressOf Quitar
        grpEdicion.Controls.Add(btnQuitar)
        btnRevisarFiscal.SetBounds(334, 152, 180, 32)
        ' A lambda is needed because RevisarCoherenciaFiscal does not have the EventHandler
        ' signature. Called with no argument, silencioso is False, so the button shows every
        ' message, including "all equal".
        AddHandler btnRevisarFiscal.Click, Sub() RevisarCoherenciaFiscal()
        grpEdicion.Controls.Add(btnRevisarFiscal)

        ' Otras presentaciones del mismo producto, segun la importacion (solo lectura).
        grpHermanos.SetBounds(20, 548, 800, 190)
        ' CargarHermanos hides this group when there is nothing to compare or the lookup fails.
        Me.Controls.Add(grpHermanos)
        gridHermanos.SetBounds(12, 22, 776, 130)
        gridHermanos.ReadOnly = True
        gridHermanos.AllowUserToAddRows = False
        gridHermanos.RowHeadersVisible = False
        gridHermanos.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridHermanos.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grpHermanos.Controls.Add(gridHermanos)
        lblConsolidado.SetBounds(12, 158, 776, 22)
        grpHermanos.Controls.Add(lblConsolidado)

        lblEstado.SetBounds(20, 748, 800, 40)
        Me.Controls.Add(lblEstado)

        Dim btnCerrar As New Button() With {.Text = "Cerrar", .Left = 720, .Top = 790, .Width = 100, .Height = 30}
        AddHandler btnCerrar.Click, Sub() Me.Close()
        Me.Controls.Add(btnCerrar)
    End Sub

    ''' <summary>
    ''' Hermanos de producto: otros registros (empaques) del mismo producto enlazados
    ''' por la importacion. Si no hay importacion el SP devuelve solo este articulo.
    ''' </summary>
    Private Sub CargarHermanos()
        ' Any failure while fetching the siblings hides the group without a message, since this
        ' section is only informational.
        Dim dt As DataTable
        Try
            dt = ClienteApi.ObtenerHermanosArticulo(articuloId, Nothing)
        Catch
            grpHermanos.Visible = False
            Return
        End Try
        ' A single row is just this article, so there are no siblings to show. For example, one
        ' row hides the group and three rows show it.
        If dt Is Nothing OrElse dt.Rows.Count <= 1 Then
            grpHermanos.Visible = False
            Return
        End If

        gridHermanos.DataSource = dt
        ' The id column stays in the table but is hidden, because only codes and descriptions mean
        ' anything to the operator.
        If gridHermanos.Columns.Contains("articulo_id") Then gridHermanos.Columns("articulo_id").Visible = False

        ' Each tuple maps a result column to its header. Columns the result lacks are skipped, so
        ' a change in the returned shape does not throw.
        For Each rename As (String, String) In {
            ("codigo", "Codigo"), ("descripcion", "Descripcion"),
            ("unidad_base", "Unidad"), ("presentacion", "Presentacion"),
            ("factor", "Factor"), ("existencia", "Existencia"),
            ("equivale_en_peso", "En peso"), ("es_el_actual", "Es este")}
            If gridHermanos.Columns.Contains(rename.Item1) Then gridHermanos.Columns(rename.Item1).HeaderText = rename.Item2
        Next
        ' The three numeric columns share the POS grid format and are right-aligned.
        For Each nombre In {"factor", "existencia", "equivale_en_peso"}
            If gridHermanos.Columns.Contains(nombre) Then
                gridHermanos.Columns(nombre).DefaultCellStyle.Format = FormatoPos.FormatoGrid()
                gridHermanos.Columns(nombre).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
        Next

        ' Consolidado en unidad de peso: cuanta mercancia representan entre todos.
        Dim sumaPeso As Decimal = 0D
        ' DBNull weights are skipped rather than treated as errors. For example, rows of 25, 50
        ' and null give 75. The count in the label still includes every row, null ones and the
        ' current article too.
        For Each fila As DataRow In dt.Rows
            If Not IsDBNull(fila("equivale_en_peso")) Then sumaPeso += Convert.ToDecimal(fila("equivale_en_peso"))
        Next
        lblConsolidado.Text = $"{dt.Rows.Count} presentaciones del mismo producto. Consolidado: {FormatoPos.Cantidad(sumaPeso)} en unidad de peso."
    End Sub

    ''' <summary>
    ''' Reads the article's unidad_base_id, then scans the units catalog for the matching id to get
    ''' its code. Any exception is swallowed, which leaves unidadBase empty, and the labels below
    ''' then fall back to generic wording.
    ''' </summary>
    Private Sub CargarUnidadBase()
        Try
            Dim detalle = ClienteApi.ObtenerArticuloDetalle(articuloId)
            If detalle IsNot Nothing AndAlso detalle.Rows.Count > 0 AndAlso Not IsDBNull(detalle.Rows(0)("unidad_base_id")) Then
                Dim unidadId = Convert.ToInt32(detalle.Rows(0)("unidad_base_id"))
                ' Mapeo id -> codigo de la unidad base para mostrar en "1 X = N <unidad>".
                Dim unidades = ClienteApi.ObtenerCatalogoGenerico("cat_unidades_medida", False)
                For Each u As DataRow In unidades.Rows
                    ' Linear match on id; the first hit wins and ends the scan. If no catalog row
                    ' matches, unidadBase stays empty.
                    If Convert.ToInt32(u("id")) = unidadId Then
                        unidadBase = Convert.ToString(u("codigo"))
                        Exit For
                    End If
                Next
            End If
        Catch
        End Try
        ' The "(se lleva en ...)" suffix appears only when a unit code was found.
        lblEncabezado.Text = $"Presentaciones de {articuloCodigo} - {articuloDescripcion}" & If(unidadBase.Length > 0, $"   (se lleva en {unidadBase})", "")
        ' This label sits right of txtFactor, so the capture reads as "1 [source] = [factor]
        ' [unit] de [description]".
        lblUnidadDe.Text = If(unidadBase.Length > 0, unidadBase, "unidades") & " de " & articuloDescripcion
    End Sub

    ''' <summary>
    ''' Si este articulo ya actua como fuente (bulto) de OTROS articulos, eso se
    ''' define con la Equivalencia en su propio formulario, no aqui. Se le avisa al
    ''' operador para que no edite en el sentido contrario.
    ''' </summary>
    Private Sub RevisarSiEsFuente()
        ' Lists the articles that this one already feeds as a bulk source. The warning label is
        ' made visible only when at least one exists, and any error leaves it untouched.
        Try
            Dim consumidores As DataTable = ClienteApi.ObtenerConsumidoresDeFuente(articuloId)
            If consumidores Is Nothing OrElse consumidores.Rows.Count = 0 Then Return

            Dim partes As New List(Of String)
            For Each fila As DataRow In consumidores.Rows
                Dim factor As Decimal = Convert.ToDecimal(fila("factor_nominal"))
                ' The "0.####" format keeps up to four decimals and drops trailing zeros. For
                ' example, 2.5000 shows as "2.5" and 12.34567 as "12.3457".
                partes.Add($"1 = {factor.ToString("0.####")} de {Convert.ToString(fila("codigo"))} - {Convert.ToString(fila("descripcion"))}")
            Next
            lblEsFuente.Text = "Este articulo YA es una presentacion (bulto) de: " & String.Join("   |   ", partes) &
                ". Su equivalencia se edita abriendo el articulo a granel, no aqui."
            lblEsFuente.Visible = True
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Fetches the article detail separately from CargarUnidadBase. Convert.ToString turns a DBNull
    ''' nombre_corto into "", so the box is just left empty.
    ''' </summary>
    Private Sub CargarEtiqueta()
        Try
            Dim detalle = ClienteApi.ObtenerArticuloDetalle(articuloId)
            If detalle Is Nothing OrElse detalle.Rows.Count = 0 Then Return
            txtNombreCorto.Text = Convert.ToString(detalle.Rows(0)("nombre_corto"))
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub GuardarEtiqueta(sender As Object, e As EventArgs)
        Try
            ' The raw text goes to the API, while the log and the status line use the trimmed
            ' text.
            ClienteApi.ActualizarNombreCorto(articuloId, txtNombreCorto.Text)
            ClienteApi.RegistrarBitacora("ACTUALIZAR", "articulos", articuloId.ToString(), "Nombre corto (etiqueta touch) = " & txtNombreCorto.Text.Trim())
            ' Mirrors the on-screen hint: a blank short name means the touch button shows the
            ' description. The status line reflects that fallback.
            Dim etiqueta = If(txtNombreCorto.Text.Trim().Length > 0, txtNombreCorto.Text.Trim(), articuloDescripcion)
            Avisar("Etiqueta del touch: " & etiqueta)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the conversions feeding this article and adds two display-only text columns before
    ''' binding. If anything fails, the error is shown and the grid keeps its previous data.
    ''' </summary>
    Private Sub Cargar()
        Try
            Dim dt = ClienteApi.ObtenerPaqueteConversion(articuloId)
            dt.Columns.Add("equivale", GetType(String))
            dt.Columns.Add("se_abre", GetType(String))
            For Each fila As DataRow In dt.Rows
                Dim factor As Decimal = Convert.ToDecimal(fila("factor_nominal"))
                ' For example, factor_nominal 25 with unidadBase "KG" gives "25 KG". With no unit
                ' found, the text is "25 " with a trailing space.
                fila("equivale") = factor.ToString("0.####") & " " & unidadBase
                ' For example, orden_surtido 2 gives "2o", an ordinal-style label. The raw integer
                ' stays in its own hidden column.
                fila("se_abre") = Convert.ToInt32(fila("orden_surtido")).ToString() & "o"
            Next
            grid.DataSource = dt
            ConfigurarGrid()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Oculta los ids y deja hasta atras la columna "equivale", que es lo que
    ''' realmente se lee.
    ''' </summary>
    Private Sub ConfigurarGrid()
        ' These columns are only hidden, not removed. GridCellClick, SeleccionarEnGrid and Quitar
        ' still read id, fuente_articulo_id, factor_nominal and orden_surtido from the cells by
        ' name.
        For Each nombre In {"id", "fuente_articulo_id", "factor_nominal", "orden_surtido"}
            If grid.Columns.Contains(nombre) Then grid.Columns(nombre).Visible = False
        Next
        Renombrar("codigo", "Codigo")
        Renombrar("descripcion", "Descripcion")
        Renombrar("equivale", "Equivale a")
        Renombrar("se_abre", "Se abre")
        Renombrar("factor_exacto", "Exacto")
        Renombrar("activo", "Activo")
        ' Moving DisplayIndex to Count - 1 shows the column last without changing the column order
        ' of the table.
        If grid.Columns.Contains("equivale") Then grid.Columns("equivale").DisplayIndex = grid.Columns.Count - 1
    End Sub

    ''' <summary>
    ''' A missing column is ignored, so ConfigurarGrid tolerates result sets without some columns.
    ''' </summary>
    Private Sub Renombrar(nombre As String, encabezado As String)
        If grid.Columns.Contains(nombre) Then grid.Columns(nombre).HeaderText = encabezado
    End Sub

    Private Sub GridCellClick(sender As Object, e As DataGridViewCellEventArgs)
        ' RowIndex is -1 on header clicks. Those and the new-row placeholder are ignored, so only
        ' real conversions load into the capture.
        If e.RowIndex < 0 OrElse grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        Dim fila = grid.CurrentRow
        ' Taking the source id from the row means the next Guardar sends the same source again,
        ' with the edited factor, order and flags.
        fuenteArticuloIdSeleccionada = Convert.ToInt32(fila.Cells("fuente_articulo_id").Value)
        txtFuente.Text = Convert.ToString(fila.Cells("codigo").Value)
        lblFuente.Text = Convert.ToString(fila.Cells("codigo").Value) & " - " & Convert.ToString(fila.Cells("descripcion").Value)
        ' Uses the raw factor_nominal, not the "equivale" text, so the unit suffix never enters
        ' the numeric box.
        txtFactor.Text = Convert.ToDecimal(fila.Cells("factor_nominal").Value).ToString("0.####")
        txtOrden.Text = Convert.ToString(fila.Cells("orden_surtido").Value)
        chkExacto.Checked = ABooleano(fila.Cells("factor_exacto").Value)
        chkActivo.Checked = ABooleano(fila.Cells("activo").Value)
    End Sub

    ''' <summary>
    ''' Accepts "1", "True" or "Si" in any case, after trimming. Null, DBNull, "0", "False" and
    ''' anything else give False. For example, a Boolean True turns into "True" and then True.
    ''' </summary>
    Private Shared Function ABooleano(valor As Object) As Boolean
        If valor Is Nothing OrElse IsDBNull(valor) Then Return False
        Dim s = valor.ToString().Trim()
        Return s = "1" OrElse String.Equals(s, "True", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(s, "Si", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Sub FuenteKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode <> Keys.Enter Then Return
        ' Suppressing the key press stops the Enter from reaching the text box after this handler
        ' has dealt with it.
        e.SuppressKeyPress = True
        Dim texto = txtFuente.Text.Trim()
        If texto.Length = 0 Then Return
        Try
            ' A failed exact lookup is swallowed on purpose, so the flow falls through to the
            ' search dialog as if there were no match.
            Dim idDirecto As Integer? = ClienteApi.BuscarArticuloExacto(texto)
            If idDirecto.HasValue Then
                AplicarFuente(idDirecto.Value)
                Return
            End If
        Catch
        End Try
        ' The dialog is disposed by Using. A source is applied only when it closes with OK.
        Using busqueda As New BuscarArticuloForm(texto, Nothing, False, False, False)
            If busqueda.ShowDialog(Me) = DialogResult.OK Then AplicarFuente(busqueda.SelectedArticuloId)
        End Using
    End Sub

    Private Sub AplicarFuente(fuenteId As Integer)
        ' This guard runs before any API call, so both the Enter path and the F9 path are covered.
        If fuenteId = articuloId Then
            MessageBox.Show("Un articulo no puede ser presentacion de si mismo.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            Dim detalle = ClienteApi.ObtenerArticuloDetalle(fuenteId)
            ' If the id returns no detail, the previous selection and text are kept unchanged.
            If detalle Is Nothing OrElse detalle.Rows.Count = 0 Then Return
            fuenteArticuloIdSeleccionada = fuenteId
            ' Replaces whatever the operator typed with the article's own code, so txtFuente
            ' always shows the resolved code.
            txtFuente.Text = Convert.ToString(detalle.Rows(0)("codigo"))
            lblFuente.Text = Convert.ToString(detalle.Rows(0)("codigo")) & " - " & Convert.ToString(detalle.Rows(0)("descripcion"))
            ' Focus jumps to the factor only when it is still empty, so reapplying a source does
            ' not disturb a factor already typed.
            If txtFactor.Text.Trim().Length = 0 Then txtFactor.Focus()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        ' Validation runs in this order: source chosen, factor greater than zero, order zero or
        ' more. It stops at the first failure and focuses the field at fault.
        If Not fuenteArticuloIdSeleccionada.HasValue Then
            MessageBox.Show("Elige primero la presentacion (el bulto) con F9 o tecleando su codigo.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtFuente.Focus()
            Return
        End If
        Dim factor As Decimal
        ' Decimal.TryParse uses the current culture, so the decimal separator follows the
        ' machine's settings.
        If Not Decimal.TryParse(txtFactor.Text, factor) OrElse factor <= 0D Then
            MessageBox.Show("Captura cuantos " & If(unidadBase.Length > 0, unidadBase, "unidades") & " trae la presentacion (mayor a cero).",
                Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtFactor.Focus()
            Return
        End If
        Dim orden As Integer
        If Not Integer.TryParse(txtOrden.Text, orden) OrElse orden < 0 Then
            MessageBox.Show("El lugar en que se abre debe ser un numero.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtOrden.Focus()
            Return
        End If
        Try
            ' Captured before LimpiarCaptura empties txtFuente, because the status message and
            ' AutollenarPrecios need the code afterwards.
            Dim codigoFuente = txtFuente.Text.Trim()
            ClienteApi.GuardarConversion(articuloId, fuenteArticuloIdSeleccionada.Value, factor, orden, chkExacto.Checked, chkActivo.Checked)
            ClienteApi.RegistrarBitacora("GUARDAR_CONVERSION", "cat_articulos_conversion", articuloId.ToString(), "Fuente=" & fuenteArticuloIdSeleccionada.Value.ToString() & " factor=" & factor.ToString())
            ' Copied for the same reason: LimpiarCaptura sets the selection back to Nothing, yet
            ' the row still has to be reselected and its units checked.
            Dim seleccionado = fuenteArticuloIdSeleccionada.Value
            LimpiarCaptura()
            ' Reloading rebuilds the grid from the server, and SeleccionarEnGrid then highlights
            ' the saved row in the new data.
            Cargar()
            SeleccionarEnGrid(seleccionado)

            ' Each later Avisar replaces this text, so a successful price calculation in
            ' AutollenarPrecios overwrites the confirmation.
            Avisar("Guardado: 1 " & codigoFuente & " = " & factor.ToString("0.####") & " " & unidadBase & " de " & articuloCodigo & " - " & articuloDescripcion)
            ' The post-save checks each catch their own errors. The outer Catch therefore covers
            ' mainly the save and the log call.
            AvisarUnidades(seleccionado)
            AutollenarPrecios(codigoFuente, factor)
            ' Runs with silencioso True, so nothing appears unless differences exist, and then the
            ' operator is asked to apply them.
            RevisarCoherenciaFiscal(True)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Matches on the hidden fuente_articulo_id. Setting CurrentCell moves the current row too. If
    ''' no row matches, the selection is left as it was.
    ''' </summary>
    Private Sub SeleccionarEnGrid(fuenteId As Integer)
        For Each fila As DataGridViewRow In grid.Rows
            If fila.IsNewRow Then Continue For
            If Convert.ToInt32(fila.Cells("fuente_articulo_id").Value) = fuenteId Then
                fila.Selected = True
                grid.CurrentCell = fila.Cells("codigo")
                Exit For
            End If
        Next
    End Sub

    Private Sub Quitar(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            MessageBox.Show("Selecciona en la lista la presentacion que quieres quitar.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' This is the conversion row's own id, not an article id. EliminarConversion and the log
        ' entry use it.
        Dim conversionId = Convert.ToInt32(grid.CurrentRow.Cells("id").Value)
        Dim codigoFuente = Convert.ToString(grid.CurrentRow.Cells("codigo").Value)
        Dim respuesta = MessageBox.Show("¿Quitar " & codigoFuente & " como presentacion de " & articuloCodigo & "?" & vbCrLf & vbCrLf &
            "No borra el articulo ni su existencia: solo deja de surtir a este.",
            Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        ' Any answer other than Yes cancels with no change.
        If respuesta <> DialogResult.Yes Then Return
        Try
            ClienteApi.EliminarConversion(conversionId)
            ClienteApi.RegistrarBitacora("ELIMINAR_CONVERSION", "cat_articulos_conversion", conversionId.ToString(), codigoFuente)
            LimpiarCaptura()
            Cargar()
            Avisar("Se quito " & codigoFuente & " de las presentaciones de " & articuloCodigo & ".")
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the capture to the defaults for a new presentation: order 1, not exact, active. It
    ''' also drops the chosen source.
    ''' </summary>
    Private Sub LimpiarCaptura()
        fuenteArticuloIdSeleccionada = Nothing
        txtFuente.Clear()
        lblFuente.Text = ""
        txtFactor.Clear()
        txtOrden.Text = "1"
        chkExacto.Checked = False
        chkActivo.Checked = True
    End Sub

    Private Sub Avisar(mensaje As String)
        ' Each call replaces the previous status, prefixed with "OK" and the local time as
        ' HH:mm:ss.
        lblEstado.Text = "OK  " & mensaje & "    (" & System.DateTime.Now.ToString("HH:mm:ss") & ")"
    End Sub

    ''' <summary>
    ''' Revisa que las unidades de la presentacion tengan sentido. No bloquea: avisa
    ''' para que se corrija la existencia o la presentacion.
    ''' </summary>
    Private Sub AvisarUnidades(fuenteId As Integer)
        ' Runs only after a successful save. It warns but never undoes anything, and any failure
        ' is swallowed so the save still stands.
        Try
            Dim hallazgos As System.Data.DataTable = ClienteApi.ValidarUnidadesPresentacion(articuloId, fuenteId)
            If hallazgos Is Nothing OrElse hallazgos.Rows.Count = 0 Then Return

            ' Each finding becomes a dash-prefixed line, and the lines are joined with blank lines
            ' between them.
            Dim lineas = From fila As DataRow In hallazgos.Rows
                         Select "- " & Convert.ToString(fila("aviso"))
            MessageBox.Show("La presentacion quedo guardada, pero revisa esto:" & vbCrLf & vbCrLf &
                String.Join(vbCrLf & vbCrLf, lineas), "Revision de unidades", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Calcula el PVIGENTE de la presentacion recien guardada desde el precio del
    ''' kilo (su escala). La presentacion se guardo aunque esto no se pueda.
    ''' </summary>
    Private Sub AutollenarPrecios(codigoFuente As String, factor As Decimal)
        Try
            ' The propagation is requested for the whole article, not just this source. The factor
            ' passed in is used only for the message.
            Dim calculados = ClienteApi.PropagarPreciosAPresentaciones(articuloId, True)
            ' The status is updated only when at least one price was calculated; a zero count
            ' leaves the save message as it was.
            If calculados > 0 Then
                Avisar("Precio de " & codigoFuente & " calculado del kilo y su escala: " & factor.ToString("0.####") & " " & unidadBase & " al precio de la escala que le toca.")
            End If
        Catch ex As Exception
            MessageBox.Show("La presentacion se guardo, pero no se pudo calcular su precio: " & ex.Message,
                Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Las presentaciones son la MISMA mercancia; su clave del SAT y sus impuestos
    ''' deberian ser identicos. Muestra las diferencias y las aplica si se confirma.
    ''' </summary>
    Private Sub RevisarCoherenciaFiscal(Optional silencioso As Boolean = False)
        ' silencioso hides only the error and "all equal" messages. When differences exist, the
        ' confirmation prompt still appears.
        Dim difs As System.Data.DataTable
        Try
            difs = ClienteApi.ValidarCoherenciaFiscalGrupo(articuloId)
        Catch ex As Exception
            If Not silencioso Then MessageBox.Show("No se pudo revisar: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        If difs Is Nothing OrElse difs.Rows.Count = 0 Then
            If Not silencioso Then MessageBox.Show("Todas las presentaciones tienen la misma clave del SAT y los mismos impuestos.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim lineas As New List(Of String)
        For Each d As DataRow In difs.Rows
            ' The list is capped at 12 detail lines. For example, 15 differences give 12 lines
            ' plus "... y 3 diferencia(s) mas."
            If lineas.Count = 12 Then
                lineas.Add("- ... y " & (difs.Rows.Count - 12) & " diferencia(s) mas.")
                Exit For
            End If
            lineas.Add("- " & Convert.ToString(d("etiqueta")) & ": " & articuloCodigo & " dice """ &
                Convert.ToString(d("valor_referencia")) & """ y " & Convert.ToString(d("codigo")) &
                " dice """ & Convert.ToString(d("valor_distinto")) & """.")
        Next
        ' Declining returns without changing anything. Only Yes applies this article's fiscal data
        ' to the rest of the group.
        If MessageBox.Show("Las presentaciones son la MISMA mercancia, asi que su clave del SAT y sus impuestos deberian ser " &
            "identicos. Hoy no lo son:" & vbCrLf & vbCrLf & String.Join(vbCrLf, lineas) & vbCrLf & vbCrLf &
            "La Unidad SAT si puede ser distinta (kilo vs saco) y no se toca." & vbCrLf & vbCrLf &
            "¿Aplicar los datos fiscales de " & articuloCodigo & " a sus presentaciones?",
            "Presentaciones con datos fiscales distintos", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return

        Try
            ' The number of changed presentations returned here is both logged and shown in the
            ' status line.
            Dim cambiados = ClienteApi.PropagarFiscalAlGrupo(articuloId)
            ClienteApi.RegistrarBitacora("ACTUALIZAR", "articulos", articuloId.ToString(),
                "Identidad fiscal propagada a " & cambiados & " presentacion(es)")
            Avisar("Datos fiscales aplicados a " & cambiados & " presentacion(es).")
        Catch ex As Exception
            MessageBox.Show("No se pudo propagar: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
