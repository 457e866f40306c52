''' <summary>
''' Lets the user pick a destination and format, has ClienteApi download a server-generated database
''' backup to that path, and checks the result before reporting success. The chosen extension sets
''' the format flag. A zero or negative size is rejected, and compressed downloads must start with
''' the PostgreSQL signature. Every outcome ends in a message box and a Boolean result, and the wait
''' cursor is restored in Finally.
''' </summary>
Public Module AdminSistemaUI

    ''' <summary>
    ''' Pregunta donde guardar y descarga el respaldo de la base de datos
    ''' generado en el servidor, ya sea comprimido (.backup) o SQL plano (.sql).
    ''' </summary>
    Public Function EjecutarRespaldoBD(Optional todoElSistema As Boolean = False) As Boolean
        Using sfd As New SaveFileDialog()
            sfd.Title = If(todoElSistema, "Guardar respaldo de TODAS las empresas",
                                          "Guardar respaldo de esta empresa")
            sfd.Filter = "Respaldo comprimido (*.backup)|*.backup|" &
                         "SQL plano, se puede abrir y leer (*.sql)|*.sql"
            ' The default name ends in .backup, so accepting it as offered selects the compressed
            ' format; the timestamp keeps repeated backups from reusing the same name.
            sfd.FileName = "respaldo_" & If(todoElSistema, "sistema_", "empresa_") &
                           Date.Now.ToString("yyyyMMdd_HHmmss") & ".backup"
            sfd.DefaultExt = "backup"

            If sfd.ShowDialog() <> DialogResult.OK Then Return False

            Dim rutaGuardar = sfd.FileName
            ' The flag is True for every extension except .sql, compared case-insensitively:
            ' "x.SQL" gives False, while "x.backup" or a name with no extension gives True. True
            ' is what triggers the signature check and the "comprimido" label below.
            Dim usarSql = Not String.Equals(IO.Path.GetExtension(rutaGuardar), ".sql",
                                            StringComparison.OrdinalIgnoreCase)

            Cursor.Current = Cursors.WaitCursor
            Try
                Dim size = ClienteApi.DescargarRespaldoBD(rutaGuardar, todoElSistema, usarSql)
                If size <= 0 Then
                    MessageBox.Show("El respaldo se genero pero el archivo quedo vacio -- no se " &
                                    "considera valido.",
                                    "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End If
                ' Chequeo rapido: el respaldo comprimido descargado debe arrancar
                ' con la firma conocida de PostgreSQL. Si no, el endpoint no
                ' respondio bien.
                If usarSql Then
                    ' An upper bound of 4 gives five bytes, the length of the signature compared
                    ' below.
                    Dim cab(4) As Byte
                    Using fs = IO.File.OpenRead(rutaGuardar)
                        fs.Read(cab, 0, 5)
                    End Using
                    Dim prefijo = System.Text.Encoding.ASCII.GetString(cab)
                    If prefijo <> "PGDMP" Then
                        MessageBox.Show("El archivo bajo pero no es un respaldo de PostgreSQL " &
                                        "valido (" & rutaGuardar & ").",
                                        "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return False
                    End If
                End If
                MessageBox.Show("Respaldo completado." & Environment.NewLine & Environment.NewLine &
                                rutaGuardar & Environment.NewLine &
                                "Tamaño: " & FormatoPos.Cantidad(CDec(size / (1024 * 1024))) & " MB " &
                                "(" & If(usarSql, "comprimido", "SQL plano") & ")",
                                "Respaldo completado", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return True
            Catch ex As Exception
                MessageBox.Show("Error al generar respaldo: " & ex.Message,
                                "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            Finally
                Cursor.Current = Cursors.Default
            End Try
        End Using
    End Function

End Module
