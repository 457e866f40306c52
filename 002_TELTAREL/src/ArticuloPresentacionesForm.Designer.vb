Partial Public Class ArticuloPresentacionesForm
    Inherits Form

    Private ReadOnly lblEncabezado As New Label() With {.AutoSize = True, .Font = New Font("Segoe UI Semibold", 10, FontStyle.Bold)}
    Private ReadOnly lblEsFuente As New Label() With {.AutoSize = False, .ForeColor = Color.Firebrick, .Visible = False}

    ' Etiqueta del boton en el touch.
    Private ReadOnly txtNombreCorto As New TextBox()
    Private ReadOnly btnGuardarEtiqueta As New Button() With {.Text = "Guardar etiqueta"}

    Private ReadOnly grid As New DataGridView()

    ' Captura de una presentacion nueva o un cambio.
    Private ReadOnly txtFuente As New TextBox()
    Private ReadOnly lblFuente As New Label() With {.AutoSize = True, .ForeColor = Color.DimGray}
    Private ReadOnly txtFactor As New TextBox()
    Private ReadOnly lblUnidadDe As New Label() With {.AutoSize = True}
    Private ReadOnly txtOrden As New TextBox() With {.Text = "1"}
    Private ReadOnly chkExacto As New CheckBox() With {.Text = "Contenido exacto (caja de piezas, sin variacion de peso)"}
    Private ReadOnly chkActivo As New CheckBox() With {.Text = "Activo", .Checked = True}
    Private ReadOnly btnGuardar As New Button() With {.Text = "Guardar presentacion"}
    Private ReadOnly btnQuitar As New Button() With {.Text = "Quitar"}
    Private ReadOnly btnRevisarFiscal As New Button() With {.Text = "Revisar datos fiscales"}
    Private ReadOnly lblEstado As New Label() With {.AutoSize = False, .ForeColor = Color.ForestGreen}
    ' Otros empaques del mismo producto.
    Private ReadOnly grpHermanos As New GroupBox() With {.Text = "Otras presentaciones del mismo producto (segun la importacion)"}
    Private ReadOnly gridHermanos As New DataGridView()
    Private ReadOnly lblConsolidado As New Label() With {.AutoSize = False}

End Class
