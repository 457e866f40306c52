' Fetches a company's startup report as HTML from the panel API, writes it to a temporary file and
' hands that file to the operating system to open. The dialog lists the companies found in the
' configured database and resolves the chosen schema to a company id. It then calls the module
' with that id. A zero id is rejected before any request is made. Any failure along that path ends
' in a single warning message box.
Imports System.Text

''' <summary>El acta se arma en el servidor; el panel la guarda y la abre en el navegador.</summary>
Public Module ActaArranquePanel

    Public Sub Abrir(esquema As String, empresaId As Integer)
        ' The HTML comes back as plain text from the API on the port ServicioRp reports, scoped by
        ' both schema and company id, and the id is also sent in the query string.
        Dim html = New PanelApi(ServicioRp.PuertoHttp(), esquema, empresaId).ObtenerTexto(
            "/api/implementacion/acta-arranque?empresaId=" & empresaId)
        ' A blank schema becomes "empresa", and the seconds-resolution timestamp keeps repeated
        ' openings apart; for example, schema "agro" opened at 09:05:07 yields a name ending "-
        ' agro - <day>-090507.html".
        Dim archivo = IO.Path.Combine(IO.Path.GetTempPath(),
            "TELTAREL Agrícola - Acta de arranque - " &
            If(String.IsNullOrWhiteSpace(esquema), "empresa", esquema) & " - " & DateTime.Now.ToString("yyyyMMdd-HHmmss") & ".html")
        ' Passing True writes a UTF-8 byte order mark, letting the browser detect the encoding of
        ' accented text from the file's first bytes.
        IO.File.WriteAllText(archivo, html, New UTF8Encoding(True))
        ' UseShellExecute is off by default in .NET 8. Without it, starting an .html path
        ' fails instead of opening the default browser.
        ' Off Windows (Mono has no file associations) the desktop's opener, xdg-open, opens it.
        Process.Start(If(Net48Compat.IsWindows(), New ProcessStartInfo(archivo) With {.UseShellExecute = True}, New ProcessStartInfo("xdg-open", """" & archivo & """")))
    End Sub

End Module

''' <summary>El soporte escoge la empresa y abre su acta de arranque.</summary>
Public Class ActaArranqueForm
    Inherits Form

    Private Class Empresa
        Public Property Esquema As String
        Public Property Nombre As String
        Public Overrides Function ToString() As String
            ' An empty schema shows only the name, which is how the fallback entry built from the
            ' database name appears.
            Return If(Esquema = "", Nombre, Nombre & "   (" & Esquema & ")")
        End Function
    End Class

    Private ReadOnly cboEmpresa As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    ''' <summary>
    ''' Read once in the constructor and reused both to list companies and to look up the id when
    ''' the button is clicked.
    ''' </summary>
    Private ReadOnly _conexion As ServicioRp.DatosConexion

    Public Sub New()
        Text = "Acta de arranque"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Width = 680
        Height = 210
        _conexion = ServicioRp.LeerConexion()

        UiHelpers.AgregarCampo(Me, "Empresa", 20, 24, cboEmpresa, 440, 24, 90, Nothing)
        Controls.Add(New Label With {
            .Left = 20, .Top = 60, .Width = 620, .Height = 40, .ForeColor = Color.DimGray,
            .Text = "Se abre en el navegador, llena con las cifras de TELTAREL de hoy y las que midio la ultima importacion en el sistema anterior. Se imprime desde ahi."})

        Dim btn As New Button With {.Text = "Abrir el acta", .Left = 20, .Top = 108, .Width = 180, .Height = 36,
                                    .Font = New Font(Font, FontStyle.Bold)}
        AddHandler btn.Click, Sub() Abrir()
        Controls.Add(btn)
        AcceptButton = btn

        For Each t In Implementacion.EmpresasDeLaBase(_conexion, _conexion.BaseDatos)
            cboEmpresa.Items.Add(New Empresa With {.Esquema = t.Item1, .Nombre = t.Item2})
        Next
        ' Without this fallback, an empty list would make setting SelectedIndex to 0 throw.
        If cboEmpresa.Items.Count = 0 Then _
            cboEmpresa.Items.Add(New Empresa With {.Esquema = "", .Nombre = _conexion.BaseDatos})
        cboEmpresa.SelectedIndex = 0
    End Sub

    Private Sub Abrir()
        Dim empresa = DirectCast(cboEmpresa.SelectedItem, Empresa)
        Try
            Cursor = Cursors.WaitCursor
            ' A zero id means no matching row; throwing routes it to the same message box as
            ' network or file errors.
            Dim empresaId = Implementacion.EmpresaIdDelEsquema(_conexion, _conexion.BaseDatos, empresa.Esquema)
            If empresaId = 0 Then Throw New InvalidOperationException(
                "La empresa elegida no tiene renglon en tes_empresas.")

            ActaArranquePanel.Abrir(empresa.Esquema, empresaId)
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo abrir el acta: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

End Class
