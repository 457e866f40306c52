' Modal picker for payroll employees. The filter text, the branch combo and the "include inactive"
' checkbox each call Cargar on every change. Cargar queries ClienteApi.NominaEmpleados, then
' hides, formats and titles the grid columns. Aceptar takes the id from the data row behind the
' current grid row, stores it for SelectedId and closes with OK. Cancel closes with
' DialogResult.Cancel and leaves SelectedId at 0.
Option Strict On
Option Explicit On

Imports System.Windows.Forms

Public Class BuscarEmpleadoNominaForm
    Inherits Form
    Implements IFormBusqueda

    Private ReadOnly grid As New DataGridView()
    Private ReadOnly txtFiltro As New TextBox()
    Private ReadOnly cboSucursal As New ComboBox()
    Private ReadOnly chkInactivos As New CheckBox() With {.Text = "Ver tambien los dados de baja"}
    ''' <summary>
    ''' Stays 0 unless Aceptar runs.
    ''' </summary>
    Private _idSeleccionado As Int32 = 0

    Public ReadOnly Property SelectedId As Int32 Implements IFormBusqueda.SelectedId
        Get
            Return _idSeleccionado
        End Get
    End Property

    Public Sub New(Optional filtroInicial As String = "")
        Text = "Buscar empleado"
        Width = 1000
        Height = 620
        MinimumSize = New Size(860, 520)
        StartPosition = FormStartPosition.CenterScreen
        Construir()
        ' Setting a non-empty text fires TextChanged and loads the grid. Setting "" fires nothing,
        ' so the explicit Cargar guarantees at least one load; with an initial filter the query
        ' runs twice.
        txtFiltro.Text = If(filtroInicial, "").Trim()
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Controls.Add(New Label() With {.Text = "Buscar", .Left = 20, .Top = 20, .Width = 50})
        txtFiltro.SetBounds(75, 17, 280, 24)
        Controls.Add(txtFiltro)
        AddHandler txtFiltro.TextChanged, Sub() Cargar()

        Controls.Add(New Label() With {.Text = "Sucursal", .Left = 375, .Top = 20, .Width = 60})
        cboSucursal.SetBounds(440, 17, 240, 24)
        Controls.Add(cboSucursal)
        ' The combo is filled before its SelectedIndexChanged handler is attached, so filling it
        ' does not trigger extra loads.
        PoblarComboSucursales(cboSucursal, True)
        AddHandler cboSucursal.SelectedIndexChanged, Sub() Cargar()

        chkInactivos.SetBounds(700, 17, 250, 24)
        Controls.Add(chkInactivos)
        AddHandler chkInactivos.CheckedChanged, Sub() Cargar()

        grid.SetBounds(20, 55, 940, 470)
        PrepararGrid(grid)
        Controls.Add(grid)
        AddHandler grid.CellDoubleClick, Sub() Aceptar()

        Dim btnSeleccionar As New Button() With {.Text = "Seleccionar", .Left = 730, .Top = 535, .Width = 110, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        Dim btnCancelar As New Button() With {.Text = "Cancelar", .Left = 850, .Top = 535, .Width = 110, .DialogResult = DialogResult.Cancel, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        Controls.AddRange({btnSeleccionar, btnCancelar})
        AddHandler btnSeleccionar.Click, Sub() Aceptar()
        CancelButton = btnCancelar

        ' Enter makes the first listed row current and accepts it, choosing the top match without
        ' touching the grid.
        AddHandler txtFiltro.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then
                                              e.SuppressKeyPress = True
                                              If grid.Rows.Count > 0 Then
                                                  grid.CurrentCell = grid.Rows(0).Cells(1)
                                                  Aceptar()
                                              End If
                                          End If
                                      End Sub
    End Sub

    Private Sub Cargar()
        Try
            ' The filter text is sent untrimmed, and every keystroke or option change makes a new
            ' API call.
            grid.DataSource = ClienteApi.NominaEmpleados(modNominaUi.IdSeleccionado(cboSucursal), txtFiltro.Text, chkInactivos.Checked)
            ' The id column is hidden only in the grid. Aceptar reads it from the bound
            ' DataRowView.
            OcultarColumnasGrid(grid, "id", "nombre", "apellido", "sucursal_id", "puesto_id", "periodo_id", "checa_movil", "curp", "nss", "fecha_baja", "email")
            FormatearColumnasMoneda(grid, "sueldo")
            TitularColumnas(grid, New Dictionary(Of String, String) From {
                {"numero_empleado", "Numero"},
                {"empleado", "Empleado"},
                {"sucursal", "Sucursal"},
                {"puesto", "Puesto"},
                {"periodo", "Periodo"},
                {"sueldo", "Sueldo"},
                {"tipo_pago", "Tipo de pago"},
                {"rfc", "RFC"},
                {"fecha_ingreso", "Ingreso"},
                {"telefono", "Telefono"},
                {"activo", "Activo"},
                {"checa", "Checa"}})
        Catch ex As Exception
            ' On failure the grid keeps whatever it showed before.
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Aceptar()
        ' The null-conditional check returns quietly when there is no current row or the row is
        ' not bound.
        If grid.CurrentRow?.DataBoundItem Is Nothing Then Return
        _idSeleccionado = Convert.ToInt32(DirectCast(grid.CurrentRow.DataBoundItem, DataRowView)("id"))
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
