''' <summary>
''' Captura de un gasto que se carga a UN embarque. A diferencia de un gasto
''' administrativo, este lleva proveedor opcional:
'''  - SIN proveedor: es un pago directo del viaje (peajes, diesel en ruta,
'''    maniobras), se paga en el momento y no genera cuenta por pagar.
'''  - CON proveedor: el cargo genera una cuenta por pagar a nombre del proveedor.
''' </summary>
Public Class GastoEmbarqueForm
    Inherits Form

    Private ReadOnly txtConcepto As New TextBox()
    ''' <summary>
    ''' Read-only, so the provider can only be set through the search button or cleared with Sin
    ''' proveedor; the box stays empty when there is no provider.
    ''' </summary>
    Private ReadOnly txtProveedor As New TextBox() With {.ReadOnly = True}
    Private ReadOnly txtImporte As New TextBox() With {.TextAlign = HorizontalAlignment.Right}
    Private ReadOnly txtObservaciones As New TextBox()
    Private ReadOnly lblEfecto As New Label() With {.AutoSize = False, .Width = 560, .Height = 34}

    Public Property Concepto As String
    Public Property ProveedorId As Integer?
    ''' <summary>
    ''' Default label for a gasto without provider; the Sin proveedor button restores this same
    ''' text, so after accept the caller reads either this text or the chosen provider's name.
    ''' </summary>
    Public Property NombreProveedor As String = "(pagado en el momento)"
    Public Property Importe As Decimal
    Public Property Observaciones As String

    Public Sub New()
        Text = "Gasto del embarque"
        Width = 800
        Height = 300
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False

        Construir()
        ' Runs after Construir so the label exists; with ProveedorId still Nothing, the form opens
        ' on the no-provider message.
        ActualizarEfecto()

        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        UiHelpers.AgregarCampo(Me, "Concepto", 20, 20, txtConcepto)
        UiHelpers.AgregarCampo(Me, "Proveedor", 20, 58, txtProveedor)
        ' The factory builds the search form from the box's current text, and the Integer id that
        ' is picked goes to SeleccionarProveedor.
        AgregarBotonBusqueda(Me, txtProveedor, "Buscar proveedor (F9)",
            Function() New BuscarProveedorForm(txtProveedor.Text),
            AddressOf SeleccionarProveedor)

        Dim btnSinProveedor As New Button() With {.Text = "Sin proveedor", .Left = 590, .Top = 57, .Width = 130, .Height = 26}
        ' Clears both the id and the shown name and then refreshes the label, so the effect text
        ' always agrees with the provider state.
        AddHandler btnSinProveedor.Click, Sub()
                                              ProveedorId = Nothing
                                              NombreProveedor = "(pagado en el momento)"
                                              txtProveedor.Clear()
                                              ActualizarEfecto()
                                          End Sub
        Controls.Add(btnSinProveedor)

        UiHelpers.AgregarCampo(Me, "Importe", 20, 96, txtImporte, 140)
        UiHelpers.AgregarCampo(Me, "Observaciones", 20, 134, txtObservaciones)

        lblEfecto.SetBounds(20, 172, 600, 34)
        Controls.Add(lblEfecto)

        ' DialogResult None keeps the click from closing the dialog; Aceptar sets OK itself only
        ' after validation passes.
        Dim btnAceptar As New Button() With {.Text = "Aceptar", .Left = 20, .Top = 212, .Width = 120, .Height = 32, .DialogResult = DialogResult.None}
        AddHandler btnAceptar.Click, AddressOf Aceptar
        Controls.Add(btnAceptar)

        ' Cancel and Esc close without writing Concepto, Importe or Observaciones, but ProveedorId
        ' and NombreProveedor keep whatever was last picked or cleared.
        Dim btnCancelar As New Button() With {.Text = "Cancelar", .Left = 150, .Top = 212, .Width = 120, .Height = 32, .DialogResult = DialogResult.Cancel}
        Controls.Add(btnCancelar)
        CancelButton = btnCancelar
    End Sub

    Private Sub SeleccionarProveedor(id As Integer)
        ProveedorId = id
        Dim dtProveedor = ClienteApi.ObtenerProveedorDetalle(id)
        ' Falls back to a generic label when the lookup returns no table or no rows; for example,
        ' id 15 shows Proveedor 15.
        NombreProveedor = If(dtProveedor IsNot Nothing AndAlso dtProveedor.Rows.Count > 0,
                             dtProveedor.Rows(0)("nombre").ToString(), "Proveedor " & id)
        txtProveedor.Text = NombreProveedor
        ActualizarEfecto()
    End Sub

    Private Sub ActualizarEfecto()
        If ProveedorId.HasValue Then
            lblEfecto.Text = "Con proveedor: se genera un cargo en Cuentas por pagar a nombre de " & NombreProveedor & "."
            lblEfecto.ForeColor = Color.DarkRed
        Else
            lblEfecto.Text = "Sin proveedor: queda registrado contra el viaje, no genera cuenta por pagar."
            lblEfecto.ForeColor = SystemColors.GrayText
        End If
    End Sub

    Private Sub Aceptar(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(txtConcepto.Text) Then
            MessageBox.Show("Captura el concepto del gasto.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim importeCapturado As Decimal
        ' Rejects text that does not parse as a decimal in the current culture and any amount that
        ' is zero or negative, so both 0 and -5 fail.
        If Not Decimal.TryParse(txtImporte.Text, importeCapturado) OrElse importeCapturado <= 0 Then
            MessageBox.Show("Captura un importe mayor a cero.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Stored values are trimmed; a whitespace-only concept was already rejected above, while
        ' an empty Observaciones is allowed.
        Concepto = txtConcepto.Text.Trim()
        Importe = importeCapturado
        Observaciones = txtObservaciones.Text.Trim()
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
