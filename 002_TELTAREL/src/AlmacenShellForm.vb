''' <summary>
''' El escritorio del encargado de almacen (pantalla de inicio ALMACEN): recibir y mover
''' mercancia, mermas y traspasos, existencias, el inventario fisico y el catalogo de articulos.
''' Cada mosaico aparece solo con su permiso.
''' </summary>
Public Class AlmacenShellForm
    Inherits EscritorioTouchBase

    ''' <summary>
    ''' The base class gets the desk title. Construir fills the sections, and the theme is applied
    ''' last so it reaches every tile created.
    ''' </summary>
    Public Sub New()
        MyBase.New("Almacén")
        Construir()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        ' Each flag is computed once and reused for the tile title, its permission argument and
        ' the form it opens. The general inventory movement permission also grants merma and the
        ' sobrante adjustment.
        Dim mermaOk = Sesion.TienePermiso("invMerma") OrElse Sesion.TienePermiso("invMovimiento")
        Dim sobranteOk = Sesion.TienePermiso("invMermaInversa") OrElse Sesion.TienePermiso("invMovimiento")
        Dim traspasoOk = Sesion.TienePermiso("invTraspasoAlmacen")

        Dim sMover = NuevaSeccion("Mercancía", Color.FromArgb(230, 126, 34))
        ' The Mercancía section lays its tiles out in 3 columns.
        sMover.Columnas = 3
        Agregar(sMover, "Movimiento de inventario", Sesion.TienePermiso("invMovimiento"), Sub()
                                                                                             ' A theme is applied to this form before it opens.
                                                                                             ' The Using block disposes it once the modal dialog
                                                                                             ' closes.
                                                                                             Using f As New MovimientoInventarioForm(False, False, False)
                                                                                                 TemaVisual.AplicarTema(f)
                                                                                                 f.ShowDialog(Me)
                                                                                             End Using
                                                                                         End Sub,
            "Entradas, salidas y cambio de clave de un producto a otro")
        ' The title is built from the same four flags used to open the form, so the tile text
        ' matches what the user can do. The tile is allowed when any one of the four holds.
        Agregar(sMover, InventariosCajaForm.Titulo(mermaOk, sobranteOk, traspasoOk, InventariosCajaForm.PuedeFisico()),
            mermaOk OrElse sobranteOk OrElse traspasoOk OrElse InventariosCajaForm.PuedeFisico(),
            Sub() InventariosCajaForm.Abrir(Me, mermaOk, sobranteOk, traspasoOk, InventariosCajaForm.PuedeFisico()),
            "Merma, ajuste de sobrantes y traspaso")
        Dim traspasosOk = TraspasosCajaForm.Puede(True)
        ' Without permission the tile gets the fixed title "Traspasos", and
        ' TraspasosCajaForm.Titulo is not called.
        Agregar(sMover, If(traspasosOk, TraspasosCajaForm.Titulo(True), "Traspasos"), traspasosOk, Sub() TraspasosCajaForm.Abrir(Me, True),
            "Traspasos entre sucursales: pedir, enviar, recibir, devolver y consultar")
        Agregar(sMover, "Existencias", Sesion.TienePermiso("invExistenciasGrupo"), Sub() ExistenciasGrupoForm.AbrirDesdeCaja(Me, 0, ""),
            "Existencias en sucursales y empresas hermanas")
        Agregar(sMover, "Mis movimientos", Sesion.TienePermiso("invMisMovimientos"), Sub()
                                                                                        Using f As New MisMovimientosForm()
                                                                                            f.ShowDialog(Me)
                                                                                        End Using
                                                                                    End Sub,
            "Lo que registraste; cancela lo tuyo")
        Agregar(sMover, "Kardex", Sesion.TienePermiso("invKardex"), Sub() AbrirMaximizado(New KardexForm()),
            "Entradas y salidas de un artículo con su saldo")

        Dim sCompras = NuevaSeccion("Compras", TemaVisual.Secundario)
        Agregar(sCompras, "Compras", Sesion.TienePermiso("cxpCompra"), Sub()
                                                                          ' The last argument passes whether the user holds
                                                                          ' the "posArticulos" permission.
                                                                          Using f As New CompraTactilForm(Nothing, "CE0104", Nothing, Sesion.TienePermiso("posArticulos"))
                                                                              f.ShowDialog(Me)
                                                                          End Using
                                                                      End Sub,
            "Registrar una compra")
        Agregar(sCompras, "Pedir a hermana", Sesion.TienePermiso("cxpPedidoHermana"), Sub()
                                                                                         Using f As New PedidoHermanaForm(Nothing)
                                                                                             f.ShowDialog(Me)
                                                                                         End Using
                                                                                     End Sub,
            "Pedido a una empresa hermana")
        Agregar(sCompras, "Corregir costos", Sesion.TienePermiso("invAjusteCosto"), Sub()
                                                                                       Using f As New CorregirCostosCompraTactilForm()
                                                                                           f.ShowDialog(Me)
                                                                                       End Using
                                                                                   End Sub,
            "Corregir el costo de una compra")

        Dim sArt = NuevaSeccion("Catálogo", TemaVisual.Primario)
        Agregar(sArt, "Artículos", Sesion.TienePermiso("posArticulos"), Sub() AbrirMaximizado(New ArticulosForm(Nothing)), "Panel de artículos")
        Agregar(sArt, "Catálogo general", Sesion.TienePermiso("posCatalogoGeneral"), Sub() AbrirMaximizado(New CatalogoGeneralForm()), "Artículos con costos y existencias")
        Agregar(sArt, "Proveedores", Sesion.TienePermiso("posCatalogoProveedores"), Sub() AbrirMaximizado(New CatalogoProveedoresForm()), "Panel de proveedores")

        ' The common account tiles are added with the printer-setup permission. Armar then lays
        ' out everything created above, so it must come last.
        AgregarCuentaComun(Sesion.TienePermiso("impresoraConfig"))
        Armar("Almacén")
    End Sub

    ''' <summary>
    ''' AbrirMaximizado disposes the form it receives when the dialog closes. Callers therefore pass
    ''' a new instance each time.
    ''' </summary>
    Private Sub AbrirMaximizado(frm As Form)
        Using frm
            TemaVisual.AplicarTema(frm)
            frm.WindowState = FormWindowState.Maximized
            frm.ShowDialog(Me)
        End Using
    End Sub

End Class
