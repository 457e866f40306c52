''' <summary>
''' Opciones del menu principal cuyas pantallas no tenian quien las abriera: las de Replica (con
''' ReplicaUI.Abrir: el permiso de ver el estado o, si no lo tiene, el de los sitios) y el
''' analisis de proveedor, los reportes por codigo, las paginas del servidor; el aviso del dinero por
''' recibir.
''' </summary>
Partial Public Class PrincipalForm

    Private Sub MostrarTableroReplica()
        ReplicaUI.Abrir(New TableroReplicaForm(), Me)
    End Sub

    Private Sub NuevoSitioReplica()
        SesionUI.AbrirFormularioConPermiso("sisSitiosSincronizacion", New NuevoSitioForm(), Me)
    End Sub

    ''' <summary>Del lado de la sucursal: el enlace con el central esta en la pantalla de sitios.</summary>
    Private Sub ConectarACentral()
        SesionUI.AbrirFormularioConPermiso("sisSitiosSincronizacion", New SitiosSincronizacionForm(), Me)
    End Sub

    Private Sub QueSubeAlMomento()
        SesionUI.AbrirFormularioConPermiso("sisSitiosSincronizacion", New MovimientosInmediatosForm(), Me)
    End Sub

    Private Sub AgendaComandosReplica()
        ReplicaUI.Abrir(New OrdenesSitioForm(), Me)
    End Sub

    Private Sub VerCuarentenaReplica()
        ReplicaUI.Abrir(New CuarentenaReplicaForm(), Me)
    End Sub

    Private Sub VerLogReplica()
        ReplicaUI.Abrir(New BitacoraReplicaForm(), Me)
    End Sub

    Private Sub AbrirJuntaProveedor()
        SesionUI.AbrirFormularioConPermiso("cxpJuntaProveedor", New JuntaProveedorForm(), Me)
    End Sub

    ''' <summary>Los dos reportes de gastos del menu de Tesoreria (por familia contra periodo, detalle).</summary>
    Private Sub RepGastos(que As String)
        If que = "FAMILIAPERIODO" Then ReporteGastosPorFamiliaVsPeriodo() Else ReporteDetalladoGastosPeriodo()
    End Sub

    ''' <summary>Un reporte definido en el servidor, por su codigo, en su visor y con su permiso.</summary>
    Private Sub AbrirReportePorCodigo(codigo As String)
        Dim reporte As ReportesPos.ReporteDTO
        Try
            reporte = If(ClienteApi.ObtenerReportesDisponibles(), New List(Of ReportesPos.ReporteDTO)).
                FirstOrDefault(Function(r) String.Equals(r.Codigo, codigo, StringComparison.OrdinalIgnoreCase))
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        If reporte Is Nothing Then
            MessageBox.Show("El reporte " & codigo & " no esta definido en el servidor.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        SesionUI.AbrirFormularioConPermiso(reporte.Permiso, New VisorReporteForm(reporte), Me)
    End Sub

    ''' <summary>Una pagina que sirve el servidor (la ruta dada), en el navegador del equipo.</summary>
    Private Sub AbrirPaginaDelServidor(ruta As String)
        Try
            Process.Start(New ProcessStartInfo(ClienteApi.UrlBase.TrimEnd("/"c) & ruta) With {.UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo abrir el navegador: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private avisoDinero As NotifyIcon

    ''' <summary>
    ''' El aviso del reloj de dinero por recibir: una notificacion con los envios pendientes (los
    ''' primeros cinco); tocarla abre la recepcion.
    ''' </summary>
    Private Sub MostrarAvisoDineroPorRecibir(envios As List(Of EnvioDineroDTO))
        If avisoDinero Is Nothing Then
            avisoDinero = New NotifyIcon() With {.Icon = Icon, .Text = "Dinero por recibir"}
            AddHandler avisoDinero.BalloonTipClicked, Sub() AbrirDineroPorRecibir()
            AddHandler avisoDinero.DoubleClick, Sub() AbrirDineroPorRecibir()
            AddHandler FormClosed, Sub() avisoDinero.Dispose()
        End If
        avisoDinero.Visible = True
        avisoDinero.ShowBalloonTip(15000, "Dinero por recibir (" & envios.Count & ")",
            String.Join(vbCrLf, envios.Take(5).Select(Function(e) e.Origen & ": " & e.Importe.ToString("C2") & " " & e.Concepto)),
            ToolTipIcon.Info)
    End Sub

    Private Sub AbrirDineroPorRecibir()
        Using f As New DepositosPorRecibirForm()
            f.ShowDialog(Me)
        End Using
    End Sub

End Class
