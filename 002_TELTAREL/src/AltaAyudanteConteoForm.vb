' Dar de alta a un ayudante de conteo. El gerente pone su nombre, un usuario y
' una contrasena provisionales, hasta que fecha quiere que el usuario deje de
' funcionar solo (maximo 30 dias), y en que almacenes puede contar. Solo
' aparecen los almacenes a los que tiene acceso quien lo crea: nunca mas
' alcance que el suyo (Sesion.FiltrarAlmacenesPermitidos).
Public Class AltaAyudanteConteoForm

    ''' <summary>
    ''' Pairs a warehouse id with its display name, so the checked list can show the name and
    ''' Aceptar can read the id back from each checked item.
    ''' </summary>
    Private NotInheritable Class AlmacenItem
        Public ReadOnly Id As Integer
        Public ReadOnly Nombre As String

        Public Sub New(idAlmacen As Integer, nombreAlmacen As String)
            Me.Id = idAlmacen
            Me.Nombre = nombreAlmacen
        End Sub

        ''' <summary>
        ''' The CheckedListBox shows each item's ToString, so only the name appears in the list.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Nombre
        End Function
    End Class

    Public Sub New()
        Text = "Dar de alta un ayudante de conteo"
        Width = 720
        Height = 520
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MinimizeBox = False
        MaximizeBox = False

        Controls.Add(New Label() With {
            .Text = "Se crea un usuario TEMPORAL que solo puede capturar conteos.",
            .Left = 18, .Top = 16, .Width = 660,
            .Font = New Font("Segoe UI", 10, FontStyle.Bold)})
        Controls.Add(New Label() With {
            .Text = "No puede vender, ni ver costos, ni resolver diferencias. Caduca solo en la fecha que pongas.",
            .Left = 18, .Top = 40, .Width = 660, .ForeColor = SystemColors.GrayText})

        UiHelpers.AgregarCampo(Me, "Nombre", 18, 84, txtNombre, 400, 24, 110, Nothing)
        UiHelpers.AgregarCampo(Me, "Usuario", 18, 122, txtUsuario, 220, 24, 110, Nothing)
        UiHelpers.AgregarCampo(Me, "Contrasena", 18, 160, txtPassword, 220, 24, 110, Nothing)
        ' La vigencia maxima son 30 dias: el ayudante nunca queda con un usuario eterno.
        UiHelpers.AgregarCampo(Me, "Vigente hasta", 18, 198, dtpHasta, 130, 24, 110, Nothing)
        ' The default of seven days lies inside the range set next (today to today plus 30), so
        ' the preset value is already valid when those limits are applied.
        dtpHasta.Value = Date.Today.AddDays(7)
        dtpHasta.MinDate = Date.Today
        dtpHasta.MaxDate = Date.Today.AddDays(30)
        Controls.Add(New Label() With {
            .Text = "maximo 30 dias", .Left = 290, .Top = 200, .AutoSize = True, .ForeColor = SystemColors.GrayText})

        Dim gbAlmacenes As New GroupBox() With {
            .Text = "En que almacenes puede contar", .Left = 18, .Top = 234, .Width = 660, .Height = 190}
        Controls.Add(gbAlmacenes)
        lstAlmacenes.SetBounds(12, 22, 636, 130)
        ' With CheckOnClick, one click toggles the check, so no separate select-then-check step is
        ' needed.
        lstAlmacenes.CheckOnClick = True
        gbAlmacenes.Controls.Add(lstAlmacenes)
        gbAlmacenes.Controls.Add(New Label() With {
            .Text = "Solo aparecen los almacenes a los que TU tienes acceso: no se puede delegar mas alcance del que uno tiene.",
            .Left = 12, .Top = 158, .AutoSize = True, .ForeColor = SystemColors.GrayText})

        Dim btnAceptar As New Button() With {.Text = "Dar de alta", .Left = 420, .Top = 436, .Width = 130, .Height = 34}
        AddHandler btnAceptar.Click, AddressOf Aceptar
        Controls.Add(btnAceptar)

        ' DialogResult.Cancel closes the form and reports Cancel to the caller, and CancelButton
        ' lets Esc do the same.
        Dim btnCancelar As New Button() With {.Text = "Cancelar", .Left = 558, .Top = 436, .Width = 120, .Height = 34,
                                              .DialogResult = DialogResult.Cancel}
        Controls.Add(btnCancelar)
        CancelButton = btnCancelar

        CargarAlmacenes()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub CargarAlmacenes()
        ' The catalog rows are copied into a table with id, etiqueta and sucursal_id columns,
        ' because the permission filter later reads the id column by name.
        Dim dv = ClienteApi.ObtenerCatalogoGenerico("cat_almacenes", True)
        Dim dt As New DataTable()
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("etiqueta", GetType(String))
        dt.Columns.Add("sucursal_id", GetType(Integer))
        For Each fila As DataRow In dv.Rows
            ' CObj makes both branches of If an Object, so a missing sucursal_id stays DBNull and
            ' a present one is stored as an Integer.
            dt.Rows.Add(Convert.ToInt32(fila("id")), fila("nombre").ToString(),
                        If(IsDBNull(fila("sucursal_id")), DBNull.Value, CObj(Convert.ToInt32(fila("sucursal_id")))))
        Next
        ' Tope de alcance: solo almacenes a los que el que crea tiene acceso. Asi
        ' nunca se delega mas de lo que uno mismo alcanza.
        dt = Sesion.FiltrarAlmacenesPermitidos(dt, "id")

        ' The list is rebuilt only from the filtered table, so a warehouse removed by the filter
        ' can never be checked.
        lstAlmacenes.Items.Clear()
        For Each fila As DataRow In dt.Rows
            lstAlmacenes.Items.Add(New AlmacenItem(Convert.ToInt32(fila("id")), fila("etiqueta").ToString()))
        Next
    End Sub

    Private Sub Aceptar(sender As Object, e As EventArgs)
        Dim almacenes As New List(Of Integer)()
        ' Collects the ids of the checked items in list order. For example, if items 0 and 2 are
        ' checked, their two ids are sent.
        For i = 0 To lstAlmacenes.Items.Count - 1
            If lstAlmacenes.GetItemChecked(i) Then almacenes.Add(CType(lstAlmacenes.Items(i), AlmacenItem).Id)
        Next
        ' With no warehouse checked, the method returns before calling the server and the form
        ' stays open.
        If almacenes.Count = 0 Then
            MessageBox.Show(Me, "Marca al menos un almacen: un ayudante sin almacen entra y no ve nada que contar.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            ' The name, user and password are sent exactly as typed, and only the date part of the
            ' picker is passed. The success message below trims only the user name.
            ClienteApi.AltaAyudanteConteo(txtNombre.Text, txtUsuario.Text, txtPassword.Text, dtpHasta.Value.Date, almacenes)
            MessageBox.Show(Me, "Listo. '" & txtUsuario.Text.Trim() & "' ya puede entrar desde el celular y capturar conteos," & vbCrLf &
                            "y deja de funcionar solo el " & dtpHasta.Value.ToString(FormatoPos.FormatoFecha) & ".",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' The caller sees OK only after the server call has finished without an exception.
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "No se pudo dar de alta", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class
