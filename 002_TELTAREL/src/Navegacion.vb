Imports System.Runtime.CompilerServices

''' <summary>
''' El regreso entre pantallas: la que se abrio desde otra recuerda de donde vino, y al cerrarse
''' le regresa el foco. En la ventana principal, un boton "← Regresar a ..." de la barra de menus
''' cierra la pantalla activa y vuelve a la anterior; fuera del MDI, la pantalla trae su propio
''' boton "← Regresar" que la cierra.
''' </summary>
Public Module Navegacion

    Private ReadOnly _anteriores As New ConditionalWeakTable(Of Form, Form)

    ''' <summary>El formulario se abrio desde anterior (Nothing: desde el menu).</summary>
    Public Sub Registrar(formulario As Form, anterior As Form)
        If formulario Is Nothing OrElse anterior Is Nothing OrElse anterior Is formulario Then Return
        _anteriores.Remove(formulario)
        _anteriores.Add(formulario, anterior)
        AddHandler formulario.FormClosed, Sub()
                                              If Not anterior.IsDisposed AndAlso anterior.Visible Then anterior.Activate()
                                          End Sub
    End Sub

    ''' <summary>De donde se abrio el formulario, si sigue abierto.</summary>
    Public Function Anterior(formulario As Form) As Form
        Dim a As Form = Nothing
        If formulario Is Nothing OrElse Not _anteriores.TryGetValue(formulario, a) Then Return Nothing
        Return If(a.IsDisposed, Nothing, a)
    End Function

    ''' <summary>
    ''' El boton de la barra de menus de la ventana MDI: se ve cuando la pantalla activa tiene a
    ''' donde regresar, y dice a cual.
    ''' </summary>
    Public Function CrearBoton(principal As Form) As ToolStripMenuItem
        Dim boton As New ToolStripMenuItem("← Regresar") With {.Visible = False}
        Dim actualizar = Sub()
                             Dim ant = Anterior(principal.ActiveMdiChild)
                             boton.Visible = ant IsNot Nothing
                             If ant IsNot Nothing Then boton.Text = "← Regresar a " & ant.Text
                         End Sub
        AddHandler principal.MdiChildActivate, Sub() actualizar()
        AddHandler boton.Click, Sub()
                                    Dim hija = principal.ActiveMdiChild
                                    If hija Is Nothing Then Return
                                    Dim ant = Anterior(hija)
                                    hija.Close()
                                    If ant IsNot Nothing AndAlso Not ant.IsDisposed Then ant.Activate()
                                    actualizar()
                                End Sub
        Return boton
    End Function

    ''' <summary>
    ''' El boton "← Regresar" dentro de la pantalla: se ve solo cuando la pantalla no esta dentro
    ''' de la ventana principal (ahi regresa el de la barra) y la cierra.
    ''' </summary>
    Public Function BotonDentro(formulario As Form) As Button
        Dim boton As New Button() With {.Text = "← Regresar", .Width = 120, .Height = 32, .Visible = formulario.MdiParent Is Nothing}
        AddHandler formulario.Shown, Sub() boton.Visible = formulario.MdiParent Is Nothing
        AddHandler boton.Click, Sub() formulario.Close()
        Return boton
    End Function

End Module
