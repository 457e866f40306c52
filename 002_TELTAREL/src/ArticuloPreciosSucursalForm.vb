' Shows one article's five price levels for every branch in a single editable grid and saves all
' rows at once. The constructor builds the controls and loads the table once from
' ClienteApi.ObtenerPreciosPorSucursal. The hidden sucursal_id column identifies each row when
' Guardar sends it back, and the form closes after the save. ValorPrecio converts each cell.
Imports System.Windows.Forms

Public Class ArticuloPreciosSucursalForm

    Private ReadOnly articuloId As Integer
    Private ReadOnly articuloCodigo As String
    Private ReadOnly articuloDescripcion As String

    Public Sub New(articuloId As Integer, codigo As String, descripcion As String)
        Me.articuloId = articuloId
        articuloCodigo = codigo
        articuloDescripcion = descripcion
        Me.Text = "Precios por sucursal"
        Me.Width = 820
        Me.Height = 440
        Construir()
        ' The grid is loaded once here; there is no branch selector or reload afterwards.
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Me.Controls.Add(New Label With {.Text = "Producto", .Left = 25, .Top = 25, .Width = 80})
        Me.Controls.Add(New Label With {.Text = articuloCodigo & " - " & articuloDescripcion, .Left = 115, .Top = 25, .Width = 500})

        Dim boton As New Button With {.Text = "Guardar", .Left = 650, .Top = 20, .Width = 110}
        Me.Controls.Add(boton)
        AddHandler boton.Click, AddressOf Guardar

        grid.SetBounds(25, 65, 735, 300)
        ' Rows cannot be added, so each row comes from the loaded table and has a sucursal_id.
        grid.AllowUserToAddRows = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Me.Controls.Add(grid)
    End Sub

    Private Sub Cargar()
        Dim tabla = ClienteApi.ObtenerPreciosPorSucursal(articuloId)
        grid.DataSource = tabla
        ' sucursal_id is hidden from the user but is still read when saving.
        If grid.Columns.Contains("sucursal_id") Then grid.Columns("sucursal_id").Visible = False
        For Each col In {"publico", "medio_mayoreo", "mayoreo", "especial_distribuidor", "ruta"}
            If grid.Columns.Contains(col) Then grid.Columns(col).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Next
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        Dim lineas As New List(Of LineaPrecioSucursalInfo)
        ' Every row is sent, whether or not it was edited.
        For Each row As DataGridViewRow In grid.Rows
            If Not row.IsNewRow Then
                lineas.Add(New LineaPrecioSucursalInfo With {
                    .SucursalId = CInt(row.Cells("sucursal_id").Value),
                    .Publico = ValorPrecio(row.Cells("publico").Value),
                    .MedioMayoreo = ValorPrecio(row.Cells("medio_mayoreo").Value),
                    .Mayoreo = ValorPrecio(row.Cells("mayoreo").Value),
                    .EspecialDistribuidor = ValorPrecio(row.Cells("especial_distribuidor").Value),
                    .Ruta = ValorPrecio(row.Cells("ruta").Value)
                })
            End If
        Next
        ClienteApi.GuardarPreciosPorSucursal(articuloId, lineas)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Null and DBNull become 0. Other values are parsed from their string form with the current
    ''' culture, so text that is not a number throws FormatException and Guardar stops before the
    ''' save call.
    ''' </summary>
    Private Shared Function ValorPrecio(valor As Object) As Decimal
        Return Decimal.Parse(If(valor Is Nothing OrElse IsDBNull(valor), "0", valor.ToString()))
    End Function

End Class
