Partial Public Class RespaldoForm
    Inherits Form

    ' Controles de la nube y la copia local.
    Private ReadOnly chkHabilitado As New CheckBox
    Private ReadOnly txtServicioUrl As New TextBox
    Private ReadOnly txtClave As New TextBox
    Private ReadOnly lblClaveNota As New Label
    Private ReadOnly txtHorarios As New TextBox
    Private ReadOnly txtCarpeta As New TextBox
    Private ReadOnly numConservar As New NumericUpDown
    Private ReadOnly txtBasesExtra As New TextBox
    Private ReadOnly lblBasesDisponibles As New Label
    Private ReadOnly lblVigencia As New Label
    Private ReadOnly lblUltimo As New Label

    ' Bitacora.
    Private ReadOnly grid As New DataGridView
    Private ReadOnly lblConteo As New Label
    Private ReadOnly btnRespaldarAhora As New Button

End Class
