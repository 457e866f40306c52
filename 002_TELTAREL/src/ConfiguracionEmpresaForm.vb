''' <summary>
''' Sistema > Datos de la empresa: los parametros generales de la empresa (GET/POST
''' /api/sistema/empresa-configuracion), editados en una rejilla de propiedades y guardados juntos.
''' </summary>
Public Class ConfiguracionEmpresaForm
    Inherits Form

    ''' <summary>
    ''' The grid edits the loaded DTO in place, and Guardar sends that same object.
    ''' </summary>
    Private ReadOnly propiedades As New PropertyGrid With {.Dock = DockStyle.Fill, .ToolbarVisible = False, .PropertySort = PropertySort.Alphabetical}

    Public Sub New()
        Text = "Datos de la empresa"
        Width = 640
        Height = 620
        StartPosition = FormStartPosition.CenterParent
        Dim pie As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 44, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(8, 6, 8, 0)}
        Dim btnGuardar As New Button With {.Text = "Guardar", .Width = 120}
        AddHandler btnGuardar.Click, Sub() Guardar()
        pie.Controls.Add(btnGuardar)
        Controls.Add(propiedades)
        Controls.Add(pie)
        TemaVisual.AplicarTema(Me)
        ' Loading waits for Shown, so the window is visible and can own the warning box if the
        ' request fails.
        AddHandler Shown, Sub() Cargar()
    End Sub

    Private Sub Cargar()
        Try
            ' The returned object becomes the grid's subject, and its public properties are listed
            ' alphabetically.
            propiedades.SelectedObject = ClienteApi.ObtenerConfiguracionEmpresa()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Guardar()
        Dim cfg = TryCast(propiedades.SelectedObject, EmpresaConfiguracionDTO)
        ' If nothing was loaded, for instance after a failed Cargar, there is nothing to save.
        If cfg Is Nothing Then Return
        Try
            ClienteApi.GuardarConfiguracionEmpresa(cfg)
            MessageBox.Show(Me, "Datos de la empresa guardados.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Reloads after saving so the grid shows what the server now holds.
            Cargar()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class
