Imports System.ComponentModel
Imports System.Runtime.CompilerServices

'''<summary>Ayuda a que la informacion de una pantalla se mantenga al dia sin que el usuario entre y salga de la ventana.
''' Dos partes que conviven (no se pisan entre si):
''' 1. Marca global: cuando se guarda algo en cualquier tabla, se hace "avisar". Asi cualquier pantalla
'''    (pendientes, agenda, recepcion, etc.) sabe que alguien hizo un cobro/programa/checa y puede
'''    reaccionar (refrescar la rejilla o avisar en el titulo).
''' 2. Recargar conservando seleccion: una sola rutina F5 que recuerda que fila estaba elegida,
'''    que opcion tenia cada menu, ejecuta la recarga de siempre de la pantalla y vuelve a poner la
'''    seleccion. Se usa con la tecla F5.
''' Las dos son opcionales y pasivas: hay que "enchufarlas" a cada pantalla de forma gradual.</summary>
Public Module CambiosEnVivo

    '=================================================================
    ' 1. MARCA GLOBAL - "alguien guardo algo"
    '=================================================================
    Private _marca As Long = 0L

    '''<summary>Empuja hacia arriba el cambio. Llamalo cada que guardaste o borraste un
    ''' registro en cualquier modulo (programar, cobrar, vender, checar, cambiar estatus, etc.).</summary>
    Public Sub Anotar()
        ' Interlocked so that saves from any thread are all counted. Screens only compare the
        ' value for inequality, so the exact count never matters.
        Threading.Interlocked.Increment(_marca)
    End Sub

    '''<summary>Numero actual de cambios que se han "empujado". Sirve para ver si hay novedad
    ''' desde que la consultaste (cuando entras a una pantalla o cuando cambia la marca).</summary>
    Public ReadOnly Property Marca As Long
        Get
            ' A Long read is not atomic in a 32-bit process; Interlocked.Read avoids seeing
            ' half an update.
            Return Threading.Interlocked.Read(_marca)
        End Get
    End Property

    '=================================================================
    ' 2. RECARGAR CONSERVANDOSE EN DONDE VA EL USUARIO
    '=================================================================
    ' <summary>SoloF5: solo se le agrega a la pantalla una tecla F5 con la misma forma de CambiosEnVivo:
    ' se recuerda que fila estaba, que opcion tenia cada menu, se ejecuta la recarga y se vuelve a poner
    ' la seleccion. Sin aviso en el titulo ni recarga al activarse la pantalla.</summary>
    Public Sub SoloF5(formulario As Form, recargar As Action)
        If formulario Is Nothing OrElse recargar Is Nothing Then Return
        ' Prevents attaching a second handler, which would reload twice per key press.
        If TieneF5(formulario) Then Return
        MarcarQueYaTieneF5(formulario)
        formulario.KeyPreview = True
        AddHandler formulario.KeyDown,
            Sub(remitente As Object, e As KeyEventArgs)
                If e.KeyCode <> Keys.F5 Then Return
                e.Handled = True
                Try : RecargarConservandoSeleccion(formulario, recargar) : Catch : End Try
            End Sub
    End Sub

    '''<summary>Enchufa a una pantalla su forma de "recargar como siempre".
    ''' - Tecla F5: recuerda que fila estaba, que opcion tenias en cada menu (Especialidad, Consultorio,
    '''   etc.), ejecuta la recarga y vuelve a poner la seleccion.
    ''' - Al activarse la pantalla, si alguien empujo un cambio: si hay una captura en proceso
    '''   (hayCapturaViva) no se recarga sola para no moverle nada a mitad del tecleo y solo se pinta
    '''   un aviso en el titulo invitando a pulsar F5; si no, se recarga sola.</summary>
    Public Sub Vincular(formulario As Form, recargar As Action, Optional hayCapturaViva As Func(Of Boolean) = Nothing)
        If formulario Is Nothing OrElse recargar Is Nothing Then Return
        ' Marking here makes AplicarF5Automatico skip this form, so it never gets a second F5
        ' handler.
        MarcarQueYaTieneF5(formulario)
        Dim tituloOriginal As String = formulario.Text
        ' Changes pushed before this point do not count; only later ones trigger a reload or
        ' the title notice.
        Dim marcaVista As Long = Marca

        Dim refrescarAhora As New Action(
            Sub()
                Try : RecargarConservandoSeleccion(formulario, recargar) : Catch : End Try
                ' The mark and title are reset even if the reload threw, so a failing reload
                ' does not retry on every activation.
                marcaVista = Marca
                formulario.Text = tituloOriginal
            End Sub)

        AddHandler formulario.Activated, Sub()
                                             If Marca <> marcaVista Then
                                                 If hayCapturaViva IsNot Nothing AndAlso hayCapturaViva() Then
                                                     ' Built from the title captured at link time. Any
                                                     ' title the form sets later is overwritten here, on
                                                     ' refresh and on close.
                                                     formulario.Text = tituloOriginal & "   •   hay cambios nuevos — F5 para actualizar"
                                                 Else
                                                     ' A reload only happens on activation, so a screen
                                                     ' that stays focused does not react until it is
                                                     ' reactivated or F5 is pressed.
                                                     refrescarAhora()
                                                 End If
                                             End If
                                         End Sub

        formulario.KeyPreview = True
        AddHandler formulario.KeyDown, Sub(remitente As Object, e As KeyEventArgs)
                                           If e.KeyCode <> Keys.F5 Then Return
                                           e.Handled = True
                                           refrescarAhora()
                                       End Sub

        AddHandler formulario.FormClosed, Sub()
                                              formulario.Text = tituloOriginal
                                          End Sub
    End Sub

    Private Sub MarcarQueYaTieneF5(frm As Form)
        ' Anota que la pantalla ya cuenta con F5. La tabla debil no retiene la pantalla: la entrada
        ' desaparece cuando la pantalla se libera.
        Dim validador As Object = Nothing
        ' ConditionalWeakTable.Add throws on a duplicate key, so the key is checked first.
        If Not conF5.TryGetValue(frm, validador) Then
            conF5.Add(frm, New Object())
        End If
    End Sub

    Public Function TieneF5(frm As Form) As Boolean
        If frm Is Nothing Then Return False
        Dim validador As Object = Nothing
        Return conF5.TryGetValue(frm, validador)
    End Function

    '''<summary>Marca que la pantalla NO lleva F5 a proposito. Queda exenta y cuenta como que ya
    ''' tiene F5, asi el F5 automatico no la toca.</summary>
    Public Sub NoAplica(frm As Form)
        If frm Is Nothing Then Return
        Dim validador As Object = Nothing
        If Not exentas.TryGetValue(frm, validador) Then exentas.Add(frm, New Object())
        ' Exempt forms also count as having F5, so SoloF5 and AplicarF5Automatico leave them
        ' alone.
        MarcarQueYaTieneF5(frm)
    End Sub

    Public Function EstaExenta(frm As Form) As Boolean
        If frm Is Nothing Then Return False
        Dim lleva As Object = Nothing
        Return exentas.TryGetValue(frm, lleva)
    End Function

    '''<summary>Una pantalla "debe" tener F5 cuando no esta exenta y es una pantalla de listado
    ''' (tiene una rejilla de buen tamaño).</summary>
    Public Function DeberiaTenerF5(frm As Form) As Boolean
        Return frm IsNot Nothing AndAlso Not EstaExenta(frm) AndAlso EsPantallaDeListado(frm)
    End Function

    Private ReadOnly exentas As New Runtime.CompilerServices.ConditionalWeakTable(Of Form, Object)()
    Private ReadOnly conF5 As New Runtime.CompilerServices.ConditionalWeakTable(Of Form, Object)()

    Private ReadOnly NombresDeCarga As String() = {"Cargar", "CargarDatos", "CargarTodo", "CargarLista", "CargarRegistros", "Recargar", "RecargarDatos", "Refrescar", "CargarCatalogos", "CargarCombos"}
    Private ReadOnly PalabrasDeRelectura As String() = {"actualizar", "refrescar", "consultar", "buscar", "filtrar"}

    '''<summary>Da F5 automatico a una pantalla que no se toco a mano. Solo opera si la pantalla tiene una
    ''' manera de recargar a la manera de siempre (una rutina de llenado sin parametros o un PerformClick
    ''' sobre su boton "Actualizar"). Si ya tiene F5 (TieneF5), queda intacta.</summary>
    Public Sub AplicarF5Automatico(frm As Form)
        If frm Is Nothing OrElse TieneF5(frm) Then Return
        Dim recargar As Action = ComoSeRecarga(frm)
        If recargar Is Nothing Then Return
        MarcarQueYaTieneF5(frm)
        frm.KeyPreview = True
        AddHandler frm.KeyDown,
            Sub(remitente As Object, e As KeyEventArgs)
                If e.KeyCode <> Keys.F5 Then Return
                e.Handled = True
                Try : RecargarConservandoSeleccion(frm, recargar) : Catch : End Try
            End Sub
    End Sub

    Private Function ComoSeRecarga(frm As Form) As Action
        ' Primero se busca una rutina de carga conocida sin parametros que no devuelva nada; las que
        ' piden parametros no se llaman. Si no hay, se busca el boton Actualizar.
        For Each nombre As String In NombresDeCarga
            ' Type.EmptyTypes matches only parameterless overloads. The first name in
            ' NombresDeCarga wins, so Cargar is preferred over Refrescar when both exist.
            Dim halla As Reflection.MethodInfo = frm.GetType().GetMethod(nombre,
                Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or
                Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.FlattenHierarchy, Nothing, Type.EmptyTypes, Nothing)
            ' Functions are skipped; only Subs are accepted.
            If halla IsNot Nothing AndAlso halla.ReturnType Is GetType(Void) Then
                ' Errors from the routine come back wrapped by Invoke and are swallowed by the
                ' F5 handler.
                Return Sub() halla.Invoke(frm, Nothing)
            End If
        Next
        Dim boton As Button = BotonDeRelectura(frm)
        If boton Is Nothing Then Return Nothing
        Return Sub()
                   ' The button was found earlier, so its state is checked again at press
                   ' time.
                   If boton.Enabled AndAlso boton.Visible Then boton.PerformClick()
               End Sub
    End Function

    Private Function BotonDeRelectura(frm As Form) As Button
        ' A button is only used on listing screens; a load routine is used on any form.
        If Not EsPantallaDeListado(frm) Then Return Nothing
        Dim botones = TodosLosControles(frm).OfType(Of Button)().
            Where(Function(b) _
                b.Visible AndAlso b.Enabled AndAlso
                Not String.IsNullOrEmpty(b.Text)).ToList()
        ' Word order sets priority: an "Actualizar" button beats a "Buscar" one.
        For Each palabra As String In PalabrasDeRelectura
            Dim halla = botones.FirstOrDefault(
                Function(b) _
                    b.Text.ToLowerInvariant().Contains(palabra) AndAlso
                    Not b.Text.ToLowerInvariant().Contains("aplicar"))
            If halla IsNot Nothing Then Return halla
        Next
        Return Nothing
    End Function

    Private Function EsPantallaDeListado(frm As Form) As Boolean
        ' Uses the current layout size, for example 300x120 passes and 299x500 does not. A
        ' grid that is shrunk or collapsed makes the form stop counting as a listing.
        Return TodosLosControles(frm).OfType(Of DataGridView)().
            Any(Function(g) g.Width >= 300 AndAlso g.Height >= 120)
    End Function

    Private Iterator Function TodosLosControles(raiz As Control) As IEnumerable(Of Control)
        For Each control As Control In raiz.Controls
            Yield control
            If control.HasChildren Then
                For Each hijo As Control In TodosLosControles(control)
                    Yield hijo
                Next
            End If
        Next
    End Function

    Private Sub RecargarConservandoSeleccion(contenedor As Control, recargar As Action)
        Dim combos As List(Of ComboBox) = TodosLosCombos(contenedor).ToList()
        Dim valores As Dictionary(Of ComboBox, Object) = combos.ToDictionary(Function(c) c, Function(c) c.SelectedValue)
        Dim rejillas As List(Of DataGridView) = TodasLasRejillas(contenedor).ToList()
        ' The first column is taken as the row key, even if it is hidden.
        Dim llaves As Dictionary(Of DataGridView, Object) = rejillas.ToDictionary(Function(g) g, AddressOf LlaveDeFilaActual)

        ' If this throws, no selection is restored; the callers swallow the error.
        recargar()

        For Each combo As ComboBox In combos
            Dim valor As Object = valores(combo)
            ' Combos without a DataSource or with no value are left alone. Equal values are
            ' skipped so no extra change event fires.
            If valor IsNot Nothing AndAlso combo.DataSource IsNot Nothing AndAlso Not Object.Equals(combo.SelectedValue, valor) Then
                Try
                    combo.SelectedValue = valor
                Catch
                End Try
            End If
        Next
        ' Grids are restored after the combos. If a combo's change handler reloads the grid,
        ' the row is placed after that reload.
        For Each rejilla As DataGridView In rejillas
            DevolverFilaActual(rejilla, llaves(rejilla))
        Next
    End Sub

    Private Function LlaveDeFilaActual(grid As DataGridView) As Object
        Try
            ' With no current row or no columns, there is no key, so that grid is not
            ' repositioned later.
            If grid.CurrentRow Is Nothing OrElse grid.Columns.Count = 0 Then Return Nothing
            Return grid.CurrentRow.Cells(0).Value
        Catch
            Return Nothing
        End Try
    End Function

    Private Sub DevolverFilaActual(grid As DataGridView, llave As Object)
        ' A DBNull key cannot identify a row.
        If llave Is Nothing OrElse llave Is DBNull.Value Then Return
        Try
            ' When the reload already left the same row current, nothing moves.
            If Object.Equals(LlaveDeFilaActual(grid), llave) Then Return
            For Each fila As DataGridViewRow In grid.Rows
                ' Object.Equals compares boxed values by type too: an Integer 5 key does not
                ' match a Long 5 cell.
                If Not fila.IsNewRow AndAlso Object.Equals(fila.Cells(0).Value, llave) Then
                    Dim columna As DataGridViewColumn =
                        grid.Columns.Cast(Of DataGridViewColumn)().
                        FirstOrDefault(Function(c) c.Visible)
                    If columna Is Nothing Then Return
                    ' This can throw, for example if validation refuses to leave the current
                    ' cell; the error is swallowed and the row stays where it was.
                    grid.CurrentCell = fila.Cells(columna.Index)
                    Return
                End If
            Next
        Catch
        End Try
    End Sub

    Private Iterator Function TodasLasRejillas(contenedor As Control) As IEnumerable(Of DataGridView)
        For Each control As Control In contenedor.Controls
            Dim rejilla As DataGridView = TryCast(control, DataGridView)
            If rejilla IsNot Nothing Then Yield rejilla
            If control.HasChildren Then
                For Each hija As DataGridView In TodasLasRejillas(control)
                    Yield hija
                Next
            End If
        Next
    End Function

    Private Iterator Function TodosLosCombos(contenedor As Control) As IEnumerable(Of ComboBox)
        For Each control As Control In contenedor.Controls
            Dim combo As ComboBox = TryCast(control, ComboBox)
            If combo IsNot Nothing Then Yield combo
            If control.HasChildren Then
                For Each hijo As ComboBox In TodosLosCombos(control)
                    Yield hijo
                Next
            End If
        Next
    End Function

End Module
