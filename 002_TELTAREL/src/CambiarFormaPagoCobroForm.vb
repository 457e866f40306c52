' Lets the user change a cash-recorded charge to another payment method and to the account where
' the money landed, keeping the same folio. The constructor fills the method combo and the
' destination combo from ClienteApi. Cambiar checks the choices and a required reason, asks for
' confirmation, then sends the change. On success it closes with DialogResult.OK so the caller can
' react.
Option Strict On

Public Class CambiarFormaPagoCobroForm
    Inherits Form

    ''' <summary>
    ''' Id of the charged document; it drives both the destination lookup in the constructor and the
    ''' change request in Cambiar.
    ''' </summary>
    Private ReadOnly documentoId As Long
    Private ReadOnly cboForma As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboDestino As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtReferencia As New TextBox()
    Private ReadOnly txtMotivo As New TextBox()
    Private ReadOnly btnCambiar As New Button With {.Height = 34, .Width = 230}

    Public Sub New(documentoId As Long, folio As String, total As Decimal)
        Me.documentoId = documentoId
        Text = "Cambiar la forma de pago"
        Width = 620
        Height = 330
        MinimumSize = New Size(560, 330)
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.Sizable
        MaximizeBox = False
        MinimizeBox = False

        Dim lblCobro = New Label() With {
            .Left = 16,
            .Top = 14,
            .Width = 570,
            .Height = 40,
            .Text = "Cobro " & folio & " por " & FormatoPos.MonedaConSigno(total) & ". Se capturo como efectivo: el efectivo regresa a donde entro y el dinero queda en la cuenta que elijas. El folio no cambia."
        }
        lblCobro.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(lblCobro)

        UiHelpers.AgregarCampo(Me, "Forma de pago", 16, 64, cboForma, 360, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(Me, "A la cuenta", 16, 96, cboDestino, 360, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(Me, "Referencia", 16, 128, txtReferencia, 360, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(Me, "Motivo", 16, 160, txtMotivo, 360, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        btnCambiar.Text = "Cambiar a esta cuenta"
        btnCambiar.Location = New Point(16, 214)
        btnCambiar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Controls.Add(btnCambiar)
        AddHandler btnCambiar.Click, AddressOf Cambiar

        Try
            'Cualquier forma que no sea efectivo ni vales.
            Dim dt = ClienteApi.ObtenerFormasPagoContadoParaCombo()
            ' Cash (EFE) and vouchers (VAL) are filtered out and the rest sorted by nombre, so
            ' only non-cash methods can be chosen.
            Dim dv As New DataView(dt, "codigo <> 'EFE' AND codigo <> 'VAL'", "nombre", DataViewRowState.CurrentRows)
            cboForma.DisplayMember = "nombre"
            cboForma.ValueMember = "id"
            cboForma.DataSource = dv

            'Por omision se propone la transferencia.
            Dim vistas = dv.Cast(Of DataRowView)().ToList()
            ' Transfer (TRA) is preselected only if it survived the filter; otherwise the combo
            ' keeps its default first row.
            Dim idx = vistas.FindIndex(Function(r) CStr(r("codigo")) = "TRA")
            If idx >= 0 Then cboForma.SelectedIndex = idx

            ' Items must be DestinoPagoDTO objects, because Cambiar reads the selection with
            ' TryCast to that type and uses its RepositorioId, TerminalId and Etiqueta.
            Dim destinos = ClienteApi.ObtenerDestinosCambioFormaPago(documentoId)
            cboDestino.DisplayMember = "Etiqueta"
            cboDestino.DataSource = destinos
        Catch ex As Exception
            ' If loading fails, the form still opens with empty combos; the null check in Cambiar
            ' then blocks any change.
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Cambiar(sender As Object, e As EventArgs)
        Dim destino = TryCast(cboDestino.SelectedItem, DestinoPagoDTO)
        ' SelectedValue is Nothing when the method list is empty or unbound, so this catches both
        ' a missing method and a missing destination.
        If destino Is Nothing OrElse cboForma.SelectedValue Is Nothing Then
            MessageBox.Show("Elige la forma de pago y la cuenta donde cayo el dinero.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' The reason is required before anything is sent; blank or whitespace-only text is
        ' rejected.
        If String.IsNullOrWhiteSpace(txtMotivo.Text) Then
            MessageBox.Show("Escribe por que se cambia. Queda en la bitacora.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtMotivo.Focus()
            Return
        End If

        ' Button2 (No) is the default, so pressing Enter in the confirmation cancels instead of
        ' applying.
        If MessageBox.Show("El efectivo de este cobro regresa a donde entro y el dinero queda en:" & Environment.NewLine & Environment.NewLine & "    " & destino.Etiqueta & Environment.NewLine & Environment.NewLine & "¿Cambiar?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return

        Try
            ' The method id is converted to Int32 from the bound "id" column, and reference and
            ' reason are trimmed; any server refusal surfaces as an exception and the form stays
            ' open.
            Dim mensaje = ClienteApi.CambiarFormaPagoCobro(documentoId, Convert.ToInt32(cboForma.SelectedValue), destino.RepositorioId, destino.TerminalId, txtReferencia.Text.Trim(), txtMotivo.Text.Trim())
            MessageBox.Show(mensaje, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
