Public Module AvisoCorteReabierto

    Private anfitrion As Form
    Private franja As Form
    Private boton As Button
    Private actual As CorteReabiertoDTO

    ' No hace falta consultar todo el tiempo: alcanza con enterarse dentro del minuto.
    Private ReadOnly reloj As New Timer With {.Interval = 60000}

    ''' <summary>
    ''' Engancha el aviso a la ventana anfitriona: el aviso vive mientras esté
    ''' esa ventana. Sin permiso no hace nada.
    ''' </summary>
    Public Sub Iniciar(ventana As Form)
        If ventana Is Nothing OrElse Not Sesion.TienePermiso("posReabrirCorte") Then Return
        ' While the host is alive, a second call is ignored, so the handlers and the timer are not
        ' attached twice. Once FormClosed clears anfitrion, a new login can hook in again.
        If anfitrion IsNot Nothing AndAlso Not anfitrion.IsDisposed Then Return

        anfitrion = ventana
        AddHandler ventana.Shown, Sub() Revisar()
        AddHandler reloj.Tick, AddressOf AlTick
        reloj.Start()

        ' Al cerrarse la anfitriona se detiene el reloj, se cierra la franja y se
        ' liberan las referencias para un futuro login.
        AddHandler ventana.FormClosed, Sub()
                                           reloj.Stop()
                                           RemoveHandler reloj.Tick, AddressOf AlTick
                                           If franja IsNot Nothing AndAlso Not franja.IsDisposed Then franja.Close()
                                           franja = Nothing
                                           anfitrion = Nothing
                                       End Sub
    End Sub

    Private Sub AlTick(sender As Object, e As EventArgs)
        Revisar()
    End Sub

    Private Function Duena(ventana As Form) As Form
        ' For an MDI child, the banner follows the MDI parent, which holds the screen space.
        Return If(ventana.MdiParent, ventana)
    End Function

    ' Único punto que toca la franja: muestra u oculta según el DTO.
    Private Sub Pintar(ventana As Form, r As CorteReabiertoDTO)
        ' Atender reads this value, so when it is Nothing a click does nothing.
        actual = r

        If r Is Nothing Then
            If franja IsNot Nothing AndAlso Not franja.IsDisposed Then franja.Hide()
            Return
        End If

        CrearFranja(ventana)
        boton.Text = TextoDe(r)
        Acomodar()
        If Not franja.Visible Then franja.Show(Duena(ventana))
    End Sub

    Public Function TextoDe(r As CorteReabiertoDTO) As String
        If r Is Nothing Then Return ""
        Return "Trabajando en el corte #" & r.CajaSesionId & " de " & r.Cajero &
            If(r.Caja <> "", " (" & r.Caja & ")", "") & ": lo que captures cae ahi — tocar para cerrarlo de nuevo"
    End Function

    Private Sub CrearFranja(ventana As Form)
        ' Built once and reused, and only rebuilt after the host's FormClosed has closed and
        ' disposed it.
        If franja IsNot Nothing AndAlso Not franja.IsDisposed Then Return

        Dim morado As Color = Color.FromArgb(142, 68, 173)
        franja = New Form With {.FormBorderStyle = FormBorderStyle.None, .ShowInTaskbar = False,
                                .StartPosition = FormStartPosition.Manual, .BackColor = morado,
                                .Size = New Size(900, 56), .Text = "Corte reabierto"}

        boton = New Button With {.Dock = DockStyle.Fill, .FlatStyle = FlatStyle.Flat,
                                 .ForeColor = Color.White, .BackColor = morado,
                                 .Font = New Font("Segoe UI Semibold", 13),
                                 .Cursor = Cursors.Hand, .TextAlign = ContentAlignment.MiddleCenter}
        boton.FlatAppearance.BorderSize = 0
        franja.Controls.Add(boton)
        AddHandler boton.Click, Sub() Atender()

        ' Acompaña a la ventana que la ocupa: se acomoda al moverla o redimensionarla.
        Dim propietaria As Form = Duena(ventana)
        franja.Owner = propietaria
        AddHandler propietaria.Move, Sub() Acomodar()
        AddHandler propietaria.Resize, Sub() Acomodar()
    End Sub

    ' Geometría: pastilla centrada arriba de la ventana, 124 px debajo del borde
    ' superior del área cliente.
    Private Sub Acomodar()
        If franja Is Nothing OrElse franja.IsDisposed OrElse anfitrion Is Nothing OrElse anfitrion.IsDisposed Then Return

        Dim propietaria As Form = Duena(anfitrion)
        Dim area As Rectangle = propietaria.RectangleToScreen(propietaria.ClientRectangle)
        ' Width is 70% of the client area, kept between 480 and 1100. A 1000 px area gives 700 at
        ' a left offset of 150, 600 px gives 480, and 2000 px gives 1100.
        Dim ancho As Integer = Math.Max(480, Math.Min(1100, CInt(area.Width * 0.7)))
        franja.Bounds = New Rectangle(area.Left + (area.Width - ancho) \ 2, area.Top + 124, ancho, 56)
    End Sub

    ''' <summary>
    ''' La franja si y solo si está visible; si no, Nothing.
    ''' </summary>
    Public Function FranjaVisible() As Form
        If franja Is Nothing OrElse franja.IsDisposed OrElse Not franja.Visible Then Return Nothing
        Return franja
    End Function

    ''' <summary>
    ''' Arma la pantalla de corrección de corte para volver a cerrar el corte
    ''' indicado, con la fila que esa pantalla espera leer.
    ''' </summary>
    Public Function PantallaCerrarDeNuevo(cajaSesionId As Long) As CorregirCorteForm
        Dim r As CorteReabiertoDTO = ClienteApi.ObtenerCorteReabierto(cajaSesionId)
        Return New CorregirCorteForm(FilaDe(r), r)
    End Function

    Private Sub Atender()
        If anfitrion Is Nothing OrElse anfitrion.IsDisposed OrElse actual Is Nothing Then Return

        Try
            ' ShowDialog does not dispose the form, and Using does.
            Using pantalla As CorregirCorteForm = PantallaCerrarDeNuevo(actual.CajaSesionId)
                pantalla.ShowDialog(Duena(anfitrion))
            End Using
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Corte reabierto", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

        ' Checks right away so the banner hides once the shift is closed again, instead of waiting
        ' up to a minute.
        Revisar()
    End Sub

    Private Function FilaDe(r As CorteReabiertoDTO) As DataRow
        Dim tabla As New DataTable
        For Each c As String In {"sucursal", "caja", "cajero_apertura", "cajero_cierre"}
            tabla.Columns.Add(c, GetType(String))
        Next
        tabla.Columns.Add("id", GetType(Long))
        tabla.Columns.Add("fecha_cierre", GetType(DateTime))
        tabla.Columns.Add("efectivo_esperado", GetType(Decimal))
        tabla.Columns.Add("efectivo_contado", GetType(Decimal))
        tabla.Columns.Add("diferencia", GetType(Decimal))

        Dim fila As DataRow = tabla.NewRow
        fila("id") = r.CajaSesionId
        fila("sucursal") = r.Sucursal
        fila("caja") = r.Caja
        fila("cajero_apertura") = r.Cajero
        fila("cajero_cierre") = r.Cerro
        ' Without a close date, the cell stays DBNull.
        If r.FechaCierre.HasValue Then fila("fecha_cierre") = r.FechaCierre.Value
        fila("efectivo_esperado") = r.EsperadoAnterior
        fila("efectivo_contado") = r.ContadoAnterior
        fila("diferencia") = r.DiferenciaAnterior
        ' Adding the row attaches it to its table instead of leaving it detached.
        tabla.Rows.Add(fila)
        Return fila
    End Function

    ''' <summary>
    ''' Pide al servidor si hay un corte reabierto y refleja el resultado en la
    ''' franja. Silenciosa: cualquier falla se traduce en "nada que mostrar".
    ''' Si la anfitriona se cerró o cambió durante la espera, no pinta nada.
    ''' </summary>
    Public Async Sub Revisar()
        If anfitrion Is Nothing OrElse anfitrion.IsDisposed Then Return

        Dim ventana As Form = anfitrion
        Dim r As CorteReabiertoDTO
        Try
            r = Await Task.Run(Function() ClienteApi.ObtenerMiCorteReabierto())
            ' Task.Run keeps the server call off the UI thread, and the Await resumes on it, so
            ' this check and Pintar work with the controls there. Comparing by reference also
            ' drops a result that belongs to a previous login's window.
            If ventana.IsDisposed OrElse anfitrion IsNot ventana Then Return
            Pintar(ventana, r)
        Catch
        End Try
    End Sub

End Module
