''' <summary>
''' El resumen del corte al cerrar la caja: lo contado, el fondo (vuelto) que se queda en la caja y
''' lo que se entrega, con el aviso de si el corte deja el vuelto completo o lo corta.
''' </summary>
Public Class ResumenDeCorteForm
    Inherits Form

    ''' <summary>El efectivo contado en la caja.</summary>
    Public Property Contado As Decimal
    ''' <summary>El fondo de vuelto que debe quedarse en la caja.</summary>
    Public Property Fondo As Decimal
    ''' <summary>Lo que se entrega en el corte: lo contado menos el fondo; negativo si no alcanza.</summary>
    Public Property MontoCorte As Decimal

    Private ReadOnly grid As New DataGridView With {.Left = 16, .Top = 16, .Width = 440, .Height = 130, .ReadOnly = True,
        .AllowUserToAddRows = False, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
    Private ReadOnly lblAviso As New Label With {.Left = 16, .Top = 156, .Width = 440, .Height = 54, .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold)}

    Public Sub New()
        Text = "Resumen del corte"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(472, 264)
        grid.Columns.Add("concepto", "Concepto")
        grid.Columns.Add("monto", "Monto")
        grid.Columns("monto").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Dim btnAceptar As New Button With {.Text = "Aceptar", .Left = 346, .Top = 218, .Width = 110, .Height = 34, .DialogResult = DialogResult.OK}
        Controls.AddRange({grid, lblAviso, btnAceptar})
        AcceptButton = btnAceptar
        TemaVisual.AplicarTema(Me)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        grid.Rows.Clear()
        grid.Rows.Add("Efectivo contado", FormatoPos.MonedaConSigno(Contado))
        grid.Rows.Add("Fondo de vuelto que se queda", FormatoPos.MonedaConSigno(Fondo))
        grid.Rows.Add("Se entrega en el corte", FormatoPos.MonedaConSigno(MontoCorte))
        If MontoCorte < 0D Then
            lblAviso.Text = "Este corte CORTA el vuelto: faltan " & FormatoPos.MonedaConSigno(-MontoCorte) & " para dejar el fondo completo en la caja."
            lblAviso.ForeColor = Color.Firebrick
        Else
            lblAviso.Text = "El corte DEJA " & FormatoPos.MonedaConSigno(Fondo) & " de vuelto en la caja y entrega " & FormatoPos.MonedaConSigno(MontoCorte) & "."
        End If
    End Sub

End Class
