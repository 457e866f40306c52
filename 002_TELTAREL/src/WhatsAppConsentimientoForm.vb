' A Windows form for keeping the register of WhatsApp messaging consent. Its first tab lists
' consent records filtered by status and lets the user mark selected ones as ACEPTADO or BAJA. Its
' second tab lists clients or suppliers with a phone but no consent, and lets the user register
' consent for the selected ones. Each grid row keeps its WhatsAppConsentimientoDTO in Tag, and the
' action handlers read it back from there. After any save, Cargar reloads both grids from
' ClienteApi.
Imports WhatsAppPos

Public Class WhatsAppConsentimientoForm

    ''' <summary>
    ''' This is the consent wording saved as Texto whenever a record is set to ACEPTADO, both from
    ''' the register tab and from the candidates tab.
    ''' </summary>
    Private Const TextoConsentimiento As String = "El titular autorizo expresamente recibir por WhatsApp sus comprobantes, avisos de pedido y recordatorios de pago de esta empresa. Registrado por un empleado en el punto de contacto."

    Public Sub New()
        Text = "TELTAREL - Consentimiento de WhatsApp"
        StartPosition = FormStartPosition.CenterScreen
        Size = New Size(1500, 880)
        MinimumSize = New Size(1050, 620)

        tabs.SetBounds(12, 10, 1460, 810)
        tabs.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(tabs)

        ' The register tab is built before the candidates tab. Cargar relies on the controls both
        ' builders set up, so both must run before it is called below.
        ConstruirPadron(UiHelpers.NuevaPestana(tabs, "Padron"))
        ConstruirCandidatos(UiHelpers.NuevaPestana(tabs, "Por capturar"))

        TemaVisual.AplicarTema(Me)
        ConteoGrid.FijarSustantivo(gridPadron, "contactos")
        Cargar()
        CambiosEnVivo.Vincular(Me, AddressOf Cargar, Nothing)
    End Sub

    Private Sub ConstruirPadron(ByVal pagina As TabPage)
        Dim filtro As New GroupBox() With {
            .Text = "Filtro",
            .Left = 10, .Top = 8, .Width = 1420, .Height = 64,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        cboEstado.Items.AddRange(New Object() {"TODOS", "ACEPTADO", "PENDIENTE", "RECHAZADO", "BAJA"})
        cboEstado.SelectedIndex = 0
        UiHelpers.AgregarCampo(filtro, "Estado", 14, 26, cboEstado, 140, 24, UiHelpers.AnchoLabelEstandar, Nothing)

        Dim btnBuscar As New Button() With {.Text = "Buscar", .Left = 250, .Top = 22, .Width = 90, .Height = 28}
        AddHandler btnBuscar.Click, Sub() Cargar()
        filtro.Controls.Add(btnBuscar)

        Dim btnAceptar As New Button() With {.Text = "Marcar como ACEPTADO", .Left = 350, .Top = 22, .Width = 180, .Height = 28}
        AddHandler btnAceptar.Click, Sub() CambiarEstado("ACEPTADO")
        filtro.Controls.Add(btnAceptar)

        Dim btnBaja As New Button() With {.Text = "Dar de BAJA", .Left = 538, .Top = 22, .Width = 130, .Height = 28}
        AddHandler btnBaja.Click, Sub() CambiarEstado("BAJA")
        filtro.Controls.Add(btnBaja)

        pagina.Controls.Add(filtro)

        gridPadron.AllowUserToAddRows = False
        gridPadron.RowHeadersVisible = False
        gridPadron.ReadOnly = True
        gridPadron.AutoGenerateColumns = False
        gridPadron.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        ' MultiSelect lets CambiarEstado act on several records at once. The grid stays read-only,
        ' so changes happen only through the buttons.
        gridPadron.MultiSelect = True
        gridPadron.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Tipo", .HeaderText = "Tipo", .Width = 90})
        gridPadron.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Nombre", .HeaderText = "Nombre", .Width = 320})
        gridPadron.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Telefono", .HeaderText = "Telefono", .Width = 150})
        gridPadron.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Estado", .HeaderText = "Estado", .Width = 100})
        gridPadron.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Origen", .HeaderText = "Como se obtuvo", .Width = 140})
        gridPadron.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Fecha", .HeaderText = "Fecha", .Width = 130})
        gridPadron.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Usuario", .HeaderText = "Quien lo registro", .Width = 150})
        gridPadron.SetBounds(10, 80, 1420, 660)
        gridPadron.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        pagina.Controls.Add(gridPadron)
    End Sub

    Private Sub ConstruirCandidatos(ByVal pagina As TabPage)
        Dim panel As New GroupBox() With {
            .Text = "Contactos con telefono que todavia no tienen consentimiento",
            .Left = 10, .Top = 8, .Width = 1420, .Height = 64,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        ' The selected type is sent to ObtenerCandidatosConsentimientoWhatsApp. Changing it
        ' reloads only the candidates grid, not the register.
        cboTipo.Items.AddRange(New Object() {"CLIENTE", "PROVEEDOR"})
        cboTipo.SelectedIndex = 0
        UiHelpers.AgregarCampo(panel, "Tipo", 14, 26, cboTipo, 140, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        AddHandler cboTipo.SelectedIndexChanged, Sub() CargarCandidatos()

        Dim btnRegistrar As New Button() With {.Text = "Registrar consentimiento de los seleccionados", .Left = 250, .Top = 22, .Width = 320, .Height = 28}
        AddHandler btnRegistrar.Click, AddressOf RegistrarSeleccionados
        panel.Controls.Add(btnRegistrar)

        Dim aviso As New Label() With {
            .Text = "Solo se marca a quien REALMENTE lo autorizo. Un padron inflado no ahorra trabajo: produce reportes a Meta.",
            .Left = 590, .Top = 18, .Width = 520, .Height = 40,
            .ForeColor = Color.DimGray,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        panel.Controls.Add(aviso)
        pagina.Controls.Add(panel)

        gridCandidatos.AllowUserToAddRows = False
        gridCandidatos.RowHeadersVisible = False
        gridCandidatos.ReadOnly = True
        gridCandidatos.AutoGenerateColumns = False
        gridCandidatos.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridCandidatos.MultiSelect = True
        gridCandidatos.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Nombre", .HeaderText = "Nombre", .Width = 380})
        gridCandidatos.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "TelefonoCrudo", .HeaderText = "Como esta capturado", .Width = 200})
        ' This column shows TelefonoLegible, while the previous one shows the raw captured value.
        ' The user can compare the two before registering.
        gridCandidatos.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Telefono", .HeaderText = "Como quedaria", .Width = 200})
        gridCandidatos.SetBounds(10, 80, 1420, 660)
        gridCandidatos.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        pagina.Controls.Add(gridCandidatos)
    End Sub

    Public Sub Cargar()
        Try
            ' The grid is cleared only after the fetch succeeds. If the call throws, the previous
            ' rows stay on screen and the error is shown.
            Dim lista As List(Of WhatsAppConsentimientoDTO) = ClienteApi.ObtenerConsentimientosWhatsApp(cboEstado.SelectedItem.ToString())
            gridPadron.Rows.Clear()
            For Each consentimiento In lista
                Dim renglon As Integer = gridPadron.Rows.Add(New Object() {
                    consentimiento.DestinatarioTipo,
                    consentimiento.DestinatarioNombre,
                    consentimiento.TelefonoLegible,
                    consentimiento.Estado,
                    consentimiento.Origen,
                    If(consentimiento.Fecha.HasValue, consentimiento.Fecha.Value.ToString(FormatoPos.FormatoFechaHora), ""),
                    consentimiento.Usuario
                })
                ' CambiarEstado reads the DTO back from Tag. It edits this same object, so the row
                ' and the save share one instance.
                gridPadron.Rows(renglon).Tag = consentimiento
                ' ACEPTADO is shown in green, and BAJA and RECHAZADO in red. PENDIENTE and any
                ' other value keep the default color.
                Select Case consentimiento.Estado
                    Case "ACEPTADO"
                        gridPadron.Rows(renglon).DefaultCellStyle.ForeColor = Color.DarkGreen
                    Case "BAJA", "RECHAZADO"
                        gridPadron.Rows(renglon).DefaultCellStyle.ForeColor = Color.Firebrick
                End Select
            Next
        Catch ex As Exception
            MessageBox.Show("No se pudo cargar el padron: " & ex.Message, "WhatsApp", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        ' This sits outside the Try, so the candidates are refreshed even when the register fails
        ' to load.
        CargarCandidatos()
    End Sub

    Private Sub CargarCandidatos()
        Try
            Dim candidatos As List(Of WhatsAppConsentimientoDTO) = ClienteApi.ObtenerCandidatosConsentimientoWhatsApp(cboTipo.SelectedItem.ToString())
            gridCandidatos.Rows.Clear()
            For Each candidato In candidatos
                Dim renglon As Integer = gridCandidatos.Rows.Add(New Object() {
                    candidato.DestinatarioNombre,
                    candidato.TelefonoCrudo,
                    candidato.TelefonoLegible
                })
                gridCandidatos.Rows(renglon).Tag = candidato
                ' An empty Telefono marks a phone that could not be normalized. Such a row is
                ' shown in red with a tooltip, and RegistrarSeleccionados silently skips it.
                If candidato.Telefono = "" Then
                    gridCandidatos.Rows(renglon).DefaultCellStyle.ForeColor = Color.Firebrick
                    gridCandidatos.Rows(renglon).Cells("Telefono").ToolTipText = "No son 10 digitos. Corrigelo en el catalogo antes de registrarlo."
                End If
            Next
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar los candidatos: " & ex.Message, "WhatsApp", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' Marca el estado a los renglones del padron seleccionados. Pide confirmacion especial
    ' cuando se intenta reactivar a alguien que habia dado de baja.
    Private Sub CambiarEstado(ByVal estado As String)
        Dim seleccionados As New List(Of WhatsAppConsentimientoDTO)
        ' Rows without a DTO in Tag are ignored. An empty selection ends with a message and makes
        ' no API calls.
        For Each renglon As DataGridViewRow In gridPadron.SelectedRows
            Dim consentimiento As WhatsAppConsentimientoDTO = TryCast(renglon.Tag, WhatsAppConsentimientoDTO)
            If consentimiento IsNot Nothing Then
                seleccionados.Add(consentimiento)
            End If
        Next
        If seleccionados.Count = 0 Then
            MessageBox.Show("Selecciona al menos un renglon.", "WhatsApp", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Only the move to ACEPTADO is guarded. Moving to BAJA, or re-accepting records that are
        ' PENDIENTE or RECHAZADO, needs no extra confirmation.
        Dim darBaja As Integer = Enumerable.Count(seleccionados, Function(c) c.Estado = "BAJA")
        If estado = "ACEPTADO" AndAlso darBaja > 0 Then
            ' Button2 makes No the default, so pressing Enter cancels the reactivation. For
            ' example, if 3 are selected and 1 is in BAJA, the dialog says "1 de los
            ' seleccionados…".
            Dim respuesta As DialogResult = MessageBox.Show(darBaja & " de los seleccionados PIDIERON QUE NO SE LES ESCRIBIERA (estado BAJA)." & vbCrLf & vbCrLf &
                "Volver a marcarlos como aceptados hace que reciban mensajes otra vez. Si no lo autorizaron de nuevo, esto termina en un reporte a Meta y baja la calidad del numero de la empresa." & vbCrLf & vbCrLf &
                "¿Reactivarlos de todas formas?", "Reactivar una baja", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2)
            If respuesta <> DialogResult.Yes Then
                Return
            End If
        End If

        Try
            For Each consentimiento In seleccionados
                Dim estadoAnterior = consentimiento.Estado
                Dim origenAnterior = consentimiento.Origen
                Dim textoAnterior = consentimiento.Texto
                ' These fields are changed in place on the object the grid row holds. Their old
                ' values are kept above so they can be restored if the save fails.
                consentimiento.Estado = estado
                consentimiento.Origen = "PANTALLA"
                ' ACEPTADO stores the full consent text. Any other target state, which here can
                ' only be BAJA, stores a fixed note.
                consentimiento.Texto = If(estado = "ACEPTADO", TextoConsentimiento, "Baja registrada desde la pantalla de consentimiento.")
                Try
                    ClienteApi.GuardarConsentimientoWhatsApp(consentimiento)
                Catch
                    ' The old values are restored so the object held by the grid row matches what
                    ' is saved. Throw then stops the loop. For example, with 3 selected and a
                    ' failure on the second, the first stays saved, the second is restored, and
                    ' the third is never sent.
                    consentimiento.Estado = estadoAnterior
                    consentimiento.Origen = origenAnterior
                    consentimiento.Texto = textoAnterior
                    Throw
                End Try
            Next
            ' The reload and the success message run only when every save succeeded. After a
            ' failure the grid is not reloaded, and only the error message appears.
            Cargar()
            MessageBox.Show(seleccionados.Count & " contacto(s) quedaron como " & estado & ".", "WhatsApp", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("No se pudo guardar: " & ex.Message, "WhatsApp", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' Registra, de los contactos sin consentimiento seleccionados, el que de verdad
    ' autorizaron. Sin telefono valido no se puede contactar, asi que no se deja.
    Private Sub RegistrarSeleccionados(ByVal sender As Object, ByVal e As EventArgs)
        Dim seleccionados As New List(Of WhatsAppConsentimientoDTO)
        For Each renglon As DataGridViewRow In gridCandidatos.SelectedRows
            Dim candidato As WhatsAppConsentimientoDTO = TryCast(renglon.Tag, WhatsAppConsentimientoDTO)
            ' Candidates with an empty Telefono are left out without warning. If all the selected
            ' rows lack a phone, the message below is shown instead of the confirmation.
            If candidato IsNot Nothing AndAlso candidato.Telefono <> "" Then
                seleccionados.Add(candidato)
            End If
        Next
        If seleccionados.Count = 0 Then
            MessageBox.Show("Selecciona al menos un contacto con telefono valido.", "WhatsApp", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' The count in this message covers only contacts with a valid phone. No is the default
        ' button, so confirming takes a deliberate choice.
        Dim respuesta As DialogResult = MessageBox.Show(
            "Se va a registrar el consentimiento de " & seleccionados.Count & " contacto(s)." & vbCrLf & vbCrLf &
            "Marcalos SOLO si de verdad autorizaron recibir mensajes. Queda grabado quien lo registro y cuando." & vbCrLf & vbCrLf &
            "¿Continuar?", "Registrar consentimiento", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
        If respuesta <> DialogResult.Yes Then
            Return
        End If

        Dim correctos As Integer = 0
        Dim fallidos As Integer = 0
        ' Unlike CambiarEstado, each save is tried on its own, so one failure does not stop the
        ' others.
        For Each individuo In seleccionados
            Try
                individuo.Estado = "ACEPTADO"
                individuo.Origen = "PANTALLA"
                individuo.Texto = TextoConsentimiento
                ClienteApi.GuardarConsentimientoWhatsApp(individuo)
                correctos += 1
            Catch
                ' The exception is discarded and only counted. The summary gives totals, not which
                ' contacts failed.
                fallidos += 1
            End Try
        Next
        ' Always reloads, so contacts saved successfully move from the candidates tab to the
        ' register.
        Cargar()
        ' For example, with 5 selected and 2 failures, the message reads "3 registrado(s)."
        ' followed by a line with "2 no se pudieron". With no failures, only the first line
        ' appears.
        MessageBox.Show(correctos & " registrado(s)." & If(fallidos > 0, vbCrLf & fallidos & " no se pudieron (revisa el telefono).", ""), "WhatsApp", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub
End Class
