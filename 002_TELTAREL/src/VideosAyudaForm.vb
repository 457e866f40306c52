' Lists help videos fetched from ClienteApi.VideosAyuda, grouped by module, and lets the user open
' the PC or mobile link or copy the mobile link. Loading happens on Shown. Each row keeps its
' VideoAyudaDTO in Tag, and Elegido reads the DTO back for every button. The action buttons stay
' disabled until a row is selected. A centered label over the list replaces it when loading fails
' or no videos come back.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Diagnostics
Imports TELTAREL.Core.Templates.POS

Public Class VideosAyudaForm
    Inherits Form

    Private ReadOnly lista As New ListView With {
        .View = View.Details,
        .FullRowSelect = True,
        .MultiSelect = False,
        .HideSelection = False
    }

    Private ReadOnly btnPc As New Button With {.Text = "Ver video", .Width = 160, .Height = 44, .Enabled = False}
    Private ReadOnly btnCelular As New Button With {.Text = "Version celular", .Width = 160, .Height = 44, .Enabled = False}
    Private ReadOnly btnCopiar As New Button With {.Text = "Copiar liga", .Width = 140, .Height = 44, .Enabled = False}
    ''' <summary>
    ''' Covers exactly the list's bounds and anchors. It shows the error or empty message in place
    ''' of the list.
    ''' </summary>
    Private ReadOnly lblVacio As New Label With {.AutoSize = False, .Visible = False, .TextAlign = ContentAlignment.MiddleCenter}

    Public Sub New()
        Me.Text = "Videos tutoriales"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(900, 520)
        Me.MinimumSize = New Size(640, 360)
        Me.Font = New Font("Segoe UI", 11)

        lista.SetBounds(12, 12, 876, 436)
        lista.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        lista.Columns.Add("Proceso", 560)
        lista.Columns.Add("Grabado", 150)
        lista.Columns.Add("Version", 120)
        Me.Controls.Add(lista)

        lblVacio.SetBounds(12, 12, 876, 436)
        lblVacio.Anchor = lista.Anchor
        Me.Controls.Add(lblVacio)
        ' The label is added after the list, so it must be brought to the front to be drawn over
        ' the list when visible.
        lblVacio.BringToFront()

        Dim y As Integer = 460
        btnPc.Location = New Point(12, y)
        btnCelular.Location = New Point(180, y)
        btnCopiar.Location = New Point(348, y)
        For Each b In New Button() {btnPc, btnCelular, btnCopiar}
            b.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
            Me.Controls.Add(b)
        Next

        AddHandler lista.SelectedIndexChanged,
            Sub()
                Dim v As Boolean = lista.SelectedItems.Count > 0
                btnPc.Enabled = v
                btnCelular.Enabled = v
                btnCopiar.Enabled = v
            End Sub
        ' Double-click or Enter on a row opens the PC link, the same as btnPc.
        AddHandler lista.ItemActivate,
            Sub()
                Abrir(False)
            End Sub
        AddHandler btnPc.Click,
            Sub()
                Abrir(False)
            End Sub
        AddHandler btnCelular.Click,
            Sub()
                Abrir(True)
            End Sub
        AddHandler btnCopiar.Click,
            Sub()
                Dim v As VideoAyudaDTO = Elegido()
                If v IsNot Nothing Then
                    Clipboard.SetText(v.UrlCelular)
                    ' The caption is never reset, so it stays "Liga copiada" for the rest of the
                    ' form's life.
                    btnCopiar.Text = "Liga copiada"
                End If
            End Sub

        TemaVisual.AplicarTema(Me)
        ' The list is fetched only once the window is on screen, so a slow or failing call doesn't
        ' keep the form from appearing.
        AddHandler Me.Shown,
            Sub()
                Cargar()
            End Sub
    End Sub

    Private Sub Cargar()
        ' Items and groups are cleared first, so a repeated load cannot duplicate rows or groups.
        lista.Items.Clear()
        lista.Groups.Clear()

        Dim videos As List(Of VideoAyudaDTO)
        Try
            videos = ClienteApi.VideosAyuda()
        Catch ex As Exception
            lblVacio.Text = "No se pudo leer la lista de videos: " & ex.Message
            lblVacio.Visible = True
            Return
        End Try

        ' Groups are sorted by module name. Rows within a group keep the order the API returned
        ' them in.
        For Each grupo In videos.GroupBy(Function(v) v.Modulo).OrderBy(Function(g) g.Key)
            Dim grp As New ListViewGroup(grupo.Key, grupo.Key)
            lista.Groups.Add(grp)

            For Each v In grupo
                ' The recording date column is blank when Fecha has no value.
                Dim fila As New ListViewItem({v.Proceso, If(v.Fecha.HasValue, v.Fecha.Value.ToString(FormatoPos.FormatoFecha), ""), v.Version}, grp)
                fila.Tag = v
                lista.Items.Add(fila)
            Next
        Next

        lblVacio.Text = "Todavia no hay videos de lo que tienes permitido usar."
        ' The empty-list text is set on every successful load, but the label only shows when zero
        ' videos came back.
        lblVacio.Visible = (videos.Count = 0)
    End Sub

    Private Function Elegido() As VideoAyudaDTO
        ' Returns Nothing when no row is selected or the row's Tag is not a VideoAyudaDTO, and
        ' callers then do nothing.
        Return TryCast(If(lista.SelectedItems.Count > 0, lista.SelectedItems(0).Tag, Nothing), VideoAyudaDTO)
    End Function

    Private Sub Abrir(celular As Boolean)
        Dim v As VideoAyudaDTO = Elegido()
        If v Is Nothing Then Exit Sub
        Try
            ' UseShellExecute hands the URL to the shell, which opens it in the default browser.
            Process.Start(New ProcessStartInfo(If(celular, v.UrlCelular, v.UrlPc)) With {.UseShellExecute = True})
        Catch ex As Exception
            ' The failing URL is included in the message so the user can still open it by hand.
            MessageBox.Show("No se pudo abrir el navegador: " & ex.Message & Environment.NewLine & If(celular, v.UrlCelular, v.UrlPc), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
