' Opens a modal list of an item's base unit and, optionally, its alternate unit, from which the
' user picks one by clicking a row or pressing Enter. Both paths go through Aceptar, which stores
' the chosen code in SelectedCodigo and closes with OK.
Imports System.Windows.Forms

Public Class SeleccionarUnidadForm
    Inherits Form

    Private ReadOnly grid As New DataGridView

    Public Property SelectedCodigo As String

    ''' <summary>
    ''' When altCodigo is left blank, only the base row is listed.
    ''' </summary>
    Public Sub New(baseCodigo As String, baseDescripcion As String, Optional altCodigo As String = "", Optional altDescripcion As String = "", Optional factorConversion As Decimal = 1D)
        Me.Text = "Seleccionar unidad"
        Me.Width = 420
        Me.Height = 235
        Me.StartPosition = FormStartPosition.CenterParent

        Construir(baseCodigo, baseDescripcion, altCodigo, altDescripcion, factorConversion)
    End Sub

    Private Sub Construir(baseCodigo As String, baseDescripcion As String, altCodigo As String, altDescripcion As String, factorConversion As Decimal)
        grid.SetBounds(15, 15, 375, 150)
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AllowUserToAddRows = False
        grid.ReadOnly = True
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

        Dim dt As New DataTable
        dt.Columns.Add("Codigo", GetType(String))
        dt.Columns.Add("Descripcion", GetType(String))
        dt.Columns.Add("Tipo", GetType(String))
        ' The base unit is always the first row, so it is the one preselected.
        dt.Rows.Add(baseCodigo, baseDescripcion, "Base")
        If Not String.IsNullOrWhiteSpace(altCodigo) Then
            ' The description shows the conversion. For example, an alternate code A with a factor
            ' of 12.5000 reads "(1 A = 12.5 B)" for base code B, because the format keeps up to
            ' four decimals and drops trailing zeros.
            dt.Rows.Add(altCodigo, altDescripcion & " (1 " & altCodigo & " = " & factorConversion.ToString("0.####") & " " & baseCodigo & ")", "Alterna")
        End If
        grid.DataSource = dt

        AddHandler grid.CellClick, Sub(sender, e)
                                       ' A single click picks the row at once, and a header click
                                       ' (RowIndex -1) is ignored.
                                       If e.RowIndex >= 0 Then Aceptar(e.RowIndex)
                                   End Sub

        AddHandler grid.KeyDown, Sub(sender, e)
                                     If e.KeyCode = Keys.Enter AndAlso grid.CurrentRow IsNot Nothing Then
                                         ' Marking the key as handled keeps the grid from moving
                                         ' to the next row before the current row is read.
                                         e.Handled = True
                                         Aceptar(grid.CurrentRow.Index)
                                     End If
                                 End Sub

        Me.Controls.Add(grid)
        If grid.Rows.Count > 0 Then grid.Rows(0).Selected = True

        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Aceptar(rowIndex As Integer)
        ' An index outside the grid leaves the dialog open and SelectedCodigo unchanged.
        If rowIndex >= 0 AndAlso rowIndex < grid.Rows.Count Then
            SelectedCodigo = Convert.ToString(grid.Rows(rowIndex).Cells("Codigo").Value)
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

End Class
