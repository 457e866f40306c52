' Builds a dialog that either creates a whole installation (a database with its first company) or
' adds one company schema to the current database, depending on the constructor flag. Typing a
' client name or legal name fills the database and schema boxes with a suggestion until the user
' edits those boxes by hand. Crear checks the input and runs the long Implementacion call on a
' worker thread. Progress messages reach the status label through BeginInvoke, and the returned
' text is kept in Resultado before the dialog closes with OK. While creando is set, the user
' cannot close the window.
Partial Public Class CrearInstalacionForm

    ''' <summary>
    ''' Fixed at construction; it decides which group boxes exist, the captions, and which
    ''' Implementacion routine Crear calls.
    ''' </summary>
    Private ReadOnly _esInstalacion As Boolean

    'Si ya toco el valor sugerido no se vuelve a pisar desde abajo.
    Private baseTocada, esquemaTocado, sugiriendo As Boolean

    'Mientras se crea la instalacion o la empresa, la ventana no se deja cerrar.
    Private creando As Boolean

    ''' <summary>
    ''' Holds the message Implementacion returns; it is set only when creation succeeds, so callers
    ''' can rely on it only after DialogResult.OK.
    ''' </summary>
    Public Property Resultado As String = ""

    ''' <summary>
    ''' Controls are stacked top-down with a running y offset, and the form height is taken from the
    ''' final y, so inserting a block means advancing y after it.
    ''' </summary>
    Public Sub New(esInstalacion As Boolean)
        _esInstalacion = esInstalacion
        Text = If(esInstalacion, "Crear instalacion", "Crear empresa en la instalacion actual")
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Width = 720

        Dim y As Integer = 20
        Controls.Add(New Label With {
            .Left = 20, .Top = y, .Width = 660, .Height = 54,
            .ForeColor = Color.DimGray,
            .Text = If(esInstalacion,
                "Una instalacion es una base de datos con sus empresas. Se crea la base, se construye la primera empresa y el servicio queda trabajando sobre ella. Las terminales conectadas se desconectan mientras reinicia.",
                "La empresa nueva es un esquema dentro de la base " & ServicioRp.LeerConexion().BaseDatos & ". El servicio se detiene mientras se construye: las terminales conectadas se desconectan ese rato.")})
        y += 64

        ' In company mode the client and database boxes are never placed, and Crear does not check
        ' the client name.
        If esInstalacion Then
            Dim gbInst As New GroupBox With {.Text = "Instalacion", .Left = 20, .Top = y, .Width = 660, .Height = 96}
            Controls.Add(gbInst)
            UiHelpers.AgregarCampo(gbInst, "Cliente", 15, 26, txtCliente, 300, 24, 110, Nothing)
            UiHelpers.AgregarCampo(gbInst, "Base de datos", 15, 58, txtBase, 220, 24, 110, Nothing)
            AddHandler txtCliente.TextChanged, AddressOf SugerirBase
            AddHandler txtBase.TextChanged, AddressOf TocarBase
            y += 106
        End If

        Dim gbEmp As New GroupBox With {.Text = If(esInstalacion, "Primera empresa", "Empresa"), .Left = 20, .Top = y, .Width = 660, .Height = 118}
        Controls.Add(gbEmp)
        UiHelpers.AgregarCampo(gbEmp, "Razon social", 15, 26, txtRazonSocial, 420, 24, 110, Nothing)
        UiHelpers.AgregarCampo(gbEmp, "Esquema", 15, 58, txtEsquema, 160, 24, 110, Nothing)
        UiHelpers.AgregarCampo(gbEmp, "Codigo", 360, 58, txtCodigo, 60, 24, 70, Nothing)
        gbEmp.Controls.Add(New Label With {
            .Left = 15, .Top = 88, .Width = 630, .Height = 20,
            .ForeColor = Color.DimGray, .Font = New Font(Font.FontFamily, 7.5F),
            .Text = "RFC, regimen y C.P. nacen genericos (XAXX010101000); se capturan en Sistema > Empresas antes de facturar."})
        AddHandler txtRazonSocial.TextChanged, AddressOf SugerirEsquema
        AddHandler txtEsquema.TextChanged, AddressOf TocarEsquema
        y += 130

        btnCrear.Text = If(esInstalacion, "Crear instalacion", "Crear empresa")
        btnCrear.SetBounds(20, y, 220, 40)
        btnCrear.Font = New Font(Font, FontStyle.Bold)
        AddHandler btnCrear.Click, AddressOf Crear
        Controls.Add(btnCrear)
        barra.SetBounds(254, y + 10, 426, 20)
        Controls.Add(barra)
        y += 50

        lblEstado.SetBounds(20, y, 660, 40)
        Controls.Add(lblEstado)
        Height = y + 90
        ' Only UserClosing is cancelled, and a Close() called from code also reports UserClosing,
        ' which is why Crear clears creando before its own Close.
        AddHandler FormClosing, Sub(s, ev)
                                    If creando AndAlso ev.CloseReason = CloseReason.UserClosing Then ev.Cancel = True
                                End Sub
    End Sub

    ''' <summary>
    ''' Setting Text raises TextChanged synchronously, so the flag is already true when TocarBase or
    ''' TocarEsquema runs and the write is not taken as a manual edit.
    ''' </summary>
    Private Sub Sugerir(caja As TextBox, texto As String)
        sugiriendo = True
        caja.Text = texto
        sugiriendo = False
    End Sub

    ''' <summary>
    ''' Splits the Normalizar result on underscores and keeps the first token that is longer than
    ''' one character and not in the ignore list; for example "grupo_norte_sa" gives "norte". If
    ''' every token is dropped, the whole normalized text is returned.
    ''' </summary>
    Private Shared Function SugerirEsquema(razon As String) As String
        'Sin las formas legales ni palabras de giro: queda la primera palabra que distingue a la empresa.
        Dim ignorar As New HashSet(Of String) From {"sa", "de", "cv", "la", "el", "los", "las", "y", "s", "rl", "semillas", "comercializadora", "grupo", "sapi", "sc"}
        Dim partes As List(Of String) = Implementacion.Normalizar(razon).Split("_"c).Where(Function(p) p.Length > 1 AndAlso Not ignorar.Contains(p)).ToList()
        Return If(partes.Count > 0, partes(0), Implementacion.Normalizar(razon))
    End Function

    Private Sub SugerirBase(sender As Object, e As EventArgs)
        ' Once baseTocada is set, changes to the client name no longer overwrite the database box.
        If Not baseTocada Then Sugerir(txtBase, "teltarel_" & Implementacion.Normalizar(txtCliente.Text))
    End Sub

    Private Sub TocarBase(sender As Object, e As EventArgs)
        If Not sugiriendo Then baseTocada = True
    End Sub

    ''' <summary>
    ''' Passing a String argument resolves to the shared function overload, not to this handler.
    ''' </summary>
    Private Sub SugerirEsquema(sender As Object, e As EventArgs)
        If Not esquemaTocado Then Sugerir(txtEsquema, SugerirEsquema(txtRazonSocial.Text))
    End Sub

    Private Sub TocarEsquema(sender As Object, e As EventArgs)
        If Not sugiriendo Then esquemaTocado = True
    End Sub

    Private Async Sub Crear(sender As Object, e As EventArgs)
        ' Only the legal name, and the client in installation mode, are checked below; the schema
        ' and code are sent as typed, even when empty.
        Dim empresa As New Implementacion.DatosEmpresa With {
            .Esquema = txtEsquema.Text.Trim(),
            .Codigo = txtCodigo.Text.Trim(),
            .RazonSocial = txtRazonSocial.Text.Trim(),
            .Rfc = Implementacion.RfcGenerico,
            .RegimenFiscal = Implementacion.RegimenGenerico,
            .CodigoPostal = ""
        }

        Dim faltantes As New List(Of String)
        If _esInstalacion AndAlso txtCliente.Text.Trim() = "" Then faltantes.Add("cliente")
        If empresa.RazonSocial = "" Then faltantes.Add("razon social")
        If faltantes.Count > 0 Then
            MessageBox.Show("Falta: " & String.Join(", ", faltantes) & ".", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Disabling the button stops a second run from starting while the first is awaited.
        btnCrear.Enabled = False
        creando = True
        barra.Visible = True
        lblEstado.ForeColor = Color.Black

        'El proceso toma minutos; en su propio hilo para que la ventana siga viva y
        'el reporte de avance pueda pintarse desde aqui.
        Dim reportar As Action(Of String) = Sub(m) BeginInvoke(Sub() lblEstado.Text = m)
        Try
            ' The text boxes are read here on the UI thread, because the lambda passed to Task.Run
            ' runs on a worker thread.
            Dim cliente As String = txtCliente.Text.Trim()
            Dim base As String = txtBase.Text.Trim()
            ' Await resumes on the UI thread, so the label and message box below are updated
            ' directly, without BeginInvoke.
            Resultado = Await Task.Run(Function()
                                           If _esInstalacion Then
                                               Return Implementacion.CrearInstalacion(cliente, base, empresa, reportar)
                                           Else
                                               Return Implementacion.CrearEmpresa(empresa, reportar)
                                           End If
                                       End Function)
            ' Must be cleared before Close, or the FormClosing handler would cancel this close.
            creando = False
            lblEstado.ForeColor = Color.DarkGreen
            lblEstado.Text = "Listo."
            MessageBox.Show(Resultado, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            lblEstado.ForeColor = Color.Firebrick
            lblEstado.Text = ex.GetBaseException().Message
            btnCrear.Enabled = True
        Finally
            creando = False
            barra.Visible = False
        End Try
    End Sub

End Class
