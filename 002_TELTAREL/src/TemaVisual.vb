''' <summary>
''' El tema visual del cliente ("Claro profesional"): la paleta, las fuentes y el estilo que cada
''' pantalla se aplica al terminar de armarse (TemaVisual.AplicarTema(Me)).
''' </summary>
Public Module TemaVisual

    Public ReadOnly Primario As Color = Color.FromArgb(37, 99, 235)
    Public ReadOnly Secundario As Color = Color.FromArgb(71, 85, 105)
    Public ReadOnly Acento As Color = Color.FromArgb(234, 88, 12)
    Public ReadOnly Peligro As Color = Color.FromArgb(220, 38, 38)
    Public ReadOnly Superficie As Color = Color.White
    Public ReadOnly FondoClaro As Color = Color.FromArgb(241, 245, 249)
    Public ReadOnly FondoFaltante As Color = Color.FromArgb(254, 226, 226)
    Public ReadOnly Borde As Color = Color.FromArgb(203, 213, 225)
    Public ReadOnly TextoPrincipal As Color = Color.FromArgb(15, 23, 42)
    Public ReadOnly TextoSuave As Color = Color.FromArgb(100, 116, 139)
    Public ReadOnly FuenteBase As New Font("Segoe UI", 9.75F)
    Public ReadOnly FuenteNegrita As New Font("Segoe UI", 9.75F, FontStyle.Bold)
    Private ReadOnly FuenteTactil As New Font("Segoe UI", 12.0F)
    ' Bajo Mono el boton dibuja su texto con LineLimit (la bandera TextBoxControl) y libgdiplus tira el renglon
    ' entero si lo juzga mas alto que el boton menos 8 px (FuenteBase, alli DejaVu Sans, en los 23 px por omision).
    ' .NET Framework no tiene ese campo.
    Private ReadOnly FormatoTextoBotonMono As Reflection.FieldInfo =
        GetType(ButtonBase).GetField("text_format_flags", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)

    ''' <summary>Con --tactil, todo se arma con la fuente grande de las pantallas tactiles.</summary>
    Public Property ForzarTactil As Boolean = False

    ''' <summary>Lo que hizo el tema con cada ventana, para los recorridos de QA.</summary>
    Public ReadOnly Traza As New List(Of String)

    ''' <summary>
    ''' Aplica el tema al formulario o control y a todo lo que contiene. Los colores que la
    ''' pantalla ya fijo a mano (distintos del de sistema) se respetan.
    ''' </summary>
    Public Sub AplicarTema(raiz As Control)
        If raiz Is Nothing Then Return
        If TypeOf raiz Is Form Then
            Dim f = DirectCast(raiz, Form)
            If f.BackColor = SystemColors.Control Then f.BackColor = FondoClaro
            f.Font = If(ForzarTactil, FuenteTactil, FuenteBase)
            If f.IsMdiContainer Then AplicarFondoMdi(f)
            Traza.Add($"{f.GetType().Name} '{f.Text}' {f.Size}")
        End If
        EstilarControles(raiz.Controls)
    End Sub

    Public Sub EstilarControles(controles As Control.ControlCollection)
        For Each c As Control In controles
            If TypeOf c Is Button Then
                EstilarBoton(DirectCast(c, Button))
            ElseIf TypeOf c Is CheckBox Then
                EstilarCheckBox(DirectCast(c, CheckBox))
            ElseIf TypeOf c Is DataGridView Then
                EstilarGrid(DirectCast(c, DataGridView))
            ElseIf TypeOf c Is MenuStrip Then
                AplicarMenuStrip(DirectCast(c, MenuStrip))
            ElseIf TypeOf c Is Label Then
                If c.ForeColor = SystemColors.ControlText Then c.ForeColor = TextoPrincipal
            End If
            If c.HasChildren Then EstilarControles(c.Controls)
        Next
    End Sub

    Public Sub EstilarBoton(b As Button)
        FormatoTextoBotonMono?.SetValue(b, CType(FormatoTextoBotonMono.GetValue(b), TextFormatFlags) And Not TextFormatFlags.TextBoxControl)
        If b.BackColor <> SystemColors.Control AndAlso Not b.UseVisualStyleBackColor Then Return
        b.FlatStyle = FlatStyle.Flat
        b.FlatAppearance.BorderColor = Borde
        b.BackColor = Superficie
        b.ForeColor = TextoPrincipal
        b.UseVisualStyleBackColor = False
    End Sub

    Public Sub EstilarCheckBox(c As CheckBox)
        If c.ForeColor = SystemColors.ControlText Then c.ForeColor = TextoPrincipal
    End Sub

    Public Sub EstilarGrid(g As DataGridView)
        g.BackgroundColor = Superficie
        g.BorderStyle = BorderStyle.None
        g.GridColor = Borde
        g.EnableHeadersVisualStyles = False
        g.ColumnHeadersDefaultCellStyle.BackColor = FondoClaro
        g.ColumnHeadersDefaultCellStyle.ForeColor = TextoPrincipal
        g.ColumnHeadersDefaultCellStyle.Font = FuenteNegrita
        g.DefaultCellStyle.SelectionBackColor = Color.FromArgb(219, 234, 254)
        g.DefaultCellStyle.SelectionForeColor = TextoPrincipal
        g.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(248, 250, 252)
    End Sub

    ''' <summary>El usuario no cambia a mano el ancho de columnas ni el alto de renglones.</summary>
    Public Sub GridSinAjusteManual(g As DataGridView)
        g.AllowUserToResizeColumns = False
        g.AllowUserToResizeRows = False
        g.RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.DisableResizing
        g.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
    End Sub

    Public Sub AplicarMenuStrip(m As MenuStrip)
        m.BackColor = Superficie
        m.ForeColor = TextoPrincipal
        m.Font = FuenteBase
    End Sub

    ''' <summary>El fondo del area MDI (el MdiClient) toma el color claro del tema.</summary>
    Public Sub AplicarFondoMdi(f As Form)
        For Each c As Control In f.Controls
            If TypeOf c Is MdiClient Then c.BackColor = FondoClaro
        Next
    End Sub

    ''' <summary>El SplitContainer que contiene al control, o Nothing.</summary>
    Public Function HallarSplitterVentana(c As Control) As SplitContainer
        Dim p = If(c?.Parent, Nothing)
        While p IsNot Nothing
            If TypeOf p Is SplitContainer Then Return DirectCast(p, SplitContainer)
            p = p.Parent
        End While
        Return Nothing
    End Function

End Module
