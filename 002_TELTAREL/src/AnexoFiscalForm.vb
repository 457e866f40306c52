''' <summary>
''' Anexo fiscal estático: IVA, IEPS y familias por giro. Documenta la
''' decisión operativa del proyecto y las fuentes oficiales que la sostienen.
'''
''' Es contenido fijo, no consulta la base. Nada aquí escribe en datos ni toca
''' el motor de cálculo; sólo explica y deja imprimir las tablas con modImpresionGrid.
''' </summary>
Public Class AnexoFiscalForm
    Inherits Form

    ''' <summary>
    ''' Left-hand list of topics. Its nodes are added in the same order as secciones, so a node's
    ''' position is also the index of its section.
    ''' </summary>
    Private ReadOnly arbol As New TreeView()
    ''' <summary>
    ''' Heading above the note. SeccionSeleccionada sets it to the selected section's title, and
    ''' ImprimirTabla reuses that text as the printed table's title.
    ''' </summary>
    Private ReadOnly lblTitulo As New Label()
    ''' <summary>
    ''' Read-only area for the section's prose. Its height switches between 250 and the full
    ''' right-hand column, depending on whether the section has a table.
    ''' </summary>
    Private ReadOnly txtNota As New RichTextBox()
    ''' <summary>
    ''' Table area. It is bound to a new DataTable on each selection and hidden for sections that
    ''' have no columns or no rows.
    ''' </summary>
    Private ReadOnly grid As New DataGridView()
    ''' <summary>
    ''' Enabled only while a table is shown; SeccionSeleccionada toggles it together with the grid's
    ''' visibility.
    ''' </summary>
    Private ReadOnly btnImprimir As New Button() With {.Text = "Imprimir tabla"}

    ''' <summary>
    ''' Field initializers run before the constructor body, so this list is complete when Construir
    ''' builds one tree node per entry. It is built from fixed literals for each form instance, and
    ''' nothing reloads it later.
    ''' </summary>
    Private ReadOnly secciones As List(Of SeccionAnexo) = ConstruirContenido()

    ''' <summary>
    ''' Sizes the form, builds the controls, passes the finished form to the theme and live-changes
    ''' calls, and finally selects the first topic so the form opens with content.
    ''' </summary>
    Public Sub New()
        Text = "Anexo fiscal: IVA, IEPS y familias por giro"
        Width = 1200
        Height = 800
        StartPosition = FormStartPosition.CenterParent
        ' Runs before the next two calls so that the form already holds every control and both
        ' event handlers when it is passed to them.
        Construir()
        ' Receives the form only after Construir, so every control exists and the explicit
        ' settings made there, such as the note's white background, are already assigned.
        TemaVisual.AplicarTema(Me)
        ' Called once, after the theme, with the fully built form.
        CambiosEnVivo.NoAplica(Me)

        ' Setting SelectedNode raises AfterSelect, whose handler Construir has already attached,
        ' so this fills the title, note and table with section 1. With an empty list, nothing is
        ' selected and the panes stay blank.
        If arbol.Nodes.Count > 0 Then arbol.SelectedNode = arbol.Nodes(0)
    End Sub

    ''' <summary>
    ''' Places the controls with fixed pixel bounds for the 1200 by 800 form and wires the two event
    ''' handlers. The tree spans x 12 to 312 and y 12 to 732, and the right column starts at x 325.
    ''' The note (325 plus 840) and the print button (1055 plus 110) both end at x 1165, and the
    ''' grid's bottom (306 plus 426) lines up with the tree's bottom at 732.
    ''' </summary>
    Private Sub Construir()
        ' --- Árbol de temas (izquierda) ---
        arbol.SetBounds(12, 12, 300, 720)
        ' Anchored top and bottom but not right, so only the tree's height follows the form and
        ' its width stays 300.
        arbol.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
        ' Keeps the chosen topic highlighted after focus moves to the note or the grid, so the
        ' reader can still see which section is shown.
        arbol.HideSelection = False
        ' A fixed item height of 26 pixels gives the thirteen titles 338 pixels, well within the
        ' 720-pixel tree, so no scrolling is needed at the starting size.
        arbol.ItemHeight = 26
        For Each s In secciones
            arbol.Nodes.Add(s.Titulo)
        Next
        ' Must be attached before the constructor selects the first node; attached later, the
        ' initial selection would leave the panes empty.
        AddHandler arbol.AfterSelect, AddressOf SeccionSeleccionada
        Controls.Add(arbol)

        ' --- Encabezado ---
        lblTitulo.SetBounds(325, 12, 720, 28)
        lblTitulo.Font = New Font("Segoe UI Semibold", 12, FontStyle.Bold)
        lblTitulo.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(lblTitulo)

        ' Sits at the top right, beside the heading rather than over the grid, and is anchored
        ' right so it moves with the note's right edge when the form is widened.
        btnImprimir.SetBounds(1055, 8, 110, 28)
        btnImprimir.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler btnImprimir.Click, AddressOf ImprimirTabla
        Controls.Add(btnImprimir)

        ' --- Nota de texto ---
        txtNota.SetBounds(325, 46, 840, 250)
        ' Stretches only horizontally. Its height is never left to anchoring; SeccionSeleccionada
        ' sets it explicitly for each section.
        txtNota.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        ' Text can be selected and copied but not edited. Edits would be lost anyway, because
        ' every selection rewrites Text from secciones.
        txtNota.ReadOnly = True
        txtNota.BorderStyle = BorderStyle.FixedSingle
        ' Set after ReadOnly so the note keeps a white background instead of the system color a
        ' read-only RichTextBox takes by default.
        txtNota.BackColor = Color.White
        txtNota.Font = New Font("Segoe UI", 10)
        Controls.Add(txtNota)

        ' --- Tabla (se muestra sólo si la sección la trae) ---
        grid.SetBounds(325, 306, 840, 426)
        ' Anchored on all four sides, so it absorbs any extra form size. The note's full-height
        ' mode reads grid.Bottom to follow it.
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        ' Without this, the grid would show an empty new-row line, and grid.Rows.Count in
        ' ImprimirTabla would count that line as data.
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        ' Whole-row selection lets a rule be read across all its columns. The grid is read-only,
        ' so selecting only highlights.
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        ' Fill shares the 840-pixel width among the columns instead of scrolling sideways.
        ' Wrapping then breaks long legal notes over several lines within each column.
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grid.DefaultCellStyle.WrapMode = DataGridViewTriState.True
        ' AllCells recomputes each row's height from its wrapped cells, so the long notes of the
        ' larger tables get tall rows instead of being cut off.
        grid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
        Controls.Add(grid)
    End Sub

    ''' <summary>
    ''' AfterSelect handler that copies one section into the heading, note and grid. It either shows
    ''' the section's table, or hides the grid and extends the note down over the freed space.
    ''' </summary>
    Private Sub SeccionSeleccionada(sender As Object, e As TreeViewEventArgs)
        ' Maps the node back to its section by position, which holds because Construir added
        ' exactly one top-level node per section, in list order.
        Dim idx = arbol.Nodes.IndexOf(e.Node)
        ' Returns without changing anything when the node is not a top-level node or has no
        ' matching section, so the panes keep their previous content.
        If idx < 0 OrElse idx >= secciones.Count Then Return
        Dim s = secciones(idx)

        ' The heading is set here for both branches, so the title later passed to ImprimirGrid
        ' always belongs to the section on screen.
        lblTitulo.Text = s.Titulo
        txtNota.Text = s.Texto

        ' A section counts as text-only when either list is missing or it has no rows, so columns
        ' with zero rows also hide the grid. Among the sections built here, only section 1 omits
        ' Columnas and Filas.
        If s.Columnas Is Nothing OrElse s.Filas Is Nothing OrElse s.Filas.Count = 0 Then
            ' Unbinds the previous section's table so no stale rows stay bound behind the hidden
            ' grid.
            grid.DataSource = Nothing
            grid.Visible = False
            btnImprimir.Enabled = False
            ' Extends the note to the grid's bottom edge, which with the initial layout is 732
            ' minus 46, a height of 686. Reading grid.Bottom rather than a constant keeps this
            ' right after the anchored grid has grown or shrunk with the form.
            txtNota.Height = grid.Bottom - txtNota.Top
        Else
            ' Restores the height set in Construir, leaving a 10-pixel gap above the grid, since
            ' 46 plus 250 ends at 296 and the top-anchored grid starts at 306.
            txtNota.Height = 250
            ' A new table is made on each selection. Columns are added by name only, so each
            ' becomes a String column whose header is the given text, and two equal names in one
            ' Columnas array would make Add throw.
            Dim dt As New DataTable()
            For Each col In s.Columnas
                dt.Columns.Add(col)
            Next
            ' Each row array fills the columns in order. A row with more values than its section
            ' has columns makes Rows.Add throw, so every Fila call must keep to its section's
            ' column count, as all rows built here do.
            For Each fila As String() In s.Filas
                ' The cast hands the String array over as the whole parameter list, one value per
                ' column, instead of as a single value for the first column.
                dt.Rows.Add(CType(fila, Object()))
            Next
            ' Binding makes the grid generate its columns from the table, so the headers change
            ' with each section without any column setup here.
            grid.DataSource = dt
            ' Shown and enabled together, the exact opposite of the hidden, disabled state in the
            ' other branch.
            grid.Visible = True
            btnImprimir.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Print handler. It sends the grid as it is currently shown, with the section title, to
    ''' ImprimirGrid.
    ''' </summary>
    Private Sub ImprimirTabla(sender As Object, e As EventArgs)
        ' A guard in addition to the disabled button. With AllowUserToAddRows off, Rows.Count is
        ' exactly the number of data rows of the shown section.
        If Not grid.Visible OrElse grid.Rows.Count = 0 Then Return
        ' The subtitle comes from lblTitulo, which SeccionSeleccionada set to the shown section's
        ' title. The last two arguments are passed as Nothing.
        ImprimirGrid(grid, "Anexo fiscal", lblTitulo.Text, Nothing, Nothing)
    End Sub

    '======================================================================
    '  CONTENIDO
    '  Cada sección lleva una nota y, si tiene tabla, columnas y filas.
    '======================================================================

    Private Shared Function Fila(ParamArray valores() As String) As String()
        ' ParamArray already gathers the arguments into a String array, so each call yields one
        ' table row with its values in column order, and no copy is made here.
        Return valores
    End Function

    ''' <summary>
    ''' Builds the thirteen sections in display order. A section's position in this list is its
    ''' position in the tree, and the numbers in the titles and the cross-references inside the
    ''' notes (for example to sections 5, 8 and 9) rely on that order. Inserting or moving a section
    ''' therefore means renumbering the titles and the texts together.
    ''' </summary>
    Private Shared Function ConstruirContenido() As List(Of SeccionAnexo)
        ' Local list, filled only by the Add calls below and returned whole; no other code adds
        ' sections.
        Dim l As New List(Of SeccionAnexo)

        ' Text only, with no Columnas or Filas, so selecting it hides the grid and disables
        ' printing. It is also the section the constructor selects when the form opens.
        l.Add(New SeccionAnexo With {
            .Titulo = "1. Como usar este anexo",
            .Texto = "Este anexo reune, en un solo lugar, las reglas que decidimos aplicar para facturar: quien causa cada impuesto, que tasa le toca a cada tipo de producto, que se desglosa en el CFDI y que no, y como se captura todo eso en TELTAREL." & vbCrLf & vbCrLf &
                    "Como leerlo: cada seccion de la izquierda trae una nota corta y, casi siempre, una tabla. La tabla se puede imprimir con el boton de arriba a la derecha para revisarla en papel con el contador." & vbCrLf & vbCrLf &
                    "IMPORTANTE -- alcance: es una guia OPERATIVA general, no asesoria fiscal ni un reporte de la base de datos. No describe el catalogo cargado hoy ni cuenta articulos: describe COMO se decide el impuesto de un producto en cualquier negocio donde se instale el sistema. Antes de facturar en produccion, las reglas deben confirmarse con el contador contra el texto vigente publicado en el DOF. Lo que este anexo si garantiza es que las reglas aqui escritas son las que el sistema aplica." & vbCrLf & vbCrLf &
                    "La seccion 9 es la mas util al abrir un cliente nuevo: trae las familias tipicas de cada giro (abarrotes, ferreteria, farmacia, veterinaria, vinateria, restaurante, agro, servicios...) con su tasa y su fundamento."
        })

        ' Three rows, one per tax, each with four values matching the four columns; the following
        ' sections expand the IVA and IEPS rows.
        l.Add(New SeccionAnexo With {
            .Titulo = "2. Sujetos obligados",
            .Texto = "Quien causa el impuesto no siempre es quien lo cobra al mostrador. Esta es la diferencia que explica por que el IVA se desglosa siempre y el IEPS casi nunca." & vbCrLf & vbCrLf &
                    "El IVA lo causa cualquiera que enajene bienes o preste servicios en territorio nacional, en cada etapa de la cadena. Por eso lo traslada tanto el fabricante como el mayorista y el detallista." & vbCrLf & vbCrLf &
                    "El IEPS lo causa el fabricante, productor, envasador o importador en la PRIMERA enajenacion. Un comercio que solo revende normalmente ya no lo causa: el IEPS viene dentro del costo que le cobro su proveedor.",
            .Columnas = {"Impuesto", "Quien lo causa", "Nuestro papel", "Consecuencia practica"},
            .Filas = New List(Of String()) From {
                Fila("IVA", "Todo el que enajena bienes o presta servicios en territorio nacional, en cada etapa", "Somos causantes en cada venta", "Se traslada y se desglosa SIEMPRE en el CFDI"),
                Fila("IEPS", "Fabricante, productor, envasador o importador, en la primera enajenacion", "Confirmar con el contador si somos causantes o solo revendedores", "Si solo revendemos, el IEPS es COSTO, no se traslada"),
                Fila("ISR", "El contribuyente sobre su utilidad; en CFDI solo aparece como retencion", "No aplica a la venta de mostrador", "Nunca se traslada en una factura de venta de mercancia")
            }
        })

        ' Rates are kept as display text such as "16%", "0%" or "Exento", not as numbers. Nothing
        ' in this form computes with them or checks them.
        l.Add(New SeccionAnexo With {
            .Titulo = "3. IVA: tasas y aplicacion",
            .Texto = "La tasa no la define el catalogo del SAT ni la clave de producto: la define la ley segun QUE es el producto. La clave del SAT solo identifica la mercancia." & vbCrLf & vbCrLf &
                    "Regla corta para el giro de alimentos: si es alimento para persona, tasa 0%; si no es alimento (o es alimento para animal), 16%. Para los demas giros, ver la seccion 9.",
            .Columnas = {"Caso", "Tasa", "Fundamento", "Ejemplo tipico"},
            .Filas = New List(Of String()) From {
                Fila("Regla general (todo lo no listado como 0% o exento)", "16%", "LIVA art. 1", "Papel higienico, bolsas, costales, rollo de plastico"),
                Fila("Alimentos no preparados para consumo humano", "0%", "LIVA art. 2-A fracc. I inciso b)", "Granos, semillas, especias, chiles, moles, frutas y molidos"),
                Fila("Alimentos NO basicos (botanas, dulces, chocolate)", "0% de IVA, pero ademas causan IEPS", "LIVA art. 2-A (siguen siendo alimento) + LIEPS art. 2 fracc. I inciso J)", "Botanas, confitados, gomitas, granola, dulce de leche"),
                Fila("Alimento para mascotas", "16%", "No es alimento para consumo HUMANO, sale del supuesto de 0%", "Croquetas y alimento para perro, gato y aves de ornato"),
                Fila("Medicinas de patente", "0%", "LIVA art. 2-A fracc. I inciso b)", "Medicamento de farmacia; NO los suplementos ni el material de curacion"),
                Fila("Actos exentos (no es lo mismo que 0%)", "Exento", "LIVA art. 9", "Libros y revistas; ver la seccion 9 para mas casos")
            }
        })

        ' Each row carries the correct rate together with its reason and legal reference, so the
        ' printed table can be read on its own.
        l.Add(New SeccionAnexo With {
            .Titulo = "4. IVA: trampas que parecen alimento",
            .Texto = "Estos son los casos donde el sentido comun falla. Aunque se vendan junto a los alimentos y aunque se beban o se coman, la ley los saca expresamente de la tasa 0% y van al 16%." & vbCrLf & vbCrLf &
                    "Es el error mas caro de esta lista, porque son productos de alta rotacion y el error se repite en cada ticket.",
            .Columnas = {"Producto", "Tasa correcta", "Por que", "Fundamento"},
            .Filas = New List(Of String()) From {
                Fila("Jugos y nectares", "16%", "La ley excluye del 0% las bebidas distintas de la leche, incluso cuando tengan naturaleza de alimento", "LIVA art. 2-A fracc. I inciso b) numeral 1"),
                Fila("Concentrados, polvos y jarabes para preparar refrescos", "16%", "Excluidos expresamente del 0%", "LIVA art. 2-A fracc. I inciso b) numeral 1"),
                Fila("Refrescos y bebidas saborizadas", "16%", "Bebida distinta de la leche; ademas causa IEPS por cuota", "LIVA art. 2-A + LIEPS art. 2 fracc. I inciso G)"),
                Fila("Alimento para perros, gatos y aves", "16%", "El 0% es para consumo humano", "LIVA art. 2-A fracc. I inciso b)"),
                Fila("Chicles y gomas de mascar", "16%", "Excluidos expresamente del 0%, aunque se vendan como dulce", "LIVA art. 2-A fracc. I inciso b) numeral 5"),
                Fila("Saborizantes, microencapsulados y aditivos alimenticios", "16%", "Excluidos expresamente, aunque se usen para preparar alimento", "LIVA art. 2-A fracc. I inciso b) numeral 4"),
                Fila("Caviar, salmon ahumado y angulas", "16%", "Alimento, pero la ley lo saca del 0% por ser articulo de lujo", "LIVA art. 2-A fracc. I inciso b) numeral 2"),
                Fila("Leche natural", "0%", "La leche SI conserva el 0% (la exclusion es para las bebidas distintas de la leche)", "LIVA art. 2-A fracc. I inciso b)"),
                Fila("Agua no gaseosa en envase mayor a 10 litros", "0%", "Supuesto propio en la ley; en envase menor va al 16%, y el hielo tambien", "LIVA art. 2-A fracc. I inciso c)")
            }
        })

        ' The last row is not a category: it puts the rate and the calorie threshold into the same
        ' three columns. The table therefore has nine category rows plus one summary row.
        l.Add(New SeccionAnexo With {
            .Titulo = "5. IEPS: alimentos no basicos (8%)",
            .Texto = "El IEPS de alimentos aplica a los alimentos NO basicos con densidad calorica de 275 kilocalorias o mas por cada 100 gramos, y solo a las nueve categorias que la ley lista. No es 'todo lo que engorda': es esa lista." & vbCrLf & vbCrLf &
                    "Truco al migrar un catalogo viejo: si el sistema anterior ya traia marcado el IEPS en algunos articulos, esa marca suele ser mejor semilla para clasificar que cualquier busqueda por palabras clave. Ver la nota de metodo en la seccion 8.",
            .Columnas = {"Categoria (LIEPS art. 2-I-J)", "Ejemplo tipico", "Nota"},
            .Filas = New List(Of String()) From {
                Fila("1. Botanas", "Haba enchilada, cacahuate, chicharron, frituras", "Suele ser la categoria mas numerosa en una tienda de abarrotes"),
                Fila("2. Productos de confiteria", "Confitados, gomitas, caramelos, paletas", "Es la familia del ejemplo numerico de la seccion 10"),
                Fila("3. Chocolate y demas productos derivados del cacao", "Choco piedra, tablillas, chocolate de mesa", ""),
                Fila("4. Flanes y pudines", "Gelatinas y flanes preparados", ""),
                Fila("5. Dulces de frutas y hortalizas", "Rollo de guayaba, rollo de tamarindo, arandano", ""),
                Fila("6. Cremas de cacahuate y avellanas", "Crema de cacahuate", ""),
                Fila("7. Dulces de leche", "Lechera, cajeta, dulce de leche", "Sorprende, pero la ley lo lista"),
                Fila("8. Alimentos preparados a base de cereales", "Granola, All Bran, amaranto con miel, barras", ""),
                Fila("9. Helados, nieves y paletas de hielo", "Paletas y helados", ""),
                Fila("Tasa aplicable", "8%", "LIEPS art. 2 fracc. I inciso J). El umbral de 275 kcal/100 g lo declara el fabricante")
            }
        })

        ' Contrasts the per-litre amount with the 8 percent rate of the previous section; the last
        ' row repeats the rate case for comparison.
        l.Add(New SeccionAnexo With {
            .Titulo = "6. IEPS: bebidas saborizadas (cuota)",
            .Texto = "Las bebidas saborizadas con azucares anadidos NO llevan el 8%: llevan una CUOTA por litro. Es una diferencia de fondo, porque en el CFDI el traslado va con TipoFactor = Cuota y no con TipoFactor = Tasa." & vbCrLf & vbCrLf &
                    "La cuota se actualiza cada ano y se publica en el DOF, asi que no debe quedar escrita a mano en ningun lado del sistema sin fecha: hay que revisarla en enero." & vbCrLf & vbCrLf &
                    "Error frecuente al migrar de un sistema viejo: refrescos, jugos, concentrados y jarabes aparecen marcados con IEPS del 8%. Ese es el mecanismo equivocado -- causan cuota por litro, no tasa. Conviene revisar esa familia completa antes de facturar.",
            .Columnas = {"Concepto", "Como se calcula", "En el CFDI", "Fundamento"},
            .Filas = New List(Of String()) From {
                Fila("Bebidas saborizadas con azucares anadidos", "Cuota en pesos por litro, no porcentaje", "TipoFactor = Cuota; el catalogo c_TasaOCuota admite cuota en rango de 0 a 72.1605", "LIEPS art. 2 fracc. I inciso G)"),
                Fila("Concentrados, polvos y jarabes", "Cuota por litro de bebida que se obtenga al diluir", "Igual: TipoFactor = Cuota", "LIEPS art. 2 fracc. I inciso G)"),
                Fila("Monto de la cuota", "Se actualiza anualmente y se publica en el DOF", "Revisar cada enero antes de facturar", "DOF (actualizacion anual de cuotas)"),
                Fila("Alimentos no basicos", "8% sobre el valor", "TipoFactor = Tasa, TasaOCuota 0.080000", "LIEPS art. 2 fracc. I inciso J)")
            }
        })

        ' The columns pair each situation with the ObjetoImp code it uses. Every row except the
        ' untaxed product uses 02, and that one uses 01.
        l.Add(New SeccionAnexo With {
            .Titulo = "7. Desglose en el CFDI",
            .Texto = "Regla de la casa, confirmada por el usuario: el IVA SIEMPRE se desglosa; el IEPS NO -- no todas las empresas lo desglosan. Por eso el desglose del IEPS es una decision POR EMPRESA, no por articulo: la familia decide si el producto causa el impuesto, y la empresa decide si lo reporta desglosado." & vbCrLf & vbCrLf &
                    "Base legal del IEPS: la ley prohibe trasladarlo en forma expresa y por separado, salvo que el adquirente sea a su vez contribuyente del IEPS por esos bienes y lo solicite. Por eso 'casi nadie lo factura': no es una costumbre, es la regla." & vbCrLf & vbCrLf &
                    "Ojo con ObjetoImp 03: 'Si objeto del impuesto y no obligado al desglose' NO es la via para decir 'IVA si, IEPS no'. Si el renglon lleva IVA desglosado, ObjetoImp va en 02 y simplemente no se reporta el traslado de IEPS.",
            .Columnas = {"Situacion", "Que lleva el concepto del CFDI", "ObjetoImp", "Fundamento"},
            .Filas = New List(Of String()) From {
                Fila("Venta normal de mostrador / publico en general", "Solo el traslado de IVA. La base del IVA es el precio completo, que ya trae el IEPS adentro", "02", "LIEPS art. 19 fracc. II"),
                Fila("Cliente que es contribuyente del IEPS y lo solicita", "Traslado de IVA y de IEPS (impuesto 003)", "02", "LIEPS art. 19 fracc. II (excepcion)"),
                Fila("Cuando se desglosa IEPS, la base del IVA", "Debe incluir el IEPS: base IVA = valor + IEPS", "02", "El IVA se calcula sobre la contraprestacion total"),
                Fila("Alimento a tasa 0%", "Traslado de IVA con TasaOCuota 0.000000 -- NO se deja el renglon sin impuestos", "02", "Anexo 20: 0% se reporta, no se omite"),
                Fila("Producto realmente no gravado", "Sin nodo de impuestos", "01", "Anexo 20"),
                Fila("Factura global / publico en general", "Nunca desglosar IEPS", "02", "LIEPS art. 19 fracc. II")
            }
        })

        ' Six families, matching the count stated in its own note. The suggested IVA and IEPS
        ' values are plain text and are not read by any code here.
        l.Add(New SeccionAnexo With {
            .Titulo = "8. Familias de abarrotes y como asignarlas",
            .Texto = "Estas son las familias en que conviene partir una tienda de abarrotes para asignar el impuesto por familia en vez de articulo por articulo. Son seis, y las seis conviven en el mismo mostrador: por eso el giro de abarrotes es el mas dificil de configurar de todos los de la seccion 9." & vbCrLf & vbCrLf &
                    "METODO -- lo que NO funciona: clasificar por palabras clave de la descripcion. Suena obvio y falla siempre. 'BOLSA' y 'ROLLO' aparecen igual en empaque que en alimento ('HABA PELADA ENCHILADA - BOLSA', 'ROLLO DE GUAYABA'), y 'PERRO' casi nunca significa mascota: es marca ('SALSA VALENTINA - PERRO AMARILLO'). La linea o departamento tampoco basta, porque una linea llamada ABARROTES mezcla comida con papel higienico y bolsas." & vbCrLf & vbCrLf &
                    "METODO -- lo que si funciona: sembrar con los indicios que ya trae el catalogo heredado (el impuesto que el sistema anterior tenia marcado), revisar por lotes con el encargado, y dejar la familia como una asignacion EXPLICITA y editable por articulo. Nunca como una regla que se recalcule sola: el dia que alguien cambie la descripcion, cambiaria el impuesto.",
            .Columnas = {"Familia", "IVA sugerido", "IEPS sugerido", "Ejemplos tipicos", "Nota"},
            .Filas = New List(Of String()) From {
                Fila("1. No comestible", "16%", "-", "Papel, bolsas, costales, plastico, desechables, limpieza", "Es lo que se esconde dentro de la linea de abarrotes"),
                Fila("2. Alimento para mascotas", "16%", "-", "Croquetas de perro y gato, alimento para aves de ornato", "No es alimento humano: pierde el 0%"),
                Fila("3. Bebida saborizada, jugo, concentrado", "16%", "Cuota por litro", "Refresco, nectar, jarabe, polvo para preparar", "Doble trampa: no es 0% y su IEPS no es 8%. Ver secciones 4 y 6"),
                Fila("4. Alimento no basico", "0%", "8%", "Botana, confiteria, chocolate, dulce de leche, cereal preparado, helado", "Las nueve categorias de la seccion 5"),
                Fila("5. Plantas medicinales / herbolaria", "Revisar", "-", "Hierbas a granel, te, preparados", "Depende de si se vende como alimento, suplemento o medicina de patente"),
                Fila("6. Alimento basico", "0%", "-", "Grano, semilla, especia, chile, mole, fruta, abarrote seco", "El grueso del surtido en este giro")
            }
        })

        ' The largest table, with one row per giro and family; several rows repeat the same giro.
        ' Cells such as "Confirmar" or "Segun producto" are shown as written, with no special
        ' handling.
        l.Add(New SeccionAnexo With {
            .Titulo = "9. Familias por giro",
            .Texto = "El mapa para configurar un cliente nuevo sin empezar de cero. La seccion 8 desarrolla el giro de abarrotes, que es el mas revuelto; aqui estan los demas, con la familia, su tasa y el articulo de la ley que la sostiene." & vbCrLf & vbCrLf &
                    "Como leerla: la mayoria de los giros son simples -- casi todo al 16% y sin IEPS -- y lo que hay que buscar en cada uno son sus DOS O TRES excepciones. Las tasas raras del IEPS (25%, 26.5%, 30%, 53%, 160%) no son inventadas: son exactamente las del catalogo oficial c_TasaOCuota del SAT." & vbCrLf & vbCrLf &
                    "Cuidado con la diferencia entre 0% y Exento (ver seccion 3): las dos no cobran impuesto al cliente, pero la exenta NO deja acreditar el IVA de las compras. Confundirlas no se nota en el ticket, se nota en la declaracion." & vbCrLf & vbCrLf &
                    "Las filas marcadas 'Confirmar' son las que NO tienen respuesta unica: hay que preguntarle al contador del cliente antes de configurar su catalogo.",
            .Columnas = {"Giro", "Familia o producto", "IVA", "IEPS", "Nota / fundamento"},
            .Filas = New List(Of String()) From {
                Fila("Abarrotes / miscelanea", "Seis familias que conviven en el mismo mostrador", "0% y 16%", "8% y cuota", "Ver seccion 8: es el giro mas dificil de configurar"),
                Fila("Ferreteria / tlapaleria", "Herramienta, tornilleria, material electrico, pintura", "16%", "-", "Regla general (LIVA art. 1). Giro sin excepciones tipicas"),
                Fila("Materiales de construccion", "Cemento, varilla, block, arena, grava", "16%", "-", "Regla general. La exencion de casa habitacion es del inmueble, no del material"),
                Fila("Refaccionaria / autopartes", "Refacciones, llantas, baterias, accesorios", "16%", "-", "Regla general"),
                Fila("Refaccionaria / taller", "Aceites y lubricantes", "16%", "-", "El IEPS de combustibles fosiles no alcanza a los lubricantes"),
                Fila("Refaccionaria / taller", "Mano de obra, hojalateria, servicio", "16%", "-", "Servicio"),
                Fila("Farmacia", "Medicinas de patente", "0%", "-", "LIVA art. 2-A fracc. I inciso b)"),
                Fila("Farmacia", "Suplementos alimenticios y vitaminas", "16%", "-", "La ley EXCLUYE expresamente los suplementos del 0%"),
                Fila("Farmacia", "Material de curacion, gasas, jeringas", "16%", "-", "No es medicina de patente"),
                Fila("Farmacia", "Toallas sanitarias, tampones y copas menstruales", "0%", "-", "LIVA art. 2-A fracc. I inciso j), reforma vigente desde 2022"),
                Fila("Farmacia", "Panales, higiene personal, cosmeticos", "16%", "-", "El panal NO quedo en la reforma de 0%"),
                Fila("Farmacia", "Medicamento magistral (preparado en la farmacia)", "Confirmar", "-", "No es 'de patente'; preguntar al contador"),
                Fila("Veterinaria / forrajera", "Alimento para perros, gatos y mascotas del hogar", "16%", "-", "LIVA art. 2-A fracc. I inciso b) los excluye expresamente del 0%"),
                Fila("Veterinaria / forrajera", "Alimento para ganado, aves de corral y pequenas especies de granja", "0%", "-", "Alimentacion animal SI conserva el 0%: la exclusion es solo para mascotas"),
                Fila("Veterinaria", "Medicina veterinaria de patente", "Confirmar", "-", "La ley habla de medicinas de patente sin distinguir especie; criterio no unanime"),
                Fila("Veterinaria", "Accesorios, collares, jaulas, juguetes", "16%", "-", ""),
                Fila("Veterinaria", "Consulta, cirugia, vacunacion, estetica", "16%", "-", "Servicio. La exencion de servicios medicos es para humanos"),
                Fila("Papeleria", "Papeleria, escolar y oficina en general", "16%", "-", ""),
                Fila("Papeleria", "Libros, periodicos y revistas", "Exento", "-", "LIVA art. 9 fracc. III. Exento NO es 0%: no acredita"),
                Fila("Papeleria / ciber", "Copias, impresiones, engargolado", "16%", "-", "Servicio"),
                Fila("Vinateria / deposito", "Cerveza y bebidas de hasta 14 grados G.L.", "16%", "26.5%", "LIEPS art. 2 fracc. I inciso A)"),
                Fila("Vinateria / deposito", "Bebidas de mas de 14 y hasta 20 grados G.L.", "16%", "30%", "LIEPS art. 2 fracc. I inciso A)"),
                Fila("Vinateria / deposito", "Bebidas de mas de 20 grados G.L. (destilados)", "16%", "53%", "LIEPS art. 2 fracc. I inciso A)"),
                Fila("Vinateria / deposito", "Bebidas energetizantes y sus concentrados", "16%", "25%", "LIEPS art. 2 fracc. I inciso F)"),
                Fila("Tabaqueria", "Cigarros y tabacos labrados", "16%", "160% + cuota por pieza", "LIEPS art. 2 fracc. I inciso C)"),
                Fila("Tabaqueria", "Tabacos hechos enteramente a mano", "16%", "30.4%", "LIEPS art. 2 fracc. I inciso C)"),
                Fila("Restaurante / cafeteria / fonda", "Alimentos preparados para consumo en el lugar", "16%", "-", "Pierden el 0% aunque sean alimento (LIVA art. 2-A, ultimo parrafo)"),
                Fila("Restaurante", "Alimento preparado para llevar o a domicilio", "16%", "-", "Sigue siendo alimento preparado: el 0% no regresa por llevarselo"),
                Fila("Restaurante / tienda", "Alimento SIN preparar", "0%", "-", "Aqui si aplica el 0%"),
                Fila("Panaderia / tortilleria", "Tortilla, masa, maiz nixtamalizado, pan", "0%", "-", "Alimento no preparado (LIVA art. 2-A fracc. I inciso b))"),
                Fila("Panaderia", "Galleta, pan dulce y reposteria de alta densidad calorica", "0%", "Confirmar 8%", "Puede caer en 'alimentos preparados a base de cereales'; depende de kcal/100 g"),
                Fila("Carniceria / polleria / cremeria", "Carne, pollo, huevo, leche, queso", "0%", "-", "Alimento no preparado. La leche conserva el 0%"),
                Fila("Carniceria", "Carnes frias, chicharron de botana, cueritos", "0% o 16%", "Confirmar 8%", "Si se vende como botana entra al IEPS; si es alimento no basico, revisar"),
                Fila("Fruteria / verduleria", "Fruta, verdura y legumbre sin industrializar", "0%", "-", "LIVA art. 2-A fracc. I inciso a)"),
                Fila("Dulceria / paleteria", "Dulces, chocolate, paletas, helado, gelatina", "0%", "8%", "Alimento no basico: ver las nueve categorias de la seccion 5"),
                Fila("Dulceria", "Chicles y gomas de mascar", "16%", "-", "Excluidos expresamente del 0%, aunque se vendan junto al dulce"),
                Fila("Dulceria", "Pinatas, juguete, globos, articulos de fiesta", "16%", "-", "No es alimento"),
                Fila("Purificadora / hielo", "Agua no gaseosa en envase mayor a 10 litros (garrafon)", "0%", "-", "LIVA art. 2-A fracc. I inciso c)"),
                Fila("Purificadora", "Agua embotellada en envase menor a 10 litros", "16%", "-", "El tamano del envase cambia la tasa"),
                Fila("Purificadora", "Hielo", "16%", "-", "El hielo esta expresamente fuera del 0%"),
                Fila("Gasolinera", "Gasolinas y diesel", "16%", "Cuota por litro", "LIEPS art. 2 fracc. I inciso D); cuotas actualizadas en el DOF"),
                Fila("Gasolinera", "Tienda de conveniencia anexa", "Segun producto", "Segun producto", "Se configura como abarrotes: ver seccion 8"),
                Fila("Agro / forrajera", "Fertilizantes, herbicidas y fungicidas para agricultura o ganaderia", "0%", "-", "LIVA art. 2-A fracc. I inciso f)"),
                Fila("Agro / forrajera", "Plaguicidas", "0%", "6%, 7% o 9%", "LIEPS art. 2 fracc. I inciso I): la tasa depende de la categoria de peligro. Categoria 5 esta exenta"),
                Fila("Agro / forrajera", "Semillas y granos para siembra", "0%", "-", "LIVA art. 2-A fracc. I inciso a)"),
                Fila("Agro / forrajera", "Maquinaria e implementos agricolas", "0%", "-", "LIVA art. 2-A fracc. I inciso e)"),
                Fila("Agro / forrajera", "Herramienta y refacciones de uso general", "16%", "-", "Aunque se vendan en el mismo mostrador"),
                Fila("Agro", "Servicios prestados a agricultores y ganaderos", "0%", "-", "LIVA art. 2-A fracc. II"),
                Fila("Muebleria y linea blanca", "Muebles, electrodomesticos, electronica, celulares", "16%", "-", "Regla general"),
                Fila("Ropa y calzado", "Todo el surtido, incluida ropa de bebe", "16%", "-", "No hay tasa preferente para ropa"),
                Fila("Optica", "Lentes graduados, armazones, lentes de contacto", "16%", "-", "No son medicina de patente"),
                Fila("Optica / ortopedia", "Protesis y aparatos para discapacidad", "Confirmar", "-", "Hay criterios especificos; preguntar al contador"),
                Fila("Escuela / colegiaturas", "Servicios de ensenanza con RVOE o autorizacion", "Exento", "-", "LIVA art. 15 fracc. IV. Inscripcion y colegiatura"),
                Fila("Escuela", "Uniformes, libros de texto, transporte escolar, cafeteria", "Segun producto", "-", "La exencion es del servicio educativo, no de todo lo que vende la escuela"),
                Fila("Consultorio / servicios medicos", "Consulta prestada por persona fisica con titulo", "Exento", "-", "LIVA art. 15 fracc. XIV"),
                Fila("Hospital / laboratorio", "Estudios, hospitalizacion, insumos", "Confirmar", "-", "Depende de quien presta el servicio y como se factura"),
                Fila("Transporte", "Transporte publico terrestre de personas, urbano o suburbano", "Exento", "-", "LIVA art. 15 fracc. V"),
                Fila("Transporte", "Transporte foraneo de pasajeros y transporte de carga", "16%", "-", "Fuera del supuesto de exencion"),
                Fila("Arrendamiento", "Renta de casa habitacion", "Exento", "-", "LIVA art. 20 fracc. II"),
                Fila("Arrendamiento", "Renta de local comercial, bodega, oficina", "16%", "-", ""),
                Fila("Telecomunicaciones", "Telefonia, television de paga, datos moviles", "16%", "3%", "LIEPS art. 2 fracc. II inciso C)"),
                Fila("Telecomunicaciones", "Servicio de internet", "16%", "-", "Exento del IEPS: LIEPS art. 8 fracc. IV inciso d)"),
                Fila("Juegos con apuestas y sorteos", "Apuestas, sorteos, concursos", "16%", "30%", "LIEPS art. 2 fracc. II inciso B)"),
                Fila("Hoteleria", "Hospedaje, alimentos, salones", "16%", "-", "Regla general"),
                Fila("Hoteleria", "Hospedaje a turistas extranjeros de congresos y convenciones", "Confirmar 0%", "-", "Puede calificar como exportacion de servicios (LIVA art. 29)"),
                Fila("Funeraria", "Servicios funerarios, ataud, traslado", "16%", "-", "Regla general; no hay exencion"),
                Fila("Servicios / software", "Licencia, suscripcion, soporte, instalacion, capacitacion", "16%", "-", "Regla general"),
                Fila("Servicios / software", "Equipo vendido junto al servicio (relojes, terminales, biometricos)", "16%", "-", "Es bien, no servicio, pero misma tasa"),
                Fila("TODOS -- retenciones", "Persona fisica que factura a persona moral", "-", "-", "El cliente retiene 2/3 del IVA y 10% de ISR (servicios profesionales, honorarios, arrendamiento, fletes). No aplica en venta de mostrador")
            }
        })

        ' Worked example for the IEPS8 plus IVA16 row: IVA is taken on 108 (100 plus 8), giving
        ' 17.28. The captured 125.28 therefore divides by 1.08 times 1.16, which is 1.2528, back
        ' to a base of 100. The form only displays these figures and computes none of them.
        l.Add(New SeccionAnexo With {
            .Titulo = "10. Captura: siempre neto (docs/91)",
            .Texto = "Todo precio y todo costo se CAPTURA y se MUESTRA neto: lo que paga el cliente, con los impuestos adentro. El sistema lo GUARDA sin impuestos (base) y el motor desglosa. Solo existen los impuestos del SAT (tasa positiva o cero); ya no hay 'incluidos' ni 'agregados'." & vbCrLf & vbCrLf &
                    "Con IEPS e IVA juntos, el IVA se calcula sobre la base MAS el IEPS (LIVA art. 12). La unica captura en base es la compra con 'Capturar sin impuestos' encendida (la factura del proveedor viene sin impuestos), igual que el XML del SAT." & vbCrLf & vbCrLf &
                    "Cambiar el impuesto de un articulo NO cambia su precio exhibido: el sistema recalcula la base para que el cliente siga pagando lo mismo.",
            .Columnas = {"Codigo", "Tasa", "Significado", "Ejemplo: se captura", "Resultado (base + impuestos = total)"},
            .Filas = New List(Of String()) From {
                Fila("IVA16", "0.16", "IVA general", "116.00", "100.00 + 16.00 IVA = 116.00"),
                Fila("IEPS8 + IVA16", "0.08 y 0.16", "IEPS con IVA encadenado", "125.28", "100.00 + 8.00 IEPS + 17.28 IVA (sobre 108) = 125.28"),
                Fila("IEPS8", "0.08", "IEPS sin IVA", "108.00", "100.00 + 8.00 IEPS = 108.00"),
                Fila("IVA0", "0.00", "Alimento a tasa 0%", "100.00", "100.00 + 0.00 IVA = 100.00 (el traslado SI se reporta)"),
                Fila("EXENTO", "Exento", "Acto exento (no acredita)", "100.00", "No es lo mismo que tasa 0%: ver seccion 3"),
                Fila("IVA8", "0.08", "Solo franja fronteriza", "108.00", "100.00 + 8.00 IVA = 108.00")
            }
        })

        ' The XML sample is an ordinary string: doubled quotes produce literal quotes, vbCrLf
        ' breaks the lines, and leading spaces keep the indentation inside the note.
        l.Add(New SeccionAnexo With {
            .Titulo = "11. Que sale en el XML",
            .Texto = "Ejemplo REAL timbrado (prueba contra el PAC) de un producto de confiteria capturado a 108.00 con el IEPS ya incluido en el precio:" & vbCrLf & vbCrLf &
                    "  <cfdi:Comprobante SubTotal=""100.00"" Total=""108.00"">" & vbCrLf &
                    "    <cfdi:Concepto ClaveProdServ=""50161800"" Cantidad=""1"" ClaveUnidad=""H87""" & vbCrLf &
                    "                   ValorUnitario=""100"" Importe=""100.00"" ObjetoImp=""02"">" & vbCrLf &
                    "      <cfdi:Traslado Base=""100.00"" Impuesto=""003"" TipoFactor=""Tasa""" & vbCrLf &
                    "                     TasaOCuota=""0.080000"" Importe=""8.00""/>" & vbCrLf &
                    "    <cfdi:Impuestos TotalImpuestosTrasladados=""8.00""/>" & vbCrLf & vbCrLf &
                    "Detalle que cuesta caro si se ignora: ValorUnitario dice 100, no 108. El SAT exige que Importe sea igual a Cantidad por ValorUnitario, asi que el valor unitario del XML se DERIVA del importe reportado, nunca se copia del precio capturado. Lo mismo aplica cuando hay descuento por renglon.",
            .Columnas = {"Campo del XML", "De donde sale en TELTAREL", "Ejemplo"},
            .Filas = New List(Of String()) From {
                Fila("ClaveProdServ", "cat_articulos.clave_prod_serv_sat (catalogo oficial del SAT)", "50161800 Productos de confiteria"),
                Fila("ClaveUnidad", "cat_articulos.clave_unidad_sat", "H87 Pieza"),
                Fila("ValorUnitario", "Derivado: importe_neto / cantidad", "100 (aunque el precio capturado fue 108)"),
                Fila("Importe", "ven_documentos_detalle.importe_neto", "100.00"),
                Fila("ObjetoImp", "Derivado de si el renglon realmente trae impuestos", "02"),
                Fila("Impuesto", "cat_impuestos.tipo del renglon", "003 = IEPS (002 = IVA)"),
                Fila("TipoFactor", "Tasa, salvo bebidas saborizadas que van con Cuota", "Tasa"),
                Fila("TasaOCuota", "Valor absoluto de cat_impuestos.tasa", "0.080000"),
                Fila("Base", "importe_neto del renglon", "100.00")
            }
        })

        ' The row counts and origins shown here are literals written into the content. They are
        ' not read from the database at run time, so they change only when this text changes.
        l.Add(New SeccionAnexo With {
            .Titulo = "12. Catalogos oficiales en la base",
            .Texto = "Estos catalogos NO son inventados: se bajan del portal del SAT y viven en la base de datos. El de productos y servicios se reconstruye completo desde Importaciones > Actualizar catalogo SAT, que descarga el archivo catCFDI del Anexo 20 y lo vuelve a cargar." & vbCrLf & vbCrLf &
                    "Ultima actualizacion verificada: 2026-07-24, con el archivo catCFDI_V_4_20260717.xls (publicado por el SAT el 17 de julio de 2026), cotejado renglon por renglon contra el archivo original.",
            .Columnas = {"Tabla en la base", "Catalogo del SAT", "Filas", "Origen"},
            .Filas = New List(Of String()) From {
                Fila("cat_sat_clave_prod_serv", "c_ClaveProdServ", "52,513", "Portal del SAT, catCFDI_V_4_20260717.xls (2026-07-24)"),
                Fila("cat_sat_clave_unidad", "c_ClaveUnidad", "2,418", "Heredado de la migracion -- pendiente bajarlo del portal del SAT"),
                Fila("cat_sat_objeto_impuesto", "c_ObjetoImp", "5", "Sembrado (01 a 05)"),
                Fila("cat_sat_forma_pago", "c_FormaPago", "22", "Sembrado"),
                Fila("cat_sat_uso_cfdi", "c_UsoCFDI", "24", "Sembrado"),
                Fila("cat_sat_regimen_fiscal", "c_RegimenFiscal", "19", "Sembrado"),
                Fila("cat_sat_pais", "c_Pais", "250", "Sembrado"),
                Fila("(no cargado)", "c_TasaOCuota", "19 combinaciones", "Vive en el mismo archivo catCFDI. Es la lista cerrada de tasas que el SAT acepta -- cargarla permitiria rechazar una tasa invalida antes de timbrar"),
                Fila("(no cargado)", "c_Impuesto y c_TipoFactor", "3 y 3", "Mismo archivo. 001 ISR, 002 IVA, 003 IEPS; Tasa, Cuota, Exento")
            }
        })

        ' Last section; its rows run through the two laws, then the fiscal code, then the XML
        ' format documents and the yearly update source.
        l.Add(New SeccionAnexo With {
            .Titulo = "13. Fuentes oficiales",
            .Texto = "Documentos que se consultaron para armar este anexo. Los de la LIVA y la LIEPS definen QUE tasa aplica; los del Anexo 20 definen COMO se reporta en el XML." & vbCrLf & vbCrLf &
                    "Recordatorio: la tasa que le toca a cada producto NO esta en ningun catalogo descargable del SAT. El catalogo c_ClaveProdServ trae dos columnas ('Incluir IVA trasladado' e 'Incluir IEPS trasladado'), pero en la practica no orientan: de las 52,513 claves, 52,509 dicen 'Opcional' en IVA y NINGUNA marca IEPS. Por eso las reglas salen de la ley, no del catalogo.",
            .Columnas = {"Documento", "Que resuelve", "Referencia usada"},
            .Filas = New List(Of String()) From {
                Fila("Ley del IVA (LIVA)", "Tasa general del 16%", "Art. 1"),
                Fila("Ley del IVA (LIVA)", "Tasa 0% de alimentos y medicinas, y sus exclusiones (jugos, nectares, concentrados, bebidas distintas de la leche)", "Art. 2-A fracc. I incisos b) y c)"),
                Fila("Ley del IVA (LIVA)", "Actos exentos (distintos de la tasa 0%)", "Art. 9"),
                Fila("Ley del IVA (LIVA)", "Obligacion de trasladar el IVA en forma expresa y por separado", "Art. 32"),
                Fila("Ley del IEPS (LIEPS)", "Sujetos: fabricante, productor, envasador, importador", "Art. 1"),
                Fila("Ley del IEPS (LIEPS)", "Bebidas saborizadas: cuota por litro", "Art. 2 fracc. I inciso G)"),
                Fila("Ley del IEPS (LIEPS)", "Alimentos no basicos: 8% y las nueve categorias", "Art. 2 fracc. I inciso J)"),
                Fila("Ley del IEPS (LIEPS)", "Exenciones (enajenaciones posteriores a la primera)", "Art. 8 fracc. I"),
                Fila("Ley del IEPS (LIEPS)", "Prohibicion de trasladar el IEPS en forma expresa y por separado, y su excepcion", "Art. 19 fracc. II"),
                Fila("Codigo Fiscal de la Federacion", "Requisitos del CFDI", "Arts. 29 y 29-A"),
                Fila("Anexo 20 version 4.0 y su Guia de llenado", "Estructura del XML: ObjetoImp, TipoFactor, TasaOCuota, Base, Importe", "Portal del SAT, seccion Anexo 20"),
                Fila("Catalogos CFDI (archivo catCFDI)", "Claves validas de producto, unidad, impuesto, tasa o cuota y objeto de impuesto", "catCFDI_V_4_20260717.xls, descargado el 2026-07-24"),
                Fila("DOF", "Actualizacion anual de las cuotas de IEPS de bebidas saborizadas", "Revisar cada enero")
            }
        })

        ' Returned in build order, which both Construir's node order and the index lookup in
        ' SeccionSeleccionada depend on.
        Return l
    End Function

    ''' <summary>
    ''' Plain holder for one section. Titulo names the tree node and the heading, Texto fills the
    ''' note, and Columnas with Filas form the optional table. Each row in Filas should have no more
    ''' values than Columnas has names.
    ''' </summary>
    Private Class SeccionAnexo
        Public Property Titulo As String
        Public Property Texto As String
        Public Property Columnas As String()
        ''' <summary>
        ''' Left as Nothing, or given no rows, for a text-only section; either case hides the grid
        ''' and disables printing.
        ''' </summary>
        Public Property Filas As List(Of String())
    End Class
End Class
