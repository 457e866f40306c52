Partial Class RecepcionMaquilaForm
    Inherits Form

    Private ReadOnly cboMaquilador As ComboBox = New ComboBox()
    Private ReadOnly lblAlmacenMaquila As Label = New Label() With {.ForeColor = Color.DimGray}
    Private ReadOnly txtCodigoProducto As TextBox = New TextBox()
    Private ReadOnly lblProducto As Label = New Label() With {.ForeColor = Color.DimGray}
    Private ReadOnly txtCantidadRecibida As TextBox = New TextBox()
    Private ReadOnly cboAlmacenPt As ComboBox = New ComboBox()
    Private ReadOnly txtCostoMaquila As TextBox = New TextBox()
    Private ReadOnly lblIva As Label = New Label() With {.ForeColor = Color.DimGray}
    Private ReadOnly txtObservaciones As TextBox = New TextBox()
    Private ReadOnly btnProponer As Button = New Button() With {.Text = "Proponer consumo por receta", .Width = 210, .Height = 30}
    Private ReadOnly btnJalar As Button = New Button() With {.Text = "Jalar de lo enviado", .Width = 170, .Height = 30}
    Private ReadOnly txtCodigoInsumo As TextBox = New TextBox()
    Private ReadOnly lblInsumo As Label = New Label() With {.ForeColor = Color.DimGray}
    Private ReadOnly txtCantidadInsumo As TextBox = New TextBox()
    Private ReadOnly btnAgregarInsumo As Button = New Button() With {.Text = "Agregar insumo", .Width = 140, .Height = 30}
    Private ReadOnly btnQuitarInsumo As Button = New Button() With {.Text = "Quitar insumo", .Width = 140, .Height = 30}
    Private ReadOnly grid As DataGridView = New DataGridView()
    Private ReadOnly lblResumen As Label = New Label() With {.Font = New Font(DefaultFont.FontFamily, 11, FontStyle.Bold), .Height = 52}
    Private ReadOnly lblAvisos As Label = New Label() With {.ForeColor = Color.FromArgb(180, 60, 20)}
    Private ReadOnly btnRegistrar As Button = New Button() With {.Text = "Registrar recepcion y generar CxP", .Width = 300, .Height = 40}
    Private ReadOnly btnLimpiar As Button = New Button() With {.Text = "Limpiar", .Width = 120, .Height = 40}

    Private ReadOnly btnAgregarProducto As Button = New Button() With {.Text = "Agregar a la recepcion", .Width = 200, .Height = 30}
    Private ReadOnly btnQuitarProducto As Button = New Button() With {.Text = "Quitar producto", .Width = 150, .Height = 30}
    Private ReadOnly gridProductos As DataGridView = New DataGridView()

End Class
