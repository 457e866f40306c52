''' <summary>
''' Cuando la maquina tiene varias direcciones, el instalador no puede
''' adivinar cual es la red local: manda al operador a elegirla. El riesgo es
''' dar la de un tunel o unas pruebas (25.x), que no la van a alcanzar.
''' </summary>
Partial Public Class DireccionesForm

    ''' <summary>
    ''' Used only to build the URL in Usar.
    ''' </summary>
    Private ReadOnly puerto As Integer

    'Lo que el operador eligio. Si queda vacio es que cancelo.
    Public Property UrlElegida As String = ""

    ''' <summary>
    ''' The DireccionLocal objects themselves are added to the list, so each row shows the object's
    ''' ToString, and Usar reads the selected object back.
    ''' </summary>
    Public Sub New(direcciones As List(Of ServicioRp.DireccionLocal), puertoHttp As Integer)
        puerto = puertoHttp
        Text = "Direcciones de esta maquina"
        Width = 620
        Height = 380
        StartPosition = FormStartPosition.CenterParent
        MinimumSize = New Size(520, 320)

        Controls.Add(New Label With {
            .Text = "Elige por cual direccion van a entrar las terminales." & vbCrLf &
                    "La marcada como (red local) es la de la red de la tienda; un tunel o VPN no le sirve a una caja.",
            .Left = 16, .Top = 12, .Width = 572, .Height = 40, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right})

        lista.SetBounds(16, 58, 572, 200)
        lista.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        lista.Font = New Font("Consolas", 10.0F)
        lista.IntegralHeight = False
        AddHandler lista.DoubleClick, AddressOf Usar
        Controls.Add(lista)

        For Each d As ServicioRp.DireccionLocal In direcciones
            lista.Items.Add(d)
        Next
        ' Preselects the first address marked EsLan, otherwise the first entry; with an empty list
        ' there is no selection.
        Dim i As Integer = direcciones.FindIndex(Function(x) x.EsLan)
        lista.SelectedIndex = If(i >= 0, i, If(lista.Items.Count > 0, 0, -1))

        Controls.Add(New Label With {
            .Text = "Ojo: esta direccion cambia si el servidor cambia de red. En una instalacion real va IP fija o reserva DHCP.",
            .Left = 16, .Top = 266, .Width = 572, .Height = 30, .ForeColor = Color.Gray,
            .Font = New Font(Font.FontFamily, 8.0F),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right})

        Dim btnUsar As New Button With {.Text = "Usar esta", .Left = 348, .Top = 300, .Width = 120, .Height = 32, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        AddHandler btnUsar.Click, AddressOf Usar
        Controls.Add(btnUsar)

        Dim btnCancelar As New Button With {.Text = "Cancelar", .Left = 478, .Top = 300, .Width = 110, .Height = 32, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        ' Closing here leaves UrlElegida empty, which the caller reads as a cancel.
        AddHandler btnCancelar.Click, Sub() Close()
        Controls.Add(btnCancelar)

        ' Enter runs Usar and Esc runs the cancel button.
        AcceptButton = btnUsar
        CancelButton = btnCancelar
    End Sub

    ''' <summary>
    ''' Shared by double-click and the button; with no selection it does nothing.
    ''' </summary>
    Private Sub Usar(sender As Object, e As EventArgs)
        Dim d As ServicioRp.DireccionLocal = TryCast(lista.SelectedItem, ServicioRp.DireccionLocal)
        If d Is Nothing Then Return
        'Si no es la red local no detenemos al operador; solo le advertimos.
        If Not d.EsLan Then
            ' The default button is No, so pressing Enter on the warning keeps the dialog open.
            If MessageBox.Show(d.Ip & " no parece la direccion de la red local (es " & d.Adaptador & ")." & Environment.NewLine & Environment.NewLine &
                               "Una terminal en la tienda probablemente NO va a alcanzar esa direccion." & Environment.NewLine &
                               "Continuar de todos modos?",
                               "Direccion fuera de la red local",
                               MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        End If
        UrlElegida = "http://" & d.Ip & ":" & puerto
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
