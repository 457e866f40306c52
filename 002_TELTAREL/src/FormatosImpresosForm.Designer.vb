Partial Class FormatosImpresosForm
    Inherits Form

    Private ReadOnly lstFormatos As New ListBox With {.IntegralHeight = False}
    Private ReadOnly lstSecciones As New CheckedListBox With {.IntegralHeight = False, .CheckOnClick = False}
    Private ReadOnly gridProps As New DataGridView
    Private ReadOnly lstListas As New ListBox With {.IntegralHeight = False}
    Private ReadOnly gridLista As New DataGridView
    Private ReadOnly lstCampos As New ListBox With {.IntegralHeight = False}
    Private ReadOnly txtJson As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Both, .WordWrap = False, .Font = New Font(FontFamily.GenericMonospace, 9)}
    Private ReadOnly txtDocumento As New TextBox With {.ReadOnly = True}
    Private ReadOnly lblEstado As New Label With {.AutoSize = False, .ForeColor = Color.DimGray}
    Private ReadOnly btnAcento As New Button With {.Text = "Color de acento", .Width = 150}
    Private ReadOnly btnSuave As New Button With {.Text = "Acento suave", .Width = 150}
    Private ReadOnly nudTamano As New NumericUpDown With {.Minimum = 5, .Maximum = 20, .DecimalPlaces = 1, .Increment = CDec(0.5), .Value = 9}
    Private ReadOnly nudMargen As New NumericUpDown With {.Minimum = 14, .Maximum = 72, .Value = 28}
    Private ReadOnly btnGuardar As New Button With {.Text = "Guardar para esta empresa", .Width = 190, .Height = 30}
    Private ReadOnly btnFabrica As New Button With {.Text = "Volver a fábrica", .Width = 140, .Height = 30}
    Private ReadOnly btnPrevia As New Button With {.Text = "Vista previa (PDF)", .Width = 150, .Height = 30}
    Private ReadOnly btnXml As New Button With {.Text = "XML...", .Width = 70, .Height = 30}
End Class
