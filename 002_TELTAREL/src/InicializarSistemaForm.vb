' Dialog that asks whether to reinitialize the current database or a new one with a typed name,
' and asks for a master key. The constructor builds the layout and wires the radio buttons so the
' name box is only usable for the new-database option. Aceptar validates, asks for a Yes/No
' confirmation and closes with DialogResult.OK. The caller is expected to read BaseNueva and
' ClaveMaestra only after OK; an empty BaseNueva means the current database.
Partial Public Class InicializarSistemaForm
    Public Property BaseNueva As String = ""
    Public Property ClaveMaestra As String = ""

    ''' <summary>
    ''' baseActual is placed after the colon in optActual's text, and Aceptar reads it back from
    ''' there for the confirmation message.
    ''' </summary>
    Public Sub New(baseActual As String)
        Text = "Inicializar sistema"
        Width = 700 : Height = 430 : FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False : MinimizeBox = False : StartPosition = FormStartPosition.CenterParent

        Dim lblInfo As New Label With {.Text = "Esto deja el sistema listo para un cliente NUEVO: borra ventas, documentos, movimientos" & vbCrLf &
            "y los catalogos de negocio (articulos, clientes, proveedores, cajas...)." & vbCrLf & vbCrLf &
            "Se CONSERVAN: perfiles y roles, impuestos, unidades, monedas y los catalogos del SAT." & vbCrLf &
            "Quedan 1 empresa / 1 sucursal / 1 almacen, y los usuarios admin, caja y supervisor.",
            .Left = 20, .Top = 16, .Width = 640, .Height = 82}
        Controls.Add(lblInfo)

        Dim gbDonde As New GroupBox With {.Text = "Donde", .Left = 20, .Top = 104, .Width = 640, .Height = 130}
        Controls.Add(gbDonde)

        optActual.Text = "Reiniciar la base ACTUAL:   " & baseActual
        optActual.SetBounds(20, 28, 600, 24) : optActual.Checked = True : optActual.Font = New Font(Font, FontStyle.Bold)
        gbDonde.Controls.Add(optActual)
        Dim lblActual As New Label With {.Text = "Es lo normal: se vacia y se vuelve a llenar con la importacion. Sobre esta misma base.",
            .Left = 40, .Top = 52, .Width = 580, .Height = 18, .ForeColor = Color.Gray}
        gbDonde.Controls.Add(lblActual)

        optNueva.SetBounds(20, 76, 300, 24)
        gbDonde.Controls.Add(optNueva)
        UiHelpers.AgregarCampo(gbDonde, "Nombre", 330, 76, txtNombreNueva, 240, 24, 60, Nothing)
        txtNombreNueva.Enabled = False
        AddHandler optNueva.CheckedChanged, Sub()
                                                txtNombreNueva.Enabled = optNueva.Checked
                                                If optNueva.Checked Then txtNombreNueva.Focus()
                                            End Sub
        Dim lblNueva As New Label With {.Text = "La actual se queda intacta. Al terminar, el servidor pasa a trabajar con la nueva.",
            .Left = 40, .Top = 100, .Width = 580, .Height = 18, .ForeColor = Color.Gray}
        gbDonde.Controls.Add(lblNueva)

        UiHelpers.AgregarCampo(Me, "Clave maestra", 20, 250, txtClave, 220, 24, 110, Nothing)

        lblAviso.SetBounds(20, 284, 640, 36) : lblAviso.ForeColor = Color.Firebrick : Controls.Add(lblAviso)

        Dim btnOk As New Button With {.Text = "Inicializar", .Left = 420, .Top = 330, .Width = 120, .Height = 34}
        AddHandler btnOk.Click, AddressOf Aceptar
        Dim btnCancel As New Button With {.Text = "Cancelar", .Left = 550, .Top = 330, .Width = 110, .Height = 34}
        ' Only Aceptar sets DialogResult.OK, so closing through this button never reports OK.
        AddHandler btnCancel.Click, Sub() Close()
        Controls.AddRange({btnOk, btnCancel})
        CancelButton = btnCancel
    End Sub

    Private Sub Aceptar(sender As Object, e As EventArgs)
        lblAviso.Text = ""
        If optNueva.Checked Then
            ' Spaces become underscores before the character check, so " mi base 2 " becomes
            ' "mi_base_2", while "a-b" is rejected. Char.IsLetterOrDigit also accepts non-ASCII
            ' letters such as "ñ".
            Dim nombre = txtNombreNueva.Text.Trim.Replace(" ", "_")
            If nombre = "" Then lblAviso.Text = "Escribe el nombre de la base nueva." : Return
            For Each ch In nombre
                If Not Char.IsLetterOrDigit(ch) AndAlso ch <> "_"c Then
                    lblAviso.Text = "El nombre solo puede llevar letras, numeros y guion bajo." : Return
                End If
            Next
            BaseNueva = nombre
        Else
            BaseNueva = ""
        End If
        ' The blank check uses the trimmed text, but the key is stored exactly as typed,
        ' surrounding spaces included.
        If txtClave.Text.Trim = "" Then lblAviso.Text = "Falta la clave maestra." : Return
        ClaveMaestra = txtClave.Text

        ' This takes the text after the last colon and trims it, so "ACTUAL:   ventas" yields
        ' "ventas". A base name that contains a colon would appear cut short.
        Dim donde = If(BaseNueva = "", "la base ACTUAL (" & optActual.Text.Substring(optActual.Text.LastIndexOf(":"c) + 1).Trim & ")", "una base NUEVA llamada " & BaseNueva)
        ' Button2 (No) is the default, so pressing Enter in the confirmation does not start the
        ' operation.
        If MessageBox.Show("Se va a inicializar " & donde & "." & Environment.NewLine & Environment.NewLine &
                           If(BaseNueva = "", "TODO lo que tenga se borra y no se puede deshacer.", "La base actual NO se toca.") & Environment.NewLine & Environment.NewLine &
                           "Continuar?", "Confirmar inicializacion", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
            ' If the user answers No, the form stays open, but BaseNueva and ClaveMaestra already
            ' hold the validated values.
            DialogResult = DialogResult.OK : Close()
        End If
    End Sub
End Class
