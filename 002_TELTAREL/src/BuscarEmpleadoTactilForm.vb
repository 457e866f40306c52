' Touch-screen employee picker. The on-screen TecladoTactil keyboard types into txtBusqueda, and
' each text change calls Filtrar, which re-queries ClienteApi.ObtenerEmpleadosParaCaja and refills
' the list. Enter in the text box or the keyboard's EnterPresionado takes the first item, while a
' click or Enter in the list takes the selected one. Elegir stores the employee's id and name in
' the public properties and closes with OK. lblVacio overlays the top of the list to show "no
' match" or error text.
Option Strict On
Option Explicit On

Public Class BuscarEmpleadoTactilForm
    Inherits Form

    Private ReadOnly txtBusqueda As New TextBox With {.Font = New Font("Segoe UI", 16)}
    Private ReadOnly lstEmpleados As New ListBox With {.Font = New Font("Segoe UI", 15), .IntegralHeight = False}
    Private ReadOnly teclado As New TecladoTactil(ModoTeclado.Letras)
    Private ReadOnly lblVacio As New Label With {.AutoSize = True, .ForeColor = Color.DimGray}

    ''' <summary>
    ''' Stays Nothing until an employee is chosen, so callers should check DialogResult first.
    ''' </summary>
    Property EmpleadoId As Integer?
    Property EmpleadoNombre As String = ""

    Public Sub New()
        Text = "Empleado"
        StartPosition = FormStartPosition.CenterScreen
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False

        Controls.Add(New Label With {.Text = "Empleado", .Left = 20, .Top = 22, .Width = 100, .Font = New Font("Segoe UI", 12, FontStyle.Bold)})
        txtBusqueda.SetBounds(125, 15, 470, 36)
        Controls.Add(txtBusqueda)

        lstEmpleados.SetBounds(20, 60, 720, 250)
        Controls.Add(lstEmpleados)

        lblVacio.Location = New Point(24, 64)
        Controls.Add(lblVacio)
        ' The label sits inside the list's area (64 vs 60), so it is brought to the front to stay
        ' visible over the list.
        lblVacio.BringToFront()

        teclado.TextoAsociado = txtBusqueda
        ' The keyboard goes 12 px below the list. The client size adds a 20 px margin to the
        ' rightmost and lowest edges: the list's right edge is 740, so the width is max(740,
        ' keyboard right) + 20.
        teclado.Location = New Point(20, lstEmpleados.Bottom + 12)
        Controls.Add(teclado)

        ClientSize = New Size(Math.Max(lstEmpleados.Right, teclado.Right) + 20, teclado.Bottom + 20)

        AddHandler txtBusqueda.TextChanged, Sub(s, e) Filtrar()
        AddHandler txtBusqueda.KeyDown, Sub(s, e)
                                            If e.KeyCode = Keys.Enter Then
                                                e.SuppressKeyPress = True
                                                TomarPrimero()
                                            End If
                                            ' Down arrow moves focus into the list and selects the
                                            ' first item, so a following Enter chooses it through
                                            ' the list's handler.
                                            If e.KeyCode = Keys.Down AndAlso lstEmpleados.Items.Count > 0 Then
                                                lstEmpleados.Focus()
                                                lstEmpleados.SelectedIndex = 0
                                            End If
                                        End Sub
        AddHandler teclado.EnterPresionado, Sub() TomarPrimero()
        AddHandler lstEmpleados.Click, Sub() Elegir(lstEmpleados.SelectedItem)
        AddHandler lstEmpleados.KeyDown, Sub(s, e)
                                             If e.KeyCode = Keys.Enter Then
                                                 e.SuppressKeyPress = True
                                                 Elegir(lstEmpleados.SelectedItem)
                                             End If
                                         End Sub

        ' Running the filter with empty text fills the list before the form is shown.
        Filtrar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' Focus is set in OnShown because the text box cannot take focus before the form is
        ' visible.
        txtBusqueda.Focus()
    End Sub

    Private Sub Filtrar()
        ' The list is cleared before the query, so a failed query leaves it empty. EndUpdate sits
        ' outside the Try, so it runs on both paths.
        lstEmpleados.BeginUpdate()
        lstEmpleados.Items.Clear()
        Try
            For Each empleado In ClienteApi.ObtenerEmpleadosParaCaja(txtBusqueda.Text.Trim())
                lstEmpleados.Items.Add(New EmpleadoItem(empleado))
            Next
            ' The empty message appears only when the query succeeded with no results. An error
            ' replaces it with the exception text.
            lblVacio.Text = If(lstEmpleados.Items.Count = 0, "Ningun empleado activo coincide.", "")
        Catch ex As Exception
            lblVacio.Text = "No se pudo consultar: " & ex.Message
        End Try
        lstEmpleados.EndUpdate()
    End Sub

    Private Sub TomarPrimero()
        If lstEmpleados.Items.Count > 0 Then
            Elegir(lstEmpleados.Items(0))
        End If
    End Sub

    Private Sub Elegir(item As Object)
        ' TryCast turns Nothing or any non-EmpleadoItem into Nothing, so clicking with no
        ' selection does nothing.
        Dim e = TryCast(item, EmpleadoItem)
        If e IsNot Nothing Then
            EmpleadoId = e.Empleado.Id
            EmpleadoNombre = e.Empleado.Nombre
            DialogResult = DialogResult.OK
            Close()
        End If
    End Sub

    Private Class EmpleadoItem
        Public ReadOnly Empleado As EmpleadoCajaDTO
        Public Sub New(e As EmpleadoCajaDTO)
            Me.Empleado = e
        End Sub
        ''' <summary>
        ''' Empty parts are left out with their spacing. For example, Numero "12", Nombre N and
        ''' Sucursal "Centro" give "12  N  (Centro)", while an empty Sucursal gives "12  N".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return If(Empleado.Numero = "", "", Empleado.Numero & "  ") &
                Empleado.Nombre &
                If(Empleado.Sucursal = "", "", "  (" & Empleado.Sucursal & ")")
        End Function
    End Class

End Class
