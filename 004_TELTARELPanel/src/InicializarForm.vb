''' <summary>
''' Resets one company of the configured database to its fresh-install state through the local
''' service. The constructor reads the connection data once and lists that database's companies in
''' the combo. It keeps the button's enabled state and caption in step with the selection.
''' Inicializar checks the master key, then works in the background: it reads the company's
''' identity, posts the reset with that schema, and writes the identity back. On success it closes
''' with OK; on failure it shows the innermost error and allows a retry.
''' </summary>
Public Class InicializarForm
    Inherits Form

    Private Class Empresa
        Public Property Esquema As String
        Public Property Nombre As String
        Public Overrides Function ToString() As String
            ' The schema is shown in parentheses only when it is non-empty, so Nombre "Centro"
            ' with Esquema "emp2" reads "Centro   (emp2)", and the placeholder entry shows only
            ' its name.
            Return If(Esquema = "", Nombre, Nombre & "   (" & Esquema & ")")
        End Function
    End Class

    Private ReadOnly cboEmpresa As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtClave As New TextBox() With {.UseSystemPasswordChar = True}
    Private ReadOnly btnInicializar As New Button()
    Private ReadOnly lblEstado As New Label()
    ''' <summary>
    ''' Read once in the constructor and used both to list companies and to read and restore the
    ''' identity around the reset.
    ''' </summary>
    Private ReadOnly _conexion As ServicioRp.DatosConexion

    Public Sub New()
        AddHandler Shown, Sub() OjoContrasena.Aplicar(Me)
        Text = "Inicializar empresa"
        StartPosition = FormStartPosition.CenterScreen
        FormBorderStyle = FormBorderStyle.FixedDialog : MaximizeBox = False : MinimizeBox = False
        Width = 700 : Height = 330

        _conexion = ServicioRp.LeerConexion()

        Controls.Add(New Label() With {.Left = 20, .Top = 14, .Width = 650, .Height = 80, .ForeColor = Color.Firebrick,
            .Text = "BORRA los datos de la empresa elegida: articulos, clientes, " &
                "proveedores, documentos, existencias y saldos. Queda como recien " &
                "instalada (una sucursal, un almacen y una caja genericos, y los " &
                "usuarios de fabrica); conserva su nombre, RFC, regimen y CP, y el " &
                "logo se vuelve a cargar. Las demas empresas de la base no se tocan. " &
                "No se puede deshacer: si hay algo que conservar, respalda antes."})

        UiHelpers.AgregarCampo(Me, "Base de datos", 20, 100, New TextBox() With {.Text = _conexion.BaseDatos & "  en  " & _conexion.Host, .ReadOnly = True}, 420, 24, 110, Nothing)
        UiHelpers.AgregarCampo(Me, "Empresa", 20, 136, cboEmpresa, 420, 24, 110, Nothing)
        UiHelpers.AgregarCampo(Me, "Clave maestra", 20, 172, txtClave, 200, 24, 110, Nothing)

        btnInicializar.SetBounds(20, 214, 400, 40) : btnInicializar.Font = New Font(Font, FontStyle.Bold) : btnInicializar.ForeColor = Color.Firebrick
        AddHandler btnInicializar.Click, AddressOf Inicializar
        Controls.Add(btnInicializar)
        lblEstado.SetBounds(20, 262, 650, 24) : Controls.Add(lblEstado)

        Dim empresas = Implementacion.EmpresasDeLaBase(_conexion, _conexion.BaseDatos)
        If empresas.Count = 0 Then
            ' With an empty schema, PanelApi sends no schema header, so the service resets its own
            ' company, and no identity is read or restored.
            cboEmpresa.Items.Add(New Empresa With {.Esquema = "", .Nombre = "(la empresa del servicio)"})
        Else
            For Each e In empresas : cboEmpresa.Items.Add(New Empresa With {.Esquema = e.Item1, .Nombre = e.Item2}) : Next
        End If
        ' Only a single choice is preselected; with several, the button stays disabled until the
        ' user picks one.
        If cboEmpresa.Items.Count = 1 Then cboEmpresa.SelectedIndex = 0
        AddHandler cboEmpresa.SelectedIndexChanged, Sub() PintarBoton()
        PintarBoton()
    End Sub

    Private Sub PintarBoton()
        Dim sel = TryCast(cboEmpresa.SelectedItem, Empresa)
        btnInicializar.Enabled = sel IsNot Nothing
        btnInicializar.Text = If(sel Is Nothing, "Elige la empresa", "Inicializar " & sel.Nombre)
    End Sub

    Private Async Sub Inicializar(sender As Object, ev As EventArgs)
        Dim sel = TryCast(cboEmpresa.SelectedItem, Empresa)
        If sel Is Nothing Then Return
        If txtClave.Text = "" Then
            lblEstado.ForeColor = Color.Firebrick : lblEstado.Text = "Falta la clave maestra." : Return
        End If
        btnInicializar.Enabled = False : lblEstado.ForeColor = Color.Black : lblEstado.Text = "Inicializando " & sel.Nombre & "..."
        ' The key is copied on the UI thread because the background lambda below must not read the
        ' text box.
        Dim clave = txtClave.Text
        Dim reloj = Stopwatch.StartNew()
        Try
            Await Task.Run(Sub()
                               ' The identity must be read before the post, because the reset
                               ' erases the company's data.
                               Dim identidad = If(sel.Esquema = "", Nothing, Implementacion.LeerIdentidad(_conexion, _conexion.BaseDatos, sel.Esquema))
                               Dim api As New PanelApi(ServicioRp.PuertoHttp(), sel.Esquema, 0)
                               api.Postear(Of Object)("/api/admin/inicializar-sistema", New With {.ClaveMaestra = clave})
                               ' The identity is written back only when it had a non-empty
                               ' RazonSocial; otherwise the reset leaves the company's generic
                               ' values.
                               If identidad IsNot Nothing AndAlso identidad.RazonSocial <> "" Then Implementacion.FijarIdentidad(_conexion, _conexion.BaseDatos, identidad)
                           End Sub)
            MessageBox.Show($"{sel.Nombre} quedo inicializada en {Implementacion.Tiempo(reloj.Elapsed)}." & Environment.NewLine & "Siguiente paso: Implementacion > Importar.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            DialogResult = DialogResult.OK : Close()
        Catch ex As Exception
            ' GetBaseException unwraps any wrapping exception to the real cause, and re-enabling
            ' the button lets the user retry with the same key.
            lblEstado.ForeColor = Color.Firebrick : lblEstado.Text = ex.GetBaseException().Message : btnInicializar.Enabled = True
        End Try
    End Sub

End Class
