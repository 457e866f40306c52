''' <summary>
''' Las terminales (equipos con el cliente) que conoce el servidor: equipo, usuario, ip, version instalada
''' y si esta al dia contra la del servidor, con la primera y ultima vez que se conectaron
''' (GET /api/sistema/terminales).
''' </summary>
Public Class TerminalesForm
    Inherits Form

    ''' <summary>
    ''' Read-only, with no blank new-row placeholder and whole-row selection, so its rows only ever
    ''' come from what Cargar binds.
    ''' </summary>
    Private ReadOnly grid As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect}
    Private ReadOnly lblEstado As New Label

    Public Sub New()
        Text = "Terminales"
        Width = 1100
        Height = 560
        StartPosition = FormStartPosition.CenterScreen

        Dim btnActualizar As New Button With {.Text = "Actualizar", .Left = 20, .Top = 12, .Width = 110, .Height = 28}
        lblEstado.SetBounds(150, 16, 920, 24)
        grid.SetBounds(20, 50, 1050, 460)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.AddRange({btnActualizar, lblEstado, grid})
        ' Actualizar runs the same Cargar as OnLoad, and each call replaces the whole DataSource
        ' with a fresh list.
        AddHandler btnActualizar.Click, Sub() Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' The base OnLoad runs first so any Load handlers fire before the first server request.
        Cargar()
    End Sub

    Private Sub Cargar()
        Try
            Dim r = ClienteApi.ObtenerTerminalesSistema()
            ' The anonymous type's property names become the column headers. The dates are bound
            ' as already formatted text, so those columns order as strings, not as dates. A
            ' terminal with no CambioVersionEn gets an empty CambioDeVersion.
            grid.DataSource = r.Terminales.Select(Function(t) New With {t.Terminal, t.Equipo, t.Usuario, t.Ip, t.Version, t.Estado, t.VersionAnterior,
                .CambioDeVersion = If(t.CambioVersionEn.HasValue, t.CambioVersionEn.Value.ToString("dd/MM/yyyy HH:mm"), ""),
                .PrimeraVez = t.PrimeraVez.ToString("dd/MM/yyyy HH:mm"), .UltimaVez = t.UltimaVez.ToString("dd/MM/yyyy HH:mm")}).ToList()
            ' The label is black when UltimoError is null or empty and Firebrick otherwise. Only
            ' in that second case is ". Ultimo error: ..." appended after the count and the server
            ' version.
            lblEstado.ForeColor = If(String.IsNullOrEmpty(r.UltimoError), Color.Black, Color.Firebrick)
            lblEstado.Text = $"{r.Terminales.Count} terminales; version del servidor {r.VersionServidor}" &
                If(String.IsNullOrEmpty(r.UltimoError), "", ". Ultimo error: " & r.UltimoError)
        Catch ex As Exception
            ' On any exception the grid keeps whatever it showed before, and only the label
            ' changes to the error text.
            lblEstado.ForeColor = Color.Firebrick
            lblEstado.Text = ex.Message
        End Try
    End Sub
End Class
