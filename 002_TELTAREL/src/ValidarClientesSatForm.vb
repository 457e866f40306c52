''' <summary>
''' Validacion masiva de los clientes en el SAT: genera los archivos rfc|nombre|cp que recibe el
''' validador masivo del SAT (GET /api/clientes/validacion-sat/archivos) y aplica el archivo de
''' respuesta que el SAT devuelve (POST /api/clientes/validacion-sat/respuesta).
''' </summary>
Public Class ValidarClientesSatForm
    Inherits Form

    ''' <summary>
    ''' Its value is sent to the server when the files are generated; checked by default, so only
    ''' clients not yet validated go out.
    ''' </summary>
    Private ReadOnly chkSoloPendientes As New CheckBox With {.Text = "Solo los que no estan validados", .Checked = True, .AutoSize = True}
    Private ReadOnly lblPaquete As New Label With {.AutoSize = False}
    Private ReadOnly lblResultado As New Label With {.AutoSize = False, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
    Private ReadOnly grid As New DataGridView()

    Public Sub New()
        Text = "Validar clientes en el SAT"
        ClientSize = New Size(900, 600)
        Controls.Add(New Label With {.Text = "1. Genera los archivos y subelos al validador masivo de RFC del SAT (" & ValidacionSatMasivaPos.UrlValidador & ")." & Environment.NewLine &
                                             "2. Carga aqui el archivo de respuesta que devuelve el SAT: los clientes que pasan quedan validados.",
                                     .Left = 12, .Top = 10, .Width = 876, .Height = 40})
        chkSoloPendientes.Location = New Point(12, 60)
        Dim btnGenerar As New Button With {.Text = "Generar archivos...", .Left = 260, .Top = 54, .Width = 170, .Height = 32}
        Dim btnRespuesta As New Button With {.Text = "Cargar respuesta del SAT...", .Left = 440, .Top = 54, .Width = 200, .Height = 32}
        lblPaquete.SetBounds(12, 94, 876, 40)
        lblResultado.SetBounds(12, 138, 876, 24)
        grid.SetBounds(12, 168, 876, 420)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        AddHandler btnGenerar.Click, AddressOf Generar
        AddHandler btnRespuesta.Click, AddressOf CargarRespuesta
        Controls.AddRange({chkSoloPendientes, btnGenerar, btnRespuesta, lblPaquete, lblResultado, grid})
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Generar(sender As Object, e As EventArgs)
        Dim paquete As PaqueteValidacionSatDTO
        Try
            paquete = ClienteApi.GenerarArchivosValidacionSat(chkSoloPendientes.Checked)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        ' Shows what went into the files and why the other clients stayed out, even when no file
        ' was produced.
        lblPaquete.Text = paquete.Incluidos & " cliente(s) en " & paquete.Archivos.Count & " archivo(s). Fuera: " & paquete.FueraRfc & " sin RFC valido o extranjeros, " &
                          paquete.FueraSinCp & " sin codigo postal, " & paquete.FueraYaValidados & " ya validados."
        ' With no files there is nothing to save, so the form stops before asking for a folder.
        If paquete.Archivos.Count = 0 Then
            MessageBox.Show("No hay clientes que mandar al SAT.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Using dlg As New FolderBrowserDialog With {.Description = "Carpeta donde se guardan los archivos para el SAT"}
            ' Cancelling the folder dialog writes nothing; the label keeps only the counts.
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            For Each a In paquete.Archivos
                ' Each file is written as UTF-8 without a byte-order mark, and a file of the same
                ' name in the folder is overwritten.
                File.WriteAllText(Path.Combine(dlg.SelectedPath, a.Nombre), a.Contenido, New UTF8Encoding(False))
            Next
            lblPaquete.Text &= Environment.NewLine & "Guardados en " & dlg.SelectedPath
        End Using
    End Sub

    Private Sub CargarRespuesta(sender As Object, e As EventArgs)
        Using dlg As New OpenFileDialog With {.Filter = "Respuesta del SAT (*.txt)|*.txt|Todos (*.*)|*.*", .Title = "Archivo de respuesta del validador del SAT"}
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            ' The whole answer is read as one string and passed on as is; any parsing of its lines
            ' happens in AplicarRespuestaValidacionSat.
            AplicarRespuesta(File.ReadAllText(dlg.FileName))
        End Using
    End Sub

    Private Sub AplicarRespuesta(contenido As String)
        ' An empty or blank file is rejected here, before anything is sent to the server.
        If String.IsNullOrWhiteSpace(contenido) Then
            MessageBox.Show("El archivo esta vacio.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim r As ResultadoRespuestaSatDTO
        Try
            r = ClienteApi.AplicarRespuestaValidacionSat(contenido)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        ' A count of rows with no client means answer lines that matched none.
        lblResultado.Text = r.Validados & " validado(s), " & r.NoPasaron & " no pasaron, " & r.NoEncontrados & " renglon(es) sin cliente."
        ' Builds a new table from the returned rows on each load; Clientes is typed Integer so it
        ' sorts as a number in the grid.
        Dim tabla As New DataTable()
        tabla.Columns.Add("RFC") : tabla.Columns.Add("Nombre") : tabla.Columns.Add("CP") : tabla.Columns.Add("Resultado")
        tabla.Columns.Add("Clientes", GetType(Integer)) : tabla.Columns.Add("Mensaje del SAT")
        For Each d In r.Renglones
            tabla.Rows.Add(d.Rfc, d.Nombre, d.Cp, d.Resultado, d.Clientes, d.Mensaje)
        Next
        ' Replaces any earlier result, so the grid shows only the last file applied.
        grid.DataSource = tabla
    End Sub

End Class
