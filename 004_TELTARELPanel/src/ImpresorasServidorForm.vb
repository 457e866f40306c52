Imports System.Net.Http

' Impresoras del servidor, vistas por el SERVICIO (no por el Panel): las cajas
' sin impresora propia mandan aqui sus tickets y sus reportes.
' Se muestran tanto las de tickets como las de hojas.
Public Class ImpresorasServidorForm
    Inherits Form

    Private ReadOnly cboTickets As New ComboBox()
    Private ReadOnly cboHojas As New ComboBox()
    Private ReadOnly lblEstado As New Label()
    ''' <summary>
    ''' Built when the form is constructed. A missing Panel key makes New throw before the window
    ''' exists. No schema or company is sent because the printers belong to the server.
    ''' </summary>
    Private ReadOnly api As New PanelApi(ServicioRp.PuertoHttp(), "", 0)

    Public Sub New()
        Text = "Impresoras del servidor"
        Width = 620 : Height = 320
        StartPosition = FormStartPosition.CenterScreen
        FormBorderStyle = FormBorderStyle.FixedDialog : MaximizeBox = False : MinimizeBox = False

        Controls.Add(New Label() With {.Text = "Las que ve el SERVICIO de este servidor. Las cajas sin impresora propia mandan aqui sus tickets y sus reportes.", .Left = 16, .Top = 14, .Width = 570, .Height = 36})
        Controls.Add(New Label() With {.Text = "Tickets", .Left = 16, .Top = 62, .Width = 130})
        cboTickets.SetBounds(150, 58, 430, 28) : cboTickets.DropDownStyle = ComboBoxStyle.DropDownList : Controls.Add(cboTickets)
        Controls.Add(New Label() With {.Text = "Hojas (reportes)", .Left = 16, .Top = 102, .Width = 130})
        cboHojas.SetBounds(150, 98, 430, 28) : cboHojas.DropDownStyle = ComboBoxStyle.DropDownList : Controls.Add(cboHojas)
        lblEstado.SetBounds(16, 140, 570, 56) : Controls.Add(lblEstado)

        Dim btnProbar As New Button() With {.Text = "Probar ticket", .Left = 16, .Top = 210, .Width = 130, .Height = 32}
        Dim btnProbarHoja As New Button() With {.Text = "Probar hoja", .Left = 152, .Top = 210, .Width = 130, .Height = 32}
        Dim btnGuardar As New Button() With {.Text = "Guardar", .Left = 400, .Top = 210, .Width = 90, .Height = 32}
        Dim btnCerrar As New Button() With {.Text = "Cerrar", .Left = 496, .Top = 210, .Width = 90, .Height = 32}
        Controls.AddRange({btnProbar, btnProbarHoja, btnGuardar, btnCerrar})
        AddHandler btnProbar.Click, Sub() Probar(hojas:=False)
        AddHandler btnProbarHoja.Click, Sub() Probar(hojas:=True)
        ' The label says Guardado only on success. A failure has already said why, in a message box
        ' or in the label.
        AddHandler btnGuardar.Click, Sub() If GuardarAhora() Then lblEstado.Text = "Guardado."
        AddHandler btnCerrar.Click, Sub() Close()
        AcceptButton = btnGuardar : CancelButton = btnCerrar

        ' Loading on Shown lets the window appear before the request starts.
        AddHandler Shown, AddressOf Cargar
    End Sub

    ' Llena un combo con la lista y deja elegida la indicada. Las elecciones
    ' viejas que no estan en la lista aparecen al final, para no perderlas en
    ' silencio al guardar.
    Private Shared Sub LlenarCombo(cbo As ComboBox, vacio As String, lista As List(Of String), elegida As String)
        cbo.Items.Clear()
        ' Index 0 is always the placeholder. Valor turns it back into "".
        cbo.Items.Add(vacio)
        For Each n In lista : cbo.Items.Add(n) : Next
        Dim ix = If(String.IsNullOrWhiteSpace(elegida), -1, cbo.Items.IndexOf(elegida))
        ' Example: lista {A, B} and elegida "C" gives items [placeholder, A, B, C] with index 3
        ' selected. An empty elegida selects index 0.
        If ix < 0 AndAlso Not String.IsNullOrWhiteSpace(elegida) Then cbo.Items.Add(elegida) : ix = cbo.Items.Count - 1
        cbo.SelectedIndex = If(ix >= 0, ix, 0)
    End Sub

    Private Shared Function Valor(cbo As ComboBox) As String
        Dim v = TryCast(cbo.SelectedItem, String)
        ' These texts must match the placeholders passed in Cargar, or a placeholder would be
        ' saved as a printer name.
        Return If(v Is Nothing OrElse v = "(ninguna)" OrElse v = "(automatica)", "", v)
    End Function

    Private Function GuardarAhora() As Boolean
        ' Until Cargar fills the combos there is nothing chosen to save.
        If cboTickets.Items.Count = 0 Then lblEstado.Text = "Cargando impresoras, espera un momento." : Return False
        Try
            ' Both combos are saved together on every call, never just one.
            api.Postear(Of Object)("/api/tickets/impresora-servidor", New With {.Elegida = Valor(cboTickets), .ElegidaHojas = Valor(cboHojas)})
            Return True
        Catch ex As Exception
            MessageBox.Show("No se pudo guardar: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End Try
    End Function

    ' Guarda lo elegido y luego imprime una hoja de prueba por ello.
    Private Sub Probar(hojas As Boolean)
        ' Saves first so the test uses what is on screen. A failed save has already warned and
        ' cancels the test.
        If Not GuardarAhora() Then Return   ' prueba lo que ya esta guardado
        Try
            Dim ruta = If(hojas, "/api/tickets/impresora-servidor/probar-hojas", "/api/tickets/impresora-servidor/probar")
            Dim r = api.Postear(Of ResultadoSimple)(ruta, Nothing)
            ' A reply with no body leaves the label empty.
            lblEstado.Text = If(r?.Mensaje, "")
        Catch ex As Exception
            MessageBox.Show("No se pudo probar: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Class Respuesta
        Public Property Elegida As String
        Public Property ElegidaHojas As String
        Public Property Disponibles As List(Of String)
    End Class

    Private Class ResultadoSimple
        Public Property Exito As Boolean
        Public Property Mensaje As String
    End Class

    Private Async Sub Cargar(sender As Object, e As EventArgs)
        Try
            ' La consulta puede tardar: va en segundo plano.
            Dim r = Await Task.Run(Function() api.Obtener(Of Respuesta)("/api/tickets/impresora-servidor"))
            ' A missing list is treated as empty, which leaves only the placeholders.
            Dim d = If(r?.Disponibles, New List(Of String))
            LlenarCombo(cboTickets, "(ninguna)", d, r?.Elegida)
            LlenarCombo(cboHojas, "(automatica)", d, r?.ElegidaHojas)
            lblEstado.Text = If(d.Count = 0, "El servicio no ve ninguna impresora. Si hay una instalada, instalala para todo el equipo (no por usuario) o comparte la cola.", d.Count & " impresora(s) visibles para el servicio.")
        Catch ex As Exception
            MessageBox.Show("No se pudo leer las impresoras del servidor: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' Without the list the form has nothing to save, so it closes.
            Close()
        End Try
    End Sub

End Class
