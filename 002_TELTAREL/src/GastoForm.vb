''' <summary>
''' Gasto de mostrador: el concepto se elige con tiles; abajo el importe en grande,
''' las observaciones, quien recibe y de donde sale el efectivo.
''' </summary>
Public Class GastoForm
    Inherits Form

    ''' <summary>
    ''' The tile selector supplies either a family and concept or a project. The other fields carry
    ''' the amount, notes, recipient and the repository the cash comes from.
    ''' </summary>
    Private ReadOnly selector As New SelectorGastoTiles(False)
    Private ReadOnly cboRepositorio As New ComboBox()
    Private ReadOnly txtImporte As New TextBox()
    Private ReadOnly txtBeneficiario As New TextBox()
    Private ReadOnly txtDescripcion As New TextBox()

    Public Sub New(Optional repositorioId As Integer = 0)
        Text = "Gasto"
        Construir()
        selector.Cargar()
        ' Repositories load before the optional argument is applied. A positive repositorioId
        ' therefore overrides the user's own repository chosen inside CargarRepositorios, while
        ' zero or less keeps that default.
        CargarRepositorios()
        If repositorioId > 0 Then cboRepositorio.SelectedValue = repositorioId
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim fuenteCampo As New Font("Segoe UI", 12.0!)
        ' Rows are 60 pixels apart starting at y 12. Labels run from margen to col2 minus 8 (162
        ' pixels wide), and fields start at x 190 with a width of 400.
        Const paso As Integer = 60, margen As Integer = 20, col2 As Integer = 190, anchoCampo As Integer = 400

        Dim panelCampos As New Panel() With {.Dock = DockStyle.Bottom}
        Dim panelSelector As New Panel() With {.Dock = DockStyle.Fill, .Padding = New Padding(margen, 12, 20, 4)}
        selector.Dock = DockStyle.Fill
        panelSelector.Controls.Add(selector)

        Dim y As Integer = 12
        Dim etiqueta = Function(texto As String, arriba As Integer) As Label
                           Return New Label() With {.Text = texto, .Left = margen, .Top = arriba,
                                                    .Width = col2 - margen - 8, .Height = 48,
                                                    .TextAlign = ContentAlignment.MiddleLeft,
                                                    .Font = fuenteCampo}
                       End Function
        Dim ajustarCampo = Sub(t As TextBox, arriba As Integer)
                               t.Font = fuenteCampo
                               t.AutoSize = False
                               t.SetBounds(col2, arriba, anchoCampo, 48)
                           End Sub

        panelCampos.Controls.Add(etiqueta("Importe", y))
        ajustarCampo(txtImporte, y)
        ' Set after ajustarCampo so that the larger bold font replaces the shared field font for
        ' the amount only.
        txtImporte.Font = New Font("Segoe UI", 16.0!, FontStyle.Bold)
        txtImporte.TextAlign = HorizontalAlignment.Right
        panelCampos.Controls.Add(txtImporte)

        y += paso
        panelCampos.Controls.Add(etiqueta("Observaciones", y))
        ajustarCampo(txtDescripcion, y)
        panelCampos.Controls.Add(txtDescripcion)

        y += paso
        panelCampos.Controls.Add(etiqueta("Recibe", y))
        ajustarCampo(txtBeneficiario, y)
        panelCampos.Controls.Add(txtBeneficiario)

        y += paso
        panelCampos.Controls.Add(etiqueta("Sale de", y))
        ComboTactil(cboRepositorio, fuenteCampo, col2, y, anchoCampo)
        panelCampos.Controls.Add(cboRepositorio)

        ' An extra 8 pixels separate the button from the fields. Rows sit at 12, 72, 132 and 192,
        ' so the button lands at 260 and the panel height becomes 260 + 64 + 16 = 340.
        y += paso + 8
        Dim btnGuardar As New Button() With {.Text = "Registrar gasto", .Left = col2, .Top = y,
                                             .Width = 240, .Height = 64,
                                             .Font = New Font("Segoe UI", 13.0!, FontStyle.Bold)}
        AddHandler btnGuardar.Click, AddressOf Registrar
        panelCampos.Controls.Add(btnGuardar)
        panelCampos.Height = y + 64 + 16

        ' The Fill panel is added before the Bottom panel. WinForms docks later-added controls
        ' first, so the fields panel takes its bottom strip and the selector fills what remains.
        Me.Controls.Add(panelSelector)
        Me.Controls.Add(panelCampos)
        ' With the 340-pixel fields panel this gives a 752 by 646 client area. The 650 by 540
        ' minimum keeps the 400-wide fields and the button reachable.
        Me.ClientSize = New Size(712 + margen + 20, 306 + panelCampos.Height)
        Me.MinimumSize = New Size(col2 + anchoCampo + 60, panelCampos.Height + 200)
        Me.MaximizeBox = False
    End Sub

    Private Sub ComboTactil(cbo As ComboBox, fuente As Font, x As Integer, y As Integer, ancho As Integer)
        cbo.DropDownStyle = ComboBoxStyle.DropDownList
        cbo.Font = fuente
        ' Owner drawing with 40-pixel items makes the drop-down rows tall enough to tap.
        cbo.DrawMode = DrawMode.OwnerDrawFixed
        cbo.ItemHeight = 40
        cbo.Location = New Point(x, y)
        cbo.Width = ancho
        AddHandler cbo.DrawItem, Sub(s, e)
                                     ' The index is negative when there is no item to paint, as
                                     ' with an empty list.
                                     If e.Index < 0 Then Return
                                     e.DrawBackground()
                                     Using brocha As New SolidBrush(e.ForeColor)
                                         Using formato As New StringFormat() With {
                                             .LineAlignment = StringAlignment.Center,
                                             .Trimming = StringTrimming.EllipsisCharacter,
                                             .FormatFlags = StringFormatFlags.NoWrap}
                                         ' GetItemText honours DisplayMember, so bound rows show
                                         ' their etiqueta column. Long text is cut with an
                                         ' ellipsis on a single line.
                                         e.Graphics.DrawString(cbo.GetItemText(cbo.Items(e.Index)), cbo.Font, brocha,
                                             New RectangleF(e.Bounds.X + 2, e.Bounds.Y, e.Bounds.Width - 4, e.Bounds.Height),
                                             formato)
                                         End Using
                                     End Using
                                     e.DrawFocusRectangle()
                                 End Sub
    End Sub

    Private Sub CargarRepositorios()
        Dim dt = ClienteApi.ObtenerRepositoriosParaCombo()
        ' DataSource is set before DisplayMember and ValueMember. Until ValueMember applies,
        ' SelectedValue can be a DataRowView, which Registrar rejects.
        cboRepositorio.DataSource = dt
        cboRepositorio.DisplayMember = "etiqueta"
        cboRepositorio.ValueMember = "id"
        ' Preselecting the user's own repository is optional. Any failure is swallowed and the
        ' combo keeps the selection the binding gave it.
        Try
            Dim propio = ClienteApi.ObtenerMiRepositorio()
            If propio IsNot Nothing AndAlso propio.Existe Then cboRepositorio.SelectedValue = propio.Id
        Catch
        End Try
    End Sub

    Private Sub Registrar(sender As Object, e As EventArgs)
        ' A chosen project makes this a shipment expense. Family, concept and supervisor checks
        ' are skipped, and the concept id sent is 0.
        Dim esEmbarque As Boolean = selector.Proyecto IsNot Nothing
        Dim esAmpliacion As Boolean = selector.Ampliacion

        If Not esEmbarque AndAlso selector.FamiliaId Is Nothing Then
            MessageBox.Show("Elige la familia del gasto, o el proyecto al que se carga. Si no hay ninguna, da de alta una en Tesoreria -> Familias de gasto.",
                Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If Not esEmbarque AndAlso selector.Concepto Is Nothing Then
            MessageBox.Show("Elige el concepto del gasto. Si la familia no tiene ninguno, da de alta uno con el +.",
                Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Nothing means the combo has no selection. A DataRowView means the id column did not
        ' resolve, and CInt below would fail on it.
        If cboRepositorio.SelectedValue Is Nothing OrElse TypeOf cboRepositorio.SelectedValue Is DataRowView Then
            MessageBox.Show("Selecciona el repositorio financiero del que sale el gasto.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim importe As Decimal
        If Not Decimal.TryParse(txtImporte.Text, importe) OrElse importe <= 0 Then
            MessageBox.Show("Captura un importe valido, mayor a cero.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim conceptoId As Integer = If(esEmbarque, 0, selector.ConceptoId)
        ' Authorization is asked only for counter expenses. A refusal returns before anything is
        ' saved.
        If Not esEmbarque AndAlso Not AutorizarSiAplica(conceptoId, selector.ConceptoNombre, importe) Then Return

        Try
            ' proyectoId stays Nothing for counter expenses. The ampliacion flag is sent only
            ' together with a project, so the flag alone has no effect.
            Dim proyectoId As Integer? = If(esEmbarque, New Integer?(selector.Proyecto.Id), Nothing)
            ' The lambda receives fc from AutorizacionDinero.ConFicha and passes it to
            ' RegistrarGasto. ConFicha's Long result is the folio used for the ticket text and the
            ' confirmation.
            Dim folio = AutorizacionDinero.ConFicha(Of Long)(
                Function(fc) ClienteApi.RegistrarGasto(conceptoId, CInt(cboRepositorio.SelectedValue),
                    Sesion.SucursalPrincipalID, Sesion.UsuarioActualID, importe,
                    txtBeneficiario.Text.Trim(), txtDescripcion.Text.Trim(),
                    proyectoId, fc,
                    esEmbarque AndAlso esAmpliacion))
            Dim resultadoImpresionTicket = TicketPos.IntentarImprimir(
                Function() ClienteApi.ConstruirTextoGasto(folio))
            ' An empty printing result keeps the Information icon. Any other text is appended to
            ' the confirmation and switches it to Warning, because the expense is already recorded
            ' at this point.
            MessageBox.Show("Gasto registrado (documento " & CStr(folio) & ")." & resultadoImpresionTicket,
                            Me.Text,
                            MessageBoxButtons.OK,
                            If(resultadoImpresionTicket = "", MessageBoxIcon.Information, MessageBoxIcon.Warning))
            ' Only the typed fields are cleared; the selector and repository stay set so another
            ' expense of the same kind can follow. After an exception nothing is cleared, so the
            ' user can retry.
            txtImporte.Clear()
            txtBeneficiario.Clear()
            txtDescripcion.Clear()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>Si el concepto del gasto requiere autorizacion de supervisor segun sus reglas,
    ''' la solicita. Devuelve si se autorizo.</summary>
    Private Function AutorizarSiAplica(conceptoId As Integer, nombreConcepto As String, importe As Decimal) As Boolean
        ' Both items of regla go unchanged to GastoDefinicion. It decides from them and the amount
        ' whether a supervisor is needed, and builds the reason text.
        Dim regla = ClienteApi.ObtenerReglasAutorizacionConcepto(conceptoId)
        If Not GastoDefinicion.RequiereAutorizacion(regla.Item1, regla.Item2, importe) Then Return True
        Dim razon = GastoDefinicion.RazonAutorizacion(regla.Item1, regla.Item2, importe, nombreConcepto)
        Dim motivo = "Gasto que requiere autorizacion de supervisor:" & Environment.NewLine & razon & "."
        ' The concept id travels as text, and the amount is formatted with two decimals in the
        ' current culture (1234.5 becomes 1,234.50 under an English culture).
        Dim aut = MotorAutorizacionesPos.SolicitarAutorizacion(True,
                  "GASTO", motivo, Nothing, "TS0202", "cat_conceptos_gasto", conceptoId.ToString(),
                  Nothing, importe.ToString("N2"), "GASTO_TESORERIA", Sesion.SucursalPrincipalID, False)
        ' A refusal shows a warning and returns False, so Registrar stops before saving.
        If Not aut.Autorizado Then
            MessageBox.Show("Gasto no autorizado.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        Return True
    End Function
End Class
