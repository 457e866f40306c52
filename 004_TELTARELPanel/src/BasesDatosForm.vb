' Lists the databases on a PostgreSQL server that hold a tes_empresas table, with one grid row per
' schema that has it, and lets the user pick one. The constructor stores the connection
' parameters, and Cadena reuses them to build every connection string, changing only the database.
' Cargar runs a cheap catalogue query first, then opens short connections per database and per
' schema, and binds the result to the grid. Usar reads the selected row back, undoes the display
' text, asks for confirmation when the choice differs from the current one, and reports the choice
' through BaseElegida, EsquemaElegido and DialogResult.OK.
Imports Npgsql

''' <summary>Ventana "Bases" (B2.3): lista las bases de datos del servidor con un renglon por empresa que
''' conviven en el, con su nombre, los articulos y quien manda en cada una. Solo se reconocen las bases
''' de TELTAREL (se detectan por tener su esquema, no por el nombre). Elegir una cambia la base activa: toca
''' el archivo de la base y, por tanto, a todas las cajas y terminales; por eso lo confirma antes.</summary>
Public Class BasesDatosForm

  Private ReadOnly host As String
  Private ReadOnly puerto As String
  Private ReadOnly usuario As String
  Private ReadOnly password As String
  Private ReadOnly baseActual As String
  Private ReadOnly esquemaActual As String
  ''' <summary>
  ''' Both stay empty until Usar accepts a row. An empty EsquemaElegido means the public schema,
  ''' which the grid shows as "(base completa)".
  ''' </summary>
  Public Property BaseElegida As String = ""
  Public Property EsquemaElegido As String = ""

  Public Sub New(host As String, puerto As String, usuario As String, password As String,
                 baseActual As String, Optional esquemaActual As String = "")
    Me.host = host
    Me.puerto = puerto
    Me.usuario = usuario
    Me.password = password
    ' If(x, "") turns Nothing into an empty string so Trim and the comparisons in Cargar and Usar
    ' cannot fail. An empty esquemaActual is treated as public.
    Me.baseActual = (If(baseActual, "")).Trim()
    Me.esquemaActual = (If(esquemaActual, "")).Trim()
    Text = "Bases de datos en " & host & ":" & puerto
    Width = 900
    Height = 470
    StartPosition = FormStartPosition.CenterParent
    MinimumSize = New Size(700, 420)
    Construir()
    ' Cargar runs inside the constructor, so the server is queried before the form is shown, and
    ' any error message box appears first.
    Cargar()
  End Sub

  Private Sub Construir()
    Dim aviso As New Label() With {
      .Text = "Solo se listan bases de TELTAREL (se reconocen por su esquema, no por el nombre). La columna ""Empresa"" es la que dice de quien es cada una: el nombre, por si solo, no lo dice.",
      .Left = 16, .Top = 12, .Width = 850, .Height = 32,
      .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
    Controls.Add(aviso)

    grid.SetBounds(16, 50, 852, 310)
    grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
    grid.ReadOnly = True
    grid.AllowUserToAddRows = False
    grid.AllowUserToDeleteRows = False
    grid.RowHeadersVisible = False
    grid.MultiSelect = False
    grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
    grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
    grid.RowsDefaultCellStyle.Padding = New Padding(2, 2, 2, 2)
    AddHandler grid.CellDoubleClick, Sub(s, e)
                                       ' RowIndex is -1 for the column header, so only a double
                                       ' click on a data row acts like the button.
                                       If e.RowIndex >= 0 Then Usar(Nothing, EventArgs.Empty)
                                     End Sub
    Controls.Add(grid)

    lblEstado.SetBounds(16, 372, 620, 24)
    lblEstado.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom
    lblEstado.ForeColor = Color.Gray
    Controls.Add(lblEstado)

    btnUsar.Text = "Usar esta base"
    btnUsar.SetBounds(628, 368, 130, 32)
    btnUsar.Anchor = AnchorStyles.Right Or AnchorStyles.Bottom
    AddHandler btnUsar.Click, AddressOf Usar
    Controls.Add(btnUsar)

    Dim btnCancelar As New Button() With {
      .Text = "Cancelar", .Left = 768, .Top = 368, .Width = 100, .Height = 32,
      .Anchor = AnchorStyles.Right Or AnchorStyles.Bottom}
    AddHandler btnCancelar.Click, Sub() Close()
    Controls.Add(btnCancelar)

    AcceptButton = btnUsar
    CancelButton = btnCancelar
  End Sub

  ''' <summary>
  ''' The connect timeout is fixed at 10 s, and the command timeout defaults to 20. For example,
  ''' Cadena(db, 8) ends in ";Database=" &amp; db &amp; ";Timeout=10;Command Timeout=8", which keeps
  ''' one slow database from stalling the scan for long.
  ''' </summary>
  Private Function Cadena(baseDatos As String, Optional segundosComando As Integer = 20) As String
    Return "Host=" & host & ";Port=" & puerto & ";Username=" & usuario & ";Password=" & password &
           ";Database=" & baseDatos & ";Timeout=10;Command Timeout=" & segundosComando
  End Function

  Private Sub Cargar()
    Dim tabla As New DataTable()
    tabla.Columns.Add("Base")
    tabla.Columns.Add("Esquema")
    tabla.Columns.Add("Empresa")
    tabla.Columns.Add("Articulos")

    ' The previous cursor is restored in Finally, so it comes back even when loading fails.
    Dim cursorAnterior = Cursor
    Cursor = Cursors.WaitCursor
    Try
      ' 1) Bases del servidor (barato, conexion corta).
      Dim bases As New List(Of String)()
      ' The catalogue is read through the postgres maintenance database. Templates and databases
      ' that refuse connections are filtered out, so the per-base step never tries them.
      Using conB = New NpgsqlConnection(Cadena("postgres"))
        conB.Open()
        Using cmd = New NpgsqlCommand(
            "SELECT datname FROM pg_database WHERE datistemplate = false AND datallowconn ORDER BY datname", conB)
          Using rb = cmd.ExecuteReader()
            Do While rb.Read()
              bases.Add(rb.GetString(0))
            Loop
          End Using
        End Using
      End Using

      Dim omitidas As Integer = 0
      For Each db In bases
        ' 2) Por cada base: los esquemas con la tabla de empresas (una conexion corta por base).
        Dim esquemas As New List(Of String)()
        ' Any failure while probing one database empties its schema list, so it is counted as
        ' omitted instead of aborting the whole load.
        Try
          Using conE = New NpgsqlConnection(Cadena(db, 8))
            conE.Open()
            ' A base counts as TELTAREL if any schema holds tes_empresas. Sorting by (table_schema
            ' <> 'public') puts public first, because false sorts before true.
            Using cmd = New NpgsqlCommand(
                "SELECT table_schema FROM information_schema.tables WHERE table_name = 'tes_empresas' " &
                "ORDER BY (table_schema <> 'public'), table_schema", conE)
              Using rd = cmd.ExecuteReader()
                Do While rd.Read()
                  esquemas.Add(rd.GetString(0))
                Loop
              End Using
            End Using
          End Using
        Catch
          esquemas.Clear()
        End Try

        If esquemas.Count = 0 Then
          omitidas += 1 ' base ajena (Kepler, Access, Metabase, ...): no es de TELTAREL
          Continue For
        End If

        For Each esq In esquemas
          Dim empresa As String = ""
          Dim articulos As String = ""
          Try
            ' Each schema gets its own connection because SET search_path lasts for the session,
            ' and a fresh connection keeps one schema's path from leaking into the next query.
            Using c2 = New NpgsqlConnection(Cadena(db, 8))
              c2.Open()
              ' Doubling double quotes escapes the name as a quoted identifier: a"b becomes
              ' "a""b". The chosen schema is searched before global and public, so the unqualified
              ' tes_empresas and cat_articulos resolve there first.
              Dim esqSql As String = esq.Replace("""", """""")
              Using cmd = New NpgsqlCommand($"SET search_path TO ""{esqSql}"", global, public", c2)
                cmd.ExecuteNonQuery()
              End Using
              Using cmd = New NpgsqlCommand(
                  "SELECT COALESCE(string_agg(nombre, ' + ' ORDER BY id), '(sin empresas)') FROM tes_empresas", c2)
                Dim nombres = cmd.ExecuteScalar()
                If nombres IsNot Nothing AndAlso Not IsDBNull(nombres) Then empresa = Convert.ToString(nombres)
              End Using
              ' This inner Try only blanks the article count when cat_articulos fails; the company
              ' names already read are kept.
              Try
                Using cmd = New NpgsqlCommand("SELECT COUNT(*) FROM cat_articulos", c2)
                  articulos = Convert.ToString(cmd.ExecuteScalar())
                End Using
              Catch
                ' sin tabla de articulos (base sin convertir y vacia): se deja el recuento en blanco
              End Try
            End Using
          Catch
            ' si esta ocupada o no responde, la fila queda sin empresa ni recuento
          End Try

          Dim nombreEsq = If(esq = "public", "(base completa)", esq)
          ' A row is marked as current only when both the database and the schema match, ignoring
          ' case, with an empty current schema compared as public.
          Dim enUso As Boolean = String.Equals(db, baseActual, StringComparison.OrdinalIgnoreCase) AndAlso
                                 String.Equals(esq, If(esquemaActual = "", "public", esquemaActual), StringComparison.OrdinalIgnoreCase)
          ' The marker is appended to the Base cell. Usar strips it again from "  <--", so the two
          ' texts must stay in step.
          tabla.Rows.Add(db & If(enUso, "  <-- la que usa ahora", ""), nombreEsq, empresa, articulos)
        Next
      Next

      grid.DataSource = tabla
      If grid.Columns.Count >= 4 Then
        ' The weights add up to 100, so each column gets roughly that percentage of the width.
        grid.Columns(0).FillWeight = 27
        grid.Columns(1).FillWeight = 18
        grid.Columns(2).FillWeight = 42
        grid.Columns(3).FillWeight = 13
        grid.Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
      End If
      lblEstado.Text = tabla.Rows.Count & " empresa(s) de TELTAREL" &
                       If(omitidas > 0, "  ·  " & omitidas & " base(s) de otros sistemas (Kepler, Access, Metabase) no se listan", "") & "."
      ' This selects the first marked row, so the grid opens on the database in use.
      For Each fila As DataGridViewRow In grid.Rows
        If Convert.ToString(fila.Cells(0).Value).Contains("<-- la que usa ahora") Then
          fila.Selected = True
          Exit For
        End If
      Next
    Catch ex As Exception
      ' Only failures outside the per-database Try blocks reach this point, such as the server
      ' list query, so nothing is listed.
      lblEstado.Text = ""
      MessageBox.Show("No se pudo leer la lista de bases:" & Environment.NewLine & Environment.NewLine &
                      ex.GetBaseException().Message &
                      Environment.NewLine & Environment.NewLine &
                      "Revisa host, puerto, usuario y contrasena en el panel antes de volver a intentar.",
                      Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
    Finally
      Cursor = cursorAnterior
    End Try
  End Sub

  Private Sub Usar(sender As Object, e As EventArgs)
    ' The selected row is read from the grid cells, not from the DataTable.
    If grid.CurrentRow Is Nothing Then Exit Sub
    Dim nombreBase As String = Convert.ToString(grid.CurrentRow.Cells(0).Value)
    Dim cola = nombreBase.IndexOf("  <--", StringComparison.Ordinal)
    ' Removing the marker and trimming gives back the plain database name stored in the row.
    If cola >= 0 Then nombreBase = nombreBase.Substring(0, cola)
    nombreBase = nombreBase.Trim()
    If nombreBase = "" Then Exit Sub
    Dim nombreEsquema As String = Convert.ToString(grid.CurrentRow.Cells(1).Value).Trim()
    If nombreEsquema = "(base completa)" Then nombreEsquema = ""
    ' The user is asked only when the choice differs from the current one. Picking the current row
    ' again returns OK at once.
    If Not String.Equals(nombreBase, baseActual, StringComparison.OrdinalIgnoreCase) OrElse Not String.Equals(nombreEsquema, esquemaActual, StringComparison.OrdinalIgnoreCase) Then
      Dim aviso = "El servidor va a trabajar con:" & Environment.NewLine & Environment.NewLine &
                  "    " & nombreBase & If(nombreEsquema = "", "", "  ·  esquema " & nombreEsquema) & Environment.NewLine &
                  "    " & Convert.ToString(grid.CurrentRow.Cells(2).Value) & Environment.NewLine & Environment.NewLine &
                  "Todas las cajas y terminales cambian con el. Hay que guardar y reiniciar el servicio para que aplique." & Environment.NewLine & Environment.NewLine &
                  "Continuar?"
      ' Button2 (No) is the default, so pressing Enter on the warning does not switch the
      ' database.
      If MessageBox.Show(aviso, "Cambiar la base de datos",
                         MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
        Exit Sub
      End If
    End If
    BaseElegida = nombreBase
    EsquemaElegido = nombreEsquema
    ' The caller must check DialogResult.OK before reading BaseElegida and EsquemaElegido.
    DialogResult = DialogResult.OK
    Close()
  End Sub
End Class
