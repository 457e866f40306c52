Imports System.Threading

''' <summary>
''' La pantalla donde ESTA terminal decide a que servidor se conecta. Cada
''' terminal escoge el suyo: el programa es el mismo, cambia solo hacia que
''' servidor liga. Por eso el cajon va en blanco la primera vez; lo que
''' aparece guardado es la READECUACION de ESTA maquina, la que ella
''' conquisto o eligio.
'''
''' Importante que no nace "Nube" de nuevo: en version de nube nadie
''' configura nada, la direccion es fija del software y no hay pantalla. Esta
''' solo existe cuando el servidor puede estar en cualquier lado -negocio, o
''' nube en forma de servidor paralelo-, y entonces cada
''' terminal tenia que poder apuntar al suyo. Siempre respetar ese doble uso.
'''
''' QUE GUARDA: la direccion del servidor, nada mas. La conexion a la base de
''' datos NO se configura aqui. Esto es un cliente web puro: esta terminal le
''' pide al servidor por HTTP, no toca Firebird ni SQL Server; la base la
''' decide el servidor y vive en SU Panel ("Base de datos" / "Conexion"), en
''' el servidor. Pedirla aqui seria inventar una cadena multiplataforma que
''' no existe.
''' </summary>
Public Class ConfiguracionServidorForm
    Inherits Form

    Private ReadOnly txtUrl As New TextBox()
    Private ReadOnly btnProbar As New Button() With {.Text = "Probar conexion", .Width = 150, .Height = 32}
    Private ReadOnly btnBuscar As New Button() With {.Text = "Buscar en esta red", .Width = 180, .Height = 32}
    ' Es el repuesto cuando se sabe que un servidor ya no es de nadie: se quita
    ' de la LISTA de esta terminal y ya. No toca ningun servidor ni ningun otro.
    Private ReadOnly btnQuitar As New Button() With {.Text = "Quitar de la lista", .Width = 150, .Height = 32, .Visible = False}
    Private ReadOnly btnGuardar As New Button() With {.Text = "Guardar", .Width = 120, .Height = 32}
    Private ReadOnly btnCancelar As New Button() With {.Text = "Cancelar", .Width = 120, .Height = 32}
    Private ReadOnly lblResultado As New Label()
    Private ReadOnly lblArchivo As New Label() With {.ForeColor = Color.Gray}
    Private ReadOnly lblEncontrados As New Label() With {.ForeColor = Color.Gray}
    Private WithEvents lstEncontrados As New ListBox()

    Private probadaOk As Boolean = False
    Private ultimaProbada As String = ""
    Private ultimaEmpresa As String = ""
    Private buscando As Boolean = False

    Public Sub New()
        Text = "Conexion al servidor"
        StartPosition = FormStartPosition.CenterParent
        Width = 640
        Height = 500
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False

        Dim lblExplicacion As New Label() With {
            .Text = "Direccion del servidor TELTAREL al que se conecta esta terminal." & Chr(13) & Chr(10) &
                    "Buscala en la red, o escribela (ejemplo: http://192.168.1.50:5080).",
            .Left = 20, .Top = 16, .Width = 580, .Height = 36
        }

        UiHelpers.AgregarCampo(Me, "Direccion", 20, 66, txtUrl, 400, 24, 90, Nothing)
        txtUrl.Text = ClienteApi.UrlBase
        ' The handler is attached after the initial text is set, so loading the current address
        ' does not run InvalidarProbada.
        AddHandler txtUrl.TextChanged, Sub() InvalidarProbada()

        btnBuscar.Location = New Point(20, 106)
        AddHandler btnBuscar.Click, AddressOf Buscar
        btnProbar.Location = New Point(210, 106)
        AddHandler btnProbar.Click, AddressOf Probar
        btnQuitar.Location = New Point(370, 106)
        AddHandler btnQuitar.Click, AddressOf QuitarGuardado

        lblResultado.SetBounds(20, 148, 580, 44)

        lblEncontrados.SetBounds(20, 196, 580, 18)
        lblEncontrados.Font = New Font(Font.FontFamily, 8.0!)
        lblEncontrados.Text = "Servidores encontrados (doble clic para usar uno)"
        lstEncontrados.SetBounds(20, 216, 580, 130)
        lstEncontrados.IntegralHeight = False
        ' Es lo que con seguridad la red conoce de esta terminal: al abrir la
        ' pantalla ya estan los servidores donde antes la aceptaron -el suyo
        ' primero-. Sin ese arranque la pantalla nace vacia y solo el Buscar
        ' la llena: y cuando la terminal logra conectar por su cuenta, este
        ' cajon -alimentado por todos los que la red le entrega- ya trae el
        ' suyo. Es exactamente la falla que se quiere evitar.
        PintarGuardados()

        lblArchivo.SetBounds(20, 354, 580, 32)
        lblArchivo.Font = New Font(Font.FontFamily, 8.0!)
        lblArchivo.Text = "Se guarda en " & ConfigCliente.Ruta & " (esta maquina). Cada terminal tiene la suya." & Chr(13) & Chr(10) &
                          "La conexion a la base de datos no se configura aqui: es del servidor, y vive en su Panel."

        btnGuardar.Location = New Point(370, 412)
        AddHandler btnGuardar.Click, AddressOf Guardar
        btnCancelar.Location = New Point(496, 412)
        btnCancelar.DialogResult = DialogResult.Cancel

        Controls.AddRange(New Control() {
            lblExplicacion, btnBuscar, btnProbar, btnQuitar, lblResultado, lblEncontrados, lstEncontrados,
            lblArchivo, btnGuardar, btnCancelar
        })
        ' Enter tests the address instead of saving it.
        AcceptButton = btnProbar
        CancelButton = btnCancelar
        ConexionUI.ActivarSeleccionTextoAlEntrar(Me)
        TemaVisual.AplicarTema(Me)
    End Sub

    ' Busca por la red sin congelar la pantalla. Son varios segundos: la
    ' interfaz tiene que seguir viva para que se vea que avanza, y eso se
    ' logra cediendo el hilo -el await- y no corriendolo con DoEvents.
    Private Async Sub Buscar(ByVal sender As Object, ByVal e As EventArgs)
        ' The flag is set before the first await and cleared in Finally, so a second click while a
        ' search runs is ignored instead of starting a parallel search.
        If buscando Then Return
        buscando = True
        ' Probar is blocked while searching, but Guardar is not.
        btnBuscar.Enabled = False
        btnProbar.Enabled = False
        ' This also empties the saved servers painted on opening; after a search the list holds
        ' only found servers.
        lstEncontrados.Items.Clear()
        Cursor = Cursors.WaitCursor

        ' El puerto se toma del que pusieron, no se fuerza al 5080: si el
        ' servidor corre en otro puerto esta pantalla misma puede cambiartelo
        ' y se busca en el que quedo.
        Dim puerto As Integer = BuscadorServidores.PuertoDe(txtUrl.Text, 5080)
        lblResultado.ForeColor = Color.Gray
        lblResultado.Text = "Buscando servidores en el puerto " & puerto & " ..."

        Dim lista As List(Of BuscadorServidores.ServidorEncontrado) = Nothing
        Try
            lista = Await Task.Run(Function() BuscadorServidores.Buscar(puerto,
                Sub(hechas, total)
                    ' Progress reaches the screen only every 25th address and on the last one, so
                    ' the UI thread is not flooded. With 254 addresses that is 25, 50, … 250 and
                    ' 254: eleven updates.
                    If hechas Mod 25 <> 0 AndAlso hechas <> total Then Return
                    Try
                        ' The callback runs on the Task.Run thread, so the label is only touched
                        ' through BeginInvoke. BeginInvoke throws once the form's handle is gone,
                        ' and that is swallowed so a search still running after the dialog closes
                        ' does not fail.
                        BeginInvoke(Sub() lblResultado.Text =
                                    $"Buscando en el puerto {puerto} ... {hechas} de {total} direcciones.")
                    Catch
                    End Try
                End Sub, CancellationToken.None))
        Catch ex As Exception
            lblResultado.ForeColor = Color.Firebrick
            lblResultado.Text = "No se pudo buscar: " & ex.GetBaseException().Message
        Finally
            Cursor = Cursors.Default
            btnBuscar.Enabled = True
            btnProbar.Enabled = True
            buscando = False
        End Try

        ' Nothing here means the search threw, and the error text is already shown.
        If lista IsNot Nothing Then
            For Each s In lista
                lstEncontrados.Items.Add(s)
            Next

            If lista.Count = 0 Then
                lblResultado.ForeColor = Color.DarkOrange
                lblResultado.Text = "No contesto ningun servidor TELTAREL en esta red, en el puerto " & puerto & "." &
                                   Chr(13) & Chr(10) &
                                   "Si el servidor usa otro puerto, o esta en otra red, escribe la direccion completa arriba."
            Else
                lblResultado.ForeColor = Color.FromArgb(0, 130, 0)
                lblResultado.Text = lista.Count & " servidor(es) encontrado(s). Doble clic en el que le toca a esta terminal."
                If lista.Count = 1 Then
                    lstEncontrados.SelectedIndex = 0
                    PonerEnElCampo(lista(0))
                End If
            End If
        End If
    End Sub

    ' Repinta la lista de servidores que ya estan en este PC. Se llama al
    ' abrir la pantalla y al quitar uno; asi la pantalla nunca queda frente a
    ' una lista vieja.
    Private Sub PintarGuardados()
        lstEncontrados.Items.Clear()
        Dim guardados As List(Of ConfigCliente.ServidorConocido)
        Try
            ' An unreadable list is shown as empty so the dialog still opens.
            guardados = ConfigCliente.LeerServidores()
        Catch
            guardados = New List(Of ConfigCliente.ServidorConocido)
        End Try

        For Each s In guardados
            lstEncontrados.Items.Add(s)
        Next
        lblEncontrados.Text = If(guardados.Count = 0,
            "Servidores guardados: ninguno todavia. Busca en la red o escribe la direccion.",
            "Servidores guardados (doble clic para usar uno; Quitar de la lista borra el que ya no se ocupa)")
        ' Repainting leaves nothing selected, so there is nothing to remove until a saved entry is
        ' picked.
        btnQuitar.Visible = False
    End Sub

    Private Sub PonerGuardadoEnElCampo(ByVal s As ConfigCliente.ServidorConocido)
        txtUrl.Text = s.Url
        ' A saved server is not taken as tested, so Guardar asks for confirmation unless Probar
        ' succeeds first.
        probadaOk = False
        lblResultado.ForeColor = Color.Gray
        ' This is written after txtUrl.Text for the same reason: TextChanged may have just blanked
        ' the label.
        lblResultado.Text = (If(s.Nombre = "", s.Url, s.Url & "  ·  " & s.Nombre)) & Chr(13) & Chr(10) &
                            "Guardado en esta terminal. Doble clic lo prueba y lo usa."
        btnQuitar.Visible = True
    End Sub

    Private Sub QuitarGuardado(ByVal sender As Object, ByVal e As EventArgs)
        Dim guardado = TryCast(lstEncontrados.SelectedItem, ConfigCliente.ServidorConocido)
        If guardado IsNot Nothing Then
            Try
                ConfigCliente.OlvidarServidor(guardado.Url)
            Catch ex As Exception
                MessageBox.Show("No se pudo quitar: " & ex.GetBaseException().Message, Text,
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try

            lblResultado.ForeColor = Color.Gray
            ' Removing an entry does not change the address in use; the case-insensitive
            ' comparison decides whether to warn about that.
            lblResultado.Text = "Se quito " & guardado.Url & " de la lista de esta terminal." &
                                If(String.Equals(guardado.Url, ClienteApi.UrlBase, StringComparison.OrdinalIgnoreCase),
                                   Chr(13) & Chr(10) & "Sigue siendo la direccion en uso hasta que guardes otra.", "")
            ' Repainting shows only saved servers again and drops any search results from the
            ' list.
            PintarGuardados()
        End If
    End Sub

    Private Sub lstEncontrados_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lstEncontrados.SelectedIndexChanged
        ' The list holds two item types, found servers and saved ones. The type decides what a
        ' selection does, and only saved ones can be removed.
        Dim s = TryCast(lstEncontrados.SelectedItem, BuscadorServidores.ServidorEncontrado)
        If s IsNot Nothing Then
            btnQuitar.Visible = False
            PonerEnElCampo(s)
            Return
        End If

        Dim guardado = TryCast(lstEncontrados.SelectedItem, ConfigCliente.ServidorConocido)
        If guardado IsNot Nothing Then
            PonerGuardadoEnElCampo(guardado)
        End If
    End Sub

    ' El doble clic no solo pone la direccion: tambien la prueba de una vez,
    ' para que al cerrar el dialogo la terminal conecte con el servidor del
    ' que ella misma fue aceptada en la red, y no suelta " conectado.
    Private Sub lstEncontrados_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles lstEncontrados.DoubleClick
        Dim s = TryCast(lstEncontrados.SelectedItem, BuscadorServidores.ServidorEncontrado)
        If s IsNot Nothing Then
            PonerEnElCampo(s)
            ' Guardar goes ahead without a prompt because PonerEnElCampo marked this address as
            ' tested.
            Guardar(Nothing, EventArgs.Empty)
            Return
        End If

        Dim guardado = TryCast(lstEncontrados.SelectedItem, ConfigCliente.ServidorConocido)
        If guardado IsNot Nothing Then
            PonerGuardadoEnElCampo(guardado)
            Probar(Nothing, EventArgs.Empty)
            ' Probar blocks until it has a result. Only a successful test saves; on failure the
            ' message stays and nothing is written.
            If probadaOk Then Guardar(Nothing, EventArgs.Empty)
        End If
    End Sub

    Private Sub PonerEnElCampo(ByVal s As BuscadorServidores.ServidorEncontrado)
        txtUrl.Text = s.Url
        ' El que la red entrega ya vino probado y aceptado:
        ' marcarlo probado evita el " Guardar igual?" del camino del teclado.
        probadaOk = True
        ultimaProbada = s.Url
        ' Appending "" turns Nothing into an empty string. The database name stands in when there
        ' is no company name.
        Dim empresa As String = (s.Empresa & "").Trim()
        If empresa = "" Then empresa = (s.BaseDatos & "").Trim()
        ultimaEmpresa = empresa

        ' Green only when the database answers. Orange still leaves the entry marked as tested.
        lblResultado.ForeColor = If(s.BdAlcanzable, Color.FromArgb(0, 130, 0), Color.DarkOrange)
        Dim extra As String = ""
        If s.EsLocal Then
            extra = Chr(13) & Chr(10) & "Es el servidor de esta misma computadora: esta direccion no cambia aunque cambies de red."
        ElseIf BuscadorServidores.EsDeEstaMaquina(s.Ip) Then
            extra = Chr(13) & Chr(10) & "Ojo: es el servidor de esta misma computadora, por su direccion de red. Sirve, pero esa direccion cambia al cambiar de red; http://127.0.0.1:" & CStr(s.Puerto) & " no."
        End If
        lblResultado.Text = (If(empresa = "", s.Url, s.Url & "  ·  " & empresa)) & Chr(13) & Chr(10) &
                            (If(s.BdAlcanzable,
                               "Responde y su base de datos contesta. Presiona Guardar (o doble clic en la lista).",
                               "Responde, pero su BASE DE DATOS no contesta: la direccion es correcta, el problema esta alla.")) &
                            extra
    End Sub

    Private Sub Probar(ByVal sender As Object, ByVal e As EventArgs)
        Dim url As String = txtUrl.Text.Trim()
        lblResultado.ForeColor = Color.Gray
        lblResultado.Text = "Probando " & url & " ..."
        Cursor = Cursors.WaitCursor
        btnProbar.Enabled = False
        ' DoEvents lets the "Probando" text and the wait cursor paint before ProbarServidor blocks
        ' the UI thread.
        Application.DoEvents()
        Dim r As (ok As Boolean, mensaje As String, version As String, bdOk As Boolean, empresa As String)
        Try
            r = ClienteApi.ProbarServidor(url)
        Finally
            Cursor = Cursors.Default
            btnProbar.Enabled = True
        End Try

        ' Only r.ok counts as tested. A server whose database does not answer still passes and is
        ' saved without a prompt.
        probadaOk = r.ok
        ultimaProbada = url
        ultimaEmpresa = (r.empresa & "").Trim()

        If Not r.ok Then
            lblResultado.ForeColor = Color.Firebrick
            lblResultado.Text = "No hay servidor en esa direccion." & Chr(13) & Chr(10) & r.mensaje
            Return
        End If

        ' Appending "" turns a Nothing empresa into an empty string. Trim on r.empresa is only
        ' reached when it has content.
        Dim empresa As String = If((r.empresa & "").Trim() = "", "", "  ·  " & r.empresa.Trim())
        If r.bdOk Then
            lblResultado.ForeColor = Color.FromArgb(0, 130, 0)
            lblResultado.Text = "Responde. Version del sistema: " & r.version & empresa & Chr(13) & Chr(10) &
                                "Base de datos: alcanzable."
        Else
            lblResultado.ForeColor = Color.DarkOrange
            lblResultado.Text = "Responde (version " & r.version & ")" & empresa & " pero su BASE DE DATOS no contesta." & Chr(13) & Chr(10) &
                                "La direccion es correcta; el problema esta en el servidor."
        End If
    End Sub

    Private Sub Guardar(ByVal sender As Object, ByVal e As EventArgs)
        Dim url As String = txtUrl.Text.Trim().TrimEnd("/"c)

        ' Solo aviso si la direccion no se ha probado con exito.
        If probadaOk AndAlso url = ultimaProbada.TrimEnd("/"c) Then GoTo Aplicar

        If MessageBox.Show(
            "Esa direccion no se ha probado con exito." & Chr(13) & Chr(10) & Chr(13) & Chr(10) &
            "Si esta mal, esta terminal no va a poder entrar al sistema. ¿Guardarla de todos modos?",
            Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return

Aplicar:
        Try
            GuardarUrlEnArchivo(url)
        Catch ex As UnauthorizedAccessException
            MessageBox.Show("Windows no dejo escribir en " & ConfigCliente.Ruta & "." & Chr(13) & Chr(10) & Chr(13) & Chr(10) &
                            "Abre el punto de venta como administrador una vez, o pide que le den permiso de escritura a esa carpeta.",
                            "Sin permiso para guardar", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        Catch ex As Exception
            MessageBox.Show("No se pudo guardar: " & ex.GetBaseException().Message, "Error",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' La direccion nueva aplica de una vez, sin tener que cerrar el punto de
        ' venta: asi esta terminal queda conectada al servidor que acaba de
        ' configurar, sin soltar " conectado".
        ClienteApi.AplicarUrlServidor(url)

        ' Guardar la direccion en la lista de servidores conocidos de ESTA
        ' terminal, asi todo lo que se descubra por su cuenta queda recordado y
        ' no se pierda al cerrar la app. Solo guardamos la empresa cuando
        ' corresponde a la misma direccion probada; si el usuario escribio otra,
        ' esa se guarda sin nombre hasta recibirlo del servidor.
        Try
            ConfigCliente.RecordarServidor(url, If(url = ultimaProbada.TrimEnd("/"c), ultimaEmpresa, ""))
        Catch
        End Try

        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Shared Sub GuardarUrlEnArchivo(ByVal url As String)
        ClienteApi.GuardarUrlDeTerminal(url)
    End Sub

    Private Sub InvalidarProbada()
        ' Typing back exactly the tested text keeps the test valid. Any other text drops it and
        ' clears the result.
        If txtUrl.Text.Trim() <> ultimaProbada Then
            probadaOk = False
            lblResultado.Text = ""
        End If
    End Sub
End Class
