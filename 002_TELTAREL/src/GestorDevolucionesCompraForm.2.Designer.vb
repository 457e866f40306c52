Partial Class GestorDevolucionesCompraForm

	Private ReadOnly dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.[Short]}
	Private ReadOnly dtpHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.[Short]}

End Class
