Imports PdfSharp.Fonts

''' <summary>
''' Fuentes TrueType que van dentro de TELTAREL.Core (Liberation Sans) para que la
''' generacion de PDF sea identica en Windows y Linux, sin depender de las fuentes del
''' sistema operativo. Las fuentes se incrustan como recursos aqui y se registran una
''' sola vez por proceso con <see cref="FuentesPdf.Asegurar"/>.
''' </summary>
Public Class FuentesPdf
    Implements IFontResolver

    ''' Liberation Sans: sustituto libre de la Arial, con las mismas metricas. Como no existe
    ''' la Arial exacta en Windows y Linux, usar esta da un PDF identico en ambos. Los nombres
    ''' internos deben coincidir con los recursos incrustados (vease <see cref="FuentesPdf.GetFont"/>).
    Private Const Regular As String = "LiberationSans-Regular"
    ''' <summary>
    ''' Each face name must equal an embedded .ttf file name without the extension.
    ''' </summary>
    Private Const Negrita As String = "LiberationSans-Bold"
    Private Const Cursiva As String = "LiberationSans-Italic"
    Private Const NegritaCursiva As String = "LiberationSans-BoldItalic"

    Private Shared ReadOnly _candado As New Object()
    Private Shared _asegurado As Boolean = False

    ''' <summary>
    ''' Deja lista la resolucion de fuentes para todo el proceso, una sola vez. El primer
    ''' resolvedor que se asigna gana: si ya se asigno uno, no se reemplaza.
    ''' </summary>
    Public Shared Sub Asegurar()
        ' The first check skips the lock once setup is done. The second, inside the lock, stops
        ' two racing threads from both registering.
        If _asegurado Then Return
        SyncLock _candado
            If _asegurado Then Return
            ' A resolver assigned elsewhere is kept. Setup is still marked done, so this class
            ' will not register itself later.
            If GlobalFontSettings.FontResolver Is Nothing Then
                GlobalFontSettings.FontResolver = New FuentesPdf()
            End If
            _asegurado = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' familyName is ignored: every requested family resolves to Liberation Sans, and only bold and
    ''' italic choose the face.
    ''' </summary>
    Public Function ResolveTypeface(familyName As String, isBold As Boolean, isItalic As Boolean) As FontResolverInfo _
        Implements IFontResolver.ResolveTypeface

        Dim faceName As String
        If isBold AndAlso isItalic Then
            faceName = NegritaCursiva
        ElseIf isBold Then
            faceName = Negrita
        ElseIf isItalic Then
            faceName = Cursiva
        Else
            faceName = Regular
        End If
        Return New FontResolverInfo(faceName)
    End Function

    Public Function GetFont(faceName As String) As Byte() _
        Implements IFontResolver.GetFont

        Dim asm = GetType(FuentesPdf).Assembly
        ' Resource names carry a namespace prefix, so the face is matched by file-name suffix,
        ' ignoring case.
        Dim recurso = asm.GetManifestResourceNames().FirstOrDefault(Function(n) n.EndsWith(faceName & ".ttf", StringComparison.OrdinalIgnoreCase))
        If recurso Is Nothing Then Throw New InvalidOperationException("No viene incrustada la fuente " & faceName & " en TELTAREL.Core.")
        Using stream = asm.GetManifestResourceStream(recurso)
            Using memoria As New IO.MemoryStream()
                stream.CopyTo(memoria)
                ' The whole file is read again on every call; nothing is cached.
                Return memoria.ToArray()
            End Using
        End Using
    End Function

End Class
