''' <summary>
''' Builds the about dialog entirely in code inside the constructor. It first gathers company and
''' license details from ClienteApi and the database compatibility status. It then lays out a
''' summary label, a read-only version history box and two buttons at fixed pixel positions. The
''' theme is applied only after every control has been added to the form.
''' </summary>
Public Class AboutForm

    Public Sub New()
        Me.Text = "Acerca de"
        Me.Width = 560
        Me.Height = 560
        Me.StartPosition = FormStartPosition.CenterParent

        ' These defaults stay on screen when ObtenerAboutInfo throws, because the empty Catch
        ' swallows the error and skips all three assignments.
        Dim nombre As String = "Mi empresa"
        Dim tipo As String = "ESCRITORIO"
        Dim estado As String = "EVALUACION"

        Try
            Dim info As AboutInfoDTO = ClienteApi.ObtenerAboutInfo()
            nombre = info.Nombre
            tipo = info.VersionLicencia
            estado = info.EstadoLicencia
        Catch
        End Try

        ' Compatibilidad de la base de datos con esta app: cambios de estructura pendientes.
        Dim compat = ClienteApi.VerificarCompatibilidadBD()
        Dim msgCompat As String
        ' Any positive count of pending structure changes replaces the "up to date" text with a
        ' pointer to the migrations screen. Zero or a negative count reads as current.
        If compat.Pendientes > 0 Then
            msgCompat = compat.Pendientes & " cambio(s) de estructura pendientes -- ver Sistema > BDConfig > Migraciones"
        Else
            msgCompat = "Base de datos al corriente"
        End If

        ' -------- Ficha del sistema --------
        Dim lblInfo As New Label()
        lblInfo.Left = 35
        lblInfo.Top = 30
        lblInfo.Width = 440
        lblInfo.Height = 220
        ' The version, database version and compatibility lines combine VersionPos with the compat
        ' result, and the last three lines show the license values or their defaults.
        lblInfo.Text =
            "Sistema TELTAREL" & Environment.NewLine &
            "Copyright desde 2018" & Environment.NewLine &
            Environment.NewLine &
            "Version del sistema (app): " & VersionPos.VersionMostrada & "   (2026-10-18)" & Environment.NewLine &
            "Version de la base de datos: " & compat.VersionBD & Environment.NewLine &
            "Compatibilidad: " & msgCompat & Environment.NewLine &
            Environment.NewLine &
            "Empresa: " & nombre & Environment.NewLine &
            "Tipo de sistema: " & tipo & Environment.NewLine &
            "Estado: " & estado

        ' -------- Historial de versiones --------
        Dim lblHist As New Label()
        lblHist.Left = 35
        lblHist.Top = 255
        lblHist.Width = 440
        lblHist.Height = 20
        lblHist.Text = "Historial de versiones:"
        lblHist.Font = New System.Drawing.Font(Me.Font.FontFamily, Me.Font.Size, System.Drawing.FontStyle.Bold)

        Dim txtHist As New TextBox()
        txtHist.Left = 35
        txtHist.Top = 278
        txtHist.Width = 470
        txtHist.Height = 195
        txtHist.Multiline = True
        txtHist.ReadOnly = True
        txtHist.ScrollBars = ScrollBars.Vertical
        ' Entries are separated by two newlines, so a blank line appears between consecutive
        ' history entries.
        txtHist.Text = String.Join(Environment.NewLine & Environment.NewLine, VersionPos.Historial)

        ' -------- Accion extra: actualizacion --------
        Dim btnActualizar As New Button()
        btnActualizar.Text = "Buscar actualizaciones"
        btnActualizar.Left = 35
        btnActualizar.Top = 485
        btnActualizar.Width = 180
        btnActualizar.Height = 32
        ' The update check receives this form as its owner, so it can be shown over the about
        ' dialog.
        AddHandler btnActualizar.Click, Sub() ActualizacionDisponibleForm.RevisarAPeticion(Me)

        Dim btnCerrar As New Button()
        btnCerrar.Text = "Cerrar"
        btnCerrar.Left = 395
        btnCerrar.Top = 485
        btnCerrar.Width = 110
        btnCerrar.Height = 32
        AddHandler btnCerrar.Click, Sub() Me.Close()

        Me.Controls.AddRange(New Control() {lblInfo, lblHist, txtHist, btnActualizar, btnCerrar})
        ' Runs last, once all five controls are already in Me.Controls.
        TemaVisual.AplicarTema(Me)
    End Sub

End Class
