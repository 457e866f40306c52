Partial Class SitiosSincronizacionForm
    Inherits Form

    Private ReadOnly grid As New DataGridView()
    Private ReadOnly txtBuscar As New TextBox()

    ' Bloque 1 - identidad de esta instalacion
    Private ReadOnly lblIdentidad As New Label With {.AutoSize = False, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
    Private ReadOnly txtCodigo As New TextBox()
    Private ReadOnly txtNombre As New TextBox()
    Private ReadOnly cboRol As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly numBloque As New NumericUpDown With {.Minimum = 0, .Maximum = 20}
    Private ReadOnly btnDeclarar As New Button With {.Text = "Declarar esta instalacion"}

    ' Bloque 2 - enlace con el central (solo para la sucursal)
    Private ReadOnly grpCentral As New GroupBox With {.Text = "Enlace con el central (solo si esta instalacion es una sucursal)"}
    Private ReadOnly txtUrl As New TextBox()
    Private ReadOnly txtToken As New TextBox()
    Private ReadOnly btnGuardarCentral As New Button With {.Text = "Guardar enlace"}
    Private ReadOnly btnProbar As New Button With {.Text = "Probar conexion"}
    Private ReadOnly btnAdoptar As New Button With {.Text = "Adoptar catalogo del central"}

    ' Bloque 3 - parque
    Private ReadOnly btnRegistrar As New Button With {.Text = "Registrar sucursal remota..."}
    Private ReadOnly btnEliminar As New Button With {.Text = "Eliminar sitio"}
    Private ReadOnly btnReiniciar As New Button With {.Text = "Reenviar todo desde cero"}
    Private ReadOnly btnEstado As New Button With {.Text = "Ver estado"}
End Class
