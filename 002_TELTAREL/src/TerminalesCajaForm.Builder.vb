' Lays out the terminal editor in code. It builds a "Terminal" group with the payment form, bank
' account, affiliation, active and default flags, plus the integrated-charge provider and serial.
' It adds a commission group whose fields become read-only when the user may not edit commissions,
' the Nueva, Guardar, Eliminar and Cerrar buttons, and a read-only grid of the cash point's
' terminals. Construir only creates and wires controls, so the constructor must set
' puedeEditarComision before calling it, and the combos stay empty until CargarCombos fills them
' afterwards. Selecting a grid row copies it into the fields through GridSeleccion, and the
' buttons route to Limpiar, Guardar and Eliminar.
Imports System.Windows.Forms

Partial Public Class TerminalesCajaForm

    Private Sub Construir()
        ' Común: a qué se le cobra, con estos datos de la terminal.
        Dim grupo As New GroupBox() With {.Text = "Terminal", .Left = 20, .Top = 15, .Width = 640, .Height = 205}
        Me.Controls.Add(grupo)
        UiHelpers.AgregarCampo(grupo, "Forma de pago", 20, 30, cboFormaPago, 220, 24, UiHelpers.AnchoLabelEstandar)
        ' DropDownList stops free text, so SelectedValue can only be an id from the bound catalog
        ' or Nothing, which Guardar relies on.
        cboFormaPago.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(grupo, "Deposita en", 20, 68, cboRepositorio, 220, 24, UiHelpers.AnchoLabelEstandar)
        cboRepositorio.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(grupo, "Afiliacion", 20, 106, txtAfiliacion, 160, 24, UiHelpers.AnchoLabelEstandar)
        chkActivo.SetBounds(20, 145, 100, 24)
        grupo.Controls.Add(chkActivo)
        chkDefault.SetBounds(125, 145, 230, 24)
        grupo.Controls.Add(chkDefault)
        ' Cobro integrado: con qué red se opera desde el punto y el número de
        ' serie del equipo.
        UiHelpers.AgregarCampo(grupo, "Cobro integrado", 360, 30, cboProveedor, 150, 24, UiHelpers.AnchoLabelEstandar)
        UiHelpers.AgregarCampo(grupo, "No. de serie", 360, 68, txtSerial, 150, 24, UiHelpers.AnchoLabelEstandar)
        Dim btnCred As New Button() With {.Text = "Credenciales del adquirente",
                                          .Left = 455, .Top = 104, .Width = 190, .Height = 28}
        grupo.Controls.Add(btnCred)
        ' The credentials dialog opens modally and is disposed when it closes; nothing from it is
        ' read back into this form.
        AddHandler btnCred.Click, Sub()
                                      Using f As New CredencialesTerminalForm()
                                          f.ShowDialog(Me)
                                      End Using
                                  End Sub

        Dim grupoCom As New GroupBox() With {.Text = "Comision de la terminal", .Left = 680, .Top = 15,
                                             .Width = 455, .Height = 205,
                                             .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Me.Controls.Add(grupoCom)
        UiHelpers.AgregarCampo(grupoCom, "Porcentaje", 20, 30, txtComisionPct, 100, 24, UiHelpers.AnchoLabelCompacto)
        txtComisionPct.TextAlign = HorizontalAlignment.Right
        UiHelpers.AgregarCampo(grupoCom, "Cuota fija", 20, 68, txtComisionFija, 100, 24, UiHelpers.AnchoLabelCompacto)
        txtComisionFija.TextAlign = HorizontalAlignment.Right
        UiHelpers.AgregarCampo(grupoCom, "IVA de la comision %", 20, 106, txtComisionIva, 100, 24, UiHelpers.AnchoLabelCompacto)
        txtComisionIva.TextAlign = HorizontalAlignment.Right
        lblAyudaComision.SetBounds(20, 140, 415, 58)
        ' The flag is read once here and comes from the constructor, which falls back to False
        ' when the permission check fails, so any error leaves the commission fields locked.
        If puedeEditarComision Then
            lblAyudaComision.Text = "DEJALO VACIO para usar la comision de la cuenta, que es lo normal: " &
                "la tasa la negocia el banco y se configura en Tesoreria > Repositorios financieros > Comisiones. " &
                "Captura algo aqui solo si ESTA afiliacion tiene un trato distinto. " &
                "Un 0 explicito significa que esta terminal de verdad no cobra."
        Else
            lblAyudaComision.Text = "SOLO LECTURA: la comision la determina el banco y solo el encargado del " &
                "sistema la modifica. Aqui se ve la tasa que se le va a descontar a esta terminal. " &
                "Lo demas de la terminal si se puede cambiar."
            ' ReadOnly keeps the values visible, so GridSeleccion can still show a terminal's own
            ' rate, while Guardar resends whatever the fields hold, either the loaded values or
            ' empty.
            txtComisionPct.ReadOnly = True
            txtComisionFija.ReadOnly = True
            txtComisionIva.ReadOnly = True
        End If
        grupoCom.Controls.Add(lblAyudaComision)

        Dim btnNueva As New Button() With {.Text = "Nueva", .Left = 20, .Top = 235, .Width = 120}
        Dim btnGuardar As New Button() With {.Text = "Guardar", .Left = 150, .Top = 235, .Width = 120}
        Dim btnEliminar As New Button() With {.Text = "Eliminar", .Left = 280, .Top = 235, .Width = 120}
        Dim btnCerrar As New Button() With {.Text = "Cerrar", .Left = 410, .Top = 235, .Width = 120}
        Me.Controls.AddRange(New Control() {btnNueva, btnGuardar, btnEliminar, btnCerrar})
        ' Nueva only clears the fields and sets terminalId to 0, so the next Guardar creates a
        ' terminal instead of updating the selected one.
        AddHandler btnNueva.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, AddressOf Guardar
        AddHandler btnEliminar.Click, AddressOf Eliminar
        AddHandler btnCerrar.Click, Sub() Close()

        grid.SetBounds(20, 275, 1115, 355)
        ' The grid is display-only; all edits go through the fields above and are reloaded by
        ' Cargar after each save or delete.
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Me.Controls.Add(grid)
        AddHandler grid.SelectionChanged, AddressOf GridSeleccion

        ' Pressing Esc triggers Cerrar.
        Me.CancelButton = btnCerrar
    End Sub

End Class
