' Builds a dialog that shows the connection details a development machine needs to read this
' installation's database through a read-only role, and lets the user generate that role's
' password. The constructor fills server, port, database and user before the form opens. The
' password box stays empty until the button runs CopiasDeploy.CrearUsuarioLectura on a background
' thread and writes back its password and message.
Partial Public Class UsuarioLecturaForm

    Public Sub New()
        Text = "Usuario de solo lectura para copias"
        StartPosition = FormStartPosition.CenterParent
        Width = 820
        Height = 430
        MinimumSize = New Size(700, 400)
        ' If the icon cannot be extracted, the error is swallowed and the form opens with the
        ' default icon instead of failing.
        Try
            Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        Catch
        End Try

        Dim conexion = ServicioRp.LeerConexion()

        Dim lblTitulo As New Label With {.Left = 16, .Top = 12, .Width = 770, .Height = 70, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right, .Text = "Es el usuario con el que una maquina de DESARROLLO trae una copia de este deploy (Implementacion > Copias > Traer de un deploy): lee todas las tablas de esta instalacion y PostgreSQL le niega cualquier escritura. La contrasena se muestra UNA vez: copiala a la agenda del Panel de desarrollo. Renovarla deja sin efecto la anterior."}
        Controls.Add(lblTitulo)

        Dim group As New GroupBox With {.Text = "Datos para la agenda de desarrollo", .Left = 16, .Top = 88, .Width = 770, .Height = 210, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(group)
        ' The server is the LAN address from ServicioRp.IpDeLaLan, not a value from the stored
        ' connection read above.
        txtServidor.Text = ServicioRp.IpDeLaLan()
        ' Falls back to PostgreSQL's default port 5432 when the stored port is empty or only
        ' whitespace.
        txtPuerto.Text = If(String.IsNullOrWhiteSpace(conexion.PuertoBd), "5432", conexion.PuertoBd)
        txtBase.Text = conexion.BaseDatos
        txtUsuario.Text = CopiasDeploy.RolLectura
        UiHelpers.AgregarCampo(group, "Servidor", 15, 28, txtServidor, 220, 24, 90, Nothing)
        UiHelpers.AgregarCampo(group, "Puerto", 400, 28, txtPuerto, 80, 24, 60, Nothing)
        UiHelpers.AgregarCampo(group, "Base de datos", 15, 64, txtBase, 220, 24, 90, Nothing)
        UiHelpers.AgregarCampo(group, "Usuario", 15, 100, txtUsuario, 220, 24, 90, Nothing)
        UiHelpers.AgregarCampo(group, "Contrasena", 15, 136, txtPassword, 420, 24, 90, Nothing)

        lblNota.SetBounds(15, 172, 740, 32)
        lblNota.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        group.Controls.Add(lblNota)

        btnCrear.SetBounds(16, 310, 280, 34)
        AddHandler btnCrear.Click, AddressOf Crear
        Controls.Add(btnCrear)
    End Sub

    Private Async Sub Crear(sender As Object, e As EventArgs)
        ' The button stays disabled while the call runs, so a second concurrent request cannot
        ' start; Finally re-enables it after success or failure.
        btnCrear.Enabled = False
        UseWaitCursor = True
        Try
            ' The work runs on a thread-pool thread so the UI stays responsive, and the await
            ' resumes on the UI thread, so the controls can be updated afterwards. Item1 fills the
            ' password box and Item2 becomes the status note.
            Dim resultado = Await Task.Run(Function() CopiasDeploy.CrearUsuarioLectura())
            txtPassword.Text = resultado.Item1
            lblNota.ForeColor = Color.DarkGreen
            lblNota.Text = resultado.Item2
        Catch ex As Exception
            lblNota.ForeColor = Color.Firebrick
            ' GetBaseException reports the innermost cause under any wrapping exceptions.
            lblNota.Text = "No se pudo: " & ex.GetBaseException().Message
        Finally
            UseWaitCursor = False
            btnCrear.Enabled = True
        End Try
    End Sub

    Private Sub FormularioMostrado() Handles MyBase.Shown
        ' This runs on Shown, after the constructor has added every control to the form.
        OjoContrasena.Aplicar(Me)
    End Sub

End Class
