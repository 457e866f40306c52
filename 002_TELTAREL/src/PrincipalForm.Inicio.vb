Imports TELTAREL.Offline

''' <summary>
''' Lo que arma la ventana principal alrededor del menu: la barra de accesos con el selector de
''' escritorio, la barra de estado, el boton de WhatsApp y lo que corre al cargar, al mostrarse y
''' al cerrarse.
''' </summary>
Partial Public Class PrincipalForm

    ''' <summary>La barra de accesos: el selector de escritorio y los accesos del escritorio actual.</summary>
    Private Sub ConstruirBarraAccesos()
        barraAccesos.Dock = DockStyle.Top
        barraAccesos.GripStyle = ToolStripGripStyle.Hidden
        barraAccesos.ImageScalingSize = New Size(26, 26)
        barraAccesos.BackColor = TemaVisual.Secundario
        selectorEscritorio.ForeColor = Color.White
        Try
            accesosUsuario = ClienteApi.ObtenerAccesosUsuario()
        Catch
            accesosUsuario = New List(Of AccesosUsuarioDTO)
        End Try
        ' Esta terminal abre en el escritorio con que se quedo la ultima vez.
        Try
            escritorioActual = ConfigCliente.Leer("Escritorio")
        Catch
            escritorioActual = ""
        End Try
        AplicarEscritorio(escritorioActual, False)
    End Sub

    ''' <summary>Pone el escritorio y rehace los accesos de la barra; guardar lo recuerda en cliente.json.</summary>
    Private Sub AplicarEscritorio(codigo As String, guardar As Boolean)
        escritorioActual = If(codigo, "")
        barraAccesos.Items.Clear()
        selectorEscritorio.DropDownItems.Clear()
        Dim todos As New ToolStripMenuItem("Todo el sistema") With {.Checked = escritorioActual = ""}
        AddHandler todos.Click, Sub() AplicarEscritorio("", True)
        selectorEscritorio.DropDownItems.Add(todos)
        Dim nombre = "Todo el sistema"
        For Each esc In AccesosBarra.Escritorios(AccesosBarra.Preferencia(accesosUsuario, "__escritorios__").Orden)
            Dim codigoEsc = esc.Codigo
            Dim item As New ToolStripMenuItem(esc.Nombre) With {.ToolTipText = esc.Descripcion,
                .Checked = String.Equals(codigoEsc, escritorioActual, StringComparison.OrdinalIgnoreCase)}
            AddHandler item.Click, Sub() AplicarEscritorio(codigoEsc, True)
            selectorEscritorio.DropDownItems.Add(item)
            If item.Checked Then nombre = esc.Nombre
        Next
        selectorEscritorio.Text = nombre
        barraAccesos.Items.Add(selectorEscritorio)
        barraAccesos.Items.Add(New ToolStripSeparator())
        For Each acceso In AccesosBarra.Listar(escritorioActual, AccesosBarra.Preferencia(accesosUsuario, escritorioActual))
            Dim llave = acceso.Item1
            barraAccesos.Items.Add(CrearAcceso(acceso.Item2, Sub() MenuCatalogo.Buscar(llave)?.Destino?.PerformClick()))
        Next
        If botonWhatsApp.Visible Then barraAccesos.Items.Add(botonWhatsApp)
        If guardar Then
            Try
                ConfigCliente.Guardar("Escritorio", escritorioActual)
            Catch
                ' Sin permiso de escritura el escritorio vale mientras dure la sesion.
            End Try
        End If
    End Sub

    ''' <summary>El acomodo de la barra; al cerrarse pide RefrescarBarraAccesos.</summary>
    Private Sub ElegirAccesosBarra()
        AbrirAcomodoBarra()
    End Sub

    Private Sub AbrirAcomodoBarra()
        Using f As New AccesosBarraForm()
            f.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>Al cerrarse el acomodo (AccesosBarraForm) se releen las preferencias y se rehace la barra.</summary>
    Friend Sub RefrescarBarraAccesos()
        Try
            accesosUsuario = ClienteApi.ObtenerAccesosUsuario()
        Catch
        End Try
        AplicarEscritorio(escritorioActual, False)
    End Sub

    ''' <summary>La barra de estado: version, usuario, empresa, instalacion, licencia, respaldo y el aviso sin servidor.</summary>
    Private Sub ConstruirBarraEstado()
        lblVersion.Text = "v" & VersionPos.VersionApp
        lblUsuarioEstado.Text = Sesion.NombreUsuarioActual &
            If(Sesion.Actual.SucursalPrincipalNombre <> "", "  ·  " & Sesion.Actual.SucursalPrincipalNombre, "")
        lblEmpresaEstado.Text = Sesion.Actual.EmpresaActivaNombre
        lblInstalacion.Text = If(Sesion.Actual.InstalacionEsquema <> "", Sesion.Actual.InstalacionEsquema, Sesion.Actual.EsquemaEmpresa)
        barraEstado.Items.AddRange(New ToolStripItem() {lblUsuarioEstado, lblEmpresaEstado, lblInstalacion, lblLicencia, lblRespaldo, lblSinServidor, lblVersion})
        AvisoSinServidor.Vincular(Me, lblSinServidor)
    End Sub

    Private Sub RefrescarLicencia()
        Try
            Dim info = ClienteApi.ObtenerAboutInfo()
            lblLicencia.Text = If(info Is Nothing, "", "Licencia: " & info.VersionLicencia & " · " & info.EstadoLicencia)
        Catch
            lblLicencia.Text = ""
        End Try
    End Sub

    Private Sub RefrescarAvisoRespaldo()
        Try
            Dim aviso = ClienteApi.ObtenerAvisoRespaldoDiario()
            lblRespaldo.Text = If(aviso IsNot Nothing AndAlso aviso.Mostrar, aviso.Titulo, "")
            lblRespaldo.ForeColor = If(aviso IsNot Nothing AndAlso Not aviso.Exito, TemaVisual.Peligro, TemaVisual.TextoPrincipal)
        Catch
            lblRespaldo.Text = ""
        End Try
    End Sub

    ''' <summary>El boton de conversaciones de WhatsApp, solo con el modulo configurado y el permiso.</summary>
    Private Sub PrepararWhatsApp()
        Try
            whatsAppConfigurado = Sesion.TienePermiso("whaConversaciones") AndAlso ClienteApi.WhatsAppConfigurado()
        Catch
            whatsAppConfigurado = False
        End Try
        botonWhatsApp.Visible = whatsAppConfigurado.GetValueOrDefault()
        If Not botonWhatsApp.Visible Then Return
        botonWhatsApp.Image = IconosPos.IconoWhatsApp(28, 0)
        AddHandler botonWhatsApp.Click, Sub() AbrirConversacionesWhatsApp()
        If Not barraAccesos.Items.Contains(botonWhatsApp) Then barraAccesos.Items.Add(botonWhatsApp)
        AddHandler relojWhatsApp.Tick, AddressOf RevisarWhatsApp
        relojWhatsApp.Start()
    End Sub

    Private Sub PrincipalForm_Load(sender As Object, e As EventArgs)
        AplicarTemaMenu()
        RefrescarAvisos()
        IniciarRelojDinero()
        ' La licencia y el aviso del respaldo se releen al volver a la ventana.
        AddHandler Activated, AddressOf RefrescarAvisosHandler
    End Sub

    Private Sub PrincipalForm_Shown(sender As Object, e As EventArgs)
        AvisarVersionServidor()
        IniciarVigilanciaVersion()
        RevisarPrestamos()
        ProgramarAvisoDinero()
        AvisoRespaldoDiario.Mostrar(Me)
    End Sub

    Private Sub PrincipalForm_FormClosed(sender As Object, e As FormClosedEventArgs)
        LiberarRelojDinero()
        relojWhatsApp.Stop()
        avisoWhatsApp.Visible = False
    End Sub

End Class
