Public Module Idioma

    Public Event ModoCambiado()

    ''' <summary>
    ''' Per-control memory. FuenteOriginal and LimitesOriginales stay Nothing until Acomodar first
    ''' resizes the control.
    ''' </summary>
    Private Class Recuerdo
        Public Original As String
        Public Mostrado As String
        Public FuenteOriginal As Font
        Public FuenteCreada As Font
        Public LimitesOriginales As Rectangle?
    End Class

    Private ReadOnly archivoModo As String = IO.Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "TELTAREL-Agricola", "idioma.txt")

    ''' <summary>
    ''' Nothing until the first read, so the mode file is read at most once.
    ''' </summary>
    Private _modo As String = Nothing

    Public Property Modo As String
        Get
            If _modo Is Nothing Then
                Try
                    ' A missing file is passed as "" and left to ModoValido.
                    _modo = IdiomaPos.ModoValido(If(IO.File.Exists(archivoModo),
                            IO.File.ReadAllText(archivoModo), ""))
                Catch
                    ' A read error falls back to "ambos" and is cached, so the file is not read
                    ' again this session.
                    _modo = "ambos"
                End Try
            End If
            Return _modo
        End Get
        Set(ByVal v As String)
            Dim valor As String = IdiomaPos.ModoValido(v)
            ' The getter runs first, so the comparison is against the stored mode. Setting the
            ' same mode writes no file, walks no window and raises no event.
            If valor = Modo Then Return
            _modo = valor
            Try
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(archivoModo))
                ' A failed write is ignored: the mode still changes for this session but is not
                ' remembered.
                IO.File.WriteAllText(archivoModo, valor)
            Catch
            End Try
            ' Reescribe cada ventana vigilada sin reabrirlas ni perder su estado
            For Each r As WeakReference(Of Form) In vigiladas.ToArray()
                Dim frm As Form = Nothing
                If r.TryGetTarget(frm) AndAlso Not frm.IsDisposed Then
                    Recorrer(frm)
                Else
                    ' Removing here is allowed because the loop runs over a ToArray copy. A
                    ' collected or disposed window is dropped and never walked again.
                    vigiladas.Remove(r)
                End If
            Next
            RaiseEvent ModoCambiado()
        End Set
    End Property

    Private dic As IdiomaDiccionarioDTO
    ' Throttle para no re-pegarle a la API en cada control cuando el
    ' diccionario no llego (api caida / idioma no configurado). Sin
    ' esto, cada Traducir() manda un request y el form se congela.
    Private ultimoIntento As DateTime = DateTime.MinValue

    Public Function Diccionario() As IdiomaDiccionarioDTO
        ' With no user (ID 0) no request is made, and whatever was loaded earlier, or Nothing, is
        ' returned.
        If UsuarioActualID = 0 Then Return dic
        If dic Is Nothing AndAlso (DateTime.Now - ultimoIntento).TotalSeconds > 60 Then
            ' Stamped before the call, so a failing or slow request still waits 60 s before the
            ' next try. MinValue lets the first call through at once. Once a dictionary is loaded
            ' it is never fetched again.
            ultimoIntento = DateTime.Now
            Try
                Dim d As IdiomaDiccionarioDTO = ClienteApi.ApiGet(Of IdiomaDiccionarioDTO)("/api/sistema/idioma")
                If d IsNot Nothing Then
                    Dim normalizado As New Dictionary(Of String, String)
                    For Each kv In d.Textos
                        ' Keys are stored normalised so lookups through IdiomaPos match. When two
                        ' keys normalise alike the later value wins, and the indexer does not
                        ' throw on the duplicate.
                        normalizado(IdiomaPos.Normalizar(kv.Key)) = kv.Value
                    Next
                    d.Textos = normalizado
                    dic = d
                End If
            Catch
            End Try
        End If
        Return dic
    End Function

    Public Function Disponible() As Boolean
        Dim d As IdiomaDiccionarioDTO = Diccionario()
        ' An empty dictionary also counts as unavailable.
        Return d IsNot Nothing AndAlso d.Textos.Count > 0
    End Function

    ' Traduccion directa para textos dinamicos (MessageBox, celdas, etc.).
    ' Vacio o sin match: el texto pasa sin tocar.
    Public Function Etiqueta(ByVal texto As String) As String
        Dim d As IdiomaDiccionarioDTO = Diccionario()
        If d Is Nothing Then Return texto
        ' When Mostrar finds no match (Nothing), the text passes through as it was.
        Return If(IdiomaPos.Mostrar(texto, Modo, d.Textos), texto)
    End Function

    ' Banderas de pais dibujadas por codigo: dos botones para el selector
    ' del idioma (Español / English). La bandera iluminada indica que idioma
    ' se muestra; un clic deja solo ese idioma o, si ya estaba solo, vuelve
    ' a "ambos".
    Public Function Banderas() As ToolStripItem()
        Dim btnEs As New ToolStripButton With {
                .DisplayStyle = ToolStripItemDisplayStyle.Image,
                .ImageScaling = ToolStripItemImageScaling.None,
                .AccessibleName = "Etiquetas en espanol",
                .Margin = New Padding(6, 1, 0, 1)}
        Dim btnEn As New ToolStripButton With {
                .DisplayStyle = ToolStripItemDisplayStyle.Image,
                .ImageScaling = ToolStripItemImageScaling.None,
                .AccessibleName = "Labels in English",
                .Margin = New Padding(2, 1, 6, 1)}
        Dim pintar = Sub()
                         Dim m As String = Modo
                         ' A flag is lit unless the other language is shown alone, so in "ambos"
                         ' both are lit.
                         Dim viejas() As Image = {btnEs.Image, btnEn.Image}
                         btnEs.Image = DibujarBandera(True, m <> "en")
                         btnEn.Image = DibujarBandera(False, m <> "es")
                         For Each vieja As Image In viejas
                             If vieja IsNot Nothing Then vieja.Dispose()
                         Next
                         btnEs.ToolTipText = "Español" & If(m = "ambos",
                                 " (con inglés). Clic: solo español",
                                 If(m = "es", " solo. Clic: español e inglés",
                                    ". Clic: cambiar a español"))
                         btnEn.ToolTipText = "English" & If(m = "ambos",
                                 " (with Spanish). Click: English only",
                                 If(m = "en", " only. Click: Spanish and English",
                                    ". Click: switch to English"))
                     End Sub
        ' ambos → es, es → ambos, en → es.
        AddHandler btnEs.Click, Sub() Modo = If(Modo = "ambos", "es",
                If(Modo = "es", "ambos", "es"))
        ' ambos → en, en → ambos, es → en.
        AddHandler btnEn.Click, Sub() Modo = If(Modo = "ambos", "en",
                If(Modo = "en", "ambos", "en"))
        AddHandler ModoCambiado, Sub() pintar()
        pintar()
        Return {btnEs, btnEn}
    End Function

    Private Function DibujarBandera(ByVal mexico As Boolean, ByVal prendida As Boolean) As Bitmap
        Dim bmp As New Bitmap(24, 16)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            If mexico Then
                Using verde As New SolidBrush(Color.FromArgb(0, 104, 71)),
                        rojo As New SolidBrush(Color.FromArgb(206, 17, 38)),
                        cafe As New SolidBrush(Color.FromArgb(140, 90, 40))
                    g.FillRectangle(verde, 0, 0, 8, 16)
                    g.FillRectangle(Brushes.White, 8, 0, 8, 16)
                    g.FillRectangle(rojo, 16, 0, 8, 16)
                    g.FillEllipse(cafe, 10, 6, 4, 4)
                End Using
            Else
                Using rojo As New SolidBrush(Color.FromArgb(178, 34, 52)),
                        azul As New SolidBrush(Color.FromArgb(60, 59, 110))
                    For i As Integer = 0 To 6
                        ' Each of the 7 stripes is 16/7 ≈ 2.29 px tall, drawn 0.5 px taller so no gaps
                        ' show between them. Stripe 3 spans 6.86 to 9.64.
                        g.FillRectangle(
                                If(i Mod 2 = 0, rojo, Brushes.White),
                                0, CSng(i * 16 / 7), 24, CSng(16 / 7 + 0.5))
                    Next
                    g.FillRectangle(azul, 0, 0, 11, 9)
                End Using
                For fila As Integer = 0 To 2
                    For col As Integer = 0 To 3
                        g.FillRectangle(Brushes.White, 1 + col * 2.6F, 1.2F + fila * 2.6F, 1, 1)
                    Next
                Next
            End If
            ' DrawRectangle covers width + 1 pixels, so 23x15 keeps the outline inside the 24x16
            ' bitmap.
            Using borde As New Pen(Color.FromArgb(120, 120, 120))
                g.DrawRectangle(borde, 0, 0, 23, 15)
            End Using
            If Not prendida Then
                ' The unlit flag is covered with white at alpha 185 of 255 (about 73%), so it
                ' looks faded but stays visible.
                Using velo As New SolidBrush(Color.FromArgb(185, 245, 245, 245))
                    g.FillRectangle(velo, 0, 0, 24, 16)
                End Using
            End If
        End Using
        Return bmp
    End Function

    ' Ventanas vigiladas: al cambiar de idioma se re-traducen en vivo
    ' (botones, menus, etiquetas, columnas del grid) sin reabrirlas.
    ' La lista conserva referencias debiles: una ventana cerrada se
    ' olvida y no se deja viva por este modulo.
    Private ReadOnly vigiladas As New List(Of WeakReference(Of Form))
    ' Registradas: ConditionalWeakTable para detectar rapido si una ventana
    ' ya paso por aca. Debe ser debil para que no mantenga viva a la ventana.
    Private ReadOnly registradas As New Runtime.CompilerServices.ConditionalWeakTable(Of Form, Object)
    ' Estado por control: el texto original captado y el ultimo mostrado.
    ' Si el texto cambia a algo que no es una version del original, el
    ' original se renueva; si es una version del original, se conserva.
    Private ReadOnly recuerdos As New Runtime.CompilerServices.ConditionalWeakTable(Of Object, Recuerdo)
    ' Estado por placeholder (PlaceholderText) de TextBox de busqueda.
    Private ReadOnly placeholders As New Runtime.CompilerServices.ConditionalWeakTable(Of TextBox, Recuerdo)
    ' Encabezados traducidos por grid, indexados por nombre de columna:
    ' sobreviven al rearmado de columnas de grillas con muchos datos.
    Private ReadOnly columnasPorGrid As New Runtime.CompilerServices.ConditionalWeakTable(Of DataGridView, Dictionary(Of String, Recuerdo))
    ' Altura original de los encabezados del grid: el modo ambos puede
    ' aumentarle la altura sin perder la base.
    Private ReadOnly altoEncabezadoOriginal As New Runtime.CompilerServices.ConditionalWeakTable(Of DataGridView, Object)
    ' Bandera de re-entrada: mientras se traduce un control su propio
    ' cambio de Text se ignora (el Recuerdo quedo fijado antes).
    Private ocupado As Boolean

    ' Normaliza los saltos de linea que deja el modo ambos a " / " para
    ' comparar textos.
    Private Function Limpio(ByVal s As String) As String
        Return If(s, "").Replace(vbCr, "").Replace(vbLf, " / ")
    End Function

    Public Sub Vigilar(ByVal frm As Form)
        Dim registrada As Object = Nothing
        If registradas.TryGetValue(frm, registrada) Then Return
        Dim d As IdiomaDiccionarioDTO = Diccionario()
        ' Idioma no configurado o ventana que no esta en el diccionario
        ' maestro: sin traduccion. No se marca para que, al configurarse,
        ' la ventana se enganche cuando se abra.
        If d Is Nothing OrElse Not d.Formularios.Contains(frm.GetType().Name) Then Return
        registradas.Add(frm, True)
        vigiladas.Add(New WeakReference(Of Form)(frm))
        Enganchar(frm)
        ' Re-traduce al mostrarse: la recorrida inicial llega antes de que
        ' el layout termine y los paneles con Dock=Fill aun no tienen
        ' tamano. La re-traduccion tardia mide sobre el layout final.
        AddHandler frm.Shown, Sub() Recorrer(frm)
        Recorrer(frm)
    End Sub

    Private Sub Enganchar(ByVal c As Control)
        ' Los controles que se agreguen despues y los cambios de texto
        ' tambien se traducen.
        AddHandler c.ControlAdded, AddressOf AlAgregarControl
        AddHandler c.TextChanged, AddressOf AlCambiarTexto
        Dim g As DataGridView = TryCast(c, DataGridView)
        If g IsNot Nothing Then
            AddHandler g.ColumnAdded,
                    Sub(s, e)
                        TraducirColumna(g, e.Column)
                    End Sub
            ' Tras rellenar la grilla: las columnas que obtuvieron su
            ' Name/HeaderText recien ahora se traducen.
            AddHandler g.DataBindingComplete,
                    Sub(s, e)
                        TraducirGrid(g)
                    End Sub
        End If
        ' Enganche recursivo de los hijos ya existentes.
        For Each h As Control In c.Controls
            Enganchar(h)
        Next
    End Sub

    Private Sub AlAgregarControl(ByVal sender As Object, ByVal e As ControlEventArgs)
        Enganchar(e.Control)
        ' Added controls are hooked along with their children and translated as they arrive.
        RecorrerControl(e.Control)
    End Sub

    Private Sub AlCambiarTexto(ByVal sender As Object, ByVal e As EventArgs)
        Dim c As Control = TryCast(sender, Control)
        If c Is Nothing OrElse ocupado Then Return
        TraducirControl(c)
    End Sub

    Public Sub Recorrer(ByVal frm As Form)
        RecorrerControl(frm)
    End Sub

    Private Sub RecorrerControl(ByVal c As Control)
        TraducirControl(c)
        Dim g As DataGridView = TryCast(c, DataGridView)
        If g IsNot Nothing Then TraducirGrid(g)
        For Each h As Control In c.Controls
            RecorrerControl(h)
        Next
    End Sub

    ' Texto ORIGINAL del control: primera vez lo captura, luego solo
    ' cambia si el propio texto dejo de ser una version (en/es/ambos)
    ' del original conocido.
    Private Function Original(ByVal obj As Object, ByVal actual As String) As Recuerdo
        Dim r As Recuerdo = Nothing
        If recuerdos.TryGetValue(obj, r) Then
            ' The stored original is kept when the control shows the last text written or a
            ' translation of it. Only a text that is neither is taken as a new value set by the
            ' program. Limpio makes the two-line form and the " / " form compare equal: "A" &
            ' vbCrLf & "B" becomes "A / B".
            If Limpio(actual) <> Limpio(r.Mostrado) AndAlso Not EsVersionDe(actual, r.Original) Then
                r.Original = actual
            End If
            Return r
        End If
        r = New Recuerdo With {.Original = actual, .Mostrado = actual}
        recuerdos.Add(obj, r)
        Return r
    End Function

    Private Function EsVersionDe(ByVal texto As String, ByVal original As String) As Boolean
        Dim d As IdiomaDiccionarioDTO = Diccionario()
        If d Is Nothing OrElse String.IsNullOrEmpty(original) Then Return False
        Dim cf As String = Limpio(texto)
        If cf = Limpio(original) Then Return True
        ' The "es" mode is not tried here, so a Spanish rendering counts only when it equals the
        ' original after Limpio.
        For Each m In {"en", "ambos"}
            Dim v As String = IdiomaPos.Mostrar(original, m, d.Textos)
            If v IsNot Nothing AndAlso Limpio(v) = cf Then Return True
        Next
        Return False
    End Function

    Private Function Traducir(ByVal original As String) As String
        Dim d As IdiomaDiccionarioDTO = Diccionario()
        If d Is Nothing Then Return original
        Return If(IdiomaPos.Mostrar(original, Modo, d.Textos), original)
    End Function

    ' Traduccion viva de un control: se toma su texto, se traduce y, si
    ' cambio, se reescribe.
    Private Sub TraducirControl(ByVal c As Control)
        If TypeOf c Is TextBoxBase OrElse TypeOf c Is ComboBox OrElse
                TypeOf c Is NumericUpDown OrElse TypeOf c Is DateTimePicker OrElse
                TypeOf c Is DataGridView Then
            ' Estos controles no tienen rotulo: lo suyo es el placeholder
            ' (texto de marca) de las busquedas TextBox. Su Text es dato
            ' del usuario y no se traduce.
            Dim tb As TextBox = TryCast(c, TextBox)
            If tb IsNot Nothing AndAlso TextoGuia.De(tb) <> "" Then
                Dim r As Recuerdo = Nothing
                If Not placeholders.TryGetValue(tb, r) Then
                    r = New Recuerdo With {.Original = TextoGuia.De(tb), .Mostrado = TextoGuia.De(tb)}
                    placeholders.Add(tb, r)
                ElseIf TextoGuia.De(tb) <> r.Mostrado Then
                    r.Original = TextoGuia.De(tb)
                End If
                r.Mostrado = Traducir(r.Original)
                If r.Mostrado <> TextoGuia.De(tb) Then TextoGuia.Poner(tb, r.Mostrado)
            End If
            Return
        End If

        Dim actual As String = c.Text
        ' Blank text is skipped without creating a Recuerdo.
        If String.IsNullOrWhiteSpace(actual) Then Return

        Dim rec As Recuerdo = Original(c, actual)
        Dim mostrado As String = Traducir(rec.Original)
        mostrado = Acomodar(c, rec, mostrado)
        rec.Mostrado = mostrado
        If mostrado <> actual Then
            ' Guardia: esta reescritura dispara un nuevo TextChanged que
            ' volveria a entrar aqui; el flag lo cierra antes de salir.
            ocupado = True
            Try
                c.Text = mostrado
            Finally
                ocupado = False
            End Try
        End If
    End Sub

    ' Acomoda el control para el texto traducido: restaura los limites y
    ' la fuente guardados y, en modo ambos, si el texto no cabe, ensancha
    ' el control hacia un lado libre, achica la letra o parte el texto en
    ' dos lineas creciendo el alto.
    Private Function Acomodar(ByVal c As Control, ByVal r As Recuerdo, ByVal texto As String) As String
        ' Bounds and font go back to their saved values on every pass. Growth from one "ambos"
        ' pass never piles up on the next or survives a switch to a single language.
        If r.LimitesOriginales.HasValue AndAlso c.Bounds <> r.LimitesOriginales.Value Then
            c.Bounds = r.LimitesOriginales.Value
        End If
        If r.FuenteOriginal IsNot Nothing AndAlso c.Font IsNot r.FuenteOriginal Then
            c.Font = r.FuenteOriginal
        End If
        If r.FuenteCreada IsNot Nothing AndAlso c.Font IsNot r.FuenteCreada Then
            r.FuenteCreada.Dispose()
            r.FuenteCreada = Nothing
        End If
        ' Solo se acomodan rotulos (Label y botones, no casillas ni radios)
        ' de tamano fijo, en modo ambos y con texto bilingue.
        If Modo <> "ambos" OrElse Not texto.Contains(" / ") OrElse c.AutoSize OrElse
                Not (TypeOf c Is Label OrElse TypeOf c Is ButtonBase) OrElse
                TypeOf c Is CheckBox OrElse TypeOf c Is RadioButton OrElse c.Parent Is Nothing Then
            Return texto
        End If

        ' Saved only on the first adjustment, after the restore above, so the base is the size the
        ' control had before this module resized it.
        If Not r.LimitesOriginales.HasValue Then r.LimitesOriginales = c.Bounds
        If r.FuenteOriginal Is Nothing Then r.FuenteOriginal = c.Font
        Dim b As Font = r.FuenteOriginal
        Dim rb As Rectangle = r.LimitesOriginales.Value
        ' Control acoplado a un costado: crece el ancho hasta que el texto
        ' quepa en una linea, sin achicarlo nunca.
        If c.Dock = DockStyle.Left OrElse c.Dock = DockStyle.Right Then
            ' Measured with the current font, which at this point is the restored original, plus
            ' 16 px. The width only ever grows.
            Dim anchoTexto As Integer = TextRenderer.MeasureText(texto, c.Font,
                    New Size(Integer.MaxValue, 0),
                    TextFormatFlags.SingleLine).Width + 16
            If anchoTexto > c.Width Then c.Width = anchoTexto
            Return texto
        End If

        ' Otros acoplados: su tamano lo decide el contenedor; no se tocan.
        If c.Dock <> DockStyle.None Then Return texto

        Dim anch As Integer = TextRenderer.MeasureText(texto, b,
                New Size(Integer.MaxValue, 0),
                TextFormatFlags.SingleLine).Width + If(TypeOf c Is ButtonBase, 14, 4)

        If anch <= rb.Width Then Return texto

        ' Primero se intenta ensanchar hacia un hueco libre; si no hay,
        ' se achica un punto la letra; si aun no cabe, se parte en dos
        ' lineas.
        Dim nb As Rectangle? = AnchoHacia(c, rb, anch)
        If nb.HasValue Then
            c.Bounds = nb.Value
            Return texto
        End If

        ' One point smaller but never under 7.5 pt: 9 pt becomes 8 pt, and 8 pt becomes 7.5 pt.
        Dim fMenor As New Font(b.FontFamily, Math.Max(7.5F, b.SizeInPoints - 1), b.Style)
        If TextRenderer.MeasureText(texto, fMenor, New Size(Integer.MaxValue, 0),
                TextFormatFlags.SingleLine).Width + If(TypeOf c Is ButtonBase, 14, 4) <= rb.Width Then
            c.Font = fMenor
            r.FuenteCreada = fMenor
            Return texto
        End If
        fMenor.Dispose()

        Dim trozos() As String = texto.Split(New String() {" / "}, 2, StringSplitOptions.None)
        ' texto holds " / " (checked above), so trozos(1) always exists. With a limit of 2, any
        ' later " / " stays in the second line.
        Dim en2 As String = trozos(0) & vbCrLf & trozos(1)
        ' La parte mas ancha en dos lineas: si no cabe, al control se le
        ' estira el ancho hacia un hueco libre del padre, si lo hay.
        Dim ancho2 As Integer = Math.Max(
                TextRenderer.MeasureText(trozos(0), b).Width,
                TextRenderer.MeasureText(trozos(1), b).Width) +
                If(TypeOf c Is ButtonBase, 14, 4)
        Dim rbN As Rectangle = rb
        If ancho2 > rb.Width Then
            Dim n2 As Rectangle? = AnchoHacia(c, rb, ancho2)
            If n2.HasValue Then rbN = n2.Value
        End If
        ' Alto para las dos lineas al ancho ganado; si falta, crece el alto
        ' y, si aun no alcanza, se achica la letra de a medio punto.
        Dim altoN As Integer = TextRenderer.MeasureText(en2, b,
                New Size(rbN.Width - If(TypeOf c Is ButtonBase, 14, 4), 0),
                TextFormatFlags.WordBreak).Height + If(TypeOf c Is ButtonBase, 10, 0)
        ' CrecerAlto may give less than asked when neighbours or the parent edge block it. The
        ' loop below then shrinks the font instead.
        If altoN > rbN.Height Then rbN = CrecerAlto(c, rbN, altoN)
        If rbN <> c.Bounds Then c.Bounds = rbN
        Dim fNueva As Font = b
        ' Shrinks in half-point steps and stops at 7.5 pt: from 9 pt it tries 8.5, 8, then 7.5.
        While fNueva.SizeInPoints > 7.5F AndAlso
                TextRenderer.MeasureText(en2, fNueva, New Size(rbN.Width - If(TypeOf c Is ButtonBase, 14, 4), 0),
                TextFormatFlags.WordBreak).Height > rbN.Height - If(TypeOf c Is ButtonBase, 10, 0)
            Dim fPrevia As Font = fNueva
            fNueva = New Font(b.FontFamily, fNueva.SizeInPoints - 0.5F, b.Style)
            If fPrevia IsNot b Then fPrevia.Dispose()
        End While
        ' Reference comparison: the font is set only when the loop created a new one.
        If fNueva IsNot b Then
            c.Font = fNueva
            r.FuenteCreada = fNueva
        End If
        Return en2
    End Function

    ' Ensancha el control hasta el ancho pedido: hacia la izquierda si
    ' esta anclado solo a la derecha, si no hacia la derecha. Devuelve
    ' Nothing si ese lugar no esta libre.
    Private Function AnchoHacia(ByVal c As Control, ByVal b As Rectangle, ByVal ancho As Integer) As Rectangle?
        Dim extra As Integer = ancho - b.Width
        If extra <= 0 Then Return b
        ' Example: Left 100, width 80, asked 120 gives extra 40. If anchored only to the right,
        ' the rectangle becomes Left 60, width 120, keeping the right edge. Otherwise Left stays
        ' 100.
        Dim hacia As Rectangle = If((c.Anchor And AnchorStyles.Right) <> 0 AndAlso (c.Anchor And AnchorStyles.Left) = 0,
                New Rectangle(b.Left - extra, b.Top, ancho, b.Height),
                New Rectangle(b.Left, b.Top, ancho, b.Height))
        If Libre(c, hacia) Then Return hacia
        Return Nothing
    End Function

    ' Crece el alto hasta el pedido, repartido arriba y abajo, sin invadir
    ' a los vecinos que comparten columna ni salir del padre.
    Private Function CrecerAlto(ByVal c As Control, ByVal rb As Rectangle,
            ByVal altoPedido As Integer) As Rectangle
        Dim extra As Integer = altoPedido - rb.Height
        If extra <= 0 Then Return rb
        Dim techo As Integer = 0
        Dim piso As Integer = c.Parent.ClientSize.Height
        For Each o As Control In c.Parent.Controls
            If o Is c OrElse Not o.Visible OrElse o.Right <= rb.Left OrElse o.Left >= rb.Right Then Continue For
            ' Only siblings that overlap horizontally limit the growth, and a 2 px gap is kept to
            ' them.
            If o.Bottom <= rb.Top Then techo = Math.Max(techo, o.Bottom + 2)
            If o.Top >= rb.Bottom Then piso = Math.Min(piso, o.Top - 2)
        Next
        ' The extra is split evenly, with the odd pixel going down: extra 15 gives 7 up and 8
        ' down.
        Dim arriba As Integer = extra \ 2
        Dim abajo As Integer = extra - arriba
        If rb.Top - arriba < techo Then
            ' Sin espacio arriba: todo hacia abajo.
            abajo += techo - (rb.Top - arriba)
            arriba = Math.Max(0, rb.Top - techo)
        End If
        If rb.Bottom + abajo > piso Then
            ' Sin espacio abajo: todo hacia arriba.
            Dim resto As Integer = (rb.Bottom + abajo) - piso
            abajo = Math.Max(0, piso - rb.Bottom)
            ' Upward growth cannot pass the ceiling either. When both sides are blocked, the
            ' rectangle ends up shorter than asked.
            arriba = Math.Min(arriba + resto, Math.Max(0, rb.Top - techo))
        End If
        Return New Rectangle(rb.Left, rb.Top - arriba, rb.Width, rb.Height + arriba + abajo)
    End Function

    ' Un rectangulo esta libre si queda dentro del padre y no toca a
    ' ningun otro control visible.
    Private Function Libre(ByVal c As Control, ByVal rect As Rectangle) As Boolean
        Dim p As Control = c.Parent
        If rect.Left < 0 OrElse rect.Top < 0 OrElse
                rect.Right > p.ClientSize.Width OrElse rect.Bottom > p.ClientSize.Height Then Return False
        For Each o As Control In p.Controls
            If o Is c OrElse Not o.Visible Then Continue For
            ' Margen de 2 puntos a los lados y 1 arriba y abajo respecto
            ' de los vecinos.
            If Rectangle.Inflate(o.Bounds, 2, 1).IntersectsWith(rect) Then Return False
        Next
        Return True
    End Function

    ' Traduccion viva de un grid, indexada por nombre de columna: sobrevive
    ' al rearmado de columnas.
    Private Sub TraducirGrid(ByVal g As DataGridView)
        For Each col As DataGridViewColumn In g.Columns
            TraducirColumna(g, col)
        Next
    End Sub

    Private Sub TraducirColumna(ByVal g As DataGridView, ByVal col As DataGridViewColumn)
        Dim actual As String = col.HeaderText
        If String.IsNullOrWhiteSpace(actual) Then Return
        Dim d As Dictionary(Of String, Recuerdo) =
                columnasPorGrid.GetValue(g, Function(x) New Dictionary(Of String, Recuerdo)(StringComparer.OrdinalIgnoreCase))
        ' The key is the column Name, else DataPropertyName, else the index. Keys match
        ' case-insensitively, so a rebuilt column with the same key reuses its stored original.
        Dim nom As String = If(Not String.IsNullOrEmpty(col.Name),
                col.Name, If(Not String.IsNullOrEmpty(col.DataPropertyName),
                col.DataPropertyName, col.Index.ToString()))
        Dim r As Recuerdo = Nothing
        If Not d.TryGetValue(nom, r) Then
            r = New Recuerdo With {.Original = actual, .Mostrado = actual}
            d(nom) = r
        ElseIf Limpio(actual) <> Limpio(r.Mostrado) AndAlso Not EsVersionDe(actual, r.Original) Then
            r.Original = actual
        End If
        Dim t As String = Traducir(r.Original)
        ' En modo ambos el encabezado se parte en dos lineas en lugar de " / ".
        If Modo = "ambos" AndAlso t.Contains(" / ") Then t = t.Replace(" / ", vbLf)
        r.Mostrado = t
        If t <> actual Then col.HeaderText = t
        AltoEncabezados(g)
    End Sub

    ' Encabezados con salto de linea (modo ambos) necesitan alto
    ' suficiente; los demas modos quedan con el alto original del
    ' diseñador. Con alto automatico no se toca nada.
    Private Sub AltoEncabezados(ByVal g As DataGridView)
        If g.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize Then Return
        Dim f As Font = If(g.ColumnHeadersDefaultCellStyle.Font, g.Font)
        Dim alto As Integer = 0
        For Each col As DataGridViewColumn In g.Columns
            If Not col.Visible Then Continue For
            ' Measured at the column width less 10, never under 20, plus 10 for padding. Hidden
            ' columns do not count.
            alto = Math.Max(alto, TextRenderer.MeasureText(col.HeaderText, f,
                    New Size(Math.Max(20, col.Width - 10), 0),
                    TextFormatFlags.WordBreak).Height + 10)
        Next
        Dim orig = Nothing
        If Not altoEncabezadoOriginal.TryGetValue(g, orig) Then
            ' Recorded the first time the grid is seen, before any growth here.
            orig = g.ColumnHeadersHeight
            altoEncabezadoOriginal.Add(g, orig)
        End If
        Dim deseado As Integer = CInt(orig)
        ' En modo ambos crece hasta el alto que piden los encabezados, con
        ' tope de cuatro lineas; nunca baja del alto original.
        If Modo = "ambos" Then deseado = Math.Max(deseado, Math.Min(alto, 4 * f.Height + 12))
        If g.ColumnHeadersHeight <> deseado Then g.ColumnHeadersHeight = deseado
    End Sub

End Module
