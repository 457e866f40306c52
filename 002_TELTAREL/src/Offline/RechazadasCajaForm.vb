' Lists the offline operations that the server rejected and lets the user either mark one as
' reviewed or send it back to the queue, keeping the list current while the window is open. Cargar
' binds ContingenciaCliente.ListarRechazadas to the grid, restores the previous selection by Seq,
' and calls Habilitar to set the buttons from the selected row. Both actions call
' ContingenciaCliente first and then Cargar. ColaCambio can fire from the thread that delivers
' operations, so AlCambiarCola hands Cargar to the window thread with BeginInvoke. The handler is
' detached when the form closes.
Namespace Offline

    ''' <summary>
    ''' Las operaciones hechas sin servidor que el servidor rechazo al entregarlas (la franja de
    ''' AvisoSinServidor lleva aqui). Cada una trae su folio, total y el motivo; se marca como
    ''' revisada (queda quien la reviso) o, ya corregida la causa, se vuelve a mandar a la cola.
    ''' </summary>
    Public Class RechazadasCajaForm
        Inherits Form

        Private ReadOnly grid As New DataGridView()
        Private ReadOnly lblResumen As New Label() With {.AutoSize = False, .Font = New Font("Segoe UI", 10.0F)}
        Private ReadOnly btnRevisada As New Button() With {.Text = "Marcar revisada", .Width = 160, .Height = 36}
        Private ReadOnly btnReintentar As New Button() With {.Text = "Volver a mandar", .Width = 160, .Height = 36}
        Private ReadOnly btnCerrar As New Button() With {.Text = "Cerrar", .Width = 120, .Height = 36}
        ''' <summary>
        ''' Holding one delegate instance lets the FormClosed handler detach exactly the delegate
        ''' that was attached, so queue changes stop reaching this form once it is closed.
        ''' </summary>
        Private ReadOnly repintar As ContingenciaCliente.ColaCambioEventHandler = AddressOf AlCambiarCola

        Public Sub New()
            Text = "Operaciones sin servidor que el servidor rechazo"
            Width = 980
            Height = 560
            MinimumSize = New Size(760, 420)
            StartPosition = FormStartPosition.CenterParent

            Construir()
            TemaVisual.AplicarTema(Me)
            Cargar()
            ' La cola cambia desde el hilo que entrega: se repinta en el de la ventana.
            AddHandler ContingenciaCliente.ColaCambio, repintar
            AddHandler FormClosed, Sub() RemoveHandler ContingenciaCliente.ColaCambio, repintar
        End Sub

        Private Sub Construir()
            lblResumen.SetBounds(15, 12, 935, 44)
            lblResumen.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            Controls.Add(lblResumen)

            grid.SetBounds(15, 60, 935, 390)
            grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
            grid.ReadOnly = True
            grid.AllowUserToAddRows = False
            grid.RowHeadersVisible = False
            grid.MultiSelect = False
            grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            grid.AutoGenerateColumns = False
            Columna("Seq", "#", 60, "")
            Columna("Tipo", "Operacion", 110, "")
            Columna("Folio", "Folio", 110, "")
            Columna("Total", "Total", 110, "N2")
            Columna("Creado", "Hecha", 150, "")
            Dim motivo = Columna("Motivo", "Motivo del rechazo", 380, "")
            motivo.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            AddHandler grid.SelectionChanged, Sub() Habilitar()
            Controls.Add(grid)

            btnRevisada.Location = New Point(15, 465)
            btnReintentar.Location = New Point(185, 465)
            btnCerrar.Location = New Point(830, 465)
            btnRevisada.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom
            btnReintentar.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom
            btnCerrar.Anchor = AnchorStyles.Right Or AnchorStyles.Bottom
            AddHandler btnRevisada.Click, AddressOf MarcarRevisada
            AddHandler btnReintentar.Click, AddressOf Reintentar
            AddHandler btnCerrar.Click, Sub() Close()
            Controls.AddRange(New Control() {btnRevisada, btnReintentar, btnCerrar})
            CancelButton = btnCerrar
        End Sub

        ''' <summary>
        ''' Because AutoGenerateColumns is off, each column binds through DataPropertyName to the
        ''' RechazadaLocal property of the same name. A non-empty format also right-aligns the
        ''' cells, so only Total is aligned as a number.
        ''' </summary>
        Private Function Columna(propiedad As String, encabezado As String, ancho As Integer, formato As String) As DataGridViewTextBoxColumn
            Dim c As New DataGridViewTextBoxColumn() With {.DataPropertyName = propiedad, .Name = propiedad, .HeaderText = encabezado, .Width = ancho}
            If formato <> "" Then
                c.DefaultCellStyle.Format = formato
                c.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
            grid.Columns.Add(c)
            Return c
        End Function

        Private Sub AlCambiarCola()
            ' BeginInvoke needs a live window handle. An event that arrives before the handle
            ' exists or after disposal is ignored rather than queued.
            If IsDisposed OrElse Not IsHandleCreated Then Return
            Try
                BeginInvoke(New Action(AddressOf Cargar))
            Catch ex As InvalidOperationException
                ' La ventana se estaba cerrando.
            End Try
        End Sub

        Private Sub Cargar()
            ' The selected Seq is captured before rebinding because replacing DataSource resets
            ' the current row. For example, if #42 was selected and is still rejected after the
            ' reload, the loop selects it again. If it is gone, the grid keeps its default
            ' selection.
            Dim elegido = Seleccionada()?.Seq
            Dim lista = ContingenciaCliente.ListarRechazadas()
            grid.DataSource = lista
            lblResumen.Text = If(lista.Count = 0,
                "No hay operaciones rechazadas.",
                lista.Count & " operacion(es) rechazada(s). Revisa el motivo; si se corrigio la causa (por ejemplo, se abrio el turno), vuelve a mandarla.")
            If elegido.HasValue Then
                For Each fila As DataGridViewRow In grid.Rows
                    If DirectCast(fila.DataBoundItem, ContingenciaCliente.RechazadaLocal).Seq = elegido.Value Then fila.Selected = True : Exit For
                Next
            End If
            Habilitar()
        End Sub

        Private Function Seleccionada() As ContingenciaCliente.RechazadaLocal
            If grid.CurrentRow Is Nothing Then Return Nothing
            Return TryCast(grid.CurrentRow.DataBoundItem, ContingenciaCliente.RechazadaLocal)
        End Function

        Private Sub Habilitar()
            Dim r = Seleccionada()
            ' A row whose Motivo already starts with "revisada por " (any letter case) counts as
            ' reviewed, so marking it again is disabled. Sending again stays enabled for any
            ' selected row, reviewed or not.
            btnRevisada.Enabled = r IsNot Nothing AndAlso Not r.Motivo.StartsWith("revisada por ", StringComparison.OrdinalIgnoreCase)
            btnReintentar.Enabled = r IsNot Nothing
        End Sub

        Private Sub MarcarRevisada(sender As Object, e As EventArgs)
            Dim r = Seleccionada()
            If r Is Nothing Then Return
            ' The current user's name is passed as the reviewer. Reloading afterwards shows the
            ' row as it now stands in the queue.
            ContingenciaCliente.MarcarRevisada(r.Seq, Sesion.NombreUsuarioActual)
            Cargar()
        End Sub

        Private Sub Reintentar(sender As Object, e As EventArgs)
            Dim r = Seleccionada()
            If r Is Nothing Then Return
            ' The operation is sent back only on Yes. The folio part of the question is left out
            ' when Folio is empty.
            If MessageBox.Show("Se vuelve a mandar la operacion #" & r.Seq & If(r.Folio <> "", " (folio " & r.Folio & ")", "") &
                               " al servidor. Si la causa del rechazo sigue, la vuelve a rechazar." & vbCrLf & vbCrLf & "¿Mandarla?",
                               Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
            ContingenciaCliente.Reintentar(r.Seq)
            Cargar()
        End Sub

    End Class

End Namespace
