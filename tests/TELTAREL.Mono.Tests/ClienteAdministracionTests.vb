Imports System.Reflection
Imports System.Windows.Forms

' 002: the users, profiles, companies, WhatsApp, ticket-template and authorisation screens written
' for the Sistema menu, against the built server, logged in as the factory admin.
Public Class ClienteAdministracionTests
    Inherits ClienteContraServidor

    Public Sub New(s As ServidorDelPanel)
        MyBase.New(s)
        Assert.NotNull(TELTAREL.Sesion.Actual)
    End Sub

    Private Shared Sub Clic(f As Form, metodo As String)
        Llamar(f, metodo, Nothing, EventArgs.Empty)
    End Sub

    Private Shared Function Estado(f As Form) As String
        Return Campo(Of Label)(f, "lblEstado").Text
    End Function

    Private Shared Sub Elegir(cbo As ComboBox, texto As String)
        cbo.SelectedIndex = Enumerable.Range(0, cbo.Items.Count).First(Function(i) cbo.Items(i).ToString().Contains(texto))
    End Sub

    ' A profile without the profiles screen, given to a new user: the user's own login cannot open
    ' that screen (the server refuses it and the screen says why). Each form's mistake comes first.
    <Fact>
    Public Sub PerfilSinPermiso_SuUsuarioNoAbreLosPerfiles()
        Dim sufijo = Guid.NewGuid().ToString("N").Substring(0, 6).ToUpperInvariant()
        Using f As New TELTAREL.PerfilesForm()
            Campo(Of TextBox)(f, "txtCodigo").Text = "PRB" & sufijo
            Clic(f, "Guardar")
            Assert.Equal("El perfil necesita codigo y descripcion.", Estado(f))
            Campo(Of TextBox)(f, "txtDescripcion").Text = "Perfil de prueba " & sufijo
            Clic(f, "Guardar")
            Assert.Equal("Perfil guardado.", Estado(f))
        End Using
        Using f As New TELTAREL.UsuariosForm()
            Campo(Of TextBox)(f, "txtNombre").Text = "Usuario de prueba " & sufijo
            Campo(Of TextBox)(f, "txtUsuario").Text = "prb" & sufijo.ToLowerInvariant()
            Campo(Of TextBox)(f, "txtPassword").Text = "Clave2026x"
            Campo(Of TextBox)(f, "txtConfirmar").Text = "Clave2026y"
            Elegir(Campo(Of ComboBox)(f, "cboPerfil"), "PRB" & sufijo)
            Clic(f, "Guardar")
            Assert.Equal("La contrasena y su confirmacion no coinciden.", Estado(f))
            Campo(Of TextBox)(f, "txtConfirmar").Text = "Clave2026x"
            Clic(f, "Guardar")
            Assert.Equal("Usuario guardado.", Estado(f))
        End Using
        Dim campoToken = GetType(TELTAREL.ClienteApi).GetField("_token", BindingFlags.Static Or BindingFlags.NonPublic)
        Dim tokenAdmin = campoToken.GetValue(Nothing)
        Try
            TELTAREL.Sesion.Actual = TELTAREL.ClienteApi.Login("prb" & sufijo.ToLowerInvariant(), "Clave2026x", "")
            Assert.NotNull(TELTAREL.Sesion.Actual)
            Using f As New TELTAREL.PerfilesForm()
                Assert.Equal("No tienes permiso para administrar perfiles.", Estado(f))
            End Using
        Finally
            campoToken.SetValue(Nothing, tokenAdmin)
            TELTAREL.Sesion.Actual = sesion
        End Try
    End Sub

    ' Companies: one without a code is refused by the screen; with its code it is saved.
    <Fact>
    Public Sub Empresas_SinCodigoSeRechazaYConCodigoSeGuarda()
        Dim codigo = "E" & Guid.NewGuid().ToString("N").Substring(0, 5).ToUpperInvariant()
        Using f As New TELTAREL.EmpresasForm()
            Campo(Of TextBox)(f, "txtNombre").Text = "Empresa " & codigo
            Clic(f, "Guardar")
            Assert.Equal("La empresa necesita codigo y nombre.", Estado(f))
            Campo(Of TextBox)(f, "txtCodigo").Text = codigo
            Clic(f, "Guardar")
            Assert.Equal("Empresa guardada.", Estado(f))
        End Using
        Assert.Equal("Empresa " & codigo, CStr(servidor.Consultar("SELECT nombre FROM tes_empresas WHERE codigo = '" & codigo & "'")))
    End Sub

    ' WhatsApp templates: a variable without its place in the body is refused; fixed, it is saved.
    <Fact>
    Public Sub PlantillaWhatsApp_VariableSinLugarSeRechazaYCorregidaSeGuarda()
        Dim nombre = "Aviso de prueba " & Guid.NewGuid().ToString("N").Substring(0, 6)
        Using f As New TELTAREL.WhatsAppPlantillasForm()
            Campo(Of TextBox)(f, "txtNombre").Text = nombre
            Campo(Of TextBox)(f, "txtCuerpo").Text = "Hola {{1}}, tu pedido esta listo."
            Campo(Of TextBox)(f, "txtVariables").Text = "cliente, folio"
            Clic(f, "Guardar")
            Assert.Equal("El cuerpo no tiene el lugar {{2}} de la variable 'folio'.", Estado(f))
            Campo(Of TextBox)(f, "txtVariables").Text = "cliente"
            Clic(f, "Guardar")
            Assert.Equal("Plantilla guardada.", Estado(f))
        End Using
        Assert.Equal("Hola {{1}}, tu pedido esta listo.", CStr(servidor.Consultar("SELECT cuerpo FROM wha_plantillas WHERE nombre = '" & nombre & "'")))
    End Sub

    ' The last sale that the ticket and format previews are drawn with.
    Private Sub UnaVenta()
        servidor.Consultar("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, usuario_id, folio, fecha, total, estatus) " &
                           "SELECT MIN(t.id), (SELECT MIN(id) FROM sis_sucursales), (SELECT MIN(id) FROM sis_usuarios), 1, now(), 100, 'CERRADO' FROM ven_tipos_documento t WHERE t.genero = 'VENTA'")
    End Sub

    ' Printed formats: the factory letter-size sale format is listed and its preview is a PDF.
    <Fact>
    Public Sub FormatoImpreso_DeFabricaSeListaYSuVistaPreviaEsUnPdf()
        UnaVenta()
        Using f As New TELTAREL.FormatosImpresosForm()
            Dim lista = Campo(Of ListBox)(f, "lstFormatos")
            lista.SelectedIndex = Enumerable.Range(0, lista.Items.Count).First(Function(i) lista.Items(i).ToString().Contains("VENTA_CARTA"))
            Dim plantilla = Campo(Of System.Text.Json.Nodes.JsonObject)(f, "plantilla")
            Assert.Equal("VENTA_CARTA", plantilla("codigo").ToString())
            Dim pdf = TELTAREL.ClienteApi.VistaPreviaFormatoImpreso(plantilla.ToJsonString(), 0, Nothing, Nothing)
            Assert.Equal("%PDF", System.Text.Encoding.ASCII.GetString(pdf, 0, 4))
        End Using
    End Sub

    ' Ticket templates: a body edited in the editor shows in the simulation of the last sale before it
    ' is saved, and saving it keeps it on the server.
    <Fact>
    Public Sub PlantillaTicket_EditadaSeSimulaYSeGuarda()
        UnaVenta()
        Dim marca = "PRUEBA " & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpperInvariant()
        Using f As New TELTAREL.PlantillaTicketForm()
            f.Show()
            Application.DoEvents()
            Dim grid = Campo(Of DataGridView)(f, "grid")
            Assert.True(grid.Rows.Count > 0)
            grid.CurrentCell = grid.Rows(0).Cells("nombre")
            Application.DoEvents()
            Dim id = Campo(Of Integer)(f, "idActual")
            Dim tabs = Campo(Of TabControl)(f, "tabs")
            tabs.SelectedTab = Campo(Of TabPage)(f, "tabTexto")
            Dim cuerpo = Campo(Of TextBox)(f, "txtCuerpo")
            cuerpo.Text = marca & vbCrLf & cuerpo.Text
            Assert.Contains(marca, CStr(Llamar(f, "TextoSimulado")))
            Clic(f, "Guardar")
            Assert.StartsWith(marca, CStr(servidor.Consultar("SELECT cuerpo FROM sis_plantillas_ticket WHERE id = " & id)))
            f.Close()
        End Using
    End Sub

    ' Authorisation requests: a refusal without a reason is stopped by the screen; an approval gives
    ' the till its key.
    <Fact>
    Public Sub Solicitudes_RechazoSinMotivoSeDetieneYLaAprobacionDaClave()
        Dim sucursal = CInt(servidor.Consultar("SELECT MIN(id) FROM sis_sucursales"))
        Dim id = TELTAREL.ClienteApi.CrearSolicitudAutorizacion(sucursal, "CANCELAR_VENTA", "prueba de autorizacion", "", "", "", "", "")
        Assert.True(id > 0)
        Using f As New TELTAREL.SolicitudesAutorizacionForm()
            Campo(Of Timer)(f, "reloj").Stop()
            Dim grid = Campo(Of DataGridView)(f, "grid")
            Dim solicitudes = Campo(Of List(Of TELTAREL.SolicitudPendienteDTO))(f, "solicitudes")
            Dim i = solicitudes.FindIndex(Function(s) s.Id = id)
            Assert.True(i >= 0)
            grid.Rows(i).Selected = True
            Clic(f, "Rechazar")
            Assert.Equal("Escribe el motivo del rechazo: la cajera lo vera.", Estado(f))
            Clic(f, "Aprobar")
            Assert.StartsWith("Aprobada.", Estado(f))
        End Using
        Assert.Equal("APROBADA", CStr(servidor.Consultar("SELECT estado FROM sis_solicitudes_autorizacion WHERE id = " & id)))
    End Sub

    ' Replication: a remote site without its name is refused by the screen; registered, its token is
    ' shown once and the central keeps the site with its folio block.
    <Fact>
    Public Sub SitioRemoto_SinNombreSeRechazaYRegistradoDaSuToken()
        Dim codigo = "S" & Guid.NewGuid().ToString("N").Substring(0, 5).ToUpperInvariant()
        Using f As New TELTAREL.AltaSitioRemotoForm(7)
            Campo(Of TextBox)(f, "txtCodigo").Text = codigo
            Clic(f, "Registrar")
            Assert.Equal("El sitio necesita codigo y nombre.", Estado(f))
            Campo(Of TextBox)(f, "txtNombre").Text = "Sitio " & codigo
            Clic(f, "Registrar")
            Assert.Equal("Sitio registrado. Copia el token: es la unica vez que se ve.", Estado(f))
            Assert.Equal(f.TokenEmitido, Campo(Of TextBox)(f, "txtToken").Text)
            Assert.False(String.IsNullOrEmpty(f.TokenEmitido))
        End Using
        Assert.Equal(7, CInt(servidor.Consultar("SELECT bloque_id FROM sync_sitios WHERE codigo = '" & codigo & "'")))
    End Sub

    ' Runs the action answering each message box with its last button; returns what the boxes said.
    Private Shared Function ConAvisosCerrados(accion As Action) As List(Of String)
        Dim avisos As New List(Of String)
        Using reloj As New Timer With {.Interval = 200}
            AddHandler reloj.Tick, Sub()
                                       For Each cuadro In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.GetType().Name = "MessageBoxForm" AndAlso x.Visible).ToList()
                                           avisos.Add(String.Join(" ", cuadro.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic).
                                               Where(Function(c) c.FieldType Is GetType(String)).Select(Function(c) CStr(c.GetValue(cuadro)))))
                                           cuadro.Controls.OfType(Of Button)().Last().PerformClick()
                                       Next
                                   End Sub
            reloj.Start()
            accion()
        End Using
        Return avisos
    End Function

    ' Password: a new one that does not match its repetition is stopped by the screen; matching, the
    ' server stores it.
    <Fact>
    Public Sub Contrasena_SinCoincidirSeDetieneYCoincidiendoSeCambia()
        Dim antes = CStr(servidor.Consultar("SELECT password_hash FROM sis_usuarios WHERE usuario = 'admin'"))
        Using f As New TELTAREL.CambiarPasswordForm()
            Campo(Of TextBox)(f, "txtActual").Text = "TeltaRel2026"
            Campo(Of TextBox)(f, "txtNueva").Text = "TeltaRel2027x"
            Campo(Of TextBox)(f, "txtRepetir").Text = "TeltaRel2027"
            Clic(f, "CambiarClick")
            Assert.Equal("La contraseña nueva y su repetición no coinciden.", Campo(Of Label)(f, "lblError").Text)
            Campo(Of TextBox)(f, "txtRepetir").Text = "TeltaRel2027x"
            Dim avisos = ConAvisosCerrados(Sub() Clic(f, "CambiarClick"))
            Assert.Contains(avisos, Function(a) a.Contains("Tu contraseña se cambió"))
        End Using
        Assert.NotEqual(antes, CStr(servidor.Consultar("SELECT password_hash FROM sis_usuarios WHERE usuario = 'admin'")))
    End Sub

    ' Reports: one without a code is refused with the server's reason; designed with its SQL and
    ' saved, it runs in the viewer.
    <Fact>
    Public Sub Reporte_SinCodigoSeRechazaYDisenadoSeCorre()
        Dim codigo = "PRB_" & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpperInvariant()
        Using f As New TELTAREL.DisenadorReportesForm()
            Llamar(f, "NuevoReporte")
            Campo(Of TextBox)(f, "txtNombre").Text = "Empresa activa " & codigo
            Campo(Of TextBox)(f, "txtSql").Text = "SELECT nombre FROM tes_empresas WHERE id = @empresa_id"
            Assert.Contains(ConAvisosCerrados(Sub() Llamar(f, "GuardarReporte")), Function(a) a.Contains("El reporte necesita un codigo."))
            Campo(Of TextBox)(f, "txtCodigo").Text = codigo
            Assert.Contains(ConAvisosCerrados(Sub() Llamar(f, "GuardarReporte")), Function(a) a.Contains("Reporte guardado."))
        End Using
        Dim reporte = TELTAREL.ClienteApi.ObtenerReportesTodos().Single(Function(r) r.Codigo = codigo)
        Using v As New TELTAREL.VisorReporteForm(reporte)
            Assert.Equal(1, Campo(Of System.Data.DataTable)(v, "tablaBase").Rows.Count)
        End Using
    End Sub
End Class
