Public Module SesionUI

    ''' <summary>
    ''' Abre (o trae al frente) un formulario y, si se esta cerrando un formulario
    ''' de mantenimiento, le devuelve el foco al formulario que lo disparo (el de
    ''' venta, por ejemplo). Abre como hijo MDI, para tener el logo del fondo.
    ''' </summary>
    ''' <param name="nombreFormulario">Nombre del formulario, para los permisos.</param>
    ''' <param name="formulario">Instancia del formulario a abrir.</param>
    ''' <param name="mdiParent">Formulario contenedor (el MDI).</param>
    Public Sub AbrirFormularioConPermiso(ByVal nombreFormulario As String,
                                         ByVal formulario As Form,
                                         ByVal mdiParent As Form)
        If Sesion.TienePermiso(nombreFormulario) Then
            ' Al abrir desde un formulario, este queda en la cola para regresarle el
            ' foco cuando el recien abierto se cierre (los de mantenimiento).

            Dim formularioActualAlAbrir As String = ClienteApi.FormularioActual
            ' The previous value is captured just above, and the FormClosed handler puts it back,
            ' so closing this form returns FormularioActual to whatever it was when this form was
            ' opened.
            ClienteApi.FormularioActual = nombreFormulario

            ' Ese recuerdo debe borrarse en cuanto el formulario termine, sin
            ' importar como: con la X, sin cerrar sesion, o por poder cerrar la
            ' aplicacion. Si quedara, al volver a abrir en un dispositivo distinto
            ' este queria regresarle el foco a un formulario lejano.
            AddHandler formulario.FormClosed,
                Sub() ClienteApi.FormularioActual = formularioActualAlAbrir

            ' Marcar el nuevo como el actual tambien cada vez que toma el foco.
            AddHandler formulario.Activated, Sub() ClienteApi.FormularioActual = nombreFormulario

            ' Lo agrupa y le cuelga las flechas de adelante y atras.
            Navegacion.Registrar(formulario, If(mdiParent IsNot Nothing, mdiParent.ActiveMdiChild, Nothing))

            ' This is assigned only after Navegacion.Registrar has read mdiParent.ActiveMdiChild,
            ' so that read still gets the previously active child and not this form.
            formulario.MdiParent = mdiParent
            ActivarSeleccionTextoAlEntrar(formulario)
            TemaVisual.AplicarTema(formulario)
            ' Las pasadas por formulario (F5 y letrero de conteo) corren ya mostrado, con las rejillas en su tamaño.
            AddHandler formulario.Shown, Sub()
                                             CambiosEnVivo.AplicarF5Automatico(formulario)
                                             ConteoGrid.AplicarEnFormulario(formulario)
                                         End Sub


            ' Visible aunque se abra detras. Como el shell no siempre es el MDI
            ' (con maximizado o brazo alto este es el hijo), se cuelga la ventana
            ' visible; si ninguna lo es, se monta encima de la pantalla el mismo.
            Dim ventanaVisible As Form = If(mdiParent Is Nothing, EscritorioAbierto(), Nothing)
            ' The lookup only happens without an MDI parent. If a shell is visible, the form is
            ' owned by it so it stays in front. If none is visible, it opens as a plain top-level
            ' window.
            If ventanaVisible IsNot Nothing Then
                ' Maximized so it covers the shell it is shown over.
                formulario.WindowState = FormWindowState.Maximized
                formulario.Show(ventanaVisible)
            Else
                formulario.Show()
            End If
        Else
            ' On denial the form is never shown, no handlers are attached and FormularioActual
            ' keeps its value.
            MessageBox.Show("No tienes permisos para acceder a: " & nombreFormulario,
                            "Permisos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ''' <summary>
    ''' El shell que esta montando el escritorio, si hay uno visible.
    ''' </summary>
    Private Function EscritorioAbierto() As Form
        ' This returns the first visible shell in Application.OpenForms order. Other visible forms
        ' are skipped.
        For Each abierto As Form In Application.OpenForms
            If Not abierto.IsDisposed AndAlso abierto.Visible Then
                If TypeOf abierto Is SupervisorShellForm OrElse
                   TypeOf abierto Is CajeroShellForm OrElse
                   TypeOf abierto Is AlmacenShellForm Then
                    Return abierto
                End If
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Abre el formulario y, si le pasan una pestaña, lo trae al frente.
    ''' Encuentra la que primero empiece con el nombre (sin acentos), aunque traiga
    ''' el conteo: "Productos" enciende "Productos (141)".
    ''' </summary>
    Public Sub AbrirFormularioEnPestana(ByVal nombreFormulario As String,
                                        ByVal formulario As Form,
                                        ByVal mdiParent As Form,
                                        ByVal pestana As String)
        AbrirFormularioConPermiso(nombreFormulario, formulario, mdiParent)

        ' Nada que buscar si no piden pestaña.
        If String.IsNullOrWhiteSpace(pestana) Then Return

        Dim buscada As String = SinAcentos(pestana)
        Dim tabs As TabControl = BuscarTabControl(formulario)
        If tabs Is Nothing Then Return

        For Each pagina As TabPage In tabs.TabPages
            ' Both sides are accent-stripped, trimmed and lower-cased, so "Categorías" matches a
            ' page titled "categorias (12)". The first page in tab order wins, so a short prefix
            ' like "Pro" picks whichever matching page comes first.
            If SinAcentos(pagina.Text).StartsWith(buscada, StringComparison.Ordinal) Then
                tabs.SelectedTab = pagina
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Busca el TabControl del formulario. Revisa los hijos directos primero;
    ''' solo si ninguno es, baja al siguiente nivel.
    ''' </summary>
    Private Function BuscarTabControl(ByVal padre As Control) As TabControl
        ' Direct children are checked before any recursion. Below that level the search is
        ' depth-first, going into each child in order.
        For Each hijo As Control In padre.Controls
            If TypeOf hijo Is TabControl Then Return CType(hijo, TabControl)
        Next
        For Each hijo As Control In padre.Controls
            Dim encontrado As TabControl = BuscarTabControl(hijo)
            If encontrado IsNot Nothing Then Return encontrado
        Next


        Return Nothing
    End Function

    Private Function SinAcentos(ByVal texto As String) As String
        If texto Is Nothing Then Return ""

        ' FormD splits "á" into "a" plus a combining mark. The loop below drops the mark and keeps
        ' the "a".
        Dim normalizado As String = texto.Normalize(Text.NormalizationForm.FormD)

        Dim sb As New Text.StringBuilder()
        For Each letra As Char In normalizado
            If Globalization.CharUnicodeInfo.GetUnicodeCategory(letra) <> Globalization.UnicodeCategory.NonSpacingMark Then
                sb.Append(letra)
            End If
        Next

        Return sb.ToString().Trim().ToLowerInvariant()
    End Function


    ''' <summary>
    ''' Revisa que el turno del cajero esti en esta PC antes de meterlo al sistema.
    ''' </summary>
    Private Function TurnoEnEsteEquipo(ByVal cajaSesionId As Long) As Boolean
        Dim datosTurno As EquipoTurnoDTO
        Try
            datosTurno = ClienteApi.ObtenerEquipoDelTurno(cajaSesionId)
        Catch ex As Exception
            MessageBox.Show("No se pudo comprobar en que equipo esta abierta la caja: " & ex.Message,
                            "Punto de venta", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' If the check fails, the sale is blocked rather than allowed to proceed unchecked.
            Return False
        End Try


        ' A null response is treated as the till already being on this workstation, so nothing is
        ' transferred.
        If datosTurno Is Nothing OrElse datosTurno.EsEsteEquipo Then Return True

        ' This stays Nothing unless the AUTORIZACION case sets it. Any Modo other than the two
        ' cases below falls through to the transfer without authorization.
        Dim fichaDeIntervencion As String = Nothing

        Select Case datosTurno.Modo
            Case "SOLO_EQUIPO"
                MessageBox.Show("Esta caja se abrio en el equipo " & datosTurno.Equipo &
                                " (" & datosTurno.Desde & ") y solo se opera desde ahi." &
                                Environment.NewLine & Environment.NewLine &
                                "Para usarla aqui, haz el corte en ese equipo.",
                                "Punto de venta", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False

            Case "AUTORIZACION"
                Dim aut As ResultadoAutorizacion = MotorAutorizacionesPos.SolicitarAutorizacion(
                    True,
                    "Esta caja se abrio en el equipo " & datosTurno.Equipo &
                    " (" & datosTurno.Desde & "). Autoriza pasarla a este equipo.",
                    "Caja en otro equipo",
                    Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                    "CAJA_OTRO_EQUIPO",
                    Sesion.SucursalPrincipalID,
                    False)
                ' A denied authorization stops here, before anything is transferred.
                If Not aut.Autorizado Then Return False
                fichaDeIntervencion = aut.Ficha
        End Select

        Try
            ClienteApi.PasarTurnoAEsteEquipo(cajaSesionId, Sesion.UsuarioActualID, fichaDeIntervencion)
            Return True
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Punto de venta", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lo llama el caja al repuntar el punto de venta. El supervisor no maneja caja:
    ''' la caja s cada cajero lo abre desde su propio shell (CajeroShellForm), en su
    ''' propio equipo. Primero revisa permisos; despues la sucursal, para necesitar la
    ''' caja del empleado y para traer la sesion que tenga abierta. Si no la hay, 
    ''' sugiere abrirla sin presionarlo: si se abre, sigue a la venta; si no, regresa
    ''' al menu. Si ya la tiene, no la crea otra ves: reincorpora su sesion.
    ''' </summary>
    Public Function AbrirPuntoDeVentaEnMdi(ByVal mdiParent As Form) As Boolean
        If Not Sesion.TienePermiso("posVenta") Then
            MessageBox.Show("No tienes permisos para acceder a: posVenta",
                            "Permisos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        ' A non-null result is the message saying why the branch can't operate. Nothing means it
        ' is ready.
        Dim sucursalLista As String = ClienteApi.ValidarSucursalListaParaOperar(Sesion.SucursalPrincipalID)
        If sucursalLista IsNot Nothing Then
            MessageBox.Show(sucursalLista,
                            "Punto de venta", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        ' El caja abre su propia caja desde su menu; aun abriendose el punto de venta
        ' en el shell del supervisor no encuentra la suya abierta, y por eso se le
        ' ofrece aperturarla.
        Dim sesionCaja As CajaSesionDTO = ClienteApi.ObtenerSesionAbiertaDelUsuario(Sesion.SucursalPrincipalID, Sesion.UsuarioActualID)
        If sesionCaja Is Nothing Then
            ' La apertura es tambien de los empleados con perfil de cajero: es su
            ' perfil el que dice que la caja es trabajo suyo. A un vendedor, un 
            ' supervisor ni el gerente, no sl los suben al punto de venta, porque 
            ' no van a tener con que cubrirse si por sus ventas sobran o faltan
            ' billetes, monedas o lo que aceptes.
            If Not ClienteApi.EsPerfilDeCaja(Sesion.UsuarioActualID) Then
                MessageBox.Show("No tienes una caja abierta, y la apertura es de los empleados con perfil de cajero." &
                                Environment.NewLine & Environment.NewLine &
                                "Entra con el usuario del cajero, o asignale ese perfil en Sistema > Usuarios.",
                                "Punto de venta", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If

            ' Any answer other than Yes, including closing the box, returns to the menu without
            ' opening a till.
            If MessageBox.Show("No tienes una caja abierta en esta sucursal. ¿Deseas abrirla ahora?",
                               "Punto de venta", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return False

            ' Rejilla MOSTRADOR,TACTIL: solo estas dos son las que el shell del
            ' supervisor (donde se repunta la venta) puede atender.
            Using apertura As New CajaAperturaForm("MOSTRADOR,TACTIL")
                If apertura.ShowDialog(mdiParent) <> DialogResult.OK Then Return False
            End Using


            ' Esa misma es la que el muestra en su apertura.
            sesionCaja = ClienteApi.ObtenerSesionAbiertaDelUsuario(Sesion.SucursalPrincipalID, Sesion.UsuarioActualID)
            ' The session is read again after the dialog, so the Id used below belongs to the till
            ' that was actually opened. If none is found, the method stops without a message.
            If sesionCaja Is Nothing Then Return False

            ' Si la caja usa bascula, se abre el inicio de turno.
            If sesionCaja.CajaId.HasValue AndAlso ClienteApi.ObtenerCajaUsaBascula(sesionCaja.CajaId.Value) Then
                Using inicio As New InicioTurnoCajaForm
                    ' The dialog result is not checked. The sale continues however this form is
                    ' closed.
                    inicio.ShowDialog(mdiParent)
                End Using
            End If
        End If

        ' El turno abierto en otra pc baja aqui.
        If Not TurnoEnEsteEquipo(sesionCaja.Id) Then Return False

        ' En cuanto ta para estar en el shell del supervisor es la version tactil;
        ' y con una pantalla estrecha, igual aunque la caja sea de piso.

        If Screen.FromControl(mdiParent).WorkingArea.Width <= 1400 OrElse
           (sesionCaja.CajaId.HasValue AndAlso ClienteApi.ObtenerCajaGrupo(sesionCaja.CajaId.Value) = "TACTIL") Then
            ' This branch runs when the screen's working area is at most 1400 px wide or the
            ' till's group is TACTIL. For example, a 1366 px wide screen gets the touch form even
            ' for a counter till.
            Call (New VentaTactilForm With {.MdiParent = mdiParent}).Show()
        Else
            Dim form As New VentaForm With {.MdiParent = mdiParent}
            ' Only the counter form gets select-on-enter. The touch form is shown without it.
            ActivarSeleccionTextoAlEntrar(form)
            form.Show()
        End If

        Return True
    End Function

End Module
