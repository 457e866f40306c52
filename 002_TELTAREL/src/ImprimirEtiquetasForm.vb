''' <summary>
''' A dialog that picks which marbetes of one physical inventory to print as QR labels, then hands
''' the fetched rows to ImprimirEtiquetas. The range boxes and both filter checkboxes all feed one
''' server query, ClienteApi.ObtenerMarbetesParaEtiquetas. ActualizarConteo runs that query on every
''' input change to show a live label and sheet count. Imprimir runs the same query again when the
''' preview button is clicked. The inventory id is fixed at construction, and every query uses it.
''' </summary>
Public Class ImprimirEtiquetasForm
    Inherits Form

    Private ReadOnly inventarioFisicoId As Long

    ''' <summary>
    ''' The range is 0 to 999999 with no decimal places, so the CInt calls later always fit in an
    ''' Integer.
    ''' </summary>
    Private ReadOnly numDesde As New NumericUpDown() With {.Minimum = 0, .Maximum = 999999}
    Private ReadOnly numHasta As New NumericUpDown() With {.Minimum = 0, .Maximum = 999999}
    Private ReadOnly chkSoloPendientes As New CheckBox() With {.Text = "Solo los que no se han contado", .AutoSize = True}
    Private ReadOnly chkSoloRecuento As New CheckBox() With {.Text = "Solo los que hay que RECONTAR", .AutoSize = True}
    Private ReadOnly lblCuantas As New Label() With {.AutoSize = True, .ForeColor = Color.DimGray}

    Public Sub New(inventarioFisicoId As Long, descripcionInventario As String)
        MyBase.New()
        Me.inventarioFisicoId = inventarioFisicoId
        Me.Text = "Imprimir etiquetas con QR"
        Me.Width = 700
        Me.Height = 400
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MinimizeBox = False
        Me.MaximizeBox = False

        Me.Controls.Add(New Label() With {.Text = descripcionInventario, .Left = 18, .Top = 16, .Width = 640, .Font = New Font("Segoe UI", 11.0!, FontStyle.Bold)})

        UiHelpers.AgregarCampo(Me, "Del marbete", 18, 62, numDesde, 100, 24, 100, Nothing)
        UiHelpers.AgregarCampo(Me, "al", 260, 62, numHasta, 100, 24, 30, Nothing)
        Me.Controls.Add(New Label() With {.Text = "(0 y 0 = todos)", .Left = 400, .Top = 64, .AutoSize = True, .ForeColor = SystemColors.GrayText})

        chkSoloPendientes.SetBounds(123, 100, 300, 22)
        ' Each of the four inputs wires to ActualizarConteo, so every change triggers a fresh
        ' server query rather than filtering rows already in memory.
        AddHandler chkSoloPendientes.CheckedChanged, Sub(a0, a1) ActualizarConteo()
        Me.Controls.Add(chkSoloPendientes)
        AddHandler numDesde.ValueChanged, Sub(a0, a1) ActualizarConteo()
        AddHandler numHasta.ValueChanged, Sub(a0, a1) ActualizarConteo()

        chkSoloRecuento.SetBounds(123, 126, 340, 22)
        AddHandler chkSoloRecuento.CheckedChanged, Sub(a0, a1) ActualizarConteo()
        Me.Controls.Add(chkSoloRecuento)
        Me.Controls.Add(New Label() With {.Text = "(el fajo de la segunda vuelta)", .Left = 400, .Top = 128, .AutoSize = True, .ForeColor = SystemColors.GrayText})

        lblCuantas.SetBounds(123, 154, 520, 20)
        Me.Controls.Add(lblCuantas)

        ' Direccion del servidor para escanear con el celular.
        Dim grpDireccion As New GroupBox() With {.Text = "Direccion para el celular", .Left = 18, .Top = 182, .Width = 646, .Height = 92}
        Me.Controls.Add(grpDireccion)
        Dim txtDir As New TextBox() With {.ReadOnly = True, .Left = 14, .Top = 26, .Width = 616, .Font = New Font("Consolas", 11.0!)}
        ' The address is computed once when the form is built and does not change later.
        txtDir.Text = DireccionMovil()
        grpDireccion.Controls.Add(txtDir)
        grpDireccion.Controls.Add(New Label() With {.Text = "El celular tiene que estar en la misma red. La camara solo enciende por HTTPS: acepta el aviso de certificado la primera vez.", .Left = 14, .Top = 58, .AutoSize = True, .ForeColor = SystemColors.GrayText})

        Dim btnImprimir As New Button() With {.Text = "Vista previa", .Left = 404, .Top = 292, .Width = 130, .Height = 34}
        AddHandler btnImprimir.Click, AddressOf Imprimir
        Me.Controls.Add(btnImprimir)
        Dim btnCerrar As New Button() With {.Text = "Cerrar", .Left = 544, .Top = 292, .Width = 120, .Height = 34, .DialogResult = DialogResult.Cancel}
        Me.Controls.Add(btnCerrar)
        ' The button's Cancel DialogResult plus CancelButton means Escape or a click closes the
        ' dialog without any further code.
        Me.CancelButton = btnCerrar

        ' The change handlers fire only on later edits, so this call fills the count label for the
        ' default inputs.
        ActualizarConteo()
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>
    ''' Direccion a la que apunta el celular: el mismo servidor de la API,
    ''' en HTTPS y puerto 5443. Se arma a partir de UrlBase.
    ''' </summary>
    Private Function DireccionMovil() As String
        Try
            Dim uri = New Uri(ClienteApi.UrlBase)
            ' Only the host of UrlBase is kept. Its scheme, port and path are replaced, so an http
            ' API address becomes an https address on port 5443 under /inventario/.
            Return "https://" & uri.Host & ":5443/inventario/"
        Catch
            ' If UrlBase is not an absolute URI, the Uri constructor throws, and the user sees
            ' this placeholder instead of an error.
            Return "https://<ip-del-servidor>:5443/inventario/"
        End Try
    End Function

    Private Sub ActualizarConteo()
        Try
            Dim dt = ClienteApi.ObtenerMarbetesParaEtiquetas(inventarioFisicoId, CInt(numDesde.Value), CInt(numHasta.Value), chkSoloPendientes.Checked, chkSoloRecuento.Checked)
            ' Sheets are rows divided by 10, rounded up. For example, 23 rows gives 2.3, so 3
            ' sheets; 0 rows gives 0 sheets.
            lblCuantas.Text = dt.Rows.Count & " etiqueta(s) -- " & Math.Ceiling(dt.Rows.Count / 10.0) & " hoja(s) de 10."
        Catch ex As Exception
            ' A failed query puts the error text where the count would go, and no dialog opens.
            lblCuantas.Text = ex.Message
        End Try
    End Sub

    Private Sub Imprimir(sender As Object, e As EventArgs)
        Try
            ' The rows are fetched again here instead of reusing the count query, so the printout
            ' matches the inputs at the moment of the click.
            ImprimirEtiquetas(ClienteApi.ObtenerMarbetesParaEtiquetas(inventarioFisicoId, CInt(numDesde.Value), CInt(numHasta.Value), chkSoloPendientes.Checked, chkSoloRecuento.Checked), "Etiquetas inventario fisico #" & inventarioFisicoId)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "No se pudieron generar las etiquetas", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
