Partial Public Class EnlacesEmpresaForm
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly chkSoloActivos As New CheckBox() With {.Text = "Solo activos", .Checked = False}
    Private ReadOnly txtBuscar As New TextBox()
    Private ReadOnly lblConteo As New Label() With {.ForeColor = Color.DimGray, .AutoSize = False}
    Private ReadOnly btnNuevo As New Button() With {.Text = "Nuevo enlace..."}
    Private ReadOnly btnEditar As New Button() With {.Text = "Editar"}
    Private ReadOnly btnEliminar As New Button() With {.Text = "Eliminar / desactivar"}
    Private ReadOnly btnPendientes As New Button() With {.Text = "Ver pendientes"}
End Class
