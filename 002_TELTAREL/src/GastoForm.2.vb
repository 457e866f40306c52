''' <summary>
''' Captura de un gasto administrativo a traves de GastoDefinicion. El concepto se
''' elige acotado a la familia seleccionada y el gasto sale del repositorio
''' financiero elegido en el formulario.
''' Tambien se puede cargar el gasto a un proyecto abierto; en ese caso no se
''' elige concepto.
''' </summary>
Public Class GastoForm
    Inherits Form

    ''' <summary>Destino del gasto en el combo: la familia para un gasto administrativo,
    ''' o el proyecto para un cargo a proyecto. El mismo combo sirve para los dos.
    ''' Ampliacion marca la opcion de ampliacion del proyecto, que pide autorizacion.</summary>
    Private Class DestinoItem
        ''' <summary>
        ''' Zero for project items, which are told apart by a non-Nothing Proyecto; among family
        ''' items, zero is the one shown as (sin familia).
        ''' </summary>
        Public FamiliaId As Integer
        Public Proyecto As ProyectoDTO
        Public Ampliacion As Boolean
        ''' <summary>
        ''' Shown in the combo through ToString, and also used as the key that restores the previous
        ''' selection when CargarConceptos rebuilds the list.
        ''' </summary>
        Public Texto As String
        Public Overrides Function ToString() As String
            Return Texto
        End Function
    End Class

    Private ReadOnly cboDestino As New ComboBox()
    Private ReadOnly cboConcepto As New ComboBox()
    Private ReadOnly cboRepositorio As New ComboBox()
    Private ReadOnly txtImporte As New TextBox()
    Private ReadOnly txtBeneficiario As New TextBox()
    Private ReadOnly txtDescripcion As New TextBox()
    Private btnNuevoConcepto As Button
    ''' <summary>
    ''' Holds the active concepts of every family; FiltrarConceptos shows only the rows of the
    ''' chosen family through a DataView.
    ''' </summary>
    Private conceptos As DataTable
    ''' <summary>
    ''' Loaded once in the constructor; reloading concepts rebuilds the project entries from this
    ''' same list.
    ''' </summary>
    Private proyectos As List(Of ProyectoDTO)

    Public Sub New()
        Text = "Gasto"
        Width = 860
        Height = 420
        ' Must be filled before CargarConceptos, which adds two destination entries for each open
        ' project.
        proyectos = SelectorProyecto.Abiertos()

        ' Construir creates the combos and hooks FiltrarConceptos before CargarConceptos fills the
        ' destinations, so the first selection already filters the concepts.
        Construir()
        CargarConceptos()
        CargarRepositorios()

        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim fuente As New Font("Segoe UI", 12.0F)
        Dim alturaFila = 60
        Dim xEtiqueta = 20
        Dim xCampo = 190
        Dim anchoCampo = 400
        Dim y = 20

        Dim agregarEtiqueta = Function(texto As String, arriba As Integer) As Label
                                  Return New Label() With {.Text = texto, .Left = xEtiqueta, .Top = arriba, .Width = xCampo - xEtiqueta - 8, .Height = 48, .TextAlign = ContentAlignment.MiddleLeft, .Font = fuente}
                              End Function

        Dim ponerCampo = Sub(t As TextBox, arriba As Integer)
                             t.Font = fuente
                             t.AutoSize = False
                             t.SetBounds(xCampo, arriba, anchoCampo, 48)
                         End Sub

        Controls.Add(agregarEtiqueta("Familia o " & "Proyecto".ToLower(), y))
        ComboTactil(cboDestino, fuente, xCampo, y, anchoCampo)
        ' FiltrarConceptos takes no parameters; VB's relaxed delegate conversion lets it handle
        ' the event directly.
        AddHandler cboDestino.SelectedIndexChanged, AddressOf FiltrarConceptos
        Controls.Add(cboDestino)
        y += alturaFila

        Controls.Add(agregarEtiqueta("Concepto", y))
        ComboTactil(cboConcepto, fuente, xCampo, y, anchoCampo)
        Controls.Add(cboConcepto)
        btnNuevoConcepto = CrearBotonAltaRapida("Agregar concepto de gasto nuevo")
        btnNuevoConcepto.Location = New Point(cboConcepto.Right + 8, cboConcepto.Top)
        btnNuevoConcepto.Size = New Size(48, 48)
        btnNuevoConcepto.Font = New Font("Segoe UI", 16.0F, FontStyle.Bold)
        Controls.Add(btnNuevoConcepto)
        ' CargarConceptos is passed as the reload step; after rebuilding the list, it keeps the
        ' current destination by matching its text.
        VincularAltaRapida(btnNuevoConcepto, cboConcepto, "gtoConceptos", Function() New ConceptosGastoForm(), AddressOf CargarConceptos)
        y += alturaFila

        Controls.Add(agregarEtiqueta("Importe", y))
        ponerCampo(txtImporte, y)
        txtImporte.Font = New Font("Segoe UI", 16.0F, FontStyle.Bold)
        txtImporte.TextAlign = HorizontalAlignment.Right
        Controls.Add(txtImporte)
        y += alturaFila

        Controls.Add(agregarEtiqueta("Observaciones", y))
        ponerCampo(txtDescripcion, y)
        Controls.Add(txtDescripcion)
        y += alturaFila

        Controls.Add(agregarEtiqueta("Recibe", y))
        ponerCampo(txtBeneficiario, y)
        Controls.Add(txtBeneficiario)
        y += alturaFila

        Controls.Add(agregarEtiqueta("Sale de", y))
        ComboTactil(cboRepositorio, fuente, xCampo, y, anchoCampo)
        Controls.Add(cboRepositorio)
        y += alturaFila + 8

        Dim btnRegistrar As New Button() With {.Text = "Registrar gasto", .Left = xCampo, .Top = y, .Width = 240, .Height = 64, .Font = New Font("Segoe UI", 13.0F, FontStyle.Bold)}
        AddHandler btnRegistrar.Click, AddressOf Registrar
        Controls.Add(btnRegistrar)

        ' The width leaves room past the combos for the 48-pixel quick-add button: 190 + 400 + 48
        ' + 24 + 20 = 682. The height follows the last y: 388 + 64 + 20 = 472.
        ClientSize = New Size(xCampo + anchoCampo + 48 + 24 + 20, y + 64 + 20)
        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        MaximizeBox = False
    End Sub

    ''' <summary>
    ''' Builds a touch-sized, list-only combo: DropDownList forbids free text, and OwnerDrawFixed
    ''' with ItemHeight 40 gives tall rows that the handler below draws.
    ''' </summary>
    Private Sub ComboTactil(cbo As ComboBox, fuente As Font, x As Integer, y As Integer, ancho As Integer)
        cbo.DropDownStyle = ComboBoxStyle.DropDownList
        cbo.Font = fuente
        cbo.DrawMode = DrawMode.OwnerDrawFixed
        cbo.ItemHeight = 40
        cbo.Location = New Point(x, y)
        cbo.Width = ancho
        AddHandler cbo.DrawItem, Sub(s As Object, e As DrawItemEventArgs)
                                     ' Index -1 comes when the closed box has nothing selected, so
                                     ' there is no item to draw.
                                     If e.Index < 0 Then Return
                                     e.DrawBackground()
                                     Using brocha As New SolidBrush(e.ForeColor)
                                         Dim formatoTexto As New StringFormat() With {.LineAlignment = StringAlignment.Center, .Trimming = StringTrimming.EllipsisCharacter, .FormatFlags = StringFormatFlags.NoWrap}
                                         ' GetItemText follows DisplayMember for the bound combos
                                         ' and falls back to ToString, which is Texto, for
                                         ' DestinoItem. Long texts are cut with an ellipsis on one
                                         ' vertically centered line.
                                         e.Graphics.DrawString(cbo.GetItemText(cbo.Items(e.Index)), cbo.Font, brocha,
                                                               New RectangleF(e.Bounds.X + 2, e.Bounds.Y, e.Bounds.Width - 4, e.Bounds.Height), formatoTexto)
                                     End Using
                                     e.DrawFocusRectangle()
                                 End Sub
    End Sub

    Private Sub CargarConceptos()
        conceptos = ClienteApi.ObtenerConceptosGastoActivosParaCombo()

        Dim anterior = TryCast(cboDestino.SelectedItem, DestinoItem)
        ' Projects come first, each as two entries: the plain charge and the expansion that asks
        ' for authorization.
        cboDestino.Items.Clear()
        For Each proyecto In proyectos
            ' When the project hides its amounts, the available balance is left out of the text.
            Dim montos = If(proyecto.MontosOcultos, "", "  ·  disponible " & FormatoPos.MonedaConSigno(proyecto.Disponible))
            cboDestino.Items.Add(New DestinoItem() With {.Proyecto = proyecto, .Texto = "Proyecto: " & proyecto.Nombre & montos})
            cboDestino.Items.Add(New DestinoItem() With {.Proyecto = proyecto, .Ampliacion = True, .Texto = "Proyecto: " & proyecto.Nombre & "  ·  AMPLIACIÓN (pide autorización)"})
        Next

        ' Adds one family entry per distinct familia_id, in order of first appearance; rows with
        ' ids 3, 3, 5, 0 give family 3, family 5 and (sin familia).
        Dim fam As New HashSet(Of Integer)
        For Each fila As DataRow In conceptos.Rows
            Dim id = Convert.ToInt32(fila("familia_id"))
            If fam.Add(id) Then
                cboDestino.Items.Add(New DestinoItem() With {.FamiliaId = id, .Texto = If(id = 0, "(sin familia)", Convert.ToString(fila("familia")))})
            End If
        Next

        ' Picks the preferred family if it is present, otherwise the first family entry, otherwise
        ' index 0, which is then the first project's plain charge. With two projects at indices
        ' 0-3 and families 3 and 5 at indices 4 and 5, preferred family 5 selects index 5, and
        ' preference 0 selects index 4.
        If cboDestino.Items.Count > 0 Then
            Dim indiceSeleccion As Integer = 0
            Dim familiaPorOmision As Integer = 0
            ' If the lookup fails, the preference stays 0, which the test below never matches.
            Try
                familiaPorOmision = GastoDefinicion.FamiliaPorOmision(ClienteApi.ObtenerFamiliasGasto())
            Catch
            End Try

            Dim indiceFamiliaPorOmision As Integer = -1
            For i = 0 To cboDestino.Items.Count - 1
                Dim item = CType(cboDestino.Items(i), DestinoItem)
                If item.Proyecto Is Nothing Then
                    If indiceFamiliaPorOmision < 0 Then indiceFamiliaPorOmision = i
                    If familiaPorOmision > 0 AndAlso item.FamiliaId = familiaPorOmision Then
                        indiceSeleccion = i
                        ' The -2 marks a match, so the fallback to the first family entry is
                        ' skipped.
                        indiceFamiliaPorOmision = -2
                        Exit For
                    End If
                End If
            Next

            If indiceFamiliaPorOmision >= 0 Then indiceSeleccion = indiceFamiliaPorOmision

            ' A previous selection with the same text wins over the defaults, so reloading after a
            ' quick add keeps the user's destination.
            If anterior IsNot Nothing Then
                For i = 0 To cboDestino.Items.Count - 1
                    If CType(cboDestino.Items(i), DestinoItem).Texto = anterior.Texto Then
                        indiceSeleccion = i
                        Exit For
                    End If
                Next
            End If
            cboDestino.SelectedIndex = indiceSeleccion
        End If

        ' With no destination entries this returns at once; otherwise the concept combo is bound
        ' to the freshly loaded table.
        FiltrarConceptos()
    End Sub

    Private Sub FiltrarConceptos()
        Dim destino = TryCast(cboDestino.SelectedItem, DestinoItem)
        If conceptos Is Nothing OrElse destino Is Nothing Then Return
        Dim cargoAProyecto = destino.Proyecto IsNot Nothing
        cboConcepto.Enabled = Not cargoAProyecto
        ' btnNuevoConcepto is created in Construir after this handler is attached, hence the
        ' check.
        If btnNuevoConcepto IsNot Nothing Then btnNuevoConcepto.Enabled = Not cargoAProyecto

        If cargoAProyecto Then
            cboConcepto.DataSource = Nothing
            Return
        End If

        ' Family entries are built from this same table, so a family's view always has rows;
        ' family 5 gives the filter familia_id = 5.
        Dim vista As New DataView(conceptos) With {.RowFilter = "familia_id = " & CStr(destino.FamiliaId)}
        cboConcepto.DataSource = vista
        cboConcepto.DisplayMember = "nombre"
        cboConcepto.ValueMember = "id"
    End Sub

    Private Sub CargarRepositorios()
        Dim dt = ClienteApi.ObtenerRepositoriosParaCombo()
        ' Bound to all repositories; the first row stays selected unless the user's own repository
        ' is found below.
        cboRepositorio.DataSource = dt
        cboRepositorio.DisplayMember = "etiqueta"
        cboRepositorio.ValueMember = "id"
        ' A failed lookup, or a repository that does not exist, leaves the default selection in
        ' place.
        Try
            Dim miRepositorio = ClienteApi.ObtenerMiRepositorio()
            If miRepositorio IsNot Nothing AndAlso miRepositorio.Existe Then
                cboRepositorio.SelectedValue = miRepositorio.Id
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Checks run in this order: destination, concept (family destinations only), repository,
    ''' amount. The first failure shows a warning and stops before anything is saved.
    ''' </summary>
    Private Sub Registrar(sender As Object, e As EventArgs)
        Dim destino = TryCast(cboDestino.SelectedItem, DestinoItem)
        If destino Is Nothing Then
            MessageBox.Show("Elige la familia del gasto, o el proyecto al que se carga. Si no hay ninguna, da de alta una en Tesoreria -> Familias de gasto.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim cargoAProyecto = destino.Proyecto IsNot Nothing
        Dim ampliacion = destino.Ampliacion

        ' A DataRowView value means the combo returns the whole row instead of an id, so it counts
        ' as no selection.
        If Not cargoAProyecto AndAlso (cboConcepto.SelectedValue Is Nothing OrElse TypeOf cboConcepto.SelectedValue Is DataRowView) Then
            MessageBox.Show("Elige el concepto del gasto. Si la familia no tiene ninguno, da de alta uno con el +.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        If cboRepositorio.SelectedValue Is Nothing OrElse TypeOf cboRepositorio.SelectedValue Is DataRowView Then
            MessageBox.Show("Selecciona el repositorio financiero del que sale el gasto.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim importe As Decimal
        If Not Decimal.TryParse(txtImporte.Text, importe) OrElse importe <= 0 Then
            MessageBox.Show("Captura un importe valido, mayor a cero.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Project charges carry concept 0 and skip the per-concept authorization; the expansion
        ' choice goes as a flag in the call below instead.
        Dim conceptoId As Integer = If(cargoAProyecto, 0, CInt(cboConcepto.SelectedValue))
        If Not cargoAProyecto Then
            Dim nombreConcepto As String = CType(cboConcepto.SelectedItem, DataRowView)("nombre").ToString()
            If Not AutorizarSiAplica(conceptoId, nombreConcepto, importe) Then Return
        End If

        Try
            Dim proyectoId As Integer? = If(cargoAProyecto, destino.Proyecto.Id, CType(Nothing, Integer?))
            ' ConFicha supplies the fc value handed to RegistrarGasto; the expansion flag is True
            ' only for a project destination picked through its expansion entry.
            Dim idDocumento = AutorizacionDinero.ConFicha(Function(fc) ClienteApi.RegistrarGasto(
                conceptoId, CInt(cboRepositorio.SelectedValue), Sesion.SucursalPrincipalID, Sesion.UsuarioActualID,
                importe, txtBeneficiario.Text.Trim(), txtDescripcion.Text.Trim(),
                proyectoId, fc, cargoAProyecto AndAlso ampliacion))
            ' An empty message means the ticket printed and shows an information icon; otherwise
            ' the message is appended and the icon becomes a warning.
            Dim mensajeImpresion = TicketPos.IntentarImprimir(Function() ClienteApi.ConstruirTextoGasto(idDocumento))
            MessageBox.Show("Gasto registrado (documento " & idDocumento & ")." & mensajeImpresion, Text, MessageBoxButtons.OK,
                            If(mensajeImpresion = "", MessageBoxIcon.Information, MessageBoxIcon.Warning))
            ' Only the amount and free-text fields are cleared; destination, concept and
            ' repository stay for the next entry.
            txtImporte.Clear()
            txtBeneficiario.Clear()
            txtDescripcion.Clear()
        Catch ex As Exception
            ' Any error in registering or printing is shown as is, and the fields keep their
            ' values for another try.
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The concept's rule is a required flag plus an optional cap, and GastoDefinicion uses them
    ''' with the amount to decide whether a supervisor must approve. Returns True at once when no
    ''' approval is needed; otherwise it returns the answer of the request, after telling the user
    ''' when it is denied.
    ''' </summary>
    Private Function AutorizarSiAplica(conceptoId As Integer, nombreConcepto As String, importe As Decimal) As Boolean
        Dim regla = ClienteApi.ObtenerReglasAutorizacionConcepto(conceptoId)
        Dim requiere As Boolean = regla.Item1
        Dim tope As Decimal? = regla.Item2
        If Not GastoDefinicion.RequiereAutorizacion(requiere, tope, importe) Then Return True
        Dim razon As String = GastoDefinicion.RazonAutorizacion(requiere, tope, importe, nombreConcepto)
        Dim descripcionMotivo = "Gasto que requiere autorizacion de supervisor:" & Environment.NewLine & razon & "."
        ' The amount goes as text with two decimals, formatted in the current culture, and the
        ' concept id goes as the record key.
        Dim resultado = MotorAutorizacionesPos.SolicitarAutorizacion(True, "GASTO", descripcionMotivo, Nothing, "TS0202", "cat_conceptos_gasto", conceptoId.ToString(), Nothing, importe.ToString("N2"), "GASTO_TESORERIA", Sesion.SucursalPrincipalID)
        If Not resultado.Autorizado Then MessageBox.Show("Gasto no autorizado.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Return resultado.Autorizado
    End Function
End Class
