''' <summary>
''' Captura de una ubicacion (origen o destino) del itinerario de un embarque para la Carta
''' Porte: una sucursal propia (con el RFC de la empresa) o un cliente (con su RFC), mas el
''' codigo postal y, en los destinos, la distancia recorrida.
''' </summary>
Public Class UbicacionEmbarqueForm
    Inherits Form

    ''' <summary>
    ''' Only the value "ORIGEN" is ever compared. Any other value is handled as a destination.
    ''' </summary>
    Private ReadOnly tipo As String
    Private ReadOnly rbSucursal As New RadioButton() With {.Text = "Sucursal", .Checked = True, .AutoSize = True}
    Private ReadOnly rbCliente As New RadioButton() With {.Text = "Cliente", .AutoSize = True}
    Private ReadOnly cboLugar As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    ''' <summary>
    ''' The RFC is forced to upper case and limited to 13 characters as it is typed.
    ''' </summary>
    Private ReadOnly txtRfc As New TextBox() With {.CharacterCasing = CharacterCasing.Upper, .MaxLength = 13}
    Private ReadOnly txtCodigoPostal As New TextBox() With {.MaxLength = 5}
    Private ReadOnly txtDistancia As New TextBox() With {.TextAlign = HorizontalAlignment.Right}

    Private sucursales As DataTable
    Private clientes As DataTable
    ''' <summary>
    ''' Starts as "" so LugarElegido never writes Nothing into txtRfc, even if loading failed.
    ''' </summary>
    Private rfcEmpresa As String = ""

    ''' <summary>La ubicacion capturada; la llena Aceptar (el Orden lo pone quien abre).</summary>
    Public Property Resultado As UbicacionEmbarqueDTO

    Public Sub New(tipoUbicacion As String)
        tipo = tipoUbicacion
        Text = If(tipo = "ORIGEN", "Origen del embarque", "Destino del embarque")
        Width = 640
        Height = 300
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False

        Construir()
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        rbSucursal.Location = New Point(120, 18)
        rbCliente.Location = New Point(240, 18)
        Controls.Add(rbSucursal)
        Controls.Add(rbCliente)
        ' Only rbSucursal's CheckedChanged is handled. Switching either radio button unchecks the
        ' other, so this fires on every switch.
        AddHandler rbSucursal.CheckedChanged, Sub(s, e) LlenarLugares()

        UiHelpers.AgregarCampo(Me, "Lugar", 20, 50, cboLugar, 460, 24, 100, Nothing)
        AddHandler cboLugar.SelectedIndexChanged, Sub(s, e) LugarElegido()
        UiHelpers.AgregarCampo(Me, "RFC", 20, 88, txtRfc, 160, 24, 100, Nothing)
        UiHelpers.AgregarCampo(Me, "Codigo postal", 20, 126, txtCodigoPostal, 80, 24, 100, Nothing)
        ' Solo los destinos llevan la distancia recorrida desde el origen.
        UiHelpers.AgregarCampo(Me, "Distancia (km)", 20, 164, txtDistancia, 100, 24, 100, Nothing)
        ' For an origin the distance box is disabled, and Aceptar then leaves DistanciaRecorrida
        ' empty whatever it holds.
        txtDistancia.Enabled = tipo <> "ORIGEN"

        ' DialogResult None keeps a click from closing the dialog. Aceptar sets OK itself only
        ' after every check passes.
        Dim btnAceptar As New Button() With {.Text = "Aceptar", .Left = 20, .Top = 210, .Width = 120, .Height = 32, .DialogResult = DialogResult.None}
        AddHandler btnAceptar.Click, AddressOf Aceptar
        Controls.Add(btnAceptar)
        ' Cancel, or Esc through CancelButton, closes the dialog with Resultado still Nothing.
        Dim btnCancelar As New Button() With {.Text = "Cancelar", .Left = 150, .Top = 210, .Width = 120, .Height = 32, .DialogResult = DialogResult.Cancel}
        Controls.Add(btnCancelar)
        CancelButton = btnCancelar
    End Sub

    Private Sub Cargar()
        Try
            ' If a request fails, the tables not yet loaded stay Nothing. LlenarLugares still runs
            ' and leaves the list empty for that kind of place.
            sucursales = ClienteApi.ObtenerSucursalesParaEmbarque()
            clientes = ClienteApi.ObtenerClientesParaEmbarque()
            rfcEmpresa = If(ClienteApi.ObtenerRfcEmpresaActiva(), "")
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        LlenarLugares()
    End Sub

    Private Sub LlenarLugares()
        ' The old binding is dropped first so DisplayMember and ValueMember can be set before the
        ' other table is bound.
        cboLugar.DataSource = Nothing
        Dim tabla = If(rbSucursal.Checked, sucursales, clientes)
        If tabla Is Nothing Then Return
        cboLugar.DisplayMember = "nombre"
        cboLugar.ValueMember = "id"
        cboLugar.DataSource = tabla
        ' Proposes the RFC and postal code of whichever row is selected after switching between
        ' branches and clients.
        LugarElegido()
    End Sub

    ''' <summary>Propone el RFC y el codigo postal del lugar elegido; se pueden corregir.</summary>
    Private Sub LugarElegido()
        Dim fila = TryCast(cboLugar.SelectedItem, DataRowView)
        If fila Is Nothing Then Return
        ' A branch always takes the company's RFC. A client takes the one in its own row.
        txtRfc.Text = If(rbSucursal.Checked, rfcEmpresa, fila("rfc").ToString())
        ' A null postal code in the row becomes an empty box, which Aceptar will not accept until
        ' it is filled in.
        txtCodigoPostal.Text = If(IsDBNull(fila("codigo_postal")), "", fila("codigo_postal").ToString())
    End Sub

    Private Sub Aceptar(sender As Object, e As EventArgs)
        Dim fila = TryCast(cboLugar.SelectedItem, DataRowView)
        If fila Is Nothing Then
            MessageBox.Show("Elige la sucursal o el cliente.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' After trimming, exactly five digits are required: "0640" or "06 40" are rejected,
        ' "06400" passes.
        If txtCodigoPostal.Text.Trim().Length <> 5 OrElse Not txtCodigoPostal.Text.Trim().All(AddressOf Char.IsDigit) Then
            MessageBox.Show("El codigo postal lleva 5 digitos.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim distancia As Decimal
        ' An empty box leaves conDistancia False. That is allowed and ends as no distance rather
        ' than zero.
        Dim conDistancia = Decimal.TryParse(txtDistancia.Text, distancia)
        ' Only an enabled, non-blank box is checked, and text that does not parse or a negative
        ' value like "-3" is rejected.
        If txtDistancia.Enabled AndAlso txtDistancia.Text.Trim() <> "" AndAlso (Not conDistancia OrElse distancia < 0) Then
            MessageBox.Show("Captura la distancia en kilometros (cero o mas).", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim id = Convert.ToInt32(fila("id"))
        ' Exactly one of SucursalId and ClienteId gets the row's id, depending on the radio
        ' button, and the other stays Nothing.
        Resultado = New UbicacionEmbarqueDTO With {
            .TipoUbicacion = tipo,
            .SucursalId = If(rbSucursal.Checked, id, CType(Nothing, Integer?)),
            .ClienteId = If(rbCliente.Checked, id, CType(Nothing, Integer?)),
            .Nombre = fila("nombre").ToString(),
            .Rfc = txtRfc.Text.Trim(),
            .CodigoPostal = txtCodigoPostal.Text.Trim(),
            .DistanciaRecorrida = If(txtDistancia.Enabled AndAlso conDistancia, distancia, CType(Nothing, Decimal?))}
        ' Setting OK before Close is what tells ShowDialog's caller that Resultado is filled.
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
