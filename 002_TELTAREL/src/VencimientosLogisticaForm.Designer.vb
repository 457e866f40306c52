Partial Class VencimientosLogisticaForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly txtDiasUmbral As New TextBox
    Private ReadOnly gridVehiculos As New DataGridView
    Private ReadOnly gridChoferes As New DataGridView
End Class
