''' <summary>
''' Importar imagenes: las fotos de una carpeta (jpg, png, bmp) cuyo nombre es el codigo de un articulo o de una
''' familia se suben como su imagen (POST /api/cache-imagenes/guardar). Primero se revisa que codigo tiene cada archivo.
''' </summary>
Public Class ImportarImagenesForm
    Inherits Form

    Private ReadOnly txtCarpeta As New TextBox
    Private ReadOnly btnCarpeta As New Button With {.Text = "..."}
    Private ReadOnly rbArticulos As New RadioButton With {.Text = "Articulos", .Checked = True, .AutoSize = True}
    Private ReadOnly rbFamilias As New RadioButton With {.Text = "Familias", .AutoSize = True}
    Private ReadOnly btnRevisar As New Button With {.Text = "Revisar"}
    Private ReadOnly btnImportar As New Button With {.Text = "Importar"}
    Private ReadOnly grid As New DataGridView With {.AllowUserToAddRows = False, .ReadOnly = True, .RowHeadersVisible = False,
        .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
    Private ReadOnly lblEstado As New Label With {.AutoSize = False}
    ''' <summary>
    ''' Each row stands for one image: the file name, the code taken from that name, the matched
    ''' article or family id (DBNull when there is none) and a status text that Importar reads and
    ''' then rewrites.
    ''' </summary>
    Private ReadOnly archivos As New DataTable()

    ''' <summary>
    ''' These are compared with the lowercased extension, so "FOTO.JPG" is accepted like "foto.jpg".
    ''' Any other file in the folder is skipped.
    ''' </summary>
    Private Shared ReadOnly Extensiones As String() = {".jpg", ".jpeg", ".png", ".bmp"}

    Public Sub New()
        Text = "Importar imagenes"
        Width = 880
        Height = 580
        StartPosition = FormStartPosition.CenterParent
        archivos.Columns.Add("Archivo", GetType(String))
        archivos.Columns.Add("Codigo", GetType(String))
        archivos.Columns.Add("Id", GetType(Integer))
        archivos.Columns.Add("Estado", GetType(String))
        UiHelpers.AgregarCampo(Me, "Carpeta", 16, 20, txtCarpeta, 560)
        btnCarpeta.SetBounds(txtCarpeta.Right + 6, 16, 36, 28)
        rbArticulos.Location = New Point(16, 56) : rbFamilias.Location = New Point(120, 56)
        btnRevisar.SetBounds(240, 50, 110, 30) : btnImportar.SetBounds(360, 50, 110, 30)
        grid.SetBounds(16, 90, 830, 390)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        grid.DataSource = archivos
        lblEstado.SetBounds(16, 490, 830, 40)
        lblEstado.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom Or AnchorStyles.Right
        Controls.AddRange({btnCarpeta, rbArticulos, rbFamilias, btnRevisar, btnImportar, grid, lblEstado})
        AddHandler btnCarpeta.Click, Sub() ElegirCarpeta()
        AddHandler btnRevisar.Click, Sub() Revisar()
        AddHandler btnImportar.Click, Sub() Importar()
        ' Switching between the two radio buttons always unchecks this one or checks it, so the
        ' handler fires in either direction and drops rows whose ids belong to the other catalog.
        AddHandler rbArticulos.CheckedChanged, Sub() archivos.Rows.Clear()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub ElegirCarpeta()
        Using d As New FolderBrowserDialog With {.SelectedPath = txtCarpeta.Text}
            ' Choosing a folder runs the review right away, so the grid always matches the folder
            ' in the text box.
            If d.ShowDialog(Me) = DialogResult.OK Then txtCarpeta.Text = d.SelectedPath : Revisar()
        End Using
    End Sub

    ''' <summary>Lista las imagenes de la carpeta con el articulo o familia que corresponde a su nombre.</summary>
    Private Sub Revisar()
        ' The grid is emptied before the folder is checked, so an invalid folder leaves no stale
        ' rows behind.
        archivos.Rows.Clear()
        If String.IsNullOrWhiteSpace(txtCarpeta.Text) OrElse Not IO.Directory.Exists(txtCarpeta.Text.Trim()) Then
            MessageBox.Show("Elige una carpeta que exista.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        Try
            ' In family mode the family catalog is read once and matched in memory. In article
            ' mode this stays Nothing, which tells the loop to look up each code on the server one
            ' at a time.
            Dim familias As DataTable = If(rbFamilias.Checked, ClienteApi.ObtenerLineasArticuloCatalogo(), Nothing)
            For Each imagen As String In IO.Directory.GetFiles(txtCarpeta.Text.Trim()).OrderBy(Function(x) x)
                If Not Extensiones.Contains(IO.Path.GetExtension(imagen).ToLowerInvariant()) Then Continue For
                ' The code is the file name without its extension, trimmed: "ABC-01.png" gives
                ' "ABC-01".
                Dim codigo = IO.Path.GetFileNameWithoutExtension(imagen).Trim()
                Dim id As Integer? = Nothing
                If familias Is Nothing Then
                    id = ClienteApi.BuscarArticuloExacto(codigo)
                Else
                    ' Family codes are matched ignoring case, so "ab12" finds a family coded
                    ' "AB12". The first matching row wins.
                    Dim f = familias.Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) String.Equals(Convert.ToString(r("codigo")), codigo, StringComparison.OrdinalIgnoreCase))
                    If f IsNot Nothing Then id = Convert.ToInt32(f("id"))
                End If
                ' Only rows that have an id get the status "Por importar", the exact text that
                ' Importar filters on.
                archivos.Rows.Add(IO.Path.GetFileName(imagen), codigo, If(id.HasValue, CObj(id.Value), DBNull.Value), If(id.HasValue, "Por importar", "Sin " & If(familias Is Nothing, "articulo", "familia") & " con ese codigo"))
            Next
            Dim listas = archivos.Rows.Cast(Of DataRow)().Count(Function(r) Not IsDBNull(r("Id")))
            lblEstado.Text = archivos.Rows.Count & " imagen(es); " & listas & " con codigo conocido."
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub Importar()
        ' Rows already marked "Importada" or "Error: ..." are left out, so a second click does not
        ' resend them. Running the review again resets them.
        Dim porImportar = archivos.Rows.Cast(Of DataRow)().Where(Function(r) Not IsDBNull(r("Id")) AndAlso Convert.ToString(r("Estado")) = "Por importar").ToList()
        If porImportar.Count = 0 Then
            MessageBox.Show("No hay imagenes con codigo conocido por importar: revisa primero la carpeta.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information) : Return
        End If
        ' This is the table name the server stores the image against. It is read at import time;
        ' switching mode clears the rows, so it cannot disagree with the review.
        Dim tabla = If(rbFamilias.Checked, "cat_lineas_articulo", "cat_articulos")
        Dim bien = 0
        For Each r In porImportar
            Try
                ' The file is read again from the folder at this point, so it is the current
                ' content that gets sent, not what existed during the review.
                ClienteApi.GuardarImagen(tabla, CInt(r("Id")), IO.File.ReadAllBytes(IO.Path.Combine(txtCarpeta.Text.Trim(), CStr(r("Archivo")))))
                r("Estado") = "Importada" : bien += 1
            Catch ex As Exception
                r("Estado") = "Error: " & ex.Message
            End Try
        Next
        ' For example, "3 de 5" when two rows ended with an error.
        lblEstado.Text = bien & " de " & porImportar.Count & " imagen(es) importada(s)."
    End Sub
End Class
