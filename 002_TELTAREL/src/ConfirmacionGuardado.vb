Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Confirmación flotante de guardado, global y automática.
'''
''' El aviso no se dispara en cada clic al botón de guardar, sino cuando se
''' anota que algo se guardó (`Anotar`).
'''
''' La anotación queda PENDIENTE. Al terminar el gesto (`Application.Idle`) se
''' comprueba qué ventana tiene el foco. El aviso solo se muestra si esa ventana
''' ya estaba abierta en el momento de la anotación. Si entretanto se activa un
''' diálogo (clase #32770), el aviso se descarta.
'''
''' *  Las rutas de solo lectura (por segmento) y las rutas silenciosas no se anotan.
''' *  Mientras se crea el propio aviso, el gancho no lo toma por un diálogo
'''    (_creandoAviso).
''' *  Las ventanas marcadas con `NoAplica` nunca muestran el aviso.
''' </summary>
Public Module ConfirmacionGuardado

    <DllImport("user32.dll", SetLastError:=True)>
    Private Function SetWindowsHookEx(idHook As Integer, lpfn As HookProc, hMod As IntPtr, dwThreadId As Integer) As IntPtr
    End Function
    <DllImport("user32.dll")>
    Private Function CallNextHookEx(hhk As IntPtr, nCode As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function
    <DllImport("user32.dll", CharSet:=CharSet.Unicode)>
    Private Function GetClassName(hWnd As IntPtr, lpClassName As StringBuilder, nMaxCount As Integer) As Integer
    End Function
    <DllImport("kernel32.dll")>
    Private Function GetCurrentThreadId() As Integer
    End Function

    Private Delegate Function HookProc(nCode As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr

    Private Const WH_CBT As Integer = 5
    Private Const HCBT_ACTIVATE As Integer = 5
    Private Const WS_EX_NOACTIVATE As Integer = &H8000000
    Private Const WS_EX_TOOLWINDOW As Integer = &H80

    Public ReadOnly SegmentosDeLectura As String() = {
        "calcular", "evaluar", "validar", "probar", "comprobar", "verificar",
        "leer", "vista-previa", "ejecutar", "imprimir", "pdf", "captcha",
        "pesos-unitarios", "datos-alta-carrito", "motivo-no-facturable",
        "variacion-costo", "autorizar-supervisor"}

    Public ReadOnly RutasSilenciosas As String() = {
        "/api/sesion/",
        "/api/sistema/error-cliente",
        "/api/sat/descarga/",
        "/api/borradores",
        "/api/usuario/columnas"}

    Private _pendiente As Boolean = False, _instalado As Boolean = False
    Private _texto As String = ""
    Private _ventanasAlGuardar As New HashSet(Of Form)
    Private ReadOnly _excluidas As New HashSet(Of Form)
    Private _gancho As IntPtr = IntPtr.Zero, _hiloUi As Integer = 0, _procGancho As HookProc
    Private _creandoAviso As Boolean = False

    Public Sub NoAplica(frm As Form)
        If frm Is Nothing Then Return
        _excluidas.Add(frm)
        ' Closed forms leave the set so it holds no dead references.
        AddHandler frm.FormClosed, Sub() _excluidas.Remove(frm)
    End Sub

    Public Function EsSoloLectura(ruta As String) As Boolean
        Dim r = If(ruta, "").ToLowerInvariant()
        ' The query string is cut off so parameter values never match read-only segments.
        Dim q = r.IndexOf("?"c)
        If q >= 0 Then r = r.Substring(0, q)
        '  Rutas de borrador, sesión y auditoría: la lista negra las omite de golpe,
        '  sin depender de etiquetas de segmento.
        If RutasSilenciosas.Any(Function(p) r.StartsWith(p)) Then Return True
        Dim segmentos = r.Split("/"c)
        Return segmentos.Any(Function(seg)
                                 Return SegmentosDeLectura.Any(Function(s) seg.StartsWith(s))
                             End Function)
    End Function

    Public Sub Anotar(ruta As String, Optional texto As String = "Guardado")
        If EsSoloLectura(ruta) Then
            Exit Sub
        End If
        ' Application.OpenForms, Idle and the thread hook all belong to the UI thread, so calls
        ' from other threads are dropped.
        If TypeOf System.Threading.SynchronizationContext.Current IsNot WindowsFormsSynchronizationContext Then
            ' Fuera del hilo de la interfaz no se anota nada.
            Exit Sub
        End If
        Instalar()
        ' The form snapshot is taken only at the first annotation of a gesture. Later annotations
        ' keep that snapshot, and the last text wins.
        If Not _pendiente Then
            _ventanasAlGuardar = New HashSet(Of Form)(Application.OpenForms.Cast(Of Form))
        End If
        _pendiente = True : _texto = texto
    End Sub

    Private Sub Instalar()
        If _instalado Then Exit Sub
        _instalado = True
        AddHandler Application.Idle, AddressOf AlTerminarGesto
        Try
            ' Without user32/kernel32 (Mono) this throws, and the Idle check alone remains.
            _hiloUi = GetCurrentThreadId()
            ' The delegate is kept in a field so the garbage collector cannot reclaim it while the
            ' native hook still calls it.
            _procGancho = AddressOf ProcGancho
            ' A thread-local CBT hook on the UI thread only. If installation fails, _gancho stays
            ' zero and dialogs no longer cancel the pending notice, but the Idle check still runs.
            _gancho = SetWindowsHookEx(WH_CBT, _procGancho, IntPtr.Zero, _hiloUi)
        Catch
            _gancho = IntPtr.Zero
        End Try
    End Sub


    Private Function ProcGancho(nCode As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
        ' The notice's own creation is ignored so it cannot cancel itself.
        If nCode = HCBT_ACTIVATE AndAlso _pendiente AndAlso Not _creandoAviso Then
            Dim cls As New StringBuilder(64)
            GetClassName(wParam, cls, cls.Capacity)
            ' "#32770" is the Windows dialog class (message boxes, common dialogs). Activating one
            ' drops the pending notice before Idle shows it.
            If cls.ToString() = "#32770" Then _pendiente = False
        End If
        Return CallNextHookEx(_gancho, nCode, wParam, lParam)
    End Function

    Private Sub AlTerminarGesto(sender As Object, e As EventArgs)
        If Not _pendiente Then Exit Sub
        ' Cleared before any check, so each pending annotation is consumed once per Idle, whether
        ' or not it is shown.
        _pendiente = False
        Dim activa = Form.ActiveForm
        If activa Is Nothing OrElse activa.IsDisposed OrElse Not activa.Visible Then Exit Sub
        ' In an MDI container, the notice is placed over the active child.
        Dim actual As Form = If(activa.IsMdiContainer AndAlso activa.ActiveMdiChild IsNot Nothing, activa.ActiveMdiChild, activa)
        ' The top-level form must predate the save. A window opened afterwards means the user
        ' moved on.
        If _ventanasAlGuardar.Contains(activa) AndAlso
           Not _excluidas.Contains(actual) AndAlso Not _excluidas.Contains(activa) Then Mostrar(actual, _texto)
    End Sub

    ''' <summary>El aviso flotante: ventanita verde sin foco que se cierra sola.</summary>
    Private Class AvisoFlotante
        Inherits Form
        Private ReadOnly reloj As New Timer With {.Interval = 2500}
        Public Sub New(texto As String)
            FormBorderStyle = FormBorderStyle.None
            ShowInTaskbar = False : StartPosition = FormStartPosition.Manual
            BackColor = Color.FromArgb(30, 120, 60)
            ForeColor = Color.White
            Font = New Font("Segoe UI", 12, FontStyle.Bold)
            Padding = New Padding(22, 10, 22, 10)
            Dim lbl As New Label With {.Text = texto, .AutoSize = True,
                .Location = New Point(22, 10), .ForeColor = Color.White,
                .BackColor = Color.Transparent, .Cursor = Cursors.Hand}
            Controls.Add(lbl)
            Dim sz = TextRenderer.MeasureText(texto, Font)
            ' 44 and 20 are the horizontal and vertical padding (22+22, 10+10) around the measured
            ' text.
            ClientSize = New Size(sz.Width + 44, sz.Height + 20)
            '  El aviso es puramente informativo: un clic lo descarta, no requiere OK.
            AddHandler lbl.Click, Sub() Close()
            AddHandler Click, Sub() Close()
            AddHandler reloj.Tick, Sub() Close()
            reloj.Start()
        End Sub
        Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
            Get
                Return True
            End Get
        End Property
        ''' <summary>WS_EX_NOACTIVATE: aparece sin robar el foco a la ventana del usuario.
        ''' WS_EX_TOOLWINDOW: sin botón en la barra de tareas.</summary>
        Protected Overrides ReadOnly Property CreateParams As CreateParams
            Get
                Dim cp = MyBase.CreateParams
                cp.ExStyle = cp.ExStyle Or WS_EX_NOACTIVATE Or WS_EX_TOOLWINDOW
                Return cp
            End Get
        End Property
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then reloj.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    ''' <summary>Levanta el aviso flotante de éxito, centrado en la parte inferior del formulario y con el foco intacto.</summary>
    Public Sub Mostrar(frm As Form, texto As String)
        If frm Is Nothing OrElse frm.IsDisposed Then Return
        _creandoAviso = True
        Try
            Dim aviso As New AvisoFlotante("✓  " & texto)
            Dim r As Rectangle = frm.RectangleToScreen(frm.ClientRectangle)
            ' Centred horizontally, 28 px above the client bottom. With an 800 px client and a 200
            ' px notice, it sits 300 px from the left edge.
            aviso.Location = New Point(r.Left + (r.Width - aviso.Width) \ 2, r.Bottom - aviso.Height - 28)
            ' It is owned by the top-level window so it stays above it.
            aviso.Show(TryCast(If(frm.MdiParent, frm), IWin32Window))
        Catch
        Finally
            ' Reset even when creation fails, otherwise the hook would ignore dialogs from then
            ' on.
            _creandoAviso = False
        End Try
    End Sub

End Module
