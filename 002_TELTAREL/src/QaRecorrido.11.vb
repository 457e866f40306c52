Partial Public Module QaRecorrido

    Partial Friend NotInheritable Class aiv

        Public nlb As Action(Of Object, String, Object())
        Public nlq As CajeroShellForm

        Friend Sub nly()
            ExistenciasGrupoForm.AbrirDesdeCaja(nlq, 0, "")
        End Sub

        Friend Sub nlz()
            TraspasosCajaForm.Abrir(nlq, False)
        End Sub

        Friend Sub nma()
            nlb.Invoke(nlq, "DepositoRetiro", New Object() {Nothing, EventArgs.Empty})
        End Sub

        Friend Sub nmb()
            nlb.Invoke(nlq, "RegistrarMerma", New Object() {Nothing, EventArgs.Empty})
        End Sub

        Friend Sub nmc()
            nlb.Invoke(nlq, "CerrarCaja", New Object() {Nothing, EventArgs.Empty})
        End Sub

        Friend Sub nmd()
            nlb.Invoke(nlq, "AbrirCobros", Array.Empty(Of Object)())
        End Sub

        Friend Sub nme()
            nlb.Invoke(nlq, "AbrirPagoProveedores", Array.Empty(Of Object)())
        End Sub

        Friend Sub nmf()
            nlb.Invoke(nlq, "DepositoRetiro", New Object() {Nothing, EventArgs.Empty})
        End Sub

        Friend Sub nmg()
            nlb.Invoke(nlq, "AbrirCompras", Array.Empty(Of Object)())
        End Sub

        Friend Sub nmh()
            nlb.Invoke(nlq, "AbrirPrecios", Array.Empty(Of Object)())
        End Sub

        Friend Sub nmi()
            ExistenciasGrupoForm.AbrirDesdeCaja(nlq, 0, "")
        End Sub

        Friend Sub nmj()
            nlb.Invoke(nlq, "RegistrarMerma", New Object() {Nothing, EventArgs.Empty})
        End Sub

        Friend Sub nmk()
            ' Using disposes the configuration screen once the modal ShowDialog returns.
            Using pantalla As New BasculaConfigForm()
                pantalla.ShowDialog(nlq)
            End Using
        End Sub

        Friend Sub nml()
            Using pantalla As New ImpresoraConfigForm()
                pantalla.ShowDialog(nlq)
            End Using
        End Sub

        Friend Sub nmm()
            ActualizacionDisponibleForm.RevisarAPeticion(nlq)
        End Sub
    End Class

    Friend NotInheritable Class aiw

        Public nmn As Form
        Public nmo As aiv

        ''' <summary>
        ''' Only nmn is copied. nmo must be assigned before any member that goes through it is
        ''' called.
        ''' </summary>
        Public Sub New(origen As aiw)
            If origen IsNot Nothing Then
                nmn = origen.nmn
            End If
        End Sub

        Friend Sub nmp()
            CampoQa(Of Button)(nmn, "btnAutorizar").PerformClick()
        End Sub

        Friend Sub nmq()
            nmo.nlb.Invoke(nmn, "Aceptar", New Object() {Nothing, EventArgs.Empty})
        End Sub

        Friend Sub nmr()
            CampoQa(Of Button)(nmn, "btnContinuar").PerformClick()
        End Sub

        Friend Sub nms()
            nmo.nlb.Invoke(nmn, "Aceptar", New Object() {Nothing, EventArgs.Empty})
        End Sub

        Friend Sub nmt()
            nmo.nlb.Invoke(nmn, "Aceptar", New Object() {Nothing, EventArgs.Empty})
        End Sub

        Friend Sub nmu()
            nmo.nlb.Invoke(nmn, "Aceptar", New Object() {Nothing, EventArgs.Empty})
        End Sub

        Friend Sub nmv()
            nmo.nlb.Invoke(nmn, "Registrar", New Object() {Nothing, EventArgs.Empty})
        End Sub

        Friend Sub nmw()
            nmo.nlg.Invoke(nmn, "Seleccionar")
        End Sub

        Friend Sub nmx()
            nmo.nlg.Invoke(nmn, "Seleccionar")
        End Sub

        Friend Sub nmy()
            nmo.nlg.Invoke(nmn, "AgregarRenglon")
        End Sub

        Friend Sub nmz()
            nmo.nlg.Invoke(nmn, "Guardar")
        End Sub

        Friend Sub nna()
            nmo.nlg.Invoke(nmn, "BuscarSolicitud")
        End Sub

        Friend Sub nnb()
            nmo.nlg.Invoke(nmn, "Guardar")
        End Sub

        Friend Sub nnc()
            nmo.nlg.Invoke(nmn, "BuscarSurtido")
        End Sub

        Friend Sub nnd()
            nmo.nlg.Invoke(nmn, "Guardar")
        End Sub

        Friend Sub nne()
            nmo.nlg.Invoke(nmn, "Seleccionar")
        End Sub

        Friend Sub nnf()
            nmo.nlg.Invoke(nmn, "Seleccionar")
        End Sub

        Friend Sub nng()
            nmo.nlb.Invoke(nmn, "Guardar", Array.Empty(Of Object)())
        End Sub

        Friend Sub nnh()
            ' Touches article nlo with a quantity argument of 0D. The literal is Decimal, so it
            ' must not become an Integer.
            nmo.nlb.Invoke(nmn, "TocarArticulo", New Object() {nmo.nlo, 0D})
        End Sub

        Friend Sub nni()
            nmo.nlb.Invoke(nmn, "Registrar", Array.Empty(Of Object)())
        End Sub

        Friend Sub nnj()
            nmo.nlb.Invoke(nmn, "Registrar", New Object() {Nothing, EventArgs.Empty})
        End Sub

        Friend Sub nnk()
            nmo.nlb.Invoke(nmn, "Guardar", New Object() {Nothing, EventArgs.Empty})
        End Sub

        Friend Sub nnl()
            nmo.nlb.Invoke(nmn, "Aceptar", New Object() {Nothing, EventArgs.Empty})
        End Sub
    End Class

    Friend NotInheritable Class aix

        Public nnm As String
        Public nnn As Button

        Public Sub New(origen As aix)
            If origen IsNot Nothing Then
                nnm = origen.nnm
                nnn = origen.nnn
            End If
        End Sub

        Friend Function nno(x As Button) As Boolean
            ' Prefix match ignores case. An empty nnm matches every visible button.
            Return x.Visible AndAlso x.Text.StartsWith(nnm, StringComparison.OrdinalIgnoreCase)
        End Function

        Friend Sub nnp()
            nnn.PerformClick()
        End Sub
    End Class

    Friend NotInheritable Class aiy

        Public nnq As Button

        Public Sub New(origen As aiy)
            If origen IsNot Nothing Then
                nnq = origen.nnq
            End If
        End Sub

        Friend Sub nnr()
            nnq.PerformClick()
        End Sub
    End Class

    Friend NotInheritable Class aiz

        Public nns As VentaForm
        Public nnt As aiv
        Public nnu As Action

        ''' <summary>
        ''' Only nns is copied. nnt must be assigned before nnv is called.
        ''' </summary>
        Public Sub New(origen As aiz)
            If origen IsNot Nothing Then
                nns = origen.nns
            End If
        End Sub

        Friend Sub nnv()
            nnt.nlb.Invoke(nns, "Cobrar", New Object() {Nothing, EventArgs.Empty})
        End Sub
    End Class

    Friend NotInheritable Class aja

        Public nnw As VentaForm
        Public nnx As aiv

        Public Sub New(origen As aja)
            If origen IsNot Nothing Then
                nnw = origen.nnw
            End If
        End Sub

        Friend Sub nny()
            nnw.WindowState = FormWindowState.Maximized
        End Sub

        Friend Sub nnz(momento As String)
            Dim limite As ajb = Nothing
            ' Built from Nothing, so nob stays 0 until the client width is assigned below. That
            ' assignment must come before the query runs.
            limite = New ajb(limite)
            Dim hallazgos As New List(Of String)
            RevisarContenedor(nnw, "", hallazgos)
            ' Only findings prefixed "EMPALME" count as overlaps. Any other findings from
            ' RevisarContenedor are ignored here.
            Dim se_encima As List(Of String) = hallazgos.Where(Function(h) h.StartsWith("EMPALME")).ToList()
            nnx.nlr.Invoke(se_encima.Count = 0, "nada se encima " & momento & If(se_encima.Count > 0, ": " & String.Join(" | ", se_encima), ""))
            limite.nob = nnw.ClientSize.Width
            ' Only the form's direct children are checked against the right edge. Nested controls
            ' are not.
            Dim se_sale As List(Of String) = nnw.Controls.Cast(Of Control)().Where(AddressOf limite.noc).Select(AddressOf limite.nod).ToList()

            nnx.nlr.Invoke(se_sale.Count = 0, "nada se sale por la derecha " & momento & If(se_sale.Count > 0, ": " & String.Join(" | ", se_sale), ""))
        End Sub

        Friend Sub noa()
            nnx.nlb.Invoke(nnw, "Cobrar", New Object() {Nothing, EventArgs.Empty})
        End Sub
    End Class

    Friend NotInheritable Class ajb

        Public nob As Integer

        Public Sub New(origen As ajb)
            If origen IsNot Nothing Then
                nob = origen.nob
            End If
        End Sub

        Friend Function noc(c As Control) As Boolean
            ' Allows a 2-pixel overrun. With a client width of 1024, a control ending at 1026
            ' passes and one ending at 1027 is reported. Docked controls and the touch keyboard
            ' are never reported.
            Return c.Visible AndAlso c.Dock = DockStyle.None AndAlso c.Right > nob + 2 AndAlso Not TypeOf c Is TecladoTactil
        End Function

        Friend Function nod(c As Control) As String
            Return $"{Describir(c)} termina en {c.Right} (la ventana ensena {nob})"
        End Function
    End Class

    Friend NotInheritable Class ajc

        Public noe As Button

        Public Sub New(origen As ajc)
            If origen IsNot Nothing Then
                noe = origen.noe
            End If
        End Sub

        Friend Sub nof()
            noe.PerformClick()
        End Sub
    End Class

    Friend NotInheritable Class ajd

        Public nog As VentaForm
        Public noh As aiv

        Public Sub New(origen As ajd)
            If origen IsNot Nothing Then
                nog = origen.nog
            End If
        End Sub

        Friend Sub noi()
            noh.nlb.Invoke(nog, "BuscarClienteTactil", Array.Empty(Of Object)())
        End Sub

        Friend Sub noj()
            noh.nlb.Invoke(nog, "Cobrar", New Object() {Nothing, EventArgs.Empty})
        End Sub
    End Class

    Friend NotInheritable Class aje

        Public nok As Button

        Public Sub New(origen As aje)
            If origen IsNot Nothing Then
                nok = origen.nok
            End If
        End Sub

        Friend Sub nol()
            nok.PerformClick()
        End Sub
    End Class

    Friend NotInheritable Class ajf

        Public nom As Integer
        Public non As aiw

        ''' <summary>
        ''' Only nom is copied. non must be assigned before noo runs.
        ''' </summary>
        Public Sub New(origen As ajf)
            If origen IsNot Nothing Then
                nom = origen.nom
            End If
        End Sub

        Friend Sub noo()
            ' Picks the payment method at index nom, then captures the screen as the
            ' credit-payment step.
            non.nmo.nlb.Invoke(non.nmn, "ElegirFormaDePago", New Object() {nom})
            non.nmo.nkx.Invoke(non.nmn, "cobro-credito")
        End Sub
    End Class

    Friend NotInheritable Class ajg

        Public nop As Integer
        Public noq As aiw

        Public Sub New(origen As ajg)
            If origen IsNot Nothing Then
                nop = origen.nop
            End If
        End Sub

        Friend Sub nor()
            noq.nmo.nlb.Invoke(noq.nmn, "ElegirFormaDePago", New Object() {nop})
        End Sub
    End Class

    Friend NotInheritable Class ajh

        Public nos As DataGridViewTextBoxColumn

        Public Sub New(origen As ajh)
            If origen IsNot Nothing Then
                nos = origen.nos
            End If
        End Sub

        Friend Function nou(r As DataGridViewRow) As Boolean
            ' Skips the grid's new-row placeholder. An empty or null cell converts to "" and never
            ' matches the case-sensitive "Auth" prefix.
            Return Not r.IsNewRow AndAlso Convert.ToString(r.Cells(nos.Index).Value).StartsWith("Auth", StringComparison.Ordinal)
        End Function
    End Class

    Friend NotInheritable Class aji

        Public nov As Boolean
        Public now As aiw

        ''' <summary>
        ''' Only nov is copied. now must be assigned before nox or noy is called.
        ''' </summary>
        Public Sub New(origen As aji)
            If origen IsNot Nothing Then
                nov = origen.nov
            End If
        End Sub

        Friend Sub nox()
            ' nov selects the customer-side actions when True and the supplier-side ones when
            ' False.
            now.nmo.nlg.Invoke(now.nmn, If(nov, "BuscarCliente", "BuscarProveedor"))
        End Sub

        Friend Sub noy()
            now.nmo.nlg.Invoke(now.nmn, If(nov, "ConfirmarCobro", "ConfirmarPago"))
        End Sub
    End Class

    Friend NotInheritable Class ajj

        Public noz As Object

        Public Sub New(origen As ajj)
            If origen IsNot Nothing Then
                noz = origen.noz
            End If
        End Sub

        Friend Function npa() As Decimal
            ' Reads TotalAplicado by reflection. If the runtime type has no public property by
            ' that name, GetProperty returns Nothing and this line throws.
            Return CDec(noz.GetType().GetProperty("TotalAplicado").GetValue(noz))
        End Function
    End Class

    Friend NotInheritable Class ajk

        Public npb As String
        Public npc As Button

        Public Sub New(origen As ajk)
            If origen IsNot Nothing Then
                npb = origen.npb
                npc = origen.npc
            End If
        End Sub

        Friend Function npd(b As Button) As Boolean
            ' Unlike the other button filter, this prefix match is case-sensitive.
            Return b.Visible AndAlso b.Text.StartsWith(npb, StringComparison.Ordinal)
        End Function

        Friend Sub npe()
            npc.PerformClick()
        End Sub
    End Class

    Friend NotInheritable Class ajl

        Public npf As Object
        Public npg As aiw

        Public Sub New(origen As ajl)
            If origen IsNot Nothing Then
                npf = origen.npf
            End If
        End Sub

        Friend Sub nph()
            ' Looks up a non-public instance method named Aceptar. If the form declares more than
            ' one overload of Aceptar, GetMethod throws an ambiguous-match error.
            npg.nmn.GetType().GetMethod("Aceptar", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(npg.nmn, New Object() {npf})
        End Sub
    End Class

    Friend NotInheritable Class ajm

        Public npi As Integer
        Public npj As Integer
        Public npk As String
        Public npl As Action(Of Form, String)
        Public npm As Form
        Public npn As List(Of String)
        Public npo As Boolean
        Public npp As Integer
        Public npq As String
        Public npr As Func(Of Object, String, Object(), Object)
        Public nps As String

        Public Sub New(origen As ajm)
            If origen IsNot Nothing Then
                npi = origen.npi
                npj = origen.npj
                npk = origen.npk
                npl = origen.npl
                npm = origen.npm
                npn = origen.npn
                npo = origen.npo
                npp = origen.npp
                npq = origen.npq
                npr = origen.npr
                nps = origen.nps
            End If
        End Sub

        ''' <summary>
        ''' Logs the check. Every failed check adds one to npi, the failure count.
        ''' </summary>
        Friend Sub npt(c As Boolean, m As String)
            Escribir(If(c, "  OK    ", "  FALLA ") & m)
            If Not c Then
                npi += 1
            End If
        End Sub

        Friend Sub npu(sender As Object, e As EventArgs)
            npv()
        End Sub

        ''' <summary>
        ''' Runs on every timer tick and advances the recalculation steps by tick count rather than
        ''' by elapsed time, so changing the timer interval changes how long each step waits.
        ''' </summary>
        Friend Sub npv()
            Dim estado As ajo = Nothing
            Try
                estado = New ajo(estado)
                estado.nqc = Me
                estado.nqa = False
                ' Counts consecutive ticks with a visible native dialog open. The count resets to
                ' zero on any tick without one.
                EnumThreadWindows(GetCurrentThreadId(), New EnumWindowsProc(AddressOf estado.nqd), IntPtr.Zero)
                If estado.nqa Then
                    npj += 1
                    ' The pending capture fires once, on the fourth consecutive tick a dialog is
                    ' up. Clearing npk stops it from firing again.
                    If npj = 4 AndAlso npk <> "" Then
                        npl.Invoke(npm, npk)
                        npk = ""
                    End If
                Else
                    npj = 0
                End If

                ' Native dialogs are handled after the capture check, so a dialog that stays open
                ' long enough is photographed before it is dismissed.
                For Each d As String In AtenderDialogosNativos()
                    npn.Add(d)
                    Escribir("    " & d)
                Next

                ' Each step starts on one exact tick: capture at 10, reason text at 12, capture at
                ' 16, apply at 20. Setting npo at tick 20 stops the sequence from repeating on a
                ' still-visible preview.
                estado.nqb = Application.OpenForms.OfType(Of RecalculoVistaPreviaForm)().FirstOrDefault(Function(x) x.Visible)
                If estado.nqb IsNot Nothing AndAlso Not npo Then
                    npp += 1
                    If npp = 10 Then npl.Invoke(estado.nqb, "paso-03-vista-previa")
                    If npp = 12 Then CampoQa(Of TextBox)(estado.nqb, "txtMotivo").Text = npq
                    If npp = 16 Then npl.Invoke(estado.nqb, "paso-04-motivo")
                    If npp = 20 Then
                        npo = True
                        ' Points the pending native-dialog capture at the preview form, so the
                        ' dialog raised by applying the correction is saved as "paso-05-listo".
                        npm = estado.nqb
                        npk = "paso-05-listo"
                        ' BeginInvoke queues the apply call on the preview form's thread, so this
                        ' tick handler returns before the correction runs.
                        estado.nqb.BeginInvoke(New Action(AddressOf estado.nqe))
                    End If
                End If
            Catch ex As Exception
                Escribir("  FALLA operando: " & Resumir(ex))
            End Try
        End Sub

        Friend Function npw(rw As DataGridViewRow) As Boolean
            Return Convert.ToString(rw.Cells("codigo").Value) = nps
        End Function
    End Class

    Friend NotInheritable Class ajn

        Public npx As String
        Public npy As Object()

        Public Sub New(origen As ajn)
            If origen IsNot Nothing Then
                npx = origen.npx
                npy = origen.npy
            End If
        End Sub

        Friend Function npz(x As Reflection.MethodInfo) As Boolean
            ' Matches on name and parameter count only. Overloads with the same count are not told
            ' apart.
            Return x.Name = npx AndAlso x.GetParameters().Length = npy.Length
        End Function
    End Class

    Friend NotInheritable Class ajo

        Public nqa As Boolean
        Public nqb As RecalculoVistaPreviaForm
        Public nqc As ajm

        Public Sub New(origen As ajo)
            If origen IsNot Nothing Then
                nqa = origen.nqa
                nqb = origen.nqb
            End If
        End Sub

        Friend Function nqd(hWnd As IntPtr, lParam As IntPtr) As Boolean
            ' "#32770" is the Win32 dialog window class that message boxes use. Returning True
            ' keeps the enumeration going over every window of the thread.
            If IsWindowVisible(hWnd) AndAlso ClaseDe(hWnd) = "#32770" Then
                nqa = True
            End If
            Return True
        End Function

        Friend Sub nqe()
            nqc.npr.Invoke(nqb, "AplicarCorreccion", Array.Empty(Of Object)())
        End Sub
    End Class

    Friend NotInheritable Class ajp

        Public nqf As CorregirCostosCompraForm
        Public nqg As ajm

        Public Sub New(origen As ajp)
            If origen IsNot Nothing Then
                nqf = origen.nqf
            End If
        End Sub

        Friend Sub nqh()
            nqg.npr.Invoke(nqf, "RevisarYAplicar", Array.Empty(Of Object)())
        End Sub
    End Class

    Friend NotInheritable Class ajq

        Public nqi As Integer
        Public nqj As Func(Of Object, String, Object(), Object)
        Public nqk As Dictionary(Of Form, Integer)
        Public nql As Action(Of Form, String)
        Public nqm As String
        Public nqn As Action(Of Object, String)

        Public Sub New(origen As ajq)
            If origen IsNot Nothing Then
                nqi = origen.nqi
                nqj = origen.nqj
                nqk = origen.nqk
                nql = origen.nql
                nqm = origen.nqm
                nqn = origen.nqn
            End If
        End Sub

        ''' <summary>
        ''' Logs the check. Every failed check adds one to nqi, the failure count.
        ''' </summary>
        Friend Sub nqo(c As Boolean, m As String)
            Escribir(If(c, "  OK    ", "  FALLA ") & m)
            If Not c Then
                nqi += 1
            End If
        End Sub

        Friend Sub nqp(o As Object, metodo As String)
            nqj.Invoke(o, metodo, New Object() {Nothing, EventArgs.Empty})
        End Sub

        Friend Sub nqq(sender As Object, e As EventArgs)
            nqr()
        End Sub

        Friend Sub nqr()
            For Each d As String In AtenderDialogosNativos()
                Escribir("    " & d)
            Next

            Dim aviso As ajs = Nothing
            ' Iterates over a snapshot because closing a form inside the loop changes
            ' Application.OpenForms, and the live collection would throw.
            For Each ventana As Form In Application.OpenForms.Cast(Of Form)().ToList()
                If ventana.Visible AndAlso Not conocidas.Contains(ventana) Then
                    Dim vueltas As Integer = 0
                    ' A form's tick count starts at 0 when it is missing from the dictionary. It
                    ' only rises on ticks where the form is visible and not in conocidas.
                    nqk.TryGetValue(ventana, vueltas)
                    vueltas += 1
                    nqk(ventana) = vueltas
                    Try
                        If TypeOf ventana Is ArticuloPreciosRangoForm Then
                            ' Price-range forms are captured on their 8th tick and closed on their
                            ' 20th.
                            If vueltas = 8 Then nql.Invoke(ventana, nqm)
                            If vueltas = 20 Then ventana.Close()
                        ElseIf ventana.FormBorderStyle = FormBorderStyle.FixedDialog Then
                            ' A fresh holder is made for each dialog, so the queued click goes to
                            ' that dialog's OK button and not to one found later in the loop.
                            aviso = New ajs(aviso)
                            aviso.nqv = BotonesDentro(ventana).FirstOrDefault(Function(b) b.Visible AndAlso b.DialogResult = DialogResult.OK)
                            If aviso.nqv IsNot Nothing Then
                                ' Dialogs with a visible OK button are captured on their 6th tick
                                ' and accepted on their 12th. Fixed dialogs without such a button
                                ' are left open.
                                If vueltas = 6 Then nql.Invoke(ventana, "aviso-" & ventana.GetType().Name)
                                If vueltas = 12 Then ventana.BeginInvoke(New Action(AddressOf aviso.nqw))
                            End If
                        End If
                    Catch ex As Exception
                        Escribir("  FALLA operando " & ventana.GetType().Name & ": " & Resumir(ex))
                    End Try
                End If
            Next
        End Sub
    End Class

    Friend NotInheritable Class ajr

        Public nqs As String
        Public nqt As Object()

        Public Sub New(origen As ajr)
            If origen IsNot Nothing Then
                nqs = origen.nqs
                nqt = origen.nqt
            End If
        End Sub

        Friend Function nqu(x As Reflection.MethodInfo) As Boolean
            ' Matches on name and parameter count only. Overloads with the same count are not told
            ' apart.
            Return x.Name = nqs AndAlso x.GetParameters().Length = nqt.Length
        End Function
    End Class

    Friend NotInheritable Class ajs

        Public nqv As Button

        Public Sub New(origen As ajs)
            If origen IsNot Nothing Then
                nqv = origen.nqv
            End If
        End Sub

        Friend Sub nqw()
            nqv.PerformClick()
        End Sub
    End Class

    Friend NotInheritable Class ajt

        Public nqx As ArticulosForm
        Public nqy As Dictionary(Of Integer, Integer)
        Public nqz As ajq
        Public nra As Action
        Public nrb As Func(Of (String, Integer, Integer), Boolean)

        Public Sub New(origen As ajt)
            If origen IsNot Nothing Then
                nqx = origen.nqx
                nqy = origen.nqy
            End If
        End Sub

        Friend Sub nrc()
            nqz.nqn.Invoke(nqx, "AbrirPreciosRango")
        End Sub

        Friend Sub nrd()
            nqz.nqn.Invoke(nqx, "AbrirPreciosRango")
        End Sub

        Friend Function nre(x As (String, Integer, Integer)) As Boolean
            ' Keys on the second tuple element. The string and third element play no part in the
            ' match.
            Return nqy.ContainsKey(x.Item2)
        End Function
    End Class

    Partial Friend NotInheritable Class aju

        Public nrf As Integer
        Public nrg As Dictionary(Of Form, DateTime)
        Public nrh As Integer
        Public nri As List(Of String)
        Public nrj As Func(Of Form, Boolean)
        Public nrk As Integer
        Public nrl As String
        Public nrm As String
        Public nrn As String
        Public nro As Long
        Public nrp As Func(Of DataGridViewRow, Boolean)
    End Class

End Module
