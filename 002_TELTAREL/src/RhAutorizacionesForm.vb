' A Windows Forms tray lists authorization requests fetched from ClienteApi.RhAutorizaciones,
' filtered by state and branch, and lets the user approve or reject the current row or have the
' API create the requests that are missing. Every action that changes data ends in Cargar, which
' refetches the table, hides internal columns, retitles headers and then calls Pintar to color
' rows. Resolver reads the hidden id column and the estado, resuelto, resolvio, empleado,
' incidencia, desde and hasta columns of the bound row, so those names must keep coming back from
' the API.
Imports System.Drawing
Imports System.Windows.Forms

Public Class RhAutorizacionesForm
    Inherits Form

    ' La bandeja de autorizaciones de incidencias. Reutiliza la cola que alimenta el
    ' portal: solicitudes PENDIENTE/APROBADA/RECHAZADA con el empleado, el desglose y lo que
    ' escribio quien la capturo. Aqui A/R resuelve y el comentario se le muestra al empleado.
    Private ReadOnly cboSucursal As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboEstado As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly btnAprobar As New Button() With {.Text = "Aprobar", .Width = 130}
    Private ReadOnly btnRechazar As New Button() With {.Text = "Rechazar", .Width = 130}
    Private ReadOnly btnSolicitar As New Button() With {.Text = "Levantar solicitudes que faltan", .Width = 250}

    Public Sub New()
        Text = "Autorizaciones de Recursos Humanos"
        Width = 1500 : Height = 880
        MinimumSize = New Size(1150, 640)
        StartPosition = FormStartPosition.CenterScreen

        Dim gbBuscar As New GroupBox() With {.Text = "Que ver", .Left = 15, .Top = 12, .Width = 1450, .Height = 80,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(gbBuscar)
        AgregarCampo(gbBuscar, "Sucursal", 15, 32, cboSucursal, 220, 24, UiHelpers.AnchoLabelCompacto)
        AgregarCampo(gbBuscar, "Estado", 330, 32, cboEstado, 180, 24, 60)
        cboEstado.Items.AddRange(New Object() {"PENDIENTE", "APROBADA", "RECHAZADA", "(todas)"})
        ' The state combo is set here, before its SelectedIndexChanged handler is attached further
        ' down, so this selection does not trigger a load of its own.
        cboEstado.SelectedIndex = 0
        Dim btnBuscar As New Button() With {.Text = "Buscar", .Left = 600, .Top = 29, .Width = 110}
        gbBuscar.Controls.Add(btnBuscar)
        AddHandler btnBuscar.Click, Sub(a, e) Cargar()
        btnSolicitar.SetBounds(730, 29, btnSolicitar.Width, 28)
        gbBuscar.Controls.Add(btnSolicitar)
        AddHandler btnSolicitar.Click, AddressOf SolicitarPendientes
        Call New ToolTip().SetToolTip(btnSolicitar,
            "Crea la solicitud de las incidencias activas cuyo tipo exige autorizacion y todavia no la tienen. Correrlo dos veces no duplica nada.")

        PrepararGrid(grid) : grid.SetBounds(15, 104, 1450, 700)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        Controls.Add(grid)

        btnAprobar.SetBounds(15, 812, btnAprobar.Width, 30)
        btnRechazar.SetBounds(155, 812, btnRechazar.Width, 30)
        For Each b In New Button() {btnAprobar, btnRechazar}
            b.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
            Controls.Add(b)
        Next
        AddHandler btnAprobar.Click, Sub(a, e) Resolver("APROBADA")
        AddHandler btnRechazar.Click, Sub(a, e) Resolver("RECHAZADA")

        ' From here on, changing either combo reloads at once; the Buscar button reloads with the
        ' same filters.
        AddHandler cboSucursal.SelectedIndexChanged, Sub(a, e) Cargar()
        AddHandler cboEstado.SelectedIndexChanged, Sub(a, e) Cargar()
        PoblarComboSucursales(cboSucursal, True)
        TemaVisual.AplicarTema(Me)
        Cargar()
    End Sub

    Private Sub Cargar()
        Try
            ' The "(todas)" choice is sent as an empty state filter, while any other choice is
            ' sent as its literal text, such as PENDIENTE.
            Dim dt = ClienteApi.RhAutorizaciones(If(cboEstado.Text = "(todas)", "", cboEstado.Text), IdSeleccionado(cboSucursal))
            grid.DataSource = dt
            ' These columns are only hidden and stay in the bound DataTable, which is why Resolver
            ' can still read the id of the chosen row.
            OcultarColumnasGrid(grid, "id", "entidad", "entidad_id", "nivel")
            TitularColumnas(grid, New Dictionary(Of String, String) From {
                {"estado", "Estado"}, {"empleado", "Empleado"}, {"incidencia", "Incidencia"},
                {"desde", "Del"}, {"hasta", "Al"}, {"dias", "Dias"},
                {"observaciones", "Observaciones"}, {"comentario", "Comentario"},
                {"resolvio", "Resolvio"}, {"resuelto", "Resuelto el"}, {"solicitada", "Solicitada"}})
            ' Pintar has to run after the DataSource is set, because it reads the estado cell of
            ' each bound row.
            Pintar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Pintar()
        For Each fila As DataGridViewRow In grid.Rows
            ' If(…, "") covers a cell holding Nothing; any state other than PENDIENTE or
            ' RECHAZADA, APROBADA included, keeps the default colors.
            Select Case (If(fila.Cells("estado").Value, "")).ToString()
                Case "PENDIENTE" : fila.DefaultCellStyle.BackColor = Color.FromArgb(255, 248, 214)
                Case "RECHAZADA" : fila.DefaultCellStyle.ForeColor = TemaVisual.Peligro
            End Select
        Next
    End Sub

    ' Crea las solicitudes que faltan (incidencias activas, tipo que exige, aun no solicitadas).
    Private Sub SolicitarPendientes(sender As Object, e As EventArgs)
        Try
            ' The value returned by the API is joined to the message as the count of new requests,
            ' and the reload that follows shows them in the grid.
            MessageBox.Show(ClienteApi.RhAutorizacionesSolicitar() & " solicitud(es) nuevas.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Cargar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Resolver(estado As String)
        ' This stops the action when there is no current row, or when the current row is the
        ' grid's empty new-row placeholder.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.DataBoundItem Is Nothing Then
            MessageBox.Show("Elige la solicitud.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information) : Return
        End If
        Dim f = CType(grid.CurrentRow.DataBoundItem, DataRowView)
        ' Only pending requests can be resolved; for any other row the message reports when and by
        ' whom it was resolved, and nothing is sent.
        If f("estado").ToString() <> "PENDIENTE" Then
            MessageBox.Show("Esa solicitud ya se resolvio el " & f("resuelto").ToString() &
                            " (" & f("resolvio").ToString() & ").", Text, MessageBoxButtons.OK, MessageBoxIcon.Information) : Return
        End If
        ' Approvals are sent with an empty comment, while a rejection needs a reason that is not
        ' blank, and cancelling or leaving it blank aborts before the confirmation step.
        Dim comentario As String = ""
        If estado = "RECHAZADA" Then
            comentario = PedirTexto(Me, Text, "¿Por que se rechaza? (se le muestra a quien la capturo)")
            If String.IsNullOrWhiteSpace(comentario) Then Return
        End If
        Dim resumen = f("empleado").ToString() & " -- " & f("incidencia").ToString() &
                      " del " & f("desde").ToString() & " al " & f("hasta").ToString()
        ' For a rejection, the prompt reads "Rechazar la solicitud de:", then a blank line, then
        ' the summary "employee -- incidence del X al Y".
        If Not ConfirmarAccion(Me, Text, (If(estado = "APROBADA", "Aprobar", "Rechazar")) &
                               " la solicitud de:" & Environment.NewLine & Environment.NewLine & resumen) Then Return
        Try
            ' The reload shows the new state of the row, and if the call throws, the grid keeps
            ' its previous contents and only the warning is shown.
            ClienteApi.RhAutorizacionResolver(Convert.ToInt32(f("id")), estado, comentario)
            Cargar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
