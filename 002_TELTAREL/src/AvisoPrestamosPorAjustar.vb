''' <summary>
''' El aviso al ABRIR TELTAREL para quien revisa préstamos (permiso
''' nomPrestamos) cuando la caja prestó dinero y la contadora aún NO lo
''' ajusta. El aviso invita a REVISAR el descuento de cada uno con calma
''' (ahora mismo o después). Por cada préstamo:
'''   • "Así está bien"        → confirma el descuento tal como vino.
'''   • "Cambiar descuento"    → pide el monto real y lo cambia.
'''   • "Era un adelanto"      → lo vuelve adelanto para que se descuente
'''     completo en la nómina en curso.
''' El aviso se ve una sola vez por sesión (la marca dura lo que el
''' proceso, no se guarda en BD).
''' </summary>
Public Module AvisoPrestamosPorAjustar

    ''' <summary>
    ''' Module-wide flag that limits the warning to once per process. It is set before the loans are
    ''' fetched, so a failed fetch or an empty list is not retried in this process. A user without
    ''' the permission leaves it unset, so a later call checks again.
    ''' </summary>
    Private yaAvisado As Boolean

    ''' <summary>Test-hook: confirmación programática por texto.</summary>
    Public QaConfirmar As Func(Of String, Boolean) = Nothing

    ''' <summary>
    ''' Test-hook: si está puesto, la prueba define el monto que caería
    ''' tipeándolo, SALTÁNDOSE el diálogo.
    ''' </summary>
    Public QaImporte As Decimal? = Nothing

    ''' <summary>
    ''' When the test hook is set, its answer replaces the dialog. Otherwise the Yes/No box defaults
    ''' to No (Button2), so pressing Enter declines and nothing is saved.
    ''' </summary>
    Private Function Confirmar(duenio As IWin32Window, texto As String) As Boolean
        If QaConfirmar IsNot Nothing Then Return QaConfirmar(texto)
        Return MessageBox.Show(duenio, texto, "TELTAREL - Prestamos de caja",
                               MessageBoxButtons.YesNo, MessageBoxIcon.Question,
                               MessageBoxDefaultButton.Button2) = DialogResult.Yes
    End Function

    ''' <summary>
    ''' Maps the periodicidad column to the word used in the phrases, matching case-insensitively on
    ''' the prefix. Any value that matches none of the three prefixes falls back to "semana".
    ''' </summary>
    Private Function Periodo(r As DataRow) As String
        Dim p = Convert.ToString(r("periodicidad")).ToUpperInvariant
        If p.StartsWith("QUINC") Then Return "quincena"
        If p.StartsWith("MENS") Then Return "mes"
        If p.StartsWith("CATOR") Then Return "catorcena"
        Return "semana"
    End Function

    ''' <summary>
    ''' Pluralizes the word from Periodo: "mes" becomes "meses", and every other word gets an "s"
    ''' (for example, "quincena" becomes "quincenas").
    ''' </summary>
    Private Function Plural(periodo As String) As String
        If periodo = "mes" Then Return "meses"
        Return periodo & "s"
    End Function

    ''' <summary>
    ''' Number of deductions needed to cover the total, rounded up so a partial last one still
    ''' counts. For example, 1000 / 300 = 3.33 gives 4. A zero or negative amount per period returns
    ''' 0 instead of dividing.
    ''' </summary>
    Private Function Cuantos(total As Decimal, porPeriodo As Decimal) As Integer
        If porPeriodo <= 0 Then Return 0
        Return CInt(Math.Ceiling(total / porPeriodo))
    End Function

    ''' <summary>La frase que la contadora lee para decidir: cuánto se le
    ''' descuenta, dónde, durante qué y por cuántas veces.</summary>
    Private Function AsiQueda(saldo As Decimal, porPeriodo As Decimal, periodo As String) As String
        ' Example: a balance of 1000 at 300 per "quincena" gives v = 4, so the phrase ends
        ' "durante 4 quincenas". Only v = 1 keeps the singular, so v = 0 also reads in the plural.
        Dim v = Cuantos(saldo, porPeriodo)
        Return "Se le descuentan " & FormatoPos.MonedaConSigno(porPeriodo) &
               " por " & periodo & " durante " & CStr(v) & " " &
               If(v = 1, periodo, Plural(periodo))
    End Function

    ''' <summary>
    ''' Si la caja prestó dinero recientemente y la contadora aún no los
    ''' ajusta, le da el aviso con sus opciones.
    ''' </summary>
    Public Sub Revisar(duenio As Form)
        ' The flag is checked and set before the permission-gated work, so a second call in the
        ' same process returns at once.
        If yaAvisado OrElse Not Sesion.TienePermiso("nomPrestamos") Then Exit Sub
        yaAvisado = True

        Dim tabla As DataTable
        ' Any exception from the API call silently drops the warning for this session, because the
        ' flag is already set.
        Try
            tabla = ClienteApi.NominaPrestamosPorAjustar()
        Catch
            Exit Sub
        End Try
        If tabla Is Nothing OrElse tabla.Rows.Count = 0 Then Exit Sub

        ' The window size and minimum size are clamped to the primary screen's working area, so
        ' small screens still fit the form.
        Dim area = Screen.PrimaryScreen.WorkingArea
        Using f As New Form With {
            .Text = "TELTAREL - Préstamos que dio la caja",
            .StartPosition = FormStartPosition.CenterParent,
            .Width = Math.Min(1280, area.Width),
            .Height = Math.Min(620, area.Height),
            .MinimumSize = New Size(Math.Min(780, area.Width), Math.Min(420, area.Height)),
            .ShowIcon = False
        }
            Dim lblPrincipal As New Label With {
                .Dock = DockStyle.Top, .Height = 70, .Padding = New Padding(12, 10, 12, 0),
                .Font = New Font("Segoe UI", 12, FontStyle.Bold)
            }
            ' Confirmation banner. It stays hidden until the first loan is resolved, and then
            ' shows the message of the latest action.
            Dim lblAccion As New Label With {
                .Dock = DockStyle.Top, .Height = 34, .Padding = New Padding(12, 6, 12, 0),
                .Visible = False,
                .Font = New Font("Segoe UI", 10, FontStyle.Bold),
                .ForeColor = Color.FromArgb(22, 101, 52),
                .BackColor = Color.FromArgb(220, 252, 231)
            }
            ' Recounts tabla.Rows on each call. AlTerminar calls it again after removing a row, so
            ' the count shown drops as loans are handled.
            Dim actualizarTexto As Action = Sub()
                                                lblPrincipal.Text =
                                                    "La caja le prestó dinero a " & tabla.Rows.Count & If(tabla.Rows.Count = 1, " empleado.", " empleados.") & Environment.NewLine &
                                                    "Revisa cada uno: si el descuento está bien, toca ""Así está bien""; si no, ""Cambiar descuento""."
                                            End Sub
            actualizarTexto()

            ' Display-only copy of the loans. The hidden id column is the only link from a clicked
            ' grid row back to its row in tabla.
            Dim lista As New DataTable
            lista.Columns.Add("id", GetType(Integer))
            lista.Columns.Add("Empleado", GetType(String))
            lista.Columns.Add("Fecha", GetType(String))
            lista.Columns.Add("Prestado", GetType(String))
            lista.Columns.Add("Así queda", GetType(String))
            ' Rebuilds every display row from tabla. A null loan date shows blank, and "Así queda"
            ' is computed from the pending balance, not from the original amount lent.
            Dim actualizarTabla As Action = Sub()
                                                lista.Rows.Clear()
                                                For Each r As DataRow In tabla.Rows
                                                    Dim p = Periodo(r)
                                                    Dim fecha = If(IsDBNull(r("fecha_prestamo")), "", FormatoPos.Fecha(Convert.ToDateTime(r("fecha_prestamo"))))
                                                    lista.Rows.Add(CInt(r("id")), Convert.ToString(r("empleado")), fecha,
                                                                   FormatoPos.MonedaConSigno(CDec(r("monto_total"))),
                                                                   AsiQueda(CDec(r("saldo_pendiente")), CDec(r("monto_descuento")), p))
                                                Next
                                            End Sub
            actualizarTabla()
            ' The grid is read-only, but clicks on the button columns still raise
            ' CellContentClick, which drives the actions.
            Dim dgv As New DataGridView With {
                .Dock = DockStyle.Fill, .ReadOnly = True,
                .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
                .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                .RowHeadersVisible = False, .MultiSelect = False,
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            }
            dgv.RowTemplate.Height = 44
            dgv.DataSource = lista
            ' Columns generated by the binding exist only after binding completes, so this runs on
            ' DataBindingComplete. Moving each button column to the last position in turn leaves
            ' them in the order bien, cambiar, adelanto at the right edge.
            Dim arreglar As Action = Sub()
                                         If dgv.Columns.Contains("id") Then dgv.Columns("id").Visible = False
                                         If dgv.Columns.Contains("Así queda") Then dgv.Columns("Así queda").FillWeight = 230
                                         If dgv.Columns.Contains("Empleado") Then dgv.Columns("Empleado").FillWeight = 140
                                         For Each nom In {"bien", "cambiar", "adelanto"}
                                             If dgv.Columns.Contains(nom) Then dgv.Columns(nom).DisplayIndex = dgv.Columns.Count - 1
                                         Next
                                     End Sub
            Dim botones = {
                Tuple.Create("bien", "Así está bien"),
                Tuple.Create("cambiar", "Cambiar descuento"),
                Tuple.Create("adelanto", "Era un adelanto")
            }
            ' The button columns are added by hand and are not part of lista.
            ' UseColumnTextForButtonValue shows the same label on every row.
            For Each b In botones
                dgv.Columns.Add(New DataGridViewButtonColumn With {
                    .Name = b.Item1, .HeaderText = "", .Text = b.Item2,
                    .UseColumnTextForButtonValue = True, .FlatStyle = FlatStyle.Standard,
                    .AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells, .MinimumWidth = 150
                })
            Next
            AddHandler dgv.DataBindingComplete, Sub() arreglar()
            ' Linear search of tabla by id. It returns Nothing once the loan has been removed.
            Dim BuscarFila As Func(Of Integer, DataRow) = Function(id) tabla.Rows.Cast(Of DataRow).FirstOrDefault(Function(r) CInt(r("id")) = id)
            ' Runs after a successful server call. It drops the loan from tabla and shows the
            ' banner, then closes the window when none remain, or otherwise refreshes the heading
            ' and rebuilds the grid.
            Dim AlTerminar As Action(Of Integer, String) = Sub(id, mensaje)
                                                               Dim r = BuscarFila(id)
                                                               If r IsNot Nothing Then tabla.Rows.Remove(r)
                                                               lblAccion.Text = "Listo: " & mensaje
                                                               lblAccion.Visible = True
                                                               If tabla.Rows.Count = 0 Then
                                                                   f.Close()
                                                               Else
                                                                   actualizarTexto()
                                                                   actualizarTabla()
                                                               End If
                                                           End Sub
            AddHandler dgv.CellContentClick,
                Sub(sender, ev)
                    ' Ignores clicks on the header row (index -1) and on any cell that is not a
                    ' button.
                    If ev.RowIndex < 0 OrElse Not (TypeOf dgv.Columns(ev.ColumnIndex) Is DataGridViewButtonColumn) Then Exit Sub
                    Dim accion = dgv.Columns(ev.ColumnIndex).Name
                    ' The loan is identified by its hidden id, not by the row index, because
                    ' rebuilding the grid after each action shifts the indexes.
                    Dim id = CInt(dgv.Rows(ev.RowIndex).Cells("id").Value)
                    ' BeginInvoke runs Atender after this click handler returns. The confirmation
                    ' dialogs, and the grid rebuild done through AlTerminar, therefore happen
                    ' outside the grid's own event. The row is looked up again by id at that later
                    ' time.
                    f.BeginInvoke(New Action(Sub() Atender(f, accion, id, BuscarFila(id), AlTerminar)))
                End Sub

            ' "Revisar después" es el camino LIBRE (cerrar sin acto): lo que
            ' quede sin tocar sigue en la lista hasta la próxima ocasión.
            Dim ftr As New FlowLayoutPanel With {
                .Dock = DockStyle.Bottom, .Height = 64,
                .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(8)
            }
            ' Closes the dialog with Cancel and makes no server call. It is also the form's
            ' CancelButton, so Escape does the same, and unhandled loans stay pending on the
            ' server.
            Dim btnDespues As New Button With {.Text = "Revisar después", .Width = 170, .Height = 48, .DialogResult = DialogResult.Cancel}
            Dim btnPrestamos As New Button With {.Text = "Abrir Préstamos", .Width = 170, .Height = 48}
            ftr.Controls.AddRange({btnDespues, btnPrestamos})
            AddHandler btnPrestamos.Click,
                Sub()
                    ' Closes this warning and then opens the loans form under the permission
                    ' check, owned by the original window rather than by this dialog.
                    f.Close()
                    SesionUI.AbrirFormularioConPermiso("nomPrestamos", New PrestamosEmpleadosForm, duenio)
                End Sub

            ' Docked controls added later are laid out first. Adding the grid first lets it fill
            ' only the space left between the two top labels and the bottom button bar.
            f.Controls.Add(dgv)
            f.Controls.Add(ftr)
            f.Controls.Add(lblAccion)
            f.Controls.Add(lblPrincipal)
            f.CancelButton = btnDespues
            TemaVisual.AplicarTema(f)
            ' Blocks until the window closes; the Using block then disposes the form and its
            ' controls.
            f.ShowDialog(duenio)
        End Using
    End Sub

    ''' <summary>Una acción por préstamo; deja constancia en el servidor de
    ''' lo que se decidió.</summary>
    Private Sub Atender(f As Form, accion As String, id As Integer, r As DataRow, terminar As Action(Of Integer, String))
        ' r is Nothing when the loan was already removed, for example by a second click queued
        ' before the first one finished, so the click does nothing.
        If r Is Nothing Then Exit Sub
        Dim empleado = Convert.ToString(r("empleado"))
        Dim per = Periodo(r)
        Dim total = CDec(r("monto_total"))
        Dim saldo = CDec(r("saldo_pendiente"))
        Dim actual = CDec(r("monto_descuento"))
        Try
            Select Case accion
                ' Shows the phrase built from the current values, and only on Yes marks the loan
                ' as adjusted without changing any amount.
                Case "bien"
                    If Not Confirmar(f, empleado & ": " & AsiQueda(saldo, actual, per) & "." &
                                     Environment.NewLine & Environment.NewLine & "¿Así queda?") Then Exit Sub
                    ClienteApi.NominaPrestamoAjustado(id)
                    terminar.Invoke(id, empleado & " queda así: " & AsiQueda(saldo, actual, per) & ".")
                Case "cambiar"
                    Dim nuevo = PedirDescuento(f, empleado, saldo, actual, per)
                    If Not nuevo.HasValue Then Exit Sub
                    ' If the entered amount equals the current deduction, the loan is only marked
                    ' as adjusted instead of sending a change.
                    If nuevo.Value = actual Then
                        ClienteApi.NominaPrestamoAjustado(id)
                    Else
                        ' A null periodo_id is passed as an empty Integer? rather than failing the
                        ' CInt conversion; the periodicidad text is sent as stored.
                        ClienteApi.NominaCambiarDescuentoPrestamo(id, nuevo.Value,
                            If(Not IsDBNull(r("periodo_id")), CInt(r("periodo_id")), CType(Nothing, Integer?)),
                            Convert.ToString(r("periodicidad")))
                    End If
                    ' The message is recomputed locally with the new amount. For example, a
                    ' balance of 1000 at 250 reads "durante 4" of the plural period.
                    terminar.Invoke(id, empleado & ": " & AsiQueda(saldo, nuevo.Value, per) & ".")
                Case "adelanto"
                    If Not Confirmar(f, "¿El préstamo de " & empleado & " por " & FormatoPos.MonedaConSigno(total) &
                                     " era un ADELANTO?" & Environment.NewLine & Environment.NewLine &
                                     "Se cancela el préstamo y en su lugar queda un adelanto del mismo importe, " &
                                     "que se descuenta completo en la nómina en curso.") Then Exit Sub
                    ' Only on confirmation does the server turn the loan into an advance. The
                    ' message repeats the full original amount, not the pending balance.
                    ClienteApi.NominaPrestamoAAdelanto(id)
                    terminar.Invoke(id, "el préstamo de " & empleado & " quedó como adelanto de " &
                                        FormatoPos.MonedaConSigno(total) & " (se descuenta en la nómina en curso).")
            End Select
        Catch ex As Exception
            MessageBox.Show(f, "No se pudo guardar: " & ex.Message, "TELTAREL - Prestamos de caja",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>Pide al dueño el monto real descontado (precargado con lo
    ''' que el sistema puso, sin pasarse del saldo). Nothing si cancela.</summary>
    Private Function PedirDescuento(duenio As Form, empleado As String, saldo As Decimal,
                                    actual As Decimal, per As String) As Decimal?
        ' Test-hook: sin botones, la prueba define el importe que caería
        If QaImporte.HasValue Then Return QaImporte
        Using f As New Form With {
            .Text = "Cambiar descuento - " & empleado,
            .FormBorderStyle = FormBorderStyle.FixedDialog, .MaximizeBox = False, .MinimizeBox = False,
            .StartPosition = FormStartPosition.CenterParent,
            .ClientSize = New Size(520, 230), .ShowIcon = False
        }
            Dim lbl As New Label With {.Left = 16, .Top = 14, .Width = 488, .Height = 48,
                                       .Font = New Font("Segoe UI", 11),
                                       .Text = "¿Cuánto se le descuenta a " & empleado & " por " & per & "?" &
                                               Environment.NewLine & "Debe " & FormatoPos.MonedaConSigno(saldo) & "."}
            ' The range is 1 to the balance, with a floor of 1. The preset deduction is clamped
            ' into that range: with a balance of 800, a current 1000 shows 800, and a current 0
            ' shows 1.
            Dim nud As New NumericUpDown With {
                .Left = 16, .Top = 70, .Width = 200, .Height = 40,
                .DecimalPlaces = 2, .Minimum = 1, .Maximum = Math.Max(1, saldo),
                .Value = Math.Min(Math.Max(1, actual), Math.Max(1, saldo)),
                .Increment = 50, .Font = New Font("Segoe UI", 14, FontStyle.Bold),
                .ThousandsSeparator = True
            }
            Dim lblQueda As New Label With {.Left = 16, .Top = 120, .Width = 488, .Height = 30,
                                            .Font = New Font("Segoe UI", 10)}
            ' Refreshes the live phrase from the control's value. It also runs on KeyUp, so typed
            ' digits update the phrase, not only the arrows.
            Dim actualizar As Action = Sub() lblQueda.Text =
                AsiQueda(saldo, nud.Value, per) & "."
            AddHandler nud.ValueChanged, Sub() actualizar()
            AddHandler nud.KeyUp, Sub() actualizar()
            actualizar()
            Dim btnOk As New Button With {.Text = "Guardar", .Left = 16, .Top = 164, .Width = 200, .Height = 48, .DialogResult = DialogResult.OK}
            Dim btnNo As New Button With {.Text = "X", .Left = 456, .Top = 164, .Width = 48, .Height = 48, .DialogResult = DialogResult.Cancel}
            f.Controls.AddRange({lbl, nud, lblQueda, btnOk, btnNo})
            f.AcceptButton = btnOk
            f.CancelButton = btnNo
            TemaVisual.AplicarTema(f)
            ' Any close other than Guardar, including X, Escape or the title-bar close, returns
            ' Nothing, and Atender then exits without calling the server.
            If f.ShowDialog(duenio) <> DialogResult.OK Then Return Nothing
            Return nud.Value
        End Using
    End Function

End Module
