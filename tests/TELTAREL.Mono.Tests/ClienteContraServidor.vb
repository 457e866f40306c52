Imports System.Reflection
Imports System.Windows.Forms

' What the client test classes share: the built server (ServidorDelPanel, or one with stand-ins beside it), the
' factory admin's session and the reflection helpers that reach a form's private controls and handlers.
Public MustInherit Class ClienteContraServidor(Of TServidor As ServidorDelPanel)
    Implements IClassFixture(Of TServidor)

    Protected ReadOnly servidor As TServidor
    Protected Shared sesion As TELTAREL.ContextoSesion
    Private Shared puertoSesion As Integer

    ''' <summary>One login per server: the server refuses a burst of logins in a row (a new URL drops the token).
    ''' On a till (enCaja): branch 1 and tickets not printed.</summary>
    Protected Sub New(s As TServidor, Optional enCaja As Boolean = False)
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
    Protected Sub New(s As TServidor, usuario As String, clave As String)
        servidor = s
        TELTAREL.ClienteApi.AplicarUrlServidor("http://127.0.0.1:" & s.Puerto)
        TELTAREL.Sesion.Actual = TELTAREL.ClienteApi.Login(usuario, clave, "")
        TELTAREL.Sesion.SucursalPrincipalID = 1
        TELTAREL.TicketPos.SinImprimir = True
    End Sub

    ''' <summary>The user's shift at CAJA1, opened with a fund of 500 when he has none.</summary>
    Protected Sub TurnoAbiertoEnCaja1()
        Dim usuario = TELTAREL.Sesion.UsuarioActualID
        If TELTAREL.ClienteApi.ObtenerSesionAbiertaDelUsuario(1, usuario) Is Nothing Then
            servidor.Consultar($"INSERT INTO ven_caja_sesiones (caja_id, estatus, fondo_inicial, sucursal_id, usuario_apertura_id, fecha_apertura) VALUES (1, 'ABIERTA', 500, 1, {usuario}, now())")
        End If
    End Sub

    ''' <summary>An article 'Articulo {codigo}' with its public price (list 1) and 100 in the general warehouse.</summary>
    Protected Function ArticuloConPrecio(codigo As String, precio As Decimal, Optional puntoReorden As Decimal = 0D) As Integer
        Dim id = CInt(servidor.Consultar($"INSERT INTO cat_articulos (codigo, descripcion, linea_id, tipo_producto, unidad_base_id, impuesto_id, activo, empresa_id, costo_promedio, costo_ultimo) VALUES ('{codigo}', 'Articulo {codigo}', 1, 'PRODUCTO', 2, 1, true, 1, 1, 1) RETURNING id"))
        servidor.Consultar($"INSERT INTO cat_articulo_precios_rango (articulo_id, lista_precio_id, sucursal_id, limite_inferior, limite_superior, precio) VALUES ({id}, 1, NULL, 0, 999999.999, {precio})")
        servidor.Consultar($"INSERT INTO cat_existencias_articulo (articulo_id, almacen_id, existencia, punto_reorden) VALUES ({id}, 1, 100, {puntoReorden})")
        Return id
    End Function

    ''' <summary>Logs in as the user; the server takes 5 logins a minute from one address, so a refusal waits that minute.</summary>
    Protected Shared Sub Entrar(usuario As String, clave As String)
        Try
            TELTAREL.Sesion.Actual = TELTAREL.ClienteApi.Login(usuario, clave, "")
        Catch ex As InvalidOperationException When ex.Message.StartsWith("Demasiados intentos")
            Threading.Thread.Sleep(61000)
            TELTAREL.Sesion.Actual = TELTAREL.ClienteApi.Login(usuario, clave, "")
        End Try
    End Sub

    ''' <summary>A counter sale by the till supervisor (a cashier) in his shift at CAJA1, paid in cash or (pagado
    ''' False) on credit; back as the admin. Returns the sale's id.</summary>
    Protected Function VentaDelSupervisor(articuloId As Integer, clienteId As Integer?, cantidad As Decimal, precio As Decimal,
                                          Optional pagado As Boolean = True) As Long
        Entrar("supervisor", "supervisor")
        Dim t = TELTAREL.ClienteApi.ObtenerSesionAbiertaDelUsuario(1, TELTAREL.Sesion.UsuarioActualID)
        If t Is Nothing Then
            TELTAREL.ClienteApi.AbrirCaja(1, TELTAREL.Sesion.UsuarioActualID, 500D, "", 1, Nothing)
            t = TELTAREL.ClienteApi.ObtenerSesionAbiertaDelUsuario(1, TELTAREL.Sesion.UsuarioActualID)
        End If
        Dim lineas = New List(Of TELTAREL.LineaVentaDTO) From {New TELTAREL.LineaVentaDTO With {.ArticuloId = articuloId, .AlmacenId = 1, .Cantidad = cantidad, .PrecioUnitario = precio}}
        Dim pagos = New List(Of TELTAREL.PagoDTO) From {New TELTAREL.PagoDTO With {.FormaPagoId = If(pagado, 1, 5), .Importe = cantidad * precio, .Recibido = cantidad * precio}}
        Dim venta = TELTAREL.ClienteApi.RegistrarDocumentoVenta("VS0201", 1, 1, clienteId, TELTAREL.Sesion.UsuarioActualID, t.Id, 1, lineas, pagos, "", False,
            Nothing, Nothing, False, "", Nothing, 0D, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' ClienteApi keeps the last login's token: the admin logs in again, and that session is the one kept.
        Entrar("admin", "TeltaRel2026")
        sesion = TELTAREL.Sesion.Actual
        Return venta
    End Function

    ' A private field of the form's class or of the class it inherits (CompraForm's are DocumentoCompraForm's).
    Friend Shared Function Campo(Of T)(f As Object, nombre As String) As T
        Dim tipo = f.GetType()
        While tipo.GetField(nombre, BindingFlags.Instance Or BindingFlags.NonPublic) Is Nothing
            tipo = tipo.BaseType
        End While
        Return CType(tipo.GetField(nombre, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f), T)
    End Function

    ' Every control of a container, at any depth.
    Friend Shared Function Todos(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) {x}.Concat(Todos(x)))
    End Function

    Friend Shared Function Llamar(f As Object, metodo As String, ParamArray args As Object()) As Object
        Return f.GetType().GetMethod(metodo, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(f, args)
    End Function
End Class

' The classes on the plain built server.
Public MustInherit Class ClienteContraServidor
    Inherits ClienteContraServidor(Of ServidorDelPanel)

    Protected Sub New(s As ServidorDelPanel, Optional enCaja As Boolean = False)
        MyBase.New(s, enCaja)
    End Sub

    Protected Sub New(s As ServidorDelPanel, usuario As String, clave As String)
        MyBase.New(s, usuario, clave)
    End Sub
End Class
