''' <summary>
''' Shows, at most once per session and only for users with the "nomPrestamos" permission, a modal
''' window listing the loans that ClienteApi.NominaPrestamosPorAjustar returns. All actions work on
''' the same DataTable that the grid is bound to. A row leaves the table when its discount is
''' changed or when it is turned into an advance, and the window closes when the table is empty.
''' "Dejarlos así" marks every remaining row as adjusted, and "Ajustar ahora" hands the work over to
''' PrestamosEmpleadosForm.
''' </summary>
Public Module AvisoPrestamosPorAjustar

    ''' <summary>
    ''' Module-level flag, so it lives for the whole session; once set, Revisar returns immediately
    ''' on every later call.
    ''' </summary>
    Private yaAvisado As Boolean

    ''' <summary>
    ''' Consulta (una vez por sesión) la nómina que acaba de publicar la caja. Si trae
    ''' préstamos por ajustar, los muestra todos en una sola tabla y deja que el
    ''' administrador los ajuste por periodo —o los deje así—. Si no hay, no hace nada.
    ''' </summary>
    ''' <param name="duenio">Formulario principal, para centrar las ventanas.</param>
    Public Sub Revisar(duenio As Form)
        If yaAvisado OrElse Not Sesion.TienePermiso("nomPrestamos") Then Return
        ' The flag is set before the API call, so a failed call or an empty result still counts as
        ' the one allowed check for this session.
        yaAvisado = True
        Dim lista As DataTable
        Try
            ' Any exception from the service is swallowed and nothing is shown; because of the
            ' flag above, there is no retry this session.
            lista = ClienteApi.NominaPrestamosPorAjustar()
        Catch
            Return
        End Try
        ' A Nothing or empty result means there is nothing to adjust, and no window is created.
        If lista Is Nothing OrElse lista.Rows.Count = 0 Then Return

        Using f As New Form()
            f.Text = "TELTAREL - Préstamos otorgados desde la caja"
            f.StartPosition = FormStartPosition.CenterParent
            f.Width = 1000
            f.Height = 520
            f.MinimumSize = New Size(760, 400)
            f.ShowIcon = False

            ' The noun agrees with the count: 1 row gives "La caja otorgó 1 préstamo.", 3 rows
            ' give "3 préstamos.".
            Dim lbl As New Label With {
                .Dock = DockStyle.Top, .Height = 64,
                .Padding = New Padding(10, 8, 10, 0),
                .Font = New Drawing.Font("Segoe UI", 11),
                .Text = "La caja otorgó " & lista.Rows.Count & If(lista.Rows.Count = 1, " préstamo", " préstamos") & ". " &
                    "Escribe el descuento directamente en la columna Descuento (al terminar queda ajustado), " &
                    "o usa Ajustar ahora para el periodo."
            }

            Dim grid As New DataGridView With {
                .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
                .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .RowHeadersVisible = False,
                .DataSource = lista
            }
            ' Id columns and observaciones stay in the DataTable for the API calls but are hidden;
            ' any column not named here keeps its database name as its header.
            For Each col As DataGridViewColumn In grid.Columns
                Select Case col.Name
                    Case "id", "empleado_id", "periodo_id", "observaciones" : col.Visible = False
                    Case "empleado" : col.HeaderText = "Empleado"
                    Case "numero_empleado" : col.HeaderText = "No."
                    Case "sucursal" : col.HeaderText = "Sucursal"
                    Case "fecha_prestamo" : col.HeaderText = "Fecha"
                    Case "monto_total" : col.HeaderText = "Prestado"
                    Case "monto_descuento" : col.HeaderText = "Descuento"
                    Case "saldo_pendiente" : col.HeaderText = "Saldo"
                    Case "periodicidad" : col.HeaderText = "Periodicidad"
                    Case "periodo" : col.HeaderText = "Periodo"
                End Select
            Next

            ' Holds each loan's discount as it was loaded, keyed by loan id. A declined or failed
            ' edit is rolled back to this value, and no entry is ever updated, because a
            ' successful edit removes the row instead.
            Dim descuentoOriginal As Dictionary(Of Integer, Decimal) = New Dictionary(Of Integer, Decimal)()
            For Each fila As DataRow In lista.Rows
                descuentoOriginal(CInt(fila("id"))) = CDec(fila("monto_descuento"))
            Next
            ' Only monto_descuento is editable; every other column is locked one by one after the
            ' grid-wide ReadOnly is lifted.
            grid.ReadOnly = False
            For Each colEditable As DataGridViewColumn In grid.Columns
                colEditable.ReadOnly = (colEditable.Name <> "monto_descuento")
            Next
            If grid.Columns.Contains("monto_descuento") Then
                grid.Columns("monto_descuento").HeaderText = "Descuento (editable)"
            End If

            AddHandler grid.CellEndEdit,
                Sub(sender, ev)
                    If grid.Columns(ev.ColumnIndex).Name <> "monto_descuento" Then Return
                    Dim vista As DataRowView = TryCast(grid.Rows(ev.RowIndex).DataBoundItem, DataRowView)
                    If vista Is Nothing Then Return
                    Dim nuevo As Decimal = CDec(vista("monto_descuento"))
                    Dim anterior As Decimal = descuentoOriginal(CInt(vista("id")))
                    ' Nothing is sent when the value did not change. Otherwise the user must
                    ' confirm, and the default button is No. Example: original 500, typed 400,
                    ' answer No, and the cell goes back to 500.
                    If nuevo = anterior OrElse MessageBox.Show(f, "¿Cambiar el descuento del préstamo de " & Convert.ToString(vista("empleado")) & " de " & anterior.ToString("N2") & " a " & nuevo.ToString("N2") & " por periodo?", "TELTAREL",
                        MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                        vista("monto_descuento") = descuentoOriginal(CInt(vista("id")))
                        Return
                    End If
                    Try
                        ' A DBNull periodo_id is passed as Nothing rather than as a number.
                        ClienteApi.NominaCambiarDescuentoPrestamo(CInt(vista("id")), CDec(vista("monto_descuento")), If(Not IsDBNull(vista("periodo_id")), CType(CInt(vista("periodo_id")), Integer?), Nothing), Convert.ToString(vista("periodicidad")))
                        ' The row removal is posted with BeginInvoke, so it runs after CellEndEdit
                        ' returns instead of while the grid is still finishing the edit of that
                        ' same row.
                        grid.BeginInvoke(New MethodInvoker(
                            Sub()
                                lista.Rows.Remove(vista.Row)
                                If lista.Rows.Count = 0 Then f.Close()
                            End Sub))
                    Catch ex As Exception
                        ' On a service error the cell is restored, so the grid never shows a
                        ' discount that was not saved.
                        vista("monto_descuento") = descuentoOriginal(CInt(vista("id")))
                        MessageBox.Show(f, ex.Message, "TELTAREL", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End Try
                End Sub

            ' Because the flow is RightToLeft, the first button added ("Ajustar ahora") sits at
            ' the far right and "Después" at the far left.
            Dim saldo As FlowLayoutPanel = New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .Height = 64, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(8)}
            Dim btnAjustar As Button = New Button() With {.Text = "Ajustar ahora", .Width = 200, .Height = 48}
            Dim btnDejar As Button = New Button() With {.Text = "Dejarlos así", .Width = 160, .Height = 48}
            ' "Después" is the CancelButton and carries DialogResult.Cancel, so it and Esc close
            ' the window without any API call; the list will not reappear this session.
            Dim btnLuego As Button = New Button() With {.Text = "Después", .Width = 120, .Height = 48, .DialogResult = DialogResult.Cancel}
            Dim btnAdelanto As Button = New Button() With {.Text = "Era un adelanto", .Width = 180, .Height = 48}
            saldo.Controls.AddRange({btnAjustar, btnDejar, btnAdelanto, btnLuego})

            ' WinForms docks controls from the last added to the first, so the Fill grid is added
            ' first and gets whatever space the bottom panel and top label leave.
            f.Controls.Add(grid)
            f.Controls.Add(saldo)
            f.Controls.Add(lbl)
            f.CancelButton = btnLuego

            AddHandler btnAjustar.Click,
                Sub()
                    ' The dialog is closed before the loans form is opened through the
                    ' permission-checked helper, with the same owner.
                    f.Close()
                    SesionUI.AbrirFormularioConPermiso("nomPrestamos", New PrestamosEmpleadosForm(), duenio)
                End Sub
            AddHandler btnAdelanto.Click,
                Sub()
                    ' Acts only on the current row; if no row is current, the click does nothing.
                    Dim vista As DataRowView = TryCast(grid.CurrentRow?.DataBoundItem, DataRowView)
                    If vista Is Nothing Then Return
                    ' The default button is No. After a Yes, the row is removed only if the
                    ' service call succeeds.
                    If MessageBox.Show(f, "¿Lo capturaron mal? Se cancelará el préstamo de " & Convert.ToString(vista("empleado")) & " por " & CDec(vista("monto_total")).ToString("N2") & " y en su lugar quedará un ADELANTO del mismo importe, que se descuenta en la nómina en curso.", "TELTAREL",
                        MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
                    Try
                        ClienteApi.NominaPrestamoAAdelanto(CInt(vista("id")))
                        lista.Rows.Remove(vista.Row)
                        If lista.Rows.Count = 0 Then f.Close()
                    Catch ex As Exception
                        MessageBox.Show(f, ex.Message, "TELTAREL", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End Try
                End Sub
            AddHandler btnDejar.Click,
                Sub()
                    Try
                        ' Each remaining row is sent one at a time. At the first failure the loop
                        ' stops, the error is shown, and the window stays open; rows sent before
                        ' the failure are not removed from the table.
                        For Each fila As DataRow In lista.Rows
                            ClienteApi.NominaPrestamoAjustado(CInt(fila("id")))
                        Next
                    Catch ex As Exception
                        MessageBox.Show(f, ex.Message, "TELTAREL", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Return
                    End Try
                    f.Close()
                End Sub

            f.ShowDialog(duenio)
        End Using
    End Sub

End Module
