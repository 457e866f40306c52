''' <summary>El respaldo que genera el servidor (pg_dump), guardado en un archivo que elige el usuario.</summary>
Public Module RespaldadorUi

    ''' <summary>Respaldo de la empresa activa.</summary>
    Public Sub RespaldarManual()
        Respaldar(False)
    End Sub

    ''' <summary>Respaldo de todas las empresas de la instalacion.</summary>
    Public Sub EjecutarConAviso()
        Respaldar(True)
    End Sub

    Private Sub Respaldar(todoElSistema As Boolean)
        Using dlg As New SaveFileDialog() With {
            .Title = If(todoElSistema, "Respaldar todas las empresas", "Respaldar esta empresa"),
            .Filter = "Respaldo comprimido (*.gz)|*.gz|Respaldo SQL (*.sql)|*.sql",
            .FileName = "respaldo_" & If(todoElSistema, "sistema", "empresa") & "_" & Date.Now.ToString("yyyyMMdd_HHmm") & ".gz"}
            If dlg.ShowDialog() <> DialogResult.OK Then Return
            ' FilterIndex is 1-based: 1 is the compressed .gz filter and any other choice asks for
            ' plain SQL.
            Dim comprimido = dlg.FilterIndex = 1
            Cursor.Current = Cursors.WaitCursor
            Try
                Dim bytes = ClienteApi.DescargarRespaldoBD(dlg.FileName, todoElSistema, comprimido)
                ' The returned byte count is shown in MB. For example, 5,242,880 bytes / 1024 /
                ' 1024 shows as "5.0 MB".
                MessageBox.Show("Respaldo guardado en " & dlg.FileName & " (" & (bytes / 1024 / 1024).ToString("N1") & " MB).",
                                "Respaldo", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show("No se pudo respaldar: " & ex.Message, "Respaldo", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                ' Finally restores the cursor even when the download fails.
                Cursor.Current = Cursors.Default
            End Try
        End Using
    End Sub

End Module
