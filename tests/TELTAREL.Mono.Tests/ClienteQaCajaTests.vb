' 002: the till walk (--qa-caja) with --aceptar-apertura, through QaRecorrido.Ejecutar as Program.vb runs it, against the
' built server: a cashier without an open till gets it opened by the walk (the question answered yes, the opening accepted).
Public Class ClienteQaCajaTests
    Implements IClassFixture(Of ServidorDelCliente)

    ''' <summary>
    ''' The server fixture supplies both the URL the walk connects to and the SQL access for the
    ''' final check.
    ''' </summary>
    Private ReadOnly servidor As ServidorDelCliente

    Public Sub New(s As ServidorDelCliente)
        servidor = s
    End Sub

    <Fact>
    Public Sub RecorridoDeLaCaja_ConAceptarAperturaAbreLaCajaDelCajero()
        ' Looks up the screen ids of the three till permissions by name and marks each one
        ' granted, in the shape the profile endpoint takes.
        Dim permisos = {"posVenta", "posCaja", "posAbrirTurnoSinClave"}.Select(Function(p) New With {
            .FormularioId = CInt(servidor.Consultar($"SELECT id FROM sis_formularios WHERE nombre_formulario = '{p}'")), .Permiso = True}).ToArray()
        Dim perfil = TELTAREL.ClienteApi.PostearJson(Of Object, Text.Json.Nodes.JsonObject)("/api/perfiles/guardar",
            New With {.Id = 0, .Codigo = "CAJERO", .Descripcion = "Cajero", .PantallaInicio = "PUNTO_VENTA", .Activo = True, .Permisos = permisos})
        ' The cashier gets the new profile's id, read back from the JSON that the profile call
        ' returned. The walk below logs in with this user and password.
        Dim usuario = TELTAREL.ClienteApi.PostearJson(Of Object, Text.Json.Nodes.JsonObject)("/api/usuarios-admin/guardar",
            New With {.Id = 0, .Nombre = "Cajera QA", .Usuario = "cajeraqa", .Password = "Caja2026x", .Activo = True, .SucursalId = 1,
                      .PerfilId = CInt(perfil("id").ToString())})
        Dim bitacora = Path.Combine(servidor.Carpeta, "qa-caja.log")
        Dim codigo = TELTAREL.QaRecorrido.Ejecutar({"--qa-caja", "--aceptar-apertura", "--servidor", servidor.Url,
                                                     "--usuario", "cajeraqa", "--clave", "Caja2026x", "--salida", bitacora})
        Dim texto = File.ReadAllText(bitacora)
        ' The log text is the assertion message, so a non-zero exit code shows what the walk
        ' wrote.
        Assert.True(codigo = 0, texto)
        Assert.Contains("abrio CajaAperturaForm", texto)
        ' The till session that is still open (no closing date) must have been opened by this
        ' cashier, which shows the walk accepted the opening.
        Assert.Equal(CLng(usuario("id").ToString()), CLng(servidor.Consultar("SELECT usuario_apertura_id FROM ven_caja_sesiones WHERE fecha_cierre IS NULL")))
    End Sub
End Class
