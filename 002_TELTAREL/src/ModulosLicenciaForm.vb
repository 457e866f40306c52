' Shows which modules the installed license includes and which are switched on, and lets the user
' toggle them, import a license, copy the license request and start trials. Cargar reads the
' module list and license data from ClienteApi into the form's fields, then Pintar turns them into
' grid rows. Contratables rebuilds the offers from the cached `modulos` on every call, so Pintar,
' ActivarDemo and ExplicarCasillaBloqueada always work from the last read. Every action that
' changes something on the server calls Cargar again and then offers to restart. Construir must
' run before Cargar, because Cargar writes into the labels and grid it creates.
Imports System.IO

''' <summary>Muestra qué módulos vienen en la licencia instalada y cuáles
''' están encendidos. Permite importar una licencia, copiar la solicitud
''' para el emisor y activar la prueba de 30 días de los módulos que falten.</summary>
Public Class ModulosLicenciaForm
    Inherits Form

    ''' <summary>Una línea de la tabla: o un paquete con sus dependencias
    ''' adentro, o un módulo que se contrata aparte.</summary>
    Private Class Oferta
        ''' <summary>
        ''' For a package offer this holds the package key; for a separately contracted module it
        ''' holds that module's own code.
        ''' </summary>
        Public Property Codigo As String = ""
        Public Property Paquete As String = ""     ' agrupa la oferta en la tabla
        Public Property Nombre As String = ""
        Public Property EsPaquete As Boolean
        ''' <summary>
        ''' For a package offer these are its PAQUETE modules plus their dependencies; for an ADDON
        ''' offer it is exactly one module, which Pintar reads as Partes(0).
        ''' </summary>
        Public Property Partes As New List(Of ModuloEstadoDTO)

        ''' <summary>
        ''' One already used trial on an unlicensed part blocks the whole offer. Example: A
        ''' licensed, B unlicensed with its trial unused, C unlicensed with its trial used gives Any
        ''' = True (B) but All = False (C), so the offer is not testable.
        ''' </summary>
        Public ReadOnly Property SePuedeProbar As Boolean
            Get
                ' An offer with no parts is never testable.
                If Partes.Count = 0 Then Return False
                ' Tiene algo por probar y nada bloquea: ninguna parte sin
                ' licencia tiene ya una prueba usada.
                Return Partes.Any(Function(m) Not m.PruebaUsada AndAlso Not m.Licenciado) AndAlso
                       Partes.All(Function(m) m.Licenciado OrElse Not m.PruebaUsada)
            End Get
        End Property

        ''' <summary>
        ''' Includes licensed and already tried parts; it only feeds the "[incluye: ...]" text in
        ''' the trial dialog.
        ''' </summary>
        Public ReadOnly Property Codigos As List(Of String)
            Get
                Return Partes.Select(Function(m) m.Codigo).ToList()
            End Get
        End Property

        ' Sólo se otorga la prueba a lo que falta: un módulo ya probado no
        ' se renueva.
        Public ReadOnly Property CodigosAOtorgar As List(Of String)
            Get
                ' Example: with parts A licensed, B unused trial and C unused trial, the result is
                ' {B, C}, so licensed parts never receive a trial.
                Return Partes.Where(Function(m) Not m.Licenciado AndAlso Not m.PruebaUsada).
                    Select(Function(m) m.Codigo).ToList()
            End Get
        End Property
    End Class

    Private ReadOnly grid As New DataGridView()
    Private ReadOnly lblLicencia As New Label()
    Private ReadOnly lblConteo As New Label()
    Private ReadOnly chkSoloLicenciados As New CheckBox() With {
        .Text = "Mostrar solo los incluidos en la licencia"}
    Private ReadOnly btnImportar As New Button()
    Private ReadOnly btnSolicitud As New Button()
    Private ReadOnly btnDemo As New Button()
    ''' <summary>
    ''' The last list read by Cargar; every offer and row is rebuilt from it, and it becomes an
    ''' empty list when the read fails.
    ''' </summary>
    Private modulos As New List(Of ModuloEstadoDTO)()
    ''' <summary>
    ''' True while Pintar fills the grid, so CambiarInterruptor ignores the value changes raised by
    ''' the fill.
    ''' </summary>
    Private cargando As Boolean
    ''' <summary>
    ''' Set by Cargar from the license status and read by Pintar to force the "licensed only"
    ''' filter.
    ''' </summary>
    Private conLicenciaFirmada As Boolean

    Public Sub New()
        Me.Text = "Modulos y licencias"
        Me.Width = 1100
        Me.Height = 700
        Me.MinimumSize = New Size(900, 560)
        Me.StartPosition = FormStartPosition.CenterScreen
        ' Construir must come first, because Cargar fills lblLicencia and calls Pintar on the
        ' grid.
        Construir()
        Cargar()

        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim grpLic As New GroupBox() With {
            .Text = "Licencia instalada",
            .Left = 15, .Top = 12, .Width = 1055, .Height = 92,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        lblLicencia.SetBounds(15, 25, 515, 55)
        lblLicencia.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        grpLic.Controls.Add(lblLicencia)

        btnImportar.Text = "Importar licencia (.lic)..."
        btnImportar.SetBounds(760, 24, 200, 32)
        btnImportar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler btnImportar.Click, AddressOf ImportarLicencia
        grpLic.Controls.Add(btnImportar)

        btnSolicitud.Text = "Copiar solicitud"
        btnSolicitud.SetBounds(760, 58, 200, 28)
        btnSolicitud.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler btnSolicitud.Click, AddressOf CopiarSolicitud
        grpLic.Controls.Add(btnSolicitud)

        btnDemo.Text = "Activar prueba de 30 dias..."
        btnDemo.SetBounds(545, 24, 205, 32)
        btnDemo.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        ' Stays hidden until Cargar finds at least one offer that can still be tried.
        btnDemo.Visible = False
        AddHandler btnDemo.Click, AddressOf ActivarDemo
        grpLic.Controls.Add(btnDemo)
        btnDemo.BringToFront()
        btnImportar.BringToFront()
        btnSolicitud.BringToFront()

        Me.Controls.Add(grpLic)

        chkSoloLicenciados.SetBounds(18, 116, 320, 24)
        ' Repaints from the cached list only, with no new server call.
        AddHandler chkSoloLicenciados.CheckedChanged, Sub() Pintar()
        Me.Controls.Add(chkSoloLicenciados)

        lblConteo.SetBounds(360, 118, 500, 22)
        lblConteo.Font = New Font(Me.Font.FontFamily, 9, FontStyle.Bold)
        Me.Controls.Add(lblConteo)

        grid.SetBounds(15, 146, 1055, 440)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.RowHeadersVisible = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "codigo", .HeaderText = "Codigo", .ReadOnly = True, .FillWeight = 60})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "nombre", .HeaderText = "Modulo", .ReadOnly = True, .FillWeight = 165})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "depende", .HeaderText = "Como se contrata", .ReadOnly = True, .FillWeight = 70})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "licencia", .HeaderText = "Licencia (lo comprado)", .ReadOnly = True, .FillWeight = 75})
        grid.Columns.Add(New DataGridViewCheckBoxColumn() With {
            .Name = "encendido",
            .HeaderText = "Encendido (lo usado)",
            .FillWeight = 65})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "estado", .HeaderText = "Estado", .ReadOnly = True, .FillWeight = 90})

        ' Commits a dirty checkbox at once, so CellValueChanged fires on the click itself rather
        ' than when the cell loses focus.
        AddHandler grid.CurrentCellDirtyStateChanged, Sub()
                                                          If grid.IsCurrentCellDirty Then
                                                              grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
                                                          End If
                                                      End Sub
        AddHandler grid.CellValueChanged, AddressOf CambiarInterruptor
        ' Clicks on locked switches do not toggle anything; this handler explains why and can open
        ' the trial dialog.
        AddHandler grid.CellClick, AddressOf ExplicarCasillaBloqueada
        Me.Controls.Add(grid)

        Dim nota As New Label() With {
            .Text = "Prender o apagar un modulo se aplica al volver a iniciar sesion: el menu se arma una sola vez, al entrar.",
            .Left = 15, .Top = 596, .Width = 800, .Height = 20,
            .Anchor = AnchorStyles.Left Or AnchorStyles.Bottom,
            .ForeColor = Color.DimGray}
        Me.Controls.Add(nota)

        Dim btnCerrar As New Button() With {.Text = "Cerrar", .Left = 960, .Top = 592, .Width = 110, .Height = 30,
                                            .Anchor = AnchorStyles.Right Or AnchorStyles.Bottom}
        AddHandler btnCerrar.Click, Sub() Me.Close()
        Me.Controls.Add(btnCerrar)
    End Sub

    Private Sub Cargar()
        Try
            ' If this read fails, the list becomes empty and the license block below still runs,
            ' so the form opens with an empty table.
            modulos = ClienteApi.ObtenerModulos()
        Catch ex As Exception
            MessageBox.Show("No fue posible consultar los modulos: " & ex.Message,
                            "Modulos y licencias", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            modulos = New List(Of ModuloEstadoDTO)()
        End Try

        Try
            Dim info = ClienteApi.ObtenerAboutInfo()
            Dim estado = ClienteApi.ObtenerEstadoLicencia()
            ' The expiry suffix comes from the license status; a missing status or a missing date
            ' both show "Sin vencimiento".
            Dim caducidad = If(estado IsNot Nothing AndAlso estado.FechaVencimiento.HasValue,
                               "  ·  Vence el " & estado.FechaVencimiento.Value.ToString(FormatoPos.FormatoFecha),
                               "  ·  Sin vencimiento")

            lblLicencia.Text = info.Nombre & Environment.NewLine &
                               "Edicion: " & info.VersionLicencia & "  ·  Estado: " & info.EstadoLicencia & caducidad &
                               Environment.NewLine &
                               "Lo que dice la columna Licencia no se edita aqui: cambia solo al importar un .lic nuevo."

            ' A null status becomes "" and is then trimmed and uppercased. Any value other than
            ' the three listed counts as a signed license.
            Dim estadoEmisor = (If(info.EstadoLicencia, "")).Trim().ToUpperInvariant()
            ' Computed from the cached modules, independently of the license status.
            btnDemo.Visible = Contratables().Any(Function(o) o.SePuedeProbar)
            conLicenciaFirmada = (estadoEmisor <> "SIN_LICENCIA" AndAlso
                                  estadoEmisor <> "EVALUACION" AndAlso
                                  estadoEmisor <> "DEMO")
            ' With a signed license Pintar always filters, so the checkbox would do nothing and is
            ' hidden.
            chkSoloLicenciados.Visible = Not conLicenciaFirmada

            ' Los días de prueba vienen ya calculados en la respuesta del servidor.
            Dim pruebas = If(modulos, New List(Of ModuloEstadoDTO)()).
                Where(Function(m) m.DiasPrueba.HasValue).ToList()
            ' Example: trial days 5, 0 and -2 give two current trials, of which the one at 0
            ' expires first, and one expired trial listed by code.
            If pruebas.Count > 0 Then
                Dim vencidas = pruebas.Where(Function(m) m.DiasPrueba.Value < 0).ToList()
                Dim vigentes = pruebas.Where(Function(m) m.DiasPrueba.Value >= 0).ToList()
                If vigentes.Count > 0 Then
                    ' Smallest non-negative remainder, which is the trial closest to expiring.
                    Dim primero = vigentes.OrderBy(Function(m) m.DiasPrueba.Value).First()
                    lblLicencia.Text &= Environment.NewLine &
                        vigentes.Count & " modulo(s) en prueba; el primero en vencer es " & primero.Codigo &
                        ", en " & primero.DiasPrueba.Value & " dia(s)."
                End If
                If vencidas.Count > 0 Then
                    lblLicencia.Text &= Environment.NewLine &
                        "Prueba VENCIDA en: " & String.Join(", ", vencidas.Select(Function(m) m.Codigo)) &
                        ". Quedaron apagados hasta importar una licencia."
                End If
            End If
        Catch
            ' Sin licencia todavía o backend sin responder: la tabla igual se llena.
            lblLicencia.Text = "No fue posible consultar la licencia."
        End Try

        ' Runs even after either read failed, so the table always reflects the current `modulos`.
        Pintar()
    End Sub

    ''' <summary>Llena la tabla: por cada paquete, un renglón con sus partes
    ''' y debajo los módulos que se contratan aparte.</summary>
    Private Sub Pintar()
        ' Clearing and adding rows can raise CellValueChanged; the flag keeps those events from
        ' being sent to the server as switch changes.
        cargando = True
        grid.Rows.Clear()

        Dim ofertas = Contratables()
        ' Con licencia firmada, o con la casilla marcada, sólo se muestra lo
        ' incluido en la licencia.
        Dim soloLicenciados = conLicenciaFirmada OrElse chkSoloLicenciados.Checked
        Dim mostrando = 0

        ' Contratables already lists offers package by package; grouping ignores case so keys that
        ' differ only in case share a row.
        For Each grupo In ofertas.GroupBy(Function(o) o.Paquete, StringComparer.OrdinalIgnoreCase)
            ' These parts include resolved dependencies, which may belong to other packages.
            Dim partesPaquete = grupo.Where(Function(o) o.EsPaquete).SelectMany(Function(o) o.Partes).ToList()
            Dim agregadosPaquete = grupo.Where(Function(o) Not o.EsPaquete).Select(Function(o) o.Partes(0)).ToList()

            If partesPaquete.Count = 0 AndAlso agregadosPaquete.Count = 0 Then Continue For

            ' A package counts as licensed or on only if every part, dependencies included, is;
            ' the Count check is needed because All is True on an empty list.
            Dim paqueteLicenciado = partesPaquete.Count > 0 AndAlso partesPaquete.All(Function(m) m.Licenciado)
            Dim paqueteEncendido = partesPaquete.Count > 0 AndAlso partesPaquete.All(Function(m) m.Encendido)
            ' Under the filter a group is skipped only when neither the package nor any of its
            ' add-ons is licensed. Example: an unlicensed package with one licensed add-on still
            ' shows the package row in gray and that add-on below it.
            If soloLicenciados AndAlso Not paqueteLicenciado AndAlso Not agregadosPaquete.Any(Function(m) m.Licenciado) Then
                Continue For
            End If

            If partesPaquete.Count > 0 Then
                Dim incluye = "Incluye: " & String.Join(", ", partesPaquete.Select(Function(m) m.Codigo))
                Dim vence As Integer? = Nothing
                ' A package shows a trial countdown only if every part has one, and then it shows
                ' the smallest remainder.
                If partesPaquete.All(Function(m) m.DiasPrueba.HasValue) Then vence = partesPaquete.Min(Function(m) m.DiasPrueba.Value)

                ' The switch shows as checked only when the package is both licensed and on.
                Dim idx = grid.Rows.Add(grupo.Key, NombrePaquete(grupo.Key), incluye,
                                        If(paqueteLicenciado, "Si", "No"), paqueteEncendido AndAlso paqueteLicenciado,
                                        EstadoDe(paqueteLicenciado, paqueteEncendido, vence, partesPaquete.All(Function(m) Not m.PruebaUsada)))
                With grid.Rows(idx)
                    ' CambiarInterruptor uses this tag type to send the command for the whole
                    ' package; add-on rows carry the module itself.
                    .Tag = New PaqueteFila() With {.Paquete = grupo.Key}
                    .DefaultCellStyle.Font = New Font(grid.Font, FontStyle.Bold)
                    If Not paqueteLicenciado Then
                        ' A locked switch is handled by ExplicarCasillaBloqueada instead of
                        ' CambiarInterruptor.
                        .Cells("encendido").ReadOnly = True
                        .DefaultCellStyle.ForeColor = Color.Gray
                    End If
                End With
                mostrando += 1
            End If

            ' Los módulos que se contratan aparte van con sangría debajo del paquete.
            For Each parte In agregadosPaquete
                If soloLicenciados AndAlso Not parte.Licenciado Then Continue For
                ' The leading spaces indent the row under its package; ExplicarCasillaBloqueada
                ' trims them back off the code.
                Dim idx = grid.Rows.Add("    " & parte.Codigo, "    " & parte.Nombre,
                                        "Agregado de " & NombrePaquete(grupo.Key), If(parte.Licenciado, "Si", "No"),
                                        parte.Encendido AndAlso parte.Licenciado,
                                        EstadoDe(parte.Licenciado, parte.Encendido, parte.DiasPrueba, Not parte.PruebaUsada))
                With grid.Rows(idx)
                    .Tag = parte
                    If Not parte.Licenciado Then
                        .Cells("encendido").ReadOnly = True
                        .DefaultCellStyle.ForeColor = Color.Gray
                    ElseIf Not parte.Encendido Then
                        .DefaultCellStyle.ForeColor = Color.DarkOrange
                    End If
                End With
                mostrando += 1
            Next
        Next

        cargando = False

        If soloLicenciados Then
            ' The total counts offers, both packages and add-ons, while `mostrando` counts the
            ' rows actually added.
            lblConteo.Text = "Mostrando: " & mostrando & "   De un total de: " & ofertas.Count
        Else
            lblConteo.Text = "Mostrando: " & mostrando
        End If
    End Sub

    ''' <summary>
    ''' Trial days take precedence over license and switch state. Examples: -1 gives "Prueba
    ''' VENCIDA", 0 gives "vence HOY", 7 gives "Prueba: 7 dia(s)". With no days, an unlicensed
    ''' module gives the 30-day offer only when pruebaDisponible is True.
    ''' </summary>
    Private Function EstadoDe(licenciado As Boolean, encendido As Boolean,
                              Optional diasPrueba As Integer? = Nothing,
                              Optional pruebaDisponible As Boolean = False) As String
        If diasPrueba.HasValue AndAlso diasPrueba.Value < 0 Then Return "Prueba VENCIDA"
        If diasPrueba.HasValue AndAlso diasPrueba.Value = 0 Then Return "Prueba: vence HOY"
        If diasPrueba.HasValue Then Return "Prueba: " & diasPrueba.Value & " dia(s)"

        If Not licenciado Then
            If pruebaDisponible Then Return "No incluido — se puede probar " & 30 & " dias"
            Return "No incluido en la licencia"
        End If
        If encendido Then Return "Disponible"
        Return "Apagado por el cliente"
    End Function

    Private Function Contratables() As List(Of Oferta)
        Dim r As New List(Of Oferta)()
        If modulos Is Nothing Then Return r

        ' Los módulos internos no se ofrecen ni se muestran.
        Dim visibles = modulos.Where(Function(m) Not String.Equals(m.Contratacion, "INTERNO", StringComparison.OrdinalIgnoreCase)).ToList()

        ' One package offer per distinct package (case-insensitive), followed by one offer per
        ' ADDON of that package. Modules with any other contract type appear only when pulled in
        ' as a dependency.
        For Each paquete In visibles.Select(Function(m) m.Paquete).Distinct(StringComparer.OrdinalIgnoreCase)
            Dim partes = visibles.Where(Function(m) String.Equals(m.Paquete, paquete, StringComparison.OrdinalIgnoreCase) AndAlso
                                                    String.Equals(m.Contratacion, "PAQUETE", StringComparison.OrdinalIgnoreCase)).ToList()
            If partes.Count > 0 Then
                r.Add(New Oferta() With {.Codigo = paquete, .Paquete = paquete, .Nombre = NombrePaquete(paquete),
                                         .EsPaquete = True, .Partes = ConDependencias(partes, visibles)})
            End If
            For Each agregado In visibles.Where(Function(m) String.Equals(m.Paquete, paquete, StringComparison.OrdinalIgnoreCase) AndAlso
                                                            String.Equals(m.Contratacion, "ADDON", StringComparison.OrdinalIgnoreCase))
                r.Add(New Oferta() With {.Codigo = agregado.Codigo, .Paquete = paquete, .Nombre = agregado.Nombre,
                                         .EsPaquete = False, .Partes = New List(Of ModuloEstadoDTO) From {agregado}})
            Next
        Next

        Return r
    End Function

    ''' <summary>Agrega a la lista los módulos de los que dependen sus partes,
    ''' hasta doce vueltas.</summary>
    Private Function ConDependencias(base As List(Of ModuloEstadoDTO), universo As List(Of ModuloEstadoDTO)) As List(Of ModuloEstadoDTO)
        ' Each round adds the direct dependencies that are still missing. Example: A depends on B
        ' and B on C: round 1 adds B, round 2 adds C, and round 3 finds nothing and exits. A
        ' dependency absent from `universo` stays missing, so the rounds continue up to the limit
        ' of 12.
        Dim r As New List(Of ModuloEstadoDTO)(base)
        For i = 1 To 12
            Dim faltantes = r.Select(Function(m) m.DependeDe).
                Where(Function(d) Not String.IsNullOrWhiteSpace(d)).
                Where(Function(d) Not r.Any(Function(m) String.Equals(m.Codigo, d, StringComparison.OrdinalIgnoreCase))).
                Distinct(StringComparer.OrdinalIgnoreCase).
                ToList()
            If faltantes.Count = 0 Then Exit For

            For Each dep In faltantes
                Dim prenda = dep
                Dim modulo = universo.FirstOrDefault(Function(x) String.Equals(x.Codigo, prenda, StringComparison.OrdinalIgnoreCase))
                If modulo IsNot Nothing Then r.Add(modulo)
            Next
        Next
        Return r
    End Function

    Private Function NombrePaquete(codigo As String) As String
        ' A null code and any unlisted code both fall to "OTROS".
        Select Case (If(codigo, "")).ToUpperInvariant()
            Case "PUNTO_VENTA" : Return "PUNTO DE VENTA"
            Case "RP" : Return "RP (inventarios, ventas mostrador, compras y tesoreria)"
            Case "PERSONAL" : Return "CONTROL DE PERSONAL (checadores y nomina)"
            Case Else : Return "OTROS"
        End Select
    End Function

    Private Function EtiquetaContratacion(m As ModuloEstadoDTO) As String
        ' Any contract type other than ADDON, including null, is labeled as included in the
        ' package.
        Return If(String.Equals(m.Contratacion, "ADDON", StringComparison.OrdinalIgnoreCase),
               "Se contrata aparte", "Incluido en el paquete")
    End Function

    Private Sub ExplicarCasillaBloqueada(sender As Object, e As DataGridViewCellEventArgs)
        ' Acts only on clicks over a locked switch cell; header clicks have index -1 and are
        ' ignored.
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 OrElse
           grid.Columns(e.ColumnIndex).Name <> "encendido" OrElse
           Not grid.Rows(e.RowIndex).Cells("encendido").ReadOnly Then Return

        ' Trim removes the indentation that Pintar adds to add-on codes.
        Dim clave As String = (If(grid.Rows(e.RowIndex).Cells("codigo").Value, "")).ToString().Trim()

        Dim ofertas = Contratables()

        ' This checks every offer, not just the clicked row; if nothing at all can be tried, the
        ' only way left is importing a license.
        If Not ofertas.Any(Function(o) o.SePuedeProbar) Then
            MessageBox.Show(clave & " no viene en la licencia instalada, por eso no se puede encender." &
                            Environment.NewLine & Environment.NewLine &
                            "Se habilita al importar un .lic que lo incluya.",
                            "Modulos y licencias", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        If MessageBox.Show(clave & " no viene en la licencia instalada, por eso la casilla no responde." &
                           Environment.NewLine & Environment.NewLine &
                           "Se habilita de dos maneras: importando un .lic que lo incluya, o activando su prueba de " &
                           30 & " dias." &
                           Environment.NewLine & Environment.NewLine &
                           "¿Abro la pantalla para elegir que modulos probar?",
                           "Modulos y licencias", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
            ' Opens the same dialog as btnDemo; the handler does not read its arguments.
            ActivarDemo(Nothing, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>Al mover la casilla se manda la orden al servidor, para el
    ''' paquete completo o para el módulo, y luego se relee la tabla.</summary>
    Private Sub CambiarInterruptor(sender As Object, e As DataGridViewCellEventArgs)
        ' Cargar calls Pintar, which sets `cargando`, so the reload at the end of this handler
        ' does not trigger it again.
        If cargando OrElse e.RowIndex < 0 OrElse
           grid.Columns(e.ColumnIndex).Name <> "encendido" Then Return

        Dim objetivo = grid.Rows(e.RowIndex).Tag
        ' Because the edit is committed on the dirty-state event, this value is already the new
        ' state of the checkbox.
        Dim encender = Convert.ToBoolean(grid.Rows(e.RowIndex).Cells("encendido").Value)
        Dim resp As ResultadoSimpleDTO

        Try
            Dim fila = TryCast(objetivo, PaqueteFila)
            If fila IsNot Nothing Then
                resp = ClienteApi.CambiarInterruptorPaquete(fila.Paquete, encender)
            Else
                Dim modulo = TryCast(objetivo, ModuloEstadoDTO)
                ' A row whose tag is neither type returns before the reload.
                If modulo Is Nothing Then Return
                resp = ClienteApi.CambiarInterruptorModulo(modulo.Codigo, encender)
            End If

            If resp Is Nothing OrElse Not resp.Exito Then
                MessageBox.Show(If(resp?.Mensaje, "No fue posible cambiar el modulo."),
                                "Modulos y licencias", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        Catch ex As Exception
            MessageBox.Show("No fue posible cambiar el modulo: " & ex.Message,
                            "Modulos y licencias", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

        ' Rereading replaces the row with the server's state, so a rejected change shows up again
        ' as it was.
        Cargar()
        ReiniciarSiCambio()
    End Sub

    ''' <summary>Apagar o encender sólo toma efecto al volver a iniciar sesión, así que se
    ''' ofrece reiniciar para evitar sorpresas con el menú.</summary>
    Private Sub ReiniciarSiCambio()
        If MessageBox.Show(
                "Los modulos cambiaron." & Environment.NewLine & Environment.NewLine &
                "Hay que volver a iniciar sesion para que el sistema quede con los modulos y permisos que acabas de dejar. Si sigues sin reiniciar, el menu va a seguir mostrando pantallas de modulos apagados." & Environment.NewLine & Environment.NewLine &
                "¿Cerrar la sesion ahora?",
                "Modulos y licencias", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
            ' Closes the application and starts it again, which rebuilds the menu from the new
            ' module state.
            Application.Restart()
        End If
    End Sub

    Private Sub ImportarLicencia(sender As Object, e As EventArgs)
        Using dlg As New OpenFileDialog()
            dlg.Title = "Selecciona el archivo de licencia"
            dlg.Filter = "Licencia TELTAREL (*.lic)|*.lic|Todos los archivos (*.*)|*.*"
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return

            Try
                ' The entire file text is sent as is; any read or API error falls into the Catch
                ' below.
                Dim resp = ClienteApi.ImportarLicencia(File.ReadAllText(dlg.FileName))
                If resp Is Nothing OrElse Not resp.Exito Then
                    MessageBox.Show(If(resp?.Mensaje, "No fue posible importar la licencia."),
                                    "Licencia", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If

                ' ModulosIncluidos and ModulosEncendidos are read without null checks; a failure
                ' here is also reported by the Catch.
                Dim reporte = "Empresa: " & resp.Empresa & Environment.NewLine &
                              "Edicion: " & resp.Edicion & "  ·  Estado: " & resp.Estado & Environment.NewLine &
                              Environment.NewLine &
                              "Modulos incluidos (" & resp.ModulosIncluidos.Count & "): " &
                              If(resp.ModulosIncluidos.Count = 0, "(la licencia no declara modulos)", String.Join(", ", resp.ModulosIncluidos))
                If resp.ModulosEncendidos.Count > 0 Then
                    reporte &= Environment.NewLine & Environment.NewLine &
                               "Se encendieron: " & String.Join(", ", resp.ModulosEncendidos)
                End If
                MessageBox.Show(reporte, "Licencia aplicada", MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' Reload first so the grid behind the restart prompt already shows the new
                ' license.
                Cargar()
                ReiniciarSiCambio()
            Catch ex As Exception
                MessageBox.Show("No fue posible importar la licencia: " & ex.Message,
                                "Licencia", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    Private Sub CopiarSolicitud(sender As Object, e As EventArgs)
        Try
            ' The request text is both placed on the clipboard and shown in the message so it can
            ' be checked.
            Dim sol = ClienteApi.ObtenerSolicitudLicencia()
            Clipboard.SetText(sol.Texto)
            MessageBox.Show("Solicitud copiada al portapapeles. Mandala al emisor para que corte la licencia." &
                            Environment.NewLine & Environment.NewLine & sol.Texto,
                            "Solicitud de licencia", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("No fue posible generar la solicitud: " & ex.Message,
                            "Solicitud de licencia", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' El cliente elige qué paquetes o módulos va a probar; cada paquete
    ' incluye sus partes, y sólo se otorga la prueba a las que falten.
    Private Sub ActivarDemo(sender As Object, e As EventArgs)
        ' Without a module list no offer can be built, so the dialog is not opened.
        If modulos Is Nothing OrElse modulos.Count = 0 Then
            MessageBox.Show("Todavia no se pudo leer la lista de modulos.", "Prueba",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Using dlg As New Form()
            dlg.Text = "Activar prueba de " & 30 & " dias"
            dlg.Width = 620 : dlg.Height = 560 : dlg.StartPosition = FormStartPosition.CenterScreen
            dlg.FormBorderStyle = FormBorderStyle.FixedDialog : dlg.MinimizeBox = False : dlg.MaximizeBox = False

            Dim txt As New Label() With {
                .Text = "Elige que modulos va a probar el cliente. Cada uno corre su propia prueba de " & 30 & " dias" &
                        Environment.NewLine &
                        "desde hoy, y al vencer se apaga solo. Cada modulo se puede probar UNA sola vez," &
                        Environment.NewLine &
                        "asi que aqui no aparece lo ya probado ni lo que la licencia ya incluye."}
            txt.Left = 16 : txt.Top = 12 : txt.Width = 570 : txt.Height = 56
            dlg.Controls.Add(txt)

            Dim lista As New CheckedListBox() With {.Left = 16, .Top = 74, .Width = 570, .Height = 364, .CheckOnClick = True}
            ' Item i of `lista` corresponds to ofertas(i); the selection mapping below depends on
            ' that order, so items must not be sorted or filtered.
            Dim ofertas = Contratables().Where(Function(o) o.SePuedeProbar).ToList()
            ' Returns before the dialog is shown; Using still disposes it.
            If ofertas.Count = 0 Then
                MessageBox.Show("No queda ningun modulo por probar: los demas ya se probaron antes o ya vienen en la licencia." &
                                Environment.NewLine & Environment.NewLine &
                                "La prueba de cada modulo es de una sola vez.",
                                "Prueba", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            For Each oferta In ofertas
                Dim texto = oferta.Nombre
                If oferta.EsPaquete Then texto &= "   [incluye: " & String.Join(", ", oferta.Codigos) & "]"
                lista.Items.Add(texto, False)
            Next
            dlg.Controls.Add(lista)

            Dim btnTodos As New Button() With {.Text = "Marcar todos", .Left = 16, .Top = 452, .Width = 110}
            AddHandler btnTodos.Click, Sub()
                                           For i As Integer = 0 To lista.Items.Count - 1
                                               lista.SetItemChecked(i, True)
                                           Next
                                       End Sub
            Dim btnNinguno As New Button() With {.Text = "Ninguno", .Left = 132, .Top = 452, .Width = 90}
            AddHandler btnNinguno.Click, Sub()
                                             For i As Integer = 0 To lista.Items.Count - 1
                                                 lista.SetItemChecked(i, False)
                                             Next
                                         End Sub

            Dim btnOk As New Button() With {.Text = "Activar prueba", .Left = 340, .Top = 452, .Width = 130,
                                            .DialogResult = DialogResult.OK}
            Dim btnCancelar As New Button() With {.Text = "Cancelar", .Left = 480, .Top = 452, .Width = 106,
                                                  .DialogResult = DialogResult.Cancel}
            dlg.Controls.AddRange(New Control() {btnTodos, btnNinguno, btnOk, btnCancelar})
            dlg.AcceptButton = btnOk
            dlg.CancelButton = btnCancelar

            TemaVisual.AplicarTema(dlg)

            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return

            ' Checked offers are expanded to their CodigosAOtorgar. Distinct removes codes that
            ' appear in several offers, such as a shared dependency chosen both inside a package
            ' and on its own.
            Dim codigos = Enumerable.Range(0, ofertas.Count).
                Where(Function(i) lista.GetItemChecked(i)).
                SelectMany(Function(i) ofertas(i).CodigosAOtorgar).
                Distinct().ToList()

            If codigos.Count = 0 Then
                MessageBox.Show("No elegiste ningun modulo.", "Prueba", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            Try
                ' The 30 days here match the figure shown in the labels and messages of this form.
                Dim resp = ClienteApi.OtorgarDemo(codigos, 30)
                If Not resp.Exito Then
                    MessageBox.Show(resp.Mensaje, "Prueba", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                MessageBox.Show(resp.Mensaje, "Prueba activada", MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' On success, reload so the new trials show their countdown, then offer the
                ' restart that applies them.
                Cargar()
                ReiniciarSiCambio()
            Catch ex As Exception
                MessageBox.Show("No fue posible activar la prueba: " & ex.Message, "Prueba",
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub
End Class
