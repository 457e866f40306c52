' Dialog that builds a document-type key from three choices: the owning module letter, the
' direction letter and a process name. Construir fills the lists and wires the buttons. Calcular
' sends the first letter of each selected item, plus the trimmed process text, to
' ClienteApi.SugerirClaveTipoDocumento and shows the returned key and explanation. Aceptar closes
' with OK only once a key has been stored, leaving ClaveGenerada and ProcesoElegido set on the
' form.
Imports System.Windows.Forms

Public Class ArmarClaveDocumentoForm
    Inherits Form

    Private ReadOnly cboModulo As New ComboBox()
    Private ReadOnly cboDireccion As New ComboBox()
    Private ReadOnly cboProceso As New ComboBox()
    Private ReadOnly lblClave As New Label()
    Private ReadOnly lblExplicacion As New Label()

    ''' <summary>
    ''' Set by a successful Calcular and reset to Nothing when the suggestion call throws; Aceptar
    ''' checks this value before allowing OK.
    ''' </summary>
    Public Property ClaveGenerada As String
    ''' <summary>
    ''' Holds the trimmed process text from the last successful calculation; a failed calculation
    ''' does not clear it.
    ''' </summary>
    Public Property ProcesoElegido As String

    Public Sub New(procesoActual As String)
        Me.Text = "Armar clave de tipo de documento"
        Me.Width = 720
        Me.Height = 400
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        ' Construir runs before the theme call, so every control is already on the form when the
        ' theme is applied.
        Construir(procesoActual)
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir(procesoActual As String)
        Dim grupo As New GroupBox() With {.Text = "Que documento es", .Left = 15, .Top = 12, .Width = 670, .Height = 190}
        Me.Controls.Add(grupo)

        ' Letra del modulo dueño
        cboModulo.DropDownStyle = ComboBoxStyle.DropDownList
        ' Each entry is shown as "Item1 - Item2"; LetraDe depends on this format and reads only
        ' the first character back.
        For Each par In TiposDocumento.LetrasModulo
            cboModulo.Items.Add(par.Item1 & " - " & par.Item2)
        Next
        UiHelpers.AgregarCampo(grupo, "Modulo dueño", 18, 34, cboModulo, 340, 24, UiHelpers.AnchoLabelEstandar, Nothing)

        ' direccion
        cboDireccion.DropDownStyle = ComboBoxStyle.DropDownList
        For Each par In TiposDocumento.Direcciones
            cboDireccion.Items.Add(par.Item1 & " - " & par.Item2)
        Next
        UiHelpers.AgregarCampo(grupo, "Direccion", 18, 74, cboDireccion, 340, 24, UiHelpers.AnchoLabelEstandar, Nothing)

        ' proceso
        cboProceso.DropDownStyle = ComboBoxStyle.DropDown
        cboProceso.AutoCompleteMode = AutoCompleteMode.SuggestAppend
        cboProceso.AutoCompleteSource = AutoCompleteSource.ListItems
        For Each p In ClienteApi.ObtenerProcesosTiposDocumento()
            cboProceso.Items.Add(p)
        Next
        ' A Nothing procesoActual becomes empty text instead of raising an error.
        cboProceso.Text = If(procesoActual, "")
        UiHelpers.AgregarCampo(grupo, "Proceso", 18, 114, cboProceso, 340, 24, UiHelpers.AnchoLabelEstandar, Nothing)

        grupo.Controls.Add(New Label() With {.Text = "Si el proceso ya existe se reusa su numero y solo cambia la variante." & Environment.NewLine &
                                                      "Si es nuevo, estrena numero de proceso dentro del modulo.",
                                             .Left = 380, .Top = 110, .Width = 275, .Height = 40,
                                             .ForeColor = Color.Gray,
                                             .Font = New Font(Me.Font.FontFamily, 8)})

        ' boton calcular
        Dim btn As New Button() With {.Text = "Calcular clave", .Left = 380, .Top = 30, .Width = 150, .Height = 30}
        grupo.Controls.Add(btn)
        AddHandler btn.Click, AddressOf Calcular

        lblClave.SetBounds(20, 215, 400, 46)
        lblClave.Font = New Font("Consolas", 24, FontStyle.Bold)
        lblClave.ForeColor = Color.FromArgb(23, 42, 74)
        Me.Controls.Add(lblClave)

        lblExplicacion.SetBounds(20, 264, 665, 40)
        lblExplicacion.ForeColor = Color.Gray
        Me.Controls.Add(lblExplicacion)

        Dim aceptar As New Button() With {.Text = "Usar esta clave", .Left = 420, .Top = 315, .Width = 150, .Height = 32}
        Dim cancelar As New Button() With {.Text = "Cancelar", .Left = 580, .Top = 315, .Width = 105, .Height = 32}
        Me.Controls.AddRange(New Control() {aceptar, cancelar})
        AddHandler aceptar.Click, AddressOf Me.Aceptar
        AddHandler cancelar.Click, Sub()
                                       Me.DialogResult = DialogResult.Cancel
                                       Me.Close()
                                   End Sub
        ' Enter triggers Aceptar and Esc triggers the cancel button, so the keyboard goes through
        ' the same handlers as the mouse.
        Me.AcceptButton = aceptar
        Me.CancelButton = cancelar
    End Sub

    ''' <summary>
    ''' Returns the first character of the selected item's text, so an item "A - Something" yields
    ''' "A". With no selection it returns an empty string.
    ''' </summary>
    Private Function LetraDe(cbo As ComboBox) As String
        If cbo.SelectedIndex < 0 Then Return ""
        Return Convert.ToString(cbo.SelectedItem).Substring(0, 1)
    End Function

    Private Sub Calcular(sender As Object, e As EventArgs)
        ' Only module and direction are required; an empty process box is still sent, as an empty
        ' string after Trim.
        If cboModulo.SelectedIndex < 0 OrElse cboDireccion.SelectedIndex < 0 Then
            MessageBox.Show("Elige el modulo y la direccion.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            Dim r = ClienteApi.SugerirClaveTipoDocumento(LetraDe(cboModulo), LetraDe(cboDireccion), cboProceso.Text.Trim())
            ClaveGenerada = r.Clave
            ProcesoElegido = cboProceso.Text.Trim()
            lblClave.Text = r.Clave
            lblExplicacion.Text = r.Explicacion
        Catch ex As Exception
            ClaveGenerada = Nothing
            lblClave.Text = ""
            lblExplicacion.Text = ""
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Aceptar(sender As Object, e As EventArgs)
        ' Refuses to close with OK until at least one Calcular call has succeeded and no later one
        ' has failed.
        If String.IsNullOrWhiteSpace(ClaveGenerada) Then
            MessageBox.Show("Calcula la clave primero.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' OK signals that ClaveGenerada and ProcesoElegido hold the values from the last
        ' successful calculation.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class
