''' <summary>
''' Calendario de pagos del dia: lo programado (nomina, pagos, metas a proveedor) y lo que vence, con lo
''' que cada sucursal ha juntado en caja (GET /api/pagos-programados/dia). Un programado se confirma, se
''' marca aplicado, se reprograma a otra fecha o se quita del dia (POST /api/pagos-programados/dia/marcar).
''' </summary>
Public Class PagosDelDiaForm
    Inherits Form

    Private ReadOnly dtpFecha As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly gridPagos As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}
    Private ReadOnly gridSucursales As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False}
    Private ReadOnly dtpNueva As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly txtNota As New TextBox
    Private ReadOnly lblEstado As New Label

    ''' <summary>
    ''' Last loaded day. gridPagos is bound to a projection of dia.Pagos in the same order, so a
    ''' grid row index is also a Pagos index, which Marcar relies on.
    ''' </summary>
    Private dia As PagosDelDiaDTO

    Public Sub New()
        Text = "Calendario de pagos"
        Width = 1100
        Height = 640
        StartPosition = FormStartPosition.CenterScreen

        UiHelpers.AgregarCampo(Me, "Dia", 20, 16, dtpFecha, 120, 24, 40)
        Dim btnVer As New Button With {.Text = "Ver", .Left = 190, .Top = 14, .Width = 80, .Height = 28}
        gridPagos.SetBounds(20, 50, 760, 400)
        gridPagos.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        gridSucursales.SetBounds(800, 50, 270, 400)
        gridSucursales.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right
        Dim acciones As New GroupBox With {.Text = "El pago elegido", .Left = 20, .Top = 460, .Width = 1050, .Height = 90,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        Dim btnConfirmar As New Button With {.Text = "Confirmar", .Left = 15, .Top = 24, .Width = 110, .Height = 30}
        Dim btnAplicado As New Button With {.Text = "Ya se pago", .Left = 135, .Top = 24, .Width = 110, .Height = 30}
        Dim btnQuitar As New Button With {.Text = "Quitar del dia", .Left = 255, .Top = 24, .Width = 110, .Height = 30}
        UiHelpers.AgregarCampo(acciones, "Pasar al", 390, 28, dtpNueva, 120, 24, 60)
        Dim btnReprogramar As New Button With {.Text = "Reprogramar", .Left = 580, .Top = 24, .Width = 110, .Height = 30}
        UiHelpers.AgregarCampo(acciones, "Nota", 710, 28, txtNota, 270, 24, 40)
        acciones.Controls.AddRange({btnConfirmar, btnAplicado, btnQuitar, btnReprogramar})
        lblEstado.SetBounds(20, 556, 1050, 40)
        lblEstado.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Controls.AddRange({btnVer, gridPagos, gridSucursales, acciones, lblEstado})
        ' New dates default to tomorrow.
        dtpNueva.Value = Date.Today.AddDays(1)
        AddHandler btnVer.Click, Sub() Cargar()
        ' Changing the date reloads at once; OnLoad does the first load.
        AddHandler dtpFecha.ValueChanged, Sub() Cargar()
        AddHandler btnConfirmar.Click, Sub() Marcar("CONFIRMAR")
        AddHandler btnAplicado.Click, Sub() Marcar("APLICADO")
        AddHandler btnQuitar.Click, Sub() Marcar("QUITAR")
        AddHandler btnReprogramar.Click, Sub() Marcar("REPROGRAMAR")
        TemaVisual.AplicarTema(Me)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        Cargar()
    End Sub

    Private Sub Cargar()
        Try
            Mostrar(ClienteApi.ObtenerPagosDelDia(dtpFecha.Value.Date, 0))
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub Mostrar(d As PagosDelDiaDTO)
        ' A Nothing response is replaced by a new PagosDelDiaDTO, so the fields below are never
        ' read from Nothing.
        dia = If(d, New PagosDelDiaDTO())
        gridPagos.DataSource = dia.Pagos.Select(Function(p) New With {p.Sucursal, p.Concepto, p.Origen, p.Monto, p.Aplicado, p.Estado,
            .Fecha = p.FechaOriginal.ToString("dd/MM/yyyy"), p.JuntaEnCaja, p.Nota}).ToList()
        gridSucursales.DataSource = dia.Sucursales.Select(Function(s) New With {s.Sucursal, s.Juntado, .PorPagar = s.PorPagar}).ToList()
        lblEstado.ForeColor = Color.Black
        ' Pending counts only payments whose Estado is not "Saldado", using Monto minus Aplicado;
        ' a 1000 payment with 400 applied adds 600.
        lblEstado.Text = $"{dia.Pagos.Count} pagos por {FormatoPos.MonedaConSigno(dia.Pagos.Sum(Function(p) p.Monto))}; pendientes {FormatoPos.MonedaConSigno(dia.Pagos.Where(Function(p) p.Estado <> "Saldado").Sum(Function(p) p.Monto - p.Aplicado))}."
    End Sub

    Private Sub Marcar(accion As String)
        ' Also guards against a grid row that has no matching entry in dia.Pagos.
        If gridPagos.CurrentRow Is Nothing OrElse dia Is Nothing OrElse gridPagos.CurrentRow.Index >= dia.Pagos.Count Then Avisar("Elige un pago.", False) : Return
        Dim p = dia.Pagos(gridPagos.CurrentRow.Index)
        ' Only payments with a ProgramadoId can be marked.
        If Not p.ProgramadoId.HasValue Then Avisar("Ese pago no es programado: se atiende desde su documento.", False) : Return
        Try
            ' Fecha is the payment's own original date, not the picked day; FechaNueva is sent
            ' only for REPROGRAMAR and is null for every other action.
            Mostrar(ClienteApi.MarcarPagoDelDia(New MarcarPagoDiaRequestDTO With {.ProgramadoId = p.ProgramadoId.Value, .Fecha = p.FechaOriginal.Date,
                .Accion = accion, .FechaNueva = If(accion = "REPROGRAMAR", dtpNueva.Value.Date, CType(Nothing, Date?)), .Nota = txtNota.Text.Trim()}))
            ' The grids first show the server response; when the payment's original date differs
            ' from the picked day, the picked day is then reloaded.
            If dtpFecha.Value.Date <> p.FechaOriginal.Date Then Cargar()
            ' p was read before the refresh, so the message names the payment that was marked.
            Avisar("Listo: " & p.Concepto & ".", True)
        Catch ex As Exception
            Avisar("No se pudo: " & ex.Message, False)
        End Try
    End Sub

    Private Sub Avisar(texto As String, bien As Boolean)
        lblEstado.ForeColor = If(bien, Color.SeaGreen, Color.Firebrick)
        lblEstado.Text = texto
    End Sub
End Class
