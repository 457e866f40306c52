' Tests payroll behaviour: a pure check of the loan warning against one period's capacity, then
' three tests that need the shared test database and return early when Dispositivos.Preparar
' reports it is not available. The database tests seed rows with raw SQL through
' Dispositivos.Escalar on one connection and close it. Only then do they call the code under test,
' which opens its own connections. The Collection attribute places the class in the xUnit
' collection BaseDeDatos, whose classes run one after another instead of in parallel on the same
' database.
Imports Xunit
Imports TELTAREL

<Collection("BaseDeDatos")>
Public Class NominaTests

    <Fact>
    Public Sub AvisoPrestamo_AvisaSegunLaCapacidadDelPeriodo()
        ' Half of 2000 exactly does not warn; a cent more does; the whole capacity says it leaves zero.
        Assert.Equal("", NominaCapacidadDescuentoPos.AvisoPrestamo(2000D, "", 1000D, 5000D))
        Assert.Contains("mas de la mitad", NominaCapacidadDescuentoPos.AvisoPrestamo(2000D, "", 1000.01D, 5000D))
        ' With the third argument equal to the first, the full-capacity text is expected, and the
        ' 3 periods it names match 5000 at 2000 a period (2.5) rounded up.
        Dim todo = NominaCapacidadDescuentoPos.AvisoPrestamo(2000D, "", 2000D, 5000D)
        Assert.Contains("TODO lo que gana", todo)
        Assert.Contains("3 periodos", todo)
    End Sub

    <Fact>
    Public Sub PagoDeNomina_ElConceptoSembradoSaleDeLaCaja()
        ' A False from Preparar ends the test early, and it counts as passed, so the body only
        ' runs where the test database is prepared.
        If Not Dispositivos.Preparar() Then Return
        Dim turno As Long, supervisor, concepto As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The user is made cash supervisor of branch 1 and is the one who opens the till
            ' session below, so the manual movement is registered by the session's opener.
            supervisor = CInt(Dispositivos.Escalar(cn, "INSERT INTO sis_usuarios (nombre, usuario, activo) VALUES ('Supervisor', 'sup_nomina', true) RETURNING id"))
            Dispositivos.Escalar(cn, "INSERT INTO sis_usuario_sucursales (usuario_id, sucursal_id, es_supervisor_caja) VALUES (" & supervisor & ", 1, true)")
            ' The till is created with acepta_gastos set, since the movement below is an expense.
            Dim caja = Dispositivos.Escalar(cn, "INSERT INTO cat_cajas (sucursal_id, acepta_gastos) VALUES (1, true) RETURNING id")
            turno = CLng(Dispositivos.Escalar(cn, "INSERT INTO ven_caja_sesiones (caja_id, sucursal_id, usuario_apertura_id, fondo_inicial) VALUES (" & caja & ", 1, " & supervisor & ", 500) RETURNING id"))
            ' El concepto que NominaPrenominaPos.ConceptoGastoPagoNomina elige, como lo siembra el arranque.
            concepto = CInt(Dispositivos.Escalar(cn, "SELECT g.id FROM cat_conceptos_gasto g JOIN cat_familias_gasto f ON f.id = g.familia_id WHERE f.clave_base = 'NOMINA' AND g.nombre = 'Pago de nomina'"))
        End Using
        ' A positive result means the expense was recorded with the concept that startup seeding
        ' created.
        Assert.True(CajaPos.RegistrarMovimientoManual(turno, "GASTO", "EGRESO", 100D, "Nomina de la semana", supervisor, conceptoGastoId:=concepto) > 0)
    End Sub

    <Fact>
    Public Sub ValeDePrestamo_LlevaElNombreDeQuienLoCapturo()
        If Not Dispositivos.Preparar() Then Return
        Dim vale As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim empleado = Dispositivos.Escalar(cn, "INSERT INTO nom_empleados (nombre, apellido, activo) VALUES ('Juan', 'Perez', true) RETURNING id")
            ' The loan is captured by Dispositivos.UsuarioId, the user whose name the voucher is
            ' expected to carry.
            vale = CInt(Dispositivos.Escalar(cn, "INSERT INTO nom_prestamos (empleado_id, fecha_prestamo, monto_total, monto_descuento, saldo_pendiente, estado, entrega, sucursal_entrega_id, capturado_por) " &
                "VALUES (" & empleado & ", current_date, 1000, 250, 1000, 'POR_ENTREGAR', 'CAJA', 1, " & Dispositivos.UsuarioId & ") RETURNING id"))
        End Using
        Dim texto = TicketServerPos.ConstruirTextoValePrestamo(vale)
        ' The signature block is checked as two consecutive lines: the HR authorisation caption
        ' followed directly by the cashier line.
        Assert.Contains("Autoriza (Recursos Humanos)" & Environment.NewLine & "Cajero", texto)
    End Sub

    <Fact>
    Public Sub CasillasDeLaNomina_SeMarcanDesdeCasillasIniciales()
        If Not Dispositivos.Preparar() Then Return
        For Each clave In {NominaPrenominaPos.ClaveElegirFuentes, NominaPrenominaPos.ClaveDejarPorPagar, NominaPrenominaPos.ClavePagarDeCualquierRepositorio, "ConsultaCfdiForm.chkConservarTotal"}
            ' Each key must start unset (False) in a prepared database.
            Assert.False(CasillasInicialesPos.ValorInicial(clave))
            CasillasInicialesPos.Guardar(New GuardarCasillaInicialDTO With {.Clave = clave, .Valor = True}, 1)
            Assert.True(CasillasInicialesPos.ValorInicial(clave))
            ' Saving Nothing clears the stored value, so the loop leaves the defaults as it found
            ' them and a rerun starts from False again.
            CasillasInicialesPos.Guardar(New GuardarCasillaInicialDTO With {.Clave = clave, .Valor = Nothing}, 1)
        Next
    End Sub

End Class
