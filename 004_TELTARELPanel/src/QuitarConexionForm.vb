''' <summary>
''' Dialog that removes a saved connection, either only from the saved list or together with its
''' database on the server. Once shown, it asks CopiasDeploy in the background whether the database
''' may be dropped. Only if that check allows it does the dialog reveal the master-password field
''' and the delete button. The Cambio flag tells the caller whether either removal went through.
''' </summary>
Public Class QuitarConexionForm

    ''' <summary>
    ''' The saved connection this dialog works on, fixed in the constructor.
    ''' </summary>
    Private ReadOnly _c As ConexionesGuardadas.ConexionGuardada
    Private _lblClave As Control
    ''' <summary>
    ''' True only after a successful removal, so the caller knows to refresh. It stays False if the
    ''' dialog is simply closed.
    ''' </summary>
    Public Property Cambio As Boolean

    Public Sub New(ByVal c As ConexionesGuardadas.ConexionGuardada)
        _c = c
        Me.Text = "Quitar conexion guardada"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Width = 720
        Me.Height = 340
        Try
            ' Uses the executable's own icon, and any failure leaves the default icon in place.
            Me.Icon = System.Drawing.Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        Catch
        End Try

        Me.Controls.Add(New Label With {.Left = 20, .Top = 16, .Width = 660, .Height = 40,
            .Font = New Font(Me.Font, FontStyle.Bold),
            .Text = String.Format("{0}  —  base {1} en {2}", c.Nombre, c.BaseDatos, c.Host)})

        btnSoloAgenda.SetBounds(20, 62, 420, 34)
        AddHandler btnSoloAgenda.Click, AddressOf SoloAgenda
        Me.Controls.Add(btnSoloAgenda)

        Dim cajaBase As New GroupBox With {.Text = "Tambien borrar su base de datos",
            .Left = 20, .Top = 110, .Width = 660, .Height = 150}
        Me.Controls.Add(cajaBase)
        lblBase.SetBounds(15, 24, 630, 36)
        lblBase.Text = "Revisando la base..."
        cajaBase.Controls.Add(lblBase)
        ' The returned caption control is kept so Revisar can reveal it together with the password
        ' box.
        _lblClave = UiHelpers.AgregarCampo(cajaBase, "Clave maestra", 15, 66, txtClave, 200, 24, 110, Nothing)
        _lblClave.Visible = False
        btnConBase.SetBounds(15, 102, 630, 36)
        AddHandler btnConBase.Click, AddressOf ConBase
        cajaBase.Controls.Add(btnConBase)

        lblEstado.SetBounds(20, 268, 660, 24)
        Me.Controls.Add(lblEstado)

        ' The check starts after the form is displayed, so the window appears at once while the
        ' server is queried.
        AddHandler Me.Shown, Async Sub(s, e) Await Revisar()
    End Sub

    Private Sub SoloAgenda(ByVal sender As Object, ByVal e As EventArgs)
        ' Removes the entry by name from the saved list only. The database itself is untouched.
        ConexionesGuardadas.Eliminar(_c.Nombre)
        Cambio = True
        Me.Close()
    End Sub

    Private Sub AplicarOjo() Handles Me.Shown
        OjoContrasena.Aplicar(Me)
    End Sub

    Private Async Function Revisar() As Task
        Try
            ' The tuple's Item1 says whether deletion is allowed, Item2 gives the reason when it
            ' is not, and Item3 is shown beside the database name. After the Await, the labels are
            ' updated back on the UI thread.
            Dim r = Await Task.Run(Function() CopiasDeploy.RevisarBorrado(_c))
            If r.Item1 Then
                lblBase.Text = String.Format("Borra la base {0} ({1}) de este servidor, con todas sus empresas y datos. No se puede deshacer.", _c.BaseDatos, r.Item3)
                lblBase.ForeColor = Color.Firebrick
                btnConBase.Text = String.Format("Quitar y BORRAR la base {0} ({1})", _c.BaseDatos, r.Item3)
                btnConBase.Visible = True
                txtClave.Visible = True
                _lblClave.Visible = True
                txtClave.Focus()
            Else
                lblBase.Text = "No se puede borrar desde aqui: " & r.Item2 & "."
            End If
        Catch ex As Exception
            ' GetBaseException shows the innermost cause rather than a wrapping exception.
            lblBase.Text = "No se pudo revisar la base: " & ex.GetBaseException().Message
        End Try
    End Function

    Private Async Sub ConBase(ByVal sender As Object, ByVal e As EventArgs)
        ' An empty master password is rejected here, before any server call.
        If txtClave.Text = "" Then
            lblEstado.ForeColor = Color.Firebrick
            lblEstado.Text = "Falta la clave maestra."
            Return
        End If
        ' Both buttons are disabled so a second click cannot start another deletion or drop the
        ' entry mid-operation.
        btnConBase.Enabled = False
        btnSoloAgenda.Enabled = False
        Me.UseWaitCursor = True
        lblEstado.ForeColor = Color.DimGray
        lblEstado.Text = "Borrando " & _c.BaseDatos & "..."
        ' The text is read on the UI thread, so the background lambda uses this copy instead of
        ' touching the control.
        Dim clave As String = txtClave.Text
        Try
            Dim mensaje = Await Task.Run(Function() CopiasDeploy.BorrarBaseDeConexion(_c, clave))
            Cambio = True
            MessageBox.Show(mensaje, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Me.Close()
        Catch ex As Exception
            lblEstado.ForeColor = Color.Firebrick
            lblEstado.Text = ex.GetBaseException().Message
            ' On failure the dialog stays open with its buttons re-enabled, so the password can be
            ' corrected and the deletion retried.
            btnConBase.Enabled = True
            btnSoloAgenda.Enabled = True
        Finally
            ' The wait cursor is cleared on both the success and the failure path.
            Me.UseWaitCursor = False
        End Try
    End Sub
End Class
