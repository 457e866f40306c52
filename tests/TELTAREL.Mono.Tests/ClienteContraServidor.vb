Imports System.Reflection

' What the client test classes share: the built server (ServidorDelPanel), the factory admin's session and
' the reflection helpers that reach a form's private controls and handlers.
Public MustInherit Class ClienteContraServidor
    Implements IClassFixture(Of ServidorDelPanel)

    Protected ReadOnly servidor As ServidorDelPanel
    Protected Shared sesion As TELTAREL.ContextoSesion
    Private Shared puertoSesion As Integer

    ''' <summary>One login per server: the server refuses a burst of logins in a row (a new URL drops the token).
    ''' On a till (enCaja): branch 1 and tickets not printed.</summary>
    Protected Sub New(s As ServidorDelPanel, Optional enCaja As Boolean = False)
        servidor = s
        If sesion Is Nothing OrElse puertoSesion <> s.Puerto Then
            TELTAREL.ClienteApi.AplicarUrlServidor("http://127.0.0.1:" & s.Puerto)
            sesion = TELTAREL.ClienteApi.Login("admin", "TeltaRel2026", "")
            puertoSesion = s.Puerto
        End If
        TELTAREL.Sesion.Actual = sesion
        If enCaja Then
            TELTAREL.Sesion.SucursalPrincipalID = 1
            TELTAREL.TicketPos.SinImprimir = True
        End If
    End Sub

    ''' <summary>Logged in afresh as another user (the till supervisor), on a till.</summary>
    Protected Sub New(s As ServidorDelPanel, usuario As String, clave As String)
        servidor = s
        TELTAREL.ClienteApi.AplicarUrlServidor("http://127.0.0.1:" & s.Puerto)
        TELTAREL.Sesion.Actual = TELTAREL.ClienteApi.Login(usuario, clave, "")
        TELTAREL.Sesion.SucursalPrincipalID = 1
        TELTAREL.TicketPos.SinImprimir = True
    End Sub

    ' A private field of the form's class or of the class it inherits (CompraForm's are DocumentoCompraForm's).
    Friend Shared Function Campo(Of T)(f As Object, nombre As String) As T
        Dim tipo = f.GetType()
        While tipo.GetField(nombre, BindingFlags.Instance Or BindingFlags.NonPublic) Is Nothing
            tipo = tipo.BaseType
        End While
        Return CType(tipo.GetField(nombre, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f), T)
    End Function

    Friend Shared Function Llamar(f As Object, metodo As String, ParamArray args As Object()) As Object
        Return f.GetType().GetMethod(metodo, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(f, args)
    End Function
End Class
