''' <summary>
''' Busca checadores directamente en la red. Cada hallazgo cae en una
''' de tres sombrillas segun lo que el servidor midio:
'''   - NUEVO: ningun checador con ese serial. Se puede agregar.
'''   - CAMBIO_IP: el checador existe pero en otra IP. Al usarlo se corrige.
'''   - IP_OTRO_EQUIPO: esa IP y ese puerto pertenecen a otro serial.
'''     No se toca solo; hay que revisarlo a mano.
''' </summary>
Public Class BuscarRelojesRedForm
    Inherits Form

    ''' <summary>
    ''' El hallazgo que se eligio para agregarse al catalogo. Es Nothing si
    ''' el usuario no agrego a nadie (por ejemplo corrigio una IP).
    ''' </summary>
    Public Property Elegido As HallazgoRedDTO

    ''' <summary>
    ''' Not read or written anywhere in this class.
    ''' </summary>
    Public Property AsignarAId As Integer

    ''' <summary>True si en esta ventana se corrigio al menos una IP.</summary>
    Public Property SeCorrigio As Boolean

    Private ReadOnly txtRedes As New TextBox
    Private ReadOnly btnBuscar As New Button With {.Text = "Buscar"}
    Private ReadOnly lblEstado As New Label With {.AutoSize = False}
    Private ReadOnly grid As New DataGridView

    ''' <summary>
    ''' Starts empty so that Usar can check the grid row against the list before any search has
    ''' run.
    ''' </summary>
    Private hallazgos As List(Of HallazgoRedDTO) = New List(Of HallazgoRedDTO)

    Public Sub New()
        Me.Text = "Buscar checadores en la red"
        Me.Width = 900
        Me.Height = 560
        Me.MinimumSize = New Size(640, 400)
        Me.StartPosition = FormStartPosition.CenterScreen

        Dim lblRedes As New Label With {.Text = "Redes", .Left = 15, .Top = 18, .Width = 50}
        txtRedes.SetBounds(70, 14, 650, 26)
        txtRedes.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right

        btnBuscar.SetBounds(730, 12, 140, 30)
        btnBuscar.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        lblEstado.SetBounds(15, 48, 855, 22)
        lblEstado.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right

        grid.SetBounds(15, 76, 855, 400)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        modNominaUi.PrepararGrid(grid)

        Dim lblAyuda As New Label With {
            .Text = "Doble clic en un renglon para usarlo.",
            .Left = 15, .Top = 486, .Width = 500,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        }

        Me.Controls.AddRange({lblRedes, txtRedes, btnBuscar, lblEstado, grid, lblAyuda})
        Me.AcceptButton = btnBuscar

        AddHandler btnBuscar.Click, AddressOf Buscar
        AddHandler grid.CellDoubleClick, Sub(s, e)
                                             If e.RowIndex >= 0 Then Usar()
                                         End Sub
        AddHandler grid.KeyDown, Sub(s, e)
                                     If e.KeyCode = Keys.Enter Then
                                         e.SuppressKeyPress = True
                                         Usar()
                                     End If
                                 End Sub
        ' The networks are filled in once the window is visible, so a failed call only shows
        ' its message in the status label and the window still opens.
        AddHandler Me.Shown, Sub()
                                 Try
                                     txtRedes.Text = ClienteApi.ChecadoresRedesLocales()
                                 Catch ex As Exception
                                     lblEstado.Text = ex.Message
                                 End Try
                             End Sub

        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Buscar(sender As Object, e As EventArgs)
        ' The button stays off until the Finally, so a second click or Enter cannot start
        ' another search while this one runs.
        btnBuscar.Enabled = False
        lblEstado.Text = "Buscando... puede tardar unos segundos."
        Me.Cursor = Cursors.WaitCursor
        ' Lets the status text and wait cursor repaint before the blocking call below.
        Application.DoEvents()

        Try
            Dim resp As ResultadoBuscarRedDTO = ClienteApi.ChecadoresBuscarRed(txtRedes.Text.Trim())
            hallazgos = resp.Hallazgos

            Dim dt As New DataTable
            dt.Columns.Add("IP")
            dt.Columns.Add("Puerto", GetType(Integer))
            dt.Columns.Add("Serie")
            ' Usar changes these two cells by name, so their headers must stay exactly as
            ' written here.
            dt.Columns.Add("Que es")
            dt.Columns.Add("Al usarlo")

            For Each h As HallazgoRedDTO In hallazgos
                ' Only the cell shows the placeholder; an empty h.Serial is still what goes to
                ' the server when the IP is applied.
                dt.Rows.Add(h.Ip, h.Puerto, If(h.Serial = "", "(no se pudo leer)", h.Serial), h.Texto, Accion(h))
            Next
            grid.DataSource = dt
            lblEstado.Text = resp.Mensaje
        Catch ex As Exception
            lblEstado.Text = ex.Message
        Finally
            Me.Cursor = Cursors.Default
            btnBuscar.Enabled = True
        End Try
    End Sub

    Private Function Accion(h As HallazgoRedDTO) As String
        Select Case h.Estado
            Case "CAMBIO_IP" : Return "Actualizar IP"
            ' With candidates the user must pick an existing clock in Elegir; without them the
            ' find goes back to the caller to be added.
            Case "NUEVO" : Return If(h.Candidatos.Count > 0, "Asignar...", "Agregar")
            Case "IP_OTRO_EQUIPO" : Return "Revisar"
            ' Any other state, such as YA_REGISTRADO, has no action, and Usar does nothing for
            ' it.
            Case Else : Return ""
        End Select
    End Function

    Private Sub Usar()
        ' Grid rows are matched to hallazgos through their DataTable row, whose position keeps
        ' the order the table was built in even when the grid is sorted.
        Dim fila As DataRowView = If(grid.CurrentRow Is Nothing, Nothing, TryCast(grid.CurrentRow.DataBoundItem, DataRowView))
        Dim indice As Integer = If(fila Is Nothing, -1, fila.Row.Table.Rows.IndexOf(fila.Row))
        If indice < 0 OrElse indice >= hallazgos.Count Then Exit Sub
        Dim h = hallazgos(indice)

        Try
            Select Case h.Estado
                Case "CAMBIO_IP"
                    ClienteApi.ChecadoresAplicarIp(h.RegistradoId, h.Ip, h.Puerto, h.Serial)
                    ' The log text has to be built before RegistradoIp is overwritten below,
                    ' or it would record the new IP on both sides.
                    ClienteApi.RegistrarBitacora("CAMBIAR_IP", "chk_relojes", h.RegistradoId.ToString(),
                                                 h.RegistradoNombre & " " & h.RegistradoIp & " -> " & h.Ip)
                    SeCorrigio = True

                    ' Moving the find to YA_REGISTRADO means a second double click on this row
                    ' hits no Case and does nothing.
                    h.Estado = "YA_REGISTRADO"
                    h.RegistradoIp = h.Ip
                    h.Texto = "Ya registrado: " & h.RegistradoNombre
                    grid.CurrentRow.Cells("Que es").Value = h.Texto
                    grid.CurrentRow.Cells("Al usarlo").Value = ""
                    lblEstado.Text = "Listo: " & h.RegistradoNombre & " ahora esta en " & h.Ip & "."

                Case "NUEVO"
                    If h.Candidatos.Count > 0 Then
                        ' ¿Es uno de los checadores candidatos o uno nuevo?
                        Dim idElegido As Integer = Elegir(h)
                        ' Zero means the user picked "new clock", where Elegir already closed
                        ' this window, or shut the dialog without choosing.
                        If idElegido = 0 Then Exit Sub
                        ClienteApi.ChecadoresAplicarIp(idElegido, h.Ip, h.Puerto, h.Serial)
                        ClienteApi.RegistrarBitacora("CAMBIAR_IP", "chk_relojes", idElegido.ToString(), "asignado a " & h.Ip)
                        SeCorrigio = True
                        DialogResult = DialogResult.OK
                        Close()
                    Else
                        Elegido = h
                        DialogResult = DialogResult.OK
                        Close()
                    End If

                Case "IP_OTRO_EQUIPO"
                    MessageBox.Show("La IP " & h.Ip & " esta registrada a " & h.RegistradoNombre &
                                    ", pero el aparato que contesta tiene otro serial. Revisa en el catalogo cual es el correcto.",
                                    Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Select
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Cuando una serie no esta en el catalogo pero hay checadores candidatos:
    ''' se le pregunta al usuario y se regresa el Id del checador ya existente,
    ''' o cero si va a darse de alta aparte.
    ''' </summary>
    Private Function Elegir(h As HallazgoRedDTO) As Integer
        Using frm As New Form With {.Text = "A cual checador pertenece " & h.Ip & "?"}
            frm.Width = 460
            ' One 34 px step per candidate plus one for the "new" button, e.g. two candidates
            ' give 130 + 34 * 3 = 232.
            frm.Height = 130 + 34 * (h.Candidatos.Count + 1)
            frm.StartPosition = FormStartPosition.CenterScreen
            frm.FormBorderStyle = FormBorderStyle.FixedDialog
            frm.MaximizeBox = False
            frm.MinimizeBox = False

            Dim idDeEste As Integer = 0

            Dim posY As Integer = 14
            For Each c As RelojCandidatoDTO In h.Candidatos
                Dim boton As New Button With {.Text = c.Nombre & "  (estaba en " & c.Ip & ")", .Left = 15, .Top = posY, .Width = 410, .Height = 30}
                AddHandler boton.Click, Sub()
                                            ' Setting DialogResult closes the modal dialog, and
                                            ' idDeEste keeps the Id of the clicked candidate.
                                            idDeEste = c.Id
                                            frm.DialogResult = DialogResult.OK
                                        End Sub
                frm.Controls.Add(boton)
                posY += 34
            Next

            Dim botonNuevo As New Button With {.Text = "Ninguno: es un checador nuevo", .Left = 15, .Top = posY, .Width = 410, .Height = 30}
            AddHandler botonNuevo.Click, Sub()
                                             ' Setting Elegido here is what tells the code after
                                             ' ShowDialog that the user chose to add a new clock.
                                             Elegido = h
                                             frm.DialogResult = DialogResult.Cancel
                                         End Sub
            frm.Controls.Add(botonNuevo)

            TemaVisual.AplicarTema(frm)
            frm.ShowDialog(Me)

            ' Closing the dialog any other way leaves both idDeEste at zero and Elegido as
            ' Nothing, so this window stays open.
            If idDeEste = 0 AndAlso Elegido IsNot Nothing Then
                DialogResult = DialogResult.OK
                Close()
            End If
            Return idDeEste
        End Using
    End Function

End Class
