''' <summary>
''' Lo que se mandan las empresas hermanas (pedidos, ventas, depositos...): lo enviado y lo recibido,
''' con su estado, el documento de origen y el que se genero. La lista sale de /api/hermanas/movimientos;
''' elegir uno muestra sus renglones (/api/hermanas/bandeja/{id}/renglones) y uno recibido pendiente se
''' puede rechazar con su motivo (/api/hermanas/bandeja/{id}/rechazar).
''' </summary>
Public Class HermanasMovimientosForm
    Inherits Form

    Private ReadOnly cboDireccion As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboEstado As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly grid As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False, .AutoGenerateColumns = False}
    Private ReadOnly gridRenglones As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False}
    Private ReadOnly txtMotivo As New TextBox
    Private ReadOnly lblEstado As New Label With {.AutoSize = False}

    ''' <summary>
    ''' Holds the last list loaded. Grid rows are added in this order, so a row index is also an
    ''' index into this list.
    ''' </summary>
    Private movimientos As New List(Of MovimientoHermanaDTO)

    Public Sub New()
        Text = "Movimientos entre empresas hermanas"
        Width = 1280
        Height = 760
        StartPosition = FormStartPosition.CenterScreen

        cboDireccion.Items.AddRange({"TODOS", "RECIBIDO", "ENVIADO"})
        cboEstado.Items.AddRange({"TODOS", "POR_CONFIRMAR", "CONFIRMADO", "RECHAZADO", "CANCELADO_ORIGEN"})
        cboDireccion.SelectedIndex = 0
        cboEstado.SelectedIndex = 0
        UiHelpers.AgregarCampo(Me, "Direccion", 20, 18, cboDireccion, 130)
        UiHelpers.AgregarCampo(Me, "Estado", 270, 18, cboEstado, 130)
        Dim btnBuscar As New Button With {.Text = "Buscar", .Left = 520, .Top = 12, .Width = 100, .Height = 30}
        ' Each tuple is (name, header, width), in the same order as the values added in Cargar.
        For Each c In {("Direccion", "Dir.", 80), ("Clase", "Movimiento", 150), ("OtraEmpresa", "Otra empresa", 180), ("Origen", "Documento de origen", 150),
                       ("Total", "Total", 100), ("Estado", "Estado", 90), ("Creado", "Llego", 120), ("Generado", "Documento generado", 150),
                       ("Resuelto", "Resolvio", 140), ("Motivo", "Motivo", 180)}
            grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = c.Item1, .HeaderText = c.Item2, .Width = c.Item3})
        Next
        grid.SetBounds(20, 52, 1230, 380)
        ' The main grid keeps its height, while the details grid is anchored on all sides and
        ' absorbs any vertical resize. The reject row stays pinned to the bottom.
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        gridRenglones.SetBounds(20, 442, 1230, 200)
        gridRenglones.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        UiHelpers.AgregarCampo(Me, "Motivo", 20, 660, txtMotivo, 400)
        Dim btnRechazar As New Button With {.Text = "Rechazar", .Left = 530, .Top = 654, .Width = 120, .Height = 32}
        lblEstado.SetBounds(660, 652, 590, 50)
        For Each c As Control In {txtMotivo, btnRechazar, lblEstado}
            c.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Next
        Controls.AddRange({btnBuscar, grid, gridRenglones, btnRechazar, lblEstado})
        AddHandler btnBuscar.Click, Sub() Cargar()
        AddHandler btnRechazar.Click, AddressOf Rechazar
        AddHandler grid.SelectionChanged, AddressOf Elegir

        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Function Filtro(cbo As ComboBox) As String
        Return If(CStr(cbo.SelectedItem) = "TODOS", "", CStr(cbo.SelectedItem))
    End Function

    Private Sub Cargar()
        Try
            movimientos = ClienteApi.ObtenerMovimientosHermanas(Filtro(cboDireccion), Filtro(cboEstado))
            ' Elegir is detached while rows are rebuilt so it cannot fire mid-refresh. Afterwards
            ' the selection and the details grid are cleared, so nothing shown belongs to the
            ' previous list.
            RemoveHandler grid.SelectionChanged, AddressOf Elegir
            grid.Rows.Clear()
            For Each m In movimientos
                ' Clase is used when ClaseTexto is empty. Trim keeps missing parts from leaving
                ' stray spaces: OrigenTipo "PEDIDO" with an empty folio shows "PEDIDO", and an
                ' unresolved movement shows ResueltoPor alone or nothing.
                grid.Rows.Add(m.Direccion, If(m.ClaseTexto = "", m.Clase, m.ClaseTexto), m.OtraEmpresa, Trim(m.OrigenTipo & " " & m.OrigenFolio),
                              FormatoPos.Moneda(m.Total), m.Estado, m.CreadoEn.ToString("g"), Trim(m.GeneradoTipo & " " & m.GeneradoFolio),
                              Trim(m.ResueltoPor & " " & If(m.ResueltoEn.HasValue, m.ResueltoEn.Value.ToString("g"), "")), m.Motivo)
            Next
            grid.ClearSelection()
            gridRenglones.DataSource = Nothing
            AddHandler grid.SelectionChanged, AddressOf Elegir
            Avisar($"{movimientos.Count} movimiento(s).", True)
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Function Elegido() As MovimientoHermanaDTO
        If grid.SelectedRows.Count = 0 Then Return Nothing
        Return movimientos(grid.SelectedRows(0).Index)
    End Function

    Private Sub Elegir(sender As Object, e As EventArgs)
        Dim m = Elegido()
        If m Is Nothing Then Return
        Try
            gridRenglones.DataSource = ClienteApi.ObtenerRenglonesBandejaHermana(m.Id).
                Select(Function(r) New With {r.Codigo, r.Articulo, r.Unidad, r.Cantidad, r.CostoUnitario, r.DescuentoPct, r.Importe, r.Surtida}).ToList()
            lblEstado.Text = ""
        Catch ex As Exception
            gridRenglones.DataSource = Nothing
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub Rechazar(sender As Object, e As EventArgs)
        Dim m = Elegido()
        ' Only incoming movements still in POR_CONFIRMAR can be rejected. The reason is required
        ' because the sending company sees it.
        If m Is Nothing OrElse m.Direccion <> "RECIBIDO" OrElse m.Estado <> "POR_CONFIRMAR" Then
            Avisar("Solo se rechaza un movimiento recibido que siga pendiente.", False)
            Return
        End If
        If txtMotivo.Text.Trim() = "" Then
            Avisar("Escribe el motivo del rechazo; la otra empresa lo vera.", False)
            Return
        End If
        Try
            ClienteApi.RechazarBandejaHermana(m.Id, txtMotivo.Text.Trim())
            txtMotivo.Clear()
            ' Reloading clears the selection and writes a count to the status line, which the
            ' success message then replaces.
            Cargar()
            Avisar("Rechazado. La otra empresa lo vera en lo que envio.", True)
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub Avisar(texto As String, bien As Boolean)
        lblEstado.ForeColor = If(bien, Color.SeaGreen, Color.Firebrick)
        lblEstado.Text = texto
    End Sub
End Class
