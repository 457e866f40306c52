''' <summary>
''' Fills a text box with a suggested code from ClienteApi for a catalog and sets the shared
''' tooltip, explaining any fetch failure.
''' </summary>
Public Module CodigoSugerido
    ''' <summary>
    ''' One ToolTip shared by every prefilled text box.
    ''' </summary>
    Private ReadOnly Tip As New ToolTip

    Public Sub Prellenar(txt As TextBox, catalogo As String)
        If txt Is Nothing Then Return
        Try
            txt.Text = ClienteApi.ObtenerCodigoSugerido(catalogo)
            Tip.SetToolTip(txt, "Codigo sugerido: puedes cambiarlo, o dejarlo vacio y se asigna solo al guardar.")
        Catch ex As Exception
            ' Any exception leaves the box empty and puts its message in the tooltip.
            txt.Text = ""
            Tip.SetToolTip(txt, "No se pudo traer el codigo sugerido (" & ex.Message & "). Dejalo vacio y se asigna solo al guardar.")
        End Try
    End Sub
End Module
