''' <summary>
''' Transfer of one article between two warehouses of the company (POST /api/inventario/traspaso-almacen).
''' desdeCaja: opened from the till's inventory menu, with larger controls for the touch screen.
''' </summary>
Public Class TraspasoAlmacenForm
    Inherits Form

    Private ReadOnly cboOrigen As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboDestino As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtArticulo As New TextBox
    Private ReadOnly txtCantidad As New TextBox
    Private ReadOnly txtConcepto As New TextBox
    Private ReadOnly lblResultado As New Label With {.AutoSize = False}
    Private ReadOnly btnRegistrar As New Button With {.Text = "Registrar traspaso"}

    Public Sub New(desdeCaja As Boolean)
        Text = "Traspaso entre almacenes"
        Width = 560
        Height = 360
        StartPosition = FormStartPosition.CenterParent
        If desdeCaja Then Font = New Font("Segoe UI", 12)
        Construir()
        CargarAlmacenes()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim fila = 20
        ' The first tuple's Control is cast to Control so that every pair is typed (String,
        ' Control). Each row goes 40 px below the last, starting at 20, so the button lands at 220
        ' and the result label at 264.
        For Each par In {("Almacen origen", CType(cboOrigen, Control)), ("Almacen destino", cboDestino), ("Articulo (codigo)", txtArticulo),
                         ("Cantidad", txtCantidad), ("Concepto", txtConcepto)}
            ' The label sits 3 px lower than its 28 px box so its text lines up with the box's
            ' text.
            Controls.Add(New Label With {.Text = par.Item1, .Left = 20, .Top = fila + 3, .Width = 150})
            par.Item2.SetBounds(180, fila, 330, 28)
            Controls.Add(par.Item2)
            fila += 40
        Next
        btnRegistrar.SetBounds(180, fila, 200, 34)
        AddHandler btnRegistrar.Click, AddressOf Registrar
        Controls.Add(btnRegistrar)
        lblResultado.SetBounds(20, fila + 44, 500, 40)
        Controls.Add(lblResultado)
        ' Enter anywhere on the form runs Registrar.
        AcceptButton = btnRegistrar
    End Sub

    Private Sub CargarAlmacenes()
        ' There is no Try here, so a failure loading the catalog propagates out of the constructor
        ' to whoever creates the form.
        Dim tabla = ClienteApi.ObtenerCatalogoGenerico("cat_almacenes", True)
        Dim dt As New DataTable()
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("etiqueta", GetType(String))
        For Each f As DataRow In tabla.Rows
            ' Each entry is shown as "nombre (codigo)", while its value is the numeric id.
            dt.Rows.Add(Convert.ToInt32(f("id")), f("nombre").ToString() & " (" & f("codigo").ToString() & ")")
        Next
        ' Only warehouses the session is allowed to use remain in both lists.
        dt = Sesion.FiltrarAlmacenesPermitidos(dt, "id")
        For Each combo In {cboOrigen, cboDestino}
            combo.DisplayMember = "etiqueta"
            combo.ValueMember = "id"
            ' Each combo gets its own copy. Two combos bound to one table would share its currency
            ' position, and choosing in one would move the other.
            combo.DataSource = dt.Copy()
        Next
        ' The destination defaults to the second warehouse, so origin and destination start out
        ' different whenever there are at least two.
        If cboDestino.Items.Count > 1 Then cboDestino.SelectedIndex = 1
    End Sub

    Private Sub Registrar(sender As Object, e As EventArgs)
        ' SelectedValue is Nothing when a list is empty, e.g. when the filter left no warehouses.
        If cboOrigen.SelectedValue Is Nothing OrElse cboDestino.SelectedValue Is Nothing Then
            MessageBox.Show("Elige los almacenes de origen y destino.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        Dim origen = CInt(cboOrigen.SelectedValue), destino = CInt(cboDestino.SelectedValue)
        If origen = destino Then
            MessageBox.Show("El almacen destino debe ser distinto del de origen.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        Dim cantidad As Decimal
        ' The quantity must parse and be above zero, so "0" or "-1" are rejected and focus returns
        ' to the box.
        If Not Decimal.TryParse(txtCantidad.Text.Trim(), cantidad) OrElse cantidad <= 0D Then
            MessageBox.Show("Captura una cantidad mayor que cero.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtCantidad.Focus() : Return
        End If
        Try
            ' A blank code skips the lookup and yields no value, so it falls into the same "no
            ' article" message as an unknown code.
            Dim articuloId = If(String.IsNullOrWhiteSpace(txtArticulo.Text), Nothing, ClienteApi.BuscarArticuloExacto(txtArticulo.Text.Trim()))
            If Not articuloId.HasValue Then
                MessageBox.Show("No hay un articulo con ese codigo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtArticulo.Focus() : Return
            End If
            Dim id = ClienteApi.RegistrarTraspasoAlmacen(articuloId.Value, origen, destino, cantidad,
                                                         If(String.IsNullOrWhiteSpace(txtConcepto.Text), "Traspaso entre almacenes", txtConcepto.Text.Trim()))
            ' The message uses the combos' display text, the "nombre (codigo)" labels, not their
            ' ids.
            lblResultado.Text = "Traspaso registrado, documento " & id & ": " & cantidad & " de " & txtArticulo.Text.Trim() & " de " & cboOrigen.Text & " a " & cboDestino.Text & "."
            ' The log entry is written only after the server returned the document id, keyed by
            ' that id, with the code and quantity as detail.
            ClienteApi.RegistrarBitacora("TRASPASO_ALMACEN", "inv_documentos", id.ToString(), txtArticulo.Text.Trim() & " x " & cantidad)
            ' Warehouses and concept are kept and focus returns to the code, ready for the next
            ' article of the same transfer.
            txtArticulo.Clear() : txtCantidad.Clear() : txtArticulo.Focus()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
