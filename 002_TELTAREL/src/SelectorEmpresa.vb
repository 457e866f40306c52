''' <summary>
''' Selector de empresa por FK que reutiliza el mismo visual 
''' TextBox con lupa + popup de modBusquedaRapida
''' que ya usan las demás maestras.
''' </summary>
Public Class SelectorEmpresa

    Public Property EmpresaId As Integer

    Public ReadOnly Caja As TextBox
    ''' <summary>
    ''' Shared by every instance and loaded on the first lookup only. Refrescar clears it so the
    ''' next lookup reloads the list.
    ''' </summary>
    Private Shared cache As DataTable

    Public ReadOnly Property Boton As Button
        Get
            Return _boton
        End Get
    End Property

    Public Event Cambio As EventHandler

    Private _boton As Button
    Private ReadOnly incluirTodas As Boolean

    Public Sub New(Optional incluirTodas As Boolean = False)
        Caja = New TextBox With {.ReadOnly = True}
        Me.incluirTodas = incluirTodas
        ' With incluirTodas, Id 0 means all companies and shows "(todas)".
        Caja.Text = If(incluirTodas, "(todas)", "")
        Caja.TabStop = True
    End Sub

    ''' <summary>Agrega el campo (label + caja + lupa) al 
    ''' contenedor con el layout de AgregarCampo
    ''' del form y engancha el buscador.
    ''' </summary>
    Public Sub Colocar(form As Form, contenedor As Control, etiqueta As String,
                       left As Integer, top As Integer, ancho As Integer,
                       Optional anchoLabel As Integer = 95)
        UiHelpers.AgregarCampo(contenedor, etiqueta, left, top, Caja, ancho, 24, anchoLabel, Nothing)
        ' Boton stays Nothing until Colocar or ColocarEn runs.
        _boton = modBusquedaRapida.AgregarBotonBusqueda(form, Caja, "Buscar empresa (F9)",
                        Function() New BuscarEmpresaForm(Caja.Text, incluirTodas),
                        Sub(id) Elegir(id), Nothing)
    End Sub

    ''' <summary>Coloca la caja del selector a bounds exactos en el
    ''' contenedor y engancha el buscador.</summary>
    Public Sub ColocarEn(form As Form, contenedor As Control,
                         left As Integer, top As Integer,
                         ancho As Integer, alto As Integer,
                         Optional ancla As Control = Nothing)
        Caja.SetBounds(left, top, ancho, alto)
        contenedor.Controls.Add(Caja)
        _boton = modBusquedaRapida.AgregarBotonBusqueda(form, Caja, "Buscar empresa (F9)",
                        Function() New BuscarEmpresaForm(Caja.Text, incluirTodas),
                        Sub(id) Elegir(id), ancla)
    End Sub

    ''' <summary>Pone la empresa elegida y refleja su nombre en la caja.
    ''' </summary>
    Public Sub Fijar(id As Integer)
        ' Fijar never raises Cambio; only a pick made through the search popup does.
        EmpresaId = id
        Caja.Text = TextoDe(id)
    End Sub

    ''' <summary>Limpia el elegido y su texto</summary>
    Public Sub Limpiar()
        Fijar(0)
    End Sub

    Public ReadOnly Property HayEmpresa As Boolean
        Get
            Return EmpresaId > 0
        End Get
    End Property

    Private Sub Elegir(id As Integer)
        ' Picking the company already set raises no Cambio and does not refresh the text.
        If id = EmpresaId Then Return
        Fijar(id)
        RaiseEvent Cambio(Me, EventArgs.Empty)
    End Sub

    ''' <summary>Olvida la lista cacheada de empresas</summary>
    Public Shared Sub Refrescar()
        cache = Nothing
    End Sub

    Private Shared Function Catalogo() As DataTable
        If cache Is Nothing Then cache = ClienteApi.ObtenerCatalogoGenerico("tes_empresas", True)
        Return cache
    End Function

    ''' <summary>Nombre legible de una empresa a partir de su Id.</summary>
    Private Function TextoDe(id As Integer) As String
        ' Zero or negative ids show "(todas)" or blank, and HayEmpresa is False.
        If id <= 0 Then Return If(incluirTodas, "(todas)", "")
        ' Any failure loading or reading the catalog is swallowed, and the placeholder is shown
        ' instead, e.g. "(empresa 7)" for an id that is not found.
        Try
            For Each fila As DataRow In Catalogo().Rows
                If Convert.ToInt32(fila("id")) = id Then
                    Dim nom = Convert.ToString(fila("nombre"))
                    Dim cod = Convert.ToString(fila("codigo"))
                    ' Code "A1" with name "Norte" shows "A1 - Norte"; a blank code shows only the
                    ' name.
                    Return If(String.IsNullOrWhiteSpace(cod), nom, cod & " - " & nom)
                End If
            Next
        Catch
        End Try
        Return "(empresa " & id & ")"
    End Function

End Class
