' Keeps the set of module codes marked as installed on this machine in a signed text file written
' to two places, the machine folder and local application data. The file holds a header line, an
' equipo= line with the machine id, one CODE=1 line per code and a firma= line with a Base64
' HMAC-SHA256 of those body lines. Leer merges codes from every file whose equipo matches this
' machine, and Registrar reads that set, adds new codes and rewrites both copies.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Npgsql

Public Module MarcaPruebas

    ''' <summary>
    ''' Must be the first line, after trimming, or the file is skipped.
    ''' </summary>
    Private Const Cabecera As String = "TELTAREL-INST-1"

    ' Clave local fija en el codigo: solo integridad practica del archivo de marca.
    Private ReadOnly ClaveLocal As Byte() = Encoding.UTF8.GetBytes("CLAVE_LOCAL_PLACEHOLDER")

    ''' <summary>
    ''' Both paths are read and merged, and both are written.
    ''' </summary>
    Private Function Rutas() As String()
        Dim r = CarpetaMaquina.Raiz
        Dim ad = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TELTAREL")
        Return New String() {Path.Combine(r, ".instalacion"), Path.Combine(ad, ".instalacion")}
    End Function

    ''' <summary>
    ''' Leer rebuilds the signed body exactly as Registrar wrote it: trimmed, non-blank lines, each
    ''' ending in LF.
    ''' </summary>
    Private Function Firmar(cuerpo As String) As String
        Using h As New HMACSHA256(ClaveLocal)
            Return Convert.ToBase64String(h.ComputeHash(Encoding.UTF8.GetBytes(cuerpo)))
        End Using
    End Function

    ''' <summary>Devuelve los codigos marcados como instalados en ESTE equipo.
    ''' Si el archivo fue manipulado (firma invalida) regresa TODOS los codigos: asi no se libera nada.</summary>
    Public Function Leer() As HashSet(Of String)
        Dim enEste As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim equipo As String = LicenciaSeguridad.ObtenerIdEquipo()

        For Each ruta In Rutas()
            Try
                If Not File.Exists(ruta) Then Continue For
                Dim lineas() As String = File.ReadAllLines(ruta)
                If lineas.Length = 0 OrElse lineas(0).Trim() <> Cabecera Then Continue For

                Dim firma As String = ""
                Dim cuerpo As New StringBuilder()
                Dim esteEquipo As Boolean = False
                Dim codigosAqui As New List(Of String)()

                ' Blank lines are skipped and left out of the signed body. A code is the text
                ' before the first "=", and the value after it is ignored.
                For i As Integer = 1 To lineas.Length - 1
                    Dim li As String = lineas(i).Trim()
                    If li.Length = 0 Then Continue For
                    If li.StartsWith("firma=", StringComparison.OrdinalIgnoreCase) Then
                        firma = li.Substring(6)
                    Else
                        cuerpo.Append(li).Append(vbLf)
                        If li.StartsWith("equipo=", StringComparison.OrdinalIgnoreCase) Then
                            ' If several equipo lines exist, the last one decides.
                            esteEquipo = (li.Substring(7) = equipo)
                        Else
                            Dim ig As Integer = li.IndexOf("="c)
                            If ig > 0 Then codigosAqui.Add(li.Substring(0, ig))
                        End If
                    End If
                Next

                ' A file for another machine is skipped before its signature is checked.
                If Not esteEquipo Then Continue For

                ' A bad signature returns at once, without merging the other path.
                If Firmar(cuerpo.ToString()) <> firma Then
                    ' Manipulado: no se libera ningun modulo.
                    Return New HashSet(Of String)(TodosLosCodigosConocidos(), StringComparer.OrdinalIgnoreCase)
                End If
                enEste.UnionWith(codigosAqui)
            Catch
                ' archivo inaccesible: se ignora
            End Try
        Next
        Return enEste
    End Function

    ''' <summary>Marca codigos como instalados y los persiste en ambas rutas (firmado).
    ''' Conserva lo ya marcado.</summary>
    Public Sub Registrar(codigos As IEnumerable(Of String))
        ' Starting from Leer keeps every code already marked on this machine.
        Dim total As New SortedSet(Of String)(Leer(), StringComparer.OrdinalIgnoreCase)
        For Each c In If(codigos, Enumerable.Empty(Of String))
            ' New codes are stored trimmed and uppercase; the case-insensitive sorted set drops
            ' duplicates and fixes the line order that gets signed.
            If Not String.IsNullOrWhiteSpace(c) Then total.Add(c.Trim().ToUpperInvariant())
        Next
        If total.Count = 0 Then Return

        Dim cuerpo As New StringBuilder()
        cuerpo.Append("equipo=").Append(LicenciaSeguridad.ObtenerIdEquipo()).Append(vbLf)
        For Each c In total
            cuerpo.Append(c).Append("=1").Append(vbLf)
        Next
        Dim contenido As String = Cabecera & vbLf & cuerpo.ToString() & "firma=" & Firmar(cuerpo.ToString())

        For Each ruta In Rutas()
            Try
                Directory.CreateDirectory(Path.GetDirectoryName(ruta))
                ' Hidden is cleared first because File.WriteAllText cannot overwrite a hidden
                ' file; the file is hidden again after writing.
                If File.Exists(ruta) Then File.SetAttributes(ruta, FileAttributes.Normal)
                File.WriteAllText(ruta, contenido)
                File.SetAttributes(ruta, FileAttributes.Hidden)
            Catch
                ' si una ruta falla, queda la otra
            End Try
        Next
    End Sub

    ''' <summary>Lista de TODOS los codigos conocidos (bloqueo total si el archivo fue alterado).</summary>
    Private Function TodosLosCodigosConocidos() As List(Of String)
        ' Any database error is swallowed, leaving the list empty or holding only the codes read
        ' before the failure.
        Dim lista As New List(Of String)()
        Try
            Using cn = ObtenerConexion()
                cn.Open()
                Using cmd As New NpgsqlCommand("SELECT codigo FROM sis_modulos", cn)
                    Using dr = cmd.ExecuteReader()
                        While dr.Read()
                            lista.Add(dr.GetString(0))
                        End While
                    End Using
                End Using
            End Using
        Catch
        End Try
        Return lista
    End Function

End Module
