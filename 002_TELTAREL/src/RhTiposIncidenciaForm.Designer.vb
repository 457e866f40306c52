Partial Class RhTiposIncidenciaForm
    Inherits Form

    Private ReadOnly grid As New DataGridView()
    Private ReadOnly txtBuscar As New TextBox()
    Private ReadOnly txtClave As New TextBox() With {.CharacterCasing = CharacterCasing.Upper, .MaxLength = 20}
    Private ReadOnly txtNombre As New TextBox() With {.MaxLength = 120}
    Private ReadOnly cboConcepto As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly chkAfectaAsistencia As New CheckBox() With {.Text = "Afecta la asistencia del dia", .Checked = True}
    Private ReadOnly chkConGoce As New CheckBox() With {.Text = "Con goce de sueldo"}
    Private ReadOnly chkCuentaDia As New CheckBox() With {.Text = "Cuenta como dia laborado"}
    Private ReadOnly chkDescuentaSeptimo As New CheckBox() With {.Text = "Descuenta el septimo dia"}
    Private ReadOnly chkRequiereAut As New CheckBox() With {.Text = "Requiere autorizacion", .Checked = True}
    Private ReadOnly chkRequiereDoc As New CheckBox() With {.Text = "Requiere documento"}
    Private ReadOnly chkAfectaImss As New CheckBox() With {.Text = "Afecta al IMSS (ausentismo)"}
    Private ReadOnly chkActivo As New CheckBox() With {.Text = "Activo", .Checked = True}
    Private ReadOnly btnNuevo As New Button() With {.Text = "Nuevo", .Width = 110}
    Private ReadOnly btnGuardar As New Button() With {.Text = "Guardar", .Width = 110}
    Private ReadOnly btnActivar As New Button() With {.Text = "Activar", .Width = 110}
    Private ReadOnly btnDesactivar As New Button() With {.Text = "Desactivar", .Width = 110}

End Class
