Partial Class CandadosForm

    Private ReadOnly cboSucursal As New ComboBox()

    ' De la sucursal: el baremo costo+impuesto y el moroso automatico.
    Private ReadOnly chkBajoCosto As New CheckBox() With {.Text = "Vender abajo del costo pide autorizacion", .AutoSize = True}
    Private ReadOnly lblBajoCosto As New Label() With {.AutoSize = False, .Height = 34, .ForeColor = Color.DimGray,
        .Text = "Es de la SUCURSAL y nace prendido: compara el precio contra el costo con impuesto de los dos lados." & Environment.NewLine &
                "Apagarlo deja vender abajo del costo sin pedir clave a nadie."}
    Private ReadOnly chkMoroso As New CheckBox() With {.Text = "Bloquear al cliente moroso solo", .AutoSize = True}
    Private ReadOnly lblGracia As New Label() With {.Text = "dias de gracia", .AutoSize = True}
    Private ReadOnly numGracia As New NumericUpDown() With {.Minimum = 0, .Maximum = 365, .Width = 60}
    Private ReadOnly lblMoroso As New Label() With {.AutoSize = False, .Height = 34, .ForeColor = Color.DimGray,
        .Text = "Nace apagado. Al cobrar fuera de plazo, o cuando el cliente viene a comprar con documentos vencidos, queda bloqueado para credito." & Environment.NewLine &
                "Reactivarlo pide autorizacion de un supervisor."}

    ' Mando por sucursal: el dinero requiere un repositorio propio, el cruce de
    ' rutas pide autorizacion y los saldos negativos se permiten o no.
    Private ReadOnly chkSoloRepo As New CheckBox() With {.Text = "Sin repositorio propio no se maneja dinero", .AutoSize = True}
    Private ReadOnly lblSoloRepo As New Label() With {.AutoSize = False, .Height = 34, .ForeColor = Color.DimGray,
        .Text = "Nace prendido. Fuera de un turno de caja, cada cobro, pago o retiro entra o sale SOLO del repositorio del usuario; quien no tiene uno no maneja dinero." & Environment.NewLine &
                "Apagado: el dinero de quien no tiene repositorio cae a la caja general de la sucursal. El repositorio se asigna en Usuarios o en Repositorios."}
    Private ReadOnly chkCruce As New CheckBox() With {.Text = "Mandar dinero fuera de su ruta pide autorizacion", .AutoSize = True}
    Private ReadOnly lblCruce As New Label() With {.AutoSize = False, .Height = 34, .ForeColor = Color.DimGray,
        .Text = "Nace prendido. Llevar dinero a un repositorio que no es su ruta (el escalon del corte o su 'entrega a') pide la clave de un supervisor." & Environment.NewLine &
                "Sacar de un repositorio ajeno pide ademas el permiso 'Mover dinero de repositorios ajenos' y su autorizacion (el gerente puede firmarla)."}
    Private ReadOnly chkNegativo As New CheckBox() With {.Text = "Permitir saldos negativos", .AutoSize = True}
    Private ReadOnly lblNegativo As New Label() With {.AutoSize = False, .Height = 34, .ForeColor = Color.DimGray,
        .Text = "Nace apagado: sin saldo en el cajon, el repositorio o el banco no se puede hacer un gasto, pagar a un proveedor, retirar ni traspasar." & Environment.NewLine &
                "Prendido: se deja sacar aunque quede en negativo (solo para sucursales que lo necesitan; cada movimiento queda en la bitacora)."}

    ' El SAT: facturar solo a un cliente validado.
    Private ReadOnly chkFacturarValidado As New CheckBox() With {.Text = "Facturar solo a cliente validado en el SAT", .AutoSize = True}
    Private ReadOnly lblFacturarValidado As New Label() With {.AutoSize = False, .Height = 34, .ForeColor = Color.DimGray,
        .Text = "Nace apagado. Prendido: a un cliente cuyo RFC, razon social, CP fiscal y regimen aun no pasaron el validador del SAT no se le puede facturar; la caja lo dice y ofrece validarlo." & Environment.NewLine &
                "Si cambia alguno de esos datos, la validacion se pierde y hay que pasarla de nuevo. Publico en general y extranjero no se validan."}

    ' Consultas: si las de gastos, cobros y pagos muestran lo hecho en todas las
    ' cajas de la sucursal o cada quien mira solo lo suyo y lo de su repositorio
    ' hacia abajo.
    Private ReadOnly chkConsultasTodas As New CheckBox() With {.Text = "Las consultas muestran todas las cajas", .AutoSize = True}
    Private ReadOnly lblConsultasTodas As New Label() With {.AutoSize = False, .Height = 34, .ForeColor = Color.DimGray,
        .Text = "Nace prendido: en Consulta de gastos, Cobros y Pagos del periodo se ve lo hecho en TODAS las cajas de la sucursal y lo propio." & Environment.NewLine &
                "Apagado: cada quien ve lo suyo y lo de su repositorio hacia abajo (las cajeras que le entregan, por la ruta del dinero). Tesoreria ve todo siempre."}

    ' Otorgar credito: toda venta a credito con clave, aun sin rebasar el limite,
    ' y el bloqueo de la autoautorizacion del que si puede.
    Private ReadOnly chkCredSiempre As New CheckBox() With {.Text = "Todo credito pide clave de supervisor", .AutoSize = True}
    Private ReadOnly lblCredSiempre As New Label() With {.AutoSize = False, .Height = 34, .ForeColor = Color.DimGray,
        .Text = "Nace apagado: la clave se pide solo si el cliente rebasa su limite, esta bloqueado o la caja no fia." & Environment.NewLine &
                "Prendido: TODA venta a credito pide la clave de un supervisor."}
    Private ReadOnly chkCredSinAuto As New CheckBox() With {.Text = "El credito restringido no se autoautoriza (kiosco / permiso)", .AutoSize = True}
    Private ReadOnly lblCredSinAuto As New Label() With {.AutoSize = False, .Height = 34, .ForeColor = Color.DimGray,
        .Text = "Nace apagado: una caja en modo kiosco o un usuario con 'fiar sin clave' autoriza el credito el mismo (queda como autoautorizado)." & Environment.NewLine &
                "Prendido: eso ya no basta, se pide la clave de un supervisor."}

    ' Devoluciones por la caja donde se cobro.
    Private ReadOnly chkDevVenta As New CheckBox() With {.Text = "La devolucion de quien no tiene turno sale de la caja que cobro la venta", .AutoSize = True}
    Private ReadOnly lblDevVenta As New Label() With {.AutoSize = False, .Height = 34, .ForeColor = Color.DimGray,
        .Text = "Nace prendida: si el supervisor devuelve en efectivo, el dinero sale del turno abierto de la caja donde se cobro (sale en su corte)." & Environment.NewLine &
                "Apagada: sale de lo que tiene a su cargo quien la captura (su caja o la caja general)."}

    ' Kiosco: el cambio de precio y la venta abajo del costo.
    Private ReadOnly chkKioscoPrecio As New CheckBox() With {.Text = "En kiosco, el cambio de precio y la venta abajo del costo piden clave", .AutoSize = True}
    Private ReadOnly lblKioscoPrecio As New Label() With {.AutoSize = False, .Height = 34, .ForeColor = Color.DimGray,
        .Text = "Nace apagado: la caja en modo kiosco autoriza ella misma el precio y el costo (queda como autoautorizado)." & Environment.NewLine &
                "Prendido: esos dos piden la clave de un supervisor (la puede generar desde la matriz); el resto del kiosco sigue igual."}

    Private ReadOnly grid As New DataGridView()
    Private ReadOnly lblEstado As New Label() With {.AutoSize = True, .ForeColor = Color.DimGray}

End Class
