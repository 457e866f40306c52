''' <summary>
''' Escritorios de trabajo: se elige la especialidad y el programa muestra
''' solo lo que cada quien sabe usar, sin sacar menus. El usuario trabaja
''' FORM_PERMISO (el mismo filtro que la pestaña Formularios del
''' administrador de usuarios y que la empresa ya usa), asi que un
''' escritorio es un atajo que prepara esos permisos. La administracion
''' puede afinar despues, pero lo comun es elegir uno y listo.
''' Es una capa aparte: los formularios no se enteran.
''' </summary>
Public Module EscritoriosDeTrabajo

    Public Class SeccionEscritorio
        Public Property Titulo As String = ""
        ''' <summary>Los FORM_PERMISO del grupo, tal como se guardan en el usuario.</summary>
        Public Property Permisos As String() = New String() {}
    End Class

    Public Class Escritorio
        Public Property Codigo As String = ""
        Public Property Nombre As String = ""
        Public Property Descripcion As String = ""
        ''' <summary>Modulos que deben estar licenciados para ofrecerlo; vacio = siempre.</summary>
        Public Property Modulos As String() = New String() {}
        ''' <summary>El formulario con el que arranca quien lo elija.</summary>
        Public Property Principal As String = ""
        Public Property Secciones As New List(Of SeccionEscritorio)

        ''' <summary>
        ''' Flattens the sections in their order. Repeats are not removed, so a permission listed in
        ''' two sections comes out twice.
        ''' </summary>
        Public Function TodosLosPermisos() As IEnumerable(Of String)
            Return Secciones.SelectMany(Function(s) s.Permisos)
        End Function
    End Class

    ''' <summary>
    ''' With no permissions given, ParamArray yields an empty array, not Nothing.
    ''' </summary>
    Private Function Sec(titulo As String, ParamArray permisos As String()) As SeccionEscritorio
        Return New SeccionEscritorio With {.Titulo = titulo, .Permisos = permisos}
    End Function

    Private Function Esc(codigo As String, nombre As String, descripcion As String,
                         modulos As String(), principal As String,
                         ParamArray secciones As SeccionEscritorio()) As Escritorio
        Dim a As New Escritorio With {.Codigo = codigo, .Nombre = nombre,
                                       .Descripcion = descripcion, .Modulos = modulos,
                                       .Principal = principal}
        a.Secciones.AddRange(secciones)
        Return a
    End Function

    ''' <summary>Catalogo fijo de escritorios del producto, en el orden de presentacion.</summary>
    Public Function Todos() As List(Of Escritorio)
        Dim l As New List(Of Escritorio)

        ' Codes must stay unique ignoring case, because Por returns the first match. This desk has
        ' an empty Principal, so it names no starting form.
        l.Add(Esc("CHECADOR", "Nómina",
            "Asistencia, prenómina, préstamos y expediente: el sistema completo de checador.",
            {"CHECADORES", "NOMINA"}, "",
            Sec("Accesos", "acc:Empleados", "acc:Sincronizar", "nomAdelantos",
                "nomPrestamos", "nomVacacionesPermisos#vacaciones",
                "nomVacacionesPermisos#permisos",
                "acc:PreNomina", "acc:AsistSuc", "acc:Expediente", "acc:Minutas")))

        ' Each Principal also appears in one of its own sections. Here posCatalogoGeneral is under
        ' Consultar, so the starting form is among the desk's permissions.
        l.Add(Esc("VENTAS", "Ventas",
            "Vender, facturar y cobrar, con el catalogo y el cliente a la mano.",
            {"VENTAS", "VENTAS_DOC"}, "posCatalogoGeneral",
            Sec("Vender", "posVenta", "posConsultaCotizaciones",
                "posConsultaPedidosVenta", "posConsultaRemisiones", "cxpSeguimiento"),
            Sec("Facturar", "fisFacturaDirecta", "fisFacturaReferenciada",
                "fisFacturarCapturados", "fisConsultaCfdi"),
            Sec("Consultar", "posCatalogoClientes", "posCatalogoGeneral", "posGestorDocumentos"),
            Sec("Caja", "posCaja", "posCajaMovimiento", "posCortesCaja",
                "posVentaCancelar", "posDevoluciones", "posHistorialCancelaciones")))

        ' Modulos are alternatives: this desk is offered when either CXP or CXC is licensed.
        l.Add(Esc("COMPRAS", "Compras",
            "Comprar contra el proveedor y contra la existencia real.",
            {"CXP", "CXC"}, "cxpSeguimiento",
            Sec("Comprar", "cxpConsultaCompras", "cxpConsultaPedidos",
                "cxpPedidosBajoStock", "cxpRegenerarProveedores",
                "cxpConsultaOrdenesEntrada", "cxpConsultaAplicaciones",
                "cxpSeguimiento", "cxpDevoluciones"),
            Sec("Proveedores", "posCatalogoProveedores"),
            Sec("Inventario", "posCatalogoGeneral", "invMovimiento",
                "invConsultaMovimientos", "traTransito")))

        l.Add(Esc("INVENTARIOS", "Inventarios",
            "El almacen: existencias, movimientos y traspasos.",
            {"INV_BASICO"}, "posCatalogoGeneral",
            Sec("Almacen", "posCatalogoGeneral", "invMovimiento",
                "invConsultaMovimientos", "invAjusteExistencia", "invConvertir"),
            Sec("Inventario fisico", "invInventarioFisico", "invPreinventario",
                "invContadores", "invCiclosConteo", "invRepFisico"),
            Sec("Traspasos", "invTraspasoAlmacen", "traTransito")))

        l.Add(Esc("PRODUCCION", "Produccion",
            "Ordenes y recetas, contra el inventario que consumen.",
            {"PRODUCCION"}, "proOrdenConsulta",
            Sec("Produccion", "proOrdenAlta", "proOrdenConsulta", "proRecetas", "proCentrosTrabajo"),
            Sec("Inventario", "posCatalogoGeneral", "invMovimiento", "invConsultaMovimientos")))

        l.Add(Esc("LOGISTICA", "Logistica",
            "Embarcar y dar mantenimiento, con remisiones y contactos a la mano.",
            {"LOGISTICA"}, "logEmbarqueConsulta",
            Sec("Embarques", "logEmbarqueAlta", "logEmbarqueConsulta", "logCheckIn", "logPuntosRevision"),
            Sec("Taller", "logOrdenTaller", "logTallerPedido", "logTalleresExternos", "logVencimientos"),
            Sec("Flotilla", "logVehiculos", "logChoferes"),
            Sec("Documentos", "posDocRemision", "posCatalogoClientes", "posCatalogoProveedores")))

        l.Add(Esc("TESORERIA", "Tesoreria",
            "El dinero: bancos, gastos, conciliacion y polizas.",
            {"TESORERIA"}, "tesMovimientos",
            Sec("Dinero", "tesPagosDelDia", "tesRepositorios", "tesMovimientos", "tesConciliacion", "tesPolizas"),
            Sec("Gastos", "gtoConsulta", "tesComisionesTerminal", "tesReasignarCuentaPago"),
            Sec("Control", "tesAuditoriaDinero", "posCajaGeneral")))

        Return l
    End Function

    Public Function Por(codigo As String) As Escritorio
        ' Nothing or blank returns Nothing without building the catalog. An unknown code also ends
        ' in Nothing.
        If String.IsNullOrWhiteSpace(codigo) Then Return Nothing
        Return Todos().FirstOrDefault(Function(e) String.Equals(e.Codigo, codigo, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>True si el escritorio se puede ofrecer: o no pide modulo, o lo licenciaron.</summary>
    Public Function Licenciado(e As Escritorio) As Boolean
        If e Is Nothing Then Return False
        ' A desk with no module list is always offered.
        If e.Modulos Is Nothing OrElse e.Modulos.Length = 0 Then Return True
        ' One licensed module is enough. For example, COMPRAS is offered with only CXC licensed.
        Return e.Modulos.Any(Function(m) Sesion.ModuloLicenciado(m))
    End Function

End Module
