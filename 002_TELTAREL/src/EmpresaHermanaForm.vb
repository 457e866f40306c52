' Builds a fixed dialog, entirely in the constructor, for choosing which sister company of the
' group a record (given by tipo and id) stands for, or none. It asks ClienteApi for the record's
' current sister schema and the list of options. It then adds one button per option plus a "No es
' hermana" button. A click sends that button's schema to ClienteApi.DeclararHermana and closes the
' dialog with OK on success.
Imports EmpresasHermanasPos

Public Class EmpresaHermanaForm
    Inherits Form

    Public Sub New(tipo As String, id As Integer, nombre As String)
        Text = $"Empresa hermana - {nombre}"
        Width = 480 : Height = 380 : StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog : MaximizeBox = False : MinimizeBox = False

        ' Que empresa es hermana hoy, y las opciones del directorio.
        Dim actual As String = ""
        Dim opciones As New List(Of OpcionHermanaDTO)
        Try
            actual = ClienteApi.HermanaDe(tipo, id)
            opciones = ClienteApi.ObtenerOpcionesHermanas()
        Catch ex As Exception
            ' On failure actual stays "" and opciones stays empty, so the dialog shows only the
            ' one-company message and Cancel.
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

        ' The current schema is shown by its option name when listed, otherwise raw: actual "x"
        ' with no matching option reads "Hoy: x.".
        Dim lblVacio As New Label With {
            .AutoSize = False,
            .Left = 16, .Top = 12, .Width = 440, .Height = 60,
            .Text = If(opciones.Count = 0,
            "Este servidor solo tiene esta empresa: las empresas hermanas se declaran en el servidor que tiene a las dos (la matriz) y llegan aqui por la replica.",
            $"Elige que empresa del grupo representa este registro. Su historia y su saldo se conservan. Hoy: {If(actual = "", "no es hermana.", If(opciones.FirstOrDefault(Function(o) o.Esquema = actual)?.Nombre, actual) & ".")}")
            }
        Controls.Add(lblVacio)
        Dim y As Integer = 80
        ' The extra entry has an empty Esquema, which equals actual when the record is not a
        ' sister, so that button comes out disabled and marked "(actual)".
        For Each op In opciones.Concat({New OpcionHermanaDTO With {.Esquema = "", .Nombre = "No es hermana"}})
            ' With no options, this stops before the lone "No es hermana" button is added.
            If opciones.Count = 0 Then Exit For
            Dim esquema = op.Esquema
            Dim b As New Button With {
                .Text = $"{op.Nombre}{If(esquema = actual, "  (actual)", "")}",
                .Left = 16, .Top = y, .Width = 430, .Height = 48,
                .Enabled = esquema <> actual
            }
            AddHandler b.Click, Sub()
                                    Try
                                        Dim r = ClienteApi.DeclararHermana(tipo, id, esquema)
                                        MessageBox.Show(Me, r, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                        ' Setting DialogResult closes the modal dialog; after a
                                        ' failed save it stays open for another choice.
                                        DialogResult = DialogResult.OK
                                    Catch ex As Exception
                                        MessageBox.Show(Me, $"No se guardo: {ex.Message}", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                    End Try
                                End Sub
            Controls.Add(b)
            ' Each button is 48 high with an 8 gap: two options plus "No es hermana" sit at 80,
            ' 136 and 192, and Cancel at 248.
            y += 56
        Next

        Dim cancelar As New Button With {
            .Text = "Cancelar", .DialogResult = DialogResult.Cancel,
            .Left = 16, .Top = y, .Width = 430, .Height = 32
        }
        Controls.Add(cancelar)
        CancelButton = cancelar
        TemaVisual.AplicarTema(Me)
    End Sub

End Class
