' Dialog that asks the server to fetch and adopt its signed licence for a contract serial. The
' serial box starts with the installation's stored serial. Clicking runs
' CopiasDeploy.ActivarServidor on a worker thread and shows the returned message in green or red.
' The button stays disabled until the attempt finishes, so attempts cannot overlap.
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Recablear la licencia firmada del contrato (cambio de equipo/takeover). El servidor
''' pide al portal la licencia ya firmada para este servidor: se adopta si cambio
''' (fechas/vigencia/modulos) y se reconfirma. El cambio de equipo consume el cupo de 2/año.
''' </summary>
Public Class ActivarServidorForm
    Inherits Form

    ''' <summary>
    ''' Typed letters are forced to upper case, so the serial is sent in upper case.
    ''' </summary>
    Private ReadOnly txtSerie As New TextBox With {.CharacterCasing = CharacterCasing.Upper}
    Private ReadOnly btnActivar As New Button With {.Text = "Activar", .BackColor = Color.FromArgb(0, 128, 80), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
    Private ReadOnly lblResultado As New Label

    Public Sub New()
        Text = "Activar servidor"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Width = 720
        Height = 320
        ' If the icon cannot be extracted, the error is ignored and the form keeps its default
        ' icon.
        Try : Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath) : Catch : End Try

        Controls.Add(New Label With {.Left = 20, .Top = 16, .Width = 660, .Height = 54, .ForeColor = Color.DimGray, .Text = "El servidor pide al portal la licencia de su contrato, firmada para este equipo, y la adopta si cambio (fechas, vigencia, modulos). Con la serie ya puesta, reconfirma. Un cambio de equipo cuenta como uno de los 2 por año que incluye el contrato."})
        UiHelpers.AgregarCampo(Me, "Serie del contrato", 20, 84, txtSerie, 260, 24, 130, Nothing)
        txtSerie.Text = IdentidadInstalacion.Leer().Serie

        btnActivar.SetBounds(20, 124, 200, 38)
        AddHandler btnActivar.Click, AddressOf Activar
        Controls.Add(btnActivar)
        AcceptButton = btnActivar

        lblResultado.SetBounds(20, 176, 660, 90)
        Controls.Add(lblResultado)
    End Sub

    ''' <summary>
    ''' Every exception is caught inside the handler, because an Async Sub returns no task through
    ''' which a caller could observe one.
    ''' </summary>
    Private Async Sub Activar(sender As Object, e As EventArgs)
        btnActivar.Enabled = False
        UseWaitCursor = True
        lblResultado.ForeColor = Color.DimGray
        lblResultado.Text = "Preguntando al portal..."
        Try
            Dim serie = txtSerie.Text.Trim()
            ' Task.Run keeps the portal call off the UI thread. The code after Await resumes on
            ' the UI thread, so the label is updated directly.
            Dim res = Await Task.Run(Function() CopiasDeploy.ActivarServidor(serie))
            ' Item1 is the success flag choosing the colour; Item2 is shown verbatim.
            lblResultado.ForeColor = If(res.Item1, Color.DarkGreen, Color.Firebrick)
            lblResultado.Text = res.Item2
        Catch ex As Exception
            lblResultado.ForeColor = Color.Firebrick
            ' GetBaseException reports the innermost cause rather than a wrapping exception.
            lblResultado.Text = "No se pudo: " & ex.GetBaseException().Message
        Finally
            UseWaitCursor = False
            btnActivar.Enabled = True
        End Try
    End Sub

End Class
