''' <summary>
''' Selector de tercero (cliente o proveedor) por FK que reutiliza el mismo
''' visual TextBox + lupa + popup de modBusquedaRapida que
''' ya usan las demás maestras.
''' </summary>
Public Class SelectorTercero

    ''' <summary>
    ''' A value of 0 or less means nothing is chosen; HayElegido and Fijar both treat it that way.
    ''' </summary>
    Public Property Id As Integer
    Public Property Nombre As String = ""

    Public ReadOnly Caja As TextBox

    Public ReadOnly Property Boton As Button
        Get
            Return _boton
        End Get
    End Property

    Public ReadOnly Property BotonAlta As Button
        Get
            Return _alta
        End Get
    End Property

    Public Event Cambio As EventHandler
    ''' <summary>
    ''' Both buttons stay Nothing until ColocarEn runs, so Boton and BotonAlta return Nothing before
    ''' that.
    ''' </summary>
    Private _boton As Button
    Private _alta As Button
    Private ReadOnly esProveedor As Boolean


    Public Sub New(esProveedor As Boolean)
        Caja = New TextBox With {.ReadOnly = True}
        Caja.TabStop = True
        Me.esProveedor = esProveedor
    End Sub

    ''' <summary>"Cliente" ó "Proveedor", según el SelectorTercero.</summary>
    Public ReadOnly Property Etiqueta As String
        Get
            Return If(esProveedor, "Proveedor", "Cliente")
        End Get
    End Property

    ''' <summary>Coloca la caja, el botón de alta y la lupa de búsqueda
    ''' rápida a bounds exactos en el contenedor y engancha
    ''' el buscador. Devuelve el borde derecho de la lupa.
    ''' </summary>
    Public Function ColocarEn(form As Form,
                         contenedor As Control,
                         left As Integer, top As Integer,
                         ancho As Integer) As Integer
        ' The height is fixed at 26, and both buttons copy Caja.Height, so they come out as
        ' squares.
        Caja.SetBounds(left, top, ancho, 26)
        contenedor.Controls.Add(Caja)


        ' The row is laid out as caja, then alta 4 px to its right, then the lupa 4 px further on.
        ' For example, left 10 and ancho 200 put the caja's right edge at 210, alta at 214–240 and
        ' the lupa at 244–270, so the function returns 270.
        _alta = modAltaRapidaCombo.CrearBotonAltaRapida(If(esProveedor, "Agregar proveedor nuevo", "Agregar cliente nuevo"))
        _alta.Location = New Point(Caja.Right + 4, Caja.Top)
        _alta.Size = New Size(26, Caja.Height)
        contenedor.Controls.Add(_alta)
        If esProveedor Then
            ' When a new record is created through the quick-add form, its id goes to Fijar with
            ' avisar True. The name is then looked up from the list and Cambio is raised.
            modAltaRapidaCombo.VincularAltaRapida(_alta, "posProveedores",
                       Function() New ProveedoresForm(Nothing, Nothing),
                       Sub()
                       End Sub,
                       Sub(nuevo) Fijar(nuevo, True))
        Else
            modAltaRapidaCombo.VincularAltaRapida(_alta, "posClientes",
                       Function() New ClientesForm(Nothing),
                       Sub()
                       End Sub,
                       Sub(nuevo) Fijar(nuevo, True))
        End If

        _boton = modBusquedaRapida.CrearBotonBusqueda(If(esProveedor, "Buscar proveedor (F9)", "Buscar cliente (F9)"))
        _boton.Location = New Point(_alta.Right + 4, Caja.Top)
        _boton.Size = New Size(26, Caja.Height)
        contenedor.Controls.Add(_boton)
        ' Clicking the lupa, pressing F9 or Enter in the box, and double-clicking the box all open
        ' the same search.
        AddHandler _boton.Click, Sub() Buscar(form)
        AddHandler Caja.KeyDown,
            Sub(s, e)
                If e.KeyCode = Keys.F9 OrElse e.KeyCode = Keys.Enter Then
                    ' This stops F9 or Enter from also reaching the read-only box as a normal
                    ' keystroke.
                    e.SuppressKeyPress = True
                    Buscar(form)
                End If
            End Sub
        AddHandler Caja.DoubleClick, Sub() Buscar(form)

        Return _boton.Right
    End Function

    ''' <summary>Abre el buscador de cliente/proveedor y, al elegir,
    ''' fija Id y Nombre.</summary>
    Public Sub Buscar(dueno As Form)
        If esProveedor Then
            Using f As New BuscarProveedorForm("",
                        Sesion.EmpresaActivaId, False, Nothing, False, False)
                ' A cancelled dialog or an id of 0 or less leaves Id, Nombre and the box untouched
                ' and raises no event.
                If f.ShowDialog(dueno) <> DialogResult.OK OrElse f.SelectedProveedorId <= 0 Then Return
                ' This is read inside the Using block, so the properties are taken before the
                ' dialog is disposed.
                Elegir(f.SelectedProveedorId, f.SelectedNombre)
            End Using
        Else
            Using f As New BuscarClienteForm("", Sesion.EmpresaActivaId, False)
                If f.ShowDialog(dueno) <> DialogResult.OK OrElse f.SelectedClienteId <= 0 Then Return
                Elegir(f.SelectedClienteId, f.SelectedNombre)
            End Using
        End If
    End Sub

    Private Sub Elegir(nuevoId As Integer, nombreElegido As String)
        ' When the search returns no name, Fijar looks the name up by id and still raises Cambio.
        If String.IsNullOrWhiteSpace(nombreElegido) Then
            Fijar(nuevoId, True)
            Return
        End If
        Me.Id = nuevoId
        Me.Nombre = nombreElegido
        Caja.Text = nombreElegido
        ' Unlike Fijar, this path raises Cambio on every accepted search, even when the same id is
        ' chosen again.
        RaiseEvent Cambio(Me, EventArgs.Empty)
    End Sub

    ''' <summary>Pone el tercero elegido y refleja su nombre en la
    ''' caja.</summary>
    Public Sub Fijar(nuevoId As Integer, Optional avisar As Boolean = False)
        ' Each call reloads the whole client or supplier list and scans it row by row for the id.
        Id = nuevoId
        Nombre = ""
        If nuevoId > 0 Then
            ' Any failure while loading or converting is swallowed, and the placeholder below is
            ' used instead.
            Try
                Dim tabla = If(esProveedor, ClienteApi.ObtenerProveedoresParaCombo(), ClienteApi.ObtenerClientesParaCombo())
                For Each fila As DataRow In tabla.Rows
                    If Convert.ToInt32(fila("id")) = nuevoId Then
                        Nombre = Convert.ToString(fila("nombre"))
                        Exit For
                    End If
                Next
            Catch
            End Try
            ' For example, supplier 42 not found gives "(proveedor 42)". For an id of 0 or less,
            ' Nombre stays "" and the box is cleared.
            If Nombre = "" Then Nombre = "(" & Etiqueta.ToLowerInvariant() & " " & nuevoId & ")"
        End If
        Caja.Text = Nombre
        ' avisar defaults to False, so loading a value from code stays silent unless the caller
        ' asks for the event.
        If avisar Then RaiseEvent Cambio(Me, EventArgs.Empty)
    End Sub

    ''' <summary>True si hay un tercero elegido.</summary>
    Public ReadOnly Property HayElegido As Boolean
        Get
            Return Me.Id > 0
        End Get
    End Property

End Class
