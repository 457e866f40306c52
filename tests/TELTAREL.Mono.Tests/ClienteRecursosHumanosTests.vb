Imports System.Reflection
Imports System.Windows.Forms

' 002: the Human Resources screens written for issue 17 against the built server, logged in as the
' factory admin: a document type required of everyone, entered in its catalogue, is filed in a new
' employee's record with its scan.
Public Class ClienteRecursosHumanosTests
    Implements IClassFixture(Of ServidorDelPanel)

    Private ReadOnly servidor As ServidorDelPanel

    Public Sub New(s As ServidorDelPanel)
        servidor = s
        TELTAREL.ClienteApi.AplicarUrlServidor("http://127.0.0.1:" & s.Puerto)
        TELTAREL.Sesion.Actual = TELTAREL.ClienteApi.Login("admin", "TeltaRel2026", "")
        Assert.NotNull(TELTAREL.Sesion.Actual)
    End Sub

    Private Shared Function Campo(Of T)(f As Form, nombre As String) As T
        Return CType(f.GetType().GetField(nombre, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f), T)
    End Function

    Private Shared Sub Llamar(f As Form, metodo As String, ParamArray args As Object())
        f.GetType().GetMethod(metodo, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(f, args)
    End Sub

    <Fact>
    Public Sub Expediente_DocumentoParaTodosSeEntregaConSuEscaneo()
        Dim clave = "ACTA" & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpperInvariant()
        Using f As New TELTAREL.RhDocumentoTiposForm(), d As New Dialogos()
            Campo(Of TextBox)(f, "txtClave").Text = clave
            Campo(Of TextBox)(f, "txtNombre").Text = "Acta de nacimiento " & clave
            Campo(Of CheckBox)(f, "chkObligatorio").Checked = True
            Campo(Of CheckBox)(f, "chkVence").Checked = True
            Llamar(f, "Guardar", Nothing, EventArgs.Empty)
            Assert.Equal("Guardado.", d.Ultimo())
        End Using
        Dim tipoId = CInt(servidor.Consultar("SELECT id FROM rh_documento_tipos WHERE obligatorio AND clave = '" & clave & "'"))
        Dim empleadoId = TELTAREL.ClienteApi.NominaGuardarEmpleado(New TELTAREL.EmpleadoNominaDTO With {
            .Nombre = "Rosa", .Apellido = clave, .Checa = False, .SucursalId = 1, .FechaIngreso = Date.Today.AddDays(-10)})

        Using f As New TELTAREL.RhExpedienteForm(), d As New Dialogos()
            f.Show()
            Application.DoEvents()
            Llamar(f, "AsignarEmpleado", empleadoId)
            Assert.EndsWith("Rosa " & clave, Campo(Of TextBox)(f, "txtEmpleado").Text)
            Dim grid = Campo(Of DataGridView)(f, "grid")
            Dim fila = Function() grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CInt(r.Cells("documento_tipo_id").Value) = tipoId)
            Assert.Equal("FALTA", fila().Cells("situacion").Value)
            grid.CurrentCell = fila().Cells("documento")
            Dim emision = Campo(Of DateTimePicker)(f, "dtpEmision"), vence = Campo(Of DateTimePicker)(f, "dtpVence")
            emision.Checked = True : emision.Value = Date.Today
            ' Expiring before it was issued: the form says so and sends nothing.
            vence.Checked = True : vence.Value = Date.Today.AddDays(-1)
            Llamar(f, "Guardar", Nothing, EventArgs.Empty)
            Assert.Equal("La fecha de vencimiento no puede ser anterior a la de emisión.", d.Ultimo())
            Assert.Equal(0L, CLng(servidor.Consultar("SELECT COUNT(*) FROM rh_empleado_documentos WHERE empleado_id = " & empleadoId)))

            vence.Value = Date.Today.AddYears(1)
            Campo(Of ComboBox)(f, "cboEstado").SelectedItem = "VALIDADO"
            ' The scan as ElegirArchivo reads it from the file the user picks.
            Dim pdf = Text.Encoding.ASCII.GetBytes("%PDF-1.4 acta")
            f.GetType().GetField("archivoPendiente", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(f,
                New TELTAREL.RhArchivoDTO With {.Nombre = "acta.pdf", .ContenidoBase64 = Convert.ToBase64String(pdf), .Bytes = pdf.Length})
            Llamar(f, "Guardar", Nothing, EventArgs.Empty)
            Assert.Single(d.Textos)
            Assert.Equal("Validado", fila().Cells("situacion").Value)
        End Using
        Assert.Equal(1L, CLng(servidor.Consultar("SELECT COUNT(*) FROM rh_empleado_documentos WHERE estado = 'VALIDADO' AND archivo_nombre = 'acta.pdf' AND archivo_bytes = 13 AND length(archivo_blob) = 13 AND empleado_id = " & empleadoId & " AND documento_tipo_id = " & tipoId)))
    End Sub
End Class
