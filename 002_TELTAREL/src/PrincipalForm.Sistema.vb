''' <summary>
''' Opciones del menu principal que ninguna pieza resolvia: las de Sistema (panel, llaves de la API,
''' datos de la empresa, correo de salida, casillas iniciales, errores de las cajas), las de nomina
''' fiscal por su pestana, las existencias del grupo en Replica, la octava opcion de taller, dos
''' manejadores sueltos de .4/.4.2 y el aviso de las visitas a taller de la semana.
''' </summary>
Partial Public Class PrincipalForm

    Private Sub AbrirTableroSistema()
        SesionUI.AbrirFormularioConPermiso("sisTablero", New TableroSistemaForm(), Me)
    End Sub

    Private Sub AbrirTokensApi()
        SesionUI.AbrirFormularioConPermiso("sisApiTokens", New TokensApiForm(), Me)
    End Sub

    Private Sub ConfiguracionEmpresa()
        SesionUI.AbrirFormularioConPermiso("configuracionEmpresa", New ConfiguracionEmpresaForm(), Me)
    End Sub

    Private Sub AbrirCorreoSalida()
        SesionUI.AbrirFormularioConPermiso("sisCorreoSalida", New CorreoSalidaForm(), Me)
    End Sub

    ''' <summary>La opcion del menu; el modulo CasillasIniciales sigue siendo el de los valores.</summary>
    Private Sub CasillasIniciales()
        SesionUI.AbrirFormularioConPermiso("sisCasillasIniciales", New CasillasInicialesForm(), Me)
    End Sub

    Private Sub ErroresUnificados()
        SesionUI.AbrirFormularioConPermiso("sisModulos", New ErroresCajasForm(), Me)
    End Sub

    ''' <summary>El SBC se captura en el catalogo fiscal de empleados.</summary>
    Private Sub ConfigNomFiscalSbc()
        SesionUI.AbrirFormularioEnPestana("nomFiscal", New NominaFiscalForm, Me, "2. Empleados")
    End Sub

    ''' <summary>El estado de los CFDI de nomina se ve donde se timbran.</summary>
    Private Sub ConfigNomFiscalEstado()
        SesionUI.AbrirFormularioEnPestana("nomFiscal", New NominaFiscalForm, Me, "4. Timbrar")
    End Sub

    Private Sub MostrarExistenciasGrupo()
        SesionUI.AbrirFormularioConPermiso("invExistenciasGrupo", New ExistenciasGrupoForm(0, ""), Me)
    End Sub

    ''' <summary>La octava opcion del menu de taller: tras pedir refacciones, los talleres externos.</summary>
    Private Sub OpcionLogOT8()
        AbrirTalleresExternos()
    End Sub

    ''' <summary>El traslado de los historiales al central va con el enlace, en la pantalla de sitios.</summary>
    Private Sub AbrirTrasladoHistorialesFolios()
        ConectarACentral()
    End Sub

    ''' <summary>Los precios a sugerir a un cliente: los ultimos que se le dieron por articulo.</summary>
    Private Sub AbrirPreciosSugeridos()
        UltimosPreciosArticulo(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Las ordenes de taller abiertas de esta semana (de lunes a domingo): si hay, lo dice la barra de
    ''' estado; tocar el aviso abre la consulta de ordenes.
    ''' </summary>
    Private Async Sub RevisarVisitasTallerSemana()
        If Not Sesion.TienePermiso("logOrdenTaller") Then Return
        Dim lunes = Date.Today.AddDays(-((CInt(Date.Today.DayOfWeek) + 6) Mod 7))
        Dim ordenes As DataTable
        Try
            ordenes = Await Task.Run(Function() ClienteApi.ObtenerOrdenesTaller(Nothing, "ABIERTAS", lunes, lunes.AddDays(6)))
        Catch
            Return
        End Try
        If IsDisposed OrElse ordenes Is Nothing OrElse ordenes.Rows.Count = 0 Then Return
        Dim aviso As New ToolStripStatusLabel(ordenes.Rows.Count & " visita(s) a taller esta semana") With {
            .IsLink = True, .ToolTipText = "Abrir la consulta de ordenes de taller"}
        AddHandler aviso.Click, Sub() ConsultaOrdenesTaller()
        barraEstado.Items.Insert(0, aviso)
    End Sub

End Class
