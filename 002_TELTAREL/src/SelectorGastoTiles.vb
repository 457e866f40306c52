''' <summary>
''' Selector de gasto con tiles: Familia ▸ Concepto, más los tiles de
''' los proyectos abiertos (del presupuesto o ampliación). Catálogo en
''' memoria; el concepto elegido se entrega como DataRow.
'''
'''   - Con SinEmpleado se quitan del catálogo los conceptos que
'''     requieren empleado.
'''
''' Diseñado para hospedarse en un Panel de la forma. Levanta Cambio
''' cada vez que se repinta, para que la forma re-fluya. La elección
''' se lee con Concepto/ConceptoId/FamiliaId/Proyecto/Ampliacion.
''' </summary>
Public Class SelectorGastoTiles
    Inherits Panel

    ''' <summary>
    ''' Se pintó el selector otra vez (cambió el nivel o la elección):
    ''' la forma debe re-fluir.
    ''' </summary>
    Public Event Cambio As EventHandler

    ''' <summary>
    ''' Color del tile elegido.
    ''' </summary>
    Public Shared ReadOnly ColorElegido As Color = Color.FromArgb(&H2C, &H7B, &HE5)

    ''' <summary>
    ''' These fonts are shared by every tile, so styling a tile does not create a font.
    ''' </summary>
    Private Shared ReadOnly FuenteTile As New Font("Segoe UI", 11.5F, FontStyle.Bold)
    Private Shared ReadOnly FuenteProyecto As New Font("Segoe UI", 9.5F, FontStyle.Bold)

    ''' <summary>
    ''' Quita del catálogo los conceptos que requieren empleado.
    ''' </summary>
    Public Property SinEmpleado As Boolean

    ''' <summary>
    ''' Familia elegida; Nothing en el nivel de familias o con un
    ''' proyecto elegido.
    ''' </summary>
    Public ReadOnly Property FamiliaId As Integer?
        Get
            Return famId
        End Get
    End Property

    Public ReadOnly Property FamiliaNombre As String
        Get
            Return famNombre
        End Get
    End Property

    Public ReadOnly Property Concepto As DataRow
        Get
            Return concActual
        End Get
    End Property

    Public ReadOnly Property Proyecto As ProyectoDTO
        Get
            Return proyActual
        End Get
    End Property

    Public ReadOnly Property Ampliacion As Boolean
        Get
            Return ampActual
        End Get
    End Property

    ''' <summary>
    ''' Acceso directo al concepto elegido; 0 si no hay.
    ''' </summary>
    Public ReadOnly Property ConceptoId As Integer
        Get
            ' Returns 0 whenever no concept is chosen, including at the family level and with a
            ' project chosen.
            Return If(Concepto IsNot Nothing, Convert.ToInt32(Concepto("id")), 0)
        End Get
    End Property

    Public ReadOnly Property ConceptoNombre As String
        Get
            Return If(Concepto IsNot Nothing, Convert.ToString(Concepto("nombre")), "")
        End Get
    End Property

    Private ReadOnly lblRuta As New Label
    Private ReadOnly btnAtras As New Button
    Private ReadOnly flow As New FlowLayoutPanel
    ''' <summary>
    ''' Tile de alta rápida de concepto, al final de la tira.
    ''' </summary>
    Private ReadOnly btnNuevoConcepto As New Button
    ''' <summary>
    ''' Catálogo de conceptos para caja.
    ''' </summary>
    Private ReadOnly paraCaja As Boolean
    Private conceptoLicenciado As Boolean

    Private familias, conceptos As DataTable
    Private proyectos As List(Of ProyectoDTO)

    Private famId As Integer?
    Private famNombre As String = ""
    Private concActual As DataRow
    Private proyActual As ProyectoDTO
    ''' <summary>
    ''' Proyecto elegido como ampliación (True) o del presupuesto (False).
    ''' </summary>
    Private ampActual As Boolean

    Public Sub New(Optional paraCaja As Boolean = False)
        Me.paraCaja = paraCaja

        Dim header As New Panel With {.Dock = DockStyle.Top, .Height = 46}

        lblRuta.Dock = DockStyle.Fill
        lblRuta.Font = New Font("Segoe UI", 13, FontStyle.Bold)
        lblRuta.TextAlign = ContentAlignment.MiddleLeft

        btnAtras.Text = "‹ Familias"
        btnAtras.Dock = DockStyle.Right
        btnAtras.Width = 130
        btnAtras.Font = New Font("Segoe UI", 11, FontStyle.Bold)
        btnAtras.FlatStyle = FlatStyle.Flat
        btnAtras.TabStop = False
        btnAtras.BackColor = TemaVisual.Superficie
        ' Only the project is cleared here; PintarFamilias clears the family and the concept.
        AddHandler btnAtras.Click, Sub()
                                       proyActual = Nothing
                                       ampActual = False
                                       PintarFamilias()
                                   End Sub

        ' btnAtras is added after the label so it docks right first and the label fills the rest.
        header.Controls.Add(lblRuta)
        header.Controls.Add(btnAtras)

        flow.Dock = DockStyle.Fill
        flow.AutoScroll = True
        flow.WrapContents = True

        ' The control added last docks first, so the header takes the top edge and flow fills what
        ' remains.
        Controls.Add(flow)
        Controls.Add(header)

        btnNuevoConcepto.Text = "+ Nuevo concepto"
        EstilarTile(btnNuevoConcepto, False)
        btnNuevoConcepto.ForeColor = ColorElegido
        ' The permission is read once, when the control is built. It decides at every repaint
        ' whether the add tile goes into the strip.
        conceptoLicenciado = MenuCatalogo.PermisoLicenciado("gtoConceptos", "")
        modAltaRapidaCombo.VincularAltaRapida(btnNuevoConcepto, "gtoConceptos",
            AddressOf CrearAltaConcepto, AddressOf Recargar,
            Sub(id As Integer) ElegirConceptoPorId(id))
    End Sub

    ''' <summary>
    ''' Carga el catálogo y abre en la familia por omisión, o pinta las
    ''' familias.
    ''' </summary>
    Public Sub Cargar()
        Recargar()
        Dim fam = GastoDefinicion.FamiliaPorOmision(familias)
        ' A default of 0, or an id missing from familias, falls back to the family level.
        Dim fila = If(fam = 0, Nothing,
            familias.Rows.Cast(Of DataRow).FirstOrDefault(Function(f) Convert.ToInt32(f("id")) = fam))
        If fila IsNot Nothing Then
            ElegirFamilia(fam, Convert.ToString(fila("nombre")))
        Else
            PintarFamilias()
        End If
    End Sub

    ''' <summary>
    ''' Catálogo de gasto y proyectos abiertos en memoria.
    ''' </summary>
    Private Sub Recargar()
        ' A failure reading projects is not reported; it just leaves no project tiles.
        Try
            proyectos = SelectorProyecto.Abiertos()
        Catch
            proyectos = New List(Of ProyectoDTO)
        End Try
        ' Any failure in this block leaves both tables empty, even if familias was already read.
        ' The strip then shows no families.
        Try
            familias = ClienteApi.ObtenerFamiliasGasto(False)
            conceptos = ClienteApi.ObtenerConceptosGastoActivosParaCombo(paraCaja)
            If SinEmpleado AndAlso conceptos.Columns.Contains("requiere_empleado") Then
                ' The rows are listed before any is removed so the table is not changed during the
                ' enumeration. The filter runs only here, so SinEmpleado must be set before Cargar
                ' or another reload.
                For Each f In conceptos.Rows.Cast(Of DataRow).
                        Where(Function(x) Convert.ToBoolean(x("requiere_empleado"))).ToList()
                    conceptos.Rows.Remove(f)
                Next
            End If
        Catch ex As Exception
            familias = New DataTable
            conceptos = New DataTable
            MessageBox.Show("No se pudieron leer los conceptos de gasto: " & ex.Message,
                "Gasto", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Suelta el proyecto elegido y vuelve a la familia vigente, o a
    ''' las familias.
    ''' </summary>
    Public Sub Limpiar()
        proyActual = Nothing
        ampActual = False
        ' After ElegirProyecto the family is already cleared, so Limpiar from a project returns to
        ' the family level.
        If FamiliaId.HasValue Then
            ElegirFamilia(FamiliaId.Value, FamiliaNombre)
        Else
            PintarFamilias()
        End If
    End Sub

    ''' <summary>
    ''' El nombre cabe en un tile: tope en la última palabra que entra,
    ''' y se agrega "…".
    ''' </summary>
    Private Shared Function NombreEnBoton(nombre As String) As String
        nombre = If(nombre, "").Trim()
        If nombre.Length <= 20 Then Return nombre
        ' LastIndexOf searches backward from index 20. Cutting at a space needs it past index 5,
        ' otherwise the name is cut at 20 characters. Example: "Mantenimiento de equipo de
        ' computo" has a space at 16, so the tile shows "Mantenimiento de…".
        Dim c = nombre.LastIndexOf(" "c, 20)
        Dim trunc = If(c > 5, nombre.Substring(0, c), nombre.Substring(0, 20)).TrimEnd()
        Return trunc & "…"
    End Function

    Private Shared Sub EstilarTile(b As Button, elegido As Boolean)
        b.Size = New Size(166, 70)
        b.Margin = New Padding(3)
        b.Font = FuenteTile
        b.FlatStyle = FlatStyle.Flat
        b.TabStop = False
        b.FlatAppearance.BorderColor = TemaVisual.Borde
        b.BackColor = If(elegido, ColorElegido, TemaVisual.Superficie)
        b.ForeColor = If(elegido, Color.White, TemaVisual.TextoPrincipal)
    End Sub

    ''' <summary>
    ''' La tira se vacía desechando los tiles; el botón de alta se
    ''' conserva para volver a agregarlo.
    ''' </summary>
    Private Sub VaciarTira()
        ' The list is copied first so controls can be removed from flow.Controls while looping
        ' over the copy.
        For Each c As Control In flow.Controls.Cast(Of Control).ToList()
            flow.Controls.Remove(c)
            If c IsNot btnNuevoConcepto Then c.Dispose() 'el botón de alta no se desecha
        Next
    End Sub

    ''' <summary>
    ''' Dos tiles por proyecto abierto: del presupuesto y ampliación.
    ''' <paramref name="soloElegido"/>: pinta solo el que ya está elegido.
    ''' </summary>
    Private Sub AgregarTilesProyectos(Optional soloElegido As Boolean = False)
        If proyectos Is Nothing Then Exit Sub
        For Each p In proyectos
            For Each amp In {False, True}
                ' Each project gets two tiles. Only the one whose Ampliacion value matches is
                ' marked as chosen.
                Dim esElegido = Proyecto IsNot Nothing AndAlso Proyecto.Id = p.Id AndAlso Ampliacion = amp
                If soloElegido AndAlso Not esElegido Then Continue For
                Dim t As New Button With {
                    .Text = "Proyecto" & Environment.NewLine & NombreEnBoton(p.Nombre) &
                        Environment.NewLine & If(amp, "AMPLIACIÓN", "del presupuesto")}
                EstilarTile(t, esElegido)
                t.Font = FuenteProyecto
                'el proyecto no elegido se distingue con el color primario
                If Not esElegido Then
                    t.BackColor = TemaVisual.Primario
                    t.ForeColor = Color.White
                End If
                AddHandler t.Click, Sub() ElegirProyecto(p, amp)
                flow.Controls.Add(t)
            Next
        Next
    End Sub

    Private Sub PintarFamilias()
        famId = Nothing
        famNombre = ""
        concActual = Nothing
        ' Layout is suspended so the strip is not laid out again after each tile is added.
        flow.SuspendLayout()
        VaciarTira()
        AgregarTilesProyectos()
        For Each f As DataRow In familias.Rows
            Dim id = Convert.ToInt32(f("id"))
            Dim nombre = Convert.ToString(f("nombre"))
            Dim t As New Button With {.Text = nombre, .Tag = id}
            EstilarTile(t, False)
            AddHandler t.Click, Sub() ElegirFamilia(id, nombre)
            flow.Controls.Add(t)
        Next
        flow.ResumeLayout()
        lblRuta.Text = If(familias.Rows.Count = 0,
            "No hay familias de gasto: la oficina las da de alta.",
            "Toca la familia o el proyecto del gasto")
        btnAtras.Visible = False
        ' Cambio is raised last, after the label and back button are updated, so handlers see the
        ' final state.
        RaiseEvent Cambio(Me, EventArgs.Empty)
    End Sub

    Private Sub ElegirFamilia(id As Integer, nombre As String)
        proyActual = Nothing
        ampActual = False
        famId = id
        famNombre = nombre
        concActual = Nothing
        PintarConceptos()
    End Sub

    ''' <summary>
    ''' Elige un proyecto: queda solo su tile y se suelta la familia.
    ''' </summary>
    Private Sub ElegirProyecto(p As ProyectoDTO, esAmpliacion As Boolean)
        proyActual = p
        ampActual = esAmpliacion
        famId = Nothing
        famNombre = ""
        concActual = Nothing
        flow.SuspendLayout()
        VaciarTira()
        AgregarTilesProyectos(True)
        flow.ResumeLayout()
        lblRuta.Text = SelectorProyecto.EtiquetaProyecto(p, esAmpliacion)
        btnAtras.Visible = True
        RaiseEvent Cambio(Me, EventArgs.Empty)
    End Sub

    Private Sub PintarConceptos()
        flow.SuspendLayout()
        VaciarTira()
        AgregarTilesProyectos()
        Dim n = 0
        For Each c As DataRow In conceptos.Rows
            ' FamiliaId is set before every call here. With Nothing, only concepts with familia_id
            ' 0 would show.
            If Convert.ToInt32(c("familia_id")) <> FamiliaId.GetValueOrDefault() Then Continue For
            Dim id = Convert.ToInt32(c("id"))
            ' A nom_concepto_id above 0 marks a payroll concept. Any modalidad other than
            ' "ADELANTO" is labelled as a discount.
            Dim conSueldo = Convert.ToInt32(c("nom_concepto_id")) > 0
            'El tile de un concepto de nómina dice su modalidad:
            'anticipo o descuento.
            Dim t As New Button With {
                .Text = Convert.ToString(c("nombre")) & If(conSueldo,
                    If(Convert.ToString(c("nom_modalidad")) = "ADELANTO", " (anticipo)", " (se descuenta)"), ""),
                .Tag = id}
            ' Clicking a concept rebuilds the whole strip to move the highlight, and Cambio is
            ' raised again.
            EstilarTile(t, Concepto IsNot Nothing AndAlso ConceptoId = id)
            'copia para el cierre de esta vuelta
            Dim row = c
            AddHandler t.Click, Sub()
                                    concActual = row
                                    PintarConceptos()
                                End Sub
            flow.Controls.Add(t)
            n += 1
        Next
        ' This button is reused across repaints, which is why VaciarTira does not dispose it.
        If conceptoLicenciado Then flow.Controls.Add(btnNuevoConcepto)
        flow.ResumeLayout()
        lblRuta.Text = FamiliaNombre & "  ▸  " & If(Concepto IsNot Nothing, ConceptoNombre,
            If(n = 0, "sin conceptos todavia", "toca el concepto"))
        btnAtras.Visible = True
        RaiseEvent Cambio(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Elige un concepto por id y se sitúa en su familia: así el
    ''' concepto recién dado de alta queda elegido.
    ''' </summary>
    Private Sub ElegirConceptoPorId(id As Integer)
        Dim row = conceptos.Rows.Cast(Of DataRow).FirstOrDefault(Function(r) Convert.ToInt32(r("id")) = id)
        If row Is Nothing Then Exit Sub
        proyActual = Nothing
        ampActual = False
        famId = Convert.ToInt32(row("familia_id"))
        ' The family name comes from the concept row's own "familia" column, not from the familias
        ' table.
        famNombre = Convert.ToString(row("familia"))
        concActual = row
        PintarConceptos()
    End Sub

    Private Function CrearAltaConcepto() As Form
        ' The add tile is shown only at the concept level, so a family is set here. The new
        ' concept can still belong to another family; ElegirConceptoPorId moves to it.
        Dim f As New ConceptosGastoForm With {.FamiliaFijaId = FamiliaId, .FamiliaFijaNombre = FamiliaNombre}
        f.ActivarModoAlta()
        Return f
    End Function

End Class
