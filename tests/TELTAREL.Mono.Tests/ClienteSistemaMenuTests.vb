' Opens the Sistema forms against the built server, reads their private controls by reflection and
' checks through ClienteApi that each change was stored. Avisos runs an action while a timer
' closes any message box the action raises and collects its text, so each step can also assert
' that no notice appeared.
Imports System.Reflection
Imports System.Windows.Forms

' 002: the Sistema screens of the main menu on the built server: an initial check box changed on its screen is
' saved for the next screens, and an API key generated on its screen is shown once and listed.
Public Class ClienteSistemaMenuTests
    Implements IClassFixture(Of ServidorDelCliente)

    ''' <summary>
    ''' The fixture is accepted but not kept, because the tests reach the server through ClienteApi.
    ''' </summary>
    Public Sub New(s As ServidorDelCliente)
    End Sub

    ''' <summary>
    ''' Reads a private instance field by name. A wrong name makes GetField return Nothing, and the
    ''' call then throws.
    ''' </summary>
    Private Shared Function Campo(Of T)(forma As Form, nombre As String) As T
        Return DirectCast(forma.GetType().GetField(nombre, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(forma), T)
    End Function

    ''' <summary>Corre la accion cerrando cada aviso que abra; devuelve sus textos.</summary>
    Private Shared Function Avisos(accion As Action) As List(Of String)
        Dim textos As New List(Of String)
        Using reloj As New Timer With {.Interval = 200}
            AddHandler reloj.Tick, Sub()
                                       ' Message boxes are found by the type name MessageBoxForm.
                                       ' The list is copied with ToList because clicking a button
                                       ' closes the box and changes OpenForms during the loop.
                                       For Each cuadro In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.GetType().Name = "MessageBoxForm" AndAlso x.Visible).ToList()
                                           ' A notice's text is taken as all of its string fields
                                           ' joined by spaces, and then its last button closes it.
                                           textos.Add(String.Join(" ", cuadro.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic).
                                               Where(Function(c) c.FieldType Is GetType(String)).Select(Function(c) CStr(c.GetValue(cuadro)))))
                                           cuadro.Controls.OfType(Of Button)().Last().PerformClick()
                                       Next
                                   End Sub
            reloj.Start()
            accion()
            ' DoEvents lets pending messages, such as a tick that is due, run before the timer is
            ' disposed.
            Application.DoEvents()
        End Using
        Return textos
    End Function

    <Fact>
    Public Sub CasillasIniciales_LaCasillaQueSeCambiaQuedaGuardada()
        Using forma As New TELTAREL.CasillasInicialesForm()
            Assert.Empty(Avisos(Sub() forma.Show()))
            Dim grid = Campo(Of DataGridView)(forma, "grid")
            Dim casilla = DirectCast(grid.Rows(0).DataBoundItem, TELTAREL.CasillaInicialDTO)
            Dim antes = casilla.Valor
            ' Changing the cell must save at once with no notice. The value is then read back from
            ' the server and must be flipped and flagged as Cambiada.
            Assert.Empty(Avisos(Sub() grid.Rows(0).Cells("Valor").Value = Not antes))
            Dim guardada = TELTAREL.ClienteApi.ObtenerCasillasIniciales().Single(Function(c) c.Clave = casilla.Clave)
            Assert.Equal(Not antes, guardada.Valor)
            Assert.True(guardada.Cambiada)
        End Using
    End Sub

    <Fact>
    Public Sub TokensApi_LaLlaveGeneradaSeMuestraUnaVezYQuedaEnLaLista()
        Using forma As New TELTAREL.TokensApiForm()
            Assert.Empty(Avisos(Sub() forma.Show()))
            Campo(Of TextBox)(forma, "txtEtiqueta").Text = "integracion de prueba"
            Assert.Empty(Avisos(Sub() forma.Controls.OfType(Of FlowLayoutPanel)().SelectMany(Function(p) p.Controls.OfType(Of Button)()).First(Function(b) b.Text = "Generar llave").PerformClick()))
            Assert.NotEqual("", Campo(Of TextBox)(forma, "txtLlave").Text)
            ' The grid's source must hold exactly one token, the one just generated, with the
            ' label that was typed.
            Dim llaves = DirectCast(Campo(Of DataGridView)(forma, "grid").DataSource, List(Of TELTAREL.ApiTokenVistaDTO))
            Assert.Equal("integracion de prueba", Assert.Single(llaves).Etiqueta)
        End Using
    End Sub
End Class
