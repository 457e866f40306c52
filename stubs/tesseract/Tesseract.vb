' Stand-in for the Tesseract .NET wrapper (namespace Tesseract: TesseractEngine, Pix, Page), which no
' served package provides for Linux. It hands the image to Debian's `tesseract` command
' (packages tesseract-ocr, tesseract-ocr-spa) and reads its TSV output: the text line by line and
' the mean word confidence. Only the members that ComprobantePagoPos calls are here. Gray
' conversion, deskew and Otsu binarization are done by the tesseract command itself, so those
' Pix steps hand back the same image; Scale is passed to the command as a higher resolution.
' Compiled into 005 (TELTAREL.Core) through a linked Compile item.
Imports System.Diagnostics
Imports System.IO
Imports System.Globalization

Namespace Global.Tesseract

    Public Enum EngineMode
        TesseractOnly = 0
        LstmOnly = 1
        TesseractAndLstm = 2
        [Default] = 3
    End Enum

    ''' <summary>The values are the command's --psm numbers.</summary>
    Public Enum PageSegMode
        Auto = 3
        SingleColumn = 4
        SingleBlock = 6
        SingleLine = 7
    End Enum

    Public Class Pix
        Implements IDisposable

        Friend ReadOnly Datos As Byte()
        Friend ReadOnly Escala As Single
        Public ReadOnly Property Width As Integer
        Public ReadOnly Property Depth As Integer

        Private Sub New(datos As Byte(), ancho As Integer, profundidad As Integer, escala As Single)
            Me.Datos = datos : Width = ancho : Depth = profundidad : Me.Escala = escala
        End Sub

        ''' <summary>Reads width and bit depth from a PNG or JPEG header (0 when unknown).</summary>
        Public Shared Function LoadFromMemory(datos As Byte()) As Pix
            If datos Is Nothing OrElse datos.Length = 0 Then Throw New IOException("Empty image.")
            Dim ancho = 0, profundidad = 0
            If datos.Length > 25 AndAlso datos(0) = &H89 AndAlso datos(1) = &H50 Then
                ancho = (CInt(datos(16)) << 24) Or (CInt(datos(17)) << 16) Or (CInt(datos(18)) << 8) Or datos(19)
                Dim canales = CanalesPng(datos(25))
                profundidad = datos(24) * canales
            ElseIf datos.Length > 4 AndAlso datos(0) = &HFF AndAlso datos(1) = &HD8 Then
                Dim i = 2
                While i + 9 < datos.Length AndAlso datos(i) = &HFF
                    Dim marca = datos(i + 1)
                    Dim largo = (CInt(datos(i + 2)) << 8) Or datos(i + 3)
                    If marca >= &HC0 AndAlso marca <= &HCF AndAlso marca <> &HC4 AndAlso marca <> &HC8 AndAlso marca <> &HCC Then
                        ancho = (CInt(datos(i + 7)) << 8) Or datos(i + 8)
                        profundidad = datos(i + 4) * datos(i + 9)
                        Exit While
                    End If
                    i += 2 + largo
                End While
            End If
            Return New Pix(datos, ancho, profundidad, 1.0F)
        End Function

        Private Shared Function CanalesPng(tipoColor As Byte) As Integer
            Return If(tipoColor = 2, 3, If(tipoColor = 4, 2, If(tipoColor = 6, 4, 1)))
        End Function

        Public Function ConvertRGBToGray() As Pix
            ' Only the reported depth changes; the bytes are not converted, unlike the wrapper,
            ' which returns a new 8-bit gray image.
            Return New Pix(Datos, Width, 8, Escala)
        End Function

        Public Function Deskew() As Pix
            ' Gives Nothing in this stub, unlike the Tesseract wrapper, which returns a new
            ' deskewed Pix.
            Return Nothing
        End Function

        Public Function BinarizeOtsuAdaptiveThreshold(sx As Integer, sy As Integer, smoothX As Integer, smoothY As Integer, scoreFract As Single) As Pix
            ' Gives Nothing in this stub, unlike the wrapper, which returns a new binarized Pix.
            Return Nothing
        End Function

        Public Function Scale(factorX As Single, factorY As Single) As Pix
            ' Keeps the same bytes and height, scaling only Width and the factor later sent as
            ' --dpi (2.0 gives 600), unlike the wrapper, which resamples the image.
            Return New Pix(Datos, CInt(Width * factorX), Depth, Escala * factorX)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Page
        Implements IDisposable

        Private ReadOnly texto As String
        Private ReadOnly confianza As Single

        Friend Sub New(texto As String, confianza As Single)
            Me.texto = texto : Me.confianza = confianza
        End Sub

        Public Function GetText() As String
            Return texto
        End Function

        ''' <summary>Mean word confidence, 0 to 1.</summary>
        Public Function GetMeanConfidence() As Single
            Return confianza
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class TesseractEngine
        Implements IDisposable

        Private ReadOnly datos As String
        Private ReadOnly idioma As String
        Private ReadOnly modo As EngineMode
        Private ReadOnly variables As New Dictionary(Of String, String)

        Public Sub New(rutaDatos As String, idioma As String, modo As EngineMode)
            datos = rutaDatos : Me.idioma = idioma : Me.modo = modo
        End Sub

        Public Function SetVariable(nombre As String, valor As String) As Boolean
            variables(nombre) = valor
            ' Returns True for any name without checking it, unlike the wrapper, which returns
            ' false when the engine does not know the variable.
            Return True
        End Function

        ''' <summary>Runs `tesseract stdin stdout tsv` and rebuilds the text from its words.</summary>
        Public Function Process(imagen As Pix, modoPagina As PageSegMode) As Page
            Dim args As New List(Of String) From {"stdin", "stdout", "-l", idioma, "--psm", CInt(modoPagina).ToString(), "--oem", CInt(modo).ToString()}
            If Not String.IsNullOrEmpty(datos) AndAlso Directory.Exists(datos) Then args.AddRange({"--tessdata-dir", datos})
            If imagen.Escala > 1.0F Then args.AddRange({"--dpi", CInt(300 * imagen.Escala).ToString()})
            For Each v In variables
                args.AddRange({"-c", v.Key & "=" & v.Value})
            Next
            args.Add("tsv")
            Dim psi As New ProcessStartInfo("tesseract") With {
                .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True, .UseShellExecute = False}
            psi.Arguments = String.Join(" ", args.Select(Function(a) If(a.Contains(" "), """" & a & """", a)))
            Using p = System.Diagnostics.Process.Start(psi)
                Dim errores = p.StandardError.ReadToEndAsync()
                p.StandardInput.BaseStream.Write(imagen.Datos, 0, imagen.Datos.Length)
                p.StandardInput.Close()
                Dim tsv = p.StandardOutput.ReadToEnd()
                p.WaitForExit()
                If p.ExitCode <> 0 Then Throw New InvalidOperationException("tesseract: " & errores.Result.Trim())
                Return LeerTsv(tsv)
            End Using
        End Function

        ''' <summary>TSV columns: level page block par line word left top width height conf text.</summary>
        Friend Shared Function LeerTsv(tsv As String) As Page
            Dim sb As New System.Text.StringBuilder()
            Dim suma As Double = 0, palabras = 0
            Dim renglonPrevio = "", parrafoPrevio = ""
            For Each linea In tsv.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim c = linea.TrimEnd(ChrW(13)).Split(ControlChars.Tab)
                If c.Length < 12 OrElse c(0) <> "5" Then Continue For
                Dim conf As Double
                If Not Double.TryParse(c(10), NumberStyles.Float, CultureInfo.InvariantCulture, conf) OrElse conf < 0 Then Continue For
                Dim parrafo = c(2) & "." & c(3), renglon = parrafo & "." & c(4)
                If renglon <> renglonPrevio AndAlso sb.Length > 0 Then sb.Append(If(parrafo <> parrafoPrevio, vbLf & vbLf, vbLf))
                If renglon = renglonPrevio Then sb.Append(" "c)
                sb.Append(c(11))
                renglonPrevio = renglon : parrafoPrevio = parrafo
                suma += conf : palabras += 1
            Next
            If sb.Length > 0 Then sb.Append(vbLf)
            Return New Page(sb.ToString(), If(palabras = 0, 0.0F, CSng(suma / palabras / 100.0)))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
