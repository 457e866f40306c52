''' <summary>
''' Captura de un gasto que se esta cerrando al embarcar: sale del efectivo contra el
''' viaje. El proveedor es opcional: si se elige, queda registrado como cuenta por pagar;
''' si no, solo pesa en el costo del viaje (pagado en el momento).
''' </summary>
Public Class GastoEmbarqueForm
    Inherits Form

    Private ReadOnly txtConcepto As New TextBox()
    ''' <summary>
    ''' The supplier box is read-only, so the supplier can change only through the search button or
    ''' the Sin proveedor button. This keeps the text in step with ProveedorId.
    ''' </summary>
    Private ReadOnly txtProveedor As New TextBox() With {.ReadOnly = True}
    Private ReadOnly txtImporte As New TextBox() With {.TextAlign = HorizontalAlignment.Right}
    Private ReadOnly txtObservaciones As New TextBox()
    Private ReadOnly lblEfecto As New Label() With {.AutoSize = False, .Width = 560, .Height = 34}

    ''' <summary>
    ''' These properties are the dialog's output, read by the caller after it closes with OK.
    ''' Concepto, Importe and Observaciones are filled only in Aceptar, while ProveedorId and
    ''' NombreProveedor change as soon as a supplier is picked or cleared.
    ''' </summary>
    Public Property Concepto As String
    Public Property ProveedorId As Integer?
    ''' <summary>
    ''' The default matches the text that the Sin proveedor button restores. A dialog where no
    ''' supplier was ever chosen therefore reads the same as one that was cleared.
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
        ' Runs after Construir so that lblEfecto is already on the form. It starts with the
        ' no-supplier wording because ProveedorId begins as Nothing.
        ActualizarEfecto()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        UiHelpers.AgregarCampo(Me, "Concepto", 20, 20, txtConcepto, 400, 24, 100, Nothing)
        UiHelpers.AgregarCampo(Me, "Proveedor", 20, 58, txtProveedor, 400, 24, 100, Nothing)
        ' The factory builds a fresh search form seeded with whatever name is currently shown. The
        ' chosen id comes back through SeleccionarProveedor.
        modBusquedaRapida.AgregarBotonBusqueda(Me, txtProveedor, "Buscar proveedor (F9)",
            Function() New BuscarProveedorForm(txtProveedor.Text, 0, False, Nothing, False, False),
            AddressOf SeleccionarProveedor, Nothing)

        Dim btnSinProveedor As New Button() With {
            .Text = "Sin proveedor", .Left = 590, .Top = 57, .Width = 130, .Height = 26}
        AddHandler btnSinProveedor.Click, Sub()
                                              ProveedorId = Nothing
                                              NombreProveedor = "(pagado en el momento)"
                                              txtProveedor.Clear()
                                              ActualizarEfecto()
                                          End Sub
        Me.Controls.Add(btnSinProveedor)

        UiHelpers.AgregarCampo(Me, "Importe", 20, 96, txtImporte, 140, 24, 100, Nothing)
        UiHelpers.AgregarCampo(Me, "Observaciones", 20, 134, txtObservaciones, 400, 24, 100, Nothing)

        lblEfecto.SetBounds(20, 172, 600, 34)
        Me.Controls.Add(lblEfecto)

        ' DialogResult None keeps a click from closing the dialog by itself. Aceptar sets OK only
        ' after validation passes.
        Dim btnAceptar As New Button() With {.Text = "Aceptar", .Left = 20, .Top = 212, .Width = 120, .Height = 32, .DialogResult = DialogResult.None}
        AddHandler btnAceptar.Click, AddressOf Aceptar
        Me.Controls.Add(btnAceptar)
        Dim btnCancelar As New Button() With {.Text = "Cancelar", .Left = 150, .Top = 212, .Width = 120, .Height = 32, .DialogResult = DialogResult.Cancel}
        Me.Controls.Add(btnCancelar)
        ' CancelButton makes Esc act like Cancelar, which closes with DialogResult.Cancel and
        ' leaves Concepto, Importe and Observaciones unset.
        Me.CancelButton = btnCancelar
    End Sub

    Private Sub SeleccionarProveedor(id As Integer)
        ProveedorId = id
        ' The id is stored before the lookup. The name falls back to "Proveedor" plus the id when
        ' the detail lookup returns no table or no rows; for example, id 17 gives "Proveedor 17".
        Dim dt = ClienteApi.ObtenerProveedorDetalle(id)
        NombreProveedor = If(dt IsNot Nothing AndAlso dt.Rows.Count > 0, dt.Rows(0)("nombre").ToString(), "Proveedor " & CStr(id))
        txtProveedor.Text = NombreProveedor
        ActualizarEfecto()
    End Sub

    ''' <summary>Aclara el efecto contable segun si hay proveedor.</summary>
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
        ' TryParse follows the current culture. Unparsable text, zero and negative amounts all
        ' stop here, so Importe is positive whenever the dialog returns OK.
        If Not Decimal.TryParse(txtImporte.Text, importeCapturado) OrElse importeCapturado <= 0 Then
            MessageBox.Show("Captura un importe mayor a cero.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Concepto = txtConcepto.Text.Trim()
        Importe = importeCapturado
        Observaciones = txtObservaciones.Text.Trim()
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
